namespace addinCRM
{
	/// <summary>Capita SIMS: the SIMS server, the school, the user that the Galrelin SIMS add-in logs in as, and what is searched.</summary>
	public class cfgSIMS : cfgPage
	{
		public cfgSIMS()
		{
			AddRow("Server", "Server", new System.Windows.Forms.TextBox());
			AddRow("School", "School", new System.Windows.Forms.TextBox());
			AddRow("User", "User", new System.Windows.Forms.TextBox());
			AddPassword("SIMS");
			AddChecks("entities", "Search", "Agencies", "People");
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	public class frmCfgSIMS : frmCfgPage { public frmCfgSIMS() : base("Capita SIMS", new cfgSIMS()) { } }
}
