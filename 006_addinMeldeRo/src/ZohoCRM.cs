/*
 * Serves contact lookups from Zoho CRM by calling its XML getSearchRecords and getRecords
 * endpoints and mapping each returned row into an Entity packet. find runs one search per
 * configured module until maxRows entities pass the phone check. cacheStart, repeated cacheRecord
 * calls and cacheStop stream every record of every configured module one at a time, fetching 200
 * per request. Both paths share getResponse for the HTTP call and XML parse, getXml for field
 * reads, and per-module mappers that give each entity an Id prefixed with A, C, L or S.
 * actShowContact reads that prefix back to open the matching record page in a browser.
 */
using System;
using System.Xml;
using System.Drawing;
using UCClient;
using System.Web;
using System.Net;
using System.IO;

namespace addinMeldeRo
{
    public class ZohoCRM : addinMeldeRo.ContactsBase
    {
        /// <summary>
        /// Built on first use by m_configurationControls and returned on every later call.
        /// </summary>
        private UCClient.dbPacket _configControls;
        /// <summary>
        /// Names the four Zoho modules that the mapping switches below handle by string.
        /// </summary>
        internal enum Modules
        {
            Leads,
            Accounts,
            Contacts,
            Cases
        }
        /// <summary>
        /// Result element of the last fetched page; cacheRecord removes its children one by one and
        /// fetches again once it is null or empty.
        /// </summary>
        private XmlElement cacheEntries = null;
        /// <summary>
        /// fromIndex for the next getRecords call of the current module; after each fetch it is
        /// reduced by the shortfall of the returned page, so a value of the form 200k+1 means the
        /// last page was full.
        /// </summary>
        private int cachePage = 0;
        /// <summary>
        /// Modules still to be streamed, taken from the configured Modules subpacket; cacheRecord
        /// removes the first child each time it starts a module, so an empty packet means the
        /// stream is done.
        /// </summary>
        private UCClient.dbPacket cacheModules = null;
        private cfgZohoCRM pageZohoCRM = null;
        /// <summary>
        /// Module being streamed, with its first letter upper-case and the rest lower-case, as used
        /// in the URL path and passed to getContactForCache.
        /// </summary>
        private string cacheModule = "";


