using System.Drawing;
using System.Windows.Forms;
using UCClient;

namespace addinNationalDirectories
{
	/// <summary>Google's page: the third-party-content notice, the country searched (CountryCode,
	/// the end of the Google host) and the web proxy the requests go through.</summary>
	public class cfgPoweredByGoogle : UserControl
	{
		private TextBox txtCountryCode = new TextBox();
		private TextBox txtProxy = new TextBox();

		public cfgPoweredByGoogle()
		{
			Controls.Add(new Label { Text = "Powered by Google. Results are third party content from Google Maps.", Location = new Point(4, 4), Size = new Size(320, 30) });
			Controls.Add(new Label { Text = "Country", Location = new Point(4, 40), Width = 100 });
			Controls.Add(new Label { Text = "Web proxy", Location = new Point(4, 68), Width = 100 });
			txtCountryCode.SetBounds(110, 38, 200, 20);
			txtProxy.SetBounds(110, 66, 200, 20);
			Controls.Add(txtCountryCode);
			Controls.Add(txtProxy);
			Height = 94;
			ContactsBase.trans.TranslateComponent(this);
		}

		public void SetValues(dbPacket data)
		{
			txtCountryCode.Text = data.get_Value("CountryCode", "").ToString();
			txtProxy.Text = data.get_Value("Proxy", "").ToString();
		}

		public dbPacket GetValues()
		{
			dbPacket values = new dbPacket("xml", "");
			values.set_Value("CountryCode", null, txtCountryCode.Text);
			values.set_Value("Proxy", null, txtProxy.Text);
			return values;
		}
	}
}
