using System.Drawing;
using System.Windows.Forms;
using UCClient;

namespace addinNationalDirectories
{
	/// <summary>The national directories' own settings dialog: the cfgND page with OK and Cancel.</summary>
	public class frmCfgND : Form
	{
		private cfgND page = new cfgND();
		private dbPacket m_Config;

		public frmCfgND()
		{
			Text = "National Directories";
			ClientSize = new Size(330, 130);
			Controls.Add(page);
			Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(160, 100) };
			Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(245, 100) };
			Controls.Add(ok);
			Controls.Add(cancel);
			AcceptButton = ok;
			CancelButton = cancel;
			ContactsBase.trans.TranslateComponent(this);
		}

		public dbPacket Config
		{
			get
			{
				foreach (dbPacket value in page.GetValues().SubPackets) m_Config.set_Value(value.Name, null, value.InnerText);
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
