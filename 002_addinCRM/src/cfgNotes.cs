namespace addinCRM
{
	/// <summary>Lotus Notes: the Domino server (empty or 127.0.0.1: this machine), the database, the ID's user
	/// name and password, and the form whose documents are the contacts.</summary>
	public class cfgNotes : cfgPage
	{
		public cfgNotes()
		{
			AddRow("Server", "Server", new System.Windows.Forms.TextBox());
			AddRow("Database", "Database", new System.Windows.Forms.TextBox());
			AddRow("Username", "User", new System.Windows.Forms.TextBox());
			AddPassword("Notes");
			AddRow("Form", "Form", new System.Windows.Forms.TextBox());
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	public class frmCfgNotes : frmCfgPage { public frmCfgNotes() : base("Lotus Notes", new cfgNotes()) { } }
}