        /// <summary>
        /// No image is offered for any type or state; null is returned for every request.
        /// </summary>
        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        protected override Image icon16
        {
            get { return Properties.Resources.ZohoCRM16.ToBitmap(); }
        }
        protected override Image icon32
        {
            get { return Properties.Resources.ZohoCRM32.ToBitmap(); }
        }
        protected override string name
        {
            get { return "Zoho CRM"; }
        }
        /// <summary>
        /// Describes one configuration page whose Id, cfgZohoCRM, is the property name getProperty
        /// answers with the page control.
        /// </summary>
        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                    _configControls = new UCClient.dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgZohoCRM</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                return _configControls;
            }
        }
 
        /// <summary>
        /// Returns the next record of the stream, loading pages until a row is available or every
        /// module is used up, in which case a success carrying Eof=1 is returned. cacheStart must
        /// run first so that cacheModules is set.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            XmlDocument response = new XmlDocument();
            while ((cacheEntries == null) || (cacheEntries.ChildNodes.Count == 0))
            {
                // A page that is non-null but emptied, with cachePage at 200k+1, means the
                // previous page was full, so the same module may hold more rows. Example: a full
                // first page leaves cachePage at 1+200-0=201, so rows 201 to 400 are requested
                // next.
                if ((cacheEntries != null) && (cachePage > 1) && ((cachePage % 200) == 1))
                {
                    response = getResponse(string.Format(
                        m_config.get_Value("URL", "https://crm.zoho.com") + @"/crm/private/xml/{0}/getRecords?newFormat=1&authtoken={1}&scope=crmapi&selectColumns=All&fromIndex={2}&toIndex={3}",
                        cacheModule, m_config.get_Value("AuthToken", "").ToString(), cachePage, cachePage + 199), false);
                    cachePage += 200;
                }
                else
                {
                    // Otherwise the module is finished (short page, nodata reply, or none started
                    // yet) and the next configured module is taken.
                    if (cacheModules.SubPackets.Count == 0)
                        return new dbResult("SUCCESS", new dbValues("Eof=1"));
                    cacheModule = cacheModules.SubPackets[0].Name;
                    // Normalizes case for the URL path, e.g. contacts or CONTACTS both become
                    // Contacts.
                    cacheModule = string.Format("{0}{1}", cacheModule.Substring(0, 1).ToUpper(), cacheModule.Substring(1).ToLower());
                    // Removing the taken module is what moves the stream forward; without it the
                    // same module would be restarted on every pass.
                    cacheModules.SubPackets[0].RemoveFromParent();
                    // Zoho record indexes start at 1, so each module starts at row 1.
                    cachePage = 1;

                    response = getResponse(string.Format(
                        m_config.get_Value("URL", "https://crm.zoho.com") + @"/crm/private/xml/{0}/getRecords?newFormat=1&authtoken={1}&scope=crmapi&selectColumns=All&fromIndex={2}&toIndex={3}", 
                        cacheModule, m_config.get_Value("AuthToken", "").ToString(), cachePage, cachePage + 199), false);
                    cachePage += 200;
                }
                if (response != null)
                {
                    // A nodata reply clears the page so that the loop goes on to the next module.
                    if (response.SelectSingleNode("response/nodata") != null)
                        cacheEntries = null;
                    else
                    {
                        cacheEntries = (XmlElement)response.SelectSingleNode("response/result/*");
                        // Pulls cachePage back by the number of missing rows. Example: 150 rows
                        // from a request at 1 give 201-50=151, and 151 % 200 is 151, so on the
                        // next pass the module counts as finished.
                        cachePage -= 200 - cacheEntries.ChildNodes.Count;
                    }
                }
            }
            // Clones the first row before removing it from the page, then maps the clone.
            XmlElement record = (XmlElement)cacheEntries.ChildNodes[0].Clone();
            cacheEntries.RemoveChild(cacheEntries.ChildNodes[0]);
            return new dbResult("SUCCESS", getContactForCache(record, cacheModule));
        }
        protected override void cacheStart()
        {
            // cacheRecord removes modules from this packet as it works through them; the stream
            // starts with no page and no module, so the first cacheRecord call begins the first
            // module.
            cacheModules = m_config.get_SubPacket("Modules", false).Clone("");
            cacheEntries = null;
            cacheModule = "";
            cachePage = 0;
        }
        protected override void cacheStop()
        {
            // Drops all stream state; cacheRecord needs a new cacheStart after this.
            cacheModules = null;
            cacheEntries = null;
            cacheModule = "";
            cachePage = 0;
        }

        /// <summary>
        /// Builds the select and search part of a getSearchRecords query for Accounts. Only the
        /// first non-empty criterion is used, in the order tel, who, where, what. The closing
        /// parenthesis travels inside q and is URL-encoded with the condition, while the opening
        /// one stays literal. tel arrives already wrapped in asterisks by find, so only the text
        /// criteria get * added here.
        /// </summary>
        private string queryAccounts(string tel, string who, string where, string what)
        {
            string q = "";
            if (tel != "")
                q = string.Format("Phone|contains|{0})", tel);
            else if (who != "")
                q = string.Format("Account Name|contains|*{0}*)", who);
            else if (where != "")
                q = string.Format("Billing City|contains|*{0}*)", where);
            else if (what != "")
                q = string.Format("Website|contains|*{0}*)", what);
            return "selectColumns=Accounts(Account Name,Phone,Billing City)&searchCondition=(" + HttpUtility.UrlEncode(q);
        }
        /// <summary>
        /// Maps a search row to an Entity packet, choosing fields by module name in any case; an
        /// unknown module yields an Entity with no values. The Id letter prefix is what
        /// actShowContact later decodes. Unlike getContactForCache, names are not trimmed, so a
        /// missing first name leaves a leading space.
        /// </summary>
        private dbPacket getContactForSearch(XmlElement record, string type)
        {
            dbPacket contact = new dbPacket("Entity");
            switch (type.ToUpperInvariant())
            {
                case "ACCOUNTS":
                    contact.set_Value("Id", null, "A" + getXml(record, "FL[@val='ACCOUNTID']", ""));
                    contact.set_Value("CompanyName", null, getXml(record, "FL[@val='Account Name']", ""));
                    contact.set_Value("ContactType", null, "Company");
                    // Accounts keep their number under Telephone\Phone, where the other modules
                    // use Telephone\Phone1.
                    contact.set_Value(@"Telephone\Phone", null, getXml(record, "FL[@val='Phone']", ""));
                    contact.set_Value(@"Address\Business\Town", null, getXml(record, "FL[@val='Billing City']", ""));
                    break;
                case "CONTACTS":
                    contact.set_Value("Id", null, "C" + getXml(record, "FL[@val='CONTACTID']", ""));
                    contact.set_Value("CompanyName", null, getXml(record, "FL[@val='Account Name']", ""));
                    contact.set_Value("ContactType", null, "Contact");
                    contact.set_Value("ContactName", null, getXml(record, "FL[@val='First Name']", "") + " " + getXml(record, "FL[@val='Last Name']", ""));
                    contact.set_Value(@"Telephone\Phone1", null, getXml(record, "FL[@val='Phone']", ""));
                    contact.set_Value(@"Telephone\Mobile", null, getXml(record, "FL[@val='Mobile']", ""));
                    contact.set_Value(@"Telephone\Home", null, getXml(record, "FL[@val='Home Phone']", ""));
                    contact.set_Value(@"Telephone\Phone2", null, getXml(record, "FL[@val='Other Phone']", ""));
                    contact.set_Value(@"Telephone\Assistant", null, getXml(record, "FL[@val='Asst Phone']", ""));
                    contact.set_Value(@"Email", null, getXml(record, "FL[@val='Email']", ""));
                    contact.set_Value(@"Address\Business\Town", null, getXml(record, "FL[@val='Mailing City']", ""));
                    break;
                case "LEADS":
                    contact.set_Value("Id", null, "L" + getXml(record, "FL[@val='LEADID']", ""));
                    contact.set_Value("CompanyName", null, getXml(record, "FL[@val='Company']", ""));
                    contact.set_Value("ContactType", null, "Contact");
                    contact.set_Value("ContactName", null, getXml(record, "FL[@val='First Name']", "") + " " + getXml(record, "FL[@val='Last Name']", ""));
                    contact.set_Value(@"Telephone\Phone1", null, getXml(record, "FL[@val='Phone']", ""));
                    contact.set_Value(@"Email", null, getXml(record, "FL[@val='Email']", ""));
                    contact.set_Value(@"Address\Business\Town", null, getXml(record, "FL[@val='City']", ""));
                    break;
                case "CASES":
                    contact.set_Value("Id", null, "S" + getXml(record, "FL[@val='CASEID']", ""));
                    contact.set_Value("CompanyName", null, "Case " + getXml(record, "FL[@val='Case Number']", ""));
                    contact.set_Value("ContactType", null, "Company");
                    contact.set_Value(@"Telephone\Phone1", null, getXml(record, "FL[@val='Phone']", ""));
                    contact.set_Value(@"Email", null, getXml(record, "FL[@val='Email']", ""));
                    break;
                default:
                    break;
            }
            return contact;
        }
        /// <summary>
        /// Pulls the items of a named JSON array by plain string search. The text after "field":[
        /// is cut at the first ']' and split on '}', so each item keeps its leading comma and
        /// opening brace but loses its closing brace. Example: field rows in
        /// {"rows":[{"a":1},{"a":2}]} gives {"a":1 and ,{"a":2. A missing field gives an empty
        /// array.
        /// </summary>
        private string[] JSONarray(string json, string field)
        {
            string s = "";
            int x = json.IndexOf("\"" + field + "\":[");
            if (x == -1) return new string[] { };
            // Skips the field name plus its two quotes, the colon and the bracket, hence Length +
            // 4.
            s = json.Substring(x + field.Length + 4);
            s = s.Substring(0, s.IndexOf("]"));
            return s.Split(new char[] { '}' }, StringSplitOptions.RemoveEmptyEntries);
        }
        /// <summary>
        /// Same pattern as queryAccounts, searching Last Name, Mailing City and Email for contacts.
        /// </summary>
        private string queryContacts(string tel, string who, string where, string what)
        {
            string q = "";
            if (tel != "")
                q = string.Format("Phone|contains|{0})", tel);
            else if (who != "")
                q = string.Format("Last Name|contains|*{0}*)", who);
            else if (where != "")
                q = string.Format("Mailing City|contains|*{0}*)", where);
            else if (what != "")
                q = string.Format("Email|contains|*{0}*)", what);
            return "selectColumns=Contact(Account Name,First Name,Last Name,Email,Phone,Other Phone,Home Phone,Mobile,Asst Phone,Mailing City)&searchCondition=(" + HttpUtility.UrlEncode(q);
        }
        /// <summary>
        /// Same pattern as queryAccounts, searching Lead Name, City and Email for leads.
        /// </summary>
        private string queryLeads(string tel, string who, string where, string what)
        {
            string q = "";
            if (tel != "")
                q = string.Format("Phone|contains|{0})", tel);
            else if (who != "")
                q = string.Format("Lead Name|contains|*{0}*)", who);
            else if (where != "")
                q = string.Format("City|contains|*{0}*)", where);
            else if (what != "")
                q = string.Format("Email|contains|*{0}*)", what);
            return "selectColumns=Leads(Company,First Name,Last Name,Email,Phone,Mobile,City)&searchCondition=(" + HttpUtility.UrlEncode(q);
        }
        /// <summary>
        /// Cases have no location criterion, so where is ignored; a call with only where set leaves
        /// q empty.
        /// </summary>
        private string queryCases(string tel, string who, string where, string what)
        {
            string q = "";
            if (tel != "")
                q = string.Format("Phone|contains|{0})", tel);
            else if (who != "")
                q = string.Format("Account Name|contains|*{0}*)", who);
            else if (what != "")
                q = string.Format("Email|contains|*{0}*)", what);
            return "selectColumns=Cases(Case Number,Related To,Account Name,Phone,Email)&searchCondition=(" + HttpUtility.UrlEncode(q);
        }

        /// <summary>
        /// Searches each configured module in turn and collects matching rows into an Entities
        /// packet, stopping once maxRows are gathered across all modules. Returns FAILURE with
        /// DATAERROR when nothing matched.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            dbPacket contacts = null;
            XmlDocument response;
            // MaxRows defaults to 1 and is capped at 100; a value of zero or less still returns
            // the first match, because the count check runs after each add.
            int maxRows = int.Parse(vars.get_Value("MaxRows", 1).ToString());
            if (maxRows > 100)
                maxRows = 100;
            string who = vars.get_Value("Who", "").ToString();
            string where = vars.get_Value("Where", "").ToString();
            string what = vars.get_Value("What", "").ToString();
            string tel = cleanTel(vars.get_Value("Telephone", "").ToString());
            // Prepare Tel for query by adding asterisks around every digit.
            if (tel != "")
            {
                // Remove trunk code from international tels
                if ((tel.Length > 4) && (tel[0] == '0'))
                    tel = tel.Substring(1);
                
                // Example: 030 1234 cleans to 0301234, loses its leading 0 to become 301234, and
                // ends as *3*0*1*2*3*4*, a pattern with a * wildcard before, between and after the
                // digits.
                string rep = "";
                foreach (char c in tel)
                {
                    rep += "*" + c;
                }
                tel = rep + "*";
            }

            string q = "";
            // Module names come from the modules subpacket of the configuration; each child's name
            // picks the query builder and forms the URL path.
            foreach (dbPacket module in m_config.get_SubPacket("modules", false).SubPackets)
            {
                switch(module.Name.ToUpperInvariant())
                {
                    case "ACCOUNTS":
                        q = queryAccounts(tel, who, where, what);
                        break;
                    case "CONTACTS":
                        q = queryContacts(tel, who, where, what);
                        break;
                    case "LEADS":
                        q = queryLeads(tel, who, where, what);
                        break;
                    case "CASES":
                        q = queryCases(tel, who, where, what);
                        break;
                    default:
                        break;
                }
                // The module name is capitalized here the same way cacheRecord does it.
                response = getResponse(string.Format(
                    m_config.get_Value("URL", "https://crm.zoho.com") + @"/crm/private/xml/{0}{1}/getSearchRecords?authtoken={2}&scope=crmapi&{3}", 
                    module.Name.Substring(0, 1).ToUpper(), module.Name.Substring(1).ToLower(), 
                    m_config.get_Value("AuthToken", "").ToString(), q), false);
                // Each search hit is a row element under the module's result element.
                foreach (XmlElement record in response.SelectNodes("response/result/*/row"))
                {
                    // The wildcard pattern matches loosely, so testTels rechecks the plain digits
                    // against the record's phone fields.
                    if (testTels(tel, record, module.Name))
                    {
                        if (contacts == null)
                            contacts = new dbPacket("Entities");
                        contacts.SubPackets.Add(getContactForSearch(record, module.Name));
                        if (contacts.SubPackets.Count >= maxRows)
                            break;
                    }
                }
                // Ends the module loop as well, so no further modules are queried once the limit
                // is met.
                if (contacts != null && (contacts.SubPackets.Count >= maxRows))
                    break;
            }
            if (contacts == null)
                return new dbResult("FAILURE", "DATAERROR", "No results");
            // Wraps Entities in a packet element as the result payload.
            dbPacket results = new dbPacket("packet", "");
            results.SubPackets.Add(contacts);
            return new dbResult("SUCCESS", results);
        }

        /// <summary>
        /// Accepts a row when no telephone was searched, or when the searched digits appear as one
        /// unbroken run in one of the module's phone fields after those are reduced to digits. tel
        /// here is the asterisk pattern, and cleaning it gives back the plain digits. Contacts
        /// check Phone, Mobile, Home Phone and Other Phone; leads check Phone and Mobile; accounts
        /// and cases check Phone only; any other module is rejected.
        /// </summary>
        bool testTels(string tel, XmlElement record, string module)
        {
            string cleanedTel = cleanTel(tel);
            if (cleanedTel == "")
                return true;
            switch (module.ToLower())
            {
                case "accounts":
                    if ((cleanedTel != "") && cleanTel(getXml(record, "FL[@val='Phone']", "")).Contains(cleanedTel))
                        return true;
                    break;
                case "contacts":
                    if ((tel != "") && (cleanTel(getXml(record, "FL[@val='Phone']", "")).Contains(cleanedTel) ||
                        cleanTel(getXml(record, "FL[@val='Mobile']", "")).Contains(cleanedTel) || 
                        cleanTel(getXml(record, "FL[@val='Home Phone']", "")).Contains(cleanedTel) ||
                        cleanTel(getXml(record, "FL[@val='Other Phone']", "")).Contains(cleanedTel)))
                        return true;
                    break;
                case "leads":
                    if ((tel != "") && (cleanTel(getXml(record, "FL[@val='Phone']", "")).Contains(cleanedTel) ||
                        cleanTel(getXml(record, "FL[@val='Mobile']", "")).Contains(cleanedTel)))
                        return true;
                    break;
                case "cases":
                    if ((tel != "") && cleanTel(getXml(record, "FL[@val='Phone']", "")).Contains(cleanedTel))
                        return true;
                    break;
                default:
                    return false;
            }
            return false;
        }
        /// <summary>
        /// Keeps only the ASCII digits 0 to 9, e.g. +49 (30) 12-34 gives 49301234.
        /// </summary>
        string cleanTel(string dirtyTel)
        {
            string s = "";
            foreach (char c in dirtyTel)
            {
                if ((c >= '0') && (c <= '9'))
                    s += c;
            }
            return s;
        }

        /// <summary>
        /// Stops start-up with a logged message when no AuthToken is configured, since every
        /// request carries it.
        /// </summary>
        protected override void initialize()
        {
            if (string.IsNullOrEmpty(m_config.get_Value("AuthToken", null).ToString()))
            {
                AddLogRow("Initialize failed. Authentication token is not set.");
                throw new Exception("Authentication token is not set.");
            }
        }
        protected override void load()
        {
        }
        /// <summary>
        /// Sends the request and parses the whole reply as XML. Each caller here passes post as
        /// false, so the query goes as a GET URL; with post true the same text is also written as a
        /// form body. GetResponse throws WebException on an error status, so a failed call ends the
        /// caller rather than returning null.
        /// </summary>
        private XmlDocument getResponse(string query, bool post)
        {
            // Create a request for the URL.
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(query);

            // Set the content length in the request headers
            if (post)
            {
                request.Method = "POST";
                request.ContentLength = query.Length;
                request.ContentType = @"application/x-www-form-urlencoded";

                TextWriter body = new StreamWriter(request.GetRequestStream());
                body.Write(query);
                body.Flush();
                body.Close();
            }

            // Get the response.
            HttpWebResponse response = (HttpWebResponse)request.GetResponse();
            XmlDocument xml = new XmlDocument();
            // Leaves external entities and DTDs referenced by the reply unresolved.
            xml.XmlResolver = null;
            // The finally closes the response even when the body is not valid XML.
            try
            {
                xml.Load(response.GetResponseStream());
            }
            finally
            {
                // Close the response.
                response.Close();
            }

            return xml;
        }
        /// <summary>
        /// Reads the text of the first node matching xpath under the row, or def when none matches.
        /// Fields are FL elements keyed by their val attribute.
        /// </summary>
        private string getXml(XmlElement row, string xpath,string def)
        {
            XmlElement element = (XmlElement)row.SelectSingleNode(xpath);
            if (element == null)
                return def;
            return element.InnerText;
        }
        protected override void unload()
        {
        }
        /// <summary>
        /// Edits a configuration in a modal dialog; cfg is replaced by the dialog's Config only on
        /// OK, so a cancel leaves the caller's packet as it was.
        /// </summary>
        protected override System.Windows.Forms.DialogResult configure(ref UCClient.dbPacket cfg)
        {
            frmCfgZohoCRM cfgUI;
            cfgUI = new frmCfgZohoCRM();
            cfgUI.Config = cfg;
            System.Windows.Forms.DialogResult result = cfgUI.ShowDialog();
            if (result == System.Windows.Forms.DialogResult.OK)
                cfg = cfgUI.Config;
            return result;
        }
        /// <summary>
        /// Property names match in any case. The configuration page control is created once and
        /// reused; capabilities reports Cache=Yes, which the cacheStart, cacheRecord and cacheStop
        /// overrides serve.
        /// </summary>
        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                case "cfgzohocrm":
                    if (pageZohoCRM == null)
                        pageZohoCRM = new cfgZohoCRM();
                    return pageZohoCRM;
                case "capabilities":
                    return new dbPacket("Capabilities", "Cache=Yes");
                default:
                    return null;
            }
        }

        /// <summary>
        /// Maps a full getRecords row to an Entity for the cache, matching module names in any
        /// case. It carries more fields than getContactForSearch, namely shipping town for accounts
        /// and mobile for leads, and names are trimmed so a missing first or last name leaves no
        /// stray space.
        /// </summary>
        private dbPacket getContactForCache(XmlElement record, string module)
        {
            dbPacket contact = new dbPacket("Entity");
            switch (module.ToLower())
            {
                case "accounts":
                    contact.set_Value("Id", null, "A" + getXml(record, "FL[@val='ACCOUNTID']", ""));
                    contact.set_Value("CompanyName", null, getXml(record, "FL[@val='Account Name']", ""));
                    contact.set_Value("ContactType", null, "Company");
                    contact.set_Value(@"Telephone\Phone", null, getXml(record, "FL[@val='Phone']", ""));
                    contact.set_Value(@"Address\Business\Town", null, getXml(record, "FL[@val='Billing City']", ""));
                    contact.set_Value(@"Address\Shipping\Town", null, getXml(record, "FL[@val='Shipping City']", ""));
                    break;
                case "contacts":
                    contact.set_Value("Id", null, "C" + getXml(record, "FL[@val='CONTACTID']", ""));
                    contact.set_Value("CompanyName", null, getXml(record, "FL[@val='Account Name']", ""));
                    contact.set_Value("ContactType", null, "Contact");
                    contact.set_Value("ContactName", null, (getXml(record, "FL[@val='First Name']", "") + " " + getXml(record, "FL[@val='Last Name']", "")).Trim());
                    contact.set_Value(@"Telephone\Phone1", null, getXml(record, "FL[@val='Phone']", ""));
                    contact.set_Value(@"Telephone\Mobile", null, getXml(record, "FL[@val='Mobile']", ""));
                    contact.set_Value(@"Telephone\Home", null, getXml(record, "FL[@val='Home Phone']", ""));
                    contact.set_Value(@"Telephone\Phone2", null, getXml(record, "FL[@val='Other Phone']", ""));
                    contact.set_Value(@"Telephone\Assistant", null, getXml(record, "FL[@val='Asst Phone']", ""));
                    contact.set_Value(@"Email", null, getXml(record, "FL[@val='Email']", ""));
                    contact.set_Value(@"Address\Business\Town", null, getXml(record, "FL[@val='Mailing City']", ""));
                    break;
                case "leads":
                    contact.set_Value("Id", null, "L" + getXml(record, "FL[@val='LEADID']", ""));
                    contact.set_Value("CompanyName", null, getXml(record, "FL[@val='Company']", ""));
                    contact.set_Value("ContactType", null, "Contact");
                    contact.set_Value("ContactName", null, (getXml(record, "FL[@val='First Name']", "") + " " + getXml(record, "FL[@val='Last Name']", "")).Trim());
                    contact.set_Value(@"Telephone\Phone1", null, getXml(record, "FL[@val='Phone']", ""));
                    contact.set_Value(@"Telephone\Mobile", null, getXml(record, "FL[@val='Mobile']", ""));
                    contact.set_Value(@"Email", null, getXml(record, "FL[@val='Email']", ""));
                    contact.set_Value(@"Address\Business\Town", null, getXml(record, "FL[@val='City']", ""));
                    break;
                case "cases":
                    contact.set_Value("Id", null, "S" + getXml(record, "FL[@val='CASEID']", ""));
                    contact.set_Value("CompanyName", null, "Case " + getXml(record, "FL[@val='Case Number']", ""));
                    contact.set_Value("ContactType", null, "Company");
                    contact.set_Value(@"Telephone\Phone1", null, getXml(record, "FL[@val='Phone']", ""));
                    contact.set_Value(@"Email", null, getXml(record, "FL[@val='Email']", ""));
                    break;
                default:
                    break;
            }
            return contact;
        }
        /// <summary>
        /// No lookup by id is offered; null is returned for every id.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
            return null;
        }

        // Supported Actions:
        protected override dbResult actShowContact(string id)
        {
            // The first character of the id is the module letter set by the mappers (L, A, C or S,
            // either case); an unknown letter leaves the module name empty.
            string entityType = "";
            switch (id[0])
            {
                case 'L':
                case 'l':
                    entityType = "Leads";
                    break;
                case 'A':
                case 'a':
                    entityType = "Accounts";
                    break;
                case 'C':
                case 'c':
                    entityType = "Contacts";
                    break;
                case 'S':
                case 's':
                    entityType = "Cases";
                    break;
                default:
                    break;
            }

            // The rest of the id after the letter is the Zoho record id. Example: C12345 opens
            // record 12345 in module Contacts.
            string url = string.Format(m_config.get_Value("URL", "http://crm.zoho.com") + "/crm/ShowEntityInfo.do?id={0}&module={1}&isload=true", id.Substring(1), entityType);
            // On Unix the URL is handed to xdg-open; elsewhere Process.Start is given the URL
            // itself so the default handler opens it.
            if (Environment.OSVersion.Platform == PlatformID.Unix) System.Diagnostics.Process.Start("xdg-open", url); else System.Diagnostics.Process.Start(url);
            return errSuccess;
        }
    }
}
