/*
 * Connects the contact-lookup base class to a CRM SOAP service reached through sugarsoap, and
 * turns that service's module records into dbPacket contacts. initialize creates the service with
 * an empty session id, load logs in and stores the session, and unload logs out and clears it.
 * find, getContactData and cacheRecord all use that stored session, and find and cacheRecord log
 * in again when a call reports error number "10". find builds one where clause per configured
 * module from the Who, Where, What and Telephone search values and gathers up to MaxRows distinct
 * records. cacheStart copies the configured module list into cursor fields, which cacheRecord then
 * walks one record per call, page by page and module by module, until it reports Eof.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Windows.Forms;
using System.Security.Cryptography;

using UCClient;

using addinMeldeRo.wsSugar;


namespace addinMeldeRo
{
    /// <summary>
    /// Each protected member overrides ContactsBase. The private members supply those overrides
    /// with field lists, record mapping, query escaping and login.
    /// </summary>
    public class Sugar : ContactsBase
    {
        /// <summary>
        /// The string switches in getFields, getContact and find match on module names directly, so
        /// these numbered values are not what selects a module there.
        /// </summary>
        internal enum Modules { Accounts=0, Contacts=1, Leads=2, Employees=3};


        /// <summary>
        /// Created on the first getProperty("cfgsugar") request, and the same instance is handed
        /// back on later requests.
        /// </summary>
        private addinMeldeRo.cfgSugar pageSugar = null;

        /// <summary>
        /// Backing field for m_configurationControls, built once from XML on its first read.
        /// </summary>
        private dbPacket _configControls;
        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        protected override Image icon16
        {
            // ToBitmap is called on every read, so each access yields a new Bitmap made from the
            // icon resource.
            get { return global::addinMeldeRo.Properties.Resources.Sugar16.ToBitmap(); }
        }

        protected override Image icon32
        {
            get { return global::addinMeldeRo.Properties.Resources.Sugar32.ToBitmap(); }
        }

        protected override string name { get{return "Sugar";} }


        // Object holding the configuration control info.
        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    // Describes a single configuration page. Its Id, cfgSugar, is the key
                    // getProperty answers after lower-casing, so the two must stay in step.
                    _configControls = new dbPacket(XmlHelper.StringToElement(@"<ConfigurationControls><Page1><Id>cfgSugar</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        /// <summary>
        /// Shows the settings dialog modally with the current packet. The caller's cfg is replaced
        /// by the dialog's Config only when the user confirms with OK; any other result leaves it
        /// as it was passed in.
        /// </summary>
        protected override System.Windows.Forms.DialogResult configure(ref dbPacket cfg)
        {
            frmCfgSugar ConfDialog = new frmCfgSugar();
            ConfDialog.Config = cfg;
            DialogResult res = ConfDialog.ShowDialog();
            if (res == DialogResult.OK)
            {
                cfg = ConfDialog.Config;
            }
            return res;
        }

        protected override object getProperty(string prop)
        {
            // Matching is case-insensitive because the name is lower-cased first, so "CfgSugar"
            // and "cfgsugar" both reach the page. A null prop throws here, and unknown names fall
            // through to null.
            switch (prop.ToLower())
            {
                case "cfgsugar":
                    if (pageSugar == null)
                    {
                        pageSugar = new cfgSugar();
                    }
                    return pageSugar;
                case "capabilities":
                    // A fresh packet carrying Cache=Yes under Capabilities is built on every
                    // request.
                    return new dbPacket("Capabilities", "Cache=Yes");
            }
            return null;
        }

        /// <summary>
        /// Resets the cursor that cacheRecord walks. A null cacheModule makes the next cacheRecord
        /// call take the first module from cacheModules, and cacheEntry 0 starts reading at the
        /// first entry of a page.
        /// </summary>
        protected override void cacheStart()
        {
            cacheModule = null;
            cacheEntries = new get_entry_list_result();
            cacheEntry = 0;
            cacheModules = new dbPacket();
            // cacheRecord removes each module from cacheModules as it starts it, so this list
            // comes from Clone rather than from holding the configured modules packet itself.
            cacheModules = m_config.get_SubPacket("modules", false).Clone("");
        }

        /// <summary>
        /// Returns the field names requested for a full record of a module. getContact reads
        /// name_value_list by position, and its positions line up with the order of these arrays,
        /// so reordering or lengthening a list needs matching index changes there. Employees has no
        /// assigned_user_name, so id sits at position 0 instead of 1.
        /// </summary>
        private string[] getFields(string module)
        {
            switch (module)
            {
                case "Accounts":
                    return new string[] { "assigned_user_name", "id", "name", "description", "phone_fax", "billing_address_street", "billing_address_city", "billing_address_state", "billing_address_postalcode", "billing_address_country", "phone_office", "phone_alternate", "website", "shipping_address_street", "shipping_address_city", "shipping_address_state", "shipping_address_postalcode", "shipping_address_country" , "email1", "parent_name" };
                case "Contacts":
                    return new string[] { "assigned_user_name", "id", "description", "salutation", "first_name", "last_name", "department", "phone_home", "phone_mobile", "phone_work", "phone_other", "phone_fax", "email1", "email2", "primary_address_street", "primary_address_city", "primary_address_state", "primary_address_postalcode", "primary_address_country", "alt_address_street", "alt_address_city", "alt_address_state", "alt_address_postalcode", "alt_address_country", "account_name" };
                case "Leads":
                    return new string[] { "assigned_user_name", "id", "description", "salutation", "first_name", "last_name", "department", "phone_home", "phone_mobile", "phone_work", "phone_other", "phone_fax", "email1", "email2", "primary_address_street", "primary_address_city", "primary_address_state", "primary_address_postalcode", "primary_address_country", "alt_address_street", "alt_address_city", "alt_address_state", "alt_address_postalcode", "alt_address_country", "status_description", "account_name" };
                case "Employees":
                    return new string[] { "id", "first_name", "last_name", "description", "title", "department", "phone_home", "phone_mobile", "phone_work", "phone_other", "phone_fax", "address_street", "address_city", "address_state", "address_country", "address_postalcode", "employee_status", "messenger_id", "email1" };
            }
            // Any other module name gets an empty field list.
            return new string[0];
        }

        /// <summary>
        /// Maps one full record into a contact packet using fixed positions in name_value_list for
        /// the four known modules; any other module name yields a packet with only Id and ShowURI.
        /// Example: for Accounts, position 2 is name and becomes CompanyName, while positions 10
        /// and 11 become the Office and Alternate phones.
        /// </summary>
        private dbPacket getContact(entry_value rec)
        {
            dbPacket cdata = new dbPacket(rec.module_name, "");
            // Id joins the module and record id with a colon, so Contacts and abc give
            // "Contacts:abc". getContactData and actShowContact split this back apart at the first
            // colon.
            cdata.set_Value("Id", null, rec.module_name + ":" + rec.id);
            // The configured url is joined directly to index.php, so it must already end with its
            // path separator for the link to point inside the site.
            cdata.set_Value("ShowURI", null, string.Format("{0}index.php?action=DetailView&module={1}&record={2}", m_config.get_Value("url", "").ToString(), rec.module_name, rec.id));
            switch (rec.module_name)
            {
                // Accounts become Company entries with separate billing and shipping addresses and
                // a Parent value.
                case "Accounts":
                    cdata.set_Value("ContactType", null, "Company");
                    cdata.set_Value("CompanyName", null, rec.name_value_list[2].value);
                    dbPacket tele = new dbPacket("Telephone", "");
                    tele.set_Value("Office", null, rec.name_value_list[10].value);
                    tele.set_Value("Alternate", null, rec.name_value_list[11].value);
                    tele.set_Value("Fax", null, rec.name_value_list[4].value);
                    cdata.SubPackets.Add(tele);
                    dbPacket address = new dbPacket("Address", "");
                    dbPacket element = new dbPacket("Billing", "");
                    element.set_Value("Street", null, rec.name_value_list[5].value);
                    element.set_Value("Town", null, rec.name_value_list[6].value);
                    element.set_Value("State", null, rec.name_value_list[7].value);
                    element.set_Value("PostalCode", null, rec.name_value_list[8].value);
                    element.set_Value("Country", null, rec.name_value_list[9].value);
                    address.SubPackets.Add(element);
                    element = new dbPacket("Shipping", "");
                    address.SubPackets.Add(element);
                    element.set_Value("Street", null, rec.name_value_list[13].value);
                    element.set_Value("Town", null, rec.name_value_list[14].value);
                    element.set_Value("State", null, rec.name_value_list[15].value);
                    element.set_Value("PostalCode", null, rec.name_value_list[16].value);
                    element.set_Value("Country", null, rec.name_value_list[17].value);
                    cdata.SubPackets.Add(address);
                    cdata.set_Value("Description", null, rec.name_value_list[3].value);
                    cdata.set_Value("Parent", null, rec.name_value_list[19].value);
                    cdata.set_Value("AssignedUser", null, rec.name_value_list[0].value);
                    cdata.set_Value("Website", null, rec.name_value_list[12].value);
                    cdata.set_Value("Email", null, rec.name_value_list[18].value);
                    cdata.set_Value("Module", null, rec.module_name);
                    break;
                // Contacts become Contact entries. tele, address and element reuse the variables
                // declared in the Accounts case, since locals declared outside braces in a switch
                // share one scope.
                case "Contacts":
                    {
                        cdata.set_Value("ContactType", null, "Contact");
                        string ContactName = rec.name_value_list[3].value;
                        // The separator depends on whether the previous single field is empty, not
                        // on the text built so far. Salutation "Mr", an empty first name and last
                        // name "Smith" give "Mr", then "Mr ", then "Mr Smith"; an empty salutation
                        // with "Ann" and "Lee" gives "Ann Lee".
                        ContactName += (rec.name_value_list[3].value == "" ? "" : " ") + rec.name_value_list[4].value;
                        ContactName += (rec.name_value_list[4].value == "" ? "" : " ") + rec.name_value_list[5].value;
                        cdata.set_Value("ContactName", null, ContactName);
                        if (rec.name_value_list.Length > 24) // There is a potential problem here, if the department is not given, the length will be 23 ...
                        {
                            // Without a 25th value, the packet gets no CompanyName entry at all.
                            cdata.set_Value("CompanyName", null, rec.name_value_list[24].value);
                        }
                        tele = new dbPacket("Telephone", "");
                        tele.set_Value("Home", null, rec.name_value_list[7].value);
                        tele.set_Value("Mobile", null, rec.name_value_list[8].value);
                        tele.set_Value("Work", null, rec.name_value_list[9].value);
                        tele.set_Value("Other", null, rec.name_value_list[10].value);
                        tele.set_Value("Fax", null, rec.name_value_list[11].value);
                        cdata.SubPackets.Add(tele);
                        address = new dbPacket("Address", "");
                        element = new dbPacket("Primary", "");
                        element.set_Value("Street", null, rec.name_value_list[14].value);
                        element.set_Value("Town", null, rec.name_value_list[15].value);
                        element.set_Value("State", null, rec.name_value_list[16].value);
                        element.set_Value("PostalCode", null, rec.name_value_list[17].value);
                        element.set_Value("Country", null, rec.name_value_list[18].value);
                        address.SubPackets.Add(element);
                        element = new dbPacket("Alternate", "");
                        element.set_Value("Street", null, rec.name_value_list[19].value);
                        element.set_Value("Town", null, rec.name_value_list[20].value);
                        element.set_Value("State", null, rec.name_value_list[21].value);
                        element.set_Value("PostalCode", null, rec.name_value_list[22].value);
                        element.set_Value("Country", null, rec.name_value_list[23].value);
                        address.SubPackets.Add(element);
                        cdata.SubPackets.Add(address);
                        cdata.set_Value("Description", null, rec.name_value_list[2].value);
                        cdata.set_Value("AssignedUser", null, rec.name_value_list[0].value);
                        cdata.set_Value("Department", null, rec.name_value_list[6].value);
                        cdata.set_Value("Email", null, rec.name_value_list[12].value);
                        cdata.set_Value("Email2", null, rec.name_value_list[13].value);
                        cdata.set_Value("Module", null, rec.module_name);
                        break;
                    }
                // Leads are typed Company like Accounts but keep the person name, phones and two
                // addresses of Contacts. Position 24 is status_description and 25 is account_name,
                // one beyond the Contacts list.
                case "Leads":
                    {
                        cdata.set_Value("ContactType", null, "Company");
                        string ContactName = rec.name_value_list[3].value + (rec.name_value_list[3].value == "" ? "" : " ") + rec.name_value_list[4].value + (rec.name_value_list[4].value == "" ? "" : " ") + rec.name_value_list[5].value;
                        cdata.set_Value("ContactName", null, ContactName);
                        cdata.set_Value("CompanyName", null, rec.name_value_list[25].value);
                        tele = new dbPacket("Telephone", "");
                        tele.set_Value("Home", null, rec.name_value_list[7].value);
                        tele.set_Value("Mobile", null, rec.name_value_list[8].value);
                        tele.set_Value("Work", null, rec.name_value_list[9].value);
                        tele.set_Value("Other", null, rec.name_value_list[10].value);
                        tele.set_Value("Fax", null, rec.name_value_list[11].value);
                        cdata.SubPackets.Add(tele);
                        address = new dbPacket("Address", "");
                        element = new dbPacket("Primary", "");
                        element.set_Value("Street", null, rec.name_value_list[14].value);
                        element.set_Value("Town", null, rec.name_value_list[15].value);
                        element.set_Value("State", null, rec.name_value_list[16].value);
                        element.set_Value("PostalCode", null, rec.name_value_list[17].value);
                        element.set_Value("Country", null, rec.name_value_list[18].value);
                        address.SubPackets.Add(element);
                        element = new dbPacket("Alternate", "");
                        element.set_Value("Street", null, rec.name_value_list[19].value);
                        element.set_Value("Town", null, rec.name_value_list[20].value);
                        element.set_Value("State", null, rec.name_value_list[21].value);
                        element.set_Value("PostalCode", null, rec.name_value_list[22].value);
                        element.set_Value("Country", null, rec.name_value_list[23].value);
                        address.SubPackets.Add(element);
                        cdata.SubPackets.Add(address);
                        cdata.set_Value("Description", null, rec.name_value_list[2].value);
                        cdata.set_Value("Department", null, rec.name_value_list[6].value);
                        cdata.set_Value("Email", null, rec.name_value_list[12].value);
                        cdata.set_Value("Email2", null, rec.name_value_list[13].value);
                        cdata.set_Value("AssignedUser", null, rec.name_value_list[0].value);
                        cdata.set_Value("Status", null, rec.name_value_list[24].value);
                        cdata.set_Value("Module", null, rec.module_name);
                        break;
                    }
                // Employees read positions one lower than Contacts because their field list starts
                // at id. The name is just first and last, and there is a single Primary address,
                // with country read before postal code to match the getFields order.
                case "Employees":
                    {
                        cdata.set_Value("ContactType", null, "Contact");
                        string ContactName = rec.name_value_list[1].value + (rec.name_value_list[1].value == "" ? "" : " ") + rec.name_value_list[2].value;
                        cdata.set_Value("ContactName", null, ContactName);
                        tele = new dbPacket("Telephone", "");
                        tele.set_Value("Home", null, rec.name_value_list[6].value);
                        tele.set_Value("Mobile", null, rec.name_value_list[7].value);
                        tele.set_Value("Work", null, rec.name_value_list[8].value);
                        tele.set_Value("Other", null, rec.name_value_list[9].value);
                        tele.set_Value("Fax", null, rec.name_value_list[10].value);
                        cdata.SubPackets.Add(tele);
                        address = new dbPacket("Address", "");
                        element = new dbPacket("Primary", "");
                        element.set_Value("Street", null, rec.name_value_list[11].value);
                        element.set_Value("Town", null, rec.name_value_list[12].value);
                        element.set_Value("State", null, rec.name_value_list[13].value);
                        element.set_Value("Country", null, rec.name_value_list[14].value);
                        element.set_Value("PostalCode", null, rec.name_value_list[15].value);
                        address.SubPackets.Add(element);
                        cdata.SubPackets.Add(address);
                        cdata.set_Value("Description", null, rec.name_value_list[3].value);
                        cdata.set_Value("Title", null, rec.name_value_list[4].value);
                        cdata.set_Value("Department", null, rec.name_value_list[5].value);
                        cdata.set_Value("Status", null, rec.name_value_list[16].value);
                        cdata.set_Value("IM", null, rec.name_value_list[17].value);
                        cdata.set_Value("Email", null, rec.name_value_list[18].value);
                        cdata.set_Value("Module", null, rec.module_name);
                        break;
                    }
            }
            return cdata;
        }

        /// <summary>
        /// Splits the module:record id at its first colon, so an id without a colon makes Substring
        /// throw. The record is fetched with the full getFields list, and the first entry returned
        /// is mapped by getContact.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
            string module = id.Substring(0, id.IndexOf(":"));
            string rec_id = id.Substring(id.IndexOf(":") + 1);
            string[] Fields = getFields(module);
            get_entry_result res = this.sugarService.get_entry(sugarSessionId, module, rec_id, Fields);
            // Any error number other than "0" counts as failure; it is logged and then thrown as
            // an Exception. An empty entry list is logged and returns null instead.
            if (res.error.number != "0")
            {
                AddLogRow("GetContactData failed because of error '" + res.error.description + "'");
                throw new Exception(res.error.description);
            }
            else if (res.entry_list.Length == 0)
            {
                AddLogRow("GetContactData failed because search returned no results");
                return null;
            }
            return getContact(res.entry_list[0]);
        }

        /// <summary>
        /// Cursor shared by cacheStart and cacheRecord: the module being read, the index of the
        /// next entry in the current page, that page, and the modules not yet started.
        /// </summary>
        private string cacheModule = null;
        private int cacheEntry;
        private get_entry_list_result cacheEntries;
        private dbPacket cacheModules = null;
        /// <summary>
        /// Returns one record per call. The loop runs until it has a record: it starts the next
        /// pending module when none is current, fetches a further page when the current one is used
        /// up, and drops the module when a page comes back empty. Example: a module whose first
        /// page holds 3 entries returns them on three calls; the fourth call asks for the next page
        /// at next_offset and, if that has 0 entries, moves on to the next module within the same
        /// call.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            dbPacket rec = null;
            // fields is local and starts empty on each call, which is why the page fetch below
            // asks getFields again instead of reusing the list from when the module started.
            string[] fields = new string[0];
            while (rec == null)
            {
                if (cacheModule == null)
                {
                    if (cacheModules.SubPackets.Count == 0)
                    {
                        // Reached once every configured module has been removed from the pending
                        // list; the end is signalled with Eof=1.
                        return new dbResult("SUCCESS", new dbValues("Eof=1"));
                    }
                    cacheModule = cacheModules.SubPackets[0].Name;
                    // The module is removed from the pending list before any fetch, so each module
                    // is started at most once per cacheStart, even if it returns nothing.
                    cacheModules.Remove(cacheModules.SubPackets[0]);
                    cacheEntries = new get_entry_list_result();
                    fields = this.getFields(cacheModule);
                    cacheEntries = this.sugarService.get_entry_list(sugarSessionId, cacheModule, "", "", 0, fields, 0, 0);
                    // Error "10" triggers one fresh login and a single repeat of the same request.
                    // An empty session id from that login ends caching with a FAILURE result.
                    if (cacheEntries.error.number == "10")
                    {
                        // Seems like the session timed out.
                        // Try to re-login
                        set_entry_result logres = login();
                        // The new id replaces the shared session, so find and getContactData use
                        // it afterwards too.
                        sugarSessionId = logres.id;
                        if (sugarSessionId != "")
                        {
                            cacheEntries = this.sugarService.get_entry_list(sugarSessionId, cacheModule, "", "", 0, fields, 0, 0);
                        }
                        else
                        {
                            AddLogRow("CacheRecord failed because logging in failed");
                            return new dbResult("FAILURE", "UNDERLYING", "Could not log in again");
                        }
                    }
                    // A newly started module begins at entry 0 of its first page.
                    cacheEntry = 0;
                }
                // Also reached right after starting a module: if the first page has a result_count
                // of 0, the next page is requested at once from its next_offset before the module
                // is given up.
                if (cacheEntry >= cacheEntries.result_count)
                {
                    // Get next 'page'
                    fields = this.getFields(cacheModule);
                    // next_offset is read before cacheEntries is replaced, so the repeat after a
                    // re-login requests the same page.
                    int nextOffset = cacheEntries.next_offset;
                    cacheEntries = this.sugarService.get_entry_list(sugarSessionId, cacheModule, "", "", nextOffset, fields, 0, 0);
                    if (cacheEntries.error.number == "10")
                    {
                        // Seems like the session timed out.
                        // Try to re-login
                        set_entry_result logres = login();
                        sugarSessionId = logres.id;
                        if (sugarSessionId != "")
                        {
                            cacheEntries = this.sugarService.get_entry_list(sugarSessionId, cacheModule, "", "", nextOffset, fields, 0, 0);
                        }
                        else
                        {
                            AddLogRow("CacheRecord failed because logging in failed");
                            return new dbResult("FAILURE", "UNDERLYING", "Could not log in again");
                        }
                    }
                    cacheEntry = 0;
                }
                // If the freshly fetched page is still empty, the module is finished, and clearing
                // cacheModule makes the loop start the next one.
                if (cacheEntry >= cacheEntries.result_count)
                {
                    cacheModule = null;
                }
                else
                {
                    // Entries are mapped with getContact, the same mapping getContactData uses, so
                    // cached and individually fetched records have the same shape.
                    rec = getContact(cacheEntries.entry_list[cacheEntry]);
                    cacheEntry++; // Now we progresss to the next record        
                }
            }
            return new dbResult("SUCCESS", rec);
        }

        /// <summary>
        /// Nothing is released here; the cursor fields keep their values until the next cacheStart
        /// resets them.
        /// </summary>
        protected override void cacheStop()
        {
            
        }

        /// <summary>
        /// Makes a value fit inside a single-quoted literal in the where clauses built by find.
        /// Each backslash is doubled and each single quote becomes two, so O'Brien becomes
        /// O''Brien.
        /// </summary>
        private static string escapeQuery(string value)
        {
            return value.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Builds a where clause for each configured module and pages through matches until MaxRows
        /// distinct records are gathered across all modules. Modules are tried in configuration
        /// order, so earlier ones can use up the whole quota. Returns a packet whose Entities
        /// sub-packet holds the matches, or a DATAERROR failure when nothing matched.
        /// </summary>
        protected override dbResult find(dbPacket searchvars)
        {
            string who = escapeQuery(searchvars.get_Value("Who", null).ToString());
            string where = escapeQuery(searchvars.get_Value("Where", null).ToString());
            string what = escapeQuery(searchvars.get_Value("What", null).ToString());
            // Only digits survive from the Telephone value, so spaces, dashes, brackets and plus
            // signs are dropped; this also means the pattern needs no escaping.
            string telephone = "";
            foreach (char ch in searchvars.get_Value("Telephone", "").ToString())
            {
                if (ch >= '0' && ch <= '9')
                {
                    telephone += ch;
                }
            }
            if (telephone != "")
            {
                // The leading zero is dropped only when there are more than four digits: "0301234"
                // becomes "301234", while the four-digit "0123" keeps its zero.
                if (telephone.Length > 4 && telephone[0] == '0') // Only remove a leading zero if the phonenumber is more than 3 inital numbers (extension)
                {
                    telephone = telephone.Substring(1);
                }
                // Putting % before each digit and one at the end lets the digits match with any
                // characters between them. "301234" becomes "%3%0%1%2%3%4%", so a stored "030-12
                // 34" also matches.
                string t2 = "";
                foreach (char ch in telephone)
                {
                    t2 += "%" + ch;
                }
                telephone = t2 + "%";
            }
            // MaxRows defaults to 1 and goes through int.Parse, so a non-numeric value throws
            // FormatException. The same number caps both the total result count and the
            // max_results of each request.
            int maxrows = int.Parse(searchvars.get_Value("MaxRows", 1).ToString());
            int res_count = 0;
            string module_query;
            string[] fields = new string[0];
            dbPacket entities = null;
            dbPacket cdata = null;
            // Holds the record ids already added, so a record id seen before is skipped.
            List<string> ids = new List<string>();
            // next_offset restarts at 0 for each module, while res_count and ids carry over from
            // one module to the next.
            foreach (dbPacket module in this.m_config.get_SubPacket("modules", false).SubPackets)
            {
                int next_offset = 0;
                switch (module.Name)
                {
                    case "Leads":
                        {
                            module_query = "";
                            if (telephone != "")
                            {
                                module_query = "(leads.phone_home LIKE '" + telephone + "' OR leads.phone_mobile LIKE '" + telephone + "' OR leads.phone_work LIKE '" + telephone + "' OR leads.phone_other LIKE '" + telephone + "')";
                            }
                            if (where != "")
                            {
                                // Every group ends with a closing bracket, so a trailing ")" means
                                // an earlier group exists and the new one must be joined with AND.
                                // For example, Telephone and Who together give "(leads.phone_home
                                // LIKE '%3%...%' OR ...) AND (leads.first_name LIKE '%x%' OR
                                // ...)".
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                // Where must equal one of the address parts exactly, while Who and
                                // What mostly match anywhere inside a field through %...%.
                                module_query += "(leads.primary_address_street = '" + where + "' OR leads.primary_address_city = '" + where + "' OR leads.primary_address_state='" + where + "' OR leads.primary_address_postalcode='" + where + "' OR leads.primary_address_country='" + where + "'";
                                module_query += " OR leads.alt_address_street = '" + where + "' OR leads.alt_address_city = '" + where + "' OR leads.alt_address_state='" + where + "' OR leads.alt_address_postalcode='" + where + "' OR leads.alt_address_country='" + where + "')";
                            }
                            if (who != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(";
                                module_query += "leads.first_name LIKE '%" + who + "%' OR leads.last_name LIKE '%" + who + "%' OR leads.account_name LIKE '%" + who + "%')";
                            }
                            if (what != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(leads.description LIKE '%" + what + "%' OR leads.department = '" + what + "' OR leads.email1 = '" + what + "' OR leads.email2 = '" + what + "' OR leads.status_description LIKE '%" + what + "%')";
                            }
                            // These are the columns requested for search results; the mapping
                            // further down reads the returned values by position in
                            // name_value_list.
                            fields = new string[] { "salutation", "first_name", "last_name", "account_name", "phone_home", "phone_mobile", "phone_work", "phone_other", "primary_address_city", "email1", "email2" };
                            break;
                        }
                    case "Contacts":
                        {
                            module_query = "";
                            if (telephone != "")
                            {
                                module_query = "(contacts.phone_home LIKE '" + telephone + "' OR contacts.phone_mobile LIKE '" + telephone + "' OR contacts.phone_work LIKE '" + telephone + "' OR contacts.phone_other LIKE '" + telephone + "')";
                            }
                            if (where != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(contacts.primary_address_street = '" + where + "' OR contacts.primary_address_city = '" + where + "' OR contacts.primary_address_state='" + where + "' OR contacts.primary_address_postalcode='" + where + "' OR contacts.primary_address_country='" + where + "'";
                                module_query += " OR contacts.alt_address_street = '" + where + "' OR contacts.alt_address_city = '" + where + "' OR contacts.alt_address_state='" + where + "' OR contacts.alt_address_postalcode='" + where + "' OR contacts.alt_address_country='" + where + "')";
                            }
                            if (who != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(";
                                module_query += "contacts.first_name LIKE '%" + who + "%' OR contacts.last_name LIKE '%" + who + "%')";
                            }
                            if (what != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(contacts.description LIKE '%" + what + "%' OR contacts.department='" + what + "' OR contacts.email1='" + what + "' OR contacts.email2='" + what + "')";
                            }
                            fields = new string[] { "salutation", "first_name", "last_name", "account_name", "phone_home", "phone_mobile", "phone_work", "phone_other", "primary_address_city", "email1", "email2"};
                            break;
                        }
                    case "Employees":
                        {
                            module_query = "";
                            if (telephone != "")
                            {
                                module_query = "(users.phone_home LIKE '" + telephone + "' OR users.phone_mobile LIKE '" + telephone + "' OR users.phone_work LIKE '" + telephone + "' OR users.phone_other LIKE '" + telephone + "')";
                            }
                            if (where != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(users.address_street = '" + where + "' OR users.address_city = '" + where + "' OR users.address_state='" + where + "' OR users.address_postalcode='" + where + "' OR users.address_country='" + where + "')";
                            }
                            if (who != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(";
                                module_query += "users.first_name LIKE '%" + who + "%' OR users.last_name LIKE '%" + who + "%')";
                            }
                            if (what != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(users.description LIKE '%" + what + "%' OR users.title='" + what + "' OR users.department='" + what + "' OR users.employee_status='" + what + "' OR users.messenger_id='" + what + "' OR users.email1='" + what + "')";
                            }
                            fields = new string[] { "first_name", "last_name", "phone_home", "phone_mobile", "phone_work", "phone_other", "address_city", "email1" };
                            break;
                        }
                    case "Accounts":
                        {
                            module_query = "";
                            if (telephone != "")
                            {
                                module_query = "(accounts.phone_office LIKE '" + telephone + "' OR accounts.phone_alternate LIKE '" + telephone + "')";
                            }
                            if (where != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(accounts.billing_address_street = '" + where + "' OR accounts.billing_address_city = '" + where + "' OR accounts.billing_address_state='" + where + "' OR accounts.billing_address_postalcode='" + where + "' OR accounts.billing_address_country='" + where + "'";
                                module_query += " OR accounts.shipping_address_street = '" + where + "' OR accounts.shipping_address_city = '" + where + "' OR accounts.shipping_address_state='" + where + "' OR accounts.shipping_address_postalcode='" + where + "' OR accounts.shipping_address_country='" + where + "')";
                            }
                            if (who != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(";
                                module_query += "accounts.name LIKE '%" + who + "%')";
                            }
                            if (what != "")
                            {
                                if (module_query.EndsWith(")")) { module_query += " AND "; }
                                module_query += "(accounts.description LIKE '%" + what + "%' OR accounts.website='" + what + "' OR accounts.email1='" + what + "')";
                            }
                            fields = new string[] { "name", "phone_office", "phone_alternate", "billing_address_city", "email1" };
                            break;
                        }
                    // A module outside the four known names gets an empty clause and is skipped
                    // below.
                    default:
                        module_query = "";
                        break;
                }
                // An empty clause means no search value applied to this module, so the module is
                // not queried at all instead of listing every record.
                if (module_query != "")
                {
                    while (res_count < maxrows)
                    {
                        // Each request asks for up to maxrows entries starting at next_offset.
                        get_entry_list_result res = sugarService.get_entry_list(sugarSessionId, module.Name, module_query, "", next_offset, fields, maxrows, 0);
                        // Error "10" leads to one new login and one repeat of the request. If that
                        // login returns an empty id, the whole search fails with the login error,
                        // and matches found so far are not returned.
                        if (res.error.number == "10")
                        {
                            // Seems like the session timed out.
                            // Try to re-login
                            set_entry_result logres = login();
                            sugarSessionId = logres.id;
                            if (sugarSessionId != "")
                            {
                                res = sugarService.get_entry_list(sugarSessionId, module.Name, module_query, "", next_offset, fields, maxrows, 0);
                            }
                            else
                            {
                                return new dbResult("FAILURE", "UNDERLYING", "Session timed out and could not restart. Error: " + logres.error.description);
                            }
                        }
                        // A non-zero error number or an empty page ends paging for this module
                        // only; the next configured module is then tried.
                        next_offset = res.next_offset;
                        if (res.error.number != "0" || res.result_count == 0)
                        {
                            break;
                        }
                        foreach (entry_value rec in res.entry_list)
                        {
                            // Records already seen are skipped without counting toward maxrows, so
                            // a page made up only of repeats still moves on to the next offset.
                            if (!ids.Contains(rec.id))
                            {
                                ids.Add(rec.id);
                                dbPacket tele = new dbPacket("Telephone", "");
                                string name = "";
                                string ContactType = "";
                                string CompanyName = "";
                                string Town = "";
                                cdata = new dbPacket(rec.module_name, "");
                                // Values are taken from fixed positions in name_value_list: Leads
                                // and Contacts share one layout, while Employees and Accounts each
                                // have their own. As in getContact, Leads are typed Company, and
                                // Contacts and Employees are typed Contact.
                                switch (rec.module_name)
                                {
                                    case "Leads":
                                        ContactType = "Company";
                                        name = rec.name_value_list[0].value;
                                        name += (rec.name_value_list[0].value.Length == 0 ? "" : " ") + rec.name_value_list[1].value;
                                        name += (rec.name_value_list[1].value.Length == 0 ? "" : " ") + rec.name_value_list[2].value;
                                        CompanyName = rec.name_value_list[10].value;
                                        Town = rec.name_value_list[9].value;
                                        tele.set_Value("Home", null, rec.name_value_list[3].value);
                                        tele.set_Value("Mobile", null, rec.name_value_list[4].value);
                                        tele.set_Value("Work", null, rec.name_value_list[5].value);
                                        tele.set_Value("Other", null, rec.name_value_list[6].value);
                                        cdata.set_Value("Email", null, rec.name_value_list[7].value);
                                        cdata.set_Value("Email2", null, rec.name_value_list[8].value);
                                        break;
                                    case "Contacts":
                                        ContactType = "Contact";
                                        name = rec.name_value_list[0].value;
                                        name += (rec.name_value_list[0].value.Length == 0 ? "" : " ") + rec.name_value_list[1].value;
                                        name += (rec.name_value_list[1].value.Length == 0 ? "" : " ") + rec.name_value_list[2].value;
                                        if (rec.name_value_list.Length > 10) // Apparantly the lenght of the list may vary based on field content, so bad here
                                        {
                                            CompanyName = rec.name_value_list[10].value;
                                        }
                                        else
                                        {
                                            CompanyName = "";
                                        }
                                        Town = rec.name_value_list[9].value;
                                        tele.set_Value("Home", null, rec.name_value_list[3].value);
                                        tele.set_Value("Mobile", null, rec.name_value_list[4].value);
                                        tele.set_Value("Work", null, rec.name_value_list[5].value);
                                        tele.set_Value("Other", null, rec.name_value_list[6].value);
                                        cdata.set_Value("Email", null, rec.name_value_list[7].value);
                                        cdata.set_Value("Email2", null, rec.name_value_list[8].value);
                                        break;
                                    case "Employees":
                                        ContactType = "Contact";
                                        name = rec.name_value_list[0].value;
                                        name += (rec.name_value_list[0].value.Length == 0 ? "" : " ") + rec.name_value_list[1].value;
                                        CompanyName = "";
                                        tele.set_Value("Home", null, rec.name_value_list[2].value);
                                        tele.set_Value("Mobile", null, rec.name_value_list[3].value);
                                        tele.set_Value("Work", null, rec.name_value_list[4].value);
                                        tele.set_Value("Other", null, rec.name_value_list[5].value);
                                        Town = rec.name_value_list[6].value;
                                        cdata.set_Value("Email", null, rec.name_value_list[7].value);
                                        break;
                                    // Accounts have no person name, so ContactName ends up as an
                                    // empty string, and the two phones are stored as Office and
                                    // Alt.
                                    case "Accounts":
                                        name = "";
                                        ContactType = "Company";
                                        CompanyName = rec.name_value_list[0].value;
                                        tele.set_Value("Office", null, rec.name_value_list[2].value);
                                        tele.set_Value("Alt", null, rec.name_value_list[3].value);
                                        Town = rec.name_value_list[1].value;
                                        cdata.set_Value("Email", null, rec.name_value_list[4].value);
                                        break;
                                }
                                // Entities is created only once a record is kept, so it stays
                                // null, and the result is a failure, when no module produced
                                // anything.
                                if (entities == null)
                                {
                                    entities = new dbPacket("Entities", "");
                                }
                                // The common values are set after the switch, so each module case
                                // only prepares the local name, company, type and town.
                                cdata.set_Value("ContactName", null, name);
                                cdata.set_Value("CompanyName", null, CompanyName);
                                cdata.set_Value("ContactType", null, ContactType);
                                cdata.set_Value("Id", null, rec.module_name + ":" + rec.id);
                                cdata.set_Value("ShowURI", null, string.Format("{0}index.php?action=DetailView&module={1}&record={2}", this.m_config.get_Value("url", "").ToString(), rec.module_name, rec.id));
                                cdata.SubPackets.Add(tele);
                                // Search results carry only a town, which is stored under Address
                                // and Business through get_SubPacket with true, whatever the
                                // module calls its own address.
                                dbPacket address = cdata.get_SubPacket("Address", true);
                                dbPacket element = address.get_SubPacket("Business", true);
                                element.set_Value("Town", null, Town);
                                entities.SubPackets.Add(cdata);
                                res_count++;
                                // Leaving the foreach here also ends the while, whose condition
                                // now fails, and the check after the switch then ends the module
                                // loop.
                                if (res_count >= maxrows)
                                {
                                    break;
                                }
                            }
                        }
                    }
                }
                if (res_count >= maxrows)
                {
                    break;
                }
            }
            if (entities == null)
            {
                return new dbResult("FAILURE","DATAERROR","No results");
            }
            else
            {
                dbPacket res = new dbPacket("packet", null);
                res.SubPackets.Add(entities);
                return new dbResult("SUCCESS", res);
            }
        }

        /// <summary>
        /// Builds the credentials for a login call. The user comes from config; the password is
        /// hashed as the lower-case hex of the MD5 of its UTF-8 bytes, two digits per byte, giving
        /// 32 characters. The service Url is set before calling login, and the raw result is
        /// returned; callers treat an empty id as failure.
        /// </summary>
        private set_entry_result login()
        {
            user_auth Auth = new user_auth();
            Auth.user_name = m_config.get_Value("user", "").ToString();
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
            // The password comes from decrypting EncryptedPassword with the key "Sugar", and falls
            // back to the plain password value when that yields an empty string.
            string Password = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "Sugar");
            if (Password == "")
            {
                Password = m_config.get_Value("password", "").ToString();
            }
            foreach (byte b in md5.ComputeHash(Encoding.UTF8.GetBytes(Password)))
            {
                // If Auth.password starts out null, C# string += treats it as empty, so the first
                // byte's two hex digits begin the text.
                Auth.password += b.ToString("x2");
            }
            // URL to the API has chanced from api/soap/soap*_*_service.php
            // to soap.php
            sugarService.Url = m_config.get_Value("url", "").ToString() + @"soap.php";
            set_entry_result loginRes = sugarService.login(Auth, "UC.Plugin.Sugar");
            return loginRes;
        }

        /// <summary>
        /// Service proxy and session id shared by all calls. An empty id means no session, which
        /// load and the re-login paths test for.
        /// </summary>
        private sugarsoap sugarService;
        private string sugarSessionId;
        /// <summary>
        /// Prepares a fresh proxy and marks that no session exists yet; load performs the actual
        /// login.
        /// </summary>
        protected override void initialize()
        {
            sugarService = new sugarsoap();
            sugarSessionId = "";
        }

        /// <summary>
        /// Logs in only when no session is held, so repeated load calls reuse the current session.
        /// An empty id from login is logged and thrown as an Exception carrying the service's error
        /// text.
        /// </summary>
        protected override void load()
        {
            if (sugarSessionId == "")
            {
                sugarService.Url = m_config.get_Value("url").ToString() + "soap.php";
                set_entry_result res = login();
                sugarSessionId = res.id;
                if (sugarSessionId == "")
                {
                    this.AddLogRow("Load failed with error '" + res.error.description + "'");
                    throw new Exception(res.error.description);
                }
                this.AddLogRow("Loaded session: " + sugarSessionId);
            }
            else
            {
                this.AddLogRow("Session already running, no need to re-login");
            }
        }

        /// <summary>
        /// Logs out only when a session id is held, then clears it so the next load logs in again.
        /// </summary>
        protected override void unload()
        {
            if (!String.IsNullOrEmpty(sugarSessionId))
            {
                sugarService.logout(sugarSessionId);
                this.sugarSessionId = "";
            }
        }

        /// <summary>
        /// Opens the record's detail page for an id of the form module:record. Appending ":" before
        /// searching ensures the module part is found even without a colon; in that case IndexOf
        /// gives -1 and the record part becomes the whole id. Example: "Accounts:42" gives module
        /// Accounts and record 42, while "42" gives 42 for both.
        /// </summary>
        protected override dbResult actShowContact(string id)
        {
            string url;
            url = "index.php?action=DetailView&module=" + id.Substring(0,(id + ":").IndexOf(':'));
            url += "&record=" + id.Substring(id.IndexOf(':') + 1);
            url = m_config.get_Value("url").ToString() + url;
            
            // On Unix the page is passed to xdg-open; elsewhere the url itself goes to
            // Process.Start. SUCCESS is returned once the process call returns.
            if (Environment.OSVersion.Platform == PlatformID.Unix) System.Diagnostics.Process.Start("xdg-open", url); else System.Diagnostics.Process.Start(url);
            return new dbResult("SUCCESS", "", "");
        }

    }
}
