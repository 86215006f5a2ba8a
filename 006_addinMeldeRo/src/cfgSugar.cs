namespace addinMeldeRo
{
	/// <summary>Sugar's settings page: url (ending in "/"), user, password (stored encrypted) and the modules read.</summary>
	public class cfgSugar : cfgWeb
	{
		public cfgSugar() : base(new[] { new[] { "url", "URL" }, new[] { "user", "User" }, new[] { "EncryptedPassword", "Password", "Sugar" } }, "modules", "Accounts", "Contacts", "Leads", "Employees") { }
	}
	public class frmCfgSugar : frmCfgWeb { public frmCfgSugar() : base("Sugar", new cfgSugar()) { } }
}
