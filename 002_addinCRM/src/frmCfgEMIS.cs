namespace addinCRM
{
	/// <summary>EMIS' own settings dialog: its page (cfgEMIS) with OK and Cancel.</summary>
	public class frmCfgEMIS : Galrelin.Base.Contacts.frmCfgPage
	{
		public frmCfgEMIS() : this(new cfgEMIS()) { }

		private frmCfgEMIS(cfgEMIS page) : base("EMIS", page, page.GetValues, page.SetValues) { }
	}
}
