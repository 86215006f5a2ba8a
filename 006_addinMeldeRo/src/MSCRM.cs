/*
 * Connects a contact-lookup host to a CRM server. load reads the configuration and picks one of
 * three back ends: a CRM 3 SOAP service, a CRM 4 SOAP service reached on premises or online
 * through the discovery service, or, for 2011, a helper process reached over IPC remoting that
 * almost every later call is handed to. The crmVersion field set by load steers every later call,
 * so load must succeed before find, getContactData, the cache calls or the actions run. Search
 * builds one OR filter per criterion group and ANDs the groups. Caching walks the configured
 * entity types page by page across repeated cacheRecord calls between cacheStart and cacheStop.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Net;
using System.Threading;
using System.Web.Services.Protocols;
using System.Windows.Forms;
using System.Xml;
using addinMeldeRo.CRM3SDK;
using addinMeldeRo.CRM4Disco;
using addinMeldeRo.CRM4SDK;
using Microsoft.Crm.Passport.Sample;
using UCClient;

namespace addinMeldeRo
{

    /// <summary>
    /// Addin built on ContactsBase that overrides the base hooks and keeps its connection state in
    /// instance fields, so each instance serves the one CRM connection described by its m_config.
    /// </summary>
    public class MSCRM : ContactsBase
    {
        /// <summary>
        /// Lists the four record groups the addin handles; the cache and search code match the same
        /// groups as lowercase strings taken from the configuration.
        /// </summary>
        internal enum Entities
        {
            Accounts,
            Contacts,
            Leads,
            Users
        }

        /// <summary>
        /// Configuration page control. getProperty creates it on first request and returns the same
        /// instance on every later one.
        /// </summary>
        cfgMSCRM pageMSCRM;

        // Private variables
        int crmVersion = 3;

        /// <summary>
        /// Organization version string from discovery, filled by the CRM 4 paths of load and by
        /// discoverServiceInfo. browseTo parses it with System.Version, and it stays empty on the
        /// CRM 3 path.
        /// </summary>
        string orgVersion = string.Empty;

        /// <summary>
        /// Base address of the CRM 4 web application. browseTo puts it in front of every relative
        /// page path, so load must have set it before any CRM 4 action opens a page.
        /// </summary>
        string WebAppUrl = string.Empty;

        /// <summary>
        /// Backing value for m_configurationControls, built on first read and reused afterwards.
        /// </summary>
        dbPacket _configControls;

        /// <summary>
        /// Working copy of the configured entities list for the current cache pass. cacheRecord
        /// removes its first child each time it moves to a new entity type, and an empty list ends
        /// the pass.
        /// </summary>
        dbPacket cacheEntities;

        /// <summary>
        /// Current page of CRM 3 records that cacheRecord is handing out. Null means no page is
        /// loaded yet, the entity ran out of pages, or the last request failed.
        /// </summary>
        CRM3SDK.BusinessEntityCollection cacheRecs3;

        /// <summary>
        /// Current page of CRM 4 records for cacheRecord, with the same meaning of null as the CRM
        /// 3 page.
        /// </summary>
        CRM4SDK.BusinessEntityCollection cacheRecs4;

        /// <summary>
        /// Position of the next record to return within the current page. It is reset to 0 when a
        /// page is fetched and incremented before a record is returned, so the record returned is
        /// the one at cacheIndex - 1.
        /// </summary>
        int cacheIndex;

        /// <summary>
        /// Schema name of the entity type being cached, such as contact or systemuser. It is passed
        /// to the record builders so they cast each record to the right type.
        /// </summary>
        string cacheEntity;

        /// <summary>
        /// CRM 3 service proxy, created and tested in load and then used by search, single-record
        /// retrieval, caching and browseTo while crmVersion is 3.
        /// </summary>
        CRM3SDK.CrmService svc3;

        /// <summary>
        /// CRM 4 service proxy, created and tested in load and then used by search, retrieval and
        /// caching while crmVersion is 4.
        /// </summary>
        CRM4SDK.CrmService svc4;

        /// <summary>
        /// Remoting proxy to the object served by the helper process. While crmVersion is 2011,
        /// getPicture, the cache calls, find, getContactData, the actions and unload hand their
        /// work to it.
        /// </summary>
        Galrelin.Base.Addin remote;

        // Addin things
        protected override System.Drawing.Image getPicture(string type, string state)
        {
            // Only the 2011 path supplies pictures, by asking the helper process with the same
            // type and state. For CRM 3 and 4 the host receives null.
            if (this.crmVersion == 2011)
            {
                return this.remote.getPicture(type, state);
            }

            return null;
        }

        /// <summary>
        /// 16-pixel icon from the embedded resources. It is converted to a new Bitmap on every
        /// read, so callers do not share one image object.
        /// </summary>
        protected override System.Drawing.Image icon16
        {
            get { return global::addinMeldeRo.Properties.Resources.Dynamics16.ToBitmap(); }
        }

        /// <summary>
        /// 32-pixel icon, converted from the embedded resource on every read like the 16-pixel one.
        /// </summary>
        protected override System.Drawing.Image icon32
        {
            get { return global::addinMeldeRo.Properties.Resources.Dynamics32.ToBitmap(); }
        }

        /// <summary>
        /// Display name the host shows for this addin.
        /// </summary>
        protected override string name
        {
            get { return "Microsoft Dynamics CRM"; }
        }

        /// <summary>
        /// Describes the configuration pages to the host. The Id cfgMSCRM in this packet is the
        /// same key getProperty answers with the page control, so the two strings must stay in
        /// step.
        /// </summary>
        protected override UCClient.dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    // Built lazily from a fixed XML string and stored, so every later read returns
                    // the same packet object.
                    _configControls = new UCClient.dbPacket(UCClient.XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgMSCRM</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        /// <summary>
        /// Answers host property requests by name, ignoring case. cfgmscrm yields the configuration
        /// page control, capabilities declares cache support, and any other name returns null.
        /// </summary>
        protected override object getProperty(string prop)
        {
            // ToLower makes the keys case-insensitive. A null prop throws here before any case is
            // tested.
            switch (prop.ToLower())
            {
                case "cfgmscrm":
                    // Creating the page only once lets the host keep working with the same control
                    // across requests.
                    if (pageMSCRM == null)
                        pageMSCRM = new cfgMSCRM();
                    return pageMSCRM;
                case "capabilities":
                    // Declares cache support to the host, matching the cacheStart, cacheRecord and
                    // cacheStop overrides below.
                    return new UCClient.dbPacket("Capabilities", "Cache=Yes");
            }
            return null;
        }

        /// <summary>
        /// Shows the configuration dialog on the current settings. cfg is replaced only when the
        /// user confirms with OK, so Cancel or closing the dialog leaves the caller's packet as it
        /// was.
        /// </summary>
        protected override DialogResult configure(ref dbPacket cfg)
        {
            frmCfgMSCRM cfg2 = new frmCfgMSCRM();
            // The dialog starts from the caller's settings packet, so it opens with the current
            // values.
            cfg2.Config = cfg;

            DialogResult ret = cfg2.ShowDialog();
            if (ret == DialogResult.OK)
            {
                // Through ref, the caller's variable receives the dialog's edited packet only on
                // OK.
                cfg = cfg2.Config;
            }

            return ret;
        }

        /// <summary>
        /// Builds a CRM service address from a server name. A value already ending in .asmx is
        /// returned as given. Otherwise https is assumed when no scheme is present, a trailing
        /// slash is added, and the 2006 service path is used when org is empty, the 2007 path in
        /// any other case.
        /// </summary>
        private string getServerUrl(string server, string org)
        {
            string url = server;
            // A complete service address is taken as given, with no scheme or path added.
            if (url.EndsWith(".asmx"))
            {
                return url;
            }
            // This scheme test is case-sensitive, unlike the one in load, which ignores case.
            if (!url.StartsWith("https://") && !url.StartsWith("http://"))
            {
                url = "https://" + url;
            }
            if (!url.EndsWith("/"))
            {
                url = url + "/";
            }
            // Only an exact empty string selects the 2006 path; a null org takes the 2007 branch.
            if (org == "")
            {
                url = url + "MSCRMServices/2006/CrmService.asmx";
            }
            else
            {
                url = url + "MSCRMServices/2007/CrmService.asmx";
            }
            return url;
        }

        /// <summary>
        /// Maps a friendly organization name to its internal name for CRM Online. It asks the
        /// location's discovery service for all organizations visible to the Passport ticket and
        /// returns the first whose friendly name matches, ignoring case. If none matches it logs
        /// that and returns an empty string. load calls it after getToken and passes that token.
        /// </summary>
        private string getOrgName(string friendly, string token, string loc)
        {
            CrmDiscoveryService dsvc = new CrmDiscoveryService();
            // The discovery host is the location host with a dev. prefix. getToken and load build
            // the same address for their own discovery calls.
            dsvc.Url = "https://dev." + loc + "/MSCRMServices/2007/Passport/CrmDiscoveryService.asmx";

            RetrieveOrganizationsRequest req = new RetrieveOrganizationsRequest();
            // The Passport ticket from getToken is what authorizes the organization list.
            req.PassportTicket = token;

            AddLogRow("Retrieving organizations from: " + dsvc.Url, true);
            // Execute returns the base response type, so the cast must match the request kind. A
            // SOAP fault here reaches load's catch blocks, which log it and rethrow.
            RetrieveOrganizationsResponse res = (RetrieveOrganizationsResponse)dsvc.Execute(req);
            foreach (OrganizationDetail org in res.OrganizationDetails)
            {
                // Both sides are lowered before comparing, so the match ignores case.
                if (friendly.ToLower() == org.FriendlyName.ToLower())
                {
                    // The internal name, not the friendly one, is what the later organization and
                    // ticket requests in load need.
                    return org.OrganizationName;
                }
            }
            AddLogRow("No organizations matched " + friendly, true);
            // load does not stop on this empty result; it passes it on as the organization name of
            // its next discovery request.
            return "";
        }

        /// <summary>
        /// Obtains a Passport ticket for CRM Online in two steps. It fetches the logon policy from
        /// the location's discovery service, then passes user, password, location and that policy
        /// to LogonManager for the Production environment. load passes the returned string to
        /// getOrgName and to the organization and CRM ticket requests.
        /// </summary>
        private string getToken(string user, string pass, string loc)
        {
            CrmDiscoveryService dsvc = new CrmDiscoveryService();
            dsvc.Url = "https://dev." + loc + "/MSCRMServices/2007/Passport/CrmDiscoveryService.asmx";
            AddLogRow("Retrieving policy from: " + dsvc.Url, true);
            RetrievePolicyRequest req = new RetrievePolicyRequest();
            // The policy has to be fetched first because LogonManager.Logon takes it as an
            // argument.
            RetrievePolicyResponse res = (RetrievePolicyResponse)dsvc.Execute(req);

            LogonManager mgr = new LogonManager();
            AddLogRow("Logging on to Production", true);
            // The ticket string returned here is the only credential the online path of load uses
            // afterwards.
            return mgr.Logon(user, pass, loc, res.Policy, "Production");
        }

        /// <summary>
        /// Maps the configured region name to a CRM Online host, ignoring case. europe and emea
        /// share one host, asia-pacific and apac share another, and americas or any unrecognised
        /// name gets the first host. A null location throws at ToLower.
        /// </summary>
        private string getLocationServer(string location)
        {
            switch (location.ToLower())
            {
                case "americas":
                    return "crm.dynamics.com";
                case "europe":
                case "emea":
                    return "crm4.dynamics.com";
                case "asia-pacific":
                case "apac":
                    return "crm5.dynamics.com";
            }
            // Any region not listed above falls back to the same host as americas.
            return "crm.dynamics.com";
        }

        /// <summary>
        /// Reads the configuration and connects. An empty Organization selects CRM 3, Use2011 set
        /// to 1 selects the helper process, and anything else selects CRM 4: online when Server is
        /// empty, on premises otherwise. Each direct path ends with a WhoAmI request, so a bad
        /// address or credential fails here rather than at the first search. Any exception is
        /// logged in full and as a short message, then rethrown to the host.
        /// </summary>
        protected override void load()
        {
            try
            {
                // Each branch fills url, and it is then assigned to the service proxy.
                string url = "";
                // Organization is tested first, so a configuration with no organization goes to
                // CRM 3 even if Use2011 is set.
                if (m_config.get_Value("Organization", "").ToString() == "")
                {
                    AddLogRow("Organization is blank, configuring MSCRM3", true);
                    // This is CRM 3
                    this.crmVersion = 3;
                    // A Server value ending in .asmx is used as the complete service address.
                    if (m_config.get_Value("Server", "").ToString().EndsWith(".asmx"))
                    {
                        AddLogRow("Server is service URL", true);
                        url = m_config.get_Value("Server", "").ToString();
                    }
                    else
                    {
                        // Here the scheme test ignores case. A value that already has a scheme is
                        // kept, and the HTTPS flag is not consulted.
                        if (m_config.get_Value("Server", "").ToString().StartsWith("http://", StringComparison.InvariantCultureIgnoreCase) 
                            || m_config.get_Value("Server", "").ToString().StartsWith("https://", StringComparison.InvariantCultureIgnoreCase))
                        {
                            url = m_config.get_Value("Server", "").ToString();
                        }
                        // Need to build the service URL up
                        else if (Convert.ToBoolean(m_config.get_Value("HTTPS", false)))
                        {
                            // Without a scheme, the HTTPS flag picks one. Convert.ToBoolean
                            // accepts a boolean or text such as True, and the default false gives
                            // http.
                            url = "https://" + m_config.get_Value("Server", "").ToString();
                        }
                        else
                        {
                            url = "http://" + m_config.get_Value("Server", "").ToString();
                        }

                        // Exactly one slash is kept before the service path, so a bare host name
                        // ends up as scheme, host, slash and the 2006 service path.
                        if (!url.EndsWith("/"))
                        {
                            url = url + "/";
                        }
                        url = url + "MSCRMServices/2006/CrmService.asmx";
                        // The log shows the final service address, which helps when a built
                        // address is not the intended one.
                        AddLogRow("Built service URL: " + url, true);
                    }

                    // Build the credentials
                    ICredentials creds;
                    // Integrated authentication uses the Windows identity of the running process;
                    // any other type builds explicit network credentials.
                    if (m_config.get_Value("AuthenticationType", "").ToString() == "Integrated")
                    {
                        creds = CredentialCache.DefaultCredentials;
                    }
                    else
                    {
                        // Helper.DecryptAES is first applied to the stored EncryptedPassword with
                        // the MSCRM argument. An empty result falls back to the plain Password
                        // setting.
                        string pass = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "MSCRM");
                        if (pass == "")
                        {
                            pass = m_config.get_Value("Password", "").ToString();
                        }
                        // User name, password and Domain are passed as stored; an empty Domain
                        // leaves the domain blank.
                        creds = new NetworkCredential(m_config.get_Value("Username", "").ToString(), pass, m_config.get_Value("Domain", "").ToString());
                    }

                    // The proxy is stored in svc3 before the test call, so search, retrieval,
                    // caching and browseTo all use this configured instance.
                    this.svc3 = new CRM3SDK.CrmService();
                    svc3.Url = url;
                    svc3.Credentials = creds;

                    AddLogRow(string.Format("Testing MSCRM3 details: Url = {0}, Credentials.Username = {1}", svc3.Url, ((NetworkCredential)svc3.Credentials).UserName), true);
                    CRM3SDK.WhoAmIRequest wreq = new CRM3SDK.WhoAmIRequest();
                    // WhoAmI only proves that the address and credentials work; its response is
                    // not used. A failure throws into the catch blocks below, so load fails as a
                    // whole.
                    CRM3SDK.WhoAmIResponse wres = (CRM3SDK.WhoAmIResponse)svc3.Execute(wreq);
                }
                else if (m_config.get_Value("Use2011", "0").ToString() == "1")
                {
                    AddLogRow("Configuring MSCRM2011", true);
                    // From here on every overridden call that checks for 2011 hands its work to
                    // the helper process.
                    this.crmVersion = 2011;
                    // The helper process must be started and reachable before it can receive the
                    // configuration.
                    this.remote = getRemoteAddin();
                    // The helper receives the same configuration packet before its load is called,
                    // so both sides read the same settings.
                    remote.initialize(m_config);
                    remote.load();
                }
                else
                {
                    AddLogRow("Configuring MSCRM4", true);
                    // This is CRM 4
                    this.crmVersion = 4;

                    // Authenticate
                    CrmDiscoveryService dsvc = new CrmDiscoveryService();

                    // The online and on-premises branches fill the organization request and the
                    // authentication token differently, and the code after them uses both
                    // together.
                    RetrieveOrganizationRequest orgReq = new RetrieveOrganizationRequest();
                    CRM4SDK.CrmAuthenticationToken auth = new CRM4SDK.CrmAuthenticationToken();
                    // Credentials stay null on the online path and on the SPLA path, so svc4 then
                    // authenticates only through the token.
                    ICredentials creds = null;

                    // An empty Server setting selects CRM Online.
                    if (m_config.get_Value("Server", null).ToString() == "")
                    {
                        AddLogRow("Configuring for CRM Online", true);
                        // Configuring for CRM online
                        string loc = getLocationServer(m_config.get_Value("Location", null).ToString());
                        AddLogRow("Using location server: " + loc, true);
                        // Same decrypt-then-fall-back rule as for on-premises passwords, using the
                        // Live argument, the EncryptedLivePwd setting and the LivePwd fallback.
                        string pass = Helper.DecryptAES(m_config.get_Value("EncryptedLivePwd", "").ToString(), "Live");
                        if (pass == "")
                        {
                            pass = m_config.get_Value("LivePwd", "").ToString();
                        }
                        // Online sign-in runs in a fixed order: a ticket from getToken, then the
                        // internal organization name from getOrgName, then the organization
                        // details, then a CRM ticket. Each later step needs the token from the
                        // first.
                        string token = getToken(m_config.get_Value("LiveID", null).ToString(), pass, loc);
                        AddLogRow("Retrieved CRM Online ticket", true);
                        string org = getOrgName(m_config.get_Value("Organization", null).ToString(), token, loc);
                        AddLogRow("Retrieved organization name: " + org, true);
                        // The organization request needs the internal name found above, together
                        // with the same Passport ticket.
                        orgReq.OrganizationName = org;
                        orgReq.PassportTicket = token;

                        // Uses the same discovery host that getToken and getOrgName used.
                        dsvc.Url = "https://dev." + loc + "/MSCRMServices/2007/Passport/CrmDiscoveryService.asmx";
                        AddLogRow("Retrieving organization from: " + dsvc.Url, true);
                        // A fault here, for example for an unknown organization name, reaches the
                        // catch blocks and fails load.
                        RetrieveOrganizationResponse orgRes = (RetrieveOrganizationResponse)dsvc.Execute(orgReq);
                        // The organization detail gives both the SOAP service address for svc4 and
                        // the web application address that browseTo later puts in front of page
                        // paths.
                        url = orgRes.OrganizationDetail.CrmServiceUrl;
                        AddLogRow("Retrieved service url: " + url, true);
                        WebAppUrl = orgRes.OrganizationDetail.WebApplicationUrl;
                        AddLogRow("Retrieved web app url: " + WebAppUrl, true);

                        // The CRM ticket is requested for the internal organization name returned
                        // by discovery, not the friendly name from the configuration.
                        RetrieveCrmTicketRequest ticketRequest = new RetrieveCrmTicketRequest();
                        ticketRequest.OrganizationName = orgRes.OrganizationDetail.OrganizationName;
                        ticketRequest.PassportTicket = token;
                        AddLogRow("Retrieving ticket from: " + dsvc.Url, true);
                        RetrieveCrmTicketResponse ticketResponse = (RetrieveCrmTicketResponse)dsvc.Execute(ticketRequest);

                        // The token carries the CRM ticket and the internal organization name with
                        // authentication type 1. No Windows credentials are set on this path.
                        auth.AuthenticationType = 1;
                        auth.CrmTicket = ticketResponse.CrmTicket;
                        auth.OrganizationName = orgRes.OrganizationDetail.OrganizationName;
                        // Stored so that browseTo can compare it with its fixed version value.
                        this.orgVersion = orgRes.OrganizationDetail.OrganizationVersion;
                        AddLogRow("Created token using retrieved CRM ticket", true);
                    }
                    else
                    {
                        // Configuring for CRM onpremise
                        string serverUrl = "";
                        // Declared alongside the other locals; discoverServiceInfo returns the
                        // internal organization name through serverUrl instead.
                        string org = "";
                        // Same decrypt-then-fall-back rule as on the CRM 3 path, using
                        // EncryptedPassword and then Password.
                        string pass = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "MSCRM");
                        string ticket = "";

                        if (pass == "")
                        {
                            pass = m_config.get_Value("Password", "").ToString();
                        }
                        // A missing AuthenticationType defaults to SPLA here and the comparison
                        // ignores case; every other type takes the on-premises branch.
                        if (m_config.get_Value("AuthenticationType", "SPLA").ToString().ToUpper() == "SPLA")
                        {
                            AddLogRow("Using IFD", true);
                            // discoverServiceInfo fills the service address, internal organization
                            // name, ticket and web address in one pass. For SPLA it also requests
                            // the ticket.
                            discoverServiceInfo(m_config.get_Value("Server", null).ToString(), m_config.get_Value("Organization", null).ToString(), m_config.get_Value("Username", null).ToString(), pass, m_config.get_Value("Domain", null).ToString(), out url, out serverUrl, out ticket, out WebAppUrl);

                            // Authentication type 2 carries the SPLA ticket. No Windows
                            // credentials are set, so the service call depends on the ticket
                            // alone.
                            auth.AuthenticationType = 2;
                            auth.CrmTicket = ticket;
                        }
                        else
                        {
                            AddLogRow("Using on-premise", true);
                            // Same discovery call; for types other than SPLA it returns an empty
                            // ticket.
                            discoverServiceInfo(m_config.get_Value("Server", null).ToString(), m_config.get_Value("Organization", null).ToString(), m_config.get_Value("Username", null).ToString(), pass, m_config.get_Value("Domain", null).ToString(), out url, out serverUrl, out ticket, out WebAppUrl);
                            // An empty Username falls back to the process's Windows identity, as
                            // the discovery call did in the same case.
                            if (m_config.get_Value("Username", null).ToString() == "")
                            {
                                creds = CredentialCache.DefaultCredentials;
                                AddLogRow("Using default credentials", true);
                            }
                            else
                            {
                                // Explicit credentials reuse the password resolved above and the
                                // configured Domain.
                                creds = new NetworkCredential(m_config.get_Value("Username", null).ToString(), pass, m_config.get_Value("Domain", null).ToString());
                                AddLogRow("Using network credentials", true);
                            }
                            // Type 0 carries no ticket; authentication then comes from the Windows
                            // credentials set on svc4 below.
                            auth.AuthenticationType = 0;
                        }
                        // Both on-premises branches put the internal organization name from
                        // discovery into the token.
                        auth.OrganizationName = serverUrl;
                    }

                    // svc4 is set up the same way for every CRM 4 branch: the service address from
                    // discovery, the token, and credentials only when a branch set them.
                    this.svc4 = new CRM4SDK.CrmService();
                    svc4.Url = url;
                    svc4.CrmAuthenticationTokenValue = auth;
                    // Without this check a null would replace whatever credentials the proxy
                    // starts with on the online and SPLA paths.
                    if (creds != null)
                    {
                        svc4.Credentials = creds;
                    }

                    // The log shows only whether a ticket is present, never the ticket text, and
                    // the user name only when credentials were set.
                    AddLogRow(string.Format("Testing MSCRM4 details: Url = {0}, CrmAuthenticationValue = {1}, Credentials.Username = {2}", svc4.Url, svc4.CrmAuthenticationTokenValue != null ? (string.IsNullOrEmpty(svc4.CrmAuthenticationTokenValue.CrmTicket) ? "no ticket" : "ticket set") : "null", svc4.Credentials != null ? ((NetworkCredential)svc4.Credentials).UserName : "null"), true);
                    CRM4SDK.WhoAmIRequest wreq = new CRM4SDK.WhoAmIRequest();
                    // Same connectivity test as on the CRM 3 path; its response is not used.
                    CRM4SDK.WhoAmIResponse wres = (CRM4SDK.WhoAmIResponse)svc4.Execute(wreq);
                }
            }
            catch (SoapException e)
            {
                // The full exception text is logged first, then a short line with the SOAP detail
                // XML.
                AddLogRow("Soap exception: " + e.ToString(), true);
                AddLogRow("Load failed. SOAP exception: " + e.Detail.OuterXml);
                // The exception is passed on to the host after logging, so a failed load is still
                // reported as a failure.
                throw e;
            }
            catch (System.Exception e)
            {
                // Non-SOAP failures, such as network or casting errors, are logged in full and
                // then as their message alone.
                AddLogRow("Exception: " + e.ToString(), true);
                AddLogRow("Load failed. Exception: " + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Starts Galrelin.exe from this assembly's folder with a unique channel name and returns a
        /// remoting proxy to the Addin object it serves. The proxy only works once the server side
        /// is listening, so the method keeps calling nop until one call succeeds. It gives up only
        /// if the process has exited.
        /// </summary>
        private Galrelin.Base.Addin getRemoteAddin()
        {
            // A new GUID in N format (32 hex digits, no dashes) makes the channel name and IPC
            // port unique to this call, so two addin instances do not connect to each other's
            // helper.
            string guid = Guid.NewGuid().ToString("N");
            // The channel name is the GUID followed by a space and MSCRM.
            string strChannelName = string.Format("{0} MSCRM", guid);
            string uriServer = "Galrelin.MSCRM.Addin";

            // The child receives the channel name as its only argument, and the URL below is built
            // from the same GUID, so both sides must agree on the port naming.
            Process p = System.Diagnostics.Process.Start(Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "Galrelin.exe"), strChannelName);
            // Waits up to one second for the helper to become idle; the retry loop below covers
            // the case where the channel is still not up.
            p.WaitForInputIdle(1000);

            // The URL names the IPC port UC.Galrelin.<guid> and the object URI
            // Galrelin.MSCRM.Addin.
            string strURL = string.Format("ipc://UC.Galrelin.{0}/{1}", guid, uriServer);
            // Activator.GetObject only creates the proxy; no connection is made until the first
            // call through it.
            Galrelin.Base.Addin obj = (Galrelin.Base.Addin)Activator.GetObject(typeof(Galrelin.Base.Addin), strURL);

            bool ready = false;
            // Any exception from nop counts as the server not being ready yet. The loop retries
            // about every millisecond for as long as the helper process is alive.
            while (!ready)
            {
                try
                {
                    obj.nop();
                    ready = true;
                }
                catch
                {
                    // If the helper has exited, the current exception is rethrown, so load fails
                    // instead of waiting forever.
                    if (p.HasExited)
                    {
                        throw;
                    }
                    ready = false;
                    // A short sleep between attempts gives the helper time to open its channel.
                    System.Threading.Thread.Sleep(1);
                }
            }

            return obj;
        }

        /// <summary>
        /// Queries the on-premises discovery service for every organization the user can see and
        /// picks the one whose friendly name matches orgfriendly, ignoring case. It returns that
        /// organization's service address, internal name and web address through out parameters,
        /// and for SPLA also a CRM ticket. All outputs are empty when nothing matches. As a side
        /// effect it sets orgVersion.
        /// </summary>
        private void discoverServiceInfo(string server, string orgfriendly, string user, string pass, string domain, out string url, out string org, out string ticket, out string weburl)
        {
            // A trailing slash is added so the discovery path can be appended directly.
            if (!server.EndsWith("/"))
            {
                server += "/";
            }

            // The out parameters get empty values up front so they are set even when no
            // organization matches; ticket is set just before the loop.
            url = "";
            org = "";
            weburl = "";
            CrmDiscoveryService dsvc = new CrmDiscoveryService();
            // AD and Integrated use the AD discovery endpoint; every other type, SPLA included,
            // uses the SPLA endpoint. This comparison is case-sensitive, unlike the SPLA test in
            // load.
            if (m_config.get_Value("AuthenticationType", null).ToString() == "AD" || m_config.get_Value("AuthenticationType", null).ToString() == "Integrated")
            {
                dsvc.Url = server + "MSCRMServices/2007/AD/CrmDiscoveryService.asmx";
            }
            else
            {
                dsvc.Url = server + "MSCRMServices/2007/SPLA/CrmDiscoveryService.asmx";
            }

            RetrieveOrganizationsRequest oreq = new RetrieveOrganizationsRequest();
            // With a user name, the credentials go both in the request body as UserId and Password
            // and as HTTP network credentials.
            if (user != "")
            {
                dsvc.UseDefaultCredentials = false;
                oreq.UserId = user;
                if (domain != "")
                {
                    oreq.UserId = domain + @"\" + oreq.UserId;
                }
                oreq.Password = pass;
                // The same user, password and domain also authenticate the HTTP connection to the
                // discovery service.
                dsvc.Credentials = new NetworkCredential(user, pass, domain);
                AddLogRow("Discovery service is using custom credentials", true);
            }
            else
            {
                AddLogRow("Discovery service is using default credentials", true);
                // Without a user name, the discovery call authenticates as the running process's
                // Windows identity.
                dsvc.UseDefaultCredentials = true;
            }

            AddLogRow("Retrieving organizations from: " + dsvc.Url, true);
            // A fault here reaches load's catch blocks, so load fails.
            RetrieveOrganizationsResponse ores = (RetrieveOrganizationsResponse)dsvc.Execute(oreq);
            ticket = "";
            foreach (OrganizationDetail orgd in ores.OrganizationDetails)
            {
                // The first organization whose friendly name matches is used, and the break below
                // ends the search.
                if (orgd.FriendlyName.Equals(orgfriendly, StringComparison.CurrentCultureIgnoreCase))
                {
                    url = orgd.CrmServiceUrl;
                    org = orgd.OrganizationName;
                    weburl = orgd.WebApplicationUrl;
                    // Recorded for browseTo, which compares it with a fixed version to choose how
                    // to open pages.
                    this.orgVersion = orgd.OrganizationVersion;
                    // Strip off the /loader.aspx
                    if (weburl.EndsWith("/loader.aspx", StringComparison.CurrentCultureIgnoreCase))
                    {
                        // Cuts at the last slash, so an address ending in /loader.aspx keeps
                        // everything before it. browseTo then appends page paths that begin with a
                        // slash.
                        weburl = weburl.Remove(weburl.LastIndexOf("/"));
                    }
                    // Only SPLA fetches a ticket here, and this test is exact and case-sensitive.
                    if (m_config.get_Value("AuthenticationType", null).ToString() == "SPLA")
                    {
                        AddLogRow("Retrieving SPLA ticket...", true);
                        RetrieveCrmTicketRequest treq = new RetrieveCrmTicketRequest();
                        treq.OrganizationName = orgd.OrganizationName;
                        // Unlike the organizations request, the ticket request always builds the
                        // user id as domain, backslash and user.
                        treq.UserId = domain + @"\" + user;
                        treq.Password = pass;
                        RetrieveCrmTicketResponse tres = (RetrieveCrmTicketResponse)dsvc.Execute(treq);
                        // The ticket goes back to load, which puts it into the CRM 4
                        // authentication token.
                        ticket = tres.CrmTicket;
                    }
                    break;
                }
            }
            // The log reports only whether a ticket was retrieved, not its value.
            AddLogRow(string.Format("Returning service url {0}, organization {1}, ticket {2}", url, org, string.IsNullOrEmpty(ticket) ? "none" : "retrieved"), true);
        }

        /// <summary>
        /// Returns one record per call during a cache pass, as a SUCCESS result holding the record
        /// packet, or Eof=1 once every configured entity type is used up. When the current page is
        /// used up, it requests the next page of the same entity, or, if the server reported no
        /// more records, takes the next entity name from cacheEntities and requests its first page.
        /// Failed or empty pages are passed over by looping again. cacheStart must run first.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            // The helper process keeps its own cache state on the 2011 path.
            if (this.crmVersion == 2011)
            {
                return this.remote.cacheRecord();
            }

            // Get the records
            if ((this.crmVersion == 3 && (this.cacheRecs3 == null || this.cacheIndex >= this.cacheRecs3.BusinessEntities.Length)) || (this.crmVersion == 4 && (this.cacheRecs4 == null || this.cacheIndex >= this.cacheRecs4.BusinessEntities.Length)))
            {
                // A new page is needed when none is loaded or every record of the current one has
                // been returned; the index starts again at the top of whichever page comes next.
                this.cacheIndex = 0;

                // Repeats until a page with at least one record is loaded, or returns Eof from
                // inside once no entity types remain.
                while (true)
                {
                    // Existing records
                    if ((this.crmVersion == 3 && this.cacheRecs3 != null && this.cacheRecs3.MoreRecords) || (this.crmVersion == 4 && this.cacheRecs4 != null && this.cacheRecs4.MoreRecords))
                    {
                        // Next page of the same entity: the previous paging cookie is sent back
                        // along with a page number derived from it.
                        if (this.crmVersion == 3)
                        {
                            CRM3SDK.QueryExpression queryExpression = new CRM3SDK.QueryExpression();
                            queryExpression.PageInfo = new CRM3SDK.PagingInfo();
                            // Each page holds up to 1000 records.
                            queryExpression.PageInfo.Count = 1000;
                            queryExpression.PageInfo.PagingCookie = cacheRecs3.PagingCookie;
                            XmlDocument xdoc = new System.Xml.XmlDocument();
                            // The paging cookie is XML whose root element has a page attribute; a
                            // cookie with page 3 makes the next request ask for page 4.
                            xdoc.LoadXml(cacheRecs3.PagingCookie);
                            queryExpression.PageInfo.PageNumber = Convert.ToInt32(xdoc.DocumentElement.Attributes["page"].Value) + 1;
                            // The entity name comes from the previous response, so the follow-up
                            // query stays on the same entity type.
                            queryExpression.EntityName = cacheRecs3.EntityName;
                            // AllColumns fetches every attribute, since the cache packet uses many
                            // fields per record.
                            queryExpression.ColumnSet = new CRM3SDK.AllColumns();

                            try
                            {
                                cacheRecs3 = svc3.RetrieveMultiple(queryExpression);
                            }
                            catch (SoapException e)
                            {
                                // A failed page request clears the page, so the next pass of the
                                // loop moves on to the next entity type instead of retrying this
                                // one.
                                cacheRecs3 = null;
                                AddLogRow("RetrieveMultiple for cache failed. SOAP exception: " + e.Detail.OuterXml);
                            }
                            catch (System.Exception e)
                            {
                                cacheRecs3 = null;
                                AddLogRow("RetrieveMultiple for cache failed. Exception: " + e.Message);
                            }
                        }
                        else
                        {
                            // Same paging as on the CRM 3 path, against svc4 with the CRM 4 types.
                            CRM4SDK.QueryExpression queryExpression = new CRM4SDK.QueryExpression();
                            queryExpression.PageInfo = new CRM4SDK.PagingInfo();
                            queryExpression.PageInfo.Count = 1000;
                            queryExpression.PageInfo.PagingCookie = cacheRecs4.PagingCookie;
                            XmlDocument xdoc = new System.Xml.XmlDocument();
                            xdoc.LoadXml(cacheRecs4.PagingCookie);
                            // The next page number comes from the cookie's page attribute plus
                            // one, as on the CRM 3 path.
                            queryExpression.PageInfo.PageNumber = Convert.ToInt32(xdoc.DocumentElement.Attributes["page"].Value) + 1;
                            queryExpression.EntityName = cacheRecs4.EntityName;
                            queryExpression.ColumnSet = new CRM4SDK.AllColumns();

                            try
                            {
                                cacheRecs4 = svc4.RetrieveMultiple(queryExpression);
                            }
                            catch (SoapException e)
                            {
                                // As on the CRM 3 path, a failure clears the page and the loop
                                // moves to the next entity type.
                                cacheRecs4 = null;
                                AddLogRow("RetrieveMultiple for cache failed. SOAP exception: " + e.Detail.OuterXml);
                            }
                            catch (System.Exception e)
                            {
                                cacheRecs4 = null;
                                AddLogRow("RetrieveMultiple for cache failed. Exception: " + e.Message);
                            }
                        }
                    }
                    else
                    {
                        // No further pages: the finished page is dropped before the next entity
                        // type is taken.
                        if (this.crmVersion == 3)
                        {
                            this.cacheRecs3 = null;
                        }
                        else
                        {
                            this.cacheRecs4 = null;
                        }

                        // Do GetNextEntity
                        if (this.cacheEntities.SubPackets.Count == 0)
                        {
                            // Eof=1 tells the host the cache pass is over. The fields stay as they
                            // are until cacheStop or cacheStart resets them.
                            return new dbResult("SUCCESS", new dbValues("Eof=1"));
                        }
                        // The first remaining name in the copied configuration list is taken. A
                        // name that is not one of the four below is used unchanged as the entity
                        // name.
                        this.cacheEntity = this.cacheEntities.SubPackets[0].Name;

                        // The configuration uses plural group names. These cases map them,
                        // ignoring case, to schema names from the CRM 3 EntityName enum, which
                        // both versions use here.
                        switch (this.cacheEntity.ToLower())
                        {
                            case "users":
                                this.cacheEntity = CRM3SDK.EntityName.systemuser.ToString();
                                break;
                            case "accounts":
                                this.cacheEntity = CRM3SDK.EntityName.account.ToString();
                                break;
                            case "leads":
                                this.cacheEntity = CRM3SDK.EntityName.lead.ToString();
                                break;
                            case "contacts":
                                this.cacheEntity = CRM3SDK.EntityName.contact.ToString();
                                break;
                        }
                        // Removing the name now means each configured entity type is queried once
                        // per cache pass.
                        cacheEntities.SubPackets[0].RemoveFromParent();

                        // First page of the new entity type: 1000 records, page number 1, all
                        // columns.
                        if (this.crmVersion == 3)
                        {
                            CRM3SDK.QueryExpression queryExpression = new CRM3SDK.QueryExpression();
                            queryExpression.EntityName = this.cacheEntity;
                            queryExpression.PageInfo = new CRM3SDK.PagingInfo();
                            queryExpression.PageInfo.Count = 1000;
                            queryExpression.PageInfo.PageNumber = 1;
                            queryExpression.ColumnSet = new CRM3SDK.AllColumns();

                            try
                            {
                                // A failure leaves the page null, and the checks below send the
                                // loop on to the next entity type.
                                cacheRecs3 = svc3.RetrieveMultiple(queryExpression);
                            }
                            catch (SoapException e)
                            {
                                AddLogRow("RetrieveMultiple for cache failed. SOAP exception: " + e.Detail.OuterXml);
                                cacheRecs3 = null;
                            }
                            catch (System.Exception e)
                            {
                                AddLogRow("RetrieveMultiple for cache failed. Exception: " + e.Message);
                                cacheRecs3 = null;
                            }
                        }
                        else
                        {
                            // Same first-page request on the CRM 4 proxy.
                            CRM4SDK.QueryExpression queryExpression = new CRM4SDK.QueryExpression();
                            queryExpression.EntityName = this.cacheEntity;
                            queryExpression.PageInfo = new CRM4SDK.PagingInfo();
                            queryExpression.PageInfo.Count = 1000;
                            queryExpression.PageInfo.PageNumber = 1;
                            queryExpression.ColumnSet = new CRM4SDK.AllColumns();

                            try
                            {
                                cacheRecs4 = svc4.RetrieveMultiple(queryExpression);
                            }
                            catch (SoapException e)
                            {
                                AddLogRow("RetrieveMultiple for cache failed. SOAP exception: " + e.Detail.OuterXml);
                                cacheRecs4 = null;
                            }
                            catch (System.Exception e)
                            {
                                AddLogRow("RetrieveMultiple for cache failed. Exception: " + e.Message);
                                cacheRecs4 = null;
                            }
                        }
                    }
                    // On the CRM 3 path, a failed or empty page goes round the loop again, which
                    // fetches the next page or moves on to the next entity type.
                    if (this.crmVersion == 3 && cacheRecs3 == null)
                    {
                        continue;
                    }
                    // An empty page with MoreRecords set leads to a request for its next page;
                    // without MoreRecords the next entity type is taken.
                    if (this.crmVersion == 3 && cacheRecs3.BusinessEntities.Length == 0)
                    {
                        continue;
                    }
                    // On the CRM 3 path the checks above have already ensured a non-empty page. On
                    // the CRM 4 path the loop breaks only when the page has records.
                    if (this.crmVersion != 4 || (cacheRecs4 != null && cacheRecs4.BusinessEntities.Length != 0))
                    {
                        break;
                    }
                }
            }

            // The index is advanced before the record is built, so the record returned is at the
            // old index. The first call after a fetch returns element 0 and leaves cacheIndex at
            // 1.
            this.cacheIndex += 1;

            // Build the contact
            if (this.crmVersion == 3)
            {
                // The cache builder produces the full record with both addresses, unlike the
                // shorter search form.
                return new dbResult("SUCCESS", get3ContactForCache(this.cacheRecs3.BusinessEntities[this.cacheIndex - 1], this.cacheEntity));
            }
            else
            {
                return new dbResult("SUCCESS", get4ContactForCache(this.cacheRecs4.BusinessEntities[this.cacheIndex - 1], this.cacheEntity));
            }
        }

        /// <summary>
        /// Turns a CRM 3 record of type contact, account, lead or systemuser into a packet named
        /// after the entity. The packet holds an Id of the form entity:{guid}, a Telephone
        /// sub-packet, an Address sub-packet with Address1 and Address2, and fields that depend on
        /// the type. entityName selects the cast, so it must match the record's real type. A name
        /// matching none of the four gives an empty packet. getContactData returns the same shape.
        /// </summary>
        dbPacket get3ContactForCache(CRM3SDK.BusinessEntity ent, string entityName)
        {
            dbPacket option, option3, option4;
            string strAddress = "";
            option = new dbPacket(entityName, "");

            // Names are compared exactly and case-sensitively with the CRM 3 schema names.
            if (entityName == CRM3SDK.EntityName.contact.ToString())
            {
                CRM3SDK.contact con = (CRM3SDK.contact)ent;

                option.set_Value("ContactType", null, "Contact");
                option.set_Value("ContactName", null, con.fullname);
                // parentcustomerid is a lookup that may be null; only in that case is CompanyName
                // left out.
                if (con.parentcustomerid != null)
                {
                    option.set_Value("CompanyName", null, con.parentcustomerid.name);
                }
                
                // Id is the entity name, a colon and the GUID in braces. actShowContact,
                // actCreatePhoneActivity and getContactData split it at the first colon.
                option.set_Value("Id", null, CRM3SDK.EntityName.contact.ToString() + ":" + con.contactid.Value.ToString("B"));

                // Telephone numbers are copied as stored, without the digit cleaning used by
                // search.
                option3 = option.get_SubPacket("Telephone", true);
                option3.set_Value("Phone1", null, con.telephone1);
                option3.set_Value("Phone2", null, con.telephone2);
                option3.set_Value("Phone3", null, con.telephone3);
                option3.set_Value("Mobile", null, con.mobilephone);
                option3.set_Value("Pager", null, con.pager);

                option3 = option.get_SubPacket("Address", true);
                option4 = option3.get_SubPacket("Address1", true);
                option4.set_Value("Town", null, con.address1_city);
                option4.set_Value("Country", null, con.address1_country);
                // Street joins the three address lines with CRLF and skips null lines. With line1
                // null, line2 A and line3 B the text is first CRLF A CRLF B and ends up as A CRLF
                // B.
                strAddress = "";
                if (con.address1_line1 != null)
                {
                    strAddress = con.address1_line1;
                }
                if (con.address1_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + con.address1_line2;
                }
                if (con.address1_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + con.address1_line3;
                }
                // Only one leading CRLF is removed, which is the one left by a missing first line.
                // With only line3 present, CRLF C also trims to C.
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, con.address1_postalcode);
                // State joins county and state or province the same way, so a record with both
                // shows them on two lines.
                strAddress = "";
                if (con.address1_county != null)
                {
                    strAddress = con.address1_county;
                }
                if (con.address1_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + con.address1_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                // Address2 is built exactly like Address1, from the address2 fields.
                option4 = option3.get_SubPacket("Address2", true);
                option4.set_Value("Town", null, con.address2_city);
                option4.set_Value("Country", null, con.address2_country);
                strAddress = "";
                if (con.address2_line1 != null)
                {
                    strAddress = con.address2_line1;
                }
                if (con.address2_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + con.address2_line2;
                }
                if (con.address2_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + con.address2_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, con.address2_postalcode);
                strAddress = "";
                if (con.address2_county != null)
                {
                    strAddress = con.address2_county;
                }
                if (con.address2_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + con.address2_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                // creditlimit is a money wrapper that may be null; its formattedvalue text is
                // stored rather than the raw number.
                if (con.creditlimit != null)
                {
                    option.set_Value("CreditLimit", null, con.creditlimit.formattedvalue);
                }
                // creditonhold is a boolean wrapper that may be null; its name text is stored
                // rather than the boolean value.
                if (con.creditonhold != null)
                {
                    option.set_Value("OnHold", null, con.creditonhold.name);
                }
                // Plain string fields are copied as they are, and null values are passed straight
                // to set_Value.
                option.set_Value("Department", null, con.department);
                option.set_Value("Description", null, con.description);
                option.set_Value("Email1", null, con.emailaddress1);
                option.set_Value("Email2", null, con.emailaddress2);
                option.set_Value("Email3", null, con.emailaddress3);
                option.set_Value("Fax", null, con.fax);
                option.set_Value("JobTitle", null, con.jobtitle);
                option.set_Value("Website", null, con.websiteurl);
            }
            // Accounts are always reported as companies, with no ContactName and no mobile or
            // pager numbers.
            if (entityName == CRM3SDK.EntityName.account.ToString())
            {
                CRM3SDK.account acct = (CRM3SDK.account)ent;

                option.set_Value("ContactType", null, "Company");
                option.set_Value("CompanyName", null, acct.name);
                // Same entity:{guid} Id form as for contacts, built from the account's own id.
                option.set_Value("Id", null, CRM3SDK.EntityName.account.ToString() + ":" + acct.accountid.Value.ToString("B"));

                option3 = option.get_SubPacket("Telephone", true);
                option3.set_Value("Phone1", null, acct.telephone1);
                option3.set_Value("Phone2", null, acct.telephone2);
                option3.set_Value("Phone3", null, acct.telephone3);
                
                option3 = option.get_SubPacket("Address", true);
                option4 = option3.get_SubPacket("Address1", true);
                option4.set_Value("Town", null, acct.address1_city);
                option4.set_Value("Country", null, acct.address1_country);
                strAddress = "";
                if (acct.address1_line1 != null)
                {
                    strAddress = acct.address1_line1;
                }
                if (acct.address1_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address1_line2;
                }
                if (acct.address1_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address1_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, acct.address1_postalcode);
                strAddress = "";
                if (acct.address1_county != null)
                {
                    strAddress = acct.address1_county;
                }
                if (acct.address1_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address1_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);
                option4 = option3.get_SubPacket("Address2", true);
                option4.set_Value("Town", null, acct.address2_city);
                option4.set_Value("Country", null, acct.address2_country);
                strAddress = "";
                if (acct.address2_line1 != null)
                {
                    strAddress = acct.address2_line1;
                }
                if (acct.address2_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address2_line2;
                }
                if (acct.address2_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address2_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, acct.address2_postalcode);
                strAddress = "";
                if (acct.address2_county != null)
                {
                    strAddress = acct.address2_county;
                }
                if (acct.address2_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address2_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                // Account-only fields: account number and ticker symbol, plus the same credit
                // fields as contacts.
                option.set_Value("AccountNumber", null, acct.accountnumber);
                if (acct.creditlimit != null)
                {
                    option.set_Value("CreditLimit", null, acct.creditlimit.formattedvalue);
                }
                if (acct.creditonhold != null)
                {
                    option.set_Value("OnHold", null, acct.creditonhold.name);
                }
                option.set_Value("Description", null, acct.description);
                option.set_Value("Email1", null, acct.emailaddress1);
                option.set_Value("Email2", null, acct.emailaddress2);
                option.set_Value("Email3", null, acct.emailaddress3);
                option.set_Value("Fax", null, acct.fax);
                option.set_Value("TickerSymbol", null, acct.tickersymbol);
                option.set_Value("Website", null, acct.websiteurl);
            }
            if (entityName == CRM3SDK.EntityName.lead.ToString())
            {
                CRM3SDK.lead ld = (CRM3SDK.lead)ent;

                // A lead with no full name, null or empty, is reported as a company; otherwise as
                // a contact with ContactName. CompanyName is set either way.
                if (ld.fullname == null || ld.fullname == "")
                {
                    option.set_Value("ContactType", null, "Company");
                }
                else
                {
                    option.set_Value("ContactType", null, "Contact");
                    option.set_Value("ContactName", null, ld.fullname);
                }
                option.set_Value("CompanyName", null, ld.companyname);
                // Lead Id in the same entity:{guid} form.
                option.set_Value("Id", null, CRM3SDK.EntityName.lead.ToString() + ":" + ld.leadid.Value.ToString("B"));

                option3 = option.get_SubPacket("Telephone", true);
                option3.set_Value("Phone1", null, ld.telephone1);
                option3.set_Value("Phone2", null, ld.telephone2);
                option3.set_Value("Phone3", null, ld.telephone3);
                option3.set_Value("Mobile", null, ld.mobilephone);
                option3.set_Value("Pager", null, ld.pager);

                option3 = option.get_SubPacket("Address", true);
                option4 = option3.get_SubPacket("Address1", true);
                option4.set_Value("Town", null, ld.address1_city);
                option4.set_Value("Country", null, ld.address1_country);
                strAddress = "";
                if (ld.address1_line1 != null)
                {
                    strAddress = ld.address1_line1;
                }
                if (ld.address1_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address1_line2;
                }
                if (ld.address1_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address1_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, ld.address1_postalcode);
                strAddress = "";
                if (ld.address1_county != null)
                {
                    strAddress = ld.address1_county;
                }
                if (ld.address1_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address1_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                option4 = option3.get_SubPacket("Address2", true);
                option4.set_Value("Town", null, ld.address2_city);
                option4.set_Value("Country", null, ld.address2_country);
                strAddress = "";
                if (ld.address2_line1 != null)
                {
                    strAddress = ld.address2_line1;
                }
                if (ld.address2_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address2_line2;
                }
                if (ld.address2_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address2_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, ld.address2_postalcode);
                strAddress = "";
                if (ld.address2_county != null)
                {
                    strAddress = ld.address2_county;
                }
                if (ld.address2_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address2_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                option.set_Value("Description", null, ld.description);
                option.set_Value("Email1", null, ld.emailaddress1);
                option.set_Value("Email2", null, ld.emailaddress2);
                option.set_Value("Email3", null, ld.emailaddress3);
                option.set_Value("Fax", null, ld.fax);
                option.set_Value("JobTitle", null, ld.jobtitle);
                // Subject is lead-only and also takes part in the free-text search filter for
                // leads.
                option.set_Value("Subject", null, ld.subject);
                option.set_Value("Website", null, ld.websiteurl);
            }
            // Users have different phone fields: Home replaces the numbered phones, and Main and
            // Other come from the address1 telephone fields.
            if (entityName == CRM3SDK.EntityName.systemuser.ToString())
            {
                CRM3SDK.systemuser usr = (CRM3SDK.systemuser)ent;

                option.set_Value("ContactType", null, "Contact");
                option.set_Value("ContactName", null, usr.fullname);
                // User Id in the same entity:{guid} form, built from systemuserid.
                option.set_Value("Id", null, CRM3SDK.EntityName.systemuser.ToString() + ":" + usr.systemuserid.Value.ToString("B"));

                option3 = option.get_SubPacket("Telephone", true);
                option3.set_Value("Mobile", null, usr.mobilephone);
                option3.set_Value("Home", null, usr.homephone);
                option3.set_Value("Main", null, usr.address1_telephone1);
                option3.set_Value("Other", null, usr.address1_telephone2);
                
                option3 = option.get_SubPacket("Address", true);
                option4 = option3.get_SubPacket("Address1", true);
                option4.set_Value("Town", null, usr.address1_city);
                option4.set_Value("Country", null, usr.address1_country);
                strAddress = "";
                if (usr.address1_line1 != null)
                {
                    strAddress = usr.address1_line1;
                }
                if (usr.address1_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + usr.address1_line2;
                }
                if (usr.address1_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + usr.address1_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, usr.address1_postalcode);
                strAddress = "";
                if (usr.address1_county != null)
                {
                    strAddress = usr.address1_county;
                }
                if (usr.address1_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + usr.address1_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                option4 = option3.get_SubPacket("Address2", true);
                option4.set_Value("Town", null, usr.address2_city);
                option4.set_Value("Country", null, usr.address2_country);
                strAddress = "";
                if (usr.address2_line1 != null)
                {
                    strAddress = usr.address2_line1;
                }
                if (usr.address2_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + usr.address2_line2;
                }
                if (usr.address2_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + usr.address2_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, usr.address2_postalcode);
                strAddress = "";
                if (usr.address2_county != null)
                {
                    strAddress = usr.address2_county;
                }
                if (usr.address2_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + usr.address2_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                // User-only fields: domain login, the internal, mobile alert and personal e-mail
                // addresses, photo address, skills and Live ID.
                option.set_Value("Domain", null, usr.domainname);
                option.set_Value("EmailInternal", null, usr.internalemailaddress);
                option.set_Value("JobTitle", null, usr.jobtitle);
                option.set_Value("EmailMobile", null, usr.mobilealertemail);
                option.set_Value("EmailHome", null, usr.personalemailaddress);
                option.set_Value("PhotoURL", null, usr.photourl);
                option.set_Value("Skills", null, usr.skills);
                option.set_Value("WindowsLiveID", null, usr.windowsliveid);
            }
            return option;
        }

        /// <summary>
        /// CRM 4 counterpart of get3ContactForCache that builds the same packet shape. Here the
        /// entity name comparisons ignore case, so Contact and contact both match. A name matching
        /// none of the four gives an empty packet.
        /// </summary>
        dbPacket get4ContactForCache(CRM4SDK.BusinessEntity ent, string entityName)
        {
            dbPacket option, option3, option4;
            string strAddress = "";
            option = new dbPacket(entityName, "");

            // Ordinal comparison ignoring case, unlike the exact match on the CRM 3 path.
            if (CRM4SDK.EntityName.contact.ToString().Equals(entityName, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.contact con = (CRM4SDK.contact)ent;

                option.set_Value("ContactType", null, "Contact");
                option.set_Value("ContactName", null, con.fullname);
                // A null parent customer lookup leaves CompanyName unset.
                if (con.parentcustomerid != null)
                {
                    option.set_Value("CompanyName", null, con.parentcustomerid.name);
                }

                // Same entity:{guid} Id form, so ids from both versions split the same way in the
                // action and retrieval methods.
                option.set_Value("Id", null, CRM4SDK.EntityName.contact.ToString() + ":" + con.contactid.Value.ToString("B"));

                option3 = option.get_SubPacket("Telephone", true);
                option3.set_Value("Phone1", null, con.telephone1);
                option3.set_Value("Phone2", null, con.telephone2);
                option3.set_Value("Phone3", null, con.telephone3);
                option3.set_Value("Mobile", null, con.mobilephone);
                option3.set_Value("Pager", null, con.pager);

                option3 = option.get_SubPacket("Address", true);
                option4 = option3.get_SubPacket("Address1", true);
                option4.set_Value("Town", null, con.address1_city);
                option4.set_Value("Country", null, con.address1_country);
                // Street lines are joined with CRLF and null lines skipped, exactly as on the CRM
                // 3 path.
                strAddress = "";
                if (con.address1_line1 != null)
                {
                    strAddress = con.address1_line1;
                }
                if (con.address1_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + con.address1_line2;
                }
                if (con.address1_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + con.address1_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, con.address1_postalcode);
                strAddress = "";
                if (con.address1_county != null)
                {
                    strAddress = con.address1_county;
                }
                if (con.address1_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + con.address1_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                // Address2 is built from the address2 fields in the same way.
                option4 = option3.get_SubPacket("Address2", true);
                option4.set_Value("Town", null, con.address2_city);
                option4.set_Value("Country", null, con.address2_country);
                strAddress = "";
                if (con.address2_line1 != null)
                {
                    strAddress = con.address2_line1;
                }
                if (con.address2_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + con.address2_line2;
                }
                if (con.address2_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + con.address2_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, con.address2_postalcode);
                strAddress = "";
                if (con.address2_county != null)
                {
                    strAddress = con.address2_county;
                }
                if (con.address2_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + con.address2_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                // The money and boolean wrappers may be null; their formatted and name texts are
                // stored.
                if (con.creditlimit != null)
                {
                    option.set_Value("CreditLimit", null, con.creditlimit.formattedvalue);
                }
                if (con.creditonhold != null)
                {
                    option.set_Value("OnHold", null, con.creditonhold.name);
                }
                option.set_Value("Department", null, con.department);
                option.set_Value("Description", null, con.description);
                option.set_Value("Email1", null, con.emailaddress1);
                option.set_Value("Email2", null, con.emailaddress2);
                option.set_Value("Email3", null, con.emailaddress3);
                option.set_Value("Fax", null, con.fax);
                option.set_Value("JobTitle", null, con.jobtitle);
                option.set_Value("Website", null, con.websiteurl);
            }
            // Accounts are always companies here too.
            if (CRM4SDK.EntityName.account.ToString().Equals(entityName, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.account acct = (CRM4SDK.account)ent;

                option.set_Value("ContactType", null, "Company");
                option.set_Value("CompanyName", null, acct.name);
                option.set_Value("Id", null, CRM4SDK.EntityName.account.ToString() + ":" + acct.accountid.Value.ToString("B"));

                option3 = option.get_SubPacket("Telephone", true);
                option3.set_Value("Phone1", null, acct.telephone1);
                option3.set_Value("Phone2", null, acct.telephone2);
                option3.set_Value("Phone3", null, acct.telephone3);

                option3 = option.get_SubPacket("Address", true);
                option4 = option3.get_SubPacket("Address1", true);
                option4.set_Value("Town", null, acct.address1_city);
                option4.set_Value("Country", null, acct.address1_country);
                strAddress = "";
                if (acct.address1_line1 != null)
                {
                    strAddress = acct.address1_line1;
                }
                if (acct.address1_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address1_line2;
                }
                if (acct.address1_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address1_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, acct.address1_postalcode);
                strAddress = "";
                if (acct.address1_county != null)
                {
                    strAddress = acct.address1_county;
                }
                if (acct.address1_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address1_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);
                option4 = option3.get_SubPacket("Address2", true);
                option4.set_Value("Town", null, acct.address2_city);
                option4.set_Value("Country", null, acct.address2_country);
                strAddress = "";
                if (acct.address2_line1 != null)
                {
                    strAddress = acct.address2_line1;
                }
                if (acct.address2_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address2_line2;
                }
                if (acct.address2_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address2_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, acct.address2_postalcode);
                strAddress = "";
                if (acct.address2_county != null)
                {
                    strAddress = acct.address2_county;
                }
                if (acct.address2_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + acct.address2_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                // Account number and ticker symbol are copied as stored.
                option.set_Value("AccountNumber", null, acct.accountnumber);
                if (acct.creditlimit != null)
                {
                    option.set_Value("CreditLimit", null, acct.creditlimit.formattedvalue);
                }
                if (acct.creditonhold != null)
                {
                    option.set_Value("OnHold", null, acct.creditonhold.name);
                }
                option.set_Value("Description", null, acct.description);
                option.set_Value("Email1", null, acct.emailaddress1);
                option.set_Value("Email2", null, acct.emailaddress2);
                option.set_Value("Email3", null, acct.emailaddress3);
                option.set_Value("Fax", null, acct.fax);
                option.set_Value("TickerSymbol", null, acct.tickersymbol);
                option.set_Value("Website", null, acct.websiteurl);
            }
            if (CRM4SDK.EntityName.lead.ToString().Equals(entityName, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.lead ld = (CRM4SDK.lead)ent;

                // Leads without a full name become companies, as on the CRM 3 path.
                if (ld.fullname == null || ld.fullname == "")
                {
                    option.set_Value("ContactType", null, "Company");
                }
                else
                {
                    option.set_Value("ContactType", null, "Contact");
                    option.set_Value("ContactName", null, ld.fullname);
                }
                option.set_Value("CompanyName", null, ld.companyname);
                option.set_Value("Id", null, CRM4SDK.EntityName.lead.ToString() + ":" + ld.leadid.Value.ToString("B"));

                option3 = option.get_SubPacket("Telephone", true);
                option3.set_Value("Phone1", null, ld.telephone1);
                option3.set_Value("Phone2", null, ld.telephone2);
                option3.set_Value("Phone3", null, ld.telephone3);
                option3.set_Value("Mobile", null, ld.mobilephone);
                option3.set_Value("Pager", null, ld.pager);

                option3 = option.get_SubPacket("Address", true);
                option4 = option3.get_SubPacket("Address1", true);
                option4.set_Value("Town", null, ld.address1_city);
                option4.set_Value("Country", null, ld.address1_country);
                strAddress = "";
                if (ld.address1_line1 != null)
                {
                    strAddress = ld.address1_line1;
                }
                if (ld.address1_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address1_line2;
                }
                if (ld.address1_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address1_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, ld.address1_postalcode);
                strAddress = "";
                if (ld.address1_county != null)
                {
                    strAddress = ld.address1_county;
                }
                if (ld.address1_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address1_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                option4 = option3.get_SubPacket("Address2", true);
                option4.set_Value("Town", null, ld.address2_city);
                option4.set_Value("Country", null, ld.address2_country);
                strAddress = "";
                if (ld.address2_line1 != null)
                {
                    strAddress = ld.address2_line1;
                }
                if (ld.address2_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address2_line2;
                }
                if (ld.address2_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address2_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, ld.address2_postalcode);
                strAddress = "";
                if (ld.address2_county != null)
                {
                    strAddress = ld.address2_county;
                }
                if (ld.address2_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + ld.address2_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                option.set_Value("Description", null, ld.description);
                option.set_Value("Email1", null, ld.emailaddress1);
                option.set_Value("Email2", null, ld.emailaddress2);
                option.set_Value("Email3", null, ld.emailaddress3);
                option.set_Value("Fax", null, ld.fax);
                option.set_Value("JobTitle", null, ld.jobtitle);
                option.set_Value("Subject", null, ld.subject);
                option.set_Value("Website", null, ld.websiteurl);
            }
            // Users map Home, Mobile, Main and Other the same way as on the CRM 3 path.
            if (CRM4SDK.EntityName.systemuser.ToString().Equals(entityName, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.systemuser user = (CRM4SDK.systemuser)ent;

                option.set_Value("ContactType", null, "Contact");
                option.set_Value("ContactName", null, user.fullname);
                option.set_Value("Id", null, CRM4SDK.EntityName.systemuser.ToString() + ":" + user.systemuserid.Value.ToString("B"));

                option3 = option.get_SubPacket("Telephone", true);
                option3.set_Value("Mobile", null, user.mobilephone);
                option3.set_Value("Home", null, user.homephone);
                option3.set_Value("Main", null, user.address1_telephone1);
                option3.set_Value("Other", null, user.address1_telephone2);

                option3 = option.get_SubPacket("Address", true);
                option4 = option3.get_SubPacket("Address1", true);
                option4.set_Value("Town", null, user.address1_city);
                option4.set_Value("Country", null, user.address1_country);
                strAddress = "";
                if (user.address1_line1 != null)
                {
                    strAddress = user.address1_line1;
                }
                if (user.address1_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + user.address1_line2;
                }
                if (user.address1_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + user.address1_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, user.address1_postalcode);
                strAddress = "";
                if (user.address1_county != null)
                {
                    strAddress = user.address1_county;
                }
                if (user.address1_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + user.address1_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                option4 = option3.get_SubPacket("Address2", true);
                option4.set_Value("Town", null, user.address2_city);
                option4.set_Value("Country", null, user.address2_country);
                strAddress = "";
                if (user.address2_line1 != null)
                {
                    strAddress = user.address2_line1;
                }
                if (user.address2_line2 != null)
                {
                    strAddress = strAddress + "\r\n" + user.address2_line2;
                }
                if (user.address2_line3 != null)
                {
                    strAddress = strAddress + "\r\n" + user.address2_line3;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("Street", null, strAddress);
                option4.set_Value("PostalCode", null, user.address2_postalcode);
                strAddress = "";
                if (user.address2_county != null)
                {
                    strAddress = user.address2_county;
                }
                if (user.address2_stateorprovince != null)
                {
                    strAddress = strAddress + "\r\n" + user.address2_stateorprovince;
                }
                if (strAddress.StartsWith("\r\n"))
                {
                    strAddress = strAddress.Substring(2);
                }
                option4.set_Value("State", null, strAddress);

                // Same user-only fields as on the CRM 3 path.
                option.set_Value("Domain", null, user.domainname);
                option.set_Value("EmailInternal", null, user.internalemailaddress);
                option.set_Value("JobTitle", null, user.jobtitle);
                option.set_Value("EmailMobile", null, user.mobilealertemail);
                option.set_Value("EmailHome", null, user.personalemailaddress);
                option.set_Value("PhotoURL", null, user.photourl);
                option.set_Value("Skills", null, user.skills);
                option.set_Value("WindowsLiveID", null, user.windowsliveid);
            }
            return option;
        }

        /// <summary>
        /// Starts a cache pass. It copies the entities list from the configuration, so removing
        /// names during the pass leaves the configuration itself untouched. It then clears the
        /// page, index and current entity, so the first cacheRecord fetches from the start.
        /// </summary>
        protected override void cacheStart()
        {
            if (this.crmVersion == 2011)
            {
                // The 2011 helper starts its own cache pass, and no local state is touched.
                this.remote.cacheStart();
                return;
            }

            // Get entities to retrieve
            cacheEntities = m_config.get_SubPacket("entities", false).Clone("");
            // Clearing these makes the first cacheRecord see no page and take the first entity
            // name.
            cacheEntity = null;
            cacheRecs3 = null;
            cacheRecs4 = null;
            cacheIndex = 0;
        }

        /// <summary>
        /// Ends a cache pass by dropping the entity list and any loaded page. cacheStart must run
        /// again before the next cacheRecord, which needs the list.
        /// </summary>
        protected override void cacheStop()
        {
            if (this.crmVersion == 2011)
            {
                // The helper ends its own pass on the 2011 path.
                this.remote.cacheStop();
                return;
            }

            // "free" memory used by prior caching
            cacheEntities = null;
            cacheRecs3 = null;
            cacheRecs4 = null;
            cacheIndex = 0;
            cacheEntity = null;
        }

        /// <summary>
        /// Dispatches host actions by name, ignoring case. On CRM 3 and 4 only the phone-activity
        /// action is known, and any other name is logged and answered with FAILURE
        /// COMMANDNOTSUPPORTED. On 2011 every action goes to the helper.
        /// </summary>
        protected override dbResult actOther(string action, string id, dbPacket vars)
        {
            if (this.crmVersion == 2011)
            {
                return this.remote.doAction(action, id, vars);
            }

            switch (action.ToLower())
            {
                case "create phone activity":
                // Both spellings, with and without spaces, lead to the same handler.
                case "createphoneactivity":
                    return actCreatePhoneActivity(id, vars);
            }
            AddLogRow("Don't know how to do action: " + action);
            return new dbResult("FAILURE", "COMMANDNOTSUPPORTED");
        }

        /// <summary>
        /// Opens the CRM phone call form in a browser. With an empty id it only pre-fills the
        /// number from the Tel value. With an id of the form entity:{guid} it also links the call
        /// to that record and adds a numeric type code for the entity. The relative path goes
        /// through browseTo, which adds the base address.
        /// </summary>
        dbResult actCreatePhoneActivity(string id, dbPacket vars)
        {
            string strURL = "";
            // With no id, only the number is passed, and the fixed default text is used when Tel
            // is missing.
            if (id == "")
            {
                if (vars == null)
                {
                    // A null vars is replaced by an empty packet, so the Tel lookup falls back to
                    // its default.
                    vars = new dbPacket();
                }
                strURL = string.Format("/Activities/phone/edit.aspx?contactInfo={0}", vars.get_Value("Tel", "???????").ToString());
            }
            else
            {
                string type = "";
                // The entity name is everything before the first colon. An id without a colon
                // makes IndexOf return -1, and Substring then throws.
                string entity = id.Substring(0, id.IndexOf(':'));
                // Each known entity gets a fixed numeric code, placed in both pType and partytype.
                // An unknown entity leaves the code empty.
                if (CRM4SDK.EntityName.account.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
                {
                    type = "1";
                }
                else if (CRM4SDK.EntityName.lead.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
                {
                    type = "3";
                }
                else if (CRM4SDK.EntityName.contact.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
                {
                    type = "2";
                }
                else if (CRM4SDK.EntityName.systemuser.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
                {
                    type = "4";
                }
                if (vars == null)
                {
                    // A null vars is replaced by an empty packet before Tel is read.
                    vars = new dbPacket();
                }
                // Placeholders: 0 is the phonecall entity name, 1 the number, 2 the braced GUID
                // from the id, used for both pId and partyid, and 3 the type code.
                strURL = string.Format("/Activities/phone/edit.aspx?contactInfo={1}&etn={0}&pId={2}&pType={3}&partyaddressused=&partyid={2}&partytype={3}", CRM4SDK.EntityName.phonecall.ToString(), vars.get_Value("Tel", null), id.Substring(id.IndexOf(':') + 1), type);
            }

            // browseTo turns this relative path into a full address and opens it.
            browseTo(strURL);
            return errSuccess;
        }

        /// <summary>
        /// Turns a path relative to the CRM web root into a full address and opens it. On the CRM 3
        /// path the root is the scheme and host of the service address; on the CRM 4 path it is
        /// WebAppUrl. The address is passed to iexplore, unless the organization version is at
        /// least a fixed value, in which case the address itself is started through the shell.
        /// </summary>
        private void browseTo(string path)
        {
            string strURL = path;

            // Only the CRM 3 path derives the root from svc3, so svc3 must have been set by load.
            if (this.crmVersion == 3)
            {
                // IndexOf from position 8 finds the first slash after the scheme's two slashes.
                // For an http service address on host crm, the prefix is the scheme, the two
                // slashes and crm, and the path follows directly.
                strURL = this.svc3.Url.Substring(0, this.svc3.Url.IndexOf('/', 8)) + strURL;
            }
            else
            {
                // Check if CRM Online config
                if (m_config.get_Value("Server", null).ToString() == "")
                {
                    // Both CRM 4 branches put WebAppUrl in front, so online and on-premises setups
                    // build the address the same way.
                    strURL = string.Format("{0}{1}", WebAppUrl, strURL);
                }
                else
                {
                    strURL = string.Format("{0}{1}", WebAppUrl, strURL);
                }
            }

            AddLogRow("Browsing to " + strURL);
            // By default iexplore is started with the address as its argument.
            ProcessStartInfo ps = new ProcessStartInfo("iexplore", strURL);
            try
            {
                // The version test runs only when discovery supplied a version, which the CRM 3
                // path never does. A version text that System.Version cannot parse throws inside
                // the try, is ignored, and the iexplore launch stays.
                if (!string.IsNullOrEmpty(orgVersion))
                {
                    // Organizations whose version is at or above this fixed value are opened
                    // through the shell with the address alone.
                    Version cfgVersion = new Version("5.0.9690.3236");
                    Version thisVersion = new Version(orgVersion);
                    // CompareTo returns zero or less when the fixed version is not newer than the
                    // organization's; a version equal to the fixed one also selects the shell
                    // launch.
                    if (cfgVersion.CompareTo(thisVersion) <= 0)
                    {
                        ps = new ProcessStartInfo(strURL);
                    }
                }
            }
            catch
            {
            }
            Process.Start(ps);
        }

        /// <summary>
        /// Opens a record's edit page in the browser. The id entity:{guid} is split at its first
        /// colon: the GUID part becomes the id query value and the entity chooses the page folder.
        /// An unknown entity leaves the path as edit.aspx directly under the web root.
        /// </summary>
        protected override dbResult actShowContact(string id)
        {
            if (this.crmVersion == 2011)
            {
                // The helper receives the SHOWCONTACT action with the id and no extra values.
                return this.remote.doAction("SHOWCONTACT", id, null);
            }

            // The GUID part keeps its braces, as the Id packets carry them.
            string strURL = "/edit.aspx?id=" + id.Substring(id.IndexOf(':') + 1);
            string entity = id.Substring(0, id.IndexOf(':'));
            // Entity names are compared with the CRM 3 names, ignoring case, for both CRM 3 and
            // CRM 4 ids.
            if (CRM3SDK.EntityName.contact.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                strURL = "/SFA/conts" + strURL;
            }
            if (CRM3SDK.EntityName.account.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                strURL = "/SFA/accts" + strURL;
            }
            if (CRM3SDK.EntityName.lead.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                strURL = "/SFA/leads" + strURL;
            }
            if (CRM3SDK.EntityName.systemuser.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                // Users open from a different folder than contacts, accounts and leads.
                strURL = "/Biz/users" + strURL;
            }

            browseTo(strURL);
            return errSuccess;
        }

        /// <summary>
        /// Fetches one record by id and returns it in the same shape as the cache packets.
        /// crmVersion picks the path, and any value other than 3 or 4 goes to the helper process.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
            if (this.crmVersion == 3)
            {
                return get3ContactData(id);
            }
            else if (this.crmVersion == 4)
            {
                return get4ContactData(id);
            }
            else
            {
                return remote.getContactData(id);
            }
        }

        /// <summary>
        /// Retrieves every column of the record named by entity:{guid} and converts it with
        /// get3ContactForCache. Errors are logged and rethrown to the caller. new Guid accepts the
        /// braced form that the Id values carry.
        /// </summary>
        dbPacket get3ContactData(string id)
        {
            try
            {
                // The entity part before the colon is both the retrieve target and the builder's
                // type selector.
                string entity = id.Substring(0, id.IndexOf(':'));
                CRM3SDK.BusinessEntity ent = svc3.Retrieve(
                    entity,
                    new Guid(id.Substring(id.IndexOf(':') + 1)),
                    new CRM3SDK.AllColumns()
                );
                return get3ContactForCache(ent, entity);
            }
            catch (SoapException e)
            {
                AddLogRow("GetContactData failed. SOAP exception: " + e.Detail.OuterXml);
                // After logging, the exception goes on to the caller, so a missing or unreadable
                // record is reported as a failure.
                throw e;
            }
            catch (System.Exception e)
            {
                AddLogRow("GetContactData failed. Exception: " + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Same as the CRM 3 retrieval, against svc4. get4ContactForCache matches the entity name
        /// ignoring case.
        /// </summary>
        dbPacket get4ContactData(string id)
        {
            try
            {
                string entity = id.Substring(0, id.IndexOf(':'));
                CRM4SDK.BusinessEntity ent = svc4.Retrieve(
                    entity,
                    new Guid(id.Substring(id.IndexOf(':') + 1)),
                    new CRM4SDK.AllColumns()
                );
                return get4ContactForCache(ent, entity);
            }
            catch (SoapException e)
            {
                AddLogRow("GetContactData failed. SOAP exception: " + e.Detail.OuterXml);
                throw e;
            }
            catch (System.Exception e)
            {
                AddLogRow("GetContactData failed. Exception: " + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Builds an OR filter that applies the given pattern with LIKE to every phone field the
        /// entity type has: four for users, nine for accounts, eleven for contacts, five for leads.
        /// Any other entity name gives a filter with no conditions. find has already turned tel
        /// into a pattern with % around every digit.
        /// </summary>
        CRM3SDK.FilterExpression fe3Tel(string tel, string entity)
        {
            CRM3SDK.FilterExpression fe = new CRM3SDK.FilterExpression();
            fe.FilterOperator = CRM3SDK.LogicalOperator.Or;
            // Users have no numbered telephone fields, so only mobile, home and the two address1
            // phone fields are tested.
            if (entity == CRM3SDK.EntityName.systemuser.ToString())
            {
                // The array size must equal the number of conditions filled below, or a null slot
                // would be sent.
                fe.Conditions = new CRM3SDK.ConditionExpression[4];

                fe.Conditions[0] = new CRM3SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "mobilephone";
                fe.Conditions[0].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = tel;

                fe.Conditions[1] = new CRM3SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "homephone";
                fe.Conditions[1].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = tel;

                fe.Conditions[2] = new CRM3SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "address1_telephone2";
                fe.Conditions[2].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = tel;

                fe.Conditions[3] = new CRM3SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "address1_telephone1";
                fe.Conditions[3].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = tel;
            }
            else if (entity == CRM3SDK.EntityName.account.ToString())
            {
                // Accounts: three main phones plus three phones for each of the two addresses.
                fe.Conditions = new CRM3SDK.ConditionExpression[9];

                fe.Conditions[0] = new CRM3SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "telephone1";
                fe.Conditions[0].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = tel;

                fe.Conditions[1] = new CRM3SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "telephone2";
                fe.Conditions[1].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = tel;

                fe.Conditions[2] = new CRM3SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "telephone3";
                fe.Conditions[2].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = tel;

                fe.Conditions[3] = new CRM3SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "address1_telephone1";
                fe.Conditions[3].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = tel;

                fe.Conditions[4] = new CRM3SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "address1_telephone2";
                fe.Conditions[4].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = tel;

                fe.Conditions[5] = new CRM3SDK.ConditionExpression();
                fe.Conditions[5].AttributeName = "address1_telephone3";
                fe.Conditions[5].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[5].Values = new string[1];
                fe.Conditions[5].Values[0] = tel;

                fe.Conditions[6] = new CRM3SDK.ConditionExpression();
                fe.Conditions[6].AttributeName = "address2_telephone1";
                fe.Conditions[6].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[6].Values = new string[1];
                fe.Conditions[6].Values[0] = tel;

                fe.Conditions[7] = new CRM3SDK.ConditionExpression();
                fe.Conditions[7].AttributeName = "address2_telephone2";
                fe.Conditions[7].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[7].Values = new string[1];
                fe.Conditions[7].Values[0] = tel;

                fe.Conditions[8] = new CRM3SDK.ConditionExpression();
                fe.Conditions[8].AttributeName = "address2_telephone3";
                fe.Conditions[8].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[8].Values = new string[1];
                fe.Conditions[8].Values[0] = tel;
            }
            else if (entity == CRM3SDK.EntityName.contact.ToString())
            {
                // Contacts: the account set plus mobile and pager.
                fe.Conditions = new CRM3SDK.ConditionExpression[11];

                fe.Conditions[0] = new CRM3SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "telephone1";
                fe.Conditions[0].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = tel;

                fe.Conditions[1] = new CRM3SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "telephone2";
                fe.Conditions[1].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = tel;

                fe.Conditions[2] = new CRM3SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "telephone3";
                fe.Conditions[2].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = tel;

                fe.Conditions[3] = new CRM3SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "mobilephone";
                fe.Conditions[3].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = tel;

                fe.Conditions[4] = new CRM3SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "pager";
                fe.Conditions[4].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = tel;

                fe.Conditions[5] = new CRM3SDK.ConditionExpression();
                fe.Conditions[5].AttributeName = "address1_telephone1";
                fe.Conditions[5].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[5].Values = new string[1];
                fe.Conditions[5].Values[0] = tel;

                fe.Conditions[6] = new CRM3SDK.ConditionExpression();
                fe.Conditions[6].AttributeName = "address1_telephone2";
                fe.Conditions[6].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[6].Values = new string[1];
                fe.Conditions[6].Values[0] = tel;

                fe.Conditions[7] = new CRM3SDK.ConditionExpression();
                fe.Conditions[7].AttributeName = "address1_telephone3";
                fe.Conditions[7].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[7].Values = new string[1];
                fe.Conditions[7].Values[0] = tel;

                fe.Conditions[8] = new CRM3SDK.ConditionExpression();
                fe.Conditions[8].AttributeName = "address2_telephone1";
                fe.Conditions[8].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[8].Values = new string[1];
                fe.Conditions[8].Values[0] = tel;

                fe.Conditions[9] = new CRM3SDK.ConditionExpression();
                fe.Conditions[9].AttributeName = "address2_telephone2";
                fe.Conditions[9].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[9].Values = new string[1];
                fe.Conditions[9].Values[0] = tel;

                fe.Conditions[10] = new CRM3SDK.ConditionExpression();
                fe.Conditions[10].AttributeName = "address2_telephone3";
                fe.Conditions[10].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[10].Values = new string[1];
                fe.Conditions[10].Values[0] = tel;
            }
            else if (entity == CRM3SDK.EntityName.lead.ToString())
            {
                // Leads: three main phones, mobile and pager, with no address phones.
                fe.Conditions = new CRM3SDK.ConditionExpression[5];

                fe.Conditions[0] = new CRM3SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "telephone1";
                fe.Conditions[0].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = tel;

                fe.Conditions[1] = new CRM3SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "telephone2";
                fe.Conditions[1].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = tel;

                fe.Conditions[2] = new CRM3SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "telephone3";
                fe.Conditions[2].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = tel;

                fe.Conditions[3] = new CRM3SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "mobilephone";
                fe.Conditions[3].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = tel;

                fe.Conditions[4] = new CRM3SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "pager";
                fe.Conditions[4].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = tel;
            }
            return fe;
        }

        /// <summary>
        /// Builds an OR filter that matches the text as a substring of any of sixteen address
        /// fields, eight per address: three lines, city, county, state or province, postal code and
        /// country. The same fields are used for every entity type.
        /// </summary>
        CRM3SDK.FilterExpression fe3Where(string addr)
        {
            // Surrounding % make LIKE match the text anywhere in a field; Where=Park becomes
            // %Park%.
            addr = "%" + addr + "%";
            CRM3SDK.FilterExpression fe = new CRM3SDK.FilterExpression();
            fe.FilterOperator = CRM3SDK.LogicalOperator.Or;
            fe.Conditions = new CRM3SDK.ConditionExpression[16];

            fe.Conditions[0] = new CRM3SDK.ConditionExpression();
            fe.Conditions[0].AttributeName = "address1_line1";
            fe.Conditions[0].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[0].Values = new string[1];
            fe.Conditions[0].Values[0] = addr;

            fe.Conditions[1] = new CRM3SDK.ConditionExpression();
            fe.Conditions[1].AttributeName = "address1_line2";
            fe.Conditions[1].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[1].Values = new string[1];
            fe.Conditions[1].Values[0] = addr;

            fe.Conditions[2] = new CRM3SDK.ConditionExpression();
            fe.Conditions[2].AttributeName = "address1_line3";
            fe.Conditions[2].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[2].Values = new string[1];
            fe.Conditions[2].Values[0] = addr;

            fe.Conditions[3] = new CRM3SDK.ConditionExpression();
            fe.Conditions[3].AttributeName = "address1_city";
            fe.Conditions[3].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[3].Values = new string[1];
            fe.Conditions[3].Values[0] = addr;

            fe.Conditions[4] = new CRM3SDK.ConditionExpression();
            fe.Conditions[4].AttributeName = "address1_county";
            fe.Conditions[4].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[4].Values = new string[1];
            fe.Conditions[4].Values[0] = addr;

            fe.Conditions[5] = new CRM3SDK.ConditionExpression();
            fe.Conditions[5].AttributeName = "address1_stateorprovince";
            fe.Conditions[5].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[5].Values = new string[1];
            fe.Conditions[5].Values[0] = addr;

            fe.Conditions[6] = new CRM3SDK.ConditionExpression();
            fe.Conditions[6].AttributeName = "address1_postalcode";
            fe.Conditions[6].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[6].Values = new string[1];
            fe.Conditions[6].Values[0] = addr;

            fe.Conditions[7] = new CRM3SDK.ConditionExpression();
            fe.Conditions[7].AttributeName = "address1_country";
            fe.Conditions[7].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[7].Values = new string[1];
            fe.Conditions[7].Values[0] = addr;

            // From here the same eight fields repeat for the second address.
            fe.Conditions[8] = new CRM3SDK.ConditionExpression();
            fe.Conditions[8].AttributeName = "address2_line1";
            fe.Conditions[8].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[8].Values = new string[1];
            fe.Conditions[8].Values[0] = addr;

            fe.Conditions[9] = new CRM3SDK.ConditionExpression();
            fe.Conditions[9].AttributeName = "address2_line2";
            fe.Conditions[9].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[9].Values = new string[1];
            fe.Conditions[9].Values[0] = addr;

            fe.Conditions[10] = new CRM3SDK.ConditionExpression();
            fe.Conditions[10].AttributeName = "address2_line3";
            fe.Conditions[10].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[10].Values = new string[1];
            fe.Conditions[10].Values[0] = addr;

            fe.Conditions[11] = new CRM3SDK.ConditionExpression();
            fe.Conditions[11].AttributeName = "address2_city";
            fe.Conditions[11].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[11].Values = new string[1];
            fe.Conditions[11].Values[0] = addr;

            fe.Conditions[12] = new CRM3SDK.ConditionExpression();
            fe.Conditions[12].AttributeName = "address2_county";
            fe.Conditions[12].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[12].Values = new string[1];
            fe.Conditions[12].Values[0] = addr;

            fe.Conditions[13] = new CRM3SDK.ConditionExpression();
            fe.Conditions[13].AttributeName = "address2_stateorprovince";
            fe.Conditions[13].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[13].Values = new string[1];
            fe.Conditions[13].Values[0] = addr;

            fe.Conditions[14] = new CRM3SDK.ConditionExpression();
            fe.Conditions[14].AttributeName = "address2_postalcode";
            fe.Conditions[14].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[14].Values = new string[1];
            fe.Conditions[14].Values[0] = addr;

            fe.Conditions[15] = new CRM3SDK.ConditionExpression();
            fe.Conditions[15].AttributeName = "address2_country";
            fe.Conditions[15].Operator = CRM3SDK.ConditionOperator.Like;
            fe.Conditions[15].Values = new string[1];
            fe.Conditions[15].Values[0] = addr;
            return fe;
        }

        /// <summary>
        /// Builds an OR filter on name fields as substring matches. Accounts match name, other
        /// entity types match fullname, and leads also match companyname.
        /// </summary>
        CRM3SDK.FilterExpression fe3Who(string who, string entity)
        {
            CRM3SDK.FilterExpression fe = new CRM3SDK.FilterExpression();
            fe.FilterOperator = CRM3SDK.LogicalOperator.Or;
            // Leads get a second slot, for companyname; slot 0 is filled below for every type.
            if (entity == CRM3SDK.EntityName.lead.ToString())
            {
                fe.Conditions = new CRM3SDK.ConditionExpression[2];

                fe.Conditions[1] = new CRM3SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "companyname";
                fe.Conditions[1].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = "%" + who + "%";
            }
            else
            {
                // Every other entity type gets a single slot, which receives the name condition
                // below.
                fe.Conditions = new CRM3SDK.ConditionExpression[1];
            }

            // Accounts have no fullname, so their name field is tested instead.
            if (entity != CRM3SDK.EntityName.account.ToString())
            {
                fe.Conditions[0] = new CRM3SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "fullname";
                fe.Conditions[0].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = "%" + who + "%";
            }
            else
            {
                fe.Conditions[0] = new CRM3SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "name";
                fe.Conditions[0].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = "%" + who + "%";
            }

            return fe;
        }

        /// <summary>
        /// Builds an OR filter for free-text search over eight fields chosen by entity. Non-user
        /// types share website, three e-mail addresses, description and fax. Contacts add job title
        /// and department, leads job title and subject, and all others account number and ticker
        /// symbol. Users use eight user-only fields.
        /// </summary>
        CRM3SDK.FilterExpression fe3What(string what, string entity)
        {
            // Wrapped in % so any field containing the text matches.
            what = "%" + what + "%";
            CRM3SDK.FilterExpression fe = new CRM3SDK.FilterExpression();
            fe.FilterOperator = CRM3SDK.LogicalOperator.Or;
            fe.Conditions = new CRM3SDK.ConditionExpression[8];
            // Any name other than systemuser takes this branch, so an unknown name gets the shared
            // fields plus the account fields.
            if (entity != CRM3SDK.EntityName.systemuser.ToString())
            {
                fe.Conditions[0] = new CRM3SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "websiteurl";
                fe.Conditions[0].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = what;

                fe.Conditions[1] = new CRM3SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "emailaddress1";
                fe.Conditions[1].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = what;

                fe.Conditions[2] = new CRM3SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "emailaddress2";
                fe.Conditions[2].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = what;

                fe.Conditions[3] = new CRM3SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "emailaddress3";
                fe.Conditions[3].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = what;

                fe.Conditions[4] = new CRM3SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "description";
                fe.Conditions[4].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = what;

                fe.Conditions[5] = new CRM3SDK.ConditionExpression();
                fe.Conditions[5].AttributeName = "fax";
                fe.Conditions[5].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[5].Values = new string[1];
                fe.Conditions[5].Values[0] = what;

                // Contacts and leads share job title in slot 6 and differ only in slot 7.
                if (entity == CRM3SDK.EntityName.contact.ToString() || entity == CRM3SDK.EntityName.lead.ToString())
                {
                    fe.Conditions[6] = new CRM3SDK.ConditionExpression();
                    fe.Conditions[6].AttributeName = "jobtitle";
                    fe.Conditions[6].Operator = CRM3SDK.ConditionOperator.Like;
                    fe.Conditions[6].Values = new string[1];
                    fe.Conditions[6].Values[0] = what;

                    if (entity == CRM3SDK.EntityName.contact.ToString())
                    {
                        fe.Conditions[7] = new CRM3SDK.ConditionExpression();
                        fe.Conditions[7].AttributeName = "department";
                        fe.Conditions[7].Operator = CRM3SDK.ConditionOperator.Like;
                        fe.Conditions[7].Values = new string[1];
                        fe.Conditions[7].Values[0] = what;
                    }
                    else
                    {
                        fe.Conditions[7] = new CRM3SDK.ConditionExpression();
                        fe.Conditions[7].AttributeName = "subject";
                        fe.Conditions[7].Operator = CRM3SDK.ConditionOperator.Like;
                        fe.Conditions[7].Values = new string[1];
                        fe.Conditions[7].Values[0] = what;
                    }
                }
                else
                {
                    // Remaining types, accounts among them, fill slots 6 and 7 with account number
                    // and ticker symbol.
                    fe.Conditions[6] = new CRM3SDK.ConditionExpression();
                    fe.Conditions[6].AttributeName = "accountnumber";
                    fe.Conditions[6].Operator = CRM3SDK.ConditionOperator.Like;
                    fe.Conditions[6].Values = new string[1];
                    fe.Conditions[6].Values[0] = what;

                    fe.Conditions[7] = new CRM3SDK.ConditionExpression();
                    fe.Conditions[7].AttributeName = "tickersymbol";
                    fe.Conditions[7].Operator = CRM3SDK.ConditionOperator.Like;
                    fe.Conditions[7].Values = new string[1];
                    fe.Conditions[7].Values[0] = what;
                }
            }
            else
            {
                // Users lack the shared fields, so all eight slots hold user-only fields.
                fe.Conditions[0] = new CRM3SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "domainname";
                fe.Conditions[0].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = what;

                fe.Conditions[1] = new CRM3SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "internalemailaddress";
                fe.Conditions[1].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = what;

                fe.Conditions[2] = new CRM3SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "jobtitle";
                fe.Conditions[2].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = what;

                fe.Conditions[3] = new CRM3SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "mobilealertemail";
                fe.Conditions[3].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = what;

                fe.Conditions[4] = new CRM3SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "personalemailaddress";
                fe.Conditions[4].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = what;

                fe.Conditions[5] = new CRM3SDK.ConditionExpression();
                fe.Conditions[5].AttributeName = "photourl";
                fe.Conditions[5].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[5].Values = new string[1];
                fe.Conditions[5].Values[0] = what;

                fe.Conditions[6] = new CRM3SDK.ConditionExpression();
                fe.Conditions[6].AttributeName = "skills";
                fe.Conditions[6].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[6].Values = new string[1];
                fe.Conditions[6].Values[0] = what;

                fe.Conditions[7] = new CRM3SDK.ConditionExpression();
                fe.Conditions[7].AttributeName = "windowsliveid";
                fe.Conditions[7].Operator = CRM3SDK.ConditionOperator.Like;
                fe.Conditions[7].Values = new string[1];
                fe.Conditions[7].Values[0] = what;
            }

            return fe;
        }

        /// <summary>
        /// CRM 4 counterpart of fe3Tel with the same field lists and counts. Entity names here are
        /// compared ignoring case.
        /// </summary>
        CRM4SDK.FilterExpression fe4Tel(string tel, string entity)
        {
            CRM4SDK.FilterExpression fe = new CRM4SDK.FilterExpression();
            fe.FilterOperator = CRM4SDK.LogicalOperator.Or;
            if (CRM4SDK.EntityName.systemuser.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                fe.Conditions = new CRM4SDK.ConditionExpression[4];

                fe.Conditions[0] = new CRM4SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "mobilephone";
                fe.Conditions[0].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = tel;

                fe.Conditions[1] = new CRM4SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "homephone";
                fe.Conditions[1].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = tel;

                fe.Conditions[2] = new CRM4SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "address1_telephone2";
                fe.Conditions[2].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = tel;

                fe.Conditions[3] = new CRM4SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "address1_telephone1";
                fe.Conditions[3].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = tel;
            }
            else if (CRM4SDK.EntityName.account.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                // Accounts: nine phone fields, as on the CRM 3 path.
                fe.Conditions = new CRM4SDK.ConditionExpression[9];

                fe.Conditions[0] = new CRM4SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "telephone1";
                fe.Conditions[0].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = tel;

                fe.Conditions[1] = new CRM4SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "telephone2";
                fe.Conditions[1].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = tel;

                fe.Conditions[2] = new CRM4SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "telephone3";
                fe.Conditions[2].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = tel;

                fe.Conditions[3] = new CRM4SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "address1_telephone1";
                fe.Conditions[3].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = tel;

                fe.Conditions[4] = new CRM4SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "address1_telephone2";
                fe.Conditions[4].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = tel;

                fe.Conditions[5] = new CRM4SDK.ConditionExpression();
                fe.Conditions[5].AttributeName = "address1_telephone3";
                fe.Conditions[5].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[5].Values = new string[1];
                fe.Conditions[5].Values[0] = tel;

                fe.Conditions[6] = new CRM4SDK.ConditionExpression();
                fe.Conditions[6].AttributeName = "address2_telephone1";
                fe.Conditions[6].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[6].Values = new string[1];
                fe.Conditions[6].Values[0] = tel;

                fe.Conditions[7] = new CRM4SDK.ConditionExpression();
                fe.Conditions[7].AttributeName = "address2_telephone2";
                fe.Conditions[7].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[7].Values = new string[1];
                fe.Conditions[7].Values[0] = tel;

                fe.Conditions[8] = new CRM4SDK.ConditionExpression();
                fe.Conditions[8].AttributeName = "address2_telephone3";
                fe.Conditions[8].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[8].Values = new string[1];
                fe.Conditions[8].Values[0] = tel;
            }
            else if (CRM4SDK.EntityName.contact.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                // Contacts: eleven phone fields, as on the CRM 3 path.
                fe.Conditions = new CRM4SDK.ConditionExpression[11];

                fe.Conditions[0] = new CRM4SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "telephone1";
                fe.Conditions[0].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = tel;

                fe.Conditions[1] = new CRM4SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "telephone2";
                fe.Conditions[1].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = tel;

                fe.Conditions[2] = new CRM4SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "telephone3";
                fe.Conditions[2].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = tel;

                fe.Conditions[3] = new CRM4SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "mobilephone";
                fe.Conditions[3].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = tel;

                fe.Conditions[4] = new CRM4SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "pager";
                fe.Conditions[4].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = tel;

                fe.Conditions[5] = new CRM4SDK.ConditionExpression();
                fe.Conditions[5].AttributeName = "address1_telephone1";
                fe.Conditions[5].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[5].Values = new string[1];
                fe.Conditions[5].Values[0] = tel;

                fe.Conditions[6] = new CRM4SDK.ConditionExpression();
                fe.Conditions[6].AttributeName = "address1_telephone2";
                fe.Conditions[6].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[6].Values = new string[1];
                fe.Conditions[6].Values[0] = tel;

                fe.Conditions[7] = new CRM4SDK.ConditionExpression();
                fe.Conditions[7].AttributeName = "address1_telephone3";
                fe.Conditions[7].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[7].Values = new string[1];
                fe.Conditions[7].Values[0] = tel;

                fe.Conditions[8] = new CRM4SDK.ConditionExpression();
                fe.Conditions[8].AttributeName = "address2_telephone1";
                fe.Conditions[8].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[8].Values = new string[1];
                fe.Conditions[8].Values[0] = tel;

                fe.Conditions[9] = new CRM4SDK.ConditionExpression();
                fe.Conditions[9].AttributeName = "address2_telephone2";
                fe.Conditions[9].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[9].Values = new string[1];
                fe.Conditions[9].Values[0] = tel;

                fe.Conditions[10] = new CRM4SDK.ConditionExpression();
                fe.Conditions[10].AttributeName = "address2_telephone3";
                fe.Conditions[10].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[10].Values = new string[1];
                fe.Conditions[10].Values[0] = tel;
            }
            else if (CRM4SDK.EntityName.lead.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                // Leads: five phone fields, as on the CRM 3 path.
                fe.Conditions = new CRM4SDK.ConditionExpression[5];

                fe.Conditions[0] = new CRM4SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "telephone1";
                fe.Conditions[0].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = tel;

                fe.Conditions[1] = new CRM4SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "telephone2";
                fe.Conditions[1].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = tel;

                fe.Conditions[2] = new CRM4SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "telephone3";
                fe.Conditions[2].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = tel;

                fe.Conditions[3] = new CRM4SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "mobilephone";
                fe.Conditions[3].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = tel;

                fe.Conditions[4] = new CRM4SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "pager";
                fe.Conditions[4].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = tel;
            }
            return fe;
        }

        /// <summary>
        /// CRM 4 counterpart of fe3Where, with the same sixteen address fields and the same %text%
        /// pattern.
        /// </summary>
        CRM4SDK.FilterExpression fe4Where(string addr)
        {
            addr = "%" + addr + "%";
            CRM4SDK.FilterExpression fe = new CRM4SDK.FilterExpression();
            fe.FilterOperator = CRM4SDK.LogicalOperator.Or;
            fe.Conditions = new CRM4SDK.ConditionExpression[16];

            fe.Conditions[0] = new CRM4SDK.ConditionExpression();
            fe.Conditions[0].AttributeName = "address1_line1";
            fe.Conditions[0].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[0].Values = new string[1];
            fe.Conditions[0].Values[0] = addr;

            fe.Conditions[1] = new CRM4SDK.ConditionExpression();
            fe.Conditions[1].AttributeName = "address1_line2";
            fe.Conditions[1].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[1].Values = new string[1];
            fe.Conditions[1].Values[0] = addr;

            fe.Conditions[2] = new CRM4SDK.ConditionExpression();
            fe.Conditions[2].AttributeName = "address1_line3";
            fe.Conditions[2].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[2].Values = new string[1];
            fe.Conditions[2].Values[0] = addr;

            fe.Conditions[3] = new CRM4SDK.ConditionExpression();
            fe.Conditions[3].AttributeName = "address1_city";
            fe.Conditions[3].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[3].Values = new string[1];
            fe.Conditions[3].Values[0] = addr;

            fe.Conditions[4] = new CRM4SDK.ConditionExpression();
            fe.Conditions[4].AttributeName = "address1_county";
            fe.Conditions[4].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[4].Values = new string[1];
            fe.Conditions[4].Values[0] = addr;

            fe.Conditions[5] = new CRM4SDK.ConditionExpression();
            fe.Conditions[5].AttributeName = "address1_stateorprovince";
            fe.Conditions[5].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[5].Values = new string[1];
            fe.Conditions[5].Values[0] = addr;

            fe.Conditions[6] = new CRM4SDK.ConditionExpression();
            fe.Conditions[6].AttributeName = "address1_postalcode";
            fe.Conditions[6].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[6].Values = new string[1];
            fe.Conditions[6].Values[0] = addr;

            fe.Conditions[7] = new CRM4SDK.ConditionExpression();
            fe.Conditions[7].AttributeName = "address1_country";
            fe.Conditions[7].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[7].Values = new string[1];
            fe.Conditions[7].Values[0] = addr;

            fe.Conditions[8] = new CRM4SDK.ConditionExpression();
            fe.Conditions[8].AttributeName = "address2_line1";
            fe.Conditions[8].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[8].Values = new string[1];
            fe.Conditions[8].Values[0] = addr;

            fe.Conditions[9] = new CRM4SDK.ConditionExpression();
            fe.Conditions[9].AttributeName = "address2_line2";
            fe.Conditions[9].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[9].Values = new string[1];
            fe.Conditions[9].Values[0] = addr;

            fe.Conditions[10] = new CRM4SDK.ConditionExpression();
            fe.Conditions[10].AttributeName = "address2_line3";
            fe.Conditions[10].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[10].Values = new string[1];
            fe.Conditions[10].Values[0] = addr;

            fe.Conditions[11] = new CRM4SDK.ConditionExpression();
            fe.Conditions[11].AttributeName = "address2_city";
            fe.Conditions[11].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[11].Values = new string[1];
            fe.Conditions[11].Values[0] = addr;

            fe.Conditions[12] = new CRM4SDK.ConditionExpression();
            fe.Conditions[12].AttributeName = "address2_county";
            fe.Conditions[12].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[12].Values = new string[1];
            fe.Conditions[12].Values[0] = addr;

            fe.Conditions[13] = new CRM4SDK.ConditionExpression();
            fe.Conditions[13].AttributeName = "address2_stateorprovince";
            fe.Conditions[13].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[13].Values = new string[1];
            fe.Conditions[13].Values[0] = addr;

            fe.Conditions[14] = new CRM4SDK.ConditionExpression();
            fe.Conditions[14].AttributeName = "address2_postalcode";
            fe.Conditions[14].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[14].Values = new string[1];
            fe.Conditions[14].Values[0] = addr;

            fe.Conditions[15] = new CRM4SDK.ConditionExpression();
            fe.Conditions[15].AttributeName = "address2_country";
            fe.Conditions[15].Operator = CRM4SDK.ConditionOperator.Like;
            fe.Conditions[15].Values = new string[1];
            fe.Conditions[15].Values[0] = addr;
            return fe;
        }

        /// <summary>
        /// CRM 4 counterpart of fe3Who: name for accounts, fullname for others and companyname as
        /// well for leads, with entity names compared ignoring case.
        /// </summary>
        CRM4SDK.FilterExpression fe4Who(string who, string entity)
        {
            CRM4SDK.FilterExpression fe = new CRM4SDK.FilterExpression();
            fe.FilterOperator = CRM4SDK.LogicalOperator.Or;
            if (CRM4SDK.EntityName.lead.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                fe.Conditions = new CRM4SDK.ConditionExpression[2];

                fe.Conditions[1] = new CRM4SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "companyname";
                fe.Conditions[1].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = "%" + who + "%";
            }
            else
            {
                fe.Conditions = new CRM4SDK.ConditionExpression[1];
            }

            // Accounts, matched ignoring case, use name instead of fullname.
            if (!CRM4SDK.EntityName.account.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                fe.Conditions[0] = new CRM4SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "fullname";
                fe.Conditions[0].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = "%" + who + "%";
            }
            else
            {
                fe.Conditions[0] = new CRM4SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "name";
                fe.Conditions[0].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = "%" + who + "%";
            }

            return fe;
        }

        /// <summary>
        /// CRM 4 counterpart of fe3What with the same eight-field choice per entity, with entity
        /// names compared ignoring case.
        /// </summary>
        CRM4SDK.FilterExpression fe4What(string what, string entity)
        {
            what = "%" + what + "%";
            CRM4SDK.FilterExpression fe = new CRM4SDK.FilterExpression();
            fe.FilterOperator = CRM4SDK.LogicalOperator.Or;
            fe.Conditions = new CRM4SDK.ConditionExpression[8];
            // Any name other than systemuser takes the shared-field branch.
            if (!CRM4SDK.EntityName.systemuser.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
            {
                fe.Conditions[0] = new CRM4SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "websiteurl";
                fe.Conditions[0].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = what;

                fe.Conditions[1] = new CRM4SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "emailaddress1";
                fe.Conditions[1].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = what;

                fe.Conditions[2] = new CRM4SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "emailaddress2";
                fe.Conditions[2].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = what;

                fe.Conditions[3] = new CRM4SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "emailaddress3";
                fe.Conditions[3].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = what;

                fe.Conditions[4] = new CRM4SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "description";
                fe.Conditions[4].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = what;

                fe.Conditions[5] = new CRM4SDK.ConditionExpression();
                fe.Conditions[5].AttributeName = "fax";
                fe.Conditions[5].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[5].Values = new string[1];
                fe.Conditions[5].Values[0] = what;

                if (CRM4SDK.EntityName.contact.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase) || CRM4SDK.EntityName.lead.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
                {
                    fe.Conditions[6] = new CRM4SDK.ConditionExpression();
                    fe.Conditions[6].AttributeName = "jobtitle";
                    fe.Conditions[6].Operator = CRM4SDK.ConditionOperator.Like;
                    fe.Conditions[6].Values = new string[1];
                    fe.Conditions[6].Values[0] = what;

                    if (CRM4SDK.EntityName.contact.ToString().Equals(entity, StringComparison.OrdinalIgnoreCase))
                    {
                        fe.Conditions[7] = new CRM4SDK.ConditionExpression();
                        fe.Conditions[7].AttributeName = "department";
                        fe.Conditions[7].Operator = CRM4SDK.ConditionOperator.Like;
                        fe.Conditions[7].Values = new string[1];
                        fe.Conditions[7].Values[0] = what;
                    }
                    else
                    {
                        fe.Conditions[7] = new CRM4SDK.ConditionExpression();
                        fe.Conditions[7].AttributeName = "subject";
                        fe.Conditions[7].Operator = CRM4SDK.ConditionOperator.Like;
                        fe.Conditions[7].Values = new string[1];
                        fe.Conditions[7].Values[0] = what;
                    }
                }
                else
                {
                    fe.Conditions[6] = new CRM4SDK.ConditionExpression();
                    fe.Conditions[6].AttributeName = "accountnumber";
                    fe.Conditions[6].Operator = CRM4SDK.ConditionOperator.Like;
                    fe.Conditions[6].Values = new string[1];
                    fe.Conditions[6].Values[0] = what;

                    fe.Conditions[7] = new CRM4SDK.ConditionExpression();
                    fe.Conditions[7].AttributeName = "tickersymbol";
                    fe.Conditions[7].Operator = CRM4SDK.ConditionOperator.Like;
                    fe.Conditions[7].Values = new string[1];
                    fe.Conditions[7].Values[0] = what;
                }
            }
            else
            {
                fe.Conditions[0] = new CRM4SDK.ConditionExpression();
                fe.Conditions[0].AttributeName = "domainname";
                fe.Conditions[0].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[0].Values = new string[1];
                fe.Conditions[0].Values[0] = what;

                fe.Conditions[1] = new CRM4SDK.ConditionExpression();
                fe.Conditions[1].AttributeName = "internalemailaddress";
                fe.Conditions[1].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[1].Values = new string[1];
                fe.Conditions[1].Values[0] = what;

                fe.Conditions[2] = new CRM4SDK.ConditionExpression();
                fe.Conditions[2].AttributeName = "jobtitle";
                fe.Conditions[2].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[2].Values = new string[1];
                fe.Conditions[2].Values[0] = what;

                fe.Conditions[3] = new CRM4SDK.ConditionExpression();
                fe.Conditions[3].AttributeName = "mobilealertemail";
                fe.Conditions[3].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[3].Values = new string[1];
                fe.Conditions[3].Values[0] = what;

                fe.Conditions[4] = new CRM4SDK.ConditionExpression();
                fe.Conditions[4].AttributeName = "personalemailaddress";
                fe.Conditions[4].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[4].Values = new string[1];
                fe.Conditions[4].Values[0] = what;

                fe.Conditions[5] = new CRM4SDK.ConditionExpression();
                fe.Conditions[5].AttributeName = "photourl";
                fe.Conditions[5].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[5].Values = new string[1];
                fe.Conditions[5].Values[0] = what;

                fe.Conditions[6] = new CRM4SDK.ConditionExpression();
                fe.Conditions[6].AttributeName = "skills";
                fe.Conditions[6].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[6].Values = new string[1];
                fe.Conditions[6].Values[0] = what;

                fe.Conditions[7] = new CRM4SDK.ConditionExpression();
                fe.Conditions[7].AttributeName = "windowsliveid";
                fe.Conditions[7].Operator = CRM4SDK.ConditionOperator.Like;
                fe.Conditions[7].Values = new string[1];
                fe.Conditions[7].Values[0] = what;
            }

            return fe;
        }

        /// <summary>
        /// Searches CRM 3 across the four entity types in a fixed order: contacts, accounts, leads,
        /// users. The non-empty criteria are combined with AND, and pages are read until enough
        /// matches are collected. When a phone pattern is given, each returned record is checked
        /// again by test3FuzzyTel before it counts. Returns SUCCESS with a packet that holds an
        /// Entities packet, or FAILURE DATAERROR when nothing matched. The configured entity list
        /// is not read here.
        /// </summary>
        dbResult find3(string sWho, string sWhere, string sWhat, string sTel, int iLimit)
        {
            // Created on the first match only, so a null at the end means no record matched.
            dbPacket entities = null;
            int count = 0;

            // The loop counter picks the entity type in the order given in the trailing comment.
            for (int type = 1; type <= 4; type++) // 1=contacts, 2=accounts, 3=leads, 4=users
            {
                CRM3SDK.QueryExpression query = new CRM3SDK.QueryExpression();
                query.ColumnSet = new CRM3SDK.AllColumns();

                query.Criteria = new CRM3SDK.FilterExpression();
                // Top-level AND: a record must satisfy every criterion group given, while the
                // fields inside each group are ORed.
                query.Criteria.FilterOperator = CRM3SDK.LogicalOperator.And;
                switch (type)
                {
                    case 1:
                        query.EntityName = CRM3SDK.EntityName.contact.ToString();
                        break;
                    case 2:
                        query.EntityName = CRM3SDK.EntityName.account.ToString();
                        break;
                    case 3:
                        query.EntityName = CRM3SDK.EntityName.lead.ToString();
                        break;
                    case 4:
                        query.EntityName = CRM3SDK.EntityName.systemuser.ToString();
                        break;
                }

                // Each non-empty criterion adds one sub-filter. With no criteria at all the filter
                // list stays empty.
                CRM3SDK.FilterExpression[] fe = new CRM3SDK.FilterExpression[0];
                if (sTel != "")
                {
                    Array.Resize<CRM3SDK.FilterExpression>(ref fe, fe.Length + 1);
                    // The phone filter depends on the entity type because each type has different
                    // phone fields.
                    fe[fe.Length - 1] = fe3Tel(sTel, query.EntityName);
                }
                if (sWhere != "")
                {
                    Array.Resize<CRM3SDK.FilterExpression>(ref fe, fe.Length + 1);
                    // The address filter uses the same fields for every type.
                    fe[fe.Length - 1] = fe3Where(sWhere);
                }
                if (sWhat != "")
                {
                    Array.Resize<CRM3SDK.FilterExpression>(ref fe, fe.Length + 1);
                    fe[fe.Length - 1] = fe3What(sWhat, query.EntityName);
                }
                if (sWho != "")
                {
                    Array.Resize<CRM3SDK.FilterExpression>(ref fe, fe.Length + 1);
                    fe[fe.Length - 1] = fe3Who(sWho, query.EntityName);
                }
                query.Criteria.Filters = fe;

                query.PageInfo = new CRM3SDK.PagingInfo();
                query.PageInfo.PageNumber = 1;
                // The page size equals the requested limit, so a single page can fill the result.
                query.PageInfo.Count = iLimit;

                // Get the entities in a page loop
                CRM3SDK.BusinessEntityCollection response;
                do
                {
                    try
                    {
                        response = this.svc3.RetrieveMultiple(query);
                    }
                    catch (SoapException e)
                    {
                        response = null;
                        AddLogRow("RetrieveMultiple failed. SOAP exception: " + e.Detail.OuterXml);
                    }
                    catch (System.Exception e)
                    {
                        response = null;
                        AddLogRow("RetrieveMultiple failed. Exception: " + e.Message);
                    }

                    // A failed request ends the paging for this entity type only; the search then
                    // goes on with the next type.
                    if (response == null)
                    {
                        break;
                    }
                    if (response.BusinessEntities.Length > 0)
                    {
                        foreach (CRM3SDK.BusinessEntity ent in response.BusinessEntities)
                        {
                            if (sTel != "")
                            {
                                // The LIKE pattern lets the digits be separated by anything, so
                                // each record is checked again: the digits of one of its phone
                                // fields must contain the searched digits as one unbroken run.
                                if (this.test3FuzzyTel(sTel, ent, query.EntityName))
                                {
                                    if (entities == null)
                                    {
                                        entities = new dbPacket("Entities", "");
                                    }
                                    count += 1;
                                    // Search results use the shorter search packet, not the full
                                    // cache form.
                                    entities.SubPackets.Add(get3ContactForSearch(ent, query.EntityName));
                                }
                            }
                            else
                            {
                                if (entities == null)
                                {
                                    entities = new dbPacket("Entities", "");
                                }
                                count += 1;
                                entities.SubPackets.Add(get3ContactForSearch(ent, query.EntityName));
                            }
                        }
                        // The limit is tested after each whole page and again after each entity
                        // type below.
                        if (count >= iLimit)
                        {
                            break;
                        }
                    }
                    // The paging cookie from the last response goes with the next page number, so
                    // the server continues where it stopped.
                    query.PageInfo.PageNumber += 1;
                    query.PageInfo.PagingCookie = response.PagingCookie;
                    // Check if there are more record, and we haven't stepped over the limit yet
                } while (response.MoreRecords && count < iLimit);

                // Once enough matches are collected, the remaining entity types are skipped.
                if (count >= iLimit)
                {
                    break;
                }
            }

            if (entities == null)
            {
                // No match in any type is reported as a failure rather than an empty success.
                return new dbResult("FAILURE", "DATAERROR", "No results");
            }
            else
            {
                // The Entities packet is nested inside a container packet for the result.
                dbPacket pack = new dbPacket("packet", "");
                pack.SubPackets.Add(entities);
                return new dbResult("SUCCESS", pack);
            }
        }

        /// <summary>
        /// CRM 4 search, like find3 except that the entity types and their order come from the
        /// Entities list in the configuration, and phone matches are checked by test4FuzzyTel. A
        /// configured name other than the four known group names leaves the query's entity name
        /// unset.
        /// </summary>
        dbResult find4(string sWho, string sWhere, string sWhat, string sTel, int iLimit)
        {
            dbPacket entities = null;
            int count = 0;

            // The configuration order decides which entity types fill the limit first.
            foreach (dbPacket usePack in this.m_config.get_SubPacket("Entities", false).SubPackets)
            {
                CRM4SDK.QueryExpression query = new CRM4SDK.QueryExpression();
                query.ColumnSet = new CRM4SDK.AllColumns();

                query.Criteria = new CRM4SDK.FilterExpression();
                query.Criteria.FilterOperator = CRM4SDK.LogicalOperator.And;
				// Group names from the configuration are matched ignoring case and mapped to
				// schema names.
				switch (usePack.Name.ToLower())
                {
					case "contacts":
                        query.EntityName = CRM4SDK.EntityName.contact.ToString();
                        break;
					case "accounts":
                        query.EntityName = CRM4SDK.EntityName.account.ToString();
                        break;
					case "leads":
                        query.EntityName = CRM4SDK.EntityName.lead.ToString();
                        break;
					case "users":
                        query.EntityName = CRM4SDK.EntityName.systemuser.ToString();
                        break;
                }

                // Criteria are added as in find3, using the CRM 4 filter builders.
                CRM4SDK.FilterExpression[] fe = new CRM4SDK.FilterExpression[0];
                if (sTel != "")
                {
                    Array.Resize<CRM4SDK.FilterExpression>(ref fe, fe.Length + 1);
                    fe[fe.Length - 1] = fe4Tel(sTel, query.EntityName);
                }
                if (sWhere != "")
                {
                    Array.Resize<CRM4SDK.FilterExpression>(ref fe, fe.Length + 1);
                    fe[fe.Length - 1] = fe4Where(sWhere);
                }
                if (sWhat != "")
                {
                    Array.Resize<CRM4SDK.FilterExpression>(ref fe, fe.Length + 1);
                    fe[fe.Length - 1] = fe4What(sWhat, query.EntityName);
                }
                if (sWho != "")
                {
                    Array.Resize<CRM4SDK.FilterExpression>(ref fe, fe.Length + 1);
                    fe[fe.Length - 1] = fe4Who(sWho, query.EntityName);
                }
                query.Criteria.Filters = fe;

                query.PageInfo = new CRM4SDK.PagingInfo();
                query.PageInfo.PageNumber = 1;
                // The page size is the requested limit, as in find3.
                query.PageInfo.Count = iLimit;

                // Get the entities in a page loop
                CRM4SDK.BusinessEntityCollection response;
                do
                {
                    try
                    {
                        // Each page request is logged with its entity name.
                        AddLogRow(string.Format("Running query on {0}", query.EntityName), true);
                        response = this.svc4.RetrieveMultiple(query);
                    }
                    catch (SoapException e)
                    {
                        AddLogRow("Soap exception: " + e.ToString(), true);
                        response = null;
                        AddLogRow("RetrieveMultiple failed. SOAP exception: " + e.Detail.OuterXml);
                    }
                    catch (System.Exception e)
                    {
                        AddLogRow("Exception: " + e.ToString(), true);
                        response = null;
                        AddLogRow("RetrieveMultiple failed. Exception: " + e.Message);
                    }

                    // A failed request ends paging for this entity type; the search goes on with
                    // the next configured type.
                    if (response == null)
                    {
                        break;
                    }
                    if (response.BusinessEntities.Length > 0)
                    {
                        foreach (CRM4SDK.BusinessEntity ent in response.BusinessEntities)
                        {
                            if (sTel != "")
                            {
                                // Same second phone check as find3, on the CRM 4 record types.
                                if (this.test4FuzzyTel(sTel, ent, query.EntityName))
                                {
                                    if (entities == null)
                                    {
                                        entities = new dbPacket("Entities", "");
                                    }
                                    count += 1;
                                    entities.SubPackets.Add(get4ContactForSearch(ent, query.EntityName));
                                }
                            }
                            else
                            {
                                if (entities == null)
                                {
                                    entities = new dbPacket("Entities", "");
                                }
                                count += 1;
                                entities.SubPackets.Add(get4ContactForSearch(ent, query.EntityName));
                            }
                        }
                        if (count >= iLimit)
                        {
                            break;
                        }
                    }
                    query.PageInfo.PageNumber += 1;
                    // The cookie and the next page number continue the same query.
                    query.PageInfo.PagingCookie = response.PagingCookie;
                    // Check if there are more record, and we haven't stepped over the limit yet
                } while (response.MoreRecords && count < iLimit);

                if (count >= iLimit)
                {
                    break;
                }
            }

            // No match in any configured type is reported as a failure.
            if (entities == null)
            {
                return new dbResult("FAILURE", "DATAERROR", "No results");
            }
            else
            {
                dbPacket pack = new dbPacket("packet", "");
                pack.SubPackets.Add(entities);
                return new dbResult("SUCCESS", pack);
            }
        }

        /// <summary>
        /// Entry point for searches. It reads MaxRows, Who, Where, What and Telephone from vars,
        /// caps the row limit at 200, turns the telephone into a LIKE pattern, then calls find3 or
        /// find4. On the 2011 path the whole packet is cloned and handed to the helper.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            dbPacket searchVars;
            if (this.crmVersion == 2011)
            {
                // The packet is cloned under the name searchvars before it goes to the helper.
                searchVars = vars.Clone("searchvars");
                return this.remote.find(searchVars);
            }

            // MaxRows defaults to 1, and a non-numeric value makes Int32.Parse throw. Any limit
            // above 200 becomes 200.
            int iRequestedLimit = Int32.Parse(vars.get_Value("MaxRows", 1).ToString());
            if (iRequestedLimit > 200)
            {
                iRequestedLimit = 200;
            }

            // find3 and find4 compare Who, Where and What with the empty string, and an empty
            // value means that criterion is not used.
            string sWho = vars.get_Value("Who", null).ToString();
            string sWhere = vars.get_Value("Where", null).ToString();
            string sWhat = vars.get_Value("What", null).ToString();
            // cleanTel keeps only the digits, so spaces, dashes, brackets and a leading plus are
            // dropped.
            string sTel = cleanTel(vars.get_Value("Telephone", "").ToString());
            // fuzzify telephone numbers
            if (sTel != "")
            {
                // A leading 0 is dropped only when more than four digits are present; 0301234567
                // becomes 301234567, while 0123 stays as it is.
                if (sTel.Length > 4 && sTel[0] == '0')
                    sTel = sTel.Substring(1); // in case the number doesn't have leading zero

                string sFuzzyTel = "";
                // Each digit is preceded by %, and one more % ends the pattern, so 12345 becomes
                // %1%2%3%4%5% and LIKE matches those digits in order with anything between them.
                foreach (char c in sTel)
                {
                    sFuzzyTel = sFuzzyTel + "%" + c;
                }
                sTel = sFuzzyTel + "%";
            }

            if (this.crmVersion == 3)
            {
                // crmVersion 3 searches with find3; every other value reaching this point searches
                // with find4.
                return find3(sWho, sWhere, sWhat, sTel, iRequestedLimit);
            }
            else
            {
                return find4(sWho, sWhere, sWhat, sTel, iRequestedLimit);
            }
        }

        /// <summary>
        /// Keeps only the ASCII digits 0 to 9, in their original order, and turns null into an
        /// empty string. +49 (30) 123-45 becomes 493012345.
        /// </summary>
        private string cleanTel(string dirtyTel)
        {
            if (dirtyTel == null)
                return string.Empty;

            string clean = "";
            foreach (char c in dirtyTel)
            {
                if ('0' <= c && c <= '9')
                    clean = clean + c;
            }
            return clean;
        }

        /// <summary>
        /// Second-stage phone check for CRM 3 search results. It reduces the pattern to its digits
        /// and returns true if any phone field of the record, also reduced to digits, contains
        /// those digits as one unbroken run. An empty pattern accepts every record, and an entity
        /// name outside the four types rejects it.
        /// </summary>
        bool test3FuzzyTel(string tel, CRM3SDK.BusinessEntity rec, string entityName)
        {
            // tel is the LIKE pattern built by find, so cleanTel removes the % signs again;
            // %1%2%3% becomes 123.
            string fuzzyTel = this.cleanTel(tel);
            string cleanRecTel = "";
            // A pattern with no digits accepts the record without looking at any field.
            if (fuzzyTel == "")
            {
                return true;
            }
            if (entityName == CRM3SDK.EntityName.contact.ToString())
            {
                CRM3SDK.contact con = (CRM3SDK.contact)rec;

                // cleanTel turns a null field into an empty string, so a missing number simply
                // fails the Contains test.
                cleanRecTel = this.cleanTel(con.telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.mobilephone);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.pager);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address1_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address1_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address1_telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address2_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address2_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address2_telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
            }
            // Accounts are checked on the same nine phone fields the LIKE filter used.
            if (entityName == CRM3SDK.EntityName.account.ToString())
            {
                CRM3SDK.account act = (CRM3SDK.account)rec;

                cleanRecTel = this.cleanTel(act.telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address1_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address1_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address1_telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address2_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address2_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address2_telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
            }
            // Leads are checked on their five phone fields.
            if (entityName == CRM3SDK.EntityName.lead.ToString())
            {
                CRM3SDK.lead lead = (CRM3SDK.lead)rec;

                cleanRecTel = this.cleanTel(lead.telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(lead.telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(lead.telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(lead.mobilephone);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(lead.pager);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
            }
            // Users are checked on the same four fields as in their LIKE filter.
            if (entityName == CRM3SDK.EntityName.systemuser.ToString())
            {
                CRM3SDK.systemuser sysusr = (CRM3SDK.systemuser)rec;

                cleanRecTel = this.cleanTel(sysusr.homephone);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(sysusr.mobilephone);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(sysusr.address1_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(sysusr.address1_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
            }
            // No phone field contains the digits, so the record is left out of the results.
            return false;
        }

        /// <summary>
        /// CRM 4 counterpart of test3FuzzyTel with the same fields and the same unbroken-digits
        /// rule, comparing entity names ignoring case.
        /// </summary>
        bool test4FuzzyTel(string tel, CRM4SDK.BusinessEntity rec, string entityName)
        {
            string fuzzyTel = this.cleanTel(tel);
            string cleanRecTel = "";
            // A pattern with no digits accepts every record, as on the CRM 3 path.
            if (fuzzyTel == "")
            {
                return true;
            }
            if (CRM4SDK.EntityName.contact.ToString().Equals(entityName, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.contact con = (CRM4SDK.contact)rec;

                cleanRecTel = this.cleanTel(con.telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.mobilephone);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.pager);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address1_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address1_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address1_telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address2_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address2_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(con.address2_telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
            }
            if (CRM4SDK.EntityName.account.ToString().Equals(entityName, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.account act = (CRM4SDK.account)rec;

                cleanRecTel = this.cleanTel(act.telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address1_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address1_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address1_telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address2_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address2_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(act.address2_telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
            }
            if (CRM4SDK.EntityName.lead.ToString().Equals(entityName, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.lead lead = (CRM4SDK.lead)rec;

                cleanRecTel = this.cleanTel(lead.telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(lead.telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(lead.telephone3);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(lead.mobilephone);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(lead.pager);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
            }
            if (CRM4SDK.EntityName.systemuser.ToString().Equals(entityName, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.systemuser sysusr = (CRM4SDK.systemuser)rec;

                cleanRecTel = this.cleanTel(sysusr.homephone);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(sysusr.mobilephone);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(sysusr.address1_telephone1);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
                cleanRecTel = this.cleanTel(sysusr.address1_telephone2);
                if (fuzzyTel != "" && cleanRecTel.Contains(fuzzyTel))
                    return true;
            }
            // Reached when no field matched or the entity name is not one of the four.
            return false;
        }

        /// <summary>
        /// Builds the shorter packet used in search results: Id, contact type and names, all phone
        /// fields under Telephone, only the address1 city under Address/Business, and e-mail
        /// addresses as one Email value plus two appended Email packets. The Telephone sub-packet
        /// is created before the type checks, so even an unknown type gets one.
        /// </summary>
        dbPacket get3ContactForSearch(CRM3SDK.BusinessEntity ent, string type)
        {
            dbPacket option = new dbPacket(type, "");
            dbPacket option2 = option.get_SubPacket("Telephone", true);

            if (type == CRM3SDK.EntityName.contact.ToString())
            {
                CRM3SDK.contact con = (CRM3SDK.contact)ent;
                // Id uses the same entity:{guid} form as the cache packets, so a search result can
                // be passed to actShowContact and getContactData.
                option.set_Value("Id", null, type + ":" + con.contactid.Value.ToString("B"));
                option.set_Value("ContactType", null, "Contact");
                option.set_Value("ContactName", null, con.fullname);
                if (con.parentcustomerid != null)
                {
                    option.set_Value("CompanyName", null, con.parentcustomerid.name);
                }
                option2.set_Value("Phone1", null, con.telephone1);
                option2.set_Value("Phone2", null, con.telephone2);
                option2.set_Value("Phone3", null, con.telephone3);
                option2.set_Value("Mobile", null, con.mobilephone);
                option2.set_Value("Pager", null, con.pager);
                // Contacts also carry their address phone fields here, which the cache packet does
                // not list under Telephone.
                option2.set_Value("Address1Phone1", null, con.address1_telephone1);
                option2.set_Value("Address1Phone2", null, con.address1_telephone2);
                option2.set_Value("Address1Phone3", null, con.address1_telephone3);
                option2.set_Value("Address2Phone1", null, con.address2_telephone1);
                option2.set_Value("Address2Phone2", null, con.address2_telephone2);
                option2.set_Value("Address2Phone3", null, con.address2_telephone3);

                dbPacket option3 = option.get_SubPacket("Address", true);
                option3 = option3.get_SubPacket("Business", true);
                option3.set_Value("Town", null, con.address1_city);
                // The first address goes into an Email value and the second and third become
                // separate appended Email packets, so one record can carry several Email entries.
                dbPacket option4 = new dbPacket("Email");
                option.set_Value("Email", null, con.emailaddress1);
                option4.InnerText = con.emailaddress2;
                option.Append(option4);
                option4 = new dbPacket("Email");
                option4.InnerText = con.emailaddress3;
                option.Append(option4);
            }
            if (type == CRM3SDK.EntityName.account.ToString())
            {
                CRM3SDK.account acct = (CRM3SDK.account)ent;

                option.set_Value("Id", null, type + ":" + acct.accountid.Value.ToString("B"));
                option.set_Value("ContactType", null, "Company");
                option.set_Value("CompanyName", null, acct.name);
                option2.set_Value("Phone1", null, acct.telephone1);
                option2.set_Value("Phone2", null, acct.telephone2);
                option2.set_Value("Phone3", null, acct.telephone3);
                option2.set_Value("Address1Phone1", null, acct.address1_telephone1);
                option2.set_Value("Address1Phone2", null, acct.address1_telephone2);
                option2.set_Value("Address1Phone3", null, acct.address1_telephone3);
                option2.set_Value("Address2Phone1", null, acct.address2_telephone1);
                option2.set_Value("Address2Phone2", null, acct.address2_telephone2);
                option2.set_Value("Address2Phone3", null, acct.address2_telephone3);

                // Only the business town is included for accounts, as for every type in this
                // shorter form.
                dbPacket option3 = option.get_SubPacket("Address", true);
                option3 = option3.get_SubPacket("Business", true);
                option3.set_Value("Town", null, acct.address1_city);
                option.set_Value("Email", null, acct.emailaddress1);
                dbPacket option4 = new dbPacket("Email");
                option4.InnerText = acct.emailaddress2;
                option.Append(option4);
                option4 = new dbPacket("Email");
                option4.InnerText = acct.emailaddress3;
                option.Append(option4);
            }
            if (type == CRM3SDK.EntityName.lead.ToString())
            {
                CRM3SDK.lead ld = (CRM3SDK.lead)ent;

                option.set_Value("Id", null, type + ":" + ld.leadid.Value.ToString("B"));
                // Leads without a full name are reported as companies, as in the cache packet.
                if (ld.fullname == null || ld.fullname == "")
                {
                    option.set_Value("ContactType", null, "Company");
                }
                else
                {
                    option.set_Value("ContactType", null, "Contact");
                    option.set_Value("ContactName", null, ld.fullname);
                }
                option.set_Value("CompanyName", null, ld.companyname);
                option2.set_Value("Phone1", null, ld.telephone1);
                option2.set_Value("Phone2", null, ld.telephone2);
                option2.set_Value("Phone3", null, ld.telephone3);
                option2.set_Value("Mobile", null, ld.mobilephone);
                option2.set_Value("Pager", null, ld.pager);

                dbPacket option3 = option.get_SubPacket("Address", true);
                option3 = option3.get_SubPacket("Business", true);
                option3.set_Value("Town", null, ld.address1_city);
                option.set_Value("Email", null, ld.emailaddress1);
                dbPacket option4 = new dbPacket("Email");
                option4.InnerText = ld.emailaddress2;
                option.Append(option4);
                option4 = new dbPacket("Email");
                option4.InnerText = ld.emailaddress3;
                option.Append(option4);
            }
            // For users, the internal e-mail is the main Email, followed by the mobile alert
            // address and then the personal address.
            if (type == CRM3SDK.EntityName.systemuser.ToString())
            {
                CRM3SDK.systemuser usr = (CRM3SDK.systemuser)ent;

                option.set_Value("Id", null, type + ":" + usr.systemuserid.Value.ToString("B"));
                option.set_Value("ContactType", null, "Contact");
                option.set_Value("ContactName", null, usr.fullname);
                option2.set_Value("Mobile", null, usr.mobilephone);
                option2.set_Value("Home", null, usr.homephone);
                option2.set_Value("Main", null, usr.address1_telephone1);
                option2.set_Value("Other", null, usr.address1_telephone2);

                dbPacket option3 = option.get_SubPacket("Address", true);
                option3 = option3.get_SubPacket("Business", true);
                option3.set_Value("Town", null, usr.address1_city);
                option.set_Value("Email", null, usr.internalemailaddress);
                dbPacket option4 = new dbPacket("Email");
                option4.InnerText = usr.mobilealertemail;
                option.Append(option4);
                option4 = new dbPacket("Email");
                option4.InnerText = usr.personalemailaddress;
                option.Append(option4);
            }
            return option;
        }

        /// <summary>
        /// CRM 4 counterpart of get3ContactForSearch that builds the same shape, comparing type
        /// names ignoring case.
        /// </summary>
        dbPacket get4ContactForSearch(CRM4SDK.BusinessEntity ent, string type)
        {
            dbPacket option = new dbPacket(type, "");
            dbPacket option2 = option.get_SubPacket("Telephone", true);

            if (CRM4SDK.EntityName.contact.ToString().Equals(type, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.contact con = (CRM4SDK.contact)ent;
                // Same entity:{guid} Id form as on the CRM 3 path.
                option.set_Value("Id", null, type + ":" + con.contactid.Value.ToString("B"));
                option.set_Value("ContactType", null, "Contact");
                option.set_Value("ContactName", null, con.fullname);
                if (con.parentcustomerid != null)
                {
                    option.set_Value("CompanyName", null, con.parentcustomerid.name);
                }
                option2.set_Value("Phone1", null, con.telephone1);
                option2.set_Value("Phone2", null, con.telephone2);
                option2.set_Value("Phone3", null, con.telephone3);
                option2.set_Value("Mobile", null, con.mobilephone);
                option2.set_Value("Pager", null, con.pager);
                option2.set_Value("Address1Phone1", null, con.address1_telephone1);
                option2.set_Value("Address1Phone2", null, con.address1_telephone2);
                option2.set_Value("Address1Phone3", null, con.address1_telephone3);
                option2.set_Value("Address2Phone1", null, con.address2_telephone1);
                option2.set_Value("Address2Phone2", null, con.address2_telephone2);
                option2.set_Value("Address2Phone3", null, con.address2_telephone3);

                dbPacket option3 = option.get_SubPacket("Address", true);
                option3 = option3.get_SubPacket("Business", true);
                option3.set_Value("Town", null, con.address1_city);
                // First e-mail as the value, the other two as appended Email packets.
                option.set_Value("Email", null, con.emailaddress1);
                dbPacket option4 = new dbPacket("Email");
                option4.InnerText = con.emailaddress2;
                option.Append(option4);
                option4 = new dbPacket("Email");
                option4.InnerText = con.emailaddress3;
                option.Append(option4);
            }
            if (CRM4SDK.EntityName.account.ToString().Equals(type, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.account acct = (CRM4SDK.account)ent;

                option.set_Value("Id", null, type + ":" + acct.accountid.Value.ToString("B"));
                option.set_Value("ContactType", null, "Company");
                option.set_Value("CompanyName", null, acct.name);
                option2.set_Value("Phone1", null, acct.telephone1);
                option2.set_Value("Phone2", null, acct.telephone2);
                option2.set_Value("Phone3", null, acct.telephone3);
                option2.set_Value("Address1Phone1", null, acct.address1_telephone1);
                option2.set_Value("Address1Phone2", null, acct.address1_telephone2);
                option2.set_Value("Address1Phone3", null, acct.address1_telephone3);
                option2.set_Value("Address2Phone1", null, acct.address2_telephone1);
                option2.set_Value("Address2Phone2", null, acct.address2_telephone2);
                option2.set_Value("Address2Phone3", null, acct.address2_telephone3);

                dbPacket option3 = option.get_SubPacket("Address", true);
                option3 = option3.get_SubPacket("Business", true);
                option3.set_Value("Town", null, acct.address1_city);
                option.set_Value("Email", null, acct.emailaddress1);
                dbPacket option4 = new dbPacket("Email");
                option4.InnerText = acct.emailaddress2;
                option.Append(option4);
                option4 = new dbPacket("Email");
                option4.InnerText = acct.emailaddress3;
                option.Append(option4);
            }
            if (CRM4SDK.EntityName.lead.ToString().Equals(type, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.lead ld = (CRM4SDK.lead)ent;

                option.set_Value("Id", null, type + ":" + ld.leadid.Value.ToString("B"));
                if (ld.fullname == null || ld.fullname == "")
                {
                    option.set_Value("ContactType", null, "Company");
                }
                else
                {
                    option.set_Value("ContactType", null, "Contact");
                    option.set_Value("ContactName", null, ld.fullname);
                }
                option.set_Value("CompanyName", null, ld.companyname);
                option2.set_Value("Phone1", null, ld.telephone1);
                option2.set_Value("Phone2", null, ld.telephone2);
                option2.set_Value("Phone3", null, ld.telephone3);
                option2.set_Value("Mobile", null, ld.mobilephone);
                option2.set_Value("Pager", null, ld.pager);

                dbPacket option3 = option.get_SubPacket("Address", true);
                option3 = option3.get_SubPacket("Business", true);
                option3.set_Value("Town", null, ld.address1_city);
                option.set_Value("Email", null, ld.emailaddress1);
                dbPacket option4 = new dbPacket("Email");
                option4.InnerText = ld.emailaddress2;
                option.Append(option4);
                option4 = new dbPacket("Email");
                option4.InnerText = ld.emailaddress3;
                option.Append(option4);
            }
            // CRM 4 users follow the same layout as on the CRM 3 path.
            if (CRM4SDK.EntityName.systemuser.ToString().Equals(type, StringComparison.OrdinalIgnoreCase))
            {
                CRM4SDK.systemuser usr = (CRM4SDK.systemuser)ent;

                option.set_Value("Id", null, type + ":" + usr.systemuserid.Value.ToString("B"));
                option.set_Value("ContactType", null, "Contact");
                option.set_Value("ContactName", null, usr.fullname);
                option2.set_Value("Mobile", null, usr.mobilephone);
                option2.set_Value("Home", null, usr.homephone);
                option2.set_Value("Main", null, usr.address1_telephone1);
                option2.set_Value("Other", null, usr.address1_telephone2);

                dbPacket option3 = option.get_SubPacket("Address", true);
                option3 = option3.get_SubPacket("Business", true);
                option3.set_Value("Town", null, usr.address1_city);
                option.set_Value("Email", null, usr.internalemailaddress);
                // For CRM 4 users the appended Email packets hold the personal address first, then
                // the mobile alert address.
                dbPacket option4 = new dbPacket("Email");
                option4.InnerText = usr.personalemailaddress;
                option.Append(option4);
                option4 = new dbPacket("Email");
                option4.InnerText = usr.mobilealertemail;
                option.Append(option4);
            }
            return option;
        }

        /// <summary>
        /// Releases the back end. On the 2011 path it asks the helper to unload and exit and
        /// ignores any error from that call. Otherwise it disposes whichever service proxies exist
        /// and clears their fields.
        /// </summary>
        protected override void unload()
        {
            if (this.crmVersion == 2011 && this.remote != null)
            {
                try
                {
                    // Any exception from the remote call is swallowed, so unload itself does not
                    // fail on the 2011 path.
                    this.remote.unloadAndExit();
                }
                catch
                {
                }
            }
            else
            {
                // Each proxy is disposed only if it was created, since load creates only the one
                // its version needs.
                if (this.svc3 != null)
                {
                    this.svc3.Dispose();
                    this.svc3 = null;
                }
                if (this.svc4 != null)
                {
                    svc4.Dispose();
                    this.svc4 = null;
                }
            }
        }

        /// <summary>
        /// Nothing is prepared at initialization; all connection work happens in load.
        /// </summary>
        protected override void initialize()
        {
        }

    }

}
