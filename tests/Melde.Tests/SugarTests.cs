using System;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;
using AES = Galrelin.Base.Contacts.Helper;

namespace Melde.Tests
{
	/// <summary>Sugar as the host calls it (its settings dialog and page, Initialize, Load, Search,
	/// GetContactData, Cache*, DoAction) against the stand-in SugarCRM SOAP service of the CRM site.</summary>
	public class SugarTests : IClassFixture<CRMSiteFixture>
	{
		private readonly CRMSiteFixture site;
		public SugarTests(CRMSiteFixture site) { this.site = site; }

		private IDeviceContacts Device(string password = "sg-8Kd3p")
		{
			IDeviceContacts device = new addinMeldeRo.Sugar();
			Assert.True(device.Initialize(CRMSiteFixture.Save(new addinMeldeRo.frmCfgSugar(), "url=" + site.Url + "/sugar/", "user=admin", "EncryptedPassword=" + password, "Accounts", "Contacts", "Leads", "Employees")).Success);
			return device;
		}

		private static dbPacket Found(IDeviceContacts device, string values)
		{
			dbResult r = device.Search("CONTACT", new dbPacket("Filter", values + ",MaxRows=10"));
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			return r.FirstEntity;
		}

		[Fact]
		public void SettingsPageOpensSavesAndReadsBack()
		{
			IDeviceContacts device = Device();
			dbPacket config = (dbPacket)device.GetProperty("Configuration");
			Assert.Equal("cfgSugar", ((dbPacket)device.GetProperty("ConfigurationControls")).get_Value("Page1\\Id", "").ToString());
			dynamic page = device.GetProperty("cfgSugar");
			page.SetValues(config);
			dbPacket read = page.GetValues();
			foreach (dbPacket value in read.SubPackets) Assert.Equal(config.get_SubPacket(value.Name, false).OuterXml, value.OuterXml);
			Assert.Equal("sg-8Kd3p", AES.DecryptAES(config.get_Value("EncryptedPassword", "").ToString(), "Sugar"));
			Assert.Equal(4, config.get_SubPacket("modules", false).SubPackets.Count);
		}

		[Fact]
		public void TestSearchByNumberAndByNameAndShow()
		{
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			Assert.Equal("Ms. Ruth Ashworth", Found(device, "Telephone=0113 496 0201").get_Value("ContactName", "").ToString());
			dbPacket lead = Found(device, "Who=Hartley");
			Assert.Equal("Hartley Joinery", lead.get_Value("CompanyName", "").ToString());
			dbResult shown = device.DoAction("ShowContact", lead.get_Value("Id", "").ToString());
			Assert.True(shown.Success, shown.ErrorCode + " " + shown.ErrorText);
			Assert.True(site.Asked("/sugar/index.php?action=DetailView&module=Leads&record=lea-401"), site.Shown());
			Assert.True(device.Unload().Success);
		}

		[Theory]
		[InlineData("Contacts:con-201", "Email", "ruth@pennine.example")]
		[InlineData("Accounts:acc-101", "Address\\Shipping\\Town", "Bradford")]
		[InlineData("Leads:lea-401", "Status", "met at the fair")]
		[InlineData("Employees:emp-501", "Title", "Sales manager")]
		public void ContactDataComesBack(string id, string field, string value)
		{
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			dbResult r = device.GetContactData("CONTACT", id);
			Assert.True(r.Success, r.ErrorText);
			Assert.Equal(value, r.Packet.get_Value(field, "").ToString());
		}

		[Fact]
		public void AddressBookFindsTheContacts()
		{
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			UCClientUI.Contacts book = new UCClientUI.Contacts();
			book.Initialize(device, new dbPacket("Filter", "Who=Ashworth,MaxRows=10"));
			ListView list = (ListView)book.Controls[0];
			Assert.Equal("Pennine Tools Ltd", list.Items[0].Text);
			Assert.Equal("Leeds", list.Items[0].SubItems[3].Text);
		}

		[Fact]
		public void AnInboundCallersNumberIsLookedUp()
		{
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			dbResult r = device.Search("CONTACT", new dbPacket("Filter", "Telephone=0161 496 0401,MaxRows=1"));
			Assert.True(r.Success, r.ErrorText);
			Assert.Equal("Mr. Owen Hartley", r.FirstEntity.get_Value("ContactName", "").ToString());
		}

		[Fact]
		public void CacheRunsToItsEndPageByPage()
		{
			// 1 account, 25 contacts (two pages of 20), 1 lead, 1 employee
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			Assert.True(device.CacheStart("CONTACT").Success);
			int n = 0;
			for (dbResult r = device.CacheRecord(); r.Packet.get_Value("Eof", "").ToString() != "1"; r = device.CacheRecord())
			{
				Assert.True(r.Success, r.ErrorText);
				Assert.True(++n <= 28, "more records than the site holds");
			}
			Assert.Equal(28, n);
			Assert.True(device.CacheStop().Success);
		}

		[Fact]
		public void AWrongPasswordEndsAsTheCodeSays()
		{
			dbResult r = Device("wrong").Load();
			Assert.False(r.Success);
			Assert.Equal("Login attempt failed please check the username and password", r.ErrorText);
		}

		[Fact]
		public void AnAccountsFieldsComeInTheModulesOrder()
		{
			// the service answers the fields asked for in the module's own order: name, city, phones, email
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			dbPacket account = Found(device, "Who=Pennine");
			Assert.Equal("0113 496 0101", account.get_Value("Telephone\\Office", "").ToString());
			Assert.Equal("Leeds", account.get_Value("Address\\Business\\Town", "").ToString());
		}

		[Fact]
		public void AnEndedSessionLogsInAgain()
		{
			// Unload logs out; the next search meets "invalid session" (error 10) and logs in again
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			Assert.True(device.Unload().Success);
			Assert.Equal("Sally Booth", Found(device, "Who=Booth").get_Value("ContactName", "").ToString());
		}
	}
}
