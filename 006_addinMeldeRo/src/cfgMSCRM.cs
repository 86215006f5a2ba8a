using System.Drawing;
using System.Windows.Forms;
using UCClient;

namespace addinMeldeRo
{
	/// <summary>Microsoft Dynamics CRM's settings page: the web page's boxes and entity types, plus the
	/// authentication type, CRM Online's location, HTTPS (read as a boolean) and Use2011 ("1").</summary>
	public class cfgMSCRM : cfgWeb
	{
		private readonly ComboBox cboAuthenticationType = new ComboBox { Name = "cboAuthenticationType" };
		private readonly ComboBox cboLocation = new ComboBox { Name = "cboLocation" };
		private readonly CheckBox chkHTTPS = new CheckBox { Name = "chkHTTPS", Text = "HTTPS" };
		private readonly CheckBox chkUse2011 = new CheckBox { Name = "chkUse2011", Text = "CRM 2011" };

		public cfgMSCRM() : base(new[] { new[] { "Server", "Server" }, new[] { "Organization", "Organization" }, new[] { "Username", "Username" }, new[] { "Domain", "Domain" },
			new[] { "EncryptedPassword", "Password", "MSCRM" }, new[] { "LiveID", "Live ID" }, new[] { "EncryptedLivePwd", "Live password", "Live" } }, "Entities", "Accounts", "Contacts", "Leads", "Users")
		{
			cboAuthenticationType.Items.AddRange(new object[] { "Integrated", "AD", "SPLA" });
			cboLocation.Items.AddRange(new object[] { "Americas", "EMEA", "APAC" });
			int top = Height - 8;
			Controls.Add(new Label { Text = "Authentication", Location = new Point(4, top + 2), Width = 100 });
			cboAuthenticationType.SetBounds(110, top, 220, 20);
			Controls.Add(new Label { Text = "Location", Location = new Point(4, top + 30), Width = 100 });
			cboLocation.SetBounds(110, top + 28, 220, 20);
			chkHTTPS.SetBounds(110, top + 56, 95, 20);
			chkUse2011.SetBounds(210, top + 56, 95, 20);
			Controls.AddRange(new Control[] { cboAuthenticationType, cboLocation, chkHTTPS, chkUse2011 });
			Height = top + 84;
			ContactsBase.trans.TranslateComponent(this);
		}

		public override void SetValues(dbPacket data)
		{
			base.SetValues(data);
			cboAuthenticationType.Text = data.get_Value("AuthenticationType", "").ToString();
			cboLocation.Text = data.get_Value("Location", "").ToString();
			chkHTTPS.Checked = (bool)data.get_Value("HTTPS", false);
			chkUse2011.Checked = data.get_Value("Use2011", "0").ToString() == "1";
		}

		public override dbPacket GetValues()
		{
			dbPacket values = base.GetValues();
			values.set_Value("AuthenticationType", null, cboAuthenticationType.Text);
			values.set_Value("Location", null, cboLocation.Text);
			values.set_Value("HTTPS", null, chkHTTPS.Checked ? "True" : "False");
			values.set_Value("Use2011", null, chkUse2011.Checked ? "1" : "0");
			return values;
		}
	}

	public class frmCfgMSCRM : frmCfgWeb { public frmCfgMSCRM() : base("Microsoft Dynamics CRM", new cfgMSCRM()) { } }
}
