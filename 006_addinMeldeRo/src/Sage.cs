/*
 * Connects a contacts add-in to a CRM through the CRM's SOAP web service. load logs on and keeps
 * the session id in the proxy's header, and every later query uses that one proxy. find searches
 * companies, persons and leads by telephone, name, address or email text. cacheStart and
 * cacheRecord page through whole entity tables one contact per call, and getContactData fetches a
 * single record. Each contact becomes a dbPacket whose Id is a one-letter type, a colon and the
 * record id, such as "P:42"; actShowContact turns that id back into a CRM page URL, shown in an
 * open browser frame or a newly launched browser.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Security;
using System.Security.Cryptography;
using UCClient;
using Newtonsoft.Json;
using mshtml;
using SHDocVw;
using System.Data.SqlClient;
using CookComputing.XmlRpc;
using addinMeldeRo.SageCRM;
using System.Linq;

namespace addinMeldeRo
{
    /// <summary>
    /// Implements the ContactsBase members for this CRM. The fields below hold the logon session,
    /// the version-dependent phone layout and the cursor that cacheRecord advances between calls.
    /// </summary>
    public class Sage : ContactsBase
    {
        /// <summary>
        /// Empty means there is no logon. load sets it from the logon result and unload clears it;
        /// showContactCrossBrowser puts it into the SID parameter of the URLs it builds.
        /// </summary>
        string sessionId = "";
        /// <summary>
        /// Holds the version text returned by getversionstring in load; isPre71 parses its first
        /// two dot-separated parts.
        /// </summary>
        string SageVersion = "";
        /// <summary>
        /// Its member names match the configuration subpacket names that find and cacheRecord
        /// switch on.
        /// </summary>
        internal enum Entities { Companies, Persons, Leads };
        /// <summary>
        /// Built on first use by m_configurationControls and reused after that.
        /// </summary>
        UCClient.dbPacket _configControls;
        /// <summary>
        /// A clone of the configured Entities packet made by cacheStart. cacheRecord removes its
        /// first subpacket each time it starts a new table query, so it works as a queue of entity
        /// tables still to be read.
        /// </summary>
        UCClient.dbPacket cacheEntities;
        /// <summary>
        /// Holds the record type ("Company", "Person" or "Lead") of the query that cacheRecord is
        /// currently paging; getContactForCache receives it to pick the matching field mapping.
        /// </summary>
        string cacheEntity;

        /// <summary>
        /// Win32 show-state values and the restore-to-maximized flag, compared against and written
        /// into WINDOWPLACEMENT in showContactIE.
        /// </summary>
        const int SW_SHOWMINIMIZED = 2;
        const int SW_MAXIMIZE = 3;
        const int SW_RESTORE = 9;
        const int WPF_RESTORETOMAXIMIZED = 2;

        /// <summary>
        /// Returns null for every type and state, so this provider supplies no per-contact
        /// pictures.
        /// </summary>
        protected override System.Drawing.Image getPicture(string type, string state)
        {
            return null;
        }

        /// <summary>
        /// Each get converts the embedded icon resource into a new bitmap.
        /// </summary>
        protected override Image icon16
        {
            get
            {
                return Properties.Resources.sage16.ToBitmap();
            }
        }

        protected override Image icon32
        {
            get
            {
                return Properties.Resources.sage32.ToBitmap();
            }
        }

        /// <summary>
        /// Display name of this contact provider.
        /// </summary>
        protected override string name
        {
            get
            {
                return "Sage CRM";
            }
        }

        /// <summary>
        /// The XML describes a single configuration page. Its Id "cfgSage" is the key that
        /// getProperty answers with the cfgSage page object.
        /// </summary>
        protected override UCClient.dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    // Parsed only on the first call; later calls return the same packet.
                    _configControls = new UCClient.dbPacket(UCClient.XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgSage</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        /// <summary>
        /// Shows the configuration dialog filled from cfg. cfg is replaced with the dialog's result
        /// only when the user confirms with OK; Cancel or any other result leaves the caller's
        /// packet as it was. The dialog result is returned to the caller either way.
        /// </summary>
        protected override System.Windows.Forms.DialogResult configure(ref UCClient.dbPacket cfg)
        {
            frmCfgSage f = new frmCfgSage();
            f.Config = cfg;
            DialogResult res = f.ShowDialog();

            if (res == DialogResult.OK)
            {
                cfg = f.Config;
            }

            return res;
        }

        /// <summary>
        /// Created on the first "cfgsage" request and returned for every later one, so the
        /// configuration page keeps a single instance.
        /// </summary>
        cfgSage pageSage;
        /// <summary>
        /// Property names are compared after ToLower, so "CfgSage" and "cfgsage" both match. Names
        /// other than the two cases below return null.
        /// </summary>
        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                case "cfgsage":
                    if (pageSage == null)
                    {
                        pageSage = new cfgSage();
                    }
                    return pageSage;
                case "capabilities":
                    // Advertises Cache=Yes, matching the cacheStart, cacheRecord and cacheStop
                    // overrides further down.
                    return new UCClient.dbPacket("Capabilities", "Cache=Yes");
            }
            return null;
        }

        /// <summary>
        /// The SOAP proxy shared by every query. load creates it, and unload disposes it and sets
        /// it to null after logging off.
        /// </summary>
        SageCRM.WebService service;

        /// <summary>
        /// Nothing is set up here; the proxy, the logon and the version check all happen in load.
        /// </summary>
        protected override void initialize()
        {

        }

        /// <summary>
        /// Looks through the shell's open Internet Explorer windows for one on the same scheme and
        /// host as the SOAP service that has a frame named EWARE_MID. It restores and foregrounds
        /// that window, then reuses the session id from the frame's own URL to send the frame to
        /// the contact's page. step always names the current stage, so any logged exception or
        /// returned error says where the failure happened.
        /// </summary>
        UCClient.dbResult showContactIE(string id)
        {
            string step = "starting";
            try
            {
                step = "getting windows";
                // ShellWindows enumerates the open shell and browser windows; only
                // InternetExplorer objects are expected in the foreach.
                ShellWindows wins = new ShellWindows();
                // Stays null until a frame is fetched. After the loops it is checked again to
                // decide between success and "not available".
                HTMLWindow2 hw2 = null;

                step = "getting first window";
                foreach (InternetExplorer window in wins)
                {
                    step = "checking location";
                    if (window.LocationURL.StartsWith(service.Url.Substring(0, service.Url.IndexOf('/', 9) + 1)))
                    {
                        step = "getting doc";
                        mshtml.HTMLDocument d = (mshtml.HTMLDocument)window.Document;
                        step = "getting hdoc";
                        IHTMLDocument2 hdoc = (IHTMLDocument2)window.Document;
                        if (hdoc != null)
                        {
                            mshtml.FramesCollection fcol = null;
                            step = "getting frames";
                            // Reading frames can throw for some documents. That is logged and the
                            // window is skipped without ending the search.
                            try
                            {
                                fcol = hdoc.frames;
                            }
                            catch (Exception e)
                            {
                                AddLogRow("Couldn't get frames: " + e.ToString());
                            }

                            if (fcol != null)
                            {
                                step = "getting number of frames";
                                for (int fc = 0; fc < fcol.length; fc++)
                                {
                                    // FramesCollection.item takes its index as a ref object, so
                                    // the loop counter is boxed into o first.
                                    object o = fc;
                                    step = "getting frame";
                                    hw2 = (HTMLWindow2)fcol.item(ref o);
                                    step = "checking name";
                                    if (hw2.name == "EWARE_MID")
                                    {
                                        try
                                        {
                                            step = "getting window placement";
                                            Helper.WINDOWPLACEMENT wp = new Helper.WINDOWPLACEMENT();
                                            // GetWindowPlacement requires the length field to be
                                            // set to the structure size before the call.
                                            wp.length = 44;
                                            Helper.GetWindowPlacement(window.HWND, ref wp);
                                            // Only a minimized window has its placement changed.
                                            // It goes back to maximized if its
                                            // restore-to-maximized flag is set, and to a normal
                                            // restore otherwise.
                                            if (wp.showCmd == SW_SHOWMINIMIZED)
                                            {
                                                if ((wp.flags & WPF_RESTORETOMAXIMIZED) != 0)
                                                {
                                                    wp.showCmd = SW_MAXIMIZE;
                                                }
                                                else
                                                {
                                                    wp.showCmd = SW_RESTORE;
                                                }
                                                step = "setting window placement";
                                                Helper.SetWindowPlacement(window.HWND, ref wp);
                                            }

                                            step = "setting foreground window";
                                            Helper.SetForegroundWindow(new System.IntPtr(window.HWND));
                                        }
                                        catch (Exception e)
                                        {
                                            // A failure to restore or foreground the window is
                                            // logged only; the frame has been found, so navigation
                                            // still goes ahead below.
                                            AddLogRow("Exception showing contact in IE while " + step + ": " + e.ToString());
                                        }
                                        // Leaves the frame loop with hw2 still pointing at the
                                        // matching frame.
                                        break;
                                    }
                                }

                                // After the frame loop hw2 holds the last frame examined. The
                                // window loop stops only when that frame is the target; otherwise
                                // the next window is tried.
                                step = "checking frame";
                                if (hw2 != null && hw2.name == "EWARE_MID")
                                {
                                    break;
                                }
                            }
                        }
                    }
                    step = "getting next window";
                }

                // Checked again because the window loop can end with hw2 null, or with hw2 on a
                // non-matching frame from the last window.
                step = "rechecking frame";
                if (hw2 != null && hw2.name == "EWARE_MID")
                {
                    step = "getting sid";
                    // Takes the text after "Do?SID=", which is seven characters. Example: a query
                    // of "Do?SID=123&Act=1" yields "123&Act=1" here, and "123" after the next
                    // line.
                    string sessid = hw2.location.href.Substring(hw2.location.href.IndexOf("Do?SID=") + 7);
                    step = "processing sid";
                    // Appending "&" makes sure IndexOf finds one, so the cut also works when SID
                    // is the last query parameter.
                    sessid = sessid.Remove((sessid + "&").IndexOf('&'));
                    step = "getting url";
                    // Removes the query string (location.search, including its '?') from href,
                    // leaving the page address to which fresh parameters are appended.
                    string url = hw2.location.href.Remove(hw2.location.href.Length - hw2.location.search.Length);
                    // The first character of the id selects the entity, and Substring(2) skips the
                    // letter and the colon, so "C:17" yields record "17". Each type uses its own
                    // fixed Act and Key parameters. Any other first letter leaves the frame where
                    // it is and still returns SUCCESS, and an empty id throws into the catch
                    // below.
                    switch (id[0])
                    {
                        case 'C':
                            step = "processing C url";
                            url = url + "?SID=" + sessid + "&Act=200&Mode=1&Key0=1&Key1=" + id.Substring(2);
                            step = "setting C url";
                            hw2.location.href = url;
                            break;
                        case 'L':
                            step = "processing L url";
                            url = url + "?SID=" + sessid + "&Act=192&Mode=1&Key0=45&Key25=132&Key44=" + id.Substring(2);
                            step = "setting L url";
                            hw2.location.href = url;
                            break;
                        case 'P':
                            step = "processing P url";
                            url = url + "?SID=" + sessid + "&Act=220&Mode=1&Key0=2&Key2=" + id.Substring(2);
                            step = "setting P url";
                            hw2.location.href = url;
                            break;
                    }

                    step = "returning success";
                    return new UCClient.dbResult("SUCCESS", "NOERROR", "");
                }

                step = "returning failure";
                // Reached when no open window on the service host has an EWARE_MID frame.
                return new UCClient.dbResult("FAILURE", "NOTAVAILABLE", "Couldn't find any Sage CRM frames in Internet Explorer");
            }
            catch (Exception e)
            {
                AddLogRow("Exception showing contact in IE while " + step + ": " + e.ToString());
                // The returned message carries the current step, so the caller sees which stage
                // failed.
                return new UCClient.dbResult("FAILURE", "UNDERLYING", e.Message + " while " + step);
            }
        }

        /// <summary>
        /// Builds the contact page URL from the configured URL and the session id that load
        /// obtained, then hands it to the operating system to open in the default browser. No
        /// browser window has to be open already, unlike showContactIE.
        /// </summary>
        UCClient.dbResult showContactCrossBrowser(string id)
        {
            string step = "getting session id";
            string sessionid;
            UCClient.dbResult result;
            try
            {
                sessionid = sessionId;
                // Keeps only the text before the first '=' when the session id contains one; for
                // example "abc=xyz" becomes "abc".
                if (sessionid.Contains("="))
                {
                    sessionid = sessionid.Substring(0, sessionid.IndexOf("="));
                }
                step = "getting url";
                string url = m_config.get_Value("URL", "").ToString();
                // Normalizes the configured URL. Anything from "/eware.dll" on is dropped, a
                // trailing slash is ensured, and "eware.dll/Do" is appended, so a base URL and a
                // full page URL give the same result.
                if (url.IndexOf("/eware.dll") != -1)
                {
                    url = url.Substring(0, url.IndexOf("/eware.dll"));
                }
                if (!url.EndsWith("/"))
                {
                    url = url + "/";
                }
                url = url + "eware.dll/Do";
                // Uses the same per-type Act and Key parameters as showContactIE. An unknown first
                // letter opens the bare Do URL with no parameters.
                switch (id[0])
                {
                    case 'C':
                        step = "processing C url";
                        url = url + "?SID=" + sessionid + "&Act=200&Mode=1&Key0=1&Key1=" + id.Substring(2);
                        step = "setting C url";
                        break;
                    case 'L':
                        step = "processing L url";
                        url = url + "?SID=" + sessionid + "&Act=192&Mode=1&Key0=45&Key25=132&Key44=" + id.Substring(2);
                        step = "setting L url";
                        break;
                    case 'P':
                        step = "processing P url";
                        url = url + "?SID=" + sessionid + "&Act=220&Mode=1&Key0=2&Key2=" + id.Substring(2);
                        step = "setting P url";
                        break;
                }
                step = "browsing";
                // On Unix the URL is passed to xdg-open. Elsewhere Process.Start with a URL relies
                // on the shell's protocol association to launch the browser.
                if (Environment.OSVersion.Platform == PlatformID.Unix) System.Diagnostics.Process.Start("xdg-open", url); else System.Diagnostics.Process.Start(url);

                step = "returning success";
                result = errSuccess;
            }
            catch (Exception e)
            {
                AddLogRow("Exception showing contact while " + step + ": " + e.ToString());
                result = new UCClient.dbResult("FAILURE", "UNDERLYING", e.Message + " while " + step);
            }
            return result;
        }

        /// <summary>
        /// A configured ShowContactIE of "1" selects the open-browser frame path. Any other value,
        /// including the default "0" when the setting is absent, opens a new browser with a built
        /// URL.
        /// </summary>
        protected override UCClient.dbResult actShowContact(string id)
        {
            if (m_config.get_Value("ShowContactIE", "0").ToString() == "1")
            {
                return showContactIE(id);
            }

            return showContactCrossBrowser(id);
        }

        /// <summary>
        /// Creates the SOAP proxy from the configured URL, logs on, stores the session id in the
        /// proxy header used by all later calls, then reads the version and sets Pre71 from it. Any
        /// failure is logged and rethrown, so the host sees the load fail and no half-built session
        /// is used silently.
        /// </summary>
        protected override void load()
        {
            try
            {
                service = new SageCRM.WebService();
                string s = m_config.get_Value("URL", "").ToString();
                // The case-insensitive trim means a configured ".../crm/eware.dll/Do" and
                // ".../crm" both give the endpoint ".../crm/eware.dll/WebServices/SOAP".
                int pos = s.IndexOf("/eware.dll", StringComparison.InvariantCultureIgnoreCase);
                if (pos != -1)
                {
                    s = s.Substring(0, pos);
                }
                service.Url = s + "/eware.dll/WebServices/SOAP";
                service.UseDefaultCredentials = true;
                // The stored EncryptedPassword is decrypted with Helper.DecryptAES. When that
                // produces an empty string, the plain Password setting is used instead.
                string sEncryptedPassword = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "SageCRM");
                if (sEncryptedPassword == "")
                {
                    sEncryptedPassword = m_config.get_Value("Password", "").ToString();
                }
                logonresult res = service.logon(m_config.get_Value("Username", "").ToString(), sEncryptedPassword);
                // A null logon result leaves sessionId unchanged, and the check below then rejects
                // an empty one.
                if (res != null)
                {
                    sessionId = res.sessionid;
                }

                if (sessionId == "")
                {
                    AddLogRow("WebService.Logon did not return a session id");
                    throw new Exception("WebService.Logon did not return a session id");
                }

                // The session header must be set after logon and before any other call, because
                // every later request, starting with getversionstring, sends it.
                service.SessionHeaderValue = new SageCRM.SessionHeader();
                service.SessionHeaderValue.sessionId = sessionId;
                SageCRM.getversionstringresult vres = service.getversionstring();

                SageVersion = vres.versionstring;

                // Computed once per load. findTelOnly, isMatchTel and getContactFromPhone read it
                // to choose the phone-record column layout.
                Pre71 = isPre71();

                AddLogRow("Loaded version " + SageVersion);
            }
            catch (Exception e)
            {
                AddLogRow("Load failed. Exception: " + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// True for versions below 7.1 and whenever the version cannot be parsed. In that layout
        /// phone rows are read as company id, person id, then country code, area code and number,
        /// so the phone parts start at index 2. Otherwise rows come from a "*" query, index 0 is
        /// used as the phone id, and the parts start at index 1.
        /// </summary>
        bool Pre71;

        /// <summary>
        /// The current page of cache query results, and the position of the next record in it that
        /// cacheRecord will return.
        /// </summary>
        SageCRM.queryresult cacheRecs;
        int cacheIndex;

        /// <summary>
        /// Returns one contact per call. First it advances the paging: a used-up page is replaced
        /// by the server's next page when more exist, or dropped otherwise. Then it starts queries
        /// on the remaining entity tables until one yields records. When the queue from cacheStart
        /// is empty it returns Eof=1. Needs cacheStart first, because cacheEntities is null before
        /// that.
        /// </summary>
        protected override UCClient.dbResult cacheRecord()
        {
            // Because cacheRecs != null is also required, this branch only applies when the
            // current page is used up and the server reports more. Example: a three-record page
            // with cacheIndex 3 and more set fetches the next page and resets the index to 0.
            if ((cacheRecs == null || cacheIndex >= cacheRecs.records.Length) && cacheRecs != null && cacheRecs.more)
            {
                cacheRecs = service.next();
                cacheIndex = 0;
            }
            else if (cacheRecs == null || cacheIndex >= cacheRecs.records.Length)
            {
                cacheRecs = null;
            }

            // Also catches a next page that comes back null or empty. Paging for that entity then
            // ends and the next queued entity is queried.
            while (cacheRecs == null || cacheRecs.records == null || cacheRecs.records.Length == 0)
            {
                // start a new query
                if (cacheEntities.SubPackets.Count == 0)
                {
                    // no more entities to query
                    return new dbResult("SUCCESS", new dbValues("Eof=1"));
                }

                // Maps the configuration subpacket name to the CRM entity name; every name other
                // than Companies and Persons is treated as leads.
                switch (cacheEntities.SubPackets[0].Name)
                {
                    case "Companies":
                        cacheEntity = "Company";
                        break;
                    case "Persons":
                        cacheEntity = "Person";
                        break;
                    default:
                        cacheEntity = "Lead";
                        break;
                }
                // The entity is removed before its query runs, so a failing query is not retried;
                // the loop simply moves on to the next entity.
                cacheEntities.SubPackets[0].RemoveFromParent();

                try
                {
                    // An empty filter asks for every record of the entity.
                    cacheRecs = service.query("", cacheEntity);

                    cacheIndex = 0;
                }
                catch (System.Web.Services.Protocols.SoapException se)
                {
                    AddLogRow("Query for CacheRecord failed. Exception: " + se.Message);
                    cacheRecs = null;
                }
                catch (Exception e)
                {
                    AddLogRow("Query for CacheRecord failed. Exception: " + e.Message);
                    cacheRecs = null;
                }
            }

            // Within range at this point: either a page with unread records was kept above, or the
            // loop has just set index 0 on a non-empty page.
            dbPacket p = getContactForCache(cacheEntity, cacheRecs.records[cacheIndex]);
            cacheIndex++;
            return new dbResult("SUCCESS", p);
        }

        /// <summary>
        /// Loads one company with queryentity and maps its id ("C:" plus the company id), contact
        /// type, name, email, primary-address town and, when includeTels is set, its phones.
        /// Returns null when the query returns no record.
        /// </summary>
        dbPacket getCompany(int id, bool includeTels)
        {
            AddLogRow(string.Format("Querying company {0}", id), true);
            queryentityresult cRec = service.queryentity(id, "company");
            if (cRec.records == null)
            {
                return null;
            }

            SageCRM.company comp = (SageCRM.company)cRec.records;
            dbPacket p = new dbPacket("Company", "");
            if (comp.companyidSpecified)
            {
                p.set_Value("Id", null, "C:" + comp.companyid);
            }
            p.set_Value("ContactType", null, "Company");
            if (comp.name != null)
            {
                p.set_Value("CompanyName", null, comp.name);
            }
            if (comp.emailaddress != null)
            {
                p.set_Value("Email", null, comp.emailaddress);
            }
            if (comp.address != null
                    && comp.address.records != null)
            {
                foreach (SageCRM.ewarebase pd in comp.address.records)
                {
                    SageCRM.address add = (SageCRM.address)pd;
                    // Only the address whose id equals the company's primary address id is used,
                    // and both ids must be marked as specified; the first match ends the loop.
                    if (add.addressidSpecified
                            && comp.primaryaddressidSpecified
                            && add.addressid == comp.primaryaddressid)
                    {
                        p.set_Value("Address\\Business\\Town", null, add.city);
                        break;
                    }
                }
            }
            // Phones are keyed by their type. A phone with no type gets "Phone" plus its phone id
            // as its key. The number is country code, area code and number joined with no
            // separators, so "44", "20" and "1234567" become "44201234567".
            if (includeTels
                    && comp.phone != null)
            {
                foreach (SageCRM.ewarebase pd in comp.phone.records)
                {
                    SageCRM.phone tel = (SageCRM.phone)pd;
                    if (string.IsNullOrEmpty(tel.type))
                    {
                        p.get_SubPacket("Telephone", true).set_Value("Phone" + tel.phoneid, null, tel.countrycode + tel.areacode + tel.number);
                    }
                    else
                    {
                        p.get_SubPacket("Telephone", true).set_Value(tel.type, null, tel.countrycode + tel.areacode + tel.number);
                    }
                }
            }
            return p;
        }

        /// <summary>
        /// Same mapping as getCompany for a person, with an id of "P:" plus personid, falling back
        /// to the requested id when personid is not specified. The company name comes from a second
        /// queryentity on the person's company id. Returns null when no person record comes back.
        /// </summary>
        dbPacket getPerson(int id, bool includeTels)
        {
            AddLogRow(string.Format("Querying person {0}", id), true);
            queryentityresult pRec = service.queryentity(id, "person");
            if (pRec == null || pRec.records == null)
            {
                return null;
            }
            SageCRM.person person = (SageCRM.person)pRec.records;
            if (person == null)
            {
                return null;
            }
            dbPacket p = new dbPacket("person");

            AddLogRow("Adding id", true);
            if (person.personidSpecified)
            {
                p.set_Value("Id", null, "P:" + person.personid);
            }
            else
            {
                p.set_Value("Id", null, "P:" + id);
            }
            p.set_Value("ContactType", null, "Contact");

            AddLogRow("Adding title", true);
            // Builds the name from title, first, middle and last name, adding a space only after
            // non-empty parts, then appends the suffix. Null parts add nothing. Example: title
            // "Dr", first "Ann", no middle name, last "Lee", no suffix gives "Dr Ann Lee ", and
            // Trim removes the trailing space.
            string name = person.title;
            if (!string.IsNullOrEmpty(person.title)) { name += " "; }

            AddLogRow("Adding firstname", true);
            name += person.firstname;
            if (!string.IsNullOrEmpty(person.firstname)) { name += " "; }

            AddLogRow("Adding middlename", true);
            name += person.middlename;
            if (!string.IsNullOrEmpty(person.middlename)) { name += " "; }

            AddLogRow("Adding lastname", true);
            name += person.lastname;
            if (!string.IsNullOrEmpty(person.lastname)) { name += " "; }

            AddLogRow("Adding suffix", true);
            name += person.suffix;

            AddLogRow("Adding trimmed contactname", true);
            p.set_Value("ContactName", null, name.Trim());

            AddLogRow("Checking companyid", true);
            // No company lookup is made, and CompanyName is not set, when the person has no
            // company id or it is 0.
            if (person.companyidSpecified && person.companyid != 0)
            {
                AddLogRow(string.Format("Querying company {0} for person", person.companyid), true);
                pRec = service.queryentity(person.companyid, "company");
                if (pRec.records != null)
                {
                    SageCRM.company comp = (SageCRM.company)pRec.records;
                    p.set_Value("CompanyName", null, comp.name);
                }
            }

            AddLogRow("Adding emailaddress", true);
            p.set_Value("Email", null, person.emailaddress);

            AddLogRow("Checking address/records", true);
            // Only the town of the primary address is kept, matched the same way as in getCompany.
            if (person.address != null
                && person.address.records != null)
            {
                foreach (SageCRM.ewarebase pd in person.address.records)
                {
                    SageCRM.address add = (SageCRM.address)pd;

                    AddLogRow("Checking addressid / primaryaddressid", true);
                    if (add.addressidSpecified
                            && person.primaryaddressidSpecified
                            && add.addressid == person.primaryaddressid)
                    {
                        AddLogRow("Adding city", true);
                        p.set_Value("Address\\Business\\Town", null, add.city);
                        break;
                    }
                }
            }
            AddLogRow("Checking phone/records", true);
            // With includeTels false, as getContactFromPhone passes, no phone list is added.
            if (includeTels
                    && person.phone != null
                    && person.phone.records != null)
            {
                foreach (SageCRM.ewarebase pd in person.phone.records)
                {
                    SageCRM.phone tel = (SageCRM.phone)pd;
                    if (tel.type == null)
                    {
                        AddLogRow("Adding phone with id", true);
                        p.get_SubPacket("Telephone", true).set_Value("Phone" + tel.phoneid, null, tel.countrycode + tel.areacode + tel.number);
                    }
                    else
                    {
                        AddLogRow("Adding phone with type", true);
                        p.get_SubPacket("Telephone", true).set_Value(tel.type, null, tel.countrycode + tel.areacode + tel.number);
                    }
                }
            }
            return p;
        }

        /// <summary>
        /// Reads an address row whose column 0 is a company id and column 1 a person id. An empty
        /// person id means the row belongs to a company. The full contact, phones included, is
        /// loaded by id.
        /// </summary>
        dbPacket getContactFromAddress(SageCRM.crmrecord rec)
        {
            if (rec.records[1].value == "")
            {
                // company
                return getCompany(Convert.ToInt32(rec.records[0].value), true);
            }
            else
            {
                // person
                return getPerson(Convert.ToInt32(rec.records[1].value), true);
            }
        }

        /// <summary>
        /// Parses the first two dot-separated parts of the version. "7.0.1" gives 7 and 0, so true;
        /// "7.1" and "10.0" give false; "6.2" gives true. An unparsable part leaves the default
        /// true. A version with no dot, or a null version, throws, and the catch also answers true.
        /// </summary>
        bool isPre71()
        {
            try
            {
                string[] versions = SageVersion.Split('.');
                int major = 0;
                int minor = 0;
                bool pre71 = true;

                if (Int32.TryParse(versions[0], out major) && Int32.TryParse(versions[1], out minor))
                {
                    pre71 = major < 7 || (major == 7 && minor < 1);
                }

                return pre71;
            }
            catch (Exception e)
            {
                AddLogRow("Exception checking version: " + e.Message);
                return true;
            }
        }

        /// <summary>
        /// Turns one phone row into its owning contact, without the owner's phone list, then sets
        /// Telephone\Phone to this row's number only. In the older layout the owner comes from the
        /// row's company and person id columns. Otherwise the PhoneLink table is queried by the
        /// row's phone id to get the linked entity and record id.
        /// </summary>
        dbPacket getContactFromPhone(SageCRM.crmrecord rec)
        {
            int offset = 0;
            dbPacket dbpCon;
            if (Pre71)
            {
                offset = 1;
                if (rec.records[1].value == "")
                {
                    // company
                    dbpCon = getCompany(Convert.ToInt32(rec.records[0].value), false);
                }
                else
                {
                    // person
                    dbpCon = getPerson(Convert.ToInt32(rec.records[1].value), false);
                }
            }
            else
            {
                // records[0] is the phone id in the "*" layout; it is used as a number in the
                // filter.
                string sQuery = "PLink_PhoneID = " + rec.records[0].value;
                AddLogRow(string.Format("Querying PhoneLink table: {0}", sQuery), true);
                SageCRM.queryrecordresult tqRes = service.queryrecord("PLink_EntityID, PLink_RecordID", sQuery, "PhoneLink", "");
                // The first link row is read without checks. If no link exists, indexing throws;
                // there is no handler here, so the exception ends the whole find call, which
                // reports UNDERLYING.
                AddLogRow("PhoneLink type = " + tqRes.records[0].records[0].value, true);
                // A link entity value of "5" is loaded as a company; every other value is loaded
                // as a person.
                if (tqRes.records[0].records[0].value == "5")
                {
                    dbpCon = getCompany(Convert.ToInt32(tqRes.records[0].records[1].value), false);
                }
                else
                {
                    dbpCon = getPerson(Convert.ToInt32(tqRes.records[0].records[1].value), false);
                }
            }
            if (dbpCon != null)
            {
                // The number comes from the three phone-part columns, shifted by one in the older
                // layout, joined with no separators.
                dbpCon.set_Value("Telephone\\Phone", null, rec.records[1 + offset].value + rec.records[2 + offset].value + rec.records[3 + offset].value);
            }
            return dbpCon;
        }

        /// <summary>
        /// Expects exactly the ten columns in the order findLeads requests them: 0 lead id, 1
        /// company name, 2 company city, 3 to 5 first, middle and last name, 6 to 8 phone parts, 9
        /// email.
        /// </summary>
        dbPacket getLead(SageCRM.crmrecord rec)
        {
            dbPacket dbpCon = new dbPacket("Lead", "");
            dbpCon.set_Value("Id", null, "L:" + rec.records[0].value);
            dbpCon.set_Value("CompanyName", null, rec.records[1].value);
            dbpCon.set_Value("Address\\Business\\Town", null, rec.records[2].value);

            // Joins first, middle and last name with single spaces between non-empty parts; the
            // trimmed result decides the contact type below.
            string name = rec.records[3].value;
            if (rec.records[3].value != "") { name += " "; }
            name += rec.records[4].value;
            if (rec.records[4].value != "") { name += " "; }
            name += rec.records[5].value;

            dbpCon.set_Value("ContactName", null, name.Trim());

            // A lead with no person name is typed as a company; otherwise it is a contact.
            if (dbpCon.get_Value("ContactName", "").ToString() == "")
            {
                dbpCon.set_Value("ContactType", null, "Company");
            }
            else
            {
                dbpCon.set_Value("ContactType", null, "Contact");
            }

            dbpCon.get_SubPacket("Telephone", true).set_Value("Lead", null, rec.records[6].value + rec.records[7].value + rec.records[8].value);
            dbpCon.set_Value("Email", null, rec.records[9].value);

            return dbpCon;
        }

        /// <summary>
        /// Maps a full company, person or lead object to a search-result packet. Typed phones are
        /// prefixed with "+", Primary holds the main phone fields without a "+", and the town comes
        /// from the first address record. An entity name other than the three cases gives a packet
        /// with no fields set.
        /// </summary>
        dbPacket getContactForSearch(string entity, ewarebase rec)
        {
            dbPacket dbpCon = new dbPacket(entity, "");
            switch (entity)
            {
                case "Company":
                    SageCRM.company comp = (SageCRM.company)rec;
                    dbpCon.set_Value("Id", null, "C:" + comp.companyid);
                    dbpCon.set_Value("ContactType", null, "Company");
                    dbpCon.set_Value("CompanyName", null, comp.name);
                    dbPacket dbpTel = dbpCon.get_SubPacket("Telephone", true);
                    // The main phone fields are stored as Primary. Each entry from the phone list
                    // is keyed by its type, so a list entry with the type "Primary" would use the
                    // same key.
                    dbpTel.set_Value("Primary", null, comp.phonecountrycode + comp.phoneareacode + comp.phonenumber);
                    if (comp.phone != null)
                    {
                        foreach (SageCRM.ewarebase rc in comp.phone.records)
                        {
                            SageCRM.phone phon = (SageCRM.phone)rc;
                            dbpTel.set_Value(phon.type, null, "+" + phon.countrycode + phon.areacode + phon.number);
                        }
                    }
                    if (comp.address != null)
                    {
                        SageCRM.address add = (SageCRM.address)comp.address.records[0];
                        dbPacket dbpAdd = dbpCon.get_SubPacket("Address", true).get_SubPacket("Business", true);
                        dbpAdd.set_Value("Town", null, add.city);
                    }
                    dbpCon.set_Value("Email", null, comp.emailaddress);
                    break;
                case "Person":
                    SageCRM.person per = (SageCRM.person)rec;
                    dbpCon.set_Value("Id", null, "P:" + per.personid);
                    dbpCon.set_Value("ContactType", null, "Contact");
                    string name = per.title;
                    if (per.title != "")
                    {
                        name += " ";
                    }
                    name += per.firstname;
                    if (per.firstname != "")
                    {
                        name += " ";
                    }
                    name += per.middlename;
                    if (per.middlename != "")
                    {
                        name += " ";
                    }
                    name += per.lastname;
                    if (per.lastname != "")
                    {
                        name += " ";
                    }
                    name += per.suffix;
                    dbpCon.set_Value("ContactName", null, name.Trim());
                    if (per.companyid != 0)
                    {
                        try
                        {
                            AddLogRow(string.Format("Querying company {0} for person", per.companyid), true);
                            // Any failure of the company lookup is swallowed, leaving CompanyName
                            // unset without failing the mapping.
                            queryentityresult pRec = service.queryentity(per.companyid, "Company");
                            dbpCon.set_Value("CompanyName", null, ((SageCRM.company)pRec.records).name);
                        }
                        catch { }
                    }
                    dbpTel = dbpCon.get_SubPacket("Telephone", true);
                    dbpTel.set_Value("Primary", null, per.phonecountrycode + per.phoneareacode + per.phonenumber);
                    if (per.phone != null)
                    {
                        foreach (SageCRM.ewarebase rc in per.phone.records)
                        {
                            SageCRM.phone phon = (SageCRM.phone)rc;
                            dbpTel.set_Value(phon.type, null, "+" + phon.countrycode + phon.areacode + phon.number);
                        }
                    }
                    if (per.address != null)
                    {
                        SageCRM.address add = (SageCRM.address)per.address.records[0];
                        dbPacket dbpAdd = dbpCon.get_SubPacket("Address", true).get_SubPacket("Business", true);
                        dbpAdd.set_Value("Town", null, add.city);
                    }
                    dbpCon.set_Value("Email", null, per.emailaddress);
                    break;
                case "Lead":
                    SageCRM.lead lead = (SageCRM.lead)rec;
                    dbpCon.set_Value("Id", null, "L:" + lead.leadid);
                    name = lead.persontitle;
                    if (lead.persontitle != "")
                    {
                        name += " ";
                    }
                    name += lead.personfirstname;
                    if (lead.personfirstname != "")
                    {
                        name += " ";
                    }
                    name += lead.personmiddlename;
                    if (lead.personmiddlename != "")
                    {
                        name += " ";
                    }
                    name += lead.personlastname;
                    // A lead is typed as a company only when it has no person name and its company
                    // name is not empty.
                    if (name.Trim() == "" && lead.companyname != "")
                    {
                        dbpCon.set_Value("ContactType", null, "Company");
                    }
                    else
                    {
                        dbpCon.set_Value("ContactType", null, "Contact");
                    }
                    dbpCon.set_Value("ContactName", null, name.Trim());
                    dbpCon.set_Value("CompanyName", null, lead.companyname);
                    dbpCon.set_Value("Email", null, lead.personemail);
                    dbpTel = dbpCon.get_SubPacket("Telephone", true);
                    dbpTel.set_Value("Phone", null, "+" + lead.personphonecountrycode + lead.personphoneareacode + lead.personphonenumber);
                    dbPacket dbpLeadAdd = dbpCon.get_SubPacket("Address", true).get_SubPacket("Business", true);
                    dbpLeadAdd.set_Value("Town", null, lead.companycity);
                    break;
            }
            return dbpCon;
        }

        /// <summary>
        /// The fuller mapping used by cacheRecord and getContactData. It stores all phones, every
        /// address under Address\Address&lt;id&gt;, and status, type, website and per-type email
        /// entries. For leads it also stores the company address, dates, description, details,
        /// rating and stage.
        /// </summary>
        dbPacket getContactForCache(string entity, ewarebase rec)
        {
            dbPacket dbpCon = new dbPacket(entity, "");
            switch (entity)
            {
                case "Company":
                    SageCRM.company comp = (SageCRM.company)rec;
                    dbpCon.set_Value("Id", null, "C:" + comp.companyid);
                    dbpCon.set_Value("CompanyName", null, comp.name);
                    dbpCon.set_Value("ContactType", null, "Company");
                    dbPacket dbpTel = dbpCon.get_SubPacket("Telephone", true);
                    dbpTel.set_Value("Primary", null, comp.phonecountrycode + comp.phoneareacode + comp.phonenumber);
                    if (comp.phone != null)
                    {
                        foreach (SageCRM.ewarebase rc in comp.phone.records)
                        {
                            SageCRM.phone phon = (SageCRM.phone)rc;
                            // An untyped phone gets "Phone" plus its phone id as its key, so
                            // several untyped phones do not share one key.
                            string sType = "";
                            if (phon.type == null)
                            {
                                sType = "Phone" + phon.phoneid;
                            }
                            else
                            {
                                sType = phon.type;
                            }
                            dbpTel.set_Value(sType, null, phon.countrycode + phon.areacode + phon.number);
                        }
                    }
                    dbPacket dbpAddr = dbpCon.get_SubPacket("Address", true);
                    if (comp.address != null)
                    {
                        foreach (SageCRM.ewarebase rc in comp.address.records)
                        {
                            SageCRM.address add = (SageCRM.address)rc;
                            // Each address gets its own subpacket named after its address id, for
                            // example Address\Address12.
                            dbPacket dbpPacket = dbpAddr.get_SubPacket("Address" + add.addressid, true);
                            // The five address lines are joined with CRLF. String.Join treats null
                            // elements as empty, so {"1 Main St", "Unit 2", null, null, null}
                            // gives "1 Main St\r\nUnit 2\r\n\r\n\r\n".
                            dbpPacket.set_Value("Street", null, string.Join("\r\n", new string[] { add.address1, add.address2, add.address3, add.address4, add.address5 }));
                            dbpPacket.set_Value("Town", null, add.city);
                            dbpPacket.set_Value("Country", null, add.country);
                            // Postcode and the US zip-plus-four field are joined with no
                            // separator, so "12345" and "6789" give "123456789". The person
                            // mapping below stores the postcode alone.
                            dbpPacket.set_Value("PostalCode", null, add.postcode + add.uszipplusfour);
                            dbpPacket.set_Value("State", null, add.state);
                        }
                    }

                    dbpCon.set_Value("Email", null, comp.emailaddress);
                    dbpCon.set_Value("Status", null, comp.status);
                    dbpCon.set_Value("Type", null, comp.type);
                    dbpCon.set_Value("Website", null, comp.website);

                    if (comp.email != null)
                    {
                        foreach (SageCRM.ewarebase rc in comp.email.records)
                        {
                            SageCRM.email mail = (SageCRM.email)rc;
                            // Each extra email is keyed "Email" plus its type, so type "Business"
                            // gives EmailBusiness next to the main Email value.
                            dbpCon.set_Value("Email" + mail.type, null, mail.emailaddress);
                        }
                    }
                    break;
                case "Person":
                    SageCRM.person per = (SageCRM.person)rec;
                    dbpCon.set_Value("Id", null, "P:" + per.personid);
                    dbpCon.set_Value("ContactType", null, "Contact");

                    // This mapping starts the name with the salutation, unlike getPerson, which
                    // uses the title; the title is stored separately as Title further down.
                    string name = per.salutation;
                    if (!string.IsNullOrEmpty(per.salutation)) { name += " "; }
                    name += per.firstname;
                    if (!string.IsNullOrEmpty(per.firstname)) { name += " "; }
                    name += per.middlename;
                    if (!string.IsNullOrEmpty(per.middlename)) { name += " "; }
                    name += per.lastname;
                    if (!string.IsNullOrEmpty(per.lastname)) { name += " "; }
                    name += per.suffix;
                    dbpCon.set_Value("ContactName", null, name.Trim());

                    dbpTel = dbpCon.get_SubPacket("Telephone", true);
                    dbpTel.set_Value("Primary", null, per.phonecountrycode + per.phoneareacode + per.phonenumber);
                    if (per.phone != null)
                    {
                        foreach (SageCRM.ewarebase rc in per.phone.records)
                        {
                            SageCRM.phone phon = (SageCRM.phone)rc;
                            string sType = "";
                            if (phon.type == null)
                            {
                                sType = "Phone" + phon.phoneid;
                            }
                            else
                            {
                                sType = phon.type;
                            }
                            dbpTel.set_Value(sType, null, phon.countrycode + phon.areacode + phon.number);
                        }
                    }

                    dbpAddr = dbpCon.get_SubPacket("Address", true);
                    if (per.address != null)
                    {
                        foreach (SageCRM.ewarebase rc in per.address.records)
                        {
                            SageCRM.address add = (SageCRM.address)rc;
                            dbPacket dbpPacket = dbpAddr.get_SubPacket("Address" + add.addressid, true);
                            dbpPacket.set_Value("Street", null, string.Join("\r\n", new string[] { add.address1, add.address2, add.address3, add.address4, add.address5 }));
                            dbpPacket.set_Value("Town", null, add.city);
                            dbpPacket.set_Value("Country", null, add.country);
                            dbpPacket.set_Value("PostalCode", null, add.postcode);
                            dbpPacket.set_Value("State", null, add.state);
                        }
                    }

                    dbpCon.set_Value("Department", null, per.department);
                    dbpCon.set_Value("Email", null, per.emailaddress);
                    dbpCon.set_Value("Status", null, per.status);
                    dbpCon.set_Value("Website", null, per.website);
                    dbpCon.set_Value("Title", null, per.title);

                    if (per.email != null)
                    {
                        foreach (SageCRM.ewarebase rc in per.email.records)
                        {
                            SageCRM.email mail = (SageCRM.email)rc;
                            dbpCon.set_Value("Email" + mail.type, null, mail.emailaddress);
                        }
                    }
                    break;
                case "Lead":
                    SageCRM.lead lead = (SageCRM.lead)rec;
                    dbpCon.set_Value("Id", null, "L:" + lead.leadid);
                    dbpCon.set_Value("CompanyName", null, lead.companyname);
                    name = lead.personsalutation;
                    if (!string.IsNullOrEmpty(lead.personsalutation)) { name += " "; }
                    name += lead.personfirstname;
                    if (!string.IsNullOrEmpty(lead.personfirstname)) { name += " "; }
                    name += lead.personmiddlename;
                    if (!string.IsNullOrEmpty(lead.personmiddlename)) { name += " "; }
                    name += lead.personlastname;
                    if (!string.IsNullOrEmpty(lead.personlastname)) { name += " "; }
                    dbpCon.set_Value("ContactName", null, name.Trim());

                    // A lead with no person name is typed Company, otherwise Contact.
                    dbpCon.set_Value("ContactType", null, name.Trim() == "" ? "Company" : "Contact");


                    dbpTel = dbpCon.get_SubPacket("Telephone", true);
                    dbpTel.set_Value("Phone", null, lead.personphonecountrycode + lead.personphoneareacode + lead.personphonenumber);
                    dbpAddr = dbpCon.get_SubPacket("Address", true);
                    // The lead's company address is stored under Address\Company, built from four
                    // address lines.
                    dbPacket dbpComp = dbpAddr.get_SubPacket("Company", true);
                    dbpComp.set_Value("Street", null, string.Join("\r\n", new string[] { lead.companyaddress1, lead.companyaddress2, lead.companyaddress3, lead.companyaddress4 }));
                    dbpComp.set_Value("Town", null, lead.companycity);
                    dbpComp.set_Value("Country", null, lead.companycountry);
                    dbpComp.set_Value("PostalCode", null, lead.companypostcode + lead.addressuszipplusfour);
                    dbpComp.set_Value("State", null, lead.companystate);
                    dbpCon.set_Value("DateClosed", null, lead.closed);
                    dbpCon.set_Value("Website", null, lead.companywebsite);
                    dbpCon.set_Value("Description", null, lead.description);
                    dbpCon.set_Value("Details", null, lead.details);
                    dbpCon.set_Value("DateOpened", null, lead.opened);
                    dbpCon.set_Value("Email", null, lead.personemail);
                    dbpCon.set_Value("Title", null, lead.persontitle);
                    dbpCon.set_Value("Rating", null, lead.rating);
                    dbpCon.set_Value("Stage", null, lead.stage);
                    dbpCon.set_Value("Status", null, lead.status);
                    dbpCon.set_Value("Type", null, lead.type);
                    break;
            }
            return dbpCon;
        }

        /// <summary>
        /// Keeps only the ASCII digits, so "+44 (20) 1234" gives "44201234".
        /// </summary>
        string digitsOnly(string sTel)
        {
            string result = "";
            for (int i = 0; i < sTel.Length; i++)
            {
                if (sTel[i] >= '0' && sTel[i] <= '9')
                {
                    result += sTel[i];
                }
            }
            return result;
        }

        /// <summary>
        /// Decides whether a phone row matches the search. In the older layout it first requires
        /// the owner's entity type (person when column 1 holds a person id, company otherwise) to
        /// be enabled under Entities in the configuration. It then checks that the row's number
        /// digits contain the search digits.
        /// </summary>
        bool isMatchTel(SageCRM.crmrecord rec, string tel)
        {
            int offset = 0;
            if (Pre71)
            {
                offset = 1;
                if (rec.records[1].value != "")
                {
                    // person
                    if (!m_config.HasSubPacket(@"Entities\Persons"))
                    {
                        return false;
                    }
                }
                else if (rec.records[1].value == "")
                {
                    // company
                    if (!m_config.HasSubPacket(@"Entities\Companies"))
                    {
                        return false;
                    }
                }
            }

            string sFieldTel = "";
            string sSearchTel = "";
            // Collects the digits of the row's three phone-part columns, with the same result as
            // digitsOnly on their concatenation.
            for (int i = 0; i < (rec.records[1 + offset].value + rec.records[2 + offset].value + rec.records[3 + offset].value).Length; i++)
            {
                if ((rec.records[1 + offset].value + rec.records[2 + offset].value + rec.records[3 + offset].value)[i] >= '0' && (rec.records[1 + offset].value + rec.records[2 + offset].value + rec.records[3 + offset].value)[i] <= '9')
                {
                    sFieldTel += (rec.records[1 + offset].value + rec.records[2 + offset].value + rec.records[3 + offset].value)[i];
                }
            }
            // tel arrives as find's wildcard pattern such as "%2%0%1%2%"; dropping non-digits
            // gives back "2012".
            for (int i = 0; i < tel.Length; i++)
            {
                if (tel[i] >= '0' && tel[i] <= '9')
                {
                    sSearchTel += tel[i];
                }
            }
            // A substring test: "44201234" contains "2012", so that row matches. Search text with
            // no digits gives an empty string, which every row contains.
            return sFieldTel.Contains(sSearchTel);
        }

        /// <summary>
        /// The same digit test as isMatchTel, applied to the lead row's phone columns 6 to 8 in the
        /// findLeads column order.
        /// </summary>
        bool isMatchLead(SageCRM.crmrecord rec, string tel)
        {
            string sFieldTel = "";
            string sSearchTel = "";
            for (int i = 0; i < (rec.records[6].value + rec.records[7].value + rec.records[8].value).Length; i++)
            {
                if ((rec.records[6].value + rec.records[7].value + rec.records[8].value)[i] >= '0' && (rec.records[6].value + rec.records[7].value + rec.records[8].value)[i] <= '9')
                {
                    sFieldTel += (rec.records[6].value + rec.records[7].value + rec.records[8].value)[i];
                }
            }
            for (int i = 0; i < tel.Length; i++)
            {
                if (tel[i] >= '0' && tel[i] <= '9')
                {
                    sSearchTel += tel[i];
                }
            }
            return sFieldTel.Contains(sSearchTel);
        }

        /// <summary>
        /// Loads a full company or person by the id from an id-only query and maps it as getCompany
        /// or getPerson would. When where is non-empty, the contact is returned only if one of its
        /// addresses contains that text. Any exception is logged and turns into null, which find
        /// treats as "not a match".
        /// </summary>
        dbPacket getContactIfMatchAddress(SageCRM.aisid rec, string entity, string where)
        {
            try
            {
                bool gotAdd = false;
                dbPacket dbpCon = new dbPacket(entity, "");
                where = where.ToUpper();
                queryentityresult res;
                ewarebaselist add;
                AddLogRow(string.Format("Querying {0} for id {1}", entity, rec.id), true);
                res = service.queryentity(rec.id, entity);
                if (res.records == null)
                {
                    return null;
                }

                add = null;

                // Only the lowercase entity names "company" and "person", as find passes them, are
                // mapped.
                switch (entity)
                {
                    case "company":
                        SageCRM.company comp = (SageCRM.company)res.records;
                        add = comp.address;
                        dbpCon.set_Value("Id", null, "C:" + comp.companyid);
                        dbpCon.set_Value("CompanyName", null, comp.name);
                        dbpCon.set_Value("ContactType", null, "Company");
                        if (comp.phone != null)
                        {
                            foreach (SageCRM.ewarebase pd in comp.phone.records)
                            {
                                SageCRM.phone tel = (SageCRM.phone)pd;
                                AddLogRow(string.Format("company phone {0} type '{1}' is {2}{3}{4}", tel.phoneid, tel.type, tel.countrycode, tel.areacode, tel.number), true);
                                if (string.IsNullOrEmpty(tel.type))
                                {
                                    dbpCon.get_SubPacket("Telephone", true)
                                        .set_Value("Phone" + tel.phoneid, null, tel.countrycode + tel.areacode + tel.number);
                                }
                                else
                                {
                                    dbpCon.get_SubPacket("Telephone", true)
                                        .set_Value(tel.type, null, tel.countrycode + tel.areacode + tel.number);
                                }
                            }
                        }
                        else
                        {
                            AddLogRow("company phone is null", true);
                        }
                        dbpCon.set_Value("Email", null, comp.emailaddress);
                        if (comp.address != null)
                        {
                            foreach (SageCRM.ewarebase pd in comp.address.records)
                            {
                                SageCRM.address addr = (SageCRM.address)pd;
                                if (addr.addressid == comp.primaryaddressid)
                                {
                                    dbpCon.set_Value("Address\\Business\\Town", null, addr.city);
                                    break;
                                }
                            }
                        }
                        // An entity with no addresses can match only when there is no address
                        // filter.
                        if (add == null)
                        {
                            if (where == "")
                            {
                                return dbpCon;
                            }
                            else
                            {
                                return null;
                            }
                        }
                        break;
                    case "person":
                        SageCRM.person pers = (SageCRM.person)res.records;
                        add = pers.address;
                        dbpCon.set_Value("Id", null, "P:" + pers.personid);
                        dbpCon.set_Value("ContactType", null, "Contact");
                        string name = pers.title;
                        if (!string.IsNullOrEmpty(pers.title)) { name += " "; }
                        name += pers.firstname;
                        if (!string.IsNullOrEmpty(pers.firstname)) { name += " "; }
                        name += pers.middlename;
                        if (!string.IsNullOrEmpty(pers.middlename)) { name += " "; }
                        name += pers.lastname;
                        if (!string.IsNullOrEmpty(pers.lastname)) { name += " "; }
                        name += pers.suffix;
                        dbpCon.set_Value("ContactName", null, name.Trim());
                        if (pers.companyid != 0)
                        {
                            AddLogRow(string.Format("Querying company {0} for person", pers.companyid), true);
                            queryentityresult cRec = service.queryentity(pers.companyid, "company");
                            if (cRec.records != null)
                            {
                                dbpCon.set_Value("CompanyName", null, ((SageCRM.company)cRec.records).name);
                            }
                        }
                        if (pers.phone != null)
                        {
                            foreach (SageCRM.ewarebase pd in pers.phone.records)
                            {
                                SageCRM.phone tel = (SageCRM.phone)pd;
                                AddLogRow(string.Format("person phone {0} type '{1}' is {2}{3}{4} ", tel.phoneid, tel.type, tel.countrycode, tel.areacode, tel.number), true);
                                if (string.IsNullOrEmpty(tel.type))
                                {
                                    dbpCon.get_SubPacket("Telephone", true)
                                        .set_Value("Phone" + tel.phoneid, null, tel.countrycode + tel.areacode + tel.number);
                                }
                                else
                                {
                                    dbpCon.get_SubPacket("Telephone", true)
                                        .set_Value(tel.type, null, tel.countrycode + tel.areacode + tel.number);
                                }
                            }
                        }
                        else
                        {
                            AddLogRow("person phone is null", true);
                        }
                        dbpCon.set_Value("Email", null, pers.emailaddress);
                        if (pers.address != null)
                        {
                            foreach (SageCRM.ewarebase pd in pers.address.records)
                            {
                                SageCRM.address addr = (SageCRM.address)pd;
                                if (addr.addressid == pers.primaryaddressid)
                                {
                                    dbpCon.set_Value("Address\\Business\\Town", null, addr.city);
                                    break;
                                }
                            }
                        }
                        if (add == null)
                        {
                            if (where == "")
                            {
                                return dbpCon;
                            }
                            else
                            {
                                return null;
                            }
                        }
                        break;
                }

                // The text must appear inside a single field of some address, checked field by
                // field, so "MAIN" matches an address1 of "12 Main Street". Text that spans two
                // fields does not match.
                if (!string.IsNullOrEmpty(where))
                {
                    foreach (SageCRM.ewarebase pd in add.records)
                    {
                        SageCRM.address addr = (SageCRM.address)pd;

                        if (addr.address1 != null && addr.address1.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                        if (addr.address2 != null && addr.address2.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                        if (addr.address3 != null && addr.address3.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                        if (addr.address4 != null && addr.address4.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                        if (addr.address5 != null && addr.address5.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                        if (addr.city != null && addr.city.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                        if (addr.country != null && addr.country.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                        if (addr.postcode != null && addr.postcode.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                        if (addr.state != null && addr.state.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                        if (addr.uszipplusfour != null && addr.uszipplusfour.ToUpper().Contains(where))
                        {
                            gotAdd = true;
                            break;
                        }

                    }

                    if (!gotAdd)
                    {
                        return null;
                    }
                }

                return dbpCon;
            }
            catch (Exception e)
            {
                AddLogRow("Exception while checking for search match: " + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Checks a full entity object in memory against all given criteria. Each empty criterion
        /// is skipped, and every non-empty one must match. who, where and what are compared against
        /// lower-cased fields, so they are expected in lower case. Any exception, such as a null
        /// field, makes the answer false.
        /// </summary>
        bool isMatch(object entity, string entityType, string tel, string who, string where, string what)
        {
            try
            {
                bool isMatch = false;
                switch (entityType)
                {
                    case "Company":
                        SageCRM.company comp = (SageCRM.company)entity;

                        // match telephone number
                        if (tel != "")
                        {
                            // '^' + tel builds a pattern anchored at the start of the stored
                            // digits, so tel "4420" matches "44201234" but not "14420". If the
                            // main number fails, the phone list is tried.
                            if (System.Text.RegularExpressions.Regex.IsMatch(digitsOnly(comp.phonecountrycode + comp.phoneareacode + comp.phonenumber), '^' + tel))
                            {
                                isMatch = true;
                            }
                            else
                            {
                                foreach (SageCRM.ewarebase pd in comp.phone.records)
                                {
                                    SageCRM.phone phon = (SageCRM.phone)pd;
                                    if (System.Text.RegularExpressions.Regex.IsMatch(digitsOnly(phon.countrycode + phon.areacode + phon.number), '^' + tel))
                                    {
                                        isMatch = true;
                                        break;
                                    }
                                }
                            }
                            if (!isMatch) { return false; }
                        }

                        // match company name
                        isMatch = false;
                        // The name test is skipped when who is identical to tel.
                        if (who != "" && who != tel)
                        {
                            if (comp.name.ToLower().Contains(who))
                            {
                                isMatch = true;
                            }
                            else
                            {
                                return false;
                            }
                            if (!isMatch) { return false; }
                        }

                        // match address
                        isMatch = false;
                        // The address fields are joined with newlines into one lower-cased text
                        // and searched for where, so for this check a match may span fields.
                        if (where != "")
                        {
                            foreach (SageCRM.ewarebase pd in comp.address.records)
                            {
                                SageCRM.address add = (SageCRM.address)pd;
                                string sFieldAdd = add.address1 + '\n'
                                                    + add.address2 + '\n'
                                                    + add.address3 + '\n'
                                                    + add.address4 + '\n'
                                                    + add.address5 + '\n'
                                                    + add.city + '\n'
                                                    + add.postcode + '\n'
                                                    + add.state + '\n'
                                                    + add.country + '\n'
                                                    + add.uszipplusfour;
                                if (sFieldAdd.ToLower().Contains(where))
                                {
                                    isMatch = true;
                                    break;
                                }
                            }
                            if (!isMatch) { return false; }
                        }

                        // match email, website, type, status
                        isMatch = false;
                        // what is tried against the main email, then each extra email, then
                        // status, type and website; any one hit is enough.
                        if (what != "")
                        {
                            if (comp.emailaddress.ToLower().Contains(what))
                            {
                                isMatch = true;
                            }
                            else
                            {
                                foreach (SageCRM.ewarebase pd in comp.email.records)
                                {
                                    SageCRM.email mail = (SageCRM.email)pd;
                                    if (mail.emailaddress.ToLower().Contains(what))
                                    {
                                        isMatch = true;
                                        break;
                                    }
                                }
                            }
                            if (!isMatch)
                            {
                                if (comp.status.ToLower().Contains(what))
                                {
                                    isMatch = true;
                                }
                                else if (comp.type.ToLower().Contains(what))
                                {
                                    isMatch = true;
                                }
                                else if (comp.website.ToLower().Contains(what))
                                {
                                    isMatch = true;
                                }
                                if (!isMatch) { return false; }
                            }
                        }

                        return true;
                    case "Person":
                        SageCRM.person per = (SageCRM.person)entity;

                        // match telephone number
                        if (tel != "")
                        {
                            if (System.Text.RegularExpressions.Regex.IsMatch(digitsOnly(per.phonecountrycode + per.phoneareacode + per.phonenumber), '^' + tel))
                            {
                                isMatch = true;
                            }
                            else
                            {
                                foreach (SageCRM.ewarebase pd in per.phone.records)
                                {
                                    SageCRM.phone phon = (SageCRM.phone)pd;
                                    if (System.Text.RegularExpressions.Regex.IsMatch(digitsOnly(phon.countrycode + phon.areacode + phon.number), '^' + tel))
                                    {
                                        isMatch = true;
                                        break;
                                    }
                                }
                            }
                            if (!isMatch) { return false; }
                        }

                        // match person name
                        isMatch = false;
                        // Builds the name from the title plus each non-empty part with a leading
                        // space; Trim removes the leading space when the title is empty.
                        if (who != "" && who != tel)
                        {
                            string pname = per.title;
                            if (per.firstname != "")
                            {
                                pname += ' ' + per.firstname;
                            }
                            if (per.middlename != "")
                            {
                                pname += ' ' + per.middlename;
                            }
                            if (per.lastname != "")
                            {
                                pname += ' ' + per.lastname;
                            }
                            if (per.suffix != "")
                            {
                                pname += ' ' + per.suffix;
                            }

                            if (pname.Trim().ToLower().Contains(who))
                            {
                                isMatch = true;
                            }
                            else
                            {
                                return false;
                            }
                            if (!isMatch) { return false; }
                        }

                        // match address
                        isMatch = false;
                        if (where != "")
                        {
                            foreach (SageCRM.ewarebase pd in per.address.records)
                            {
                                SageCRM.address add = (SageCRM.address)pd;
                                string sFieldAdd = add.address1 + '\n'
                                                    + add.address2 + '\n'
                                                    + add.address3 + '\n'
                                                    + add.address4 + '\n'
                                                    + add.address5 + '\n'
                                                    + add.city + '\n'
                                                    + add.postcode + '\n'
                                                    + add.state + '\n'
                                                    + add.country + '\n'
                                                    + add.uszipplusfour;
                                if (sFieldAdd.ToLower().Contains(where))
                                {
                                    isMatch = true;
                                    break;
                                }
                            }
                            if (!isMatch) { return false; }
                        }

                        // match email, website, department
                        isMatch = false;
                        // For persons, what is tried against department, website, the main email
                        // and then the extra emails.
                        if (what != "")
                        {
                            if (per.department.ToLower().Contains(what))
                            {
                                isMatch = true;
                            }
                            else if (per.website.ToLower().Contains(what))
                            {
                                isMatch = true;
                            }
                            else if (per.emailaddress.ToLower().Contains(what))
                            {
                                isMatch = true;
                            }
                            else
                            {
                                foreach (SageCRM.ewarebase pd in per.email.records)
                                {
                                    SageCRM.email mail = (SageCRM.email)pd;
                                    if (mail.emailaddress.ToLower().Contains(what))
                                    {
                                        isMatch = true;
                                        break;
                                    }
                                }
                            }
                            if (!isMatch) { return false; }
                        }

                        return true;
                    case "Lead":
                        SageCRM.lead lead = (SageCRM.lead)entity;

                        // match telephone number
                        if (tel != "")
                        {
                            // For a lead, only the lead's own phone fields are tested against the
                            // anchored pattern.
                            if (!System.Text.RegularExpressions.Regex.IsMatch(digitsOnly(lead.personphonecountrycode + lead.personphoneareacode + lead.personphonenumber), '^' + tel))
                            {
                                return false;
                            }
                        }

                        // match person/company name
                        isMatch = false;
                        // who matches when it appears in the company name or in the person name
                        // built from title, first, middle and last name.
                        if (who != "" && who != tel)
                        {
                            if (lead.companyname.ToLower().Contains(who))
                            {
                                isMatch = true;
                            }
                            else
                            {
                                string pname = lead.persontitle;
                                if (lead.personfirstname != "")
                                {
                                    pname += ' ' + lead.personfirstname;
                                }
                                if (lead.personmiddlename != "")
                                {
                                    pname += ' ' + lead.personmiddlename;
                                }
                                if (lead.personlastname != "")
                                {
                                    pname += ' ' + lead.personlastname;
                                }
                                if (pname.Trim().ToLower().Contains(who))
                                {
                                    isMatch = true;
                                }
                                else
                                {
                                    return false;
                                }
                            }
                        }

                        // match address
                        isMatch = false;
                        if (where != "")
                        {
                            string sFieldAdd = lead.companyaddress1 + '\n'
                                                + lead.companyaddress2 + '\n'
                                                + lead.companyaddress3 + '\n'
                                                + lead.companyaddress4 + '\n'
                                                + lead.companycity + '\n'
                                                + lead.companypostcode + '\n'
                                                + lead.companystate + '\n'
                                                + lead.companycountry + '\n'
                                                + lead.addressuszipplusfour;
                            if (sFieldAdd.ToLower().Contains(where))
                            {
                                isMatch = true;
                            }
                            else
                            {
                                return false;
                            }
                        }

                        // match email, website, description
                        isMatch = false;
                        if (what != "")
                        {
                            if (lead.companywebsite.ToLower().Contains(what))
                            {
                                isMatch = true;
                            }
                            else if (lead.description.ToLower().Contains(what))
                            {
                                isMatch = true;
                            }
                            else if (lead.personemail.ToLower().Contains(what))
                            {
                                isMatch = true;
                            }
                            else
                            {
                                return false;
                            }
                        }

                        return true;
                }
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Finds contacts by phone. It runs one LIKE query on the phone table, keeps the rows that
        /// pass isMatchTel, resolves each to its owner with getContactFromPhone and appends it
        /// until iGot reaches iLimit, fetching further pages while the server reports more.
        /// dbpResults is created only when a contact is added, so it stays null when nothing is
        /// found.
        /// </summary>
        void findTelOnly(string sTel, int iLimit, ref int iGot, ref dbPacket dbpResults)
        {
            string sFields = "";
            if (Pre71)
            {
                // The older layout needs the owner id columns in front of the phone parts; the
                // newer one takes every column, with the phone id first.
                sFields = "phon_companyid, phon_personid, phon_countrycode, phon_areacode, phon_number";
            }
            else
            {
                sFields = "*";
            }
            // sTel is find's wildcard pattern, so "%2%0%1%2%" matches any stored number whose
            // concatenated parts contain 2, 0, 1, 2 in that order with anything between them.
            // COALESCE turns null parts into empty text, so one missing part does not null the
            // whole concatenation.
            string sWhere = "(COALESCE(phon_countrycode,N'')+COALESCE(phon_areacode,N'')+COALESCE(phon_number,N'')) LIKE '" + sTel + "'";
            AddLogRow(string.Format("Querying phone table for: {0}", sWhere), true);
            queryrecordresult qr = service.queryrecord(sFields, sWhere, "phone", "");
            while (qr.records != null && qr.records.Length > 0)
            {
                foreach (SageCRM.crmrecord rec in qr.records)
                {
                    if (isMatchTel(rec, sTel))
                    {
                        if (dbpResults == null)
                        {
                            dbpResults = new dbPacket("Entities", "");
                        }
                        dbPacket dbpCon = getContactFromPhone(rec);
                        // A row whose owner cannot be loaded returns null and is not counted.
                        if (dbpCon != null)
                        {
                            dbpResults.SubPackets.Add(dbpCon);
                            iGot++;
                        }
                    }
                    if (iGot >= iLimit) { break; }
                }
                // Stops as soon as the limit is reached, without fetching another page.
                if (iGot >= iLimit) { return; }
                if (!qr.more) { break; }
                // Fetches the next page of the phone query only while the server reports more.
                qr = service.nextqueryrecord();
            }
        }

        void findWhereOnly(string sWhere, int iLimit, ref int iGot, ref dbPacket dbpResults)
        {
            // find address
            string sWhere2 = "";
            AddLogRow(string.Format("Querying address for: {0}", sWhere2), true);
            queryrecordresult qr = service.queryrecord("addr_address1", sWhere2, "address", "");
            if (qr.records == null)
            {
                return;
            }
            while (iGot < iLimit)
            {
                foreach (SageCRM.crmrecord rec in qr.records)
                {
                    if (dbpResults == null)
                    {
                        dbpResults = new dbPacket("Entities", "");
                    }
                    if (rec.records[1].value == "")
                    {
                        // company
                        dbpResults.SubPackets.Add(getCompany(Convert.ToInt32(rec.records[0].value), true));
                    }
                    else
                    {
                        // person
                        dbpResults.SubPackets.Add(getPerson(Convert.ToInt32(rec.records[1].value), true));
                    }
                    iGot++;
                    if (iGot >= iLimit) { break; }
                }
                if (iGot >= iLimit) { return; }
                if (!qr.more) { break; }
                qr = service.nextqueryrecord();
            }
        }

        /// <summary>
        /// Builds one SQL filter from the given criteria, each wrapped in parentheses and followed
        /// by " AND ". It queries the ten lead columns in the order getLead reads them and appends
        /// leads until iGot reaches iLimit, paging with nextqueryrecord. A lead must meet every
        /// criterion that was given.
        /// </summary>
        void findLeads(string sTel, string sWho, string sWhere, string sWhat, int iLimit, ref int iGot, ref dbPacket dbpResults)
        {
            // find leads
            string sWhere2 = "";

            // telephone
            if (sTel != "")
            {
                // The same wildcard digit pattern as in findTelOnly, applied to the lead's
                // concatenated phone fields.
                sWhere2 += "((COALESCE(lead_personphonecountrycode,'')+COALESCE(lead_personphoneareacode,'')+COALESCE(lead_personphonenumber,'')) LIKE '" + sTel + "') AND ";
            }

            // who
            if (sWho != "")
            {
                sWhere2 += "(";
                // Spaces in who become '%', so "ann lee" becomes '%ann%lee%' and matches the
                // concatenated name "AnnLee". The company name is matched with who unchanged.
                sWhere2 += "(COALESCE(lead_personfirstname,'')+COALESCE(lead_personmiddlename,'')+COALESCE(lead_personlastname,'')) LIKE '%" + sWho.Replace(' ', '%') + "%' OR COALESCE(lead_companyname,'') LIKE '%" + sWho + "%') AND ";
            }

            // where
            if (sWhere != "")
            {
                sWhere2 += "(COALESCE(lead_companyaddress1,'') LIKE '%" + sWhere + "%' OR" +
                            " COALESCE(lead_companyaddress2,'') LIKE '%" + sWhere + "%' OR" +
                            " COALESCE(lead_companyaddress3,'') LIKE '%" + sWhere + "%' OR" +
                            " COALESCE(lead_companyaddress4,'') LIKE '%" + sWhere + "%' OR" +
                            " COALESCE(lead_companycity,'') LIKE '%" + sWhere + "%' OR" +
                            " COALESCE(lead_companystate,'') LIKE '%" + sWhere + "%' OR" +
                            " COALESCE(lead_companycountry,'') LIKE '%" + sWhere + "%' OR" +
                            " COALESCE(lead_companypostcode,'') LIKE '%" + sWhere + "%' OR" +
                            " COALESCE(lead_addressuszipplusfour,'') LIKE '%" + sWhere + "%') AND ";
            }

            // what
            if (sWhat != "")
            {
                sWhere2 += "(COALESCE(lead_personemail,'') LIKE '%" + sWhat + "%') AND ";
            }

            // trim AND
            sWhere2 = sWhere2.Substring(0, sWhere2.Length - 5);

            AddLogRow(string.Format("Querying leads for: {0}", sWhere2), true);
            queryrecordresult qr = service.queryrecord("lead_leadid, lead_companyname, lead_companycity, lead_personfirstname, lead_personmiddlename, lead_personlastname, lead_personphonecountrycode, lead_personphoneareacode, lead_personphonenumber, lead_personemail", sWhere2, "lead", "");
            if (qr.records == null)
            {
                return;
            }
            // No lead is added when the limit was already reached by the earlier search steps,
            // though the query itself has already run.
            while (iGot < iLimit)
            {
                foreach (SageCRM.crmrecord rec in qr.records)
                {
                    if (dbpResults == null)
                    {
                        dbpResults = new dbPacket("Entities", "");
                    }
                    dbpResults.SubPackets.Add(getLead(rec));
                    iGot++;
                    if (iGot >= iLimit) { break; }
                }
                if (iGot >= iLimit) { return; }
                if (!qr.more) { break; }
                qr = service.nextqueryrecord();
            }
        }

        /// <summary>
        /// Normalizes the search inputs, then runs either the phone search or the per-entity name
        /// and email search, and then the lead search when leads are enabled. All steps share iGot
        /// and iLimit, so later steps only fill what remains of the limit. Any uncaught exception
        /// becomes an UNDERLYING failure.
        /// </summary>
        protected override UCClient.dbResult find(UCClient.dbPacket vars)
        {
            try
            {
                dbPacket dbpResults = null;
                // MaxRows defaults to 1 and is capped at 200; a non-numeric value throws into the
                // outer catch.
                int iLimit = int.Parse(vars.get_Value("MaxRows", 1).ToString());
                if (iLimit > 200)
                {
                    iLimit = 200;
                }
                int iGot = 0;

                // Lower-cased so the in-memory comparisons in getContactIfMatchAddress and isMatch
                // are not affected by the case of the input.
                string who = vars.get_Value("Who", null).ToString().ToLower();
                string where = vars.get_Value("Where", null).ToString().ToLower();
                string what = vars.get_Value("What", null).ToString().ToLower();
                string tel = "";
                string teli = vars.get_Value("Telephone", "").ToString();
                for (int i = 0; i < teli.Length; i++)
                {
                    if (teli[i] >= '0' && teli[i] <= '9')
                    {
                        tel += teli[i];
                    }
                }
                if (tel != "")
                {
                    // A leading 0 is dropped from numbers longer than four digits. "020 1234 5678"
                    // gives "02012345678" and then "2012345678", so it can match a number stored
                    // with a country code, such as "44" + "20" + "12345678".
                    if (tel.Length > 4 && tel[0] == '0')
                    {
                        tel = tel.Substring(1);
                    }

                    // Puts '%' before every digit and one at the end. "2012" becomes "%2%0%1%2%",
                    // which LIKE reads as those digits in order with anything between them.
                    string wild = "";
                    foreach (char c in tel)
                    {
                        wild = wild + '%' + c;
                    }
                    tel = wild + '%';
                }

                // Doubles single quotes because these values are placed inside quoted SQL string
                // literals in the filters below.
                who = who.Replace("'", "''");
                where = where.Replace("'", "''");
                what = what.Replace("'", "''");

                // A telephone number takes priority: companies and persons are then searched only
                // by phone, while the lead search below still gets every criterion.
                if (tel != "")
                {
                    findTelOnly(tel, iLimit, ref iGot, ref dbpResults);
                }
                else
                {
                    // An address alone is rejected because the id queries below can only filter by
                    // name and email; addresses are checked afterwards, one loaded record at a
                    // time.
                    if (where != "" && who == "" && what == "")
                    {
                        return new UCClient.dbResult("FAILURE", "MISSINGPARAMETER", "Search by where only is not supported. Please be more specific");
                    }
                    else
                    {
                        // Walks the entity types enabled under Entities in the configuration.
                        // Names other than Companies and Persons build no filter and are skipped
                        // here; leads are handled after this loop.
                        foreach (dbPacket dbp in m_config.get_SubPacket("Entities", true).SubPackets)
                        {
                            try
                            {
                                string sFilter = "";
                                string sEntity = "";
                                switch (dbp.Name)
                                {
                                    case "Companies":
                                        sEntity = "company";
                                        if (who != "")
                                        {
                                            sFilter += "(comp_name LIKE '%" + who + "%') AND ";
                                        }
                                        if (what != "")
                                        {
                                            sFilter += "(comp_emailaddress LIKE '%" + what + "%') AND ";
                                        }
                                        break;
                                    case "Persons":
                                        sEntity = "person";
                                        if (who != "")
                                        {
                                            sFilter += "((COALESCE(pers_firstname,'')+COALESCE(pers_middlename,'')+COALESCE(pers_lastname,'')) LIKE '%" + who.Replace(' ', '%') + "%') AND ";
                                        }
                                        if (what != "")
                                        {
                                            sFilter += "(pers_emailaddress LIKE '%" + what + "%') AND ";
                                        }
                                        break;
                                }
                                queryidnodateresult ires = null;
                                if (sFilter != "")
                                {
                                    // Removes the trailing " AND ", leaving the conditions joined
                                    // by AND.
                                    sFilter = sFilter.Substring(0, sFilter.Length - 5);
                                    AddLogRow(string.Format("Querying {0} id: {1}", dbp, sFilter), true);
                                    // queryidnodate returns only ids. Each id is then loaded in
                                    // full by getContactIfMatchAddress, which also applies the
                                    // address text, because the address is not part of this SQL
                                    // filter.
                                    ires = service.queryidnodate(sFilter, sEntity, false);
                                }

                                if (ires != null && ires.records != null)
                                {
                                    foreach (SageCRM.aisid aisid in ires.records)
                                    {
                                        // A failure on one id is logged and skipped, and a failure
                                        // on a whole entity type is logged by the outer handler,
                                        // so one bad record or type does not end the search.
                                        try
                                        {
                                            dbPacket dbpCon = getContactIfMatchAddress(aisid, sEntity, where);
                                            if (dbpCon == null)
                                            {
                                                continue;
                                            }

                                            if (dbpResults == null)
                                            {
                                                dbpResults = new dbPacket("Entities", "");
                                            }
                                            dbpResults.SubPackets.Add(dbpCon);
                                            iGot++;
                                            if (iGot >= iLimit) { break; }
                                        }
                                        catch (Exception e)
                                        {
                                            AddLogRow("Exception while testing AB search result: " + e.Message);
                                        }

                                    }
                                    // Leaves the entity loop once the shared limit is reached.
                                    if (iGot >= iLimit) { break; }
                                }
                            }
                            catch (Exception e)
                            {
                                AddLogRow("Exception while searching for AB: " + e.Message);
                            }
                        }
                    }
                }

                // Leads are searched last, with whatever remains of the limit.
                if (m_config.HasSubPacket(@"Entities\Leads"))
                {
                    findLeads(tel, who, where, what, iLimit, ref iGot, ref dbpResults);
                }

                // Still null only when no step added a contact.
                if (dbpResults == null)
                {
                    return new UCClient.dbResult("FAILURE", "DATAERROR", "No results");
                }
                else
                {
                    // The Entities list is wrapped in an outer "packet" before it is returned.
                    dbPacket p = new dbPacket("packet", "");
                    p.SubPackets.Add(dbpResults);
                    return new UCClient.dbResult("SUCCESS", p);
                }
            }
            catch (Exception e)
            {
                AddLogRow("Exception searching: " + e.Message);
                return new UCClient.dbResult("FAILURE", "UNDERLYING", e.Message);
            }
        }

        /// <summary>
        /// Must run before cacheRecord. It clones the configured entities so cacheRecord can remove
        /// subpackets without changing m_config, and resets the paging cursor so a new pass starts
        /// with the first entity.
        /// </summary>
        protected override void cacheStart()
        {
            cacheEntities = m_config.get_SubPacket("entities", false).Clone("");
            cacheEntity = null;
            cacheRecs = null;
            cacheIndex = 0;
        }

        /// <summary>
        /// Logs off only when a session exists. The finally block clears the session id and
        /// disposes the proxy even when logoff throws, and the exception still reaches the caller.
        /// With no session, the proxy is left as it is.
        /// </summary>
        protected override void unload()
        {
            if (sessionId != "")
            {
                try
                {
                    service.logoff(sessionId);
                }
                finally
                {
                    sessionId = "";
                    service.Dispose();
                    service = null;
                }
            }
        }

        /// <summary>
        /// Parses an id of the form "X:n", maps the prefix letter to an entity name, loads that
        /// record and maps it with the fuller cache mapping. An unknown prefix is passed to
        /// queryentity unchanged.
        /// </summary>
        protected override UCClient.dbPacket getContactData(string id)
        {
            // An id without ':' makes Substring throw here, and a non-numeric record part makes
            // int.Parse throw; both happen before the try, so they reach the caller without being
            // logged.
            string sType = id.Substring(0, id.IndexOf(":"));
            int nId = int.Parse(id.Substring(id.IndexOf(":") + 1));
            switch (sType)
            {
                case "C":
                    sType = "Company";
                    break;
                case "P":
                    sType = "Person";
                    break;
                case "L":
                    sType = "Lead";
                    break;
            }

            try
            {
                AddLogRow(string.Format("Querying {0} {1} data", sType, nId), true);
                queryentityresult res = service.queryentity(nId, sType);
                if (res.records != null)
                {
                    return getContactForCache(sType, res.records);
                }
                else
                {
                    // null means the record does not exist or returned no data.
                    return null;
                }
            }
            catch (Exception e)
            {
                AddLogRow("Cannot get contact data: " + e.Message);
                // Query failures are logged and then rethrown to the caller.
                throw e;
            }
        }

        /// <summary>
        /// Nothing to release: the cache cursor stays as it is until the next cacheStart resets it.
        /// </summary>
        protected override void cacheStop()
        {
        }
    }
}
