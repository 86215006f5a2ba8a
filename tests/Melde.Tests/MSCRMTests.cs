using System;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;
using AES = Galrelin.Base.Contacts.Helper;

namespace Melde.Tests
{
	/// <summary>Microsoft Dynamics CRM 3 and 4 (on-premise AD and IFD/SPLA) as the host calls the add-in,
	/// against the stand-in CRM services of stubs/CRMSite (MSCRM.cs).</summary>
	public class MSCRMTests : IClassFixture<CRMSiteFixture>
	{
		private readonly CRMSiteFixture site;
		public MSCRMTests(CRMSiteFixture site) { this.site = site; }

		/// <summary>What the add-in's own dialog saves for each kind of server: "Key=value" fills a box, a bare name ticks a check box.</summary>
		private string[] Settings(string kind, string password)
		{
			string port = site.Url.Substring(site.Url.LastIndexOf(':') + 1);
			switch (kind)
			{
				case "CRM3": return new[] { "Server=127.0.0.1:" + port, "AuthenticationType=AD", "Username=crmadmin", "Domain=CONTOSO", "EncryptedPassword=" + password, "Accounts", "Contacts", "Leads", "Users" };
				case "CRM4": return new[] { "Server=" + site.Url, "Organization=Contoso Ltd", "AuthenticationType=AD", "Username=crmadmin", "Domain=CONTOSO", "EncryptedPassword=" + password, "Accounts", "Contacts", "Leads", "Users" };
				default: return new[] { "Server=" + site.Url, "Organization=Contoso Ltd", "AuthenticationType=SPLA", "Username=crmadmin", "Domain=CONTOSO", "EncryptedPassword=" + password, "Accounts", "Contacts", "Leads", "Users" };
			}
		}

		private IDeviceContacts Loaded(string kind, string password = "ms-Crm4x")
		{
			IDeviceContacts device = new addinMeldeRo.MSCRM();
			dbPacket config = CRMSiteFixture.Save(new addinMeldeRo.frmCfgMSCRM(), Settings(kind, password));
			config.set_Value("Debug", null, "1");
			Assert.True(device.Initialize(config).Success);
			dbResult r = device.Load();
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			return device;
		}

		private static dbResult Search(IDeviceContacts device, string values)
		{
			return device.Search("CONTACT", new dbPacket("Filter", values + ",MaxRows=10"));
		}

		[Fact]
		public void SettingsPageOpensSavesAndReadsBack()
		{
			dbPacket config = CRMSiteFixture.Save(new addinMeldeRo.frmCfgMSCRM(), new[] { "Server=crm.example", "Organization=Contoso Ltd", "AuthenticationType=SPLA", "Username=crmadmin", "EncryptedPassword=s3cret", "Location=EMEA", "HTTPS", "Use2011", "Contacts", "Users" });
			IDeviceContacts device = new addinMeldeRo.MSCRM();
			device.Initialize(config);
			Assert.Equal("cfgMSCRM", ((dbPacket)device.GetProperty("ConfigurationControls")).get_Value("Page1\\Id", "").ToString());
			dynamic page = device.GetProperty("cfgMSCRM");
			page.SetValues(config);
			dbPacket read = page.GetValues();
			foreach (dbPacket value in read.SubPackets) Assert.Equal(config.get_SubPacket(value.Name, false).OuterXml, value.OuterXml);
			Assert.Equal("s3cret", AES.DecryptAES(config.get_Value("EncryptedPassword", "").ToString(), "MSCRM"));
			Assert.True(Convert.ToBoolean(config.get_Value("HTTPS", "")));
			Assert.Equal("1", config.get_Value("Use2011", "").ToString());
			Assert.True(config.HasSubPacket("Entities\\Users") && !config.HasSubPacket("Entities\\Leads"));
		}

		[Theory]
		[InlineData("CRM3", "/SFA/conts/edit.aspx?id={c1000000-0000-0000-0000-000000000001}")]
		[InlineData("CRM4", "/Contoso/SFA/conts/edit.aspx?id={c1000000-0000-0000-0000-000000000001}")]
		[InlineData("SPLA", "/Contoso/SFA/conts/edit.aspx?id={c1000000-0000-0000-0000-000000000001}")]
		public void TestSearchByNumberAndByNameAndShow(string kind, string shown)
		{
			IDeviceContacts device = Loaded(kind);
			dbResult r = Search(device, "Telephone=0161 496 0101");
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.Equal("Oliver Grant", r.FirstEntity.get_Value("ContactName", "").ToString());
			r = Search(device, "Who=Grant");
			Assert.True(r.Success, r.ErrorText);
			Assert.Equal("Fabrikam Ltd", r.FirstEntity.get_Value("CompanyName", "").ToString());
			r = device.DoAction("ShowContact", r.FirstEntity.get_Value("Id", "").ToString());
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.True(site.Asked(site.Url + shown), site.Shown());
			Assert.True(device.Unload().Success);
		}

