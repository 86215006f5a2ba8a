namespace addinCRM
{
	/// <summary>RealTime Communications: the web service's address and the DDI the customers are looked up under.</summary>
	public class cfgRTC : cfgPage
	{
		public cfgRTC()
		{
			AddRow("ServiceURL", "Service URL", new System.Windows.Forms.TextBox());
			AddRow("DDI", "DDI", new System.Windows.Forms.TextBox());
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	public class frmCfgRTC : frmCfgPage { public frmCfgRTC() : base("RealTime Communications", new cfgRTC()) { } }
}
