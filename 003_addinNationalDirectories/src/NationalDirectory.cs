/*
 * Looks up Belgian, Swiss and Swedish directory entries for a contacts add-in and turns each
 * country's web results into dbPacket records. A Locale value such as "fr-BE" picks the country
 * and language: find, getContactData and actShowContact split it and hand off to per-country
 * helpers. Swiss data comes from an Atom XML API keyed by the configured APIKey, Belgian data is
 * scraped from HTML pages through parseBE, and Swedish data is scraped from HTML in findSE. For
 * Swiss locales only, cacheStart, cacheRecord and cacheStop page through the API feed and share
 * the cache fields between calls. initialize installs any configured proxy for the whole process.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Xml;
using System.Text;
using System.Drawing;
using System.Web;
using HtmlDocument = HtmlAgilityPack.HtmlDocument;
using HtmlAgilityPack;
using addinNationalDirectories.Properties;

namespace addinNationalDirectories
{
    /// <summary>
    /// Directory provider built on ContactsBase; the base class calls these overrides with its
    /// m_config packet, which holds Locale, APIKey and Proxy.
    /// </summary>
    public class NationalDirectory : ContactsBase
    {
        /// <summary>
        /// Built lazily by m_configurationControls and then reused, so the host always gets the
        /// same packet.
        /// </summary>
        private UCClient.dbPacket _configControls;
        /// <summary>
        /// Single configuration page, created on the first getProperty("cfgND") and handed out
        /// again on later calls.
        /// </summary>
        private cfgND pageND;
        
        public NationalDirectory()
        {
        }

        protected override System.Drawing.Image icon16
        {
            get { return addinNationalDirectories.Properties.Resources.ab16.ToBitmap(); }
        }

        protected override System.Drawing.Image icon32
        {
            get { return addinNationalDirectories.Properties.Resources.ab32.ToBitmap(); }
        }

        /// <summary>
        /// Fetches one contact by id for the configured locale; SE and unknown countries give null.
        /// </summary>
        protected override UCClient.dbPacket getContactData(string id)
        {
            string pop = m_config.get_Value("Locale", "en-UK").ToString();
            id = pop.Substring(pop.IndexOf('-') + 1) + id; // the search's ids carry no country
            // For example, with Locale "de-CH" and id "abc" the id becomes "CHabc", the switch
            // sees "CH", and getContactDataCH receives "abc" again after Substring(2). A Locale
            // without '-' uses the whole Locale as the prefix, because IndexOf returns -1 and
            // Substring(0) keeps everything.
            switch (id.Substring(0, 2).ToUpper())
            {
                case "BE": return getContactDataBE(id.Substring(2));
                case "CH": return getContactDataCH(id.Substring(2));
                case "SE": return null;
            }
            return null;
        }

        /// <summary>
        /// Asks the Swiss API for a single entry by id and maps the first Atom entry. A missing
        /// entry gives null; network or XML errors propagate to the caller.
        /// </summary>
        private UCClient.dbPacket getContactDataCH(string id)
        {
            WebClient client = new WebClient();
            XmlDocument doc;
            XmlNamespaceManager ns;
            string uri;
            string xml;
            XmlNode entry;

            // The id is appended without escaping, so it must already be in the form the API
            // returns in tel:id.
            uri = "http://tel.search.ch/api/?key=" + m_config.get_Value("APIKey", "YOUR_API_KEY")+ "&id=" + id;
            xml = client.DownloadString(uri);
            doc = new XmlDocument();
            // Both prefixes must be registered on this manager before the XPath queries below,
            // because the feed's elements live in the Atom and tel namespaces.
            ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("atom", "http://www.w3.org/2005/Atom");
            ns.AddNamespace("tel", "http://tel.search.ch/api/spec/result/1.0/");
            doc.LoadXml(xml);
            entry = doc.SelectSingleNode("atom:feed/atom:entry", ns);
            if (entry == null)
            {
                return null;
            }
            // Uses the same mapping as the cache so that a single lookup and a cached record have
            // the same fields.
            return getContactForCacheCH(entry, ns);
        }

        private string xmlGetInnerText(XmlNode nod, string query, XmlNamespaceManager mgr, string @default)
        {
            if (nod == null)
            {
                return @default;
            }
            if (nod.SelectSingleNode(query, mgr) == null)
            {
                return @default;
            }
            return nod.SelectSingleNode(query, mgr).InnerText;
        }

        /// <summary>
        /// Reloads a Belgian details page whose full URL is the id that parseBE stored, and returns
        /// the first parsed entity. An id that is not an absolute URI gives null without any
        /// request.
        /// </summary>
        private UCClient.dbPacket getContactDataBE(string id)
        {
            Uri detailsUri;
            HtmlDocument d;
            WebRequest req;
            WebResponse resp;
            UCClient.dbPacket results = null;
            int limit = 1;

            if (Uri.TryCreate(id, UriKind.Absolute, out detailsUri))
            {
                d = new HtmlDocument();
                // The page's declared charset is ignored and the bytes are decoded with the system
                // default code page passed to Load.
                d.OptionReadEncoding = false;

                req = WebRequest.Create(detailsUri);
                resp = req.GetResponse();
                try
                {
                    d.Load(resp.GetResponseStream(), System.Text.Encoding.Default);
                }
                finally
                {
                    resp.Close();
                }
                // A limit of 1 makes parseBE stop after the first result block it turns into an
                // entity.
                parseBE("result", d, ref limit, ref results);
                if (results != null)
                {
                    // parseBE collects into an "Entities" packet, so the single contact is its
                    // first subpacket.
                    return results.SubPackets[0];
                }
            }
            return null;
        }
        

        protected override string name
        {
            get { return "National Directories"; }
        }

        /// <summary>
        /// The page Id "cfgND" here is the name getProperty answers to with the cfgND control.
        /// </summary>
        protected override UCClient.dbPacket m_configurationControls
        {
            get 
            {
                if (_configControls == null)
                {
                    _configControls = new UCClient.dbPacket(UCClient.XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgND</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls; 
            }
        }

        /// <summary>
        /// Treats state as an image URL and downloads it into memory; anything that is not an
        /// absolute URI gives null. The type argument is not used.
        /// </summary>
        protected override System.Drawing.Image getPicture(string type, string state)
        {
            Uri src;

            // Photo values set by parseBE and findSE are absolute URLs, so they pass this check.
            if (Uri.TryCreate(state, UriKind.Absolute, out src))
            {
                return Image.FromStream(new MemoryStream(new WebClient().DownloadData(src)));
            }
            return null;
        }

        /// <summary>
        /// Ends a cache run by clearing every cache field, so a later cacheRecord with no new
        /// cacheStart returns Eof at once. Non-Swiss locales throw NotSupportedException, like the
        /// other cache methods.
        /// </summary>
        protected override void cacheStop()
        {
            if (!m_config.get_Value("Locale", "").ToString().EndsWith("-CH"))
            {
                throw new NotSupportedException();
            }
            cacheEntries = null;
            cacheNext = "";
            cacheNS = null;
            cacheIndex = 0;
        }

        /// <summary>
        /// Starts a cache run by downloading the first page of the Swiss feed. It keeps the
        /// entries, the "next" page link and the namespace manager in fields for cacheRecord.
        /// </summary>
        protected override void cacheStart()
        {
            if (!m_config.get_Value("Locale", "").ToString().EndsWith("-CH"))
            {
                throw new NotSupportedException();
            }
            WebClient client = new WebClient();
            XmlDocument doc;

            // The empty "was=" term asks for an unfiltered listing, which the cache then walks
            // page by page.
            string uri = "http://tel.search.ch/api/?key=" + m_config.get_Value("APIKey", "YOUR_API_KEY") + "&was=";
            string xml = client.DownloadString(uri);
            doc = new XmlDocument();
            cacheNS = new XmlNamespaceManager(doc.NameTable);
            cacheNS.AddNamespace("atom", "http://www.w3.org/2005/Atom");
            cacheNS.AddNamespace("tel", "http://tel.search.ch/api/spec/result/1.0/");
            doc.LoadXml(xml);
            // cacheNS keeps the prefix mappings, and cacheRecord reuses it for later pages.
            cacheEntries = doc.SelectNodes("atom:feed/atom:entry", cacheNS);
            XmlNode next = doc.SelectSingleNode("atom:feed/atom:link[@rel='next']", cacheNS);
            // An empty cacheNext marks the last page; cacheRecord tests for exactly "".
            cacheNext = (next == null ? "" : next.Attributes["href"].Value);
            cacheIndex = 0;
        }

        /// <summary>
        /// Entries of the current feed page; null before cacheStart and after cacheStop.
        /// </summary>
        private XmlNodeList cacheEntries;
        /// <summary>
        /// href of the feed's next page, or "" when there is none.
        /// </summary>
        private string cacheNext = "";
        /// <summary>
        /// Position of the next entry in cacheEntries that cacheRecord will return.
        /// </summary>
        private int cacheIndex;
        /// <summary>
        /// Namespace manager built in cacheStart and used for every page's XPath queries.
        /// </summary>
        private XmlNamespaceManager cacheNS;

        /// <summary>
        /// Swedish ids are the site-relative hrefs stored by findSE, so the host name is put in
        /// front. lang is not used.
        /// </summary>
        private UCClient.dbResult actShowContactSE(string id, string lang)
        {
            return openWebPage("http://gulasidorna.eniro.se" + id);
        }

        /// <summary>
        /// Opens url in the user's browser after checking that it is an absolute http or https
        /// address. Anything else gives a FAILURE/DATAERROR result instead of being passed to the
        /// shell.
        /// </summary>
        private UCClient.dbResult openWebPage(string url)
        {
            Uri target;
            // The scheme check keeps file paths and other URI schemes from being started as
            // programs by Process.Start.
            if (!Uri.TryCreate(url, UriKind.Absolute, out target)
                || (target.Scheme != Uri.UriSchemeHttp && target.Scheme != Uri.UriSchemeHttps))
            {
                return new UCClient.dbResult("FAILURE", "DATAERROR", string.Format("Not a web address: {0}", url));
            }
            // On Unix a URL cannot be shell-started directly, so xdg-open is run; elsewhere the
            // URL is passed to Process.Start. errSuccess comes from ContactsBase.
            if (Environment.OSVersion.Platform == PlatformID.Unix) Process.Start("xdg-open", target.AbsoluteUri); else Process.Start(target.AbsoluteUri);
            return errSuccess;
        }

        /// <summary>
        /// Looks up the Swiss entry by id to find its HTML page link, then opens that page. Only
        /// the Atom prefix is needed, because the query touches no tel: elements.
        /// </summary>
        protected UCClient.dbResult actShowContactCH(string id)
        {
            WebClient client = new WebClient();
            XmlDocument doc;
            XmlNamespaceManager ns;
            string uri;
            string xml;

            uri = "http://tel.search.ch/api/?key=" + m_config.get_Value("APIKey", "YOUR_API_KEY")+ "&id=" + id;
            xml = client.DownloadString(uri);
            doc = new XmlDocument();
            ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("atom", "http://www.w3.org/2005/Atom");
            doc.LoadXml(xml);
            // Picks the entry's link whose rel is 'alternate' and whose type is 'text/html'; a
            // missing link or a link without href gives "No results".
            XmlNode link = doc.SelectSingleNode("atom:feed/atom:entry/atom:link[@rel='alternate' and @type='text/html']", ns);
            if (link == null || link.Attributes["href"] == null)
            {
                return new UCClient.dbResult("FAILURE", "DATAERROR", "No results");
            }
            uri = link.Attributes["href"].Value;
            return openWebPage(uri);
        }
        
        /// <summary>
        /// Opens the web page for a contact id in the country named by the Locale in vars, which
        /// falls back to the configured Locale.
        /// </summary>
        protected override UCClient.dbResult actShowContact(string id, UCClient.dbPacket vars)
        {
            string pop;
            string lang;
            // A null vars becomes an empty packet, so get_Value below falls back to the configured
            // Locale.
            if (vars == null)
            {
                vars = new UCClient.dbPacket();
            }
            pop = vars.get_Value("Locale", m_config.get_Value("Locale", "en-UK")).ToString();
            // The language is everything before the last '-' and the country everything after the
            // first '-'. For "fr-BE" that gives lang "fr" and pop "BE". A Locale with no '-' makes
            // LastIndexOf return -1, and Substring(0, -1) throws.
            lang = pop.Substring(0, pop.LastIndexOf('-'));
            pop = pop.Substring(pop.IndexOf('-') + 1);
            switch (pop.ToUpper())
            {
                case "BE": return actShowContactURL(id);
                case "CH": return actShowContactCH(id);
                case "SE": return actShowContactSE(id, lang);
            }
            return new UCClient.dbResult("FAILURE", "NOTAVAILABLE", string.Format("Pop country not supported: {0}", pop));

        }

        /// <summary>
        /// Belgian ids are already full details-page URLs (see parseBE), so they are opened as they
        /// are.
        /// </summary>
        private UCClient.dbResult actShowContactURL(string id)
        {
            return openWebPage(id);
        }
 

        /// <summary>
        /// Returns the next cached Swiss contact, fetching the next feed page when the current one
        /// is used up. Once there is no next page it returns SUCCESS with Eof=1. cacheStart must
        /// have run first so that cacheNS is set.
        /// </summary>
        protected override UCClient.dbResult cacheRecord()
        {
            if (!m_config.get_Value("Locale", "").ToString().EndsWith("-CH"))
            {
                throw new NotSupportedException();
            }
            // This test is also true right after cacheStop, when cacheEntries is null.
            if (cacheEntries == null || cacheEntries.Count <= cacheIndex)
            {
                // With no entries left and no next link, the run is over.
                if (cacheNext == "")
                {
                    return new UCClient.dbResult("SUCCESS", new UCClient.dbValues("Eof=1"));
                }
                WebClient client = new WebClient();
                XmlDocument doc;
                string xml = client.DownloadString(cacheNext);
                doc = new XmlDocument();
                doc.LoadXml(xml);
                // The new page replaces the old entry list and the index restarts at 0, so the
                // next read begins at the page's first entry.
                cacheEntries = doc.SelectNodes("atom:feed/atom:entry", cacheNS);
                cacheIndex = 0;
                XmlNode next = doc.SelectSingleNode("atom:feed/atom:link[@rel='next']", cacheNS);
                cacheNext = (next == null ? "" : next.Attributes["href"].Value);
            }
            // The index moves on only after the mapping succeeds, so an exception leaves the same
            // entry to be read again.
            UCClient.dbPacket retItem = getContactForCacheCH(cacheEntries[cacheIndex], cacheNS);
            cacheIndex++;
            return new UCClient.dbResult("SUCCESS", retItem);
        }

        /// <summary>
        /// Maps one Swiss Atom entry to an "entry" packet with id, page link, type, name, phone,
        /// business address, email and website. Missing tel: elements become empty strings through
        /// xmlGetInnerText.
        /// </summary>
        private UCClient.dbPacket getContactForCacheCH(XmlNode entry, XmlNamespaceManager mgr)
        {
            UCClient.dbPacket contact = new UCClient.dbPacket("entry");

            contact.set_Value("Id", null, xmlGetInnerText(entry, "tel:id", mgr, ""));
            try
            {
                // When the HTML link is missing, SelectSingleNode returns null and the resulting
                // exception is caught below.
                contact.set_Value("ShowURI", null, entry.SelectSingleNode("atom:link[@rel='alternate' and @type='text/html']", mgr).Attributes["href"].Value);
            }
            catch (Exception ex)
            {
                // The exception text is stored behind an "about:" prefix, so ShowURI is never left
                // empty.
                contact.set_Value("ShowURI", null, "about:" + ex.Message);
            }
            // Only tel:type "Organisation" counts as a company; every other value, including an
            // empty one, counts as a contact.
            contact.set_Value("ContactType", null, 
                (xmlGetInnerText(entry, "tel:type", mgr, "") == "Organisation" ? "Company" : "Contact"));
            if (contact.get_Value("ContactType", null).ToString() == "Contact")
            {
                // First name and surname are joined and trimmed, so a missing first name leaves no
                // leading space: "" and "Muster" give "Muster".
                contact.set_Value("ContactName", null, 
                    (xmlGetInnerText(entry, "tel:firstname", mgr, "") + " " + xmlGetInnerText(entry, "tel:name", mgr, "")).Trim());
            }
            else
            {
                contact.set_Value("CompanyName", null, xmlGetInnerText(entry, "tel:name", mgr, ""));
            }
            contact.set_Value("Telephone\\Phone1", null, xmlGetInnerText(entry, "tel:phone", mgr, ""));
            // House number comes before street, and the join is trimmed: "12" and "Bahnhofstrasse"
            // give "12 Bahnhofstrasse"; an empty street gives "12".
            contact.set_Value("Address\\Business\\Address1", null, 
                (xmlGetInnerText(entry, "tel:streetno", mgr, "") + " " + xmlGetInnerText(entry, "tel:street", mgr, "")).Trim());
            contact.set_Value("Address\\Business\\Town", null, xmlGetInnerText(entry, "tel:city", mgr, ""));
            contact.set_Value("Address\\Business\\State", null, xmlGetInnerText(entry, "tel:canton", mgr, ""));
            contact.set_Value("Address\\Business\\PostalCode", null, xmlGetInnerText(entry, "tel:zip", mgr, ""));
            contact.set_Value("Email", null, xmlGetInnerText(entry, "tel:extra[@type='email']", mgr, ""));
            contact.set_Value("Website", null, xmlGetInnerText(entry, "tel:extra[@type='website']", mgr, ""));
            return contact;
        }

        /// <summary>
        /// Shows the configuration form on a copy of cfg and writes the edited config back only
        /// when the user confirms with OK. Cancel leaves cfg unchanged.
        /// </summary>
        protected override DialogResult configure(ref UCClient.dbPacket cfg)
        {
            frmCfgND f;
            DialogResult r;

            f = new frmCfgND();
            f.Config = cfg;
            r = f.ShowDialog();
            // Any result other than OK leaves the caller's packet untouched.
            if (r == DialogResult.OK)
            {
                cfg = f.Config;
            }
            return r;
        }

        /// <summary>
        /// Scrapes Belgian result blocks from d into entities of type entityType and adds them to
        /// results, which is created on the first hit. limit is shared by reference across calls,
        /// so successive searches together stop once it reaches zero.
        /// </summary>
        private void parseBE(string entityType, HtmlDocument d, ref int limit, ref UCClient.dbPacket results)
        {
            // Pages without any "result-item" div add nothing and leave limit and results as they
            // were.
            if (d.DocumentNode.SelectNodes("//div[starts-with(@class,'result-item')]") != null)
            {
                UCClient.dbPacket entity;
                HtmlNode list;
                string teltype;
                HtmlNode name;
                HtmlNode nod;
                HtmlNodeCollection cols;
                int i2;

                foreach (HtmlNode br in d.DocumentNode.SelectNodes("//div[starts-with(@class,'result-item')]"))
                {
                    // Blocks without a div/div/h2 heading are skipped and do not count toward
                    // limit.
                    list = br.SelectSingleNode("div/div/h2");
                    teltype = "";
                    if (list != null)
                    {
                        entity = new UCClient.dbPacket(entityType);
                        // The name link sits either inside a span or directly under the heading;
                        // both forms are tried.
                        name = list.SelectSingleNode("span/a");
                        if (name == null)
                        {
                            name = list.SelectSingleNode("a");
                        }
                        if (name != null)
                        {
                            // The href is put after the site base, and the result is the absolute
                            // URL that getContactDataBE and actShowContactURL later load.
                            entity.set_Value("Id", null, "http://www.infobel.com/en/Belgium/" + name.GetAttributeValue("href", ""));
                            if (entityType == "business")
                            {
                                // For businesses the visible name is the span inside the link.
                                entity.set_Value("CompanyName", null, HtmlEntity.DeEntitize(name.SelectSingleNode("span").InnerText));
                            }
                            else if (name.InnerText.Contains("\n"))
                            {
                                // When a person's link text spans several lines, only the text
                                // after the first newline is kept, trimmed.
                                entity.set_Value("ContactName", null, name.InnerText.Substring(name.InnerText.IndexOf('\n') + 1).Trim());
                            }
                            else
                            {
                                entity.set_Value("ContactName", null, HtmlEntity.DeEntitize(name.InnerText));
                            }
                        }
                        // The details list holds the address and phone data; without it the entity
                        // has only its name and Id.
                        nod = br.SelectSingleNode("div/div/ul");
                        if (nod != null)
                        {
                            // The result-zone columns mark one page layout; when they are absent
                            // the older list layout below is parsed instead.
                            cols = nod.SelectNodes("div[@class='result-box-col']/div[@class='result-zone']");
                            if (cols == null)
                            {
                                // In the list layout only the town is taken from the address.
                                entity.set_Value("Address\\Business\\Town", null, HtmlEntity.DeEntitize(nod.SelectSingleNode("li[@class='adr']/div/span[@class='locality']").InnerText));
                                cols = nod.SelectNodes("li/div[@class='data tel']");
                                if (cols != null)
                                {
                                    foreach (HtmlNode n2 in cols)
                                    {
                                        // The label is the previous sibling's text without its
                                        // last character, so "Tel:" becomes "Tel".
                                        teltype = n2.PreviousSibling.InnerText.Trim();
                                        if (teltype != "")
                                        {
                                            teltype = teltype.Remove(teltype.Length - 1);
                                        }
                                        else
                                        {
                                            // With an empty label, the type is read from the text
                                            // between "TYPE=" and "-->" in a nested comment node.
                                            teltype = n2.ChildNodes[1].ChildNodes[1].InnerText;
                                            teltype = teltype.Substring(teltype.IndexOf("TYPE=") + 5);
                                            teltype = teltype.Substring(0, teltype.IndexOf("-->"));
                                        }
                                        if (teltype != "Email")
                                        {
                                            // Labels are cut at the first '/', '\\' or '*':
                                            // "Fax/Tel" becomes "Fax". Each phone becomes a
                                            // Telephone subpacket named after its label.
                                            i2 = teltype.IndexOfAny(new char[] { '/', '\\', '*' });
                                            if (i2 != -1)
                                            {
                                                teltype = teltype.Substring(0, i2);
                                            }
                                            UCClient.dbPacket item = new UCClient.dbPacket(teltype);
                                            item.InnerText = HtmlEntity.DeEntitize(n2.InnerText.Trim());
                                            entity.get_SubPacket("Telephone", true).Append(item);
                                        }
                                        else if (n2.ChildNodes[1].FirstChild.Name != "a")
                                        {
                                            // An email is stored only when it is shown as text; an
                                            // anchor as first child means no readable address.
                                            entity.set_Value("Email", null, HtmlEntity.DeEntitize(n2.ChildNodes[1].FirstChild.InnerText.Trim()));
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // In the column layout each result-zone may carry a bold address
                                // line and a table of labelled phone rows.
                                foreach (HtmlNode n in cols)
                                {
                                    if (n.SelectSingleNode("strong") != null)
                                    {
                                        // The whole bold address text becomes the Address\Business
                                        // value itself rather than separate fields.
                                        entity.set_Value("Address\\Business", null, HtmlEntity.DeEntitize(n.SelectSingleNode("strong").InnerText));
                                    }
                                    int zcnt = 0;
                                    int i1;
                                    HtmlNodeCollection rows = n.SelectNodes("table/tr");
                                    if (rows != null)
                                    {
                                        // A leading comment of the form "<!--PHONELIST/@COUNT =
                                        // N-->" gives how many rows are phones. The 23-character
                                        // prefix is skipped and the digits up to the next '-' are
                                        // parsed, so "3-->" gives 3. Without it, every row is
                                        // treated as a phone row.
                                        if (n.FirstChild != null
                                            && n.FirstChild.Name == "#comment"
                                            && n.FirstChild.InnerText.StartsWith("<!--PHONELIST/@COUNT = ")
                                            && int.TryParse(n.FirstChild.InnerText.Substring(23, n.FirstChild.InnerText.IndexOf('-', 24) - 23), out i2))
                                        {
                                            zcnt = i2;
                                        }
                                        else
                                        {
                                            zcnt = rows.Count;
                                        }
                                        // Label rules match the list layout, with "Phone" as the
                                        // last fallback when there is neither a label nor a nested
                                        // comment.
                                        for (i2 = 0; i2 < zcnt; i2++)
                                        {
                                            teltype = rows[i2].ChildNodes[0].InnerText.Trim();
                                            if (teltype != "")
                                            {
                                                teltype = teltype.Remove(teltype.Length - 1);
                                            }
                                            else if (rows[i2].ChildNodes[1].ChildNodes.Count > 1)
                                            {
                                                teltype = rows[i2].ChildNodes[1].ChildNodes[1].InnerText;
                                                teltype = teltype.Substring(teltype.IndexOf("TYPE=") + 5);
                                                teltype = teltype.Substring(0, teltype.IndexOf("-->"));
                                            }
                                            else
                                            {
                                                teltype = "Phone";
                                            }
                                            i1 = teltype.IndexOfAny(new char[] { '/', '\\', '*' });
                                            if (i1 != -1)
                                            {
                                                teltype = teltype.Substring(0, i1);
                                            }
                                            // Email and Web rows are not stored as phones; the
                                            // branch below stores a row as Email when its value is
                                            // text rather than a link.
                                            if (teltype != "Email" && teltype != "Web")
                                            {
                                                UCClient.dbPacket item = new UCClient.dbPacket(teltype);
                                                item.InnerText = HtmlEntity.DeEntitize(rows[i2].ChildNodes[1].FirstChild.InnerText.Trim());
                                                entity.get_SubPacket("Telephone", true).Append(item);
                                            }
                                            else if (rows[i2].ChildNodes[1].FirstChild.Name != "a")
                                            {
                                                entity.set_Value("Email", null, HtmlEntity.DeEntitize(rows[i2].ChildNodes[1].ChildNodes[0].InnerText.Trim()));
                                            }
                                        }
                                        // Rows past the phone count are checked only for an
                                        // "Email:" label.
                                        for (i1 = zcnt; i1 < rows.Count; i1++)
                                        {
                                            if (rows[i1].ChildNodes[0].InnerText.Trim() == "Email:")
                                            {
                                                if (rows[i1].ChildNodes[1].FirstChild.Name != "a")
                                                {
                                                    entity.set_Value("Email", null, HtmlEntity.DeEntitize(rows[i1].ChildNodes[1].FirstChild.InnerText.Trim()));
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // The picture column is looked up under the same details list; its
                            // logo path is made absolute for getPicture.
                            nod = nod.SelectSingleNode("div[@class='result-box-col result-picture']");
                            if (nod != null)
                            {
                                nod = nod.SelectSingleNode("span[@class='LogoType']/img");
                                if (nod != null)
                                {
                                    entity.set_Value("Photo", null, HtmlEntity.DeEntitize("http://infobel.com" + nod.GetAttributeValue("src", "")));
                                }
                            }

                        }
                        // The shared results packet is created on the first entity so that callers
                        // can treat null as "nothing found".
                        if (results == null)
                        {
                            results = new UCClient.dbPacket("Entities");
                        }
                        results.SubPackets.Add(entity);
                        // Each added entity uses up one unit of the shared limit; a starting limit
                        // of 1 stops after one entity and leaves limit at 0.
                        limit--;
                        if (limit <= 0)
                        {
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the Belgian site base for a language, with English for any language outside the
        /// five listed. The match ignores case but the URL uses lang as given, so "FR" gives
        /// ".../FR/belgium/".
        /// </summary>
        private string urlWithLangBE(string lang)
        {
            switch (lang.ToLower())
            {
                case "fr":
                case "es":
                case "de":
                case "nl":
                case "it":
                    return string.Format("http://www.infobel.com/{0}/belgium/", lang);
                case "en":
                    return "http://www.infobel.com/en/belgium/";
                default:
                    return "http://www.infobel.com/en/belgium/";
            }
        }

        /// <summary>
        /// Runs a Belgian search and returns SUCCESS with a packet that wraps the "Entities" list,
        /// or "No results". A phone number runs only the reverse lookup. Otherwise a people search
        /// runs when no trade is given, followed by a business search while limit stays above zero.
        /// </summary>
        private UCClient.dbResult findBE(string tel, string who, string where, string what, string lang, int limit)
        {
            string baseurl = urlWithLangBE(lang);
            HtmlDocument d;
            WebRequest req;
            WebResponse resp;
            UCClient.dbPacket results = null;
            string first;
            string last;
            UCClient.dbPacket p;

            // tel holds only digits, because find strips everything else.
            if (tel != "")
            {
                d = new HtmlDocument();
                d.OptionReadEncoding = false;

                req = WebRequest.Create(string.Format("{0}inverse.aspx?qPhone={1}", baseurl, tel));
                resp = req.GetResponse();
                try
                {
                    d.Load(resp.GetResponseStream(), System.Text.Encoding.Default);
                }
                finally
                {
                    resp.Close();
                }
                parseBE("result", d, ref limit, ref results);
            }
            else
            {
                // A trade term only makes sense for businesses, so the people search runs only
                // without one.
                if (what == "")
                {
                    d = new HtmlDocument();
                    d.OptionReadEncoding = false;

                    first = "";
                    last = "";
                    // who is split at its first space: "Jan Peeters" gives first "Jan" and last
                    // "Peeters". Without a space both stay empty and only the city filters the
                    // search.
                    if (who.IndexOf(' ') != -1)
                    {
                        first = who.Substring(0, who.IndexOf(' '));
                        last = who.Substring(who.IndexOf(' ') + 1);
                    }
                    req = WebRequest.Create(string.Format("{0}people.aspx?qlastname={1}&qfirstname={2}&qcity={3}", baseurl, Uri.EscapeDataString(last), Uri.EscapeDataString(first), Uri.EscapeDataString(where)));
                    resp = req.GetResponse();
                    try
                    {
                        d.Load(resp.GetResponseStream(), System.Text.Encoding.Default);
                    }
                    finally
                    {
                        resp.Close();
                    }
                    parseBE("person", d, ref limit, ref results);
                }
                // parseBE lowered limit, so a people search that already filled it skips the
                // business search.
                if (limit > 0)
                {
                    d = new HtmlDocument();
                    d.OptionReadEncoding = false;

                    // The business search uses who whole as the business name, together with the
                    // trade and the city.
                    req = WebRequest.Create(string.Format("{0}business.aspx?qNace={1}&qLastnameb={2}&qCityb={3}", baseurl, Uri.EscapeDataString(what), Uri.EscapeDataString(who), Uri.EscapeDataString(where)));
                    resp = req.GetResponse();
                    try
                    {
                        d.Load(resp.GetResponseStream(), System.Text.Encoding.Default);
                    }
                    finally
                    {
                        resp.Close();
                    }
                    parseBE("business", d, ref limit, ref results);
                }
            }
            // The list is wrapped in a "packet" packet, the same shape that findCH and findSE
            // return.
            if (results != null)
            {
                p = new UCClient.dbPacket("packet", "");
                p.SubPackets.Add(results);
                return new UCClient.dbResult("SUCCESS", p);
            }

            return new UCClient.dbResult("FAILURE", "DATAERROR", "No results");
        }

        /// <summary>
        /// Entry point for searches: it reads Locale, Telephone, Who, Where, What and MaxRows from
        /// vars and hands them to the country's search. Unknown countries give
        /// FAILURE/NOTAVAILABLE.
        /// </summary>
        protected override UCClient.dbResult find(UCClient.dbPacket vars)
        {
            string pop = vars.get_Value("Locale", m_config.get_Value("Locale", "en-UK")).ToString();
            // A Locale given only as "-CH" gets the language "en", so the split below yields lang
            // "en" and pop "CH".
            if (pop.StartsWith("-"))
            {
                pop = "en" + pop;
            }
            string lang = pop.Substring(0, pop.LastIndexOf('-'));
            pop = pop.Substring(pop.IndexOf('-') + 1);

            string s = "";
            // Only ASCII digits are kept: "+41 (0)44 123" becomes "41044123".
            foreach (char ch in vars.get_Value("Telephone", "").ToString())
            {
                if (ch >= '0' && ch <= '9')
                {
                    s = s + ch;
                }
            }

            string who = vars.get_Value("Who", "").ToString();
            string where = vars.get_Value("Where", "").ToString();
            string what = vars.get_Value("What", "").ToString();
            // MaxRows defaults to 1, so a search without it returns at most one entry.
            int limit = Convert.ToInt32(vars.get_Value("MaxRows", 1));

            switch (pop.ToUpper())
            {
                case "BE": return findBE(s, who, where, what, lang, limit);
                case "CH": return findCH(who, where, what, s, limit);
                case "SE": return findSE(s, who, where, what, Convert.ToInt32(vars.get_Value("MaxRows", 1)));
            }
            return new UCClient.dbResult("FAILURE", "NOTAVAILABLE", string.Format("Search country not supported: {0}", pop));
        }

        /// <summary>
        /// Searches the Swiss API and follows the feed's "next" links until iLimit entries are
        /// gathered or no pages are left. It returns SUCCESS with a packet wrapping an "Entities"
        /// list, or "No results".
        /// </summary>
        protected UCClient.dbResult findCH(string sWho, string sWhere, string sWhat, string sTel, int iLimit)
        {
            UCClient.dbPacket results = null;
            int found = 0;
            WebClient client;
            string uri;
            string xml;
            XmlDocument doc;
            XmlNamespaceManager ns;
            XmlNode feed;
            UCClient.dbPacket contact;

            // Requests are capped at 200 entries, and so are the pages followed below.
            if (iLimit > 200)
            {
                iLimit = 200;
            }
            client = new WebClient();
            // Location goes into "wo" and the search words into "was".
            uri = "http://tel.search.ch/api/?key=" + m_config.get_Value("APIKey", "YOUR_API_KEY") + "&wo=" + Uri.EscapeDataString(sWhere) + "&was=";
            // A phone number replaces the name and trade terms. Otherwise who and what are escaped
            // separately and joined with "+", so "Muster" and "Bäcker" become
            // "Muster+B%C3%A4cker".
            if (sTel != "")
            {
                uri += sTel;
            }
            else
            {
                uri = uri + Uri.EscapeDataString(sWho) + "+" + Uri.EscapeDataString(sWhat);
            }
            uri = uri + "&maxnum=" + iLimit;
            xml = client.DownloadString(new Uri(uri));
            doc = new XmlDocument();
            ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("atom", "http://www.w3.org/2005/Atom");
            ns.AddNamespace("tel", "http://tel.search.ch/api/spec/result/1.0/");
            doc.LoadXml(xml);
            feed = doc.SelectSingleNode("atom:feed", ns);
            // Each pass maps the entries of the current feed; the exits are a full limit or the
            // lack of a next link.
            while (true)
            {
                foreach (XmlNode entry in feed.SelectNodes("atom:entry", ns))
                {
                    contact = new UCClient.dbPacket("entry");
                    contact.set_Value("Id", null, xmlGetInnerText(entry, "tel:id", ns, ""));
                    try
                    {
                        contact.set_Value("ShowURI", null, entry.SelectSingleNode("atom:link[@rel='alternate' and @type='text/html']", ns).Attributes["href"].Value);
                    }
                    catch (Exception ex)
                    {
                        contact.set_Value("ShowURI", null, "about:" + ex.Message);
                    }
                    contact.set_Value("ContactType", null,
                        (xmlGetInnerText(entry, "tel:type", ns, "") == "Organisation" ? "Company" : "Contact"));
                    if (contact.get_Value("ContactType", null).ToString() == "Contact")
                    {
                        contact.set_Value("ContactName", null,
                            (xmlGetInnerText(entry, "tel:firstname", ns, "") + " " + xmlGetInnerText(entry, "tel:name", ns, "")).Trim());
                    }
                    else
                    {
                        contact.set_Value("CompanyName", null, xmlGetInnerText(entry, "tel:name", ns, ""));
                    }
                    contact.set_Value("Telephone\\Phone1", null, xmlGetInnerText(entry, "tel:phone", ns, ""));
                    contact.set_Value("Address\\Business\\Town", null, xmlGetInnerText(entry, "tel:city", ns, ""));
                    contact.set_Value("Email", null, xmlGetInnerText(entry, "tel:extra[@type='email']", ns, ""));

                    if (results == null)
                    {
                        results = new UCClient.dbPacket("Entities", "");
                    }
                    results.SubPackets.Add(contact);
                    found++;
                    // Leaves the current page as soon as the limit is reached; the check after the
                    // loop then ends the paging.
                    if (found == iLimit)
                    {
                        break;
                    }
                }
                if (found >= iLimit)
                {
                    break;
                }
                // With no next link the feed is finished, even if fewer than iLimit entries were
                // found.
                if (feed.SelectSingleNode("atom:link[@rel='next']", ns) == null)
                {
                    break;
                }
                uri = feed.SelectSingleNode("atom:link[@rel='next']", ns).Attributes["href"].Value;
                xml = client.DownloadString(new Uri(uri));
                // The same XmlDocument is reloaded, so ns, which is bound to its NameTable, still
                // works for the new page.
                doc.LoadXml(xml);
                feed = doc.SelectSingleNode("atom:feed", ns);
            }
            // results stays null only when no page had any entry.
            if (results == null)
            {
                return new UCClient.dbResult("FAILURE", "DATAERROR", "No results");
            }
            else
            {
                UCClient.dbPacket p = new UCClient.dbPacket("packet", "");
                p.SubPackets.Add(results);
                return new UCClient.dbResult("SUCCESS", p);
            }

        }

        /// <summary>
        /// Tells whether the digits of found end with the digits of test or of test2. Non-digits
        /// are ignored in all three, and both tests being empty counts as a match.
        /// </summary>
        private bool telMatch(string found, string test, string test2)
        {
            string d = "";
            string testDigits = "";
            string test2Digits = "";
    
            foreach (char ch_0 in found)
            {
                if (ch_0 >= '0' && ch_0 <= '9')
                {
                    d = d + ch_0;
                }
            }

            foreach (char ch_1 in test)
            {
                if (ch_1 >= '0' && ch_1 <= '9')
                {
                    testDigits = testDigits + ch_1;
                }
            }

            foreach (char ch_2 in test2)
            {
                if (ch_2 >= '0' && ch_2 <= '9')
                {
                    test2Digits = test2Digits + ch_2;
                }
            }

            if (testDigits == "" && test2Digits == "")
            {
                return true;
            }
            // Leading zeros are removed only from numbers longer than four digits, so a trunk
            // prefix does not block a suffix match while short numbers stay exact. For example
            // "044 123 45 67" becomes "441234567", which matches "+41 44 123 45 67".
            if (testDigits.Length > 4)
            {
                testDigits = testDigits.TrimStart('0');
            }
            if (test2Digits.Length > 4)
            {
                test2Digits = test2Digits.TrimStart('0');
            }

            if (d.EndsWith(testDigits) || d.EndsWith(test2Digits))
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// Checks whether packet p fits the search terms: phone, name and place must each match
        /// when given. Without a phone number, digits inside who are used as a phone number instead
        /// of a name.
        /// </summary>
        private bool testResult(UCClient.dbPacket p, string tel, string who, string where)
        {
            bool telOK;
            bool whoOK;
            bool whereOK;
            string afterTel;
            string afterWho;

            telOK = false;
            whoOK = false;
            whereOK = false;
            afterTel = "";
            afterWho = "";
            foreach (char Ch_0 in tel)
            {
                if (Ch_0 >= '0' && Ch_0 <= '9')
                {
                    afterTel = afterTel + Ch_0;
                }
            }

            if (afterTel.Length > 4)
            {
                afterTel = afterTel.TrimStart('0');
            }
            // Only when tel has no digits are the digits of who taken as a phone number, with the
            // same leading-zero rule.
            if (afterTel == "")
            {
                foreach (char Ch_1 in who)
                {
                    if (Ch_1 >= '0' && Ch_1 <= '9')
                    {
                        afterWho = afterWho + Ch_1;
                    }
                }

                if (afterWho.Length > 4)
                {
                    afterWho = afterWho.TrimStart('0');
                }
            }
            // Each Telephone subpacket's "Tel" value is cut to its digits and compared by suffix
            // with the number searched for.
            if (afterTel != "" || afterWho != "")
            {
                foreach (UCClient.dbPacket tel2 in p.get_SubPackets("Telephone"))
                {
                    string thisTel = "";
                    foreach (char Ch_2 in tel2.get_Value("Tel", "").ToString())
                    {
                        if (Ch_2 >= '0' && Ch_2 <= '9')
                        {
                            thisTel = thisTel + Ch_2;
                        }
                    }

                    if (afterTel != "" && thisTel.EndsWith(afterTel))
                    {
                        telOK = true;
                        break;
                    }
                    else if (afterWho != "" && thisTel.EndsWith(afterWho))
                    {
                        telOK = true;
                        break;
                    }
                }
            }
            // The name matches when who occurs anywhere in ContactName or CompanyName, ignoring
            // case under the current culture.
            if (who != "")
            {
                if (p.get_Value("ContactName", "").ToString().IndexOf(who, StringComparison.CurrentCultureIgnoreCase) != -1)
                {
                    whoOK = true;
                }
                if (p.get_Value("CompanyName", "").ToString().IndexOf(who, StringComparison.CurrentCultureIgnoreCase) != -1)
                {
                    whoOK = true;
                }
            }
            // The place matches when any subpacket under Address\Business contains where as text.
            if (where != "")
            {
                foreach (UCClient.dbPacket p2 in p.get_SubPacket("Address\\Business", false).SubPackets)
                {
                    if (p2.InnerText.IndexOf(where, StringComparison.CurrentCultureIgnoreCase) != -1)
                    {
                        whereOK = true;
                        break;
                    }
                }
            }
            // A phone number that was given must match.
            if ((afterTel != "" || afterWho != "") && !telOK)
            {
                return false;
            }
            // The name must match unless who was already used as a phone number.
            if (who != "" && afterWho == "" && !whoOK)
            {
                return false;
            }
            if (where != "" & !whereOK)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Scrapes the Swedish company search page and builds up to limit "hit" entities with name,
        /// relative Id, logo, phones and town. Each hit is parsed in its own try block, so one
        /// malformed hit is logged and skipped.
        /// </summary>
        private UCClient.dbResult findSE(string tel, string who, string where, string what, int limit)
        {
            HtmlDocument d;
            WebRequest req;
            WebResponse resp;
            UCClient.dbPacket results = null;
            int found = 0;

            d = new HtmlDocument();
            d.OptionReadEncoding = true;
            // Builds a path-style query of phone, who and what joined by '+', then the place;
            // spaces encoded as %20 are turned into '+'.
            req = WebRequest.Create(string.Format("http://gulasidorna.eniro.se/hitta:{0}+{1}+{2}/{3}",
                tel, Uri.EscapeDataString(who).Replace("%20", "+"), Uri.EscapeDataString(what).Replace("%20", "+"), Uri.EscapeDataString(where).Replace("%20", "+")));
            resp = req.GetResponse();
            try
            {
                // Unlike the Belgian pages, the encoding here is detected from the response
                // (OptionReadEncoding and the true argument to Load).
                d.Load(resp.GetResponseStream(), true);
            }
            finally
            {
                resp.Close();
            }
            // Only the company result list is parsed.
            HtmlNode nod = d.DocumentNode.SelectSingleNode("//div[@id='result-list' and @class='company-result']");
            if (nod != null)
            {
                HtmlNodeCollection hits = nod.SelectNodes("div[starts-with(@class, 'hit ')]");
                if (hits != null)
                {
                    foreach (HtmlNode hit in hits)
                    {
                        try
                        {
                            // The limit is checked before each hit, so exactly limit hits are
                            // parsed when enough exist.
                            if (found >= limit)
                            {
                                break;
                            }
                            UCClient.dbPacket entity = null;
                            nod = hit.SelectSingleNode(".//div[@class='header']");
                            if (nod != null)
                            {
                                HtmlNode name = nod.SelectSingleNode("h2/a");
                                // Hits without a link target are skipped and do not count toward
                                // the limit.
                                if (name.GetAttributeValue("href", "") != "")
                                {
                                    entity = new UCClient.dbPacket("hit");
                                    entity.set_Value("Id", null, name.GetAttributeValue("href", ""));
                                    entity.set_Value("CompanyName", null, name.InnerText);
                                    name = hit.SelectSingleNode(".//img[@class='logo']");
                                    if (name != null)
                                    {
                                        entity.set_Value("Photo", null, name.GetAttributeValue("src", ""));
                                    }
                                    nod = hit.SelectSingleNode("div[@class='row body']/div[@class='column grid-64']/div[@class='row']/div/ul");
                                    if (nod != null)
                                    {
                                        HtmlNodeCollection cols = nod.SelectNodes("li[@class='tel']");
                                        if (cols != null)
                                        {
                                            foreach (HtmlNode n in cols)
                                            {
                                                UCClient.dbPacket numberData;
                                                // A phone's title span, if present, names its
                                                // subpacket; otherwise the subpacket is named
                                                // "Phone". Phones without a value link are left out.
                                                if (n.SelectSingleNode("span[@class='title']") != null)
                                                {
                                                    numberData = new UCClient.dbPacket(n.SelectSingleNode("span[@class='title']").InnerText);
                                                }
                                                else
                                                {
                                                    numberData = new UCClient.dbPacket("Phone");
                                                }
                                                HtmlNode a = n.SelectSingleNode("a[starts-with(@class, 'value')]");
                                                if (a != null)
                                                {
                                                    numberData.InnerText = a.InnerText;
                                                    entity.get_SubPacket("Telephone", true).Append(numberData);
                                                }
                                            }
                                        }
                                        // Only the locality inside the address block is kept, as
                                        // the business town.
                                        name = nod.SelectSingleNode("li[@class='adr-wrap']/strong");
                                        if (name != null)
                                        {
                                            nod = name.SelectSingleNode("*/span[@class='locality']");
                                            if (nod != null)
                                            {
                                                entity.set_Value(@"Address\Business\Town", null, nod.InnerText);
                                            }
                                        }
                                    }
                                    if (results == null)
                                    {
                                        results = new UCClient.dbPacket("Entities");
                                    }
                                    results.SubPackets.Add(entity);
                                    found++;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // The log entry holds the full exception text; the loop goes on with
                            // the next hit.
                            AddLogRow("Exception processing result: " + ex.ToString());
                        }
                    }
                }
            }
            // Same wrapping as the other searches: a "packet" holding one "Entities" list.
            if (results != null)
            {
                UCClient.dbPacket p = new UCClient.dbPacket("packet", "");
                p.SubPackets.Add(results);

                return new UCClient.dbResult("SUCCESS", p);
            }
            return new UCClient.dbResult("FAILURE", "DATAERROR", "No results");
        }

        /// <summary>
        /// Answers named properties for the host, ignoring case: the configuration page for "cfgND"
        /// and a Capabilities packet; any other name gives null.
        /// </summary>
        protected override object getProperty(string name)
        {
            switch (name.ToLower())
            {
                case "cfgnd":
                    if (pageND == null)
                    {
                        pageND = new cfgND();
                    }
                    return pageND;
                // Capabilities are reported as "Cache=No".
                case "capabilities":
                    return new UCClient.dbPacket("Capabilities", "Cache=No");
            }
            return null;
        }

        /// <summary>
        /// A non-empty Proxy setting becomes the process-wide default proxy, which the WebClient
        /// and WebRequest calls in this class pick up.
        /// </summary>
        protected override void initialize()
        {
            if (m_config.get_Value("Proxy", "").ToString() != "") WebRequest.DefaultWebProxy = new WebProxy(m_config.get_Value("Proxy", "").ToString());
        }

        protected override void load()
        {
        }

        protected override void unload()
        {
        }
    }
    
}