		[Theory]
		[InlineData("CRM3", "account:{a1000000-0000-0000-0000-000000000001}", "Email1", "info@fabrikam.example")]
		[InlineData("CRM4", "lead:{e1000000-0000-0000-0000-000000000001}", "CompanyName", "Northgate Supplies")]
		public void ContactDataComesBack(string kind, string id, string field, string value)
		{
			dbResult r = Loaded(kind).GetContactData("CONTACT", id);
			Assert.True(r.Success, r.ErrorText);
			Assert.Equal(value, r.Packet.get_Value(field, "").ToString());
		}

		[Theory]
		[InlineData("CRM3")]
		[InlineData("SPLA")]
		public void AddressBookFindsTheContacts(string kind)
		{
			IDeviceContacts device = Loaded(kind);
			UCClientUI.Contacts book = new UCClientUI.Contacts();
			book.Initialize(device, new dbPacket("Filter", "Who=Turner,MaxRows=10"));
			ListView list = (ListView)book.Controls[0];
			Assert.NotEmpty(list.Items);
			Assert.Equal("Northgate Supplies", list.Items[0].Text);
			Assert.Equal(device.GetProperty("Name"), list.Items[0].SubItems[4].Text);
		}

		[Theory]
		[InlineData("CRM3", "0161 496 0401", "Helen Ward")]
		[InlineData("CRM3", "0113 496 0205", "Fabrikam Ltd")]
		[InlineData("CRM4", "01134960201", "Fabrikam Ltd")]
		public void AnInboundCallersNumberIsLookedUp(string kind, string tel, string caller)
		{
			dbResult r = Loaded(kind).Search("CONTACT", new dbPacket("Filter", "Telephone=" + tel + ",MaxRows=1"));
			Assert.True(r.Success, r.ErrorText);
			Assert.Contains(caller, r.FirstEntity.OuterXml);
		}

		[Fact]
		public void Crm4SearchesTheTickedEntitiesCrm3AllFour()
		{
			IDeviceContacts device = new addinMeldeRo.MSCRM();
			string[] settings = Settings("CRM4", "ms-Crm4x");
			device.Initialize(CRMSiteFixture.Save(new addinMeldeRo.frmCfgMSCRM(), Array.FindAll(settings, s => s != "Users")));
			Assert.True(device.Load().Success);
			Assert.Equal("DATAERROR", Search(device, "Telephone=0161 496 0401").ErrorCode);
			Assert.True(Search(Loaded("CRM3"), "Telephone=0161 496 0401").Success);
		}

		[Theory]
		[InlineData("CRM3")]
		[InlineData("CRM4")]
		public void CacheRunsToItsEndPageByPage(string kind)
		{
			// 1 account, 1001 contacts (two pages of 1000), 1 lead, 1 user
			IDeviceContacts device = Loaded(kind);
			Assert.True(device.CacheStart("CONTACT").Success);
			int n = 0;
			for (dbResult r = device.CacheRecord(); r.Packet.get_Value("Eof", "").ToString() != "1"; r = device.CacheRecord())
			{
				Assert.True(r.Success, r.ErrorText);
				Assert.NotEqual("", r.Packet.get_Value("Id", "").ToString());
				Assert.True(++n <= 1004, "more records than the site holds");
			}
			Assert.Equal(1004, n);
			Assert.True(device.CacheStop().Success);
		}

		[Fact]
		public void CreatePhoneActivityOpensTheActivityForm()
		{
			// no part of the client calls this action: the host's DoAction with the add-in's own name for it
			IDeviceContacts device = Loaded("CRM4");
			dbResult r = device.DoAction("CreatePhoneActivity", "contact:{c1000000-0000-0000-0000-000000000001}", new dbPacket("Values", "Tel=01614960101"));
			Assert.True(r.Success, r.ErrorText + ((dbPacket)device.GetProperty("Log")).OuterXml);
			Assert.True(site.Asked("/Contoso/Activities/phone/edit.aspx?contactInfo=01614960101&etn=phonecall&pId={c1000000-0000-0000-0000-000000000001}&pType=2"), site.Shown());
			Assert.Equal("COMMANDNOTSUPPORTED", device.DoAction("Email", "contact:{c1000000-0000-0000-0000-000000000001}").ErrorCode);
		}

		[Theory]
		[InlineData("CRM3", "The request failed with HTTP status")]
		[InlineData("CRM4", "The request failed with HTTP status")]
		[InlineData("SPLA", "Server was unable to process request.")]
		public void AWrongPasswordEndsAsTheCodeSays(string kind, string error)
		{
			IDeviceContacts device = new addinMeldeRo.MSCRM();
			device.Initialize(CRMSiteFixture.Save(new addinMeldeRo.frmCfgMSCRM(), Settings(kind, "wrong")));
			dbResult r = device.Load();
			Assert.False(r.Success);
			// load() logs the failure and throws it on: Load answers FAILURE with its message (Mono's 401 text leaves its {0} unfilled)
			Assert.Contains(error, r.ErrorText);
			Assert.Contains("Load failed.", ((dbPacket)device.GetProperty("Log")).OuterXml);
		}
	}
}
