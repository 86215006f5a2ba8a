using System;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;
using AES = Galrelin.Base.Contacts.Helper;

namespace Melde.Tests
{
	/// <summary>Sage CRM as the host calls it (its settings dialog and page, Initialize, Load, Search,
	/// GetContactData, Cache*, DoAction), against the stand-in site's Sage web service (install "crm",
	/// version 7.0; "crm72", 7.2).</summary>
	public class SageTests : IClassFixture<CRMSiteFixture>
	{
		private readonly CRMSiteFixture site;
		public SageTests(CRMSiteFixture site) { this.site = site; }

		private IDeviceContacts Device(string install = "crm", string password = "sg-6Vw3", bool ie = false)
		{
			IDeviceContacts device = new addinMeldeRo.Sage();
			Assert.True(device.Initialize(CRMSiteFixture.Save(new addinMeldeRo.frmCfgSage(), "URL=" + site.Url + "/sage/" + install, "Username=admin", "EncryptedPassword=" + password, "Companies", "Persons", "Leads", "ShowContactIE=" + (ie ? "1" : ""))).Success);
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
			IDeviceContacts device = Device(ie: true);
			dbPacket config = (dbPacket)device.GetProperty("Configuration");
			Assert.Equal("sg-6Vw3", AES.DecryptAES(config.get_Value("EncryptedPassword", "").ToString(), "SageCRM"));
			Assert.Equal("1", config.get_Value("ShowContactIE", "").ToString());
			Assert.True(config.HasSubPacket(@"entities\Persons"));
			dynamic page = device.GetProperty(((dbPacket)device.GetProperty("ConfigurationControls")).get_Value("Page1\\Id", "").ToString());
			Assert.IsType<addinMeldeRo.cfgSage>((object)page);
			page.SetValues(config);
			dbPacket read = page.GetValues();
			foreach (dbPacket value in read.SubPackets) Assert.Equal(config.get_SubPacket(value.Name, false).OuterXml, value.OuterXml);
		}

		[Theory]
		[InlineData("crm")]
		[InlineData("crm72")]
		public void TestSearchByNumberAndByNameAndShow(string install)
		{
			// before 7.1 the phone rows name their company or person; from 7.1 on PhoneLink does
			IDeviceContacts device = Device(install);
			Assert.True(device.Load().Success, ((dbPacket)device.GetProperty("Log")).OuterXml);
			dbResult r = Search(device, "Telephone=0161 496 0851");
			Assert.Equal("Tom Hargreaves", r.FirstEntity.get_Value("ContactName", "").ToString());
			Assert.Equal("Pennine Tools Ltd", r.FirstEntity.get_Value("CompanyName", "").ToString());
			Assert.Equal("Aire Valley Print", Search(device, "Telephone=+44 113 496 0860").FirstEntity.get_Value("CompanyName", "").ToString());
			r = Search(device, "Who=Ruth Ellis");
			Assert.Equal("P:12", r.FirstEntity.get_Value("Id", "").ToString());
			Assert.Equal("Leeds", r.FirstEntity.get_Value("Address\\Business\\Town", "").ToString());
			r = device.DoAction("ShowContact", "P:12");
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.True(site.Asked("/sage/" + install + "/eware.dll/Do?SID="), site.Shown());
			Assert.Contains("&Act=220&Mode=1&Key0=2&Key2=12", site.Shown());
			Assert.True(device.Unload().Success);
		}

		[Fact]
		public void AnInboundCallersNumberIsLookedUpAmongContactsAndLeads()
		{
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			Assert.Equal("Pennine Tools Ltd", device.Search("CONTACT", new dbPacket("Filter", "Telephone=+44 161 496 0850,MaxRows=1")).FirstEntity.get_Value("CompanyName", "").ToString());
			dbPacket lead = device.Search("CONTACT", new dbPacket("Filter", "Telephone=01134960870,MaxRows=1")).FirstEntity;
			Assert.Equal("L:21", lead.get_Value("Id", "").ToString());
			Assert.Equal("Sam Okafor", lead.get_Value("ContactName", "").ToString());
		}

		[Fact]
		public void AddressBookFindsTheContacts()
		{
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			UCClientUI.Contacts book = new UCClientUI.Contacts();
			book.Initialize(device, new dbPacket("Filter", "Who=Hargreaves,MaxRows=10"));
			ListView list = (ListView)book.Controls[0];
			Assert.Single(list.Items);
			Assert.Equal("Pennine Tools Ltd", list.Items[0].Text);
			Assert.Equal("Manchester", list.Items[0].SubItems[3].Text);
		}

		[Theory]
		[InlineData("C:1", "Address\\Address41\\PostalCode", "M1 1AA")]
		[InlineData("P:11", "Telephone\\Mobile", "447700900851")]
		[InlineData("L:21", "Address\\Company\\Town", "Halifax")]
		public void ContactDataComesBack(string id, string field, string value)
		{
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			dbResult r = device.GetContactData("CONTACT", id);
			Assert.True(r.Success, r.ErrorText);
			Assert.Equal(value, r.Packet.get_Value(field, "").ToString());
		}

		[Fact]
		public void CacheRunsToItsEndPageByPage()
		{
			IDeviceContacts device = Device();
			Assert.True(device.Load().Success);
			Assert.True(device.CacheStart("CONTACT").Success);
			int n = 0;
			for (dbResult r = device.CacheRecord(); r.Packet.get_Value("Eof", "").ToString() != "1"; r = device.CacheRecord())
			{
				Assert.True(r.Success, r.ErrorText);
				Assert.NotEqual("", r.Packet.get_Value("Id", "").ToString());
				Assert.True(++n <= 17, "more records than the site holds");
			}
			Assert.Equal(17, n);
			Assert.True(device.CacheStop().Success);
			Assert.Contains("sage next", site.Log());
		}

		[Fact]
		public void AWrongPasswordEndsAsTheCodeSays()
		{
			IDeviceContacts device = Device(password: "wrong");
			dbResult r = device.Load();
			Assert.False(r.Success);
			Assert.Equal("Logon failed: invalid user name or password", r.ErrorText);
			Assert.Contains("Load failed. Exception: Logon failed", ((dbPacket)device.GetProperty("Log")).OuterXml);
		}
	}
}
