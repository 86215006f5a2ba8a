/*
 * Connects a contact-lookup add-in to Salesforce through its SOAP web service and turns Account,
 * Contact and Lead records into dbPacket entries. initialize creates the service proxy. load then
 * logs in and describes the three object types into the sfobjects list. That list's queryable and
 * searchable flags and filterable field lists decide how getFields builds SOSL and SOQL text. find
 * sends a telephone search to a SOSL phone search and any other search to per-object SOQL queries
 * in findByQuery, and both retry once after a fresh login when the session is reported invalid.
 * For caching, cacheStart prepares the configured object list and each cacheRecord call returns
 * one record, paging through query results; every record is converted by getContactForCache, which
 * reads fields by element name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.ComponentModel;
using addinMeldeRo.wsSalesForce;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using UCClient;
using System.Web.Services.Protocols;

namespace addinMeldeRo
{
    /// <summary>
    /// Contact source built on ContactsBase. sfobjects must be filled by load before any search,
    /// URL building or cache call, because those index it by Objects value.
    /// </summary>
    public class SalesForce : ContactsBase
    {
        /// <summary>
        /// SOAP proxy created in initialize. login points its Url at the server returned by the
        /// login call and sets the session header that every later call reuses.
        /// </summary>
        private wsSalesForce.SforceService sfService;
        /// <summary>
        /// Indexed by the Objects enum, so the order in which load adds entries must be Accounts,
        /// Contacts, Leads.
        /// </summary>
        private List<SFObject> sfobjects;
        private cfgSalesForce pageSalesForce;
        /// <summary>
        /// Built on first use and reused for later calls.
        /// </summary>
        private dbPacket _configControls;

        /// <summary>
        /// Cache cursor state. cacheObject is the object name being paged, and null means the next
        /// one must be taken from cacheObjects. cacheRecords is the current result page and
        /// cacheRec the index of the next record in it.
        /// </summary>
        private String cacheObject;
        private dbPacket cacheObjects;
        private wsSalesForce.QueryResult cacheRecords;
        private Int32 cacheRec;

        /// <summary>
        /// No per-contact picture is supplied: null comes back for every type and state.
        /// </summary>
        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        protected override Image icon16
        {
            get { return Properties.Resources.SalesForce16.ToBitmap(); }
        }

        protected override Image icon32
        {
            get { return Properties.Resources.SalesForce32.ToBitmap(); }
        }

        protected override string name
        {
            get { return "Salesforce CRM"; }
        }

        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    // Describes a single configuration page whose Id matches the "cfgsalesforce"
                    // key answered by getProperty.
                    _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgSalesForce</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        /// <summary>
        /// The caller's packet is replaced by the form's Config only when the dialog returns OK;
        /// any other result leaves the ref argument as it was.
        /// </summary>
        protected override DialogResult configure(ref dbPacket cfg)
        {
            frmCfgSalesForce frm = new frmCfgSalesForce();

            frm.Config = cfg;

            DialogResult dr = frm.ShowDialog();

            if (dr == DialogResult.OK)
                cfg = frm.Config;

            return dr;
        }

        protected override object getProperty(String prop)
        {
            // Keys are matched case-insensitively, and unknown keys fall through to null. A null
            // prop throws on ToLower.
            switch (prop.ToLower())
            {
                case "cfgsalesforce":
                    // The page is created once and the same instance is returned on every later
                    // request.
                    if (this.pageSalesForce == null)
                        this.pageSalesForce = new cfgSalesForce();
                    return this.pageSalesForce;
                case "capabilities":
                    return new dbPacket("Capabilities", "Cache=Yes");
            }
            return null;
        }

        protected override dbPacket getContactData(string id)
        {
            // Ids have the form "Type:Id"; for "Account:ABC" type is "Account" and idOnly is
            // "ABC". An id without a colon makes IndexOf return -1, and Substring(0, -1) then
            // throws.
            String type = id.Substring(0, id.IndexOf(":"));
            String fields;
            String idOnly = id.Substring(id.IndexOf(":") + 1);

            // The type is matched case-insensitively here, but retrieve receives it with its
            // original casing.
            switch (type.ToLower())
            {
                case "account":
                    fields = "Id, Name, BillingStreet, BillingCity, BillingState, BillingPostalCode, BillingCountry, ShippingStreet, ShippingCity, ShippingState, ShippingPostalCode, ShippingCountry, Phone, Fax, AccountNumber, Website, Description";
                    break;
                case "contact":
                    fields = "Id, Salutation, Name, Contact.Account.Name, OtherStreet, OtherCity, OtherState, OtherPostalCode, OtherCountry, MailingStreet, MailingCity, MailingState, MailingPostalCode, MailingCountry, Phone, Fax, MobilePhone, Email, Title, Department, Description";
                    break;
                case "lead":
                    fields = "Id, Salutation, Name, Title, Company, Street, City, State, PostalCode, Country, Phone, Fax, Email, Website, Description";
                    break;
                default:
                    // An unknown type sends an empty field list to retrieve.
                    fields = "";
                    break;
            }

            // Asks for exactly one id, so at most one record is expected back.
            sObject[] records = sfService.retrieve(fields, type, new String[] { idOnly });

            if (records.Length == 0)
            {
                AddLogRow("GetContactData failed because search returned no results");
                return null;
            }

            // Only the first record is converted. getContactForCache reads fields by name, so the
            // order of the requested field list does not matter.
            return getContactForCache(records[0]);
        }

        private String buildURL(String id)
        {
            // Build the url to show the infomation
            String url = "";

            try
            {
                Int32 sfObject;
                if (id.StartsWith("Contact:"))
                {
                    sfObject = (Int32)Objects.Contacts;
                }
                else if (id.StartsWith("Account:"))
                {
                    sfObject = (Int32)Objects.Accounts;
                }
                else
                {
                    sfObject = (Int32)Objects.Leads;
                }
                url = sfobjects[sfObject].URLView.Replace("{ID}", id.Substring(id.IndexOf(':') + 1));
            }
            catch (Exception e)
            {
                AddLogRow("Exception building url for '" + id + "': " + e.Message, true);
            }

            return url;
        }

        protected override dbResult actShowContact(string id)
        {
            String url = buildURL(id);
            // On Unix the URL is handed to xdg-open; elsewhere Process.Start opens it with the
            // registered default handler.
            if (Environment.OSVersion.Platform == PlatformID.Unix) System.Diagnostics.Process.Start("xdg-open", url); else System.Diagnostics.Process.Start(url);
            // Once Process.Start returns, success is reported; an exception from Process.Start
            // propagates instead.
            return errSuccess;
        }


        /// <summary>
        /// Logs in and prepares sfService for later calls. optxt records the current step so that a
        /// failure can be logged with context before it is rethrown to the caller.
        /// </summary>
        private LoginResult login()
        {
            String optxt = "";
            try
            {
                // Login endpoint is the LoginURL setting, or the public login host when unset,
                // followed by the SOAP path.
                string url = m_config.get_Value("LoginURL", "https://login.salesforce.com") + "/services/Soap/u/26.0";

                string username = m_config.get_Value("user", "").ToString();

                // A username of the form "host:name" overrides the endpoint host. For "hostA:jo",
                // the request goes to host hostA and logs in as jo.
                int i = username.IndexOf(':');
                if (i != -1)
                {
                    optxt = "build url";
                    url = "https://" + username.Substring(0, i) + "/services/Soap/u/26.0";
                    optxt = "set username";
                    username = username.Substring(i + 1);
                }
                sfService.Url = url;

                optxt = "unprotecting password";
                // The password is first taken from the ProtectedPassword setting, which is
                // base64-decoded and unprotected with machine-scope data protection and no extra
                // entropy. An exception here aborts the login.
                String password = System.Text.Encoding.UTF8.GetString(System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(m_config.get_Value("ProtectedPassword", "").ToString()), new byte[0], System.Security.Cryptography.DataProtectionScope.LocalMachine));

                // Falls back in order: ProtectedPassword, then EncryptedPassword passed through
                // Helper.DecryptAES with its fixed second argument, then the plain Password
                // setting. The next source is used whenever the previous one yields an empty
                // string.
                if (password == "")
                {
                    optxt = "decrypting password";
                    password = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "Salesforce");
                    if (password == "")
                    {
                        optxt = "using plaintext password";
                        password = m_config.get_Value("Password", "").ToString();
                    }
                }

                optxt = "calling login";
                LoginResult lr = sfService.login(username, password);

                optxt = "checking session id";
                // Only a non-empty session switches the proxy to the returned server and attaches
                // the session header. Otherwise Url stays on the login endpoint.
                if (!String.IsNullOrEmpty(lr.sessionId))
                {
                    optxt = "getting server url";
                    sfService.Url = lr.serverUrl;
                    optxt = "setting header";
                    sfService.SessionHeaderValue = new SessionHeader();
                    sfService.SessionHeaderValue.sessionId = lr.sessionId;
                }

                // Returned even when passwordExpired is set. Callers check that flag themselves
                // before relying on the session.
                return lr;
            }
            catch (Exception ex)
            {
                AddLogRow("Login failed while " + optxt + ": " + ex.Message, true);
                throw;
            }
        }

        /// <summary>
        /// For SOSL, returns a "Object(fields), " fragment with a trailing comma and space that
        /// buildTelSearch trims. For SOQL, returns a "SELECT fields FROM Object WHERE " prefix that
        /// callers either extend with filters or cut back. Contacts also get Account.Name so the
        /// parent company comes back. The result is "" when the object is not searchable or
        /// queryable, or when the module name is not one of the three.
        /// </summary>
        private String getFields(String module, Boolean SOSL)
        {
            switch (module.ToLower())
            {
                case "accounts":
                    if (SOSL)
                    {
                        // Is this object searchable?
                        if (sfobjects[(Int32)Objects.Accounts].Searchable)
                        {
                            return "Account(" + sfobjects[(Int32)Objects.Accounts].FilterableFields + "), ";
                        }
                        return "";
                    }
                    if (sfobjects[(Int32)Objects.Accounts].Queryable)
                        return "SELECT " + sfobjects[(Int32)Objects.Accounts].FilterableFields + " FROM Account WHERE ";
                    return "";
                case "contacts":
                    if (SOSL)
                    {
                        // Is this object searchable?
                        if (sfobjects[(Int32)Objects.Contacts].Searchable)
                        {
                            return "Contact(" + sfobjects[(Int32)Objects.Contacts].FilterableFields + ", Account.Name), ";
                        }
                        return "";
                    }
                    if (sfobjects[(Int32)Objects.Contacts].Queryable)
                        return "SELECT " + sfobjects[(Int32)Objects.Contacts].FilterableFields + ", Account.Name FROM Contact WHERE ";
                    return "";
                case "leads":
                    if (SOSL)
                    {
                        // Is this object searchable?
                        if (sfobjects[(Int32)Objects.Leads].Searchable)
                        {
                            return "Lead(" + sfobjects[(Int32)Objects.Leads].FilterableFields + "), ";
                        }
                        return "";
                    }
                    if (sfobjects[(Int32)Objects.Leads].Queryable)
                        return "SELECT " + sfobjects[(Int32)Objects.Leads].FilterableFields + " FROM Lead WHERE ";
                    return "";
            }
            return "";
        }

        /// <summary>
        /// Builds one SOSL phone search across every configured object. With tel "0*123 OR 123",
        /// limit 10 and accounts and contacts configured, the result is "FIND {0*123 OR 123} IN
        /// PHONE FIELDS RETURNING Account(...), Contact(..., Account.Name) LIMIT 10".
        /// </summary>
        private String buildTelSearch(String tel, Int32 iLimit)
        {
            String SOSL;

            SOSL = "FIND {" + tel + "} IN PHONE FIELDS RETURNING ";
            // The subpacket names of the "objects" configuration entry (accounts, contacts, leads)
            // choose which fragments getFields contributes.
            dbPacket objects = m_config.get_SubPacket("objects", false);
            foreach (dbPacket obj in objects.SubPackets)
            {
                SOSL += getFields(obj.Name, true);
            }
            // Removes the separator left by the last fragment before LIMIT is appended.
            if (SOSL.EndsWith(", "))
                SOSL = SOSL.Remove(SOSL.Length - 2);

            SOSL += " LIMIT " + iLimit;

            return SOSL;
        }

        /// <summary>
        /// Besides matching names, builds a phone pattern from the digits found in name, each
        /// preceded by %, so separators between digits do not block a match. For "Jo 0711 22", the
        /// digits give "%0%7%1%1%2%2". Because the length is over 4 and phone[1] is '0', the
        /// leading "%0" is dropped, and a final % gives "%7%1%1%2%2%". The length check means a
        /// leading zero is dropped only when there are at least three digits.
        /// </summary>
        private String getWhoFilter(String obj, String name)
        {
            String phone = "";
            foreach (char c in name)
            {
                if ((c >= '0') && (c <= '9'))
                    phone += "%" + c;
            }
            if ((phone.Length > 4) && (phone[1] == '0'))
                phone = phone.Substring(2);
            // A name with no digits leaves phone empty, so only the name clauses are produced
            // below.
            if (phone != "")
                phone += "%";

            switch (obj.ToLower())
            {
                case "accounts":
                    if (phone == "")
                        return "Name LIKE '%" + name + "%'";
                    return "Name LIKE '%" + name + "%' OR Phone LIKE '" + phone + "'";
                case "contacts":
                    if (phone == "")
                        return "Name LIKE '%" + name + "%' OR Account.Name LIKE '%" + name + "%'";
                    return "Name LIKE '%" + name + "%' OR Account.Name LIKE '%" + name + "%' OR Phone LIKE '" + phone + "' OR MobilePhone LIKE '" + phone + "'";
                case "leads":
                    if (phone == "")
                        return "Name LIKE '%" + name + "%' OR Company LIKE '%" + name + "%'";
                    return "Name LIKE '%" + name + "%' OR Company LIKE '%" + name + "%' OR Phone LIKE '" + phone + "'";
            }
            return "";
        }

        /// <summary>
        /// No wildcards are added, so each address field must match the whole text unless the text
        /// carries its own % or _. Unknown object names give an empty filter.
        /// </summary>
        private String getWhereFilter(String obj, String addr)
        {
            switch (obj.ToLower())
            {
                case "accounts":
                    return "BillingStreet LIKE '" + addr + "' OR BillingCity LIKE '" + addr + "' OR BillingState LIKE '" + addr + "' OR BillingPostalCode LIKE '" + addr + "' OR BillingCountry LIKE '" + addr + "' OR ShippingCity LIKE '" + addr + "' OR ShippingStreet LIKE '" + addr + "' OR ShippingState LIKE '" + addr + "' OR ShippingPostalCode LIKE '" + addr + "' OR ShippingCountry LIKE '" + addr + "'";
                case "contacts":
                    return "OtherStreet LIKE '" + addr + "' OR OtherCity LIKE '" + addr + "' OR OtherState LIKE '" + addr + "' OR OtherPostalCode LIKE '" + addr + "' OR OtherCountry LIKE '" + addr + "' OR MailingStreet LIKE '" + addr + "' OR MailingCity LIKE '" + addr + "' OR MailingState LIKE '" + addr + "' OR MailingPostalCode LIKE '" + addr + "' OR MailingCountry LIKE '" + addr + "'";
                case "leads":
                    return "Street LIKE '" + addr + "' OR City LIKE '" + addr + "' OR State LIKE '" + addr + "' OR PostalCode LIKE '" + addr + "' OR Country LIKE '" + addr + "'";
            }
            return "";
        }

        /// <summary>
        /// Exact equality on identifier-like fields such as account number, website, email or
        /// department.
        /// </summary>
        private String getWhatFilter(String obj, String text)
        {
            switch (obj.ToLower())
            {
                case "accounts":
                    return "AccountNumber='" + text + "' OR Website='" + text + "'";
                case "contacts":
                    return "Email='" + text + "' OR Department='" + text + "'";
                case "leads":
                    return "Email='" + text + "' OR Website='" + text + "'";
            }
            return "";
        }

        /// <summary>
        /// The caller's tel is used as a ready LIKE pattern on each object's phone fields; mobile
        /// is checked only for contacts.
        /// </summary>
        private String getTelFilter(String obj, String tel)
        {
            switch (obj.ToLower())
            {
                case "accounts":
                    return "Phone LIKE '" + tel + "'";
                case "contacts":
                    return "Phone LIKE '" + tel + "' OR MobilePhone LIKE '" + tel + "'";
                case "leads":
                    return "Phone LIKE '" + tel + "'";
            }
            return "";
        }

        /// <summary>
        /// Runs one SOQL query per configured object and merges every returned record into a single
        /// Entities packet.
        /// </summary>
        private dbResult findByQuery(String who, String where, String what, String tel, Int32 limit)
        {
            // Escapes each single or double quote as \' and each backslash as \\ so that the text
            // stays inside SOQL string literals. For example, O"Neil becomes O\'Neil. The same
            // escaping is repeated below for where and what.
            String sWho = "";
            foreach (char c in who)
            {
                switch (c)
                {
                    case '"':
                    case '\'':
                        sWho += "\\\'";
                        break;
                    case '\\':
                        sWho += "\\\\";
                        break;
                    default:
                        sWho += c;
                        break;
                }
            }


            String sWhere = "";
            foreach (char c in where)
            {
                switch (c)
                {
                    case '"':
                    case '\'':
                        sWhere += "\\\'";
                        break;
                    case '\\':
                        sWhere += "\\\\";
                        break;
                    default:
                        sWhere += c;
                        break;
                }
            }

            String sWhat = "";
            foreach (char c in what)
            {
                switch (c)
                {
                    case '"':
                    case '\'':
                        sWhat += "\\\'";
                        break;
                    case '\\':
                        sWhat += "\\\\";
                        break;
                    default:
                        sWhat += c;
                        break;
                }
            }

            dbPacket entities = null;
            dbPacket objects = m_config.get_SubPacket("objects", false);
            String s;
            foreach (dbPacket obj in objects.SubPackets)
            {
                s = getFields(obj.Name, false);

                // Each non-empty criterion adds a parenthesised clause followed by " AND "; the
                // unescaped values decide which clauses are used.
                if (who != "")
                    s += "(" + getWhoFilter(obj.Name, sWho) + ") AND ";

                if (where != "")
                    s += "(" + getWhereFilter(obj.Name, sWhere) + ") AND ";

                if (what != "")
                    s += "(" + getWhatFilter(obj.Name, sWhat) + ") AND ";

                // Cuts the trailing "AND " and appends the limit. For example, "SELECT Id FROM
                // Lead WHERE (x) AND " becomes "SELECT Id FROM Lead WHERE (x) LIMIT 5". The limit
                // applies to each object's query, so the merged list can hold up to limit entries
                // for each configured object.
                s = s.Substring(0, s.Length - 4) + "LIMIT " + limit;

                QueryResult rslt;
                try
                {
                    rslt = sfService.query(s);
                    sfService.describeSObject("Lead");
                }
                catch (SoapException ex)
                {
                    // Only INVALID_SESSION_ID leads to a fresh login and a single retry. An
                    // expired password or any other fault is rethrown.
                    if (ex.Code.Name == "INVALID_SESSION_ID")
                    {
                        LoginResult lr = login();

                        if (!lr.passwordExpired)
                            rslt = sfService.query(s);
                        else
                            throw;
                    }
                    else
                    {
                        throw;
                    }
                }

                // Entities is created on the first object that returns a records array, which may
                // be empty. If no object returns one, it stays null and a FAILURE result is
                // returned below.
                if ((entities == null) && (rslt.records != null))
                    entities = new dbPacket("Entities", "");

                // Follows queryMore pages for as long as a query locator comes back, so every page
                // of each object's result is added.
                while ((rslt.records != null))
                {
                    foreach (sObject o in rslt.records)
                    {
                        entities.SubPackets.Add(getContactForCache(o));
                    }

                    if (rslt.queryLocator != null)
                    {
                        rslt = sfService.queryMore(rslt.queryLocator);
                    }
                    else
                    {
                        break;
                    }
                }
            }


            if (entities == null)
            {
                return new dbResult("FAILURE", "DATAERROR", "No results");
            }
            else
            {
                // Entities is wrapped in a "packet" node, which is the shape of a successful
                // result.
                dbPacket ret = new dbPacket("packet", "");
                ret.SubPackets.Add(entities);

                return new dbResult("SUCCESS", ret);
            }
        }


        protected override dbResult find(dbPacket vars)
        {
            dbPacket entities = null;

            // Extract the different search-parameters
            int maxRows = int.Parse(vars.get_Value("MaxRows", 1).ToString());

            if (maxRows > 200)
                maxRows = 200;

            // Extract the different search-parameters
            string who = vars.get_Value("Who", null).ToString();
            string where = vars.get_Value("Where", null).ToString();
            string what = vars.get_Value("What", null).ToString();

            String tel = "";
            String sTel = vars.get_Value("Telephone", "").ToString();

            // The international "00" prefix is turned into "+", so "0049711" becomes "+49711".
            // Then only digits and + are kept, so "+49 (711) 123" becomes "+49711123".
            if (sTel.StartsWith("00"))
            {
                sTel = "+" + sTel.Substring(2);
            }

            foreach (char c in sTel.ToCharArray())
            {
                if ((c >= '0' && c <= '9') || (c == '+'))
                {
                    tel = tel + c;
                }
            }
            // A single leading zero is dropped once there are more than four characters, so "0711
            // 1234" becomes "07111234" and then "7111234". Numbers that start with + are
            // unaffected.
            if ((tel.Length > 4) && (tel[0] == '0'))
                tel = tel.Substring(1);

            // Any digits at all select the SOSL phone search; with none, the who, where and what
            // criteria go to findByQuery.
            if (tel != "")
            {
                String SOSL;
                // Lists the stored number variants as SOSL OR terms. For CountryCode "mx",
                // "0*{tel} OR {tel}" is used. For "+49711", the terms are "0049711 OR 49711".
                // Otherwise, with CountryCallingCode "+49" reduced to its digits "49" and tel
                // "7111234", the terms are "497111234 OR 00497111234 OR 07111234 OR 7111234".
                // Without a calling code, only "07111234 OR 7111234" is used.
                if (vars.get_Value("CountryCode", "").ToString() == "mx")
                {
                    SOSL = buildTelSearch(String.Format("0*{0} OR {0}", tel), maxRows);
                }
                else if (tel.StartsWith("+"))
                {
                    SOSL = buildTelSearch(String.Format("00{0} OR {0}", tel.Substring(1)), maxRows);
                }
                else
                {
                    String s = vars.get_Value("CountryCallingCode", "").ToString();
                    s = Regex.Replace(s, "[^0-9]", "");
                    if (!String.IsNullOrEmpty(s))
                    {
                        SOSL = buildTelSearch(String.Format("{1}{0} OR 00{1}{0} OR 0{0} OR {0}", tel, s), maxRows);
                    }
                    else
                    {
                        SOSL = buildTelSearch(String.Format("0{0} OR {0}", tel), maxRows);
                    }
                }

                wsSalesForce.SearchResult result;

                try
                {
                    result = sfService.search(SOSL);
                }
                catch (SoapException ex)
                {
                    // Every SOAP fault code is logged before the code decides whether to retry.
                    AddLogRow("Search exception: " + ex.Code.Name, true);
                    if (ex.Code.Name == "INVALID_SESSION_ID")
                    {
                        // Same rule as in findByQuery: one re-login and retry, but only for
                        // INVALID_SESSION_ID when the password has not expired.
                        LoginResult lr = login();

                        if (!lr.passwordExpired)
                            result = sfService.search(SOSL);
                        else
                            throw;
                    }
                    else
                    {
                        throw;
                    }
                }

                // Records are converted one at a time; a failure is logged and that record is
                // skipped, so the others are still returned. A null searchRecords leaves entities
                // null and leads to FAILURE.
                if (result.searchRecords != null)
                {
                    entities = new dbPacket("Entities", "");
                    foreach (SearchRecord record in result.searchRecords)
                    {
                        try
                        {
                            entities.SubPackets.Add(getContactForCache(record.record));
                        }
                        catch (Exception e)
                        {
                            AddLogRow("Exception processing search result: " + e.Message, true);
                        }
                    }
                }
            }
            else
            {
                // The query path builds and returns its own result packet.
                return findByQuery(who, where, what, "", maxRows);
            }

            if (entities == null)
            {
                return new dbResult("FAILURE", "DATAERROR", "No results");
            }
            else
            {
                dbPacket ret = new dbPacket("packet", "");
                ret.SubPackets.Add(entities);

                return new dbResult("SUCCESS", ret);
            }
        }

        /// <summary>
        /// Gives the position of name in the type's comma-separated FilterableFields list. For
        /// example, with "Id, Name, Phone", looking up "Phone" gives 2. The result is -1 when the
        /// type is not Account, Contact or Lead (matched case-sensitively) or when the field is not
        /// listed.
        /// </summary>
        private int getFieldIndex(string type, string name)
        {
            int ret = -1;
            int sfObject = 0;

            switch (type)
            {
                case "Account":
                    sfObject = (int)Objects.Accounts;
                    break;
                case "Contact":
                    sfObject = (int)Objects.Contacts;
                    break;
                case "Lead":
                    sfObject = (int)Objects.Leads;
                    break;
                default:
                    return -1;
            }

            ret = Array.IndexOf(sfobjects[sfObject].FilterableFields.Split(new String[] { ", " }, StringSplitOptions.RemoveEmptyEntries), name);

            return ret;
        }

        /// <summary>
        /// Builds the same kind of contact packet as getContactForCache, but reads fields by fixed
        /// position in record.Any using FAccount, FContact and FLead. It therefore depends on Any
        /// being in WantedFields order. The email and the Address/Business/Town value are also
        /// written.
        /// </summary>
        private dbPacket getContactForSearch(wsSalesForce.sObject record)
        {
            dbPacket telephone = new dbPacket("Telephone", "");
            String id = record.type + ":" + record.Id;
            String contact;
            String company;
            String type;
            String town;

            dbPacket address = new dbPacket(record.type, "");

            switch (record.type)
            {
                case "Account":
                    type = "Company";
                    company = record.Any[(int)FAccount.Name].InnerText;
                    contact = "";
                    telephone.set_Value("Phone", null, record.Any[(int)FAccount.Phone].InnerText);
                    town = record.Any[(int)FAccount.BillingCity].InnerText;
                    break;
                case "Contact":
                    type = "Contact";
                    // A non-empty salutation is followed by a space before the name; an empty one
                    // adds nothing.
                    contact = record.Any[(int)FContact.Salutation].InnerText + (record.Any[(int)FContact.Salutation].InnerText == "" ? "" : " ");
                    contact += record.Any[(int)FContact.Name].InnerText;
                    // The Account element's child sf:Name holds the parent account's name. A
                    // missing child leaves the company empty.
                    if (record.Any[(int)FContact.Account]["sf:Name"] != null)
                        company = record.Any[(int)FContact.Account]["sf:Name"].InnerText;
                    else
                        company = "";
                    telephone.set_Value("Phone", null, record.Any[(int)FContact.Phone].InnerText);
                    telephone.set_Value("Mobile", null, record.Any[(int)FContact.MobilePhone].InnerText);
                    address.set_Value("Email", null, record.Any[(int)FContact.Email].InnerText);
                    town = record.Any[(int)FContact.MailingCity].InnerText;
                    break;
                case "Lead":
                    type = "Company";
                    contact = record.Any[(int)FLead.Salutation].InnerText + (record.Any[(int)FLead.Salutation].InnerText == "" ? "" : " ");
                    contact += record.Any[(int)FLead.Name].InnerText;
                    company = record.Any[(int)FLead.Company].InnerText;
                    telephone.set_Value("Phone", null, record.Any[(int)FLead.Phone].InnerText);
                    address.set_Value("Email", null, record.Any[(int)FLead.Email].InnerText);
                    town = record.Any[(int)FLead.City].InnerText;
                    break;
                // An unknown record type blanks every value, including the id passed to buildURL.
                default:
                    contact = "";
                    company = "";
                    id = "";
                    type = "";
                    town = "";
                    break;
            }

            address.set_Value("ContactName", null, contact);
            address.set_Value("CompanyName", null, company);
            address.set_Value("Id", null, id);
            address.set_Value("ShowURI", null, buildURL(id));
            address.set_Value("ContactType", null, type);

            // With true, get_SubPacket creates Address and Business when they are missing, so Town
            // ends up at Address/Business/Town.
            address.get_SubPacket("Address", true).get_SubPacket("Business", true).set_Value("Town", null, town);

            address.SubPackets.Add(telephone);

            return address;
        }

        protected override void unload()
        {
            // Logout is attempted only when login set a session header, that is, only after a
            // login that returned a session.
            if ((sfService != null) && (sfService.SessionHeaderValue != null))
            {
                sfService.logout();
            }
        }

        /// <summary>
        /// Logs in and then records, for each of the three object types, whether it can be queried,
        /// searched or retrieved, its URLs, and which wanted fields can be filtered on. If the
        /// password has expired, a log row is written and the method returns without filling
        /// sfobjects. Exceptions for a single field or a single object are logged and skipped.
        /// Failures in login or in the describe call are logged and rethrown.
        /// </summary>
        protected override void load()
        {
            string optxt = "";

            try
            {
                optxt = "logging in";
                LoginResult lr = login();

                optxt = "testing password";
                if (lr.passwordExpired)
                {
                    AddLogRow("Load failed because password has expired");
                    return;
                }

                AddLogRow("Loaded session");

                optxt = "adding objects";
                // Entries are added in Objects order so that the enum values index them.
                sfobjects = new List<SFObject>(3);

                sfobjects.Add(new SFObject("Accounts"));
                sfobjects.Add(new SFObject("Contacts"));
                sfobjects.Add(new SFObject("Leads"));

                optxt = "describing objects";
                DescribeSObjectResult[] descr = sfService.describeSObjects(new String[] { "Account", "Contact", "Lead" });

                int i;
                String fields;
                foreach (wsSalesForce.DescribeSObjectResult r in descr)
                {
                    try
                    {
                        optxt = "switching";
                        i = 0;
                        // Results are matched to entries by name, not by their position in the
                        // describe array.
                        switch (r.name)
                        {
                            case "Account":
                                i = (int)Objects.Accounts;
                                break;
                            case "Contact":
                                i = (int)Objects.Contacts;
                                break;
                            case "Lead":
                                i = (int)Objects.Leads;
                                break;
                        }

                        optxt = "getting queryable";
                        sfobjects[i].Queryable = r.queryable;

                        optxt = "getting retrievable";
                        sfobjects[i].Retrievable = r.retrieveable;

                        optxt = "getting searchable";
                        sfobjects[i].Searchable = r.searchable;

                        optxt = "getting urlDetail";
                        sfobjects[i].URLView = r.urlDetail;

                        optxt = "getting urlNew";
                        sfobjects[i].URLNew = r.urlNew;

                        fields = "";

                        optxt = "iterating fields";
                        // FilterableFields keeps the wanted fields that can be filtered on, in the
                        // order the describe result lists them. These are the fields that
                        // getFields selects and that getFieldVal will read.
                        foreach (wsSalesForce.Field f in r.fields)
                        {
                            try
                            {
                                optxt = "checking filterable";
                                if (f.filterable)
                                {
                                    optxt = "checking WantedFields";
                                    // WantedFields starts and ends with ", ", so a name matches
                                    // only as a whole entry. For example, ", Name, " is found,
                                    // while "Nam" would need ", Nam, " and so does not match.
                                    if (sfobjects[i].WantedFields.Contains(", " + f.name + ", "))
                                    {
                                        optxt = "appending field";
                                        fields = fields + f.name + ", ";
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                AddLogRow("Exception " + optxt + " (processing field " + f.name + "): " + ex.Message, true);
                            }
                        }

                        optxt = "cleaning up";
                        // Removes the separator after the last field. If no field qualified, the
                        // list stays empty.
                        if (fields.EndsWith(", "))
                            fields = fields.Substring(0, fields.Length - 2);

                        optxt = "setting FilterableFields";
                        sfobjects[i].FilterableFields = fields;

                        optxt = "logging";
                        // Writes one line per object, for example "Lead = Q:True, R:True, S:True,
                        // U:'...', F:'Id, Name'".
                        AddLogRow(String.Format("{4} = Q:{0}, R:{1}, S:{2}, U:'{3}', F:'{5}'", r.queryable, r.retrieveable, r.searchable, r.urlDetail, r.name, fields), true);

                    }
                    catch (Exception ex)
                    {
                        AddLogRow("Exception " + optxt + " (processing object " + r.name + "): " + ex.Message, true);
                    }
                }

            }
            catch (Exception ex)
            {
                AddLogRow("Load failed because an exception occurred while " + optxt + ": " + ex.Message, true);
                throw;
            }
        }

        /// <summary>
        /// Only the proxy is created here. The login and the object descriptions happen in load.
        /// </summary>
        protected override void initialize()
        {
            sfService = new SforceService();
        }

        protected override void cacheStop()
        {
            // Not used.
        }

        protected override void cacheStart()
        {
            // Clears the cursor so that the first cacheRecord call starts with the first
            // configured object.
            this.cacheObject = null;
            this.cacheRecords = new QueryResult();
            this.cacheRec = 0;
            this.cacheObjects = new dbPacket();
            // cacheRecord removes entries from this packet as it finishes each object.
            this.cacheObjects = m_config.get_SubPacket("objects", false).Clone("");
            mreCaching.Set();
        }

        /// <summary>
        /// Turns the SOQL prefix from getFields into an unfiltered query by removing its last 7
        /// characters, " WHERE ". For example, "SELECT Id, Name FROM Lead WHERE " becomes "SELECT
        /// Id, Name FROM Lead". When the object is not queryable, getFields returns "" and Remove
        /// throws; cacheRecord logs this and moves to the next object.
        /// </summary>
        private wsSalesForce.QueryResult getRecords(String @object)
        {
            String query = this.getFields(@object, false);
            query = query.Remove(query.Length - 7);

            try
            {
                return this.sfService.query(query);
            }
            catch (SoapException se)
            {
                // One re-login and retry happens only for an invalid session when the password has
                // not expired; every other fault is rethrown.
                if (se.Code.Name == "INVALID_SESSION_ID")
                {
                    LoginResult lr = this.login();
                    if (!lr.passwordExpired)
                    {
                        return this.sfService.query(query);
                    }
                    throw se;
                }
                throw se;
            }
        }

        /// <summary>
        /// Returns the text of the first element in obj.Any whose local name equals name. It does
        /// so only when the field is in the type's FilterableFields list. Otherwise, or when no
        /// element matches, it returns "".
        /// </summary>
        private String getFieldVal(sObject obj, String name)
        {
            // Get index of field
            Int32 ind = this.getFieldIndex(obj.type, name);
            if (ind != -1)
            {
                XmlElement el = Array.Find(obj.Any, e => e.LocalName == name);
                if (el != null)
                {
                    return el.InnerText;
                }
            }
            return "";
        }

        /// <summary>
        /// Builds the contact packet used by searches, single-contact lookups and the cache. The
        /// packet is named after the record type and holds Id as "Type:Id", ShowURI, the names,
        /// ContactType, a Telephone subpacket, Address/Business/Town, Email for contacts and leads,
        /// and Object. reason tracks the current step; on an exception it is logged and the partly
        /// filled packet is still returned. An unknown type gets only Id and ShowURI.
        /// </summary>
        private dbPacket getContactForCache(wsSalesForce.sObject o)
        {
            String reason = "";

            dbPacket ret = new dbPacket(o.type, "");
            try
            {
                reason = "type:id";
                ret.set_Value("Id", null, o.type + ":" + o.Id);

                reason = "url";
                ret.set_Value("ShowURI", null, this.buildURL(ret.get_Value("Id", null).ToString()));

                switch (o.type)
                {
                    case "Account":
                        dbPacket p, a;
                        reason = "A.name";
                        ret.set_Value("CompanyName", null, this.getFieldVal(o, "Name"));
                        ret.set_Value("ContactType", null, "Company");

                        p = new dbPacket("Telephone", "");
                        reason = "A.phone";
                        p.set_Value("Phone", null, this.getFieldVal(o, "Phone"));
                        ret.SubPackets.Add(p);

                        p = new dbPacket("Address", "");
                        a = new dbPacket("Business", "");
                        reason = "A.billingcity";
                        a.set_Value("Town", null, this.getFieldVal(o, "BillingCity"));
                        p.SubPackets.Add(a);
                        ret.SubPackets.Add(p);

                        reason = "A.type";
                        ret.set_Value("Object", null, o.type);
                        break;
                    case "Contact":
                        reason = "C.salutation name";
                        // Trim removes the separator when the salutation is empty, so "" and "Ann
                        // Lee" give "Ann Lee".
                        String name = String.Format("{0} {1}", this.getFieldVal(o, "Salutation"), this.getFieldVal(o, "Name")).Trim();
                        ret.set_Value("ContactName", null, name);

                        reason = "C.sf:Account";
                        // Matched by the qualified name "sf:Account" rather than through
                        // getFieldVal, so this element is read whatever FilterableFields contains.
                        XmlElement el = Array.Find(o.Any, e => e.Name == "sf:Account");
                        if (el != null)
                        {
                            reason = "C.sf:Name";
                            el = el["sf:Name"];
                            if (el != null)
                            {
                                reason = "C.[CompanyName]";
                                ret.set_Value("CompanyName", null, el.InnerText);
                            }
                        }
                        ret.set_Value("ContactType", null, "Contact");

                        p = new dbPacket("Telephone", "");
                        reason = "C.phone";
                        p.set_Value("Phone", null, this.getFieldVal(o, "Phone"));
                        reason = "C.mobilephone";
                        p.set_Value("Mobile", null, this.getFieldVal(o, "MobilePhone"));
                        ret.SubPackets.Add(p);

                        p = new dbPacket("Address", "");
                        a = new dbPacket("Business", "");
                        reason = "C.mailingcity";
                        a.set_Value("Town", null, this.getFieldVal(o, "MailingCity"));
                        p.SubPackets.Add(a);
                        ret.SubPackets.Add(p);

                        reason = "C.email";
                        ret.set_Value("Email", null, this.getFieldVal(o, "Email"));

                        reason = "C.type";
                        ret.set_Value("Object", null, o.type);
                        break;
                    case "Lead":
                        reason = "L.salutation name";
                        name = String.Format("{0} {1}", this.getFieldVal(o, "Salutation"), this.getFieldVal(o, "Name")).Trim();
                        ret.set_Value("ContactName", null, name);

                        // Leads are marked with the same ContactType as accounts.
                        ret.set_Value("ContactType", null, "Company");
                        reason = "L.company";
                        ret.set_Value("CompanyName", null, this.getFieldVal(o, "Company"));

                        p = new dbPacket("Telephone", "");
                        reason = "L.phone";
                        p.set_Value("Phone", null, this.getFieldVal(o, "Phone"));
                        ret.SubPackets.Add(p);

                        p = new dbPacket("Address", "");
                        a = new dbPacket("Business", "");
                        reason = "L.city";
                        a.set_Value("Town", null, this.getFieldVal(o, "City"));
                        p.SubPackets.Add(a);
                        ret.SubPackets.Add(p);

                        reason = "L.email";
                        ret.set_Value("Email", null, this.getFieldVal(o, "Email"));

                        reason = "L.type";
                        ret.set_Value("Object", null, o.type);
                        break;
                }
            }
            catch (Exception e)
            {
                AddLogRow("Exception getting contact (" + reason + "): " + e.Message, true);
            }
            return ret;
        }

        /// <summary>
        /// Returns one contact per call. Objects that fail to load or have no records are skipped
        /// inside the loop, so a call returns either a record or the Eof=1 marker once no objects
        /// remain. For example, with two objects of 3 and 0 records, calls one to three return the
        /// first object's records. The fourth call moves on to the second object, finds nothing,
        /// and returns Eof.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            dbPacket ret = null;
            while (ret == null)
            {
                if (this.cacheObject == null)
                {
                    if (cacheObjects.SubPackets.Count == 0)
                    {
                        return new dbResult("SUCCESS", new dbValues("Eof=1"));
                    }

                    // Takes the next object name and removes it first, so an object whose query
                    // fails is not tried again.
                    this.cacheObject = cacheObjects.SubPackets[0].Name;
                    this.cacheObjects.Remove(this.cacheObjects.SubPackets[0]);
                    this.cacheRecords = new QueryResult();
                    try
                    {
                        this.cacheRecords = getRecords(this.cacheObject);
                    }
                    catch (Exception e)
                    {
                        AddLogRow("Failed to get records. Exception: " + e.Message);
                        this.cacheObject = null;
                        // After a failure the cursor is cleared and the loop goes on to the next
                        // object.
                        continue;
                    }
                    this.cacheRec = 0;
                }

                // When the current page is used up and a locator exists, the next page is fetched
                // and the index reset. A failure in queryMore propagates to the caller.
                if ((this.cacheRecords.records != null) && (this.cacheRec >= this.cacheRecords.records.Length) && (this.cacheRecords.queryLocator != null))
                {
                    this.cacheRecords = sfService.queryMore(this.cacheRecords.queryLocator);
                    this.cacheRec = 0;
                }

                // An empty or finished result ends this object, and the loop takes the next one.
                if ((this.cacheRecords.records == null) || (this.cacheRec >= this.cacheRecords.records.Length))
                {
                    this.cacheObject = null;
                    continue;
                }

                ret = getContactForCache(this.cacheRecords.records[this.cacheRec]);
                this.cacheRec++;
            }

            return new dbResult("SUCCESS", ret);
        }

        /// <summary>
        /// Indexes into sfobjects; the values must match the order in which load adds the entries.
        /// </summary>
        internal enum Objects
        {
            Accounts = 0,
            Contacts = 1,
            Leads = 2
        }

        // The wanted fields' places in a record's Any (SFObject.WantedFields)
        internal enum FAccount { Id, Name, Phone, BillingCity }
        /// <summary>
        /// Account is the relationship element whose child sf:Name holds the parent company name.
        /// </summary>
        internal enum FContact { Id, Salutation, Name, Account, Phone, MobilePhone, MailingCity, Email }
        internal enum FLead { Id, Salutation, Name, Company, Phone, City, Email }

        /// <summary>
        /// Per-object metadata filled by load. Queryable and Searchable decide whether getFields
        /// emits anything for the object. URLView supplies the {ID} template used by buildURL.
        /// </summary>
        private class SFObject
        {
            internal string Name;
            internal Boolean Queryable;
            internal Boolean Searchable;
            internal Boolean Retrievable;
            internal String URLView;
            internal String URLNew;
            /// <summary>
            /// Comma-and-space separated with no leading or trailing separator. getFields puts it
            /// directly into queries, and getFieldIndex splits it.
            /// </summary>
            internal String FilterableFields;
            /// <summary>
            /// Starts and ends with ", " so that load can test whole field names with a single
            /// Contains call.
            /// </summary>
            internal String WantedFields;

            internal SFObject(string name)
            {
                this.Name = name;
                this.Queryable = false;
                this.Searchable = false;
                this.Retrievable = false;
                this.URLView = "";
                this.URLNew = "";
                this.FilterableFields = "";
                // Only the plural names used by load match here; any other name leaves
                // WantedFields empty, so no fields would be kept for it.
                switch (name)
                {
                    case "Accounts":
                        this.WantedFields = ", Id, Name, Phone, BillingCity, ";
                        break;
                    case "Contacts":
                        this.WantedFields = ", Id, Salutation, Name, Account, Phone, MobilePhone, MailingCity, Email, ";
                        break;
                    case "Leads":
                        this.WantedFields = ", Id, Salutation, Name, Company, Phone, City, Email, ";
                        break;
                    default:
                        this.WantedFields = "";
                        break;
                }
            }
        }
    }
}
