using System;
using System.Linq;
using UCClient;
using System.Drawing;
using System.Windows.Forms;
using System.Threading;
using System.Xml;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace addinCRM
{
    public partial class EMIS : ContactsBase
    {
        private cfgEMIS pageEMIS;
        private dbPacket _configControls = null;
        private EM_PACC service = null;
        private string sessionId = "";

        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        // the name should be the same as your adapter class name (above)
        protected override string name { get { return "EMIS"; } }

        protected override System.Drawing.Image icon16
        {
            get
            {
                if (m_config != null && m_config.Valid() && m_config.get_Value("AppType", "Web").ToString().Equals(EM_PACC.AppTypes.Web.ToString(), StringComparison.CurrentCultureIgnoreCase))
                    return addinCRM.Properties.Resources.EMISWeb16.ToBitmap();
                else
                    return addinCRM.Properties.Resources.EMIS16.ToBitmap();
            }
        }
        protected override System.Drawing.Image icon32
        {
            get
            {
                if (m_config != null && m_config.Valid() && m_config.get_Value("AppType", "Web").ToString().Equals(EM_PACC.AppTypes.Web.ToString(), StringComparison.CurrentCultureIgnoreCase))
                    return addinCRM.Properties.Resources.EMISWeb32.ToBitmap();
                else
                    return addinCRM.Properties.Resources.EMIS32.ToBitmap();
            }
        }

        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                    _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgEMIS</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                return _configControls;
            }
        }
        protected override System.Windows.Forms.DialogResult configure(ref dbPacket cfg)
        {
            frmCfgEMIS full = new frmCfgEMIS();

            full.Config = cfg;
            DialogResult result = full.ShowDialog();
            if (result == DialogResult.OK)
                cfg = full.Config;

            return result;
        }

        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                case "cfgemis":
                    if (pageEMIS == null)
                        pageEMIS = new cfgEMIS();
                    return pageEMIS;
                case "capabilities":
                    return new dbPacket("Capabilities", "Cache=No");
            }
            return null;
        }

        protected override dbResult actShowContact(string id)
        {
            try
            {
                switch ((EM_PACC.AppTypes)Enum.Parse(EM_PACC.AppTypes.LV.GetType(), m_config.get_Value("AppType", null).ToString()))
                {
                    case EM_PACC.AppTypes.LV:
                        {
                            IntPtr hwnd = Helper.FindWindow("TMainEmisForm", null);
                            if (hwnd.Equals(IntPtr.Zero))
                                return new dbResult("FAILURE", "NOTAVAILABLE", "EMIS LV window could not be found");
                            Helper.BringToFront(hwnd.ToInt32());
                            Thread.Sleep(500);
                            Helper.SendDosKeys(hwnd, "{112}{112}{112}{116}", false, false, false, false);
                            Helper.SendDosKeys(hwnd, id + "\r", false, false, false, false);
                        }
                        break;
                    case EM_PACC.AppTypes.PCS:
                        {
                            IntPtr hwnd = Helper.FindWindow("TMainEmisForm", null);
                            if (hwnd.Equals(IntPtr.Zero))
                                return new dbResult("FAILURE", "NOTAVAILABLE", "EMIS PCS window could not be found");
                            Helper.BringToFront(hwnd.ToInt32());
                            Helper.PostMessage(hwnd, Helper.WM_KEYDOWN, (System.IntPtr)(int)System.Windows.Forms.Keys.F5, (System.IntPtr)0x403F0001);
                            Helper.PostMessage(hwnd, Helper.WM_KEYUP, (System.IntPtr)(int)System.Windows.Forms.Keys.F5, (System.IntPtr)unchecked((int)0xC03F0001));
                            DateTime start = DateTime.Now.AddSeconds(4);
                            IntPtr hsearch = IntPtr.Zero;
                            while (hsearch == IntPtr.Zero && DateTime.Now < start)
                            {
                                hsearch = Helper.FindWindow("TfrmPatientSearch", null);
                                Thread.Sleep(500);
                            }
                            if (hsearch == IntPtr.Zero)
                                return new dbResult("FAILURE", "NOTAVAILABLE", "Patient search window could not be found");
                            Helper.SendDosKeys(hsearch, id + "\r", false, false, false, false);
                        }
                        break;
                    case EM_PACC.AppTypes.Web:
                        {
                            if (sessionId == "")
                            {
                                try { load(); }
                                catch { }
                                if (sessionId == "")
                                    return new dbResult("FAILURE", "NOTREADY", "Not logged in");
                            }
                            EM_PACC.SwapPatientResult result = new EM_PACC.SwapPatientResult();
                            service.SwapPatient(id, out result);
                            if (result.Error != "")
                            {
                                AddLogRow("SwapPatient returned " + result.Outcome);
                                return new dbResult("FAILURE", "UNDERLYING", result.Error);
                            }
                        }
                        break;
                }
                return errSuccess;
            }
            catch (Exception err)
            {
                AddLogRow("Exception showing contact: " + err.ToString());
                return new dbResult("FAILURE", "UNDERLYING", err.Message);
            }
        }

        // login and out to external CRM
        protected override void load()
        {
            if (service == null)
                throw new Exception("Not initalized");

            EM_PACC.InitializeWithIDResult init = new EM_PACC.InitializeWithIDResult();
            service.InitializeWithID(m_config.get_Value("Address", null).ToString(), m_config.get_Value("UCI", null).ToString(), m_config.get_Value("VolumeGroup", null).ToString(), m_config.get_Value("DatabaseName", null).ToString(), m_config.get_Value("ProductId", null).ToString(), out init);
            if (init.Outcome == EM_PACC.Outcomes.InitializeWithID.ReadyToLogon && m_config.get_Value("AutoLogon", "1").ToString() == "0")
            {
                EM_PACC.LogonResult logon = new EM_PACC.LogonResult();
                String password = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "EMIS");
                if (password == "")
                    password = m_config.get_Value("Password", "").ToString();
                service.Logon(init.LoginID, m_config.get_Value("Username", null).ToString(), password, out logon);
                if (logon.Outcome != EM_PACC.Outcomes.Logon.LogonSuccess)
                {
                    AddLogRow("Logon failed. Error: " + logon.Outcome + " (" + logon.Error + ")");
                    throw new Exception("Logon failed. " + logon.Error);
                }
                init.SessionID = logon.SessionID;
            }
            else if (init.Outcome != EM_PACC.Outcomes.InitializeWithID.AutoLogonSuccess && m_config.get_Value("AutoLogon", "1").ToString() == "1")
            {
                AddLogRow("Auto-Logon failed. Error: " + init.Outcome + " (" + init.Error + ")");
            }
            sessionId = init.SessionID;
            AddLogRow("Session id = " + (String.IsNullOrEmpty(sessionId) ? "" : "<hidden>"));
        }

        protected override void unload() { }

        protected override void initialize()
        {
            service = new EM_PACC((EM_PACC.AppTypes)Enum.Parse(EM_PACC.AppTypes.LV.GetType(), m_config.get_Value("AppType", "Web").ToString()));
        }

        protected override dbResult find(dbPacket vars)
        {
            if (sessionId == "")
            {
                try { load(); }
                catch { }
                if (sessionId == "")
                    return new dbResult("FAILURE", "NOTREADY", "Not logged in");
            }

            dbPacket body = null;

            int maxRows = int.Parse(vars.get_Value("MaxRows", 1).ToString());
            int count = 0;
            if (maxRows > 200)
                maxRows = 200;

            string who = vars.get_Value("Who", "").ToString();
            string where = vars.get_Value("Where", "").ToString();
            string what = vars.get_Value("What", "").ToString();
            string uninumOrPhone = "";
            string telephone = vars.get_Value("Telephone", "").ToString();
            for (int tidx = 0; tidx < telephone.Length; tidx++)
            { char ch = telephone[tidx]; if ((ch >= '0' && ch <= '9') || ch == '*') uninumOrPhone += ch; }

            String mTerm = "";
            EM_PACC.AppTypes appT = (EM_PACC.AppTypes)Enum.Parse(EM_PACC.AppTypes.LV.GetType(), m_config.get_Value("AppType", "Web").ToString());
            switch (appT)
            {
                case EM_PACC.AppTypes.Web:
                    if (uninumOrPhone != "")
                        mTerm += uninumOrPhone + "*,";
                    break;
                case EM_PACC.AppTypes.LV:
                case EM_PACC.AppTypes.PCS:
                    if (uninumOrPhone != "")
                        mTerm += uninumOrPhone + ",";
                    break;
            }
            mTerm += who; if (!mTerm.EndsWith(",")) mTerm += ",";
            mTerm += where; if (!mTerm.EndsWith(",")) mTerm += ",";
            mTerm += what;
            if (mTerm.EndsWith(","))
                mTerm = mTerm.Substring(0, mTerm.Length - 1);

            try
            {
                EM_PACC.GetMatchedPatientResult result = new EM_PACC.GetMatchedPatientResult();
                int retVal = service.GetMatchedPatient(mTerm, out result);
                if (result.Error != "")
                    AddLogRow("GetMatchedPatient returned " + result.Error);
                if (retVal == 0 || (result.Outcome != EM_PACC.Outcomes.GetMatchedPatient.PatientsFound && result.Outcome != EM_PACC.Outcomes.GetMatchedPatient.SomeKindOfUndocumentedSuccess) || result.MatchedList == "")
                    return new dbResult("FAILURE", "DATAERROR", "No results");

                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;
                    doc.LoadXml(result.MatchedList);
                    XmlNamespaceManager xnm = null;
                    if (appT != EM_PACC.AppTypes.LV)
                    {
                        xnm = new XmlNamespaceManager(doc.NameTable);
                        xnm.AddNamespace("default", "http://www.e-mis.com/emisopen/MedicalRecord");
                        foreach (XmlElement el in doc.SelectNodes("default:PatientMatches/default:PatientList/default:Patient", xnm))
                        {
                            try
                            {
                                if (body == null)
                                    body = new dbPacket("Entities");
                                dbPacket pat = new dbPacket("patient");
                                pat.set_Value("Id", null, xmlInnerDefault(el, "DBID", "", xnm));
                                pat.set_Value("ContactName", null, (xmlInnerDefault(el, "FirstNames", "", xnm) + " " + xmlInnerDefault(el, "FamilyName", "", xnm)).Trim());
                                pat.set_Value("ContactType", null, "Contact");
                                pat.set_Value("Telephone\\Home", null, xmlInnerDefault(el, "HomeTelephone", "", xnm));
                                pat.set_Value("Address\\Business\\Town", null, xmlInnerDefault(el, "default:Address/default:Town", "", xnm));
                                body.SubPackets.Add(pat);
                                count++;
                                if (count > maxRows)
                                    break;
                            }
                            catch (Exception err2)
                            {
                                AddLogRow("Exception parsing result: " + err2.ToString());
                            }
                        }
                    }
                    else
                    {
                        foreach (XmlElement e in doc.SelectNodes("PatientMatches/PatientList/Patient", xnm))
                        {
                            if (body == null)
                                body = new dbPacket("Entities");
                            dbPacket pat = new dbPacket("patient");
                            pat.set_Value("Id", null, xmlInnerDefault(e, "DBID", "", xnm));
                            pat.set_Value("ContactName", null, (xmlInnerDefault(e, "FirstNames", "", xnm) + " " + xmlInnerDefault(e, "FamilyName", "", xnm)).Trim());
                            pat.set_Value("ContactType", null, "Contact");
                            pat.set_Value("Telephone\\Home", null, xmlInnerDefault(e, "HomeTelephone", "", xnm));
                            pat.set_Value("Address\\Business\\Town", null, xmlInnerDefault(e, "Address/Town", "", xnm));
                            body.SubPackets.Add(pat);
                            count++;
                            if (count > maxRows)
                                break;
                        }
                    }
                }
                catch (Exception err)
                {
                    AddLogRow("Exception loading MatchedList: " + err.ToString());
                    return new dbResult("FAILURE", "UNDERLYING", err.Message);
                }
            }
            catch (Exception err)
            {
                AddLogRow("Exception executing GetMatchedPatient: " + err.ToString());
                return new dbResult("FAILURE", "UNDERLYING", err.Message);
            }

            if (body == null || body.SubPackets.Count == 0)
                return new dbResult("FAILURE", "DATAERROR", "No results");

            dbPacket packet = new dbPacket("packet", "");
            packet.SubPackets.Add(body);
            return new dbResult("SUCCESS", packet);
        }

        private String xmlInnerDefault(XmlElement el, String name, String def, XmlNamespaceManager xnm)
        {
            if (!name.Contains("/"))
            {
                if (el[name] == null)
                    return def;
                return el[name].InnerText;
            }
            XmlNode n = el.SelectSingleNode(name, xnm);
            if (n == null)
                return def;
            return n.InnerText;
        }

        internal partial class EM_PACC
        {
            #region "P/Invoke Structs and functions"

            [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode, Pack = 4)]
            struct ACTCTX
            {
                public Int32 cbSize;
                public UInt32 dwFlags;
                public String lpSource;
                public UInt16 wProcessorArchitecture;
                public Int16 wLangId;
                public String lpAssemblyDirectory;
                public String lpResourceName;
                public String lpApplicationName;
                public IntPtr hModule;
            }

            const int ACTCTX_FLAG_ASSEMBLY_DIRECTORY_VALID = 0x004;

            [DllImport("kernel32.dll", SetLastError = true)]
            static extern Boolean ActivateActCtx(IntPtr hActCtx, out IntPtr lpCookie);

            [DllImport("Kernel32.dll", SetLastError = true)]
            static extern Boolean DeactivateActCtx(int dwFlags, IntPtr lpCookie);

            [DllImport("kernel32.dll", SetLastError = true)]
            static extern IntPtr CreateActCtxW(ref ACTCTX actctx);

            [DllImport("kernel32.dll", SetLastError = true)]
            static extern void ReleaseActCtx(IntPtr hActCtx);
            #endregion

            #region "Structs and Enums"
            internal enum AppTypes
            {
                LV,
                PCS,
                Web
            }
            internal class Outcomes
            {
                internal enum InitializeWithID
                {
                    GenericError = -1,
                    ReadyToLogon = 1,
                    ServerConnectionError = 2,
                    InvalidSupplierId = 3,
                    AutoLogonSuccess = 4
                }
                internal enum Logon
                {
                    GenericError = -1,
                    LogonSuccess = 1,
                    LoginExpired = 2,
                    LogonUnsuccessful = 3,
                    InvalidLoginId = 4
                }
                internal enum GetMatchedPatient
                {
                    SomeKindOfUndocumentedSuccess = 0,
                    PatientsFound = 1,
                    AccessDenied = 2,
                    NoPatients = 3
                }
                internal enum SwapPatient
                {
                    Failed = -1,
                    Successful = 1,
                    EMISWebNotRunning = 3
                }
                internal enum GetPatientSequence
                {
                    GenericError = -1,
                    PatientsFound = 1,
                    AccessDenied = 2,
                    NoPatients = 3
                }
            }
            internal struct InitializeWithIDResult
            {
                internal string SessionID;
                internal string ProductName;
                internal string Version;
                internal string LoginID;
                internal string Error;
                internal int VCDB;
                internal Outcomes.InitializeWithID Outcome;
            }
            internal struct LogonResult
            {
                internal string SessionID;
                internal string Error;
                internal Outcomes.Logon Outcome;
            }
            internal struct GetMatchedPatientResult
            {
                internal string MatchedList;
                internal string Error;
                internal Outcomes.GetMatchedPatient Outcome;
            }
            internal struct SwapPatientResult
            {
                internal string Error;
                internal Outcomes.SwapPatient Outcome;
            }
            internal struct GetPatientSequenceResult
            {
                internal Outcomes.GetPatientSequence Outcome;
            }
            #endregion

            internal string sessionID = null;
            internal AppTypes applicationType = AppTypes.LV;
            private object patientAccess = null;

            private Object getPatientAccess()
            {
                object ret = null;

                String dir = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                String manifest = System.IO.Path.Combine(dir, "EM_PACC." + applicationType + ".SxS.manifest");
                if (File.Exists(manifest))
                {
                    ACTCTX actCtx = new ACTCTX();
                    actCtx.cbSize = Marshal.SizeOf(typeof(ACTCTX));
                    actCtx.lpAssemblyDirectory = dir;
                    actCtx.lpSource = manifest;
                    actCtx.dwFlags = ACTCTX_FLAG_ASSEMBLY_DIRECTORY_VALID;

                    IntPtr lpActCtxCookie = IntPtr.Zero;
                    IntPtr hActCtx = (IntPtr)0;
                    hActCtx = CreateActCtxW(ref actCtx);
                    bool success = ActivateActCtx(hActCtx, out lpActCtxCookie);
                    if (success)
                    {
                        try
                        {
                            Type t;
                            if (applicationType == AppTypes.Web)
                                t = Helper.GetTypeFromProgID("EM_PACC.PatientAccessEMISWebV3_2");
                            else
                                t = Helper.GetTypeFromProgID("EM_PACC.PatientAccess");
                            ret = Activator.CreateInstance(t);
                        }
                        catch (Exception) { }
                        finally
                        {
                            DeactivateActCtx(0, lpActCtxCookie);
                            ReleaseActCtx(hActCtx);
                            hActCtx = (IntPtr)0;
                        }
                    }
                }
                else
                {
                    Type t;
                    if (applicationType == AppTypes.Web)
                        t = Helper.GetTypeFromProgID("EM_PACC.PatientAccessEMISWebV3_2");
                    else
                        t = Helper.GetTypeFromProgID("EM_PACC.PatientAccess");
                    ret = Activator.CreateInstance(t);
                }

                return ret;
            }

            internal EM_PACC(AppTypes appType)
            {
                applicationType = appType;
            }

            internal int InitializeWithID(string address, string Uci, string volumeGroup, string databaseNameOrOrganizationID, string SupplierID, out InitializeWithIDResult result)
            {
                result = new InitializeWithIDResult();

                if (patientAccess == null)
                    patientAccess = getPatientAccess();

                object[] args = new object[13];
                args[0] = (int)applicationType;
                args[1] = address;
                args[2] = Uci;
                args[3] = volumeGroup;
                args[4] = databaseNameOrOrganizationID;
                args[5] = SupplierID;
                if (applicationType == AppTypes.LV)
                {
                    args[6] = new VariantWrapper(result.SessionID);
                    args[7] = new VariantWrapper(result.VCDB);
                    args[8] = new VariantWrapper(result.ProductName);
                    args[9] = new VariantWrapper(result.Version);
                    args[10] = new VariantWrapper(result.LoginID);
                    args[11] = new VariantWrapper(result.Error);
                    args[12] = new VariantWrapper(result.Outcome);
                }
                else
                {
                    args[6] = new VariantWrapper(result.VCDB);
                    args[7] = new VariantWrapper(result.ProductName);
                    args[8] = new VariantWrapper(result.Version);
                    args[9] = new VariantWrapper(result.LoginID);
                    args[10] = new VariantWrapper(result.Error);
                    args[11] = new VariantWrapper(result.Outcome);
                    args[12] = new VariantWrapper(result.SessionID);
                }

                ParameterModifier mod = new ParameterModifier(13);
                mod[6] = true;
                mod[7] = true;
                mod[8] = true;
                mod[9] = true;
                mod[10] = true;
                mod[11] = true;
                mod[12] = true;
                object ret = patientAccess.GetType().InvokeMember("InitializeWithID", BindingFlags.InvokeMethod, null, patientAccess, args, new ParameterModifier[] { mod }, null, null);
                if (applicationType == AppTypes.LV)
                {
                    result.SessionID = Convert.ToString(args[6]);
                    sessionID = result.SessionID;
                    result.VCDB = Convert.ToInt32(args[7]);
                    result.ProductName = Convert.ToString(args[8]);
                    result.Version = Convert.ToString(args[9]);
                    result.LoginID = Convert.ToString(args[10]);
                    result.Error = Convert.ToString(args[11]);
                    result.Outcome = (Outcomes.InitializeWithID)Convert.ToInt32(args[12]);
                }
                else
                {
                    result.SessionID = Convert.ToString(args[12]);
                    sessionID = result.SessionID;
                    result.VCDB = Convert.ToInt32(args[6]);
                    result.ProductName = Convert.ToString(args[7]);
                    result.Version = Convert.ToString(args[8]);
                    result.LoginID = Convert.ToString(args[9]);
                    result.Error = Convert.ToString(args[10]);
                    result.Outcome = (Outcomes.InitializeWithID)Convert.ToInt32(args[11]);
                }

                return Convert.ToInt32(ret);
            }

            internal int Logon(string loginID, string userName, string password, out LogonResult result)
            {
                result = new LogonResult();

                if (patientAccess == null)
                    patientAccess = getPatientAccess();

                object[] args = new object[6];
                args[0] = loginID;
                args[1] = userName;
                args[2] = password;
                args[3] = new VariantWrapper(result.SessionID);
                args[4] = new VariantWrapper(result.Error);
                args[5] = new VariantWrapper(result.Outcome);

                ParameterModifier mod = new ParameterModifier(6);
                mod[3] = true;
                mod[4] = true;
                mod[5] = true;
                object ret = patientAccess.GetType().InvokeMember("Logon", BindingFlags.InvokeMethod, null, patientAccess, args, new ParameterModifier[] { mod }, null, null);
                result.SessionID = Convert.ToString(args[3]);
                result.Error = Convert.ToString(args[4]);
                result.Outcome = (Outcomes.Logon)Convert.ToInt32(args[5]);
                sessionID = result.SessionID;

                return Convert.ToInt32(ret);
            }

            internal int GetMatchedPatient(string matchTerm, out GetMatchedPatientResult result)
            {
                result = new GetMatchedPatientResult();

                if (patientAccess == null)
                    patientAccess = getPatientAccess();

                object[] args = new object[5];
                args[0] = sessionID;
                args[1] = matchTerm;
                args[2] = new VariantWrapper(result.MatchedList);
                args[3] = new VariantWrapper(result.Error);
                args[4] = new VariantWrapper(result.Outcome);

                ParameterModifier mod = new ParameterModifier(5);
                mod[2] = true;
                mod[3] = true;
                mod[4] = true;
                object ret = patientAccess.GetType().InvokeMember("GetMatchedPatient", BindingFlags.InvokeMethod, null, patientAccess, args, new ParameterModifier[] { mod }, null, null);
                result.MatchedList = Convert.ToString(args[2]);
                result.Error = Convert.ToString(args[3]);
                result.Outcome = (Outcomes.GetMatchedPatient)Convert.ToInt32(args[4]);

                return Convert.ToInt32(ret);
            }

            internal int SwapPatient(string id, out SwapPatientResult result)
            {
                result = new SwapPatientResult();

                if (patientAccess == null)
                    patientAccess = getPatientAccess();

                object[] args = new object[4];
                args[0] = sessionID;
                args[1] = id;
                args[2] = new VariantWrapper(result.Error);
                args[3] = new VariantWrapper(result.Outcome);

                ParameterModifier mod = new ParameterModifier(4);
                mod[2] = true;
                mod[3] = true;
                object ret = patientAccess.GetType().InvokeMember("SwapPatient", BindingFlags.InvokeMethod, null, patientAccess, args, new ParameterModifier[] { mod }, null, null);
                result.Error = Convert.ToString(args[2]);
                result.Outcome = (Outcomes.SwapPatient)Convert.ToInt32(args[3]);

                return Convert.ToInt32(ret);
            }

            internal int GetPatientSequence(int lastPatient, int number, out GetPatientSequenceResult result)
            {
                result = new GetPatientSequenceResult();
                return 1;
            }
        }
    }
}
