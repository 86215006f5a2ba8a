using System.Drawing;
using System.Text;
using System.Windows.Forms;
using UCClient;

namespace addinCRM
{
	/// <summary>A settings page of a CRM add-in: rows of a label and a box, each box a setting of the
	/// add-in's configuration; a list of checks is a sub-packet holding one element a checked name
	/// (entities, types, ledgers); the password is kept as EncryptedPassword under the add-in's key.</summary>
	public class cfgPage : UserControl
	{
		private TextBox txtPassword;
		private string m_Key;

		protected Control AddRow(string setting, string label, Control box)
		{
			int top = 4;
			foreach (Control c in Controls) top = System.Math.Max(top, c.Bottom + 4);
			Controls.Add(new Label { Text = label, Location = new Point(4, top + 2), Width = 120 });
			box.Name = setting;
			box.SetBounds(130, top, 230, box is CheckedListBox ? 20 + 16 * ((CheckedListBox)box).Items.Count : 20);
			Controls.Add(box);
			Height = box.Bottom + 6;
			return box;
		}

		protected void AddPassword(string key)
		{
			m_Key = key;
			txtPassword = (TextBox)AddRow("Password", "Password", new TextBox { UseSystemPasswordChar = true });
		}

		protected void AddChecks(string setting, string label, params string[] names)
		{
			CheckedListBox list = new CheckedListBox { CheckOnClick = true };
			list.Items.AddRange(names);
			AddRow(setting, label, list);
		}

		public virtual void SetValues(dbPacket data)
		{
			foreach (Control box in Controls)
			{
				if (box is CheckedListBox)
				{
					CheckedListBox list = (CheckedListBox)box;
					for (int i = 0; i < list.Items.Count; i++)
						list.SetItemChecked(i, data.get_SubPacket(box.Name, false).get_SubPacket(list.Items[i].ToString(), false).Valid());
				}
				else if (box is CheckBox) ((CheckBox)box).Checked = data.get_Value(box.Name, "0").ToString() == "1";
				else if (box == txtPassword) box.Text = Helper.DecryptAES(data.get_Value("EncryptedPassword", "").ToString(), m_Key);
				else if (!(box is Label)) box.Text = data.get_Value(box.Name, "").ToString();
			}
		}

		public virtual dbPacket GetValues()
		{
			dbPacket values = new dbPacket("xml", "");
			foreach (Control box in Controls)
			{
				if (box is CheckedListBox)
				{
					dbPacket checks = new dbPacket(box.Name, "");
					foreach (object name in ((CheckedListBox)box).CheckedItems) checks.AppendValues(name.ToString());
					values.Append(checks);
				}
				else if (box is CheckBox) values.set_Value(box.Name, null, ((CheckBox)box).Checked ? "1" : "0");
				else if (box == txtPassword) values.set_Value("EncryptedPassword", null, Helper.EncryptAES(Encoding.UTF8.GetBytes(box.Text), m_Key));
				else if (!(box is Label)) values.set_Value(box.Name, null, box.Text);
			}
			return values;
		}
	}

	/// <summary>Microsoft Dynamics AX: the SQL Server database and what is searched.</summary>
	public class cfgAX : cfgPage
	{
		public cfgAX()
		{
			AddRow("Server", "Server", new TextBox());
			AddRow("Database", "Database", new TextBox());
			AddRow("Trusted", "Windows logon", new CheckBox());
			AddRow("Username", "User", new TextBox());
			AddPassword("MSAX");
			AddRow("DrillDownID", "Drill-down id", new TextBox());
			AddChecks("entities", "Search", "Contacts", "Customers", "Vendors", "Business_Relations", "Bank_Accounts", "Bank_Groups");
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	/// <summary>Maximizer: the ODBC data source, its kind (MaxODBC or the AMGR tables) and the record types searched.</summary>
	public class cfgMax : cfgPage
	{
		public cfgMax()
		{
			AddRow("DSN", "Data source (DSN)", new TextBox());
			AddRow("User", "User", new TextBox());
			AddPassword("Maximizer");
			ComboBox type = new ComboBox();
			type.Items.AddRange(new object[] { "MaxODBC", "AMGR" });
			AddRow("DBType", "Database type", type);
			AddChecks("types", "Search", "Companies", "Contacts", "Individuals");
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	/// <summary>Microsoft Dynamics NAV: the database (0 SQL Server, 1/2 a DSN), the company, the client Show opens and what is searched.</summary>
	public class cfgNAV : cfgPage
	{
		public cfgNAV()
		{
			AddRow("DBType", "0 Server, 1/2 DSN", new TextBox());
			AddRow("DSN", "Data source (DSN)", new TextBox());
			AddRow("Server", "Server", new TextBox());
			AddRow("Database", "Database", new TextBox());
			AddRow("Company", "Company", new TextBox());
			AddRow("Shared", "Shared tables", new CheckBox());
			AddRow("Windows", "Windows logon", new CheckBox());
			AddRow("User", "User", new TextBox());
			AddPassword("ENCRYPTION_KEY_PLACEHOLDER");
			AddRow("RTC", "Client 0/1/2 (web)", new TextBox());
			AddRow("WebClientURL", "Web client URL", new TextBox());
			AddChecks("entities", "Search", "Contacts", "Customers", "Vendors", "Employees", "Salespeople", "Bank_Accounts");
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	/// <summary>Sage 50 Accounts: the data folder and ODBC driver, the user and the ledgers searched.</summary>
	public class cfgSage50 : cfgPage
	{
		public cfgSage50()
		{
			AddRow("DataPath", "Data folder", new TextBox());
			AddRow("Driver", "ODBC driver", new TextBox());
			AddRow("User", "User", new TextBox());
			AddPassword("Sage50");
			AddChecks("ledgers", "Search", "Purchase", "Sales");
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	/// <summary>SuperOffice: the ODBC data source, its schema prefix and what is searched.</summary>
	public class cfgSuperOffice : cfgPage
	{
		public cfgSuperOffice()
		{
			AddRow("DSN", "Data source (DSN)", new TextBox());
			AddRow("Username", "User", new TextBox());
			AddPassword("SuperOffice");
			AddRow("Prefix", "Table prefix", new TextBox { Text = "crm5" });
			AddChecks("entities", "Search", "Companies", "Contacts");
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	/// <summary>Sage CRM (SalesBase): the database file and what is searched (the page named frmCfgSalesBase).</summary>
	public class cfgSalesBase : cfgPage
	{
		public cfgSalesBase()
		{
			AddRow("Path", "Database file", new TextBox());
			AddChecks("entities", "Search", "Companies", "Contacts");
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	/// <summary>A CRM add-in's own settings dialog: its page with OK and Cancel (004's dialog).</summary>
	public class frmCfgPage : Galrelin.Base.Contacts.frmCfgPage
	{
		public frmCfgPage(string title, cfgPage page) : base(title, page, page.GetValues, page.SetValues) { }
	}

	public class frmCfgAX : frmCfgPage { public frmCfgAX() : base("Microsoft Dynamics AX", new cfgAX()) { } }
	public class frmCfgNAV : frmCfgPage { public frmCfgNAV() : base("Microsoft Dynamics NAV", new cfgNAV()) { } }
	public class frmCfgSage50 : frmCfgPage { public frmCfgSage50() : base("Sage 50 Accounts", new cfgSage50()) { } }
	public class frmCfgSuperOffice : frmCfgPage { public frmCfgSuperOffice() : base("SuperOffice CRM", new cfgSuperOffice()) { } }
}
