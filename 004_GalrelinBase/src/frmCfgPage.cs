using System;
using System.Drawing;
using System.Windows.Forms;
using UCClient;

namespace Galrelin.Base.Contacts
{
	/// <summary>An add-in's own settings dialog: its page (any control with GetValues and SetValues) with
	/// OK and Cancel. Config hands the page the settings and takes back what the page holds.</summary>
	public class frmCfgPage : Form
	{
		private readonly Func<dbPacket> getValues;
		private readonly Action<dbPacket> setValues;
		private dbPacket m_Config;

		public frmCfgPage(string title, Control page, Func<dbPacket> getValues, Action<dbPacket> setValues)
		{
			this.getValues = getValues;
			this.setValues = setValues;
			Text = title;
			page.Width = Math.Max(page.Width, 370);
			Controls.Add(page);
			Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(page.Right - 170, page.Bottom + 6) };
			Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(page.Right - 85, page.Bottom + 6) };
			Controls.Add(ok);
			Controls.Add(cancel);
			ClientSize = new Size(page.Right + 5, ok.Bottom + 8);
			AcceptButton = ok;
			CancelButton = cancel;
			ContactsBase.trans.TranslateComponent(this);
		}

		public dbPacket Config
		{
			get
			{
				foreach (dbPacket value in getValues().SubPackets) m_Config.set_SubPacket(value.Name, false, value);
				return m_Config;
			}
			set
			{
				m_Config = value ?? new dbPacket("Configuration", "");
				setValues(m_Config);
			}
		}
	}
}
