using System;
using System.Drawing;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;
using AES = Galrelin.Base.Contacts.Helper;

namespace Melde.Tests
{
	/// <summary>Batchbook, Highrise, ZohoCRM, vtiger and OpenERP as the host calls them (settings
	/// dialog and page, Initialize, Load, Search, GetContactData, GetPicture, Cache*, DoAction),
	/// against the stand-in web CRM site.</summary>
	public class WebCRMTests : IClassFixture<CRMSiteFixture>
	{
		private readonly CRMSiteFixture site;
		public WebCRMTests(CRMSiteFixture site) { this.site = site; }

		/// <summary>The settings each add-in's own dialog saves: "Key=value" fills a text box, a bare name ticks an entity type.</summary>
		private string[] Settings(string addin, string secret = null)
		{
			switch (addin)
			{
				case "Batchbook": return new[] { "URL=" + site.Url + "/batchbook", "Token=" + (secret ?? "bb-7f3a9c"), "Individuals", "Companies" };
				case "Highrise": return new[] { "URL=" + site.Url + "/highrise", "EncryptedPassword=" + (secret ?? "hr-51d2e8"), "People", "Companies" };
				case "ZohoCRM": return new[] { "URL=" + site.Url + "/zoho", "AuthToken=" + (secret ?? "zc-93b1f0"), "Contacts", "Accounts", "Leads", "Cases" };
				case "vtiger": return new[] { "URL=" + site.Url + "/vtiger", "Username=admin", "EncryptedAccessKey=" + (secret ?? "vt-Qx81Lm"), "Accounts", "Contacts", "Leads", "Vendors" };
				default: return new[] { "URL=" + site.Url + "/openerp/", "Database=demo", "Username=admin", "EncryptedPassword=" + (secret ?? "oe-Z4k2"), "Partners", "Leads", "Employees", "Applicants", "Companies" };
			}
		}

		private IDeviceContacts Device(string addin, string secret = null)
		{
			IDeviceContacts device = (IDeviceContacts)Activator.CreateInstance(typeof(addinMeldeRo.ContactsBase).Assembly.GetType("addinMeldeRo." + addin));
			dbPacket config = CRMSiteFixture.Save((Form)Activator.CreateInstance(typeof(addinMeldeRo.ContactsBase).Assembly.GetType("addinMeldeRo.frmCfg" + addin)), Settings(addin, secret));
			Assert.True(device.Initialize(config).Success);
			return device;
		}

		private static dbResult Search(IDeviceContacts device, string values)
		{
			return device.Search("CONTACT", new dbPacket("Filter", values + ",MaxRows=10"));
		}

		[Theory]
		[InlineData("Batchbook", "Token", "bb-7f3a9c")]
		[InlineData("Highrise", "EncryptedPassword", "hr-51d2e8")]
		[InlineData("ZohoCRM", "AuthToken", "zc-93b1f0")]
		[InlineData("vtiger", "EncryptedAccessKey", "vt-Qx81Lm")]
		[InlineData("OpenERP", "EncryptedPassword", "oe-Z4k2")]
		public void SettingsPageOpensSavesAndReadsBack(string addin, string key, string secret)
		{
			IDeviceContacts device = Device(addin);
			dbPacket config = (dbPacket)device.GetProperty("Configuration");
			string page = ((dbPacket)device.GetProperty("ConfigurationControls")).get_Value("Page1\\Id", "").ToString();
			Assert.Equal("cfg" + addin, page);
			dynamic control = device.GetProperty(page);
			Assert.IsAssignableFrom<UserControl>((object)control);
			control.SetValues(config);
			dbPacket read = control.GetValues();
			foreach (dbPacket value in read.SubPackets) Assert.Equal(config.get_SubPacket(value.Name, false).OuterXml, value.OuterXml);
			string stored = config.get_Value(key, "").ToString();
			Assert.Equal(secret, key.StartsWith("Encrypted") ? AES.DecryptAES(stored, addin == "vtiger" ? "vtiger" : addin) : stored);
		}

