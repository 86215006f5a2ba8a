/*
 * Connects a contact directory to a vtiger CRM server through its webservice.php API and maps its
 * Accounts, Contacts, Leads and Vendors records into dbPacket "Entity" entries. login obtains a
 * session name that every later request embeds, and getResponse retries once after a fresh login
 * when a call fails. find turns the search fields into one query per configured module and filters
 * phone matches locally. The cacheStart, cacheRecord and cacheStop methods page through every
 * record of each module. Ids are the module's first letter followed by the server's record id,
 * which getContactData and actShowContact split apart again. JSON is read by string scanning in
 * JSONarray and JSONval rather than by parsing the whole document.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Windows.Forms;
using System.Text;
using System.Net;
using System.IO;
using UCClient;
using System.Security;
using System.Security.Cryptography;
using Galrelin.Base;
using Galrelin.Base.Contacts;
using System.Web;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;



namespace addinMeldeRo
{
    public class vtiger : ContactsBase
    {
        internal enum Modules { Accounts, Contacts, Leads, Vendors };

        protected override System.Drawing.Image getPicture(string type, string state)
        {
            return null;
        }
        protected override System.Drawing.Image icon16
        {
            get { return Properties.Resources.vtiger16.ToBitmap(); }
        }
        protected override System.Drawing.Image icon32
        {
            get { return Properties.Resources.vtiger32.ToBitmap(); }
        }
        protected override String name
        {
            get { return "vtiger"; }
        }
        private dbPacket _configControls;
        /// <summary>
        /// Built lazily and then reused. The single page's Id "cfgvtiger" is the key that
        /// getProperty answers with the configuration page control.
        /// </summary>
        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null) { _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgvtiger</Id><Name>Configuration</Name></Page1></ConfigurationControls>")); };
                return _configControls;
            }
        }
        /// <summary>
        /// Paging state shared by cacheStart, cacheRecord and cacheStop. cacheEntries holds the
        /// current page of raw records, cacheIndex is the next one to return, cachePage is the row
        /// offset of that page, and cacheModules holds the modules not yet started.
        /// </summary>
        private string[] cacheEntries = new string[] { };
        private string cacheModule = "";
        private int cacheIndex = 0;
        private int cachePage = 0;
        private dbPacket cacheModules = null;
        /// <summary>
        /// Returns one record per call and fetches new pages only when the current page is used up.
        /// cacheStart must run first, because cacheModules is still null before it and the first
        /// call always reaches the module branch. A page of exactly 100 entries is taken to mean
        /// more may follow. For a module of 250 rows the pages hold 100, 100 and 50 entries. After
        /// the short page runs out, the next module starts.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            while (cacheIndex >= cacheEntries.Length)
            {
                if (cacheEntries.Length == 100) // we need to load the next set
                {
                    // The next page starts at offset cachePage. The first page was fetched without
                    // LIMIT, so the second page asks for LIMIT 100,100.
                    cacheIndex = 0;
                    cachePage += 100;
                    cacheEntries = JSONarray(getResponse(string.Format("operation=query&sessionName={0}&query={1};", sessionId, HttpUtility.UrlEncode(string.Format("SELECT * FROM {0} LIMIT {1},100", cacheModule, cachePage))), false), "result");
                }
                else // we're done with last module, we need to proceed with the next one or return EOF
                {
                    // No modules left means the whole walk is done. The "Eof=1" value tells the
                    // caller to stop asking.
                    if (cacheModules.SubPackets.Count == 0) { return new dbResult("SUCCESS", new dbValues("Eof=1")); };
                    // The module name is taken from the cloned config packet and removed from it,
                    // so each module is walked only once per cacheStart.
                    cacheModule = cacheModules.SubPackets[0].Name;
                    cacheModules.SubPackets[0].RemoveFromParent();
                    cacheIndex = 0;
                    cachePage = 0;
                    cacheEntries = JSONarray(getResponse(string.Format("operation=query&sessionName={0}&query={1};", sessionId, HttpUtility.UrlEncode("SELECT * FROM " + cacheModule)), false), "result");
                }
            }
            cacheIndex++;
            // cacheIndex was already advanced, so the record returned is the one at the old index.
            // The module's first letter becomes the Id prefix that getContactForCache switches on.
            return new dbResult("SUCCESS", getContactForCache(cacheEntries[cacheIndex - 1], cacheModule[0]));
        }
        protected override void cacheStart()
        {
            // A clone is used because cacheRecord removes entries from it, and the stored
            // configuration must not change.
            cacheModules = m_config.get_SubPacket("Modules").Clone("");
            cacheEntries = new string[] { };
            cacheModule = "";
            cacheIndex = 0;
            cachePage = 0;
        }
        protected override void cacheStop()
        {
            cacheModules = null;
            cacheEntries = new string[] { };
            cacheModule = "";
            cacheIndex = 0;
            cachePage = 0;
        }
        /// <summary>
        /// Builds a query whose conditions are joined with AND. Each field only adds text when it
        /// is non-empty. The EndsWith(" WHERE") test decides whether an AND is needed first. tel
        /// arrives already wrapped in % wildcards by find; the other fields get % added here.
        /// </summary>
        private string queryAccounts(string tel, string who, string where, string what)
        {
            string query = "SELECT id, accountname, phone, otherphone, email1, bill_city FROM accounts WHERE";
            if (tel != "") { query += string.Format(" phone LIKE '{0}' OR otherphone LIKE '{0}'", tel); };
            if (who != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += " accountname LIKE '%" + who + "%'"; };
            if (what != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += string.Format(" email1 LIKE '%{0}%' OR email2 LIKE '%{0}%'", what); };
            if (where != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += string.Format(" ship_city LIKE '%{0}%' OR bill_city LIKE '%{0}%' OR ship_code LIKE '%{0}%' OR bill_code LIKE '%{0}%'", where); };
            AddLogRow("Going to query accounts: " + query, true);
            return query;
        }
        /// <summary>
        /// Maps a record from a search query to an Entity. The Id is the module name's first
        /// character followed by the record id, for example "A" + "11x5" gives "A11x5". The module
        /// name is compared without regard to case. A name matching none of the cases gets only an
        /// Id.
        /// </summary>
        private dbPacket getContactForSearch(string json, string type)
        {
            dbPacket ret = new dbPacket("Entity");
            string id = JSONval(json, "id", "");
            ret.set_Value("Id", null, type[0] + id);
            switch (type.ToLower())
            {
                case "accounts":
                    ret.set_Value("CompanyName", null, JSONval(json, "accountname", ""));
                    ret.set_Value("ContactType", null, "Company");
                    ret.set_Value("Telephone\\Phone1", null, JSONval(json, "phone", ""));
                    ret.set_Value("Telephone\\Phone2", null, JSONval(json, "otherphone", ""));
                    ret.set_Value("Email", null, JSONval(json, "email1", ""));
                    ret.set_Value("Address\\Business\\Town", null, JSONval(json, "bill_city", ""));
                    break;
                case "contacts":
                    // For contacts, the company name comes from a separate retrieve of the linked
                    // account, which costs one extra request per contact found.
                    string account = getResponse(string.Format("operation=retrieve&sessionName={0}&id={1}", sessionId, JSONval(json, "account_id", "")), false);
                    ret.set_Value("CompanyName", null, JSONval(account, "accountname", ""));
                    ret.set_Value("ContactType", null, "Contact");
                    ret.set_Value("ContactName", null, (JSONval(json, "firstname", "") + " " + JSONval(json, "lastname", "")).Trim());
                    ret.set_Value("Telephone\\Phone1", null, JSONval(json, "phone", ""));
                    ret.set_Value("Telephone\\Mobile", null, JSONval(json, "mobile", ""));
                    ret.set_Value("Telephone\\Home", null, JSONval(json, "homephone", ""));
                    ret.set_Value("Telephone\\Phone2", null, JSONval(json, "otherphone", ""));
                    ret.set_Value("Email", null, JSONval(json, "email", ""));
                    ret.set_Value("Address\\Business\\Town", null, JSONval(json, "mailingcity", ""));
                    break;
                case "leads":
                    ret.set_Value("CompanyName", null, JSONval(json, "company", ""));
                    ret.set_Value("ContactType", null, "Contact");
                    ret.set_Value("ContactName", null, (JSONval(json, "firstname", "") + " " + JSONval(json, "lastname", "")).Trim());
                    ret.set_Value("Telephone\\Phone1", null, JSONval(json, "phone", ""));
                    ret.set_Value("Telephone\\Mobile", null, JSONval(json, "mobile", ""));
                    ret.set_Value("Email", null, JSONval(json, "email", ""));
                    ret.set_Value("Address\\Business\\Town", null, JSONval(json, "city", ""));
                    break;
                case "vendors":
                    ret.set_Value("CompanyName", null, JSONval(json, "vendorname", ""));
                    ret.set_Value("ContactType", null, "Company");
                    ret.set_Value("Telephone\\Phone1", null, JSONval(json, "phone", ""));
                    ret.set_Value("Email", null, JSONval(json, "email", ""));
                    ret.set_Value("Address\\Business\\Town", null, JSONval(json, "city", ""));
                    break;
            };
            return ret;
        }
        /// <summary>
        /// Extracts the array stored under field and splits it into one text piece per record. The
        /// offset field.Length + 4 skips the quote, the field name, the quote, the colon and the
        /// opening bracket. If the field is absent, an empty array comes back.
        /// </summary>
        private string[] JSONarray(string json, string field)
        {
            AddLogRow("Getting array from field " + field + " from json " + json, true);
            string ret = "";
            int i = json.IndexOf("\"" + field + "\":[");
            if (i == -1) { return new string[] { }; }
            ret = json.Substring(i + field.Length + 4);

            // going over the array to find position of last ]
            int no = 1;
            bool quots = false;
            for (i = 0; i < ret.Length; i++)
            {
                if (quots && ret[i] == '\\') { i++; continue; };
                if (ret[i] == '"') { quots = !quots; };
                if (ret[i] == '[' && !quots) { no++; };
                if (ret[i] == ']' && !quots) { no--; };
                if (no == 0) { break; };
            }
            ret = ret.Substring(0, i);
            // Splitting at '}' keeps the braces and commas from the other side. For example,
            // {"id":"1"},{"id":"2"} becomes {"id":"1" and ,{"id":"2". Those pieces still work with
            // JSONval, because it only searches for quoted keys.
            return ret.Split(new char[] { '}' }, StringSplitOptions.RemoveEmptyEntries);
        }
        /// <summary>
        /// Same construction as queryAccounts. The phone test covers five contact phone fields,
        /// including assistantphone, which testTels later does not check.
        /// </summary>
        private string queryContacts(string tel, string who, string where, string what)
        {
            string query = "SELECT firstname, phone, lastname, mobile, account_id, homephone, otherphone, email, mailingcity, id FROM contacts WHERE";
            if (tel != "") { query += string.Format(" phone LIKE '{0}' OR mobile LIKE '{0}' OR homephone LIKE '{0}' OR otherphone LIKE '{0}' OR assistantphone LIKE '{0}'", tel); };
            if (who != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += string.Format(" firstname LIKE '%{0}%' OR lastname LIKE '%{0}%'", who); };
            if (what != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += " email LIKE '%" + what + "%'"; };
            if (where != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += string.Format(" mailingcity LIKE '%{0}%' OR othercity LIKE '%{0}%' OR mailingzip LIKE '%{0}%' OR otherzip LIKE '%{0}%'", where); };
            AddLogRow("Going to query contacts: " + query, true);
            return query;
        }
        private string queryLeads(string tel, string who, string where, string what)
        {
            string query = "SELECT firstname, phone, lastname, mobile, company, email, city, id FROM leads WHERE";
            if (tel != "") { query += string.Format(" phone LIKE '{0}' OR mobile LIKE '{0}'", tel); };
            if (who != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += string.Format(" firstname LIKE '%{0}%' OR lastname LIKE '%{0}%' OR company LIKE '%{0}%'", who); };
            if (what != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += " email LIKE '%" + what + "%'"; };
            if (where != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += string.Format(" city LIKE '%{0}%' OR code LIKE '%{0}%'", where); };
            AddLogRow("Going to query leads: " + query, true);
            return query;
        }
        private string queryVendors(string tel, string who, string where, string what)
        {
            string query = "SELECT vendorname, phone, email, city, id FROM vendors WHERE";
            if (tel != "") { query += " phone LIKE '" + tel + "'"; };
            if (who != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += " vendorname LIKE '%" + who + "%'"; };
            if (what != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += " email LIKE '%" + what + "%'"; };
            if (where != "") { if (!query.EndsWith(" WHERE")) { query += " AND"; } query += string.Format(" city LIKE '%{0}%' OR postalcode LIKE '%{0}%'", where); };
            AddLogRow("Going to query vendors: " + query, true);
            return query;
        }
        /// <summary>
        /// Puts a backslash before backslash, NUL, line feed, carriage return, single quote, double
        /// quote and Ctrl-Z. Backslashes are replaced first so that the backslashes added by the
        /// later replacements are not doubled again.
        /// </summary>
        private string cleanText(string text)
        {
            string ret = text
                .Replace("\\", "\\\\")
                .Replace("\x00", "\\\x00")
                .Replace("\x0A", "\\\x0A")
                .Replace("\x0D", "\\\x0D")
                .Replace("\x27", "\\\x27")
                .Replace("\x22", "\\\x22")
                .Replace("\x1A", "\\\x1A");
            AddLogRow("Clean " + text + " is " + ret, true);
            return ret;
        }
        /// <summary>
        /// Runs one query per configured module and gathers matching Entities until MaxRows is
        /// reached. MaxRows defaults to 1 and is capped at 100. A search with no hits returns
        /// FAILURE/DATAERROR instead of an empty packet.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            dbPacket ret = null;
            int MaxRows = int.Parse(vars.get_Value("MaxRows", 1).ToString());
            if (MaxRows > 100) { MaxRows = 100; };
            string who = cleanText(vars.get_Value("Who", "").ToString());
            string where = cleanText(vars.get_Value("Where", "").ToString());
            string what = cleanText(vars.get_Value("What", "").ToString());
            // The telephone keeps only its digits. Other fields are escaped by cleanText.
            string tel = cleanTel(vars.get_Value("Telephone", "").ToString());
            if (tel != "")
            {
                // A leading 0 is dropped only when more than four digits remain, so a national
                // number also matches an international form. Then a % goes before each digit and
                // at the end. For example, "0301234" becomes "%3%0%1%2%3%4%", which matches stored
                // numbers containing spaces or dashes.
                if (tel.Length > 4 && tel[0] == '0') { tel = tel.Substring(1); };
                string temp = "";
                foreach (char c in tel)
                {
                    temp += "%" + c;
                };
                tel = temp + "%";

            };
            string query = "";
            foreach (dbPacket module in m_config.get_SubPacket("modules").SubPackets)
            {
                switch (module.Name.ToLower())
                {
                    case "accounts": query = queryAccounts(tel, who, where, what); break;
                    case "contacts": query = queryContacts(tel, who, where, what); break;
                    case "leads": query = queryLeads(tel, who, where, what); break;
                    case "vendors": query = queryVendors(tel, who, where, what); break;
                    default: break;
                };
                string response = getResponse(string.Format("operation=query&sessionName={0}&query={1};", sessionId, HttpUtility.UrlEncode(query)), false);
                string[] results = JSONarray(response, "result");
                // The server's LIKE can match digits scattered through a field, so testTels checks
                // each row again. Reaching MaxRows stops both this loop and the module loop.
                for (int i = 0; i < results.Length; i++)
                {
                    if (testTels(tel, results[i], module.Name))
                    {
                        if (ret == null) { ret = new dbPacket("Entities"); };
                        ret.SubPackets.Add(getContactForSearch(results[i], module.Name));
                        if (ret.SubPackets.Count >= MaxRows) { break; };
                    };
                };
                if (ret != null && ret.SubPackets.Count >= MaxRows) { break; };
            };
            if (ret == null) { return new dbResult("FAILURE", "DATAERROR", "No results"); };
            dbPacket res = new dbPacket("packet", "");
            res.SubPackets.Add(ret);
            return new dbResult("SUCCESS", res);
        }
        /// <summary>
        /// Return true if json entry <paramref name="jsonRec"/> contains searched number <paramref name="tel"/>
        /// we can't do this via api, because api only do "containing-search" for words, not for number sequences
        /// </summary>
        private bool testTels(string tel, string jsonRec, string module)
        {
            AddLogRow("Testing for " + tel + " in " + jsonRec + ", module is " + module, true);
            string h = cleanTel(tel);
            if (h == "") { return true; };
            switch (module.ToLower())
            {
                case "accounts": if (h != "" && cleanTel(JSONval(jsonRec, "phone", "")).Contains(h) || cleanTel(JSONval(jsonRec, "otherphone", "")).Contains(h)) { return true; }; break;
                case "contacts": if (tel != "" && cleanTel(JSONval(jsonRec, "phone", "")).Contains(h) || cleanTel(JSONval(jsonRec, "mobile", "")).Contains(h) || cleanTel(JSONval(jsonRec, "homephone", "")).Contains(h) || cleanTel(JSONval(jsonRec, "otherphone", "")).Contains(h)) { return true; }; break;
                case "leads": if (tel != "" && cleanTel(JSONval(jsonRec, "phone", "")).Contains(h) || cleanTel(JSONval(jsonRec, "mobile", "")).Contains(h)) { return true; }; break;
                case "vendors": if (tel != "" && cleanTel(JSONval(jsonRec, "phone", "")).Contains(h)) { return true; }; break;
            };
            return false;
        }

        /// <summary>
        /// Keeps only ASCII digits. For example, "+49 (30) 12-34" becomes "49301234".
        /// </summary>
        private string cleanTel(string dirtyTel)
        {
            string h = "";
            foreach (char c in dirtyTel)
            {
                if (c >= '0' && c <= '9') { h += c; };
            };
            return h;
        }
        protected override void initialize()
        {

        }
        /// <summary>
        /// Logs in as soon as the add-in loads. An exception from a failed login passes out of
        /// load.
        /// </summary>
        protected override void load()
        {
            login();
        }
        /// <summary>
        /// Wraps getResponseTry with a single recovery step. An empty reply, which includes any
        /// exception, or an INVALID_SESSIONID error code triggers a new login and one more try. The
        /// query text passed in is sent again as it is.
        /// </summary>
        private string getResponse(string query, bool post)
        {
            string res = getResponseTry(query, post);
            if (res == "" || (JSONval(res, "error/code", "") == "INVALID_SESSIONID"))
            {
                login();
                res = getResponseTry(query, post);
            };
            return res;
        }
        private string getResponseTry(string query, bool post)
        {
            try
            {
                AddLogRow("Going to get response to " + (post ? "(form data)" : query) + ", post is " + post, true);
                string res = "";
                UriBuilder address = new UriBuilder(m_config.get_Value("URL", "").ToString());
                if (!address.Path.EndsWith("/")) { address.Path += "/"; };
                address.Path += "webservice.php";
                // GET requests carry the parameters in the URL. POST requests send them as a form
                // body instead, which login uses so the access key is not part of the URL.
                if (!post) { address.Query = query; };
                HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(address.Uri);
                if (post)
                {
                    request.Method = "POST";
                    request.ContentLength = query.Length;
                    request.ContentType = "application/x-www-form-urlencoded";
                    TextWriter requestWriter = new StreamWriter(request.GetRequestStream());
                    requestWriter.Write(query);
                    requestWriter.Flush();
                    requestWriter.Close();
                };
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                using (TextReader responseReader = new StreamReader(response.GetResponseStream()))
                {
                    res = responseReader.ReadToEnd();
                };
                response.Close();
                AddLogRow("Got response of " + res, true);
                return res;
            }
            catch (Exception e)
            {
                AddLogRow("Exception while getting response: " + e.ToString(), true);
                return "";
            }
        }
        /// <summary>
        /// Uses the challenge/response login. The challenge token is joined with the access key and
        /// hashed with MD5, then sent as a lowercase hex string without dashes. getResponseTry is
        /// called directly because getResponse calls login on failure and would recurse.
        /// </summary>
        private void login()
        {
            AddLogRow("Going to login", true);
            string response = getResponseTry("operation=getchallenge&username=" + HttpUtility.UrlEncode(m_config.get_Value("Username", "").ToString()), false);
            if (Convert.ToBoolean(JSONval(response, "success", "false")))
            {
                AddLogRow("Going to actually login", true);
                MD5 hash = MD5.Create();
                // The encrypted key setting is used first. The plain AccessKey is the fallback
                // when decryption gives an empty string.
                string n = Helper.DecryptAES(m_config.get_Value("EncryptedAccessKey", "").ToString(), "vtiger");
                if (n == "") { n = m_config.get_Value("AccessKey", "").ToString(); };
                string encrypted = BitConverter.ToString(hash.ComputeHash(Encoding.ASCII.GetBytes(JSONval(response, "result/token", "") + n))).Replace("-", "").ToLower();
                response = getResponseTry("operation=login&username=" + HttpUtility.UrlEncode(m_config.get_Value("Username", "").ToString()) + "&accessKey=" + encrypted, true);
            };
            // A failed challenge skips the login request, so this test also catches it. The raw
            // reply is attached to the exception's Data under "Response".
            if (!Convert.ToBoolean(JSONval(response, "success", "false")))
            {
                AddLogRow("Couldn't login " + response, true);
                throw new Exception("Login failed. Unexpected response. Check the URL.") {Data = {{"Response", response}}};
            };

            sessionId = JSONval(response, "result/sessionName", "");

        }
        private void logout()
        {
            // The server is only contacted when a session exists. The field is cleared in every
            // case.
            if (sessionId != "") { getResponse(string.Format("operation=logout&sessionName={0}", sessionId), false); };
            sessionId = "";
        }
        /// <summary>
        /// Finds the first occurrence of the quoted key anywhere in the text and reads the value
        /// after its colon. A path like "result/token" recurses into the object under "result" with
        /// "token". Any missing piece returns def.
        /// </summary>
        private string JSONval(string json, string path, string def)
        {
            AddLogRow("Looking for " + path + " in " + json + ", defaulting to " + def, true);
            string tofind = "";
            if (path.Contains("/")) { tofind = path.Substring(0, path.IndexOf('/')); } else { tofind = path; };
            if (!json.Contains(string.Format("\"{0}\"", tofind))) { return def; };
            json = json.Substring(json.IndexOf(string.Format("\"{0}\"", tofind)));
            if (!json.Contains("\":")) { return def; };
            json = json.Substring(json.IndexOf("\":") + 2);

            char h = json[0];

            switch (h)
            {
                // Scans to the closing quote, skipping the character after each backslash. The
                // value is kept with both quotes so it can be unescaped at the end.
                case '"': // string value
                    if (!json.Substring(1).Contains("\"")) { return def; };
                    int end = 1;
                    while (end < json.Length && json[end] != '"') { end += (json[end] == '\\') ? 2 : 1; };
                    if (end >= json.Length) { return def; };
                    json = json.Substring(0, end + 1);
                    break;
                // Copies characters while counting braces outside strings and stops once the first
                // object closes. The recursive call then searches only inside this object.
                case '{': // object value, we just grab and continue the path
                    string subjson = "";
                    int no = 0;
                    bool quots = false;
                    foreach (char c in json)
                    {
                        subjson += c;
                        switch (c)
                        {
                            case '{':
                                if (!quots) { no++; };
                                break;
                            case '}':
                                if (!quots) { no--; };
                                break;
                            case '"':
                                quots = !quots; break;
                            case '|': break;
                        };
                        if (no == 0) { break; };
                    };
                    json = subjson;
                    break;
                // true, false, numbers and null run up to the next comma. Without any comma the
                // default is returned.
                default: // plain (true|false|number) value
                    if (!json.Contains(",")) { return def; };
                    json = json.Substring(0, json.IndexOf(','));
                    break;
            };

            if (path.Contains("/")) { return JSONval(json, path.Substring(path.IndexOf('/') + 1), def); };
            if (json[0] == '"') { return JsonConvert.DeserializeObject<string>(json); };
            return json;
        }
        /// <summary>
        /// Session name sent with every request after login. An empty value means not logged in.
        /// </summary>
        private string sessionId = "";
        protected override void unload()
        {
            AddLogRow("unloading", true);
            logout();
        }
        /// <summary>
        /// The dialog edits the passed packet. cfg is replaced only when the user confirms with OK.
        /// </summary>
        protected override DialogResult configure(ref dbPacket cfg)
        {
            frmCfgvtiger f = new frmCfgvtiger();
            f.Config = cfg;

            DialogResult res = f.ShowDialog();
            if (res == DialogResult.OK)
            {
                cfg = f.Config;
            };
            return res;
        }
        /// <summary>
        /// Property names are matched without regard to case. The configuration page is created
        /// once and reused. "capabilities" reports that this source supports caching.
        /// </summary>
        protected override Object getProperty(String prop)
        {
            switch (prop.ToLower())
            {
                case "cfgvtiger":
                    {
                        if (pagevtiger == null) { pagevtiger = new cfgvtiger(); };
                        return pagevtiger;
                    }
                case "capabilities": return new dbPacket("Capabilities", "Cache=Yes");
            };
            return null;
        }
        private cfgvtiger pagevtiger;
        /// <summary>
        /// Maps a full record, from a cache page or a retrieve, to an Entity with more fields than
        /// a search result, such as addresses and notes. module is the Id prefix letter in either
        /// case, and any other letter gives only an Id.
        /// </summary>
        private dbPacket getContactForCache(string json, char module)
        {
            dbPacket ret = new dbPacket("Entity");
            string id = JSONval(json, "id", "");
            ret.set_Value("Id", null, module + id);
            switch (module)
            {
                case 'C':
                case 'c':
                    string account = JSONval(json, "account_id", "");
                    // The linked account is only retrieved when the contact has one, which saves a
                    // request for contacts without a company.
                    if (account != "")
                    {
                        string accountEntity = getResponse(string.Format("operation=retrieve&sessionName={0}&id={1}", sessionId, JSONval(json, "account_id", "")), false);
                        ret.set_Value("CompanyName", null, JSONval(accountEntity, "accountname", ""));
                    }
                    ret.set_Value("ContactType", null, "Contact");
                    ret.set_Value("ContactName", null, (JSONval(json, "firstname", "") + " " + JSONval(json, "lastname", "")).Trim());
                    ret.set_Value("Telephone\\Phone1", null, JSONval(json, "phone", ""));
                    ret.set_Value("Telephone\\Mobile", null, JSONval(json, "mobile", ""));
                    ret.set_Value("Telephone\\Home", null, JSONval(json, "homephone", ""));
                    ret.set_Value("Telephone\\Phone2", null, JSONval(json, "otherphone", ""));
                    ret.set_Value("Email", null, JSONval(json, "email", ""));
                    ret.set_Value("Address\\Business\\Street", null, JSONval(json, "mailingstreet", ""));
                    ret.set_Value("Address\\Business\\Town", null, JSONval(json, "mailingcity", ""));
                    ret.set_Value("Address\\Business\\State", null, JSONval(json, "mailingstate", ""));
                    ret.set_Value("Address\\Business\\PostalCode", null, JSONval(json, "mailingzip", ""));
                    ret.set_Value("Address\\Business\\Country", null, JSONval(json, "mailingcountry", ""));
                    ret.set_Value("Address\\Other\\Street", null, JSONval(json, "otherstreet", ""));
                    ret.set_Value("Address\\Other\\Town", null, JSONval(json, "othercity", ""));
                    ret.set_Value("Address\\Other\\State", null, JSONval(json, "otherstate", ""));
                    ret.set_Value("Address\\Other\\PostalCode", null, JSONval(json, "otherzip", ""));
                    ret.set_Value("Address\\Other\\Country", null, JSONval(json, "othercountry", ""));
                    ret.set_Value("Notes", null, JSONval(json, "description", ""));
                    break;
                case 'A':
                case 'a':
                    ret.set_Value("CompanyName", null, JSONval(json, "accountname", ""));
                    ret.set_Value("ContactType", null, "Company");
                    ret.set_Value("Telephone\\Phone1", null, JSONval(json, "phone", ""));
                    ret.set_Value("Telephone\\Phone2", null, JSONval(json, "otherphone", ""));
                    ret.set_Value("Email", null, JSONval(json, "email1", ""));
                    // email1 wins. email2 is only used when email1 is empty.
                    if (JSONval(json, "email1", "") == "") { ret.set_Value("Email", null, JSONval(json, "email2", "")); };
                    ret.set_Value("Notes", null, JSONval(json, "description", ""));
                    ret.set_Value("Address\\Business\\Street", null, JSONval(json, "bill_street", ""));
                    ret.set_Value("Address\\Business\\Town", null, JSONval(json, "bill_city", ""));
                    ret.set_Value("Address\\Business\\State", null, JSONval(json, "bill_state", ""));
                    ret.set_Value("Address\\Business\\PostalCode", null, JSONval(json, "bill_code", ""));
                    ret.set_Value("Address\\Business\\Country", null, JSONval(json, "bill_country", ""));
                    ret.set_Value("Address\\Shipping\\Street", null, JSONval(json, "ship_street", ""));
                    ret.set_Value("Address\\Shipping\\Town", null, JSONval(json, "ship_city", ""));
                    ret.set_Value("Address\\Shipping\\State", null, JSONval(json, "ship_state", ""));
                    ret.set_Value("Address\\Shipping\\PostalCode", null, JSONval(json, "ship_code", ""));
                    ret.set_Value("Address\\Shipping\\Country", null, JSONval(json, "ship_country", ""));
                    break;
                case 'L':
                case 'l':
                    ret.set_Value("CompanyName", null, JSONval(json, "company", ""));
                    ret.set_Value("ContactType", null, "Contact");
                    ret.set_Value("ContactName", null, (JSONval(json, "firstname", "") + " " + JSONval(json, "lastname", "")).Trim());
                    ret.set_Value("Telephone\\Phone1", null, JSONval(json, "phone", ""));
                    ret.set_Value("Telephone\\Mobile", null, JSONval(json, "mobile", ""));
                    ret.set_Value("Email", null, JSONval(json, "email", ""));
                    ret.set_Value("Website", null, JSONval(json, "website", ""));
                    ret.set_Value("Notes", null, JSONval(json, "description", ""));
                    ret.set_Value("Address\\Business\\Street", null, JSONval(json, "lane", ""));
                    ret.set_Value("Address\\Business\\Town", null, JSONval(json, "city", ""));
                    ret.set_Value("Address\\Business\\State", null, JSONval(json, "state", ""));
                    ret.set_Value("Address\\Business\\PostalCode", null, JSONval(json, "code", ""));
                    ret.set_Value("Address\\Business\\Country", null, JSONval(json, "country", ""));
                    break;
                case 'V':
                case 'v':
                    ret.set_Value("CompanyName", null, JSONval(json, "vendorname", ""));
                    ret.set_Value("ContactType", null, "Company");
                    ret.set_Value("Telephone\\Phone1", null, JSONval(json, "phone", ""));
                    ret.set_Value("Email", null, JSONval(json, "email", ""));
                    ret.set_Value("Website", null, JSONval(json, "website", ""));
                    ret.set_Value("Notes", null, JSONval(json, "description", ""));
                    ret.set_Value("Address\\Business\\Street", null, JSONval(json, "street", ""));
                    ret.set_Value("Address\\Business\\Town", null, JSONval(json, "city", ""));
                    ret.set_Value("Address\\Business\\State", null, JSONval(json, "state", ""));
                    ret.set_Value("Address\\Business\\PostalCode", null, JSONval(json, "postalcode", ""));
                    ret.set_Value("Address\\Business\\Country", null, JSONval(json, "country", ""));
                    break;
            };
            return ret;
        }
        /// <summary>
        /// The prefix letter picks the mapping, and the rest of the Id is the server's record id.
        /// For example, "C12x7" retrieves "12x7" and maps it as a contact.
        /// </summary>
        protected override dbPacket getContactData(String id)
        {
            return getContactForCache(getResponse(string.Format("operation=retrieve&sessionName={0}&id={1}", sessionId, id.Substring(1)), false), id[0]);
        }

        /// <summary>
        /// Opens the contact in the CRM web interface.
        /// </summary>
        protected override dbResult actShowContact(String id)
        {
            string crmModule = "";
            // An unknown prefix leaves crmModule empty, and the URL is still opened with an empty
            // module parameter.
            switch (id[0])
            {
                case 'a':
                case 'A': crmModule = "Accounts"; break;
                case 'c':
                case 'C': crmModule = "Contacts"; break;
                case 'l':
                case 'L': crmModule = "Leads"; break;
                case 'v':
                case 'V': crmModule = "Vendors"; break;
            }
            string url = m_config.get_Value("URL", "").ToString();
            if (!url.EndsWith("/")) { url += "/"; };
            AddLogRow("Showing contact " + url + ", " + crmModule + ", " + id.Substring(1), true);
            // The record number is the part of the Id after the first 'x'. For example, "A11x5"
            // gives record=5. Unix needs xdg-open to reach the browser. Elsewhere the URL is
            // passed straight to Process.Start.
            if (Environment.OSVersion.Platform == PlatformID.Unix) Process.Start("xdg-open", string.Format("{0}index.php?module={1}&action=DetailView&record={2}", url, crmModule, id.Substring(id.IndexOf('x') + 1))); else Process.Start(string.Format("{0}index.php?module={1}&action=DetailView&record={2}", url, crmModule, id.Substring(id.IndexOf('x') + 1)));
            return errSuccess;
        }
    }
}
