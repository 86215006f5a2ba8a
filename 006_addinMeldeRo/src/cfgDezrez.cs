namespace addinMeldeRo
{
	public class cfgDezrez : cfgWeb
	{
		public cfgDezrez() : base(new[] { new[] { "Server", "SQL Server" }, new[] { "Username", "Username" }, new[] { "EncryptedPassword", "Password", "Dezrez" } }, "entities", "Agents", "Branches", "Companies", "Customers") { }
	}
	public class frmCfgDezrez : frmCfgWeb { public frmCfgDezrez() : base("Dezrez", new cfgDezrez()) { } }
}