		[Theory]
		[InlineData("Batchbook", "+44 20 7946 0101", "Anna Fischer", "Who=Fischer", "Fischer Bau", "/batchbook/contacts/show/101")]
		[InlineData("Highrise", "212 555 0111", "Ben Carter", "Who=Acme", "Acme Widgets", "/highrise/companies/21")]
		[InlineData("ZohoCRM", "030 901820", "Clara Weiss", "Who=Weiss", "Weiss GmbH", "ShowEntityInfo.do?id=5001&module=Accounts")]
		[InlineData("vtiger", "01 42 68 53 05", "Marie Dupont", "Who=Bernard", "Bernard SARL", "module=Leads&action=DetailView&record=7")]
		[InlineData("OpenERP", "011 765 4302", "Giulia Verdi", "Who=Gallo", "Gallo", "/web/webclient/home#id=4&view_type=page&title=undefined&model=hr.applicant")]
		public void TestSearchByNumberAndByNameAndShow(string addin, string tel, string byTel, string who, string byName, string shown)
		{
			IDeviceContacts device = Device(addin);
			Assert.True(device.Load().Success);
			dbResult r = Search(device, "Telephone=" + tel);
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.Contains(byTel, r.FirstEntity.OuterXml);
			r = Search(device, who);
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.Contains(byName, r.FirstEntity.OuterXml);
			r = device.DoAction("ShowContact", r.FirstEntity.get_Value("Id", "").ToString());
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.True(site.Asked(shown), site.Shown());
			Assert.True(device.Unload().Success);
		}

		[Theory]
		[InlineData("Batchbook", "Telephone=+44 20 7946 0101", "Address\\Business\\Town", "London", true)]
		[InlineData("Highrise", "Telephone=212 555 0111", "Email", "ben@carter.example", true)]
		[InlineData("vtiger", "Telephone=01 42 68 53 05", "Address\\Business\\PostalCode", "75001", false)]
		[InlineData("OpenERP", "Who=Paolo", "Email", "paolo@neri.example", true)]
		public void ContactDataAndPictureComeBack(string addin, string search, string field, string value, bool picture)
		{
			IDeviceContacts device = Device(addin);
			Assert.True(device.Load().Success);
			dbPacket found = Search(device, search).FirstEntity;
			dbResult r = device.GetContactData("CONTACT", found.get_Value("Id", "").ToString());
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.Equal(value, r.Packet.get_Value(field, "").ToString());
			// the picture: Batchbook's from the contact's Picture address, the others' from its Id
			Image image = device.GetPicture("Picture", addin == "Batchbook" ? found.get_Value("Picture", "").ToString() : found.get_Value("Id", "").ToString());
			Assert.Equal(picture, image != null);
		}

		[Theory]
		[InlineData("Batchbook", "Who=Fischer", "Fischer Bau", "London")]
		[InlineData("Highrise", "Who=Carter", "Carter Ltd", "New York")]
		[InlineData("ZohoCRM", "Who=Weiss", "Weiss GmbH", "Berlin")]
		[InlineData("vtiger", "Who=Dupont", "Dupont SA", "Paris")]
		[InlineData("OpenERP", "Who=Rossi", "Rossi Srl", "Milano")]
		public void AddressBookFindsTheContacts(string addin, string who, string name, string town)
		{
			IDeviceContacts device = Device(addin);
			Assert.True(device.Load().Success);
			UCClientUI.Contacts book = new UCClientUI.Contacts();
			book.Initialize(device, new dbPacket("Filter", who + ",MaxRows=10"));
			ListView list = (ListView)book.Controls[0];
			Assert.NotEmpty(list.Items);
			Assert.Equal(name, list.Items[0].Text);
			Assert.Equal(town, list.Items[0].SubItems[3].Text);
			Assert.Equal(device.GetProperty("Name"), list.Items[0].SubItems[4].Text);
		}

		[Theory]
		[InlineData("Batchbook", "+44 7700 900101", "Anna Fischer")]
		[InlineData("Highrise", "+1 917 555 0112", "Ben Carter")]
		[InlineData("ZohoCRM", "030 901820", "Clara Weiss")]
		[InlineData("vtiger", "06 12 34 56 78", "Marie Dupont")]
		[InlineData("OpenERP", "+39 333 123 4501", "Rossi Srl")]
		public void AnInboundCallersNumberIsLookedUp(string addin, string tel, string caller)
		{
			// the search the device makes for a new call's other party (UCClient Device.LookUpContact)
			IDeviceContacts device = Device(addin);
			Assert.True(device.Load().Success);
			dbResult r = device.Search("CONTACT", new dbPacket("Filter", "Telephone=" + tel + ",MaxRows=1"));
			Assert.True(r.Success, r.ErrorText);
			Assert.Contains(caller, r.FirstEntity.OuterXml);
		}

