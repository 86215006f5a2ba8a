namespace addinNationalDirectories
{
	/// <summary>The national directories' own settings dialog: the cfgND page with OK and Cancel (004's dialog).</summary>
	public class frmCfgND : Galrelin.Base.Contacts.frmCfgPage
	{
		public frmCfgND() : this(new cfgND()) { }

		private frmCfgND(cfgND page) : base("National Directories", page, page.GetValues, page.SetValues) { }
	}
}
