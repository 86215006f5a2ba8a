/*
 * Holds a settings panel for connecting to an EMIS application and moves the settings between its
 * controls and a dbPacket. SetValues fills the controls through the Config setter. GetValues and
 * the Config getter rebuild a packet from the controls each time they are called. The position of
 * each application-type item is cast directly to and from EMIS.EM_PACC.AppTypes, so the item order
 * must match that enum. Test uses the current values, without saving them, to initialise and log
 * on. The label resize and layout handlers line up the input column after translation changes the
 * label widths.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Windows.Forms;
using UCClient;

namespace addinCRM
{
	public partial class cfgEMIS : UserControl
	{
		/// <summary>
		/// Set by the first label resize. Until then, the layout handler keeps the designer
		/// positions.
		/// </summary>
		private bool translated;
		/// <summary>
		/// Largest right edge seen so far among the labels that report resizes.
		/// </summary>
		private int widestLabel;

		public cfgEMIS()
		{
			InitializeComponent();
			// Translation runs before the items are replaced, so the new item texts come only from
			// the Translate calls below.
			ContactsBase.trans.TranslateComponent(this);

			// The three items are re-added in enum order (LV, PCS, Web) because SelectedIndex is
			// used as the AppTypes value throughout.
			cbAppType.Items.Clear();
			cbAppType.Items.Add(ContactsBase.trans.Translate("LV"));
			cbAppType.Items.Add(ContactsBase.trans.Translate("PCS"));
			cbAppType.Items.Add(ContactsBase.trans.Translate("Web"));
		}

		public void SetValues(dbPacket cfg)
		{
			if (cfg == null || !cfg.Valid())
				Config = null;
			else {
				// Accepts either a wrapper packet that holds an "addinconfig" sub-packet or the
				// config packet itself. An empty OuterXml for that sub-packet means it is absent.
				Config = cfg.get_SubPacket("addinconfig", false).OuterXml == "" ? cfg : cfg.get_SubPacket("addinconfig", false);
			}
		}

		public dbPacket GetValues()
		{
			dbPacket cfg = new dbPacket("xml");
			// Copies the children of a freshly built "addinconfig" packet under a new "xml" root.
			foreach (dbPacket value in Config.SubPackets) cfg.Append(value);

			return cfg;
		}

		public dbPacket Config
		{
			get {
				dbPacket cfg = new dbPacket("addinconfig", "");
				// Stores the enum member name, not the translated combo text, so saved settings do
				// not depend on language.
				cfg.set_Value("AppType", null, Enum.GetName(typeof(EMIS.EM_PACC.AppTypes), cbAppType.SelectedIndex));
				cfg.set_Value("Address", null, tbAddress.Text);
				cfg.set_Value("ProductId", null, tbProductId.Text);
				cfg.set_Value("UCI", null, tbUCI.Text);
				cfg.set_Value("VolumeGroup", null, tbVolGroup.Text);
				cfg.set_Value("DatabaseName", null, tbDBName.Text);
				cfg.set_Value("AutoLogon", null, chkAutoLogon.Checked ? "1" : "0");
				cfg.set_Value("Username", null, tbUser.Text);
				// The plain Password field is written empty, and the password is saved only in
				// encrypted form.
				cfg.set_Value("Password", null, "");
				cfg.set_Value("EncryptedPassword", null, Helper.EncryptAES(Encoding.UTF8.GetBytes(tbPwd.Text), "EMIS"));

				return cfg;
			}

			set {
				if (value == null || !value.Valid()) {
					// On a drop-down list, setting Text selects the item whose text matches, so
					// this picks the Web entry only if its translated text is "Web".
					cbAppType.Text = "Web";
					tbProductId.Text = "<EMIS_WEB_PRODUCT_ID>";
					tbAddress.Text = "webinterop.spine.emis.thirdparty.nhs.uk";
					tbVolGroup.Text = "";
					tbUCI.Text = "";
					tbDBName.Text = "";
					chkAutoLogon.Checked = true;
					tbUser.Text = "";
					tbPwd.Text = "";
				}
				else{
					// Setting SelectedIndex fires cbAppType_SelectedIndexChanged, which may
					// overwrite tbAddress. Setting the address on the next line restores the
					// stored value.
					cbAppType.SelectedIndex = (int)Enum.Parse(typeof(EMIS.EM_PACC.AppTypes), value.get_Value("AppType", "Web").ToString());
					tbAddress.Text = value.get_Value("Address", "").ToString();

					if(value.get_Value("AppType", "Web").ToString() == "Web") tbProductId.Text = value.get_Value("ProductId", "<EMIS_WEB_PRODUCT_ID>").ToString();
					else tbProductId.Text = value.get_Value("ProductId", "<EMIS_PRODUCT_ID>").ToString();

					tbUCI.Text = value.get_Value("UCI", "").ToString();
					tbVolGroup.Text = value.get_Value("VolumeGroup", "").ToString();
					tbDBName.Text = value.get_Value("DatabaseName", "").ToString();
					
					chkAutoLogon.Checked = value.get_Value("AutoLogon", "1").ToString() == "1";
					tbUser.Text = value.get_Value("Username", "").ToString();

					// Falls back to the plain Password value when decryption yields an empty
					// string, so older settings that store the password in clear still load.
					tbPwd.Text = Helper.DecryptAES(value.get_Value("EncryptedPassword", "").ToString(), "EMIS");
					if (tbPwd.Text == "") tbPwd.Text = value.get_Value("Password", "").ToString();
				}
			}
		}

		public void Test()
		{
			EMIS.EM_PACC acc = new EMIS.EM_PACC((EMIS.EM_PACC.AppTypes)cbAppType.SelectedIndex);
			EMIS.EM_PACC.InitializeWithIDResult iniResult = new EMIS.EM_PACC.InitializeWithIDResult();
			acc.InitializeWithID(tbAddress.Text, tbUCI.Text, tbVolGroup.Text, tbDBName.Text,
				tbProductId.Text, out iniResult);

			try{
			switch (iniResult.Outcome) {
				case EMIS.EM_PACC.Outcomes.InitializeWithID.GenericError:
					MessageBox.Show("Test failed.\r\n" + iniResult.Error, "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					break;
				case EMIS.EM_PACC.Outcomes.InitializeWithID.ServerConnectionError:
					MessageBox.Show("Test failed. Could not connect to server.\r\nCheck the details and the server's status.", "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					break;
				case EMIS.EM_PACC.Outcomes.InitializeWithID.InvalidSupplierId:
					MessageBox.Show("Test failed. Incorrect supplier id.", "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					break;
				case EMIS.EM_PACC.Outcomes.InitializeWithID.ReadyToLogon:
					// With auto logon, initialisation should already return a session.
					// ReadyToLogon then means it did not. Without auto logon, control moves on to
					// an explicit logon.
					if (chkAutoLogon.Checked)
						MessageBox.Show("Test failed. Cannot auto logon.\r\nMaybe the client isn't loaded?", "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					else
						goto case EMIS.EM_PACC.Outcomes.InitializeWithID.AutoLogonSuccess;
					break;
				case EMIS.EM_PACC.Outcomes.InitializeWithID.AutoLogonSuccess:
					EMIS.EM_PACC.LogonResult lresult = new EMIS.EM_PACC.LogonResult();
					if (chkAutoLogon.Checked) {
						// Auto logon has no separate logon step, so a logon result is built from
						// the initialise outcome.
						lresult.Outcome = iniResult.Outcome == EMIS.EM_PACC.Outcomes.InitializeWithID.AutoLogonSuccess ? EMIS.EM_PACC.Outcomes.Logon.LogonSuccess : EMIS.EM_PACC.Outcomes.Logon.InvalidLoginId;
						lresult.SessionID = iniResult.SessionID;
					}
					else
						acc.Logon(iniResult.LoginID, tbUser.Text, tbPwd.Text, out lresult);

					switch (lresult.Outcome) {
						case EMIS.EM_PACC.Outcomes.Logon.LogonSuccess:
							// Index 0 is LV, which gets a shorter message without the customer,
							// product or version.
							if (cbAppType.SelectedIndex == 0)
								MessageBox.Show("Test succeeded!\r\n" + String.Format("Logged in. Session {0}", lresult.SessionID), "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
							else
								MessageBox.Show("Test succeeded!\r\n" + String.Format("Customer {0} logged in to {1} v{2}. Session {3}", iniResult.VCDB, iniResult.ProductName, iniResult.Version, lresult.SessionID), "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
							break;
						case EMIS.EM_PACC.Outcomes.Logon.LoginExpired:
							MessageBox.Show("Test failed. Login has expired.", "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							break;
						case EMIS.EM_PACC.Outcomes.Logon.LogonUnsuccessful:
							MessageBox.Show("Test failed. Logon was unsuccessful.", "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							break;
						case EMIS.EM_PACC.Outcomes.Logon.InvalidLoginId:
							MessageBox.Show("Test failed. Initialize returned an invalid login id.", "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							break;
						default:
							MessageBox.Show("Test failed.\r\n" + lresult.Error, "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							break;
					}
					break;
				default:
					MessageBox.Show("Test failed. Initialize returned " + Convert.ToInt32(iniResult.Outcome), "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					break;
			}
			}
			catch (Exception ex) {
				MessageBox.Show("Test failed. Exception: " + ex.Message, "EMIS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
		}

		private void cfgEMIS_MouseDoubleClick(object sender, MouseEventArgs e)
		{
			// Middle mouse button - Test connection
			if (e.Button == MouseButtons.Middle)
				Test();
		}

		private void cbAppType_SelectedIndexChanged(object sender, EventArgs e)
		{
			// All four fields start disabled, and each application type re-enables only the fields
			// it uses.
			tbUCI.Enabled = false;
			tbVolGroup.Enabled = false;
			tbDBName.Enabled = false;
			tbAddress.Enabled = false;

			switch ((EMIS.EM_PACC.AppTypes)cbAppType.SelectedIndex) {
				case EMIS.EM_PACC.AppTypes.LV:
					tbUCI.Enabled = true;
					tbVolGroup.Enabled = true;
					tbAddress.Enabled = true;
					break;
				case EMIS.EM_PACC.AppTypes.PCS:
					tbDBName.Enabled = true;
					tbAddress.Enabled = true;
					break;
				case EMIS.EM_PACC.AppTypes.Web:
					tbDBName.Enabled = true;
					// Web always uses this fixed address, and the field stays disabled.
					tbAddress.Text = "webinterop.spine.emis.thirdparty.nhs.uk";
					break;
			}
		}

		private void chkAutoLogon_CheckedChanged(object sender, EventArgs e)
		{
			tbUser.Enabled = tbPwd.Enabled = !chkAutoLogon.Checked;
		}
		
		private void label_Resize(object sender, EventArgs e)
		{
			// AutoSize labels resize when translation changes their text, so this records the new
			// widest label.
			translated = true;
			int r = ((Control)sender).Right;
			if (r > widestLabel)
				widestLabel = r;
		}

		private void cfgEMIS_Layout(object sender, LayoutEventArgs e)
		{
			if (translated) {
				// For example, the widest label right edge of 97 gives a left of 105, and in a
				// 372-wide control a width of 267. The checkbox is moved but keeps its width, and
				// tbProductId is not moved.
				cbAppType.Left = tbAddress.Left = tbUCI.Left = tbVolGroup.Left = tbDBName.Left
					= tbPwd.Left = tbUser.Left= chkAutoLogon.Left = widestLabel + 8;
				cbAppType.Width = tbAddress.Width = tbUCI.Width = tbVolGroup.Width = tbDBName.Width
					= tbPwd.Width = tbUser.Width = Width - cbAppType.Left;
			}
		}
	}
}
