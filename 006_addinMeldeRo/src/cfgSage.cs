using System.Windows.Forms;

namespace addinMeldeRo
{
	/// <summary>Sage CRM's settings page: the web page's fields, with ShowContactIE ("1" or not) behind a check box.</summary>
	public class cfgSage : cfgWeb
	{
		public cfgSage() : base(new[] { new[] { "URL", "URL" }, new[] { "Username", "Username" }, new[] { "EncryptedPassword", "Password", "SageCRM" }, new[] { "ShowContactIE", "Show contacts" } }, "Entities", "Companies", "Persons", "Leads")
		{
			TextBox box = (TextBox)Controls["txtShowContactIE"];
			CheckBox check = new CheckBox { Name = "chkShowContactIE", Text = ContactsBase.trans.Translate("in Internet Explorer"), Location = box.Location, Width = box.Width };
			box.Visible = false;
			box.TextChanged += delegate { check.Checked = box.Text == "1"; };
			check.CheckedChanged += delegate { box.Text = check.Checked ? "1" : "0"; };
			Controls.Add(check);
		}
	}

	public class frmCfgSage : frmCfgWeb { public frmCfgSage() : base("Sage CRM", new cfgSage()) { } }
}
