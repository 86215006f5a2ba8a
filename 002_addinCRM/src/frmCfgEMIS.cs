using System.Drawing;
using System.Windows.Forms;
using UCClient;

namespace addinCRM
{
	/// <summary>EMIS' own settings dialog: its page (cfgEMIS) with OK and Cancel.</summary>
	public class frmCfgEMIS : Form
	{
		private cfgEMIS page = new cfgEMIS();
		private dbPacket m_Config;

		public frmCfgEMIS()
		{
			Text = "EMIS";
			page.Width = 370;
			Controls.Add(page);
			Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(200, page.Bottom + 6) };
			Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(285, page.Bottom + 6) };
			Controls.Add(ok);
			Controls.Add(cancel);
			ClientSize = new Size(375, ok.Bottom + 8);
			AcceptButton = ok;
			CancelButton = cancel;
			ContactsBase.trans.TranslateComponent(this);
		}

		public dbPacket Config
		{
			get
			{
				foreach (dbPacket value in page.GetValues().SubPackets) m_Config.set_SubPacket(value.Name, false, value);
				return m_Config;
			}
			set
			{
				m_Config = value ?? new dbPacket("Configuration", "");
				page.SetValues(m_Config);
			}
		}
	}
}
