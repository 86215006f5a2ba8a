using System.Windows.Forms;
using UCClient;

namespace addinCRM
{
	/// <summary>Bond Adapt v9: the server and system number of the record object and what is cached.</summary>
	public class cfgAdapt9 : cfgPage
	{
		public cfgAdapt9()
		{
			AddRow("Server", "Server", new TextBox());
			AddRow("SysNum", "System number", new TextBox());
			AddChecks("tables", "Cache", "Contacts", "Companies");
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	public class frmCfgAdapt9 : frmCfgPage { public frmCfgAdapt9() : base("Bond Adapt v9", new cfgAdapt9()) { } }
}
