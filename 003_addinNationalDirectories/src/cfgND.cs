using System.Drawing;
using System.Windows.Forms;
using UCClient;

namespace addinNationalDirectories
{
	/// <summary>The national directories' page: the directory searched (Locale, "ll-CC"), the
	/// tel.search.ch key and the web proxy the requests go through (empty: straight out).</summary>
	public class cfgND : UserControl
	{
		private ComboBox cmbLocale = new ComboBox();
		private TextBox txtAPIKey = new TextBox();
		private TextBox txtProxy = new TextBox();

		public cfgND()
		{
			cmbLocale.DropDownStyle = ComboBoxStyle.DropDownList;
			cmbLocale.Items.AddRange(new object[] { "de-CH", "fr-CH", "it-CH", "nl-BE", "fr-BE", "de-BE", "en-BE", "sv-SE" });
			AddRow(0, "Directory", cmbLocale);
			AddRow(1, "API key", txtAPIKey);
			AddRow(2, "Web proxy", txtProxy);
			Height = 90;
			ContactsBase.trans.TranslateComponent(this);
		}

		internal void AddRow(int row, string label, Control control)
		{
			Controls.Add(new Label { Text = label, Location = new Point(4, 6 + row * 28), Width = 100 });
			control.Location = new Point(110, 4 + row * 28);
			control.Width = 200;
			Controls.Add(control);
		}

		public void SetValues(dbPacket data)
		{
			cmbLocale.SelectedItem = data.get_Value("Locale", "").ToString();
			txtAPIKey.Text = data.get_Value("APIKey", "").ToString();
			txtProxy.Text = data.get_Value("Proxy", "").ToString();
		}

		public dbPacket GetValues()
		{
			dbPacket values = new dbPacket("xml", "");
			values.set_Value("Locale", null, cmbLocale.SelectedItem == null ? "" : cmbLocale.SelectedItem.ToString());
			values.set_Value("APIKey", null, txtAPIKey.Text);
			values.set_Value("Proxy", null, txtProxy.Text);
			return values;
		}
	}
}
