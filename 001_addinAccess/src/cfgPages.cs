using System.Drawing;
using System.Text;
using System.Windows.Forms;
using UCClient;

namespace addinAccess
{
	/// <summary>A settings page of the Access add-in: rows of a label and a box, each box a setting
	/// of the add-in's configuration (SetValues reads them, GetValues gives them back).</summary>
	public class cfgPage : UserControl
	{
		protected Control AddRow(string setting, string label, Control box)
		{
			int row = Controls.Count / 2;
			Controls.Add(new Label { Text = label, Location = new Point(4, 6 + row * 26), Width = 120 });
			box.Name = setting;
			box.SetBounds(130, 4 + row * 26, 230, 20);
			Controls.Add(box);
			Height = 10 + (row + 1) * 26;
			return box;
		}

		public virtual void SetValues(dbPacket data)
		{
			foreach (Control box in Controls)
			{
				if (box is CheckBox) ((CheckBox)box).Checked = data.get_Value(box.Name, "0").ToString() == "1";
				else if (!(box is Label)) box.Text = data.get_Value(box.Name, "").ToString();
			}
		}

		public virtual dbPacket GetValues()
		{
			dbPacket values = new dbPacket("xml", "");
			foreach (Control box in Controls)
			{
				if (box is CheckBox) values.set_Value(box.Name, null, ((CheckBox)box).Checked ? "1" : "0");
				else if (!(box is Label)) values.set_Value(box.Name, null, box.Text);
			}
			return values;
		}
	}

	/// <summary>The database: its file, the user and password (kept as EncryptedPassword), the
	/// workgroup file of a secured database, and the base query.</summary>
	public class cfgDatabase : cfgPage
	{
		private TextBox txtPassword = new TextBox { UseSystemPasswordChar = true };

		public cfgDatabase()
		{
			AddRow("Name", "Name", new TextBox());
			AddRow("File", "Database file", new TextBox());
			AddRow("Username", "User", new TextBox());
			AddRow("Password", "Password", txtPassword);
			AddRow("UseMDW", "Secured (MDW)", new CheckBox());
			AddRow("MDW", "Workgroup file", new TextBox());
			AddRow("Query", "Query", new TextBox());
			ContactsBase.trans.TranslateComponent(this);
		}

		public override void SetValues(dbPacket data)
		{
			base.SetValues(data);
			txtPassword.Text = Helper.DecryptAES(data.get_Value("EncryptedPassword", "").ToString(), "Access");
		}

		public override dbPacket GetValues()
		{
			dbPacket values = base.GetValues();
			values.get_SubPacket("Password", false).RemoveFromParent();
			values.set_Value("EncryptedPassword", null, Helper.EncryptAES(Encoding.UTF8.GetBytes(txtPassword.Text), "Access"));
			return values;
		}
	}

	/// <summary>The field mapping: one row a field of the contact (Contact Name, Company Name,
	/// Contact Given Name, Contact Surname, Id, a telephone, an address, an email...), its type
	/// (Phone number, Address, Email; for Id the .NET type of the key) and the column.</summary>
	public class cfgFields : cfgPage
	{
		private DataGridView grid = new DataGridView { Dock = DockStyle.Fill, AllowUserToAddRows = true };

		public cfgFields()
		{
			grid.Columns.Add("name", "Field");
			grid.Columns.Add("type", "Type");
			grid.Columns.Add("column", "Column");
			Controls.Add(grid);
			Height = 160;
			ContactsBase.trans.TranslateComponent(this);
		}

		public override void SetValues(dbPacket data)
		{
			grid.Rows.Clear();
			foreach (dbPacket field in data.SubPackets)
				if (field.Name == "field") grid.Rows.Add(field.get_Attribute("name", ""), field.get_Attribute("type", ""), field.InnerText);
		}

		public override dbPacket GetValues()
		{
			dbPacket values = new dbPacket("xml", "");
			foreach (DataGridViewRow row in grid.Rows)
			{
				if (row.IsNewRow) continue;
				dbPacket field = new dbPacket("field", "");
				field.set_Attribute("name", "", System.Convert.ToString(row.Cells[0].Value));
				field.set_Attribute("type", "", System.Convert.ToString(row.Cells[1].Value));
				field.InnerText = System.Convert.ToString(row.Cells[2].Value);
				values.Append(field);
			}
			return values;
		}
	}

	/// <summary>Show Contact: in a form (0: the form, the control the id is found in) or by a
	/// procedure (1: its name and its arguments, %id%, %Field%).</summary>
	public class cfgActions : cfgPage
	{
		public cfgActions()
		{
			AddRow("PopDatabase", "Database", new TextBox());
			AddRow("ShowContact", "0 form, 1 procedure", new TextBox());
			AddRow("ShowContactForm", "Form", new TextBox());
			AddRow("ShowContactControl", "Control", new TextBox());
			AddRow("ShowContactProc", "Procedure", new TextBox());
			AddRow("ShowContactArgs", "Arguments", new TextBox());
			ContactsBase.trans.TranslateComponent(this);
		}
	}

	/// <summary>The Access add-in's own settings dialog: its three pages with OK and Cancel.</summary>
	public class frmCfgAccess : Form
	{
		private cfgPage[] pages = { new cfgDatabase(), new cfgFields(), new cfgActions() };
		private dbPacket m_Config;

		public frmCfgAccess()
		{
			Text = "Microsoft Access";
			FlowLayoutPanel panel = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, AutoScroll = true };
			foreach (cfgPage page in pages) { page.Width = 380; panel.Controls.Add(page); }
			Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
			Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
			panel.Controls.Add(ok);
			panel.Controls.Add(cancel);
			Controls.Add(panel);
			ClientSize = new Size(420, 560);
			AcceptButton = ok;
			CancelButton = cancel;
			ContactsBase.trans.TranslateComponent(this);
		}

		public dbPacket Config
		{
			get
			{
				dbPacket config = new dbPacket("Configuration", "");
				foreach (cfgPage page in pages)
					foreach (dbPacket value in page.GetValues().SubPackets) config.Append(value);
				return config;
			}
			set
			{
				m_Config = value ?? new dbPacket("Configuration", "");
				foreach (cfgPage page in pages) page.SetValues(m_Config);
			}
		}
	}
}
