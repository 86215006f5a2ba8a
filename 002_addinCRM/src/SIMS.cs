/*
 * Bridges the host's contacts add-in contract to a separate helper process, forwarding contact
 * operations over IPC remoting to an Addin proxy. The remoteAddin field is the shared state. find,
 * getContactData, load and cacheStart start the helper on demand when that field is null. unload
 * ends the helper and clears the field. initialize must run before load because it creates the
 * proxy and hands the configuration to the remote side. Showing a contact is done locally instead,
 * by finding a window and starting another executable.
 */
using addinCRM.Properties;
using Galrelin.Base;
using System;
using System.Runtime.Remoting;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace addinCRM
{
    public class SIMS : ContactsBase
    {
        internal enum Entities {Agencies, People}
        private cfgSIMS pageSIMS;
        private UCClient.dbPacket _configControls = null;
        /// <summary>
        /// Built once on first access and kept in _configControls; its single page Id, cfgSIMS, is
        /// the key getProperty answers with the cached page.
        /// </summary>
        protected override UCClient.dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    _configControls = new UCClient.dbPacket(UCClient.XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgSIMS</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        /// <summary>
        /// cfg is replaced only when the dialog returns OK, so cancelling leaves the caller's
        /// packet unchanged.
        /// </summary>
        protected override DialogResult configure(ref UCClient.dbPacket cfg)
        {
            frmCfgSIMS dialog = new frmCfgSIMS();
            dialog.Config = cfg;
            DialogResult res = dialog.ShowDialog();
            if (res == DialogResult.OK)
            {
                cfg = dialog.Config;
            }
            return res;
        }
        protected override System.Drawing.Image icon16 { get { return Resources.Sims16.ToBitmap(); } }
        protected override System.Drawing.Image icon32 { get { return Resources.Sims32.ToBitmap(); } }
        protected override string name { get { return "Capita SIMS"; } }
        protected override System.Drawing.Image getPicture(string type, string state)
        {
            return null;
        }
        protected override object getProperty(string name)
        {
            // Lowercasing makes the lookup case-insensitive, so "CfgSIMS" still returns the cached
            // page; unrecognised names yield null.
            switch (name.ToLower())
            {
                case "cfgsims":
                    if (pageSIMS == null)
                    {
                        pageSIMS = new cfgSIMS();
                    }
                    return pageSIMS;
                case "capabilities":
                    // Reports caching as supported, matching the cacheStart, cacheRecord and
                    // cacheStop overrides below.
                    return new UCClient.dbPacket("Capabilities", "Cache=Yes");
            }
            return null;
        }
        private Addin remoteAddin = null;

        protected override void initialize()
        {
            // An existing helper is asked to exit before a new one is started; errors from the old
            // proxy are swallowed so reinitialising still proceeds.
            if (remoteAddin != null)
            {
                try
                {
                    AddLogRow("Reloading remote addin", true);
                    remoteAddin.unloadAndExit();
                }
                catch
                {
                }
            }
            AddLogRow("Loading SIMS in .net 4", true);
            remoteAddin = getRemoteAddin();
            // The stored EncryptedPassword, or an empty string if absent, is decrypted and written
            // back as SIMSPassword so the remote initialize receives it.
            m_config.set_Value("SIMSPassword", null, Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "SIMS"));

            remoteAddin.initialize(m_config);
        }


        
        private Addin getRemoteAddin()
        {
            string guid = Guid.NewGuid().ToString("N");
            string asseName = string.Format("{0} SIMS", guid);
            string URI = @"Galrelin.SIMS.Addin";
            
            Process p = Process.Start(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Galrelin.exe"), asseName);
            p.WaitForInputIdle(1000);

            // GetObject only builds a proxy; nothing connects until a call is made, hence the nop
            // polling loop below.
            Addin obj = (Addin)Activator.GetObject(typeof(Addin), string.Format("ipc://UC.Galrelin.{0}/{1}", guid, URI));
            bool connected = false;
            // Retries nop every millisecond; the loop gives up, rethrowing the last error, only
            // once the helper process has exited, so a live helper that never listens keeps it
            // spinning.
            while (!connected)
            {
                try
                {
                    obj.nop();
                    connected = true;
                }
                catch
                {
                    if (p.HasExited)
                    {
                        throw;
                    }
                    connected = false;
                    System.Threading.Thread.Sleep(1);
                }
            }
            return obj;
        }
        protected override void unload()
        {
            if (remoteAddin != null)
            {
                try
                {
                    remoteAddin.unloadAndExit();
                }
                catch
                {
                }
                // Cleared even if unloadAndExit failed, so the next load, find or cacheStart
                // launches a fresh helper.
                remoteAddin = null;
            }
        }
        protected override void load()
        {
            if (remoteAddin == null)
            {
                initialize();
            }
            remoteAddin.load();
        }
        protected override void cacheStop()
        {
            if (remoteAddin != null)
            {
                remoteAddin.cacheStop();
            }
        }
        protected override void cacheStart()
        {
            if (remoteAddin == null)
            {
                // Unlike load, this path also calls load after initialize so the remote side is
                // loaded before caching begins.
                initialize();
                load();
            }
            remoteAddin.cacheStart();
        }

        protected override UCClient.dbResult cacheRecord()
        {
            if (remoteAddin != null)
            {
                return remoteAddin.cacheRecord();
            }
            else
            {
                // cacheRecord never starts the helper; without one it reports NOTREADY.
                return new UCClient.dbResult("FAILURE", "NOTREADY", "Remote addin not ready");
            }
        }

        protected override UCClient.dbResult find(UCClient.dbPacket vars)
        {
            if (remoteAddin == null)
            {
                initialize();
                load();
            }
            return remoteAddin.find(vars);
        }

        protected override UCClient.dbPacket getContactData(string id)
        {
            if (remoteAddin == null)
            {
                initialize();
                load();
            }
            return remoteAddin.getContactData(id);
        }
        protected override UCClient.dbResult actShowContact(string id)
        {
			// step records the last stage reached so the logged exception says where showing
			// failed.
			string step = "beginning show";
            try
			{
				step = "finding hwnd";
                IntPtr hwnd = Helper.FindWindowRegex("^SIMS .net: .*", "", IntPtr.Zero);
                if (hwnd == IntPtr.Zero)
                {
					step = "failing to find hwnd";
                    return new UCClient.dbResult("FAILURE", "NOTREADY", "SIMS .net does not appear to be running");
                }
                
				step = "launching exe";
                // Arguments are the window handle as a number followed by the quoted id, e.g. 1234
                // "ABC".
                Process.Start(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "PopSIMS.net.exe"), String.Format("{0} \"{1}\"", hwnd, id));
                step = "bringing to front";
                Helper.BringToFront(hwnd.ToInt32());
				step = "returning success";
                return errSuccess;
            }
            catch (Exception e)
            {
                AddLogRow("Exception " + step + " while showing contact: " + e.ToString());
                return new UCClient.dbResult("FAILURE", "UNDERLYING", e.Message);
            }
        }
    }
}
