/*
 * Looks up contacts on an OpenERP server over XML-RPC, mapping five entity kinds (partners, leads,
 * employees, applicants, companies) to server models. load logs in through the common endpoint and
 * stores the user id, which every later search or read on the object endpoint sends along with the
 * decrypted configured password. find turns Who/Where/What/Telephone into per-model domain filters
 * and converts matching records into contact packets through getContactForCache, the same mapper
 * used by cacheRecord and getContactData. Caching expects cacheStart, then repeated cacheRecord
 * calls until Eof, then cacheStop, all sharing the cache fields. Contact ids take the form
 * "Type:serverId" and are split at the first colon by getPicture, getContactData and
 * actShowContact.
 */
using System;
using System.Collections.Generic;
using UCClient;
using System.Windows.Forms;
using CookComputing.XmlRpc;
using System.Drawing;
using System.IO;
using Microsoft.Win32;

namespace addinMeldeRo
{
    /// <summary>
    /// Contact source that fills in the ContactsBase hooks with OpenERP calls, keeping cache
    /// progress in instance fields between cacheRecord calls.
    /// </summary>
    public class OpenERP : ContactsBase
    {
        /// <summary>
        /// Copy of the configured Entities packet that cacheRecord consumes from the front,
        /// removing each entity once its records are loaded.
        /// </summary>
        private dbPacket cacheEntities;
        /// <summary>
        /// Entity currently being cached, such as "Partners"; it becomes the packet type and id
        /// prefix of every cached contact.
        /// </summary>
        private string cacheEntity;
        /// <summary>
        /// Records loaded for the current entity; null, empty or fully consumed makes cacheRecord
        /// fetch again.
        /// </summary>
        private XmlRpcStruct[] cacheRecords;
        /// <summary>
        /// Position in cacheRecords of the next record cacheRecord returns.
        /// </summary>
        private int cacheIndex = 0;
        /// <summary>
        /// Added to cacheIndex to form the offset used when cacheRecord asks for further records of
        /// the same entity.
        /// </summary>
        private int cacheStartIndex = 0;
        /// <summary>
        /// Configuration page created on first request by getProperty and returned again on later
        /// requests.
        /// </summary>
        private cfgOpenERP pageOpenERP;

        /// <summary>
        /// Only employees (photo field) and companies (logo field) have an image field here; other
        /// types return null before any server call. For those two types, one record is found by
        /// id, only the image field is read, and the base64 text is decoded into a Bitmap.
        /// </summary>
        protected override Image getPicture(string type, string state)
        {
            try
            {
                XmlRpcStruct xrsSel = null;
                string strModel = "";
                string strImage = "";

                // state is "Type:id", for example "Employees:7" selects "employees". Without a
                // colon IndexOf gives -1, Substring throws, and the catch below logs it and
                // returns null.
                switch (state.Substring(0, state.IndexOf(':')).ToLower()) {
                    case "partners":
                        strModel = "res.partner";
                        break;
                    case "leads":
                        strModel = "crm.lead";
                        break;
                    case "employees":
                        strModel = "hr.employee";
                        strImage = "photo";
                        break;
                    case "applicants":
                        strModel = "hr.applicant";
                        break;
                    case "companies":
                        strModel = "res.company";
                        strImage = "logo";
                        break;
                }

                if (strImage == "")
                    return null;

                IOpenERPObject objServer = XmlRpcProxyGen.Create<IOpenERPObject>();
                objServer.Url = m_config["URL", ""].ToString() + "xmlrpc/object";
                string strPassword = Helper.DecryptAES(m_config["EncryptedPassword", ""].ToString(), "OpenERP");
                // The domain is a single [id, =, idText] condition; the ids it returns are then
                // read for the image field alone.
                object[] objEntity = objServer.search(m_config["Database", ""].ToString(), userid, strPassword, strModel, "search", new object[] { new string[] { "id", "=", state.Substring(state.IndexOf(':') + 1) } });
                objEntity = objServer.read(m_config["Database", ""].ToString(), userid, strPassword, strModel, "read", objEntity, new object[] { strImage });

                // No record with that id gives an empty read result and no picture.
                if (objEntity.Length < 1)
                    return null;

                xrsSel = (XmlRpcStruct)objEntity[0];

                // A field value that is not valid base64 makes FromBase64String throw, which is
                // logged and yields null.
                byte[] ImageBytes = Convert.FromBase64String(xrsSel[strImage].ToString());
                // Image.FromStream needs its stream for the image's lifetime, so the image is
                // copied into a new Bitmap before both are disposed.
                using (Stream stream = new MemoryStream(ImageBytes))
                using (Image img = Image.FromStream(stream))
                    return new Bitmap(img);
            }
            catch (Exception ex)
            {
                // Any failure, whether a server call or image decoding, is only logged; the method
                // then falls through to return null.
                AddLogRow("Exception while getting picture: " + ex.Message);
            }

            return null;
        }

