using System.Drawing;
using System.Windows.Forms;

namespace addinCRM
{
	/// <summary>The FileMaker add-in's state that its pages share: the view chosen on cfgFMDSN and its fields and their types.</summary>
	public static class Filemaker
	{
		public static string m_View = "";
		public static string[] m_FieldList = new string[0];
		public static System.Type[] m_FieldTypes = new System.Type[0];
	}

	/// <summary>One field of the FileMaker mapping: the contact's field and the view's field it is read from.</summary>
	public class frmFMField : Form
	{
		private TextBox txtUCField = new TextBox { Location = new Point(110, 8), Width = 200 };
		private ComboBox cmbField = new ComboBox { Location = new Point(110, 36), Width = 200 };
		protected ComboBox cmbType = new ComboBox { Location = new Point(110, 64), Width = 200 };
		private string m_UCField;

		public frmFMField() : this("View field") { }

		/// <summary>The dialog with the label of the mapped field (frmNotesField maps a form's items).</summary>
		protected frmFMField(string fieldLabel)
		{
			Text = "Field";
			ClientSize = new Size(320, 128);
			Controls.Add(new Label { Text = "Contact field", Location = new Point(4, 10), Width = 100 });
			Controls.Add(new Label { Text = fieldLabel, Location = new Point(4, 38), Width = 100 });
			Controls.Add(new Label { Text = "Type", Location = new Point(4, 66), Width = 100 });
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

		public object MappedDataType
		{
			get
			{
				int i = cmbField.SelectedIndex;
				return i >= 0 && i < Filemaker.m_FieldTypes.Length ? (object)Filemaker.m_FieldTypes[i] : MappedType;
			}
		}
	}
}
