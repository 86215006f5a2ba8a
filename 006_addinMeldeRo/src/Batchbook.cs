/*
 * Connects the contacts add-in to a Batchbook account over HTTP, requesting XML from the account's
 * `/service` endpoints and converting each person or company element into a `dbPacket` contact.
 * `load` builds the Authorization header that `doRequest` sends with every call, so it must run
 * before any lookup. Caching walks the configured entity types one at a time, pulling pages of 20
 * records and handing back one record per `cacheRecord` call. `cacheStart` must run first, because
 * `cacheRecord` reads the entity list it copies. `find` maps a single search field to a query,
 * then filters and caps the combined people and company results.
 */
using System;
using System.Text;
using UCClient;
using System.Drawing;
using System.Xml;
using System.Windows.Forms;

namespace addinMeldeRo
{
    public class Batchbook : ContactsBase
    {
        /// <summary>
        /// The names match the strings "Individuals" and "Companies", which the config's "entities"
        /// packet and the caching and search code compare against.
        /// </summary>
        internal enum Entities
        {
            Individuals, Companies
        }
        private dbPacket _configControls = null;

        protected override Image icon16
        {
            get { return addinMeldeRo.Properties.Resources.Batchbook16.ToBitmap(); }
        }

        protected override Image icon32
        {
            get { return addinMeldeRo.Properties.Resources.Batchbook32.ToBitmap(); }
        }

        protected override string name
        {
            get { return "Batchbook"; }
        }

