using System;
using System.Text;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;
using AES = Galrelin.Base.Contacts.Helper;

namespace Melde.Tests
{
	/// <summary>The SalesForce add-in as the host calls it (its dialog and page, Initialize, Load, Search,
	/// GetContactData, Cache*, DoAction) against the stand-in partner SOAP service (stubs/CRMSite/SalesForce.cs).</summary>
	public class SalesForceTests : IClassFixture<CRMSiteFixture>
	{
		private readonly CRMSiteFixture site;
		public SalesForceTests(CRMSiteFixture site) { this.site = site; }

		private dbPacket Save(string password)
		{
			return CRMSiteFixture.Save(new addinMeldeRo.frmCfgSalesForce(), "user=sf.user@example.com", "ProtectedPassword=" + password, "LoginURL=" + site.Url + "/salesforce", "Accounts", "Contacts", "Leads");
		}

		private IDeviceContacts Device(string password = "sf-Pw7kQ2", bool load = true)
		{
			IDeviceContacts device = new addinMeldeRo.SalesForce();
			Assert.True(device.Initialize(Save(password)).Success);
			if (load) Assert.True(device.Load().Success, ((dbPacket)device.GetProperty("Log")).OuterXml);
			return device;
		}

		private static dbResult Search(IDeviceContacts device, string values)
		{
			dbResult r = device.Search("CONTACT", new dbPacket("Filter", values + ",MaxRows=10"));
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			return r;
		}

		[Fact]
		public void SettingsPageOpensSavesAndReadsBack()
		{
			IDeviceContacts device = Device(load: false);
			dbPacket config = (dbPacket)device.GetProperty("Configuration");
			Assert.Equal("cfgSalesForce", ((dbPacket)device.GetProperty("ConfigurationControls")).get_Value("Page1\\Id", "").ToString());
			dynamic page = device.GetProperty("cfgSalesForce");
			page.SetValues(config);
			Assert.Equal("sf-Pw7kQ2", ((TextBox)((Control)page).Controls.Find("txtProtectedPassword", false)[0]).Text);
			dbPacket read = page.GetValues();
			Assert.Equal(site.Url + "/salesforce", read.get_Value("LoginURL", "").ToString());
			Assert.Equal(config.get_SubPacket("objects", false).OuterXml, read.get_SubPacket("objects", false).OuterXml);
			// the password is kept protected, under the name the add-in reads first (Load shows it reads it)
			Assert.NotEqual("", read.get_Value("ProtectedPassword", "").ToString());
			Assert.DoesNotContain("sf-Pw7kQ2", read.OuterXml);
		}

		[Fact]
		public void TestSearchByNumberAndByNameAndShow()
		{
			IDeviceContacts device = Device();
			Assert.Contains("Ruth Hardcastle", Search(device, "Telephone=0113 496 0502").FirstEntity.OuterXml);
			dbPacket found = Search(device, "Who=Platt").FirstEntity;
			Assert.Equal("Platt Joinery", found.get_Value("CompanyName", "").ToString());
			dbResult shown = device.DoAction("ShowContact", found.get_Value("Id", "").ToString());
			Assert.True(shown.Success, shown.ErrorText + found.OuterXml + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.True(site.Asked("/salesforce/00Q2000000SfLd1AAA"), site.Shown());
			Assert.True(device.Unload().Success);
		}

		[Fact]
		public void ContactDataComesBack()
		{
			IDeviceContacts device = Device();
			string id = Search(device, "Telephone=0113 496 0502").FirstEntity.get_Value("Id", "").ToString();
			Assert.Equal("Contact:0032000000SfCo1AAA", id);
			dbResult r = device.GetContactData("CONTACT", id);
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.Equal("Ms. Ruth Hardcastle", r.Packet.get_Value("ContactName", "").ToString());
			Assert.Equal("Pennine Mills Ltd", r.Packet.get_Value("CompanyName", "").ToString());
			Assert.Equal("0161 496 0503", r.Packet.get_Value("Telephone\\Mobile", "").ToString());
			Assert.Equal("Leeds", r.Packet.get_Value("Address\\Business\\Town", "").ToString());
			Assert.Equal("ruth@pennine.example", r.Packet.get_Value("Email", "").ToString());
		}

		[Fact]
		public void AddressBookFindsTheContacts()
		{
			IDeviceContacts device = Device();
			UCClientUI.Contacts book = new UCClientUI.Contacts();
			book.Initialize(device, new dbPacket("Filter", "Who=Pennine,MaxRows=10"));
			ListView list = (ListView)book.Controls[0];
			Assert.Equal(2, list.Items.Count);
			Assert.Equal("Pennine Mills Ltd", list.Items[0].Text);
			Assert.Equal("Leeds", list.Items[0].SubItems[3].Text);
			Assert.Equal("Salesforce CRM", list.Items[0].SubItems[4].Text);
		}

		[Fact]
		public void AnInboundCallersNumberIsLookedUp()
		{
			dbResult r = Device().Search("CONTACT", new dbPacket("Filter", "Telephone=01614960504,MaxRows=1"));
			Assert.True(r.Success, r.ErrorText);
			Assert.Contains("Owen Platt", r.FirstEntity.OuterXml);
		}

		[Fact]
		public void CacheRunsToItsEndBatchByBatch()
		{
			IDeviceContacts device = Device();
			Assert.True(device.CacheStart("CONTACT").Success);
			int n = 0;
			for (dbResult r = device.CacheRecord(); r.Packet.get_Value("Eof", "").ToString() != "1"; r = device.CacheRecord())
			{
				Assert.True(r.Success, r.ErrorText);
				Assert.StartsWith(r.Packet.get_Value("Object", "").ToString() + ":", r.Packet.get_Value("Id", "").ToString());
				Assert.True(++n <= 206, "more records than the site holds");
			}
			Assert.Equal(206, n);
			Assert.True(device.CacheStop().Success);
			Assert.Contains("salesforce queryMore", site.Log());
		}

		[Fact]
		public void AWrongPasswordEndsAsTheCodeSays()
		{
			IDeviceContacts device = Device("wrong", false);
			dbResult r = device.Load();
			Assert.False(r.Success);
			Assert.StartsWith("INVALID_LOGIN", r.ErrorText);
		}

		[Fact]
		public void ALostSessionLogsInAgain()
		{
			IDeviceContacts device = Device();
			Assert.True(device.Unload().Success); // logout: the site forgets the session
			Assert.Contains("Owen Platt", Search(device, "Telephone=0161 496 0504").FirstEntity.OuterXml);
			Assert.Contains("Pennine Mills Ltd", Search(device, "Who=Pennine").FirstEntity.OuterXml);
		}

		[Fact]
		public void AnEmptyProtectedPasswordFallsBackToTheEncryptedOne()
		{
			dbPacket config = Save("");
			config.set_Value("EncryptedPassword", null, AES.EncryptAES(Encoding.UTF8.GetBytes("sf-Pw7kQ2"), "Salesforce"));
			IDeviceContacts device = new addinMeldeRo.SalesForce();
			device.Initialize(config);
			Assert.True(device.Load().Success, ((dbPacket)device.GetProperty("Log")).OuterXml);
		}
	}
}
