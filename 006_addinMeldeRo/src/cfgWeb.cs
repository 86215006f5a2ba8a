using System.Drawing;
using System.Text;
using System.Windows.Forms;
using UCClient;

namespace addinMeldeRo
{
	/// <summary>A web CRM's settings page: one text box a setting (a key given with an AES key is
	/// shown plain and stored encrypted) and one check box for each entity type the add-in reads
	/// under its sub-packet.</summary>
	public class cfgWeb : UserControl
	{
		private readonly string[][] fields;
		private readonly string sub;
		private readonly TextBox[] boxes;
		private readonly CheckBox[] checks;

		/// <param name="fields">{ key, label[, AES key] } each</param>
		public cfgWeb(string[][] fields, string sub, params string[] entities)
		{
			this.fields = fields;
			this.sub = sub;
			boxes = new TextBox[fields.Length];
			checks = new CheckBox[entities.Length];
			for (int i = 0; i < fields.Length; i++)
			{
				Controls.Add(new Label { Text = fields[i][1], Location = new Point(4, 6 + i * 28), Width = 100 });
				boxes[i] = new TextBox { Name = "txt" + fields[i][0], Location = new Point(110, 4 + i * 28), Width = 220, UseSystemPasswordChar = fields[i].Length > 2 };
				Controls.Add(boxes[i]);
			}
			for (int i = 0; i < entities.Length; i++)
			{
				checks[i] = new CheckBox { Name = "chk" + entities[i], Text = entities[i], Location = new Point(110 + (i % 3) * 100, 4 + (fields.Length + i / 3) * 28), Width = 95 };
				Controls.Add(checks[i]);
			}
			Size = new Size(340, 12 + (fields.Length + (entities.Length + 2) / 3) * 28);
			ContactsBase.trans.TranslateComponent(this);
		}

		public virtual void SetValues(dbPacket data)
		{
			for (int i = 0; i < fields.Length; i++)
			{
				string value = data.get_Value(fields[i][0], "").ToString();
				boxes[i].Text = fields[i].Length > 2 ? Helper.DecryptAES(value, fields[i][2]) : value;
			}
			dbPacket types = data.get_SubPacket(sub, false);
			foreach (CheckBox check in checks) check.Checked = types != null && types.HasSubPacket(check.Text);
		}

		public virtual dbPacket GetValues()
		{
			dbPacket values = new dbPacket("xml", "");
			for (int i = 0; i < fields.Length; i++)
				values.set_Value(fields[i][0], null, fields[i].Length > 2 ? Helper.EncryptAES(Encoding.UTF8.GetBytes(boxes[i].Text), fields[i][2]) : boxes[i].Text);
			dbPacket types = new dbPacket(sub, "");
			foreach (CheckBox check in checks) if (check.Checked) types.set_Value(check.Text, null, "1");
			values.Append(types);
			return values;
		}
	}

	/// <summary>A web CRM's own settings dialog: its page with OK and Cancel (004's dialog).</summary>
	public class frmCfgWeb : Galrelin.Base.Contacts.frmCfgPage
	{
		public frmCfgWeb(string title, cfgWeb page) : base(title, page, page.GetValues, page.SetValues) { }
	}

	public class cfgBatchbook : cfgWeb
	{
		public cfgBatchbook() : base(new[] { new[] { "URL", "URL" }, new[] { "Token", "API token" } }, "entities", "Individuals", "Companies") { }
	}
	public class frmCfgBatchbook : frmCfgWeb { public frmCfgBatchbook() : base("Batchbook", new cfgBatchbook()) { } }

	public class cfgHighrise : cfgWeb
	{
		public cfgHighrise() : base(new[] { new[] { "URL", "URL" }, new[] { "EncryptedPassword", "API token", "Highrise" } }, "Entities", "People", "Companies") { }
	}
	public class frmCfgHighrise : frmCfgWeb { public frmCfgHighrise() : base("Highrise", new cfgHighrise()) { } }

	public class cfgZohoCRM : cfgWeb
	{
		public cfgZohoCRM() : base(new[] { new[] { "URL", "URL" }, new[] { "AuthToken", "Auth token" } }, "Modules", "Leads", "Accounts", "Contacts", "Cases") { }
	}
	public class frmCfgZohoCRM : frmCfgWeb { public frmCfgZohoCRM() : base("ZohoCRM", new cfgZohoCRM()) { } }

	public class cfgvtiger : cfgWeb
	{
		public cfgvtiger() : base(new[] { new[] { "URL", "URL" }, new[] { "Username", "Username" }, new[] { "EncryptedAccessKey", "Access key", "vtiger" } }, "Modules", "Accounts", "Contacts", "Leads", "Vendors") { }
	}
	public class frmCfgvtiger : frmCfgWeb { public frmCfgvtiger() : base("vtiger", new cfgvtiger()) { } }

	public class cfgOpenERP : cfgWeb
	{
		public cfgOpenERP() : base(new[] { new[] { "URL", "URL" }, new[] { "Database", "Database" }, new[] { "Username", "Username" }, new[] { "EncryptedPassword", "Password", "OpenERP" } }, "Entities", "Partners", "Leads", "Employees", "Applicants", "Companies") { }
	}
	public class frmCfgOpenERP : frmCfgWeb { public frmCfgOpenERP() : base("OpenERP", new cfgOpenERP()) { } }
}