        protected override dbPacket m_configurationControls
        {
            get
            {
                // The packet is built on first access and the same instance is returned after
                // that.
                if (_configControls == null)
                {
                    _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgBatchbook</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }
        /// <summary>
        /// Holds the current page of the cache walk. Records are removed from it as they are handed
        /// out, so an empty list element means the page is used up.
        /// </summary>
        private XmlDocument doc = null;
        /// <summary>
        /// Counts the records taken from the current page. It is added to `cacheOffset` before the
        /// next page is requested, and zero after a fetch marks the page as empty.
        /// </summary>
        private int cachedThisTime;
        private int cacheOffset;
        /// <summary>
        /// Holds the entity names still to be cached. The first one is removed each time the walk
        /// moves on to a new entity.
        /// </summary>
        private dbPacket cacheEntities;
        private string cacheEntity;

        protected override dbResult cacheRecord()
        {
            XmlNode ret;
            // Takes the node after the document's first top-level node as the list element; its
            // first child is the next record to return.
            if (doc == null || doc.FirstChild.NextSibling.FirstChild == null)
            {
                // Each pass either moves to the next entity, discards an empty page, or fetches
                // the next page. The loop ends once a page holds a record. For example, with 45
                // people the requests use offsets 0, 20, 40 and 45. The page at offset 45 comes
                // back empty, so the walk moves on to companies.
                do
                {
                    if (doc == null)
                    {
                        //start with the first entity
                        if (cacheEntities.SubPackets.Count == 0) return new dbResult("SUCCESS", new dbValues("Eof=1"));

                        cacheEntity = cacheEntities.SubPackets[0].Name;
                        // The entity is removed from the copied list, so the next time `doc` is
                        // null the walk goes to the following entity. Once the list is empty, the
                        // method reports Eof=1.
                        cacheEntities.SubPackets[0].RemoveFromParent();

                        cacheOffset = 0;
                        cachedThisTime = 0;
                        try
                        {
                            switch (cacheEntity)
                            {
                                case "Individuals":
                                    doc = doRequest("/service/people.xml?limit=20&offset=0");
                                    break;
                                case "Companies":
                                    doc = doRequest("/service/companies.xml?limit=20&offset=0");
                                    break;
                                default:
                                    //how did that go in here!
                                    break;
                            }
                        }
                        catch (Exception ex)
                        {
                            AddLogRow("Exception while starting cache: " + ex.Message);
                            // A failed first page leaves `doc` null, so the loop skips this entity
                            // and goes straight to the next one.
                            doc = null;
                        }
                    }
                    else if (cachedThisTime == 0) //last page was empty 
                    {
                        // A page fetched right after the previous one was fully used returned
                        // nothing, so this entity is finished. Clearing `doc` makes the next pass
                        // start the next entity.
                        doc = null;
                    }
                    else
                    {
                        cacheOffset += cachedThisTime;
                        cachedThisTime = 0;
                        if (cacheEntity == "Individuals")
                        {
                            doc = doRequest("/service/people.xml?limit=20&offset=" + cacheOffset);
                        }
                        else
                        {
                            doc = doRequest("/service/companies.xml?limit=20&offset=" + cacheOffset);
                        }
                    }

                } while (doc == null || doc.FirstChild.NextSibling.FirstChild == null);
            }
            // The record is cloned before its original is removed from the page, so the copy
            // handed to `getContactForCache` does not depend on the page document.
            ret = doc.FirstChild.NextSibling.FirstChild.Clone();
            doc.FirstChild.NextSibling.RemoveChild(doc.FirstChild.NextSibling.FirstChild);
            cachedThisTime++;

            return new dbResult("SUCCESS", getContactForCache(ret));
        }

        protected override void cacheStart()
        {
            // The entities packet is cloned so that removing entities during the walk does not
            // change the stored configuration.
            cacheEntities = m_config.get_SubPacket("entities", false).Clone("");
            cacheEntity = null;
            doc = null;
            cachedThisTime = cacheOffset = 0;
        }

        protected override void cacheStop()
        {
            doc = null;
            cachedThisTime = cacheOffset = 0;
            cacheEntities = null;
            cacheEntity = null;
        }

        protected override dbResult find(dbPacket vars)
        {
            dbPacket entities = null;

            // Any requested row count above 100 is cut down to 100.
            int maxRows = int.Parse(vars.get_Value("MaxRows", 1).ToString());

            //stop Batchbook timing out
            if (maxRows > 100) maxRows = 100;

            //Batchbook don't offer telephone searches - we'll use a search by last 4 digits of phone number
            //so return these results in order (not the batch for the tel search) and then filter on the actual tel
            string searchWho = vars.get_Value("Who", "").ToString();
            string searchWhere = vars.get_Value("Where", "").ToString();
            string searchWhat = vars.get_Value("What", "").ToString();
            string searchTel = cleanTel(vars.get_Value("Telephone", "").ToString());
            string param = "";

            // Only one criterion is sent, checked in the order telephone, who, where, what. For
            // example, the telephone "+44 (0)1234 567890" cleans to "4401234567890" and is sent as
            // "7890". `testTels` then checks each result against the full digit string. If every
            // field is empty, `param` stays empty and the query has no filter.
            if (searchTel != "")
            {
                param = "custom_42=" + (searchTel.Length > 4 ? searchTel.Substring(searchTel.Length - 4) : searchTel);
            }
            else if (searchWho != "")
            {
                param = "title=" + Uri.EscapeDataString(searchWho);
            }
            else if (searchWhere != "")
            {
                param = "custom_63=" + Uri.EscapeDataString(searchWhere);
            }
            else if (searchWhat != "")
            {
                param = "custom_46=" + Uri.EscapeDataString(searchWhat);
            }

            if (m_config.get_SubPacket("entities", false).HasSubPacket("Individuals"))
            {
                XmlDocument peopleDoc = doRequest("/service/people.xml?" + param);

                foreach (XmlNode rec in peopleDoc.SelectNodes("/people/person"))
                {
                    dbPacket p = getContactForCache(rec);
                    if (testTels(searchTel, p))
                    {
                        if (entities == null)
                        {
                            entities = new dbPacket("Entities");
                        }
                        entities.SubPackets.Add(p);
                        if (entities.SubPackets.Count >= maxRows)
                            break;
                    }
                }
            }

            if (m_config.get_SubPacket("entities", false).HasSubPacket("Companies"))
            {
                // Companies are requested only while fewer than `maxRows` people were accepted.
                if (entities == null || entities.SubPackets.Count < maxRows)
                {
                    //Batchbook modified their API and rejected the "title=" search, so for company names, use the name field
                    if (param.StartsWith("title="))
                    {
                        param = "name=" + Uri.EscapeDataString(searchWho);
                    }
                    XmlDocument companiesDoc = doRequest("/service/companies.xml?" + param);

                    foreach (XmlNode rec in companiesDoc.SelectNodes("/companies/company"))
                    {
                        dbPacket c = getContactForCache(rec);
                        if (testTels(searchTel, c))
                        {
                            if (entities == null)
                            {
                                entities = new dbPacket("Entities");
                            }
                            entities.SubPackets.Add(c);
                            if (entities.SubPackets.Count >= maxRows)
                                break;
                        }
                    }
                }
            }


            // A null `entities` means nothing passed the filters, so the search reports FAILURE
            // rather than an empty list.
            if (entities == null)
                return new dbResult("FAILURE", "DATAERROR", "No results");

            dbPacket p2 = new dbPacket("packet", "");
            p2.SubPackets.Add(entities);
            return new dbResult("SUCCESS", p2);
        }

        /// <summary>
        /// An empty search number accepts every record. Otherwise the record matches if the cleaned
        /// digits of any Telephone sub-packet contain the search digits as a substring.
        /// </summary>
        private bool testTels(string tel, dbPacket p)
        {
            if (tel == "") return true;

            foreach (dbPacket property in p.get_SubPackets("Telephone"))
            {
                if (cleanTel(property.InnerText).Contains(tel)) return true;
            }
            return false;
        }
        private string cleanTel(string dirtyTel)
        {
            string tel = "";
            foreach (char c in dirtyTel)
            {
                // Character codes 48 to 57 are '0' to '9', so only digits are kept. For example,
                // "(01) 23-45" becomes "012345".
                if (c >= 48 && c <= 57) tel += c;
            }
            return tel;
        }

        protected override void initialize() { }
        private string auth = "";

        protected override void load()
        {
            //Generate a base64 encoded string to use as an Authorization Header
            auth = m_config.get_Value("Token", "").ToString() + ":x";
            // The result is "Basic " followed by the Base64 of "token:x", using the system's
            // default encoding for the bytes.
            auth = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(auth));
            auth = "Basic " + auth;
        }

        protected override void unload()
        {
            auth = "";
        }

        protected override DialogResult configure(ref dbPacket cfg)
        {
            frmCfgBatchbook f = new frmCfgBatchbook();
            f.Config = cfg;
            DialogResult r = f.ShowDialog();
            // The caller's configuration is replaced only when the dialog is confirmed; on any
            // other result `cfg` keeps its old value.
            if (r == DialogResult.OK) cfg = f.Config;
            return r;
        }

        private cfgBatchbook pageBatchbook;
        protected override object getProperty(string prop)
        {
            // Property names are matched without regard to case. The configuration page is created
            // once and reused, and any unknown property gives null.
            switch (prop.ToLower())
            {
                case "cfgbatchbook":
                    if (pageBatchbook == null)
                    {
                        pageBatchbook = new cfgBatchbook();
                    }
                    return pageBatchbook;
                case "capabilities":
                    return new dbPacket("Capabilities", "Cache=Yes");
                default:
                    return null;
            }
        }

        protected override dbPacket getContactData(string id)
        {
            XmlDocument doc = doRequest(@"/service/records/" + id + ".xml");
            // Expects the response's root element to be named "record".
            return getContactForCache(doc.SelectSingleNode("record"));
        }

        protected override System.Drawing.Image getPicture(string type, string state)
        {
            Uri uri;
            // `state` is treated as the image URL, such as the Picture value taken from
            // "small_image". An invalid URL or any download or decoding error gives null.
            if (Uri.TryCreate(state, UriKind.Absolute, out uri))
            {
                try
                {
                    System.Net.WebRequest req = System.Net.WebRequest.Create(uri);
                    req.Proxy = System.Net.WebRequest.DefaultWebProxy;

                    using (System.Net.WebResponse resp = req.GetResponse())
                    {
                        // The bytes are copied into a memory stream because `Image.FromStream`
                        // needs its stream to stay readable for the image's lifetime, and the
                        // response is disposed when the using block ends. `Position` is reset so
                        // decoding starts at the first byte.
                        System.IO.MemoryStream ms = new System.IO.MemoryStream();
                        resp.GetResponseStream().CopyTo(ms);
                        ms.Position = 0;
                        return System.Drawing.Image.FromStream(ms);
                    }
                }
                catch { }
            }
            return null;
        }
        private dbPacket getContactForCache(XmlNode rec)
        {
            dbPacket ret = new dbPacket();

            // Any element not named "person" is mapped as a company. A person lacking both name
            // parts gets a ContactName of a single space.
            if (rec.Name == "person")
            {
                ret.Rename("Contact");
                ret.set_Value("ContactType", null, "Contact");
                ret.set_Value("ContactName", null, xmlDef(rec.SelectSingleNode("first_name")) + " " + xmlDef(rec.SelectSingleNode("last_name")));
                ret.set_Value("CompanyName", null, xmlDef(rec.SelectSingleNode("company")));
            }
            else
            {
                ret.Rename("Company");
                ret.set_Value("ContactType", null, "Company");
                ret.set_Value("CompanyName", null, xmlDef(rec.SelectSingleNode("name")));
            }
            ret.set_Value("Id", null, xmlDef(rec.SelectSingleNode("id")));
            ret.set_Value("Notes", null, xmlDef(rec.SelectSingleNode("notes")));
            ret.set_Value("Picture", null, xmlDef(rec.SelectSingleNode("small_image")));

            int locCount = 0;
            string locType;
            // Each location can add an email, a website, a phone and a mobile number under its
            // label, and an address.
            foreach (XmlNode loc in rec.SelectNodes("locations/location"))
            {
                locCount++;
                //look for email addresses
                locType = xmlDef(loc.SelectSingleNode("email"));
                if (locType != "")
                {
                    // Emails are appended rather than set, so every location's email becomes its
                    // own Email element.
                    ret.Append(XmlHelper.StringToElement("<Email>" + locType + "</Email>"));
                }
                //look for web addresses
                locType = xmlDef(loc.SelectSingleNode("website"));
                if (locType != "")
                {
                    //jumping into the unknown somewhat, I know nothing about Batchbook
                    //but assume the first web address are the selected one (currents UI only shows one 
                    ret.set_Value("Website", null, locType);
                }
                //get the label
                locType = xmlDef(loc.SelectSingleNode("label"), "Main");
                //look for telephone numbers
                ret.set_Value("Telephone\\" + locType, null, xmlDef(loc.SelectSingleNode("phone")));
                ret.set_Value("Telephone\\Mobile" + locType, null, xmlDef(loc.SelectSingleNode("cell")));

                // A location with no "primary" element counts as primary. A primary location goes
                // under Address\Business; any other uses its label, for example
                // Address\Home\Street1 for a non-primary "Home" location.
                if (xmlDef(loc.SelectSingleNode("primary"), "true") == "true")
                {
                    locType = "Address\\Business";
                }
                else
                {
                    locType = "Address\\" + locType;
                }
                ret.set_Value(locType + "\\Street1", null, xmlDef(loc.SelectSingleNode("street_1")));
                ret.set_Value(locType + "\\Street2", null, xmlDef(loc.SelectSingleNode("street_2")));
                ret.set_Value(locType + "\\Town", null, xmlDef(loc.SelectSingleNode("city")));
                //Batchbook has County field, but returns nil - so use "state"
                ret.set_Value(locType + "\\County", null, xmlDef(loc.SelectSingleNode("state")));
                ret.set_Value(locType + "\\PostalCode", null, xmlDef(loc.SelectSingleNode("postal_code")));
                ret.set_Value(locType + "\\Country", null, xmlDef(loc.SelectSingleNode("country")));
            }

            return ret;
        }

        private string xmlDef(XmlNode nod)
        {
            return xmlDef(nod, "");
        }

        private string xmlDef(XmlNode nod, string def)
        {
            // A missing element gives the default; a present but empty element gives an empty
            // string.
            if (nod == null) return def;

            return nod.InnerText;
        }

        private XmlDocument doRequest(string request)
        {
            // The path is appended to the configured base URL. Errors from `GetResponse` are not
            // caught here and pass to the caller.
            System.Net.HttpWebRequest hwr = (System.Net.HttpWebRequest)System.Net.HttpWebRequest.Create( m_config.get_Value("URL", "") + request);
            hwr.Headers.Add("Authorization", auth);
            System.Net.HttpWebResponse resp = (System.Net.HttpWebResponse)hwr.GetResponse();

            XmlDocument ret = new XmlDocument();
            try
            {
                ret.Load(resp.GetResponseStream());
            }
            finally
            {
                resp.Close();
            }

            return ret;
        }

        protected override dbResult actShowContact(string id)
        {
            // On Unix the contact page is opened with xdg-open. Elsewhere the URL is passed
            // straight to `Process.Start` for the shell to open.
            if (Environment.OSVersion.Platform == PlatformID.Unix) System.Diagnostics.Process.Start("xdg-open", m_config.get_Value("URL", "") + "/contacts/show/" + id); else System.Diagnostics.Process.Start(m_config.get_Value("URL", "") + "/contacts/show/" + id);
            return errSuccess;
        }
    }
}
