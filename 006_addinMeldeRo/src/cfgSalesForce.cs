using System;
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;
using UCClient;

namespace addinMeldeRo
{
	/// <summary>Salesforce's settings page: user, password (stored as ProtectedPassword, machine-scope
	/// ProtectedData, the first the add-in reads), the login address (empty: the add-in's default) and
	/// the objects to read.</summary>
	public class cfgSalesForce : cfgWeb
	{
		private readonly TextBox password;

		public cfgSalesForce() : base(new[] { new[] { "user", "User name" }, new[] { "ProtectedPassword", "Password" }, new[] { "LoginURL", "Login URL" } }, "objects", "Accounts", "Contacts", "Leads")
		{
			password = (TextBox)Controls.Find("txtProtectedPassword", false)[0];
			password.UseSystemPasswordChar = true;
		}

		public override void SetValues(dbPacket data)
		{
			base.SetValues(data);
			string stored = data.get_Value("ProtectedPassword", "").ToString();
			password.Text = stored == "" ? "" : Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(stored), new byte[0], DataProtectionScope.LocalMachine));
		}

		public override dbPacket GetValues()
		{
			dbPacket values = base.GetValues();
			values.set_Value("ProtectedPassword", null, Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(password.Text), new byte[0], DataProtectionScope.LocalMachine)));
			return values;
		}
	}

	public class frmCfgSalesForce : frmCfgWeb { public frmCfgSalesForce() : base("Salesforce", new cfgSalesForce()) { } }
}
