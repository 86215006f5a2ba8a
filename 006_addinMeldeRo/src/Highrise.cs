/*
 * Connects the add-in to an XML web service at the configured "URL" and maps its company and
 * person records into dbPacket contacts. Every request authenticates the same way: the
 * "EncryptedPassword" setting, after Helper.DecryptAES with key "Highrise", is sent as the
 * credential user name with an empty password. find, getContactData and the
 * cacheStart/cacheRecord/cacheStop cycle all fetch XML and pass each record node to
 * getContactForCache. That method builds contact Ids in the form "entity:id", which getPicture,
 * getContactData and actShowContact later split at the colon to rebuild the record's URL.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using Galrelin;
using System.Net;
using System.Xml;
using System.IO;
using UCClient;

namespace addinMeldeRo
{
    /// <summary>
    /// Reads three settings from m_config: "URL" as the service base, "EncryptedPassword", and the
    /// "Entities" sub-packet, whose child packet names, lowercased, become URL path segments and
    /// XML root names.
    /// </summary>
    public class Highrise : ContactsBase
    {
        internal enum Entities
        {
            People,
            Companies
        }

        /// <summary>
        /// state must contain a colon or the Substring calls throw; for example "company:42"
        /// requests URL/companies/42.xml and reads company/avatar-url, while any other prefix such
        /// as "person:7" requests /people/7.xml and reads person/avatar-url.
        /// </summary>
        protected override Image getPicture(string type, string state)
        {
            string url = this.m_config.get_Value("URL", "").ToString();
            string entity = state.Substring(0, state.IndexOf(':'));

            if (entity == "company")
                url += "/companies/";
            else
                url += "/people/";

            url += state.Substring(state.IndexOf(':') + 1) + ".xml";
            
            HttpWebRequest req = (HttpWebRequest)HttpWebRequest.Create(url);
            req.Credentials = new NetworkCredential(Helper.DecryptAES(this.m_config.get_Value("EncryptedPassword", "").ToString(), "Highrise"), "");
            HttpWebResponse response = (HttpWebResponse)req.GetResponse();
            XmlDocument result = new XmlDocument();
            try
            {
                result.Load(response.GetResponseStream());
            }
            finally
            {
                response.Close();
            }

            XmlNode nod = result.SelectSingleNode(entity + "/avatar-url");
            // A missing or empty avatar element yields null instead of an image.
            if (nod == null || nod.InnerText == "")
                return null;

            req = (HttpWebRequest)HttpWebRequest.Create(nod.InnerText);
            req.Credentials = new NetworkCredential(Helper.DecryptAES(this.m_config.get_Value("EncryptedPassword", "").ToString(), "Highrise"), "");
            using (WebResponse resp = req.GetResponse())
            {
                // The MemoryStream is not disposed because Image.FromStream needs its stream to
                // stay open for the life of the returned image.
                MemoryStream ms = new MemoryStream();
                resp.GetResponseStream().CopyTo(ms);
                ms.Position = 0;
                return Image.FromStream(ms);
            }
        }


        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                // The key matches the Id "cfgHighrise" from m_configurationControls after
                // lowercasing; the page is created on the first request and the same instance is
                // returned afterwards.
                case "cfghighrise":
                    if (pageHighrise == null)
                        pageHighrise = new cfgHighrise();
                    return pageHighrise;
                case "capabilities":
                    // Advertises Cache=Yes; unknown property names fall through and return null.
                    return new dbPacket("Capabilities", "Cache=Yes");
            }
            return null;
        }

        cfgHighrise pageHighrise = null;

        protected override System.Drawing.Image icon16
        {
            get { return addinMeldeRo.Properties.Resources.Highrise16.ToBitmap(); }
        }

        protected override System.Drawing.Image icon32
        {
            get { return addinMeldeRo.Properties.Resources.Highrise32.ToBitmap(); }
        }

        protected override string name
        {
            get { return "Highrise"; }
        }

        dbPacket _configControls = null;
        protected override dbPacket m_configurationControls
        {
            get
            {
                // Built once and reused; it declares a single configuration page whose Id is
                // resolved through getProperty.
                if (_configControls == null)
                    _configControls = new dbPacket(XmlHelper.StringToElement(@"<ConfigurationControls><Page1><Id>cfgHighrise</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                return _configControls;
            }
        }

        /// <summary>
        /// Cursor state shared by cacheStart, cacheRecord and cacheStop: the entity names still to
        /// fetch, the entity being read, its current page of records, and a count of records taken
        /// from that entity, which is used as the paging offset.
        /// </summary>
        dbPacket cacheEntities = null;
        string cacheEntity = "";
        XmlDocument cacheRecords = null;
        int cacheStartIndex = 0;

        /// <summary>
        /// Returns one record per call and Eof=1 once every entity is used up; cacheStart must run
        /// first, or cacheEntities is null and the call throws.
        /// </summary>
        protected override UCClient.dbResult cacheRecord()
        {
            // Loops until a page with at least one record is held, so entities or pages that come
            // back empty or fail are skipped within a single call.
            while (cacheRecords == null || cacheRecords.SelectSingleNode(cacheEntity).ChildNodes.Count == 0)
            {
                if (cacheRecords == null)
                {
                    if (cacheEntities.SubPackets.Count == 0)
                        return new dbResult("SUCCESS", new dbValues("Eof=1"));
                    try
                    {
                        // The entity is removed from the queue before its fetch, so an entity
                        // whose request throws is logged and skipped, not retried.
                        cacheEntity = cacheEntities.SubPackets[0].Name.ToLower();
                        cacheEntities.SubPackets[0].RemoveFromParent();
                        cacheStartIndex = 0;

                        HttpWebRequest req = (HttpWebRequest)HttpWebRequest.Create(string.Format("{0}/{1}.xml", this.m_config.get_Value("URL", "").ToString(), cacheEntity));
                        req.Credentials = new NetworkCredential(Helper.DecryptAES(this.m_config.get_Value("EncryptedPassword", "").ToString(), "Highrise"), "");
                        HttpWebResponse response = (HttpWebResponse)req.GetResponse();
                        cacheRecords = new XmlDocument();
                        try
                        {
                            cacheRecords.Load(response.GetResponseStream());
                        }
                        finally
                        {
                            response.Close();
                        }
                        // An empty or missing root element clears cacheRecords, which moves the
                        // loop on to the next entity.
                        if (cacheRecords.SelectSingleNode(cacheEntity) == null || cacheRecords.SelectSingleNode(cacheEntity).ChildNodes.Count == 0)
                            cacheRecords = null;
                    }

                    catch (Exception ex)
                    {
                        AddLogRow("Exception while caching new entity: " + ex.ToString());
                        cacheRecords = null;
                    }
                    

                }

                else if (cacheRecords.SelectSingleNode(cacheEntity).ChildNodes.Count == 0)
                {
                    try
                    {
                        HttpWebRequest req = (HttpWebRequest)HttpWebRequest.Create(string.Format("{0}/{1}.xml?n={2}", this.m_config.get_Value("URL", "").ToString(), cacheEntity, cacheStartIndex));
                        req.Credentials = new NetworkCredential(Helper.DecryptAES(this.m_config.get_Value("EncryptedPassword", "").ToString(), "Highrise"), "");
                        HttpWebResponse response = (HttpWebResponse)req.GetResponse();
                        cacheRecords = new XmlDocument();
                        try
                        {
                            cacheRecords.Load(response.GetResponseStream());
                        }
                        finally
                        {
                            response.Close();
                        }
                        if (cacheRecords.SelectSingleNode(cacheEntity) == null || cacheRecords.SelectSingleNode(cacheEntity).ChildNodes.Count == 0)
                            cacheRecords = null;
                    }

                    catch (Exception ex)
                    {
                        AddLogRow("Exception while caching new page: " + ex.ToString());
                        cacheRecords = null;
                    }
                }
            }

            var oneRcd = cacheRecords.SelectSingleNode(cacheEntity).FirstChild;
            // Counts records, not pages, so the offset for the next page equals the number of
            // records already returned for this entity.
            cacheStartIndex++;
            dbPacket tmp = getContactForCache(oneRcd);

            // Removing the returned node is what advances the cursor; the while condition above
            // detects an emptied page by its child count.
            cacheRecords.SelectSingleNode(cacheEntity).RemoveChild(oneRcd);
            return new dbResult("SUCCESS", tmp);
        }
       

        

        protected override void cacheStart()
        {
            // Works on a clone, so removing consumed entities does not alter the stored
            // configuration.
            cacheEntities = m_config.get_SubPacket("Entities").Clone();
            cacheEntity = "";
            cacheStartIndex = 0;
            cacheRecords = null;
        }

        protected override void cacheStop()
        {
            cacheEntity = "";
            cacheEntities = null;
            cacheRecords = null;
            cacheStartIndex = 0;
        }

        /// <summary>
        /// The search runs against each configured entity in turn and stops as soon as MaxRows
        /// contacts are collected across all of them.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            dbPacket results = null;
            dbPacket result = null;
            // MaxRows defaults to 1 and is capped at 100; a non-numeric value makes int.Parse
            // throw outside the try block, so the exception leaves find.
            int maxrows = int.Parse((vars.get_Value("MaxRows", 1).ToString()));
            if (maxrows > 100)
                maxrows = 100;

            string who = vars.get_Value("Who", "").ToString();
            string where = vars.get_Value("Where", "").ToString();
            string what = vars.get_Value("What", "").ToString();
            // The phone value keeps only digits, so it goes into the URL unescaped, while name,
            // city and email are escaped; for example, Telephone "+49 (30) 123" with Who "Ann Lee"
            // gives criteria[phone]=4930123&criteria[name]=Ann%20Lee&.
            string tel = cleanTel(vars.get_Value("Telephone", "").ToString());
            string pass = Helper.DecryptAES(this.m_config.get_Value("EncryptedPassword", "").ToString(), "Highrise");
            
            string url;
            HttpWebRequest request;
            XmlDocument result2;
            XmlNode root;
            
            foreach (dbPacket packet in m_config.get_SubPacket("Entities").SubPackets)
            {
                try
                {
                    
                    url = string.Format("{0}/{1}/search.xml?", this.m_config.get_Value("URL", "").ToString(), packet.Name.ToLower());
                    if (tel != "")
                        url += string.Format("criteria[phone]={0}&", tel);
                    if (who != "")
                        url += string.Format("criteria[name]={0}&", Uri.EscapeDataString(who));
                    if (where != "")
                        url += string.Format("criteria[city]={0}&", Uri.EscapeDataString(where));
                    if (what != "")
                        url += string.Format("criteria[email]={0}&", Uri.EscapeDataString(what));
                    // With no criteria the URL still ends in "?", and the entity is skipped rather
                    // than searched unfiltered.
                    if (url.EndsWith("?"))
                        continue;
                    
                    request = (HttpWebRequest)HttpWebRequest.Create(url);
                    request.Credentials = new NetworkCredential(Helper.DecryptAES(this.m_config.get_Value("EncryptedPassword", "").ToString(), "Highrise"), "");
                    HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                    result2 = new XmlDocument();
                 
                    try
                    {
                        result2.Load(response.GetResponseStream());
                    }
                    finally
                    {
                        response.Close();
                    }

                    // The reply's root element is expected to be named after the lowercased
                    // entity, for example /people; without it the entity adds nothing.
                    root = result2.SelectSingleNode(string.Format("/{0}", packet.Name.ToLower()));
                    if (root == null)
                        continue;
                    foreach (XmlNode nod in root.ChildNodes)
                    {
                        if (results == null)
                            results = new dbPacket("Entities" );
                        results.SubPackets.Add(getContactForCache(nod));
                        // The inner break stops within one entity's hits, and the check after the
                        // loop stops the remaining entities.
                        if (results.SubPackets.Count >= maxrows)
                            break;   
                    }
                    if (results != null && results.SubPackets.Count >= maxrows)
                        break;
                    
                }
                catch (Exception ex)
                {
                    // A failure for one entity is logged and the search moves on to the next.
                    AddLogRow("Exception while searching: " + ex.ToString());
                }
            }

            // results is only created when some entity returned at least one record, so zero hits
            // overall reports FAILURE with DATAERROR.
            if (results == null)
                return new dbResult( "FAILURE", "DATAERROR", "No results");
            {
                result = new dbPacket("packet", "");
                result.SubPackets.Add(results);
                return new dbResult("SUCCESS", result);
            }
        }

        /// <summary>
        /// Keeps ASCII digits only, so "+1 (555) 010" becomes "1555010"; input with no digits
        /// returns "", which find treats as no phone criterion.
        /// </summary>
        private string cleanTel(string dirtyTel)
        {
            string cleanTel = "";
            foreach (char ch in dirtyTel)
                if (ch >= '0' && ch <= '9')
                    cleanTel += ch;
            return cleanTel;

        }

        protected override void initialize()
        {

        }

        protected override void load()
        {
            
        }

        protected override void unload()
        {
         
        }

        /// <summary>
        /// cfg is replaced by the form's Config only on OK; any other result leaves the caller's
        /// packet reference unchanged.
        /// </summary>
        protected override DialogResult configure(ref dbPacket cfg)
        {
            frmCfgHighrise frm = new frmCfgHighrise();
            frm.Config = cfg;
            DialogResult res = frm.ShowDialog();
            if (res == DialogResult.OK)
                cfg = frm.Config;
            return res;
        }

        /// <summary>
        /// id takes the form built by getContactForCache, for example "person:15", which requests
        /// URL/people/15.xml and maps its root person element.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
      
            HttpWebRequest req = null;
            HttpWebResponse response = null;
            string url = this.m_config.get_Value("URL", "").ToString();
            string entity = id.Substring(0, id.IndexOf(':'));

            if (id.StartsWith("company:"))
                url += "/companies/";
            else
                url += "/people/";

            url += id.Substring(id.IndexOf(':') + 1) + ".xml";

            
            req = (HttpWebRequest)HttpWebRequest.Create(url);
            req.Credentials = new NetworkCredential(Helper.DecryptAES(this.m_config.get_Value("EncryptedPassword", "").ToString(), "Highrise"), "");
            response = (HttpWebResponse)req.GetResponse();
            XmlDocument result = new XmlDocument();
            try
            {
                result.Load(response.GetResponseStream());
            }
            finally
            {
                response.Close();
            }
            
            return getContactForCache(result.SelectSingleNode(entity));
        }

        /// <summary>
        /// Returns def only when the path is absent; an existing but empty element yields "".
        /// </summary>
        private string xmlDefault(XmlNode nod, string path, string def)
        {
            XmlNode tmp = nod.SelectSingleNode(path);
            if (tmp == null)
                return def;
            return tmp.InnerText;
        }

        /// <summary>
        /// The contact packet is named after the XML element, and its Id joins that name with the
        /// record's id, for example "company:42".
        /// </summary>
        private dbPacket getContactForCache(XmlNode result)
        {
            dbPacket newContact = new dbPacket(result.Name);
            
            newContact.set_Value("Id", null, result.Name + ":" + xmlDefault(result, "id", ""));
            
            // Elements other than company and person get no ContactType or name fields, only the
            // Id and contact data below.
            switch (result.Name)
            {
                case "company":
                    newContact.set_Value("ContactType", null, "Company");
                    newContact.set_Value("CompanyName", null, xmlDefault(result, "name", ""));
                    break;

                case "person":
                    newContact.set_Value("ContactType", null, "Contact");
                    string contactName = xmlDefault(result, "first-name", "");
                    contactName += " " + xmlDefault(result, "last-name", "");
                    // Trim removes the joining space when a part is missing, so a missing first
                    // and last name both give "".
                    newContact.set_Value("ContactName", null, contactName.Trim());
                    newContact.set_Value("CompanyName", null, xmlDefault(result, "company-name", ""));
                    break;
            }

            dbPacket tel = newContact.get_SubPacket("Telephone", true);
            XmlNode telArray = result.SelectSingleNode("contact-data/phone-numbers");
            if (telArray != null)
            {
                foreach (XmlNode nod in telArray.ChildNodes)
                {
                    // Each phone becomes a Telephone sub-packet named by its location text, for
                    // example "Work", holding the number; an entry lacking a location or number
                    // child throws here.
                    dbPacket telephone = new dbPacket(nod.SelectSingleNode("location").InnerText);
                    telephone.InnerText = nod.SelectSingleNode("number").InnerText;
                    tel.SubPackets.Add(telephone);
                }
            }
            
            // Only the first address's city and, below, the first web address are taken, while
            // every email address is added.
            newContact.set_Value("Address\\Business\\Town", null, xmlDefault(result, "contact-data/addresses/address/city", ""));


            telArray = result.SelectSingleNode("contact-data/email-addresses");
            if (telArray != null)
            {
                foreach (XmlNode nod in telArray.ChildNodes)
                {
                    // Email packets are added directly to the contact, one per address, rather
                    // than under a grouping packet.
                    dbPacket email = new dbPacket("Email");
                    email.InnerText = nod.SelectSingleNode("address").InnerText;
                    newContact.SubPackets.Add(email);
                }
            }

            newContact.set_Value("Website", null, xmlDefault(result, "contact-data/web-addresses/web-address/url", ""));

            return newContact;
        }

        /// <summary>
        /// Opens the record's web page (no .xml suffix), for example URL/companies/42, through
        /// xdg-open on Unix and through the shell's URL handling elsewhere.
        /// </summary>
        protected override dbResult actShowContact(string id)
        {
            try
            {
                string url;
                string entity = "";

                if (id.StartsWith("company:"))
                    entity = "companies";
                else
                    entity = "people";

                url = string.Format("{0}/{1}/{2}", this.m_config.get_Value("URL", "").ToString(), entity, id.Substring(id.IndexOf(':') + 1));
                if (Environment.OSVersion.Platform == PlatformID.Unix) System.Diagnostics.Process.Start("xdg-open", url); else System.Diagnostics.Process.Start(url);
                return errSuccess;
            }
            catch (Exception ex)
            {
                // Any failure is logged and returned as FAILURE with UNDERLYING and the exception
                // message, so nothing propagates to the caller.
                AddLogRow("Exception showing contact: " + ex.ToString());
                return new dbResult("FAILURE", "UNDERLYING", ex.Message);
            }
        }
    }
}