		[Fact]
		public void ZohoGivesNoContactData()
		{
			IDeviceContacts device = Device("ZohoCRM");
			Assert.Equal("NODATA", device.GetContactData("CONTACT", "C4001").ErrorCode);
		}

		[Theory]
		[InlineData("Batchbook", 26, "offset=20")]
		[InlineData("Highrise", 29, "people.xml?n=25")]
		[InlineData("ZohoCRM", 206, "fromIndex=201")]
		[InlineData("vtiger", 108, "LIMIT+100")]
		[InlineData("OpenERP", 8, "")]
		public void CacheRunsToItsEndPageByPage(string addin, int count, string nextPage)
		{
			IDeviceContacts device = Device(addin);
			Assert.True(device.Load().Success);
			Assert.True(device.CacheStart("CONTACT").Success);
			int n = 0;
			for (dbResult r = device.CacheRecord(); r.Packet.get_Value("Eof", "") .ToString() != "1"; r = device.CacheRecord())
			{
				Assert.True(r.Success, r.ErrorText);
				Assert.NotEqual("", r.Packet.get_Value("Id", "").ToString());
				Assert.True(++n <= count, "more records than the site holds");
				// a caller's lookup between two records leaves the cache's page as it was
				if (n == 1) Search(device, "Who=Fischer");
			}
			Assert.Equal(count, n);
			Assert.True(device.CacheStop().Success);
			Assert.Contains(nextPage, site.Log(), StringComparison.OrdinalIgnoreCase);
		}

		[Theory]
		[InlineData("Batchbook", true, "FAILURE")]
		[InlineData("Highrise", true, "DATAERROR")]
		[InlineData("ZohoCRM", true, "DATAERROR")]
		[InlineData("vtiger", false, "Login failed. Unexpected response. Check the URL.")]
		[InlineData("OpenERP", false, "response contains Boolean value where Int32 expected")]
		public void AWrongTokenOrPasswordEndsAsTheCodeSays(string addin, bool loads, string error)
		{
			IDeviceContacts device = Device(addin, "wrong");
			dbResult r = device.Load();
			Assert.Equal(loads, r.Success);
			if (loads) r = Search(device, "Telephone=020 7946 0101");
			Assert.False(r.Success);
			Assert.True(r.ErrorCode == error || r.ErrorText == error, r.ErrorCode + " " + r.ErrorText);
		}

		[Fact]
		public void VtigerReadsCompactJson()
		{
			addinMeldeRo.vtiger vt = new addinMeldeRo.vtiger();
			MethodInfo val = typeof(addinMeldeRo.vtiger).GetMethod("JSONval", BindingFlags.NonPublic | BindingFlags.Instance);
			MethodInfo array = typeof(addinMeldeRo.vtiger).GetMethod("JSONarray", BindingFlags.NonPublic | BindingFlags.Instance);
			string json = "{\"success\":true,\"result\":[{\"id\":\"12x5\",\"firstname\":\"Marie\"},{\"id\":\"12x6\",\"firstname\":\"Jean\"}]}";
			Assert.Equal("true", val.Invoke(vt, new object[] { json, "success", "false" }));
			Assert.Equal("false", val.Invoke(vt, new object[] { "{\"success\":true}", "success", "false" }));
			Assert.Equal("T1", val.Invoke(vt, new object[] { "{\"success\":true,\"result\":{\"token\":\"T1\",\"serverTime\":1}}", "result/token", "" }));
			string[] records = (string[])array.Invoke(vt, new object[] { json, "result" });
			Assert.Equal(2, records.Length);
			Assert.Equal("Jean", val.Invoke(vt, new object[] { records[1], "firstname", "" }));
			// a quote in a value comes escaped, and so do letters beyond ASCII
			records = (string[])array.Invoke(vt, new object[] { "{\"result\":[{\"vendorname\":\"Fr\\u00e8res \\\"Roux\",\"id\":\"13x9\"},{\"id\":\"13x10\"}]}", "result" });
			Assert.Equal(2, records.Length);
			Assert.Equal("Fr\u00e8res \"Roux", val.Invoke(vt, new object[] { records[0], "vendorname", "" }));
		}
	}
}