        /// <summary>
        /// Property names are matched case-insensitively; "capabilities" reports cache support, and
        /// any other name gives null.
        /// </summary>
        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                case "cfgopenerp":
                    if (pageOpenERP == null)
                        pageOpenERP = new cfgOpenERP();
                    return pageOpenERP;
                case "capabilities":
                    return new dbPacket("Capabilities", "Cache=Yes");
            }
            return null;
        }

        protected override Image icon16
        {
            get { return Properties.Resources.OpenERP16.ToBitmap(); }
        }

        protected override Image icon32
        {
            get { return Properties.Resources.OpenERP32.ToBitmap(); }
        }

        protected override string name
        {
            get { return "OpenERP"; }
        }

        private dbPacket _configControls;
        /// <summary>
        /// Built once from fixed XML naming one page with Id cfgOpenERP, the same id getProperty
        /// answers with its page.
        /// </summary>
        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    _configControls = new dbPacket(XmlHelper.StringToElement(@"<ConfigurationControls><Page1><Id>cfgOpenERP</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        /// <summary>
        /// Returns one contact per call, looping until a current record exists. With cacheIndex 0
        /// it takes the next configured entity, loads all its records and starts at the first one;
        /// once no entities remain it returns Eof=1. With cacheIndex non-zero the current records
        /// are used up, so it asks the server for records at offset cacheIndex + cacheStartIndex.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            // For example, after loading 3 partner records, calls 1 to 3 return indexes 0, 1 and
            // 2. On the fourth call cacheIndex is 3, so the loop runs the non-zero branch.
            while (cacheRecords == null || cacheRecords.Length == 0 || cacheIndex >= cacheRecords.Length)
            {
                IOpenERPObject objServer = XmlRpcProxyGen.Create<IOpenERPObject>();
                objServer.Url = m_config["URL", ""].ToString() + "xmlrpc/object";

                string strPassword = Helper.DecryptAES(m_config["EncryptedPassword", ""].ToString(), "OpenERP");
                
                if (cacheIndex != 0)
                {
                    string strModel = "";
                    switch(cacheEntity) {
                        case "Partners":
                            strModel = "res.partner";
                            break;
                        case "Leads":
                            strModel = "crm.lead";
                            break;
                        case "Employees":
                            strModel = "hr.employee";
                            break;
                        case "Companies":
                            strModel = "res.company";
                            break;
                        case "Applicants":
                            strModel = "hr.applicant";
                            break;
                    }
                    
                    try
                    {
                        // Records of the same entity are requested through an "offset" condition;
                        // an empty read result is stored as null.
                        object[] objEntities = objServer.search(m_config["Database", ""].ToString(), userid, strPassword, strModel, "search", new object[] { new object[] { "offset", "=", cacheIndex + cacheStartIndex } });
                        cacheRecords = objServer.read(m_config["Database", ""].ToString(), userid, strPassword, strModel, "read", objEntities);
                        if (cacheRecords.Length == 0)
                            cacheRecords = null;
                    }
                    catch (Exception ex)
                    {
                        // On a failed request, cacheIndex is reset to 0 so the next pass through
                        // the loop takes the else branch and moves to the next entity.
                        AddLogRow("Exception getting next page for cache: " + ex.ToString());
                        cacheRecords = null;
                        cacheIndex = 0;
                    }
                }
                else
                {
                    // No entities left means caching is complete.
                    if (cacheEntities.SubPackets.Count == 0)
                        return new dbResult("SUCCESS", new dbValues("Eof=1"));
                    // The first remaining sub-packet names the entity; it is removed below so the
                    // following pass takes the next one.
                    cacheEntity = cacheEntities.SubPackets[0].Name;
                    string strModel = "";
                    switch(cacheEntity) {
                        case "Partners":
                            strModel = "res.partner";
                            break;
                        case "Leads":
                            strModel = "crm.lead";
                            break;
                        case "Employees":
                            strModel = "hr.employee";
                            break;
                        case "Companies":
                            strModel = "res.company";
                            break;
                        case "Applicants":
                            strModel = "hr.applicant";
                            break;
                    }
                    cacheEntities.SubPackets[0].RemoveFromParent();
                    // This search has no domain argument, and everything it returns is read in
                    // full.
                    object[] objEntities = objServer.search(m_config["Database", ""].ToString(), userid, strPassword, strModel, "search");
                    cacheRecords = objServer.read(m_config["Database", ""].ToString(), userid, strPassword, strModel, "read", objEntities);
                    // This branch runs only with cacheIndex 0, so cacheStartIndex becomes 0 here
                    // before the index is reset.
                    cacheStartIndex = cacheIndex;
                    cacheIndex = 0;
                }
            }

            // The loop has left cacheIndex inside cacheRecords, so this index is in range.
            XmlRpcStruct xrs = cacheRecords[cacheIndex];
            dbPacket p = getContactForCache(xrs, cacheEntity);

            // Advance so the next call returns the following record.
            cacheIndex++;
            return new dbResult("SUCCESS", p);
        }

        /// <summary>
        /// Must run before cacheRecord, which dereferences cacheEntities. It takes a clone of the
        /// configured Entities packet for cacheRecord to consume and clears all progress.
        /// </summary>
        protected override void cacheStart()
        {
            cacheEntities = m_config.get_SubPacket("Entities", false).Clone();
            cacheEntity = "";
            cacheIndex = 0;
            cacheStartIndex = 0;
            cacheRecords = null;
        }

        /// <summary>
        /// Clears all cache state; cacheEntities becomes null, so cacheStart must run again before
        /// any further cacheRecord call.
        /// </summary>
        protected override void cacheStop()
        {
            cacheEntity = "";
            cacheEntities = null;
            cacheIndex = 0;
            cacheRecords = null;
            cacheStartIndex = 0;
        }
        
        /// <summary>
        /// Builds an OpenERP domain in prefix form: a "|" joins the next two conditions with OR,
        /// and consecutive terms are ANDed. For example, who "Smith" adds ["|", name ilike %Smith%,
        /// subname ilike %Smith%]. Empty arguments add nothing, so all-empty input gives an empty
        /// list. tel is already the wildcard pattern from find and is not wrapped again.
        /// </summary>
        private List<object> getPartnerFilters(string who, string where, string what, string tel)
        {
            List<object> filters = new List<object>();
						
            if (who != "") {
            	filters.AddRange(new object[] { "|", new string[] { "name", "ilike", "%" + who + "%" }, new string[] { "subname", "ilike", "%" + who + "%" } });
            }

            if (tel != ""){
                filters.AddRange(new object[] { "|", new string[] { "phone", "ilike", tel }, new string[] { "mobile", "ilike", tel } });
            }

            if (where != ""){
                filters.AddRange(new object[] { new string[] { "city", "ilike", "%" + where + "%" } });
            }

            if (what != ""){
            	filters.AddRange(new object[] { "|", new string[] { "email", "ilike", "%" + what + "%" }, new string[] { "website", "ilike", "%" + what + "%" } });
            }

            return filters;
        }

        /// <summary>
        /// Leads match who on contact_name, tel on phone or mobile, where on city and what on
        /// email_from, all ANDed.
        /// </summary>
        private List<object> getLeadFilters(string who, string where, string what, string tel)
        {
            List<object> filters = new List<object>();

            if (who != "")
                filters.AddRange(new object[] { new string[] { "contact_name", "ilike", "%" + who + "%" } });

            if (tel != "")
                filters.AddRange(new object[] { "|", new string[] { "phone", "ilike", tel }, new string[] { "mobile", "ilike", tel } });

            if (where != "")
                filters.AddRange(new object[] { new string[] { "city", "ilike", "%" + where + "%" } });

            if (what != "")
            	filters.AddRange(new object[] { new string[] { "email_from", "ilike", "%" + what + "%" } });

            return filters;
        }

        /// <summary>
        /// Employees match who on name, tel on work or mobile phone, where on city and what on
        /// work_email.
        /// </summary>
        private List<object> getEmployeeFilters(string who, string where, string what, string tel)
        {
        	
            List<object> filters = new List<object>();

            if (who != "") {
            	filters.AddRange(new object[] { new string[] { "name", "ilike", "%" + who + "%" } });
            }

            if (tel != ""){
                filters.AddRange(new object[] { "|", new string[] { "work_phone", "ilike", tel }, new string[] { "mobile_phone", "ilike", tel } });
            }

            if (where != ""){
                filters.AddRange(new object[] { new string[] { "city", "ilike", "%" + where + "%" } });
            }

            if (what != ""){
            	filters.AddRange(new object[] { new string[] { "work_email", "ilike", "%" + what + "%" } });
            }

            return filters;
        }
        
        /// <summary>
        /// Applicants have no city condition, so where is ignored; the other three map to the
        /// partner_ and email_from fields.
        /// </summary>
        private List<object> getApplicantFilters(string who, string where, string what, string tel)
        {
        	
            List<object> filters = new List<object>();

            if (who != "") {
            	filters.AddRange(new object[] { new string[] { "partner_name", "ilike", "%" + who + "%" } });
            }

            if (tel != ""){
                filters.AddRange(new object[] { "|", new string[] { "partner_phone", "ilike", tel }, new string[] { "partner_mobile", "ilike", tel } });
            }

            if (what != ""){
            	filters.AddRange(new object[] { new string[] { "email_from", "ilike", "%" + what + "%" } });
            }

            return filters;
        }

        /// <summary>
        /// Companies are filtered only by name and phone; where and what add no condition.
        /// </summary>
        private List<object> getCompanyFilters(string who, string where, string what, string tel)
        {
            List<object> filters = new List<object>();
						
            if (who != "") {
                filters.AddRange(new object[] { new string[] { "name", "ilike", "%" + who + "%" } });
            }

            if (tel != ""){
                filters.AddRange(new object[] { new string[] { "phone", "ilike", tel } });
            }

            return filters;
        }
        
        /// <summary>
        /// Searches each configured entity in turn and gathers up to maxRows contacts into one
        /// Entities packet. MaxRows defaults to 1 and is capped at 100; a non-numeric value makes
        /// int.Parse throw outside any catch.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            dbPacket packOut = null;

            int maxRows = int.Parse(vars["MaxRows", 1].ToString());
            if (maxRows > 100)
                maxRows = 100;

            string who = vars["Who", ""].ToString();
            string where = vars["Where", ""].ToString();
            string what = vars["What", ""].ToString();

            // Digits of the telephone are joined with wildcards, for example "+41 44-123" cleans
            // to "4144123" and becomes "%4%1%4%4%1%2%3%", so separators stored on the server still
            // match. With no digits the pattern stays "%" and is reset to "", meaning no phone
            // filter.
            string tel = "%";
            foreach (char chr in cleanTel(vars["Telephone", ""].ToString()))
                tel += chr + "%";
            if (tel == "%")
                tel = "";

            IOpenERPObject objServer = XmlRpcProxyGen.Create<IOpenERPObject>();
            objServer.Url = m_config["URL", ""].ToString() + "xmlrpc/object";
            string strPassword = Helper.DecryptAES(m_config["EncryptedPassword", ""].ToString(), "OpenERP");

            // A failure for one entity is logged and the loop continues with the next entity.
            foreach (dbPacket pEnt in m_config.get_SubPacket("Entities", false).SubPackets)
            {
                try
                {
                    List<object> filters = new List<object>();
                    string strModel = "";
                    // An entity name outside these five leaves strModel empty and adds no filters.
                    switch (pEnt.Name)
                    {
                        case "Partners":
                            strModel = "res.partner";
                            filters.AddRange(getPartnerFilters(who, where, what, tel));
                            break;
                        case "Leads":
                            strModel = "crm.lead";
                            filters.AddRange(getLeadFilters(who, where, what, tel));
                            break;
                        case "Companies":
                            strModel = "res.company";
                            filters.AddRange(getCompanyFilters(who, where, what, tel));
                            break;
                        
                        case "Employees":
                            strModel = "hr.employee";
                            filters.AddRange(getEmployeeFilters(who, where, what, tel));
                            break;
                        case "Applicants":
                            strModel = "hr.applicant";
                            filters.AddRange(getApplicantFilters(who, where, what, tel));
                            break;
                    }

                    object[] objEntities;
                    // Without filters no search is sent, and read receives an empty id array.
                    if (filters.Count > 0)
                        objEntities = objServer.search(m_config["Database", ""].ToString(), userid, strPassword, strModel, "search", filters.ToArray());
                    else
                        objEntities = new object[0];

                    XmlRpcStruct[] xrsEnts = objServer.read(m_config["Database", ""].ToString(), userid, strPassword, strModel, "read", objEntities);

                    foreach (XmlRpcStruct xrs in xrsEnts)
                    {
                        dbPacket packContact = getContactForCache(xrs, pEnt.Name);

                        // Rechecks the mapped telephone numbers with testTels; an empty tel
                        // accepts every record.
                        if (testTels(tel, packContact))
                        {
                            if (packOut == null)
                                packOut = new dbPacket("Entities");

                            packOut.SubPackets.Add(packContact);

                            // This break ends only the current entity; the check after the loop
                            // stops the remaining entities too.
                            if (packOut.SubPackets.Count >= maxRows)
                                break;
                        }
                    }
                    if (packOut != null && packOut.SubPackets.Count >= maxRows)
                        break;
                }
                catch (Exception ex) {
                    AddLogRow("Exception while searching: " + ex.ToString());
                }
            }

            // Zero matches across all entities is reported as FAILURE/DATAERROR; otherwise the
            // Entities packet is wrapped in a "packet" packet.
            if (packOut == null)
                return new dbResult("FAILURE", "DATAERROR", "No results");
            else
            {
                dbPacket packResults = new dbPacket("packet", "");
                packResults.SubPackets.Add(packOut);
                return new dbResult("SUCCESS", packResults);
            }
        }

        /// <summary>
        /// Receives the wildcard pattern from find; cleanTel strips the % signs, leaving the
        /// digits, for example "4144123". A contact passes when the digits of any Telephone
        /// sub-packet contain that run, so "+41 44 123" cleans to "4144123" and matches.
        /// </summary>
        private bool testTels(string tel, dbPacket p) {
            if (tel == "")
                return true;

            tel = cleanTel(tel);
            dbPacket[] packTels = p.get_SubPackets("Telephone");

            foreach (dbPacket pT in packTels) {
                if (cleanTel(pT.InnerText).Contains(tel))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Keeps only the ASCII digits 0 to 9 in order, so "(044) 12-3" gives "044123" and a string
        /// with no digits gives "".
        /// </summary>
        private string cleanTel(string dirtyTel) {
            string tel = "";
            foreach (char chr in dirtyTel) {
                if ((chr >= '0') && (chr <= '9'))
                    tel += chr;
            }
            return tel;
        }

        protected override void initialize()
        {
        }

        /// <summary>
        /// Zero until load succeeds; it is sent with every object-endpoint call and reset by
        /// unload.
        /// </summary>
        private int userid = 0;

        /// <summary>
        /// Logs in through the common endpoint with the configured Database and Username and the
        /// decrypted password, then stores the returned user id for later calls.
        /// </summary>
        protected override void load()
        {
            IOpenERPCommon objService = XmlRpcProxyGen.Create<IOpenERPCommon>();
            objService.Url = m_config["URL", ""].ToString() + "xmlrpc/common";
            userid = objService.login(m_config["Database", ""].ToString(), m_config["Username", ""].ToString(), Helper.DecryptAES(m_config["EncryptedPassword", ""].ToString(), "OpenERP"));
        }

        /// <summary>
        /// Calls logout on the common endpoint, then clears userid.
        /// </summary>
        protected override void unload()
        {
            IOpenERPCommon objService = XmlRpcProxyGen.Create<IOpenERPCommon>();
            objService.Url = m_config["URL", ""].ToString() + "xmlrpc/common";
            objService.logout();
            userid = 0;
        }

        /// <summary>
        /// The caller's cfg is replaced only when the dialog returns OK; the dialog result is
        /// passed back either way.
        /// </summary>
        protected override DialogResult configure(ref dbPacket cfg)
        {
            frmCfgOpenERP frmCfg = new frmCfgOpenERP();
            frmCfg.Config = cfg;
            
            DialogResult dlg = frmCfg.ShowDialog();
            if (dlg == DialogResult.OK)
            {
                cfg = frmCfg.Config;
            }

            return dlg;
        }

        /// <summary>
        /// Names the five entity kinds that the string switches in this class handle.
        /// </summary>
        internal enum Entities
        {
            Partners, Leads, Employees, Applicants, Companies
        }

        /// <summary>
        /// id is "Type:serverId". The record is found by id and read with all fields, then mapped
        /// with the Type prefix as packet type. An id with no record leaves objEntity empty, so
        /// objEntity[0] throws to the caller.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
            XmlRpcStruct xrsSel = null;
            string strModel = "";

            switch (id.Substring(0, id.IndexOf(':')).ToLower()) {
                case "partners":
                    strModel = "res.partner";
                    break;
                case "leads":
                    strModel = "crm.lead";
                    break;
                case "employees":
                    strModel = "hr.employee";
                    break;
                case "applicants":
                    strModel = "hr.applicant";
                    break;
                case "companies":
                    strModel = "res.company";
                    break;
            }

            IOpenERPObject objServer = XmlRpcProxyGen.Create<IOpenERPObject>();
            objServer.Url = m_config["URL", ""].ToString() + "xmlrpc/object";
            string strPassword = Helper.DecryptAES(m_config["EncryptedPassword", ""].ToString(), "OpenERP");
            object[] objEntity = objServer.search(m_config["Database", ""].ToString(), userid, strPassword, strModel, "search", new object[] { new string[] { "id", "=", id.Substring(id.IndexOf(':') + 1) } });
            objEntity = objServer.read(m_config["Database", ""].ToString(), userid, strPassword, strModel, "read", objEntity);

            xrsSel = (XmlRpcStruct)objEntity[0];
            return getContactForCache(xrsSel, id.Substring(0, id.IndexOf(':')));
        }

        /// <summary>
        /// Maps null and boolean false to an empty string; any other value, including true, becomes
        /// its ToString text.
        /// </summary>
        private string getValue(object value)
        {
        	if (value == null)
        		return "";
            if (value is bool) {
            	if ((bool)value == false)
	        		return "";
            }
        		
            return value.ToString();
        }

        /// <summary>
        /// Maps one server record to a contact packet whose Id is "type:id". The fields copied
        /// depend on the type, compared case-insensitively. Backslash keys such as Telephone\Phone
        /// fill the Telephone sub-packets that testTels reads.
        /// </summary>
        private dbPacket getContactForCache(XmlRpcStruct result, string type)
        {
            dbPacket p = new dbPacket(type);
            p["Id"] = type + ":" + result["id"];
            switch (type.ToLower()) {
            	case "partners":
		            p["CompanyName"] = getValue(result["name"]);
		            p["ContactName"] = getValue(result["subname"]);
		            p["Telephone\\Phone"] = getValue(result["phone"]);
		            p["Telephone\\Mobile"] = getValue(result["mobile"]);
		            p["Address\\Business\\Town"] = getValue(result["city"]);
		            p["Email"] = getValue(result["email"]);
		            p["Website"] = getValue(result["website"]);
		            break;
					case "leads":
		            p["ContactName"] = getValue(result["contact_name"]);
		            p["Telephone\\Phone"] = getValue(result["phone"]);
		            p["Telephone\\Mobile"] = getValue(result["mobile"]);
		            p["Address\\Business\\Town"] = getValue(result["city"]);
		            p["Email"] = getValue(result["email_from"]);
		            break;
					case "employees":
		            p["ContactName"] = getValue(result["name"]);
		            p["Telephone\\Phone"] = getValue(result["work_phone"]);
		            p["Telephone\\Mobile"] = getValue(result["mobile_phone"]);
		            p["Address\\Business\\Town"] = getValue(result["city"]);
		            p["Email"] = getValue(result["work_email"]);
		            break;
					case "applicants":
		            p["ContactName"] = getValue(result["partner_name"]);
		            p["Telephone\\Phone"] = getValue(result["partner_phone"]);
		            p["Telephone\\Mobile"] = getValue(result["partner_mobile"]);
		            p["Email"] = getValue(result["email_from"]);
		            break;
					case "companies":
		            p["CompanyName"] = getValue(result["name"]);
		            p["Telephone\\Phone"] = getValue(result["phone"]);
		            p["Address\\Business\\Town"] = getValue(result["city"]);
		            p["Email"] = getValue(result["email"]);
		            p["Website"] = getValue(result["website"]);
		            break;
            }
            // A non-empty ContactName marks the packet as a Contact; otherwise it is a Company,
            // for example a partner with a blank subname or any company record.
            if (!(String.IsNullOrEmpty(p["ContactName", ""].ToString())))
                p["ContactType"] = "Contact";
            else
                p["ContactType"] = "Company";

            return p;
        }

        /// <summary>
        /// Opens the record in the OpenERP web client in the default browser. The URL is built from
        /// the configured server root, the numeric id after the colon and the model of the Type
        /// prefix.
        /// </summary>
        protected override dbResult actShowContact(string id)
        {
            string strModel = "";
            switch (id.Substring(0, id.IndexOf(':')).ToLower()) {
                case "partners":
                    strModel = "res.partner";
                    break;
                case "leads":
                    strModel = "crm.lead";
                    break;
                case "employees":
                    strModel = "hr.employee";
                    break;
                case "applicants":
                    strModel = "hr.applicant";
                    break;
                case "companies":
                    strModel = "res.company";
                    break;
            }

            id = id.Substring(id.IndexOf(':') + 1);

            string domain = m_config["URL", ""].ToString();
            if (domain.IndexOf('/', 8) != -1)
                domain = domain.Substring(0, domain.IndexOf('/', 8));
            string url = String.Format("{0}/web/webclient/home#id={1}&view_type=page&title=undefined&model={2}", domain, id, strModel);

            // iexplore.exe is used when the default browser cannot be read from the registry.
            string all = "iexplore.exe";

            try
            {
                // The HTTP open command normally starts with a quoted executable path, so the text
                // between the first two quotes is taken. An unquoted or missing value throws,
                // which keeps iexplore.exe.
                using (RegistryKey defaultBrowserCommand = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(@"HTTP\shell\open\command", false))
                    all = ((string)defaultBrowserCommand.GetValue(null, null)).Split('"')[1];
            }
            catch (Exception ex)
            {
                AddLogRow("Using IE because exception while getting default browser: " + ex.Message);
            }

            // On Unix xdg-open replaces any browser found above.
            if (Environment.OSVersion.Platform == PlatformID.Unix) all = "xdg-open";
            // The URL is passed as one quoted argument, with any quote inside it encoded as %22 so
            // the argument cannot be split.
            System.Diagnostics.Process.Start(all, "\"" + url.Replace("\"", "%22") + "\"");

            // Success is reported once the process start call returns.
            return errSuccess;
        }
    }
}
