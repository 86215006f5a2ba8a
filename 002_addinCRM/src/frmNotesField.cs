using System.Drawing;
using System.Windows.Forms;

namespace addinCRM
{
	/// <summary>One field of the Notes mapping: the contact's field, the form's item it is read from and
	/// its type (Phone number, Email address, Address or none).</summary>
	public class frmNotesField : Form
	{
		private TextBox txtUCField = new TextBox { Location = new Point(110, 8), Width = 200 };
		private ComboBox cmbField = new ComboBox { Location = new Point(110, 36), Width = 200 };
		private ComboBox cmbType = new ComboBox { Location = new Point(110, 64), Width = 200 };
		private string m_UCField;

		public frmNotesField()
		{
			Text = "Field";
			ClientSize = new Size(320, 128);
			Controls.Add(new Label { Text = "Contact field", Location = new Point(4, 10), Width = 100 });
			Controls.Add(new Label { Text = "Form field", Location = new Point(4, 38), Width = 100 });
			Controls.Add(new Label { Text = "Type", Location = new Point(4, 66), Width = 100 });
			cmbType.Items.AddRange(new object[] { "", "Phone number", "Email address", "Address" });
			Controls.AddRange(new Control[] { txtUCField, cmbField, cmbType });
			Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(150, 96) };
			Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(235, 96) };
			Controls.Add(ok);
			Controls.Add(cancel);
			AcceptButton = ok;
			CancelButton = cancel;
			ContactsBase.trans.TranslateComponent(this);
		}

		public string[] FieldList { set { cmbField.Items.Clear(); cmbField.Items.AddRange(value); } }

		public DialogResult GetMap(string ucField, string ucFieldTranslated, string mappedType, string mappedField, bool newField, Control owner)
		{
			m_UCField = ucField;
			txtUCField.Text = ucFieldTranslated;
			txtUCField.ReadOnly = !newField;
			cmbType.Text = mappedType;
			cmbField.Text = mappedField;
			return ShowDialog(owner);
		}

		public string UCField { get { return txtUCField.ReadOnly ? m_UCField : txtUCField.Text; } }
		public string UCFieldTranslated { get { return txtUCField.Text; } }
		public string MappedField { get { return cmbField.Text; } }
		public string MappedType { get { return cmbType.Text; } }
	}
}
