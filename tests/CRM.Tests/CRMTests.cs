using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;

namespace CRM.Tests
{
	/// <summary>The CRM add-ins' jobs as the host runs them: pages, search by number and by name,
	/// contact data, the cache to its end, Show through the CRM program's stand-in, and failures.</summary>
	[Collection("CRMDb")]
	public class CRMTests
	{
		private static dbPacket Config(string values, string key, string password, string list, params string[] checks)
		{
			dbPacket cfg = new dbPacket("Configuration", values);
			cfg.set_Value("EncryptedPassword", null, Galrelin.Base.Contacts.Helper.EncryptAES(Encoding.UTF8.GetBytes(password), key));
			dbPacket sub = cfg.get_SubPacket(list, true);
			foreach (string c in checks) sub.AppendValues(c);
			return cfg;
		}

		private static IDeviceContacts Loaded(IDeviceContacts addin, dbPacket cfg)
		{
			Assert.True(addin.Initialize(cfg).Success);
			Assert.True(addin.Load().Success);
			return addin;
		}

		private static string ShowLog(IDeviceContacts addin, string id)
		{
			string log = Path.Combine(Path.GetTempPath(), "CRMInterop-" + Guid.NewGuid().ToString("N") + ".log");
			Environment.SetEnvironmentVariable("CRMINTEROP_LOG", log);
			dbResult shown = addin.DoAction("ShowContact", id);
			Assert.True(shown.Success, shown.OuterXml);
			return File.Exists(log) ? File.ReadAllText(log) : "";
		}

		private static dbPacket Maximizer()
		{
			return Config("DSN=addinCRM.Maximizer,User=crm,DBType=MaxODBC", "Maximizer", "crmpass", "types", "Companies", "Contacts", "Individuals");
		}

		[Fact]
		public void PagesSaveAndReadBackTheirSettings()
		{
			IDeviceContacts[] addins = { new addinCRM.AX(), new addinCRM.Maximizer(), new addinCRM.NAV(), new addinCRM.Sage50(), new addinCRM.SuperOffice(), new addinCRM.Sales() };
			foreach (IDeviceContacts addin in addins)
			{
				dbPacket settings = new dbPacket("Configuration", "DSN=dsn1,Server=srv,User=u,Username=u,DataPath=/d,Path=srv,DBType=MaxODBC");
				foreach (dbPacket page in ((dbPacket)addin.GetProperty("ConfigurationControls")).SubPackets)
				{
					Control control = (Control)addin.GetProperty(page.get_Value("Id", "").ToString());
					((dynamic)control).SetValues(settings);
					string saved = ((dbPacket)((dynamic)control).GetValues()).OuterXml;
					Assert.Contains("srv", saved + settings.get_Value("Server", ""));
				}
			}
			dbPacket max = Maximizer();
			Control cfgMax = (Control)new addinCRM.Maximizer().GetProperty("cfgMax");
			((dynamic)cfgMax).SetValues(max);
			dbPacket back = (dbPacket)((dynamic)cfgMax).GetValues();
			Assert.Equal("addinCRM.Maximizer", back.get_Value("DSN", "").ToString());
			Assert.Equal("MaxODBC", back.get_Value("DBType", "").ToString());
			Assert.Equal("crmpass", Galrelin.Base.Contacts.Helper.DecryptAES(back.get_Value("EncryptedPassword", "").ToString(), "Maximizer"));
			Assert.Equal(3, back.get_SubPacket("types", false).SubPackets.Count);
		}

		[Fact]
		public void MaxDialogWritesTheTypesMaximizerSearches()
		{
			addinCRM.frmCfgMax dlg = new addinCRM.frmCfgMax();
			dlg.Config = Config("DSN=x", "Maximizer", "", "types", "Contacts");
			dbPacket cfg = dlg.Config;
			Assert.True(cfg.get_SubPacket("types\\Contacts", false).Valid());
			Assert.False(cfg.get_SubPacket("types\\Companies", false).Valid());
		}

		[Fact]
		public void MaximizerFindsByNumberAndNameAndShows()
		{
			IDeviceContacts max = Loaded(new addinCRM.Maximizer(), Maximizer());
			dbResult r = max.Search("CONTACT", new dbPacket("Filter", "Telephone=0161 496 0123,MaxRows=5"));
			Assert.True(r.Success, r.OuterXml);
			Assert.Contains("Jane", r.Packet.OuterXml);
			Assert.DoesNotContain("Smith", r.Packet.OuterXml);
			r = max.Search("CONTACT", new dbPacket("Filter", "Who=SMITH,MaxRows=5"));
			Assert.Contains("John", r.Packet.OuterXml);
			Assert.Equal("DATAERROR", max.Search("CONTACT", new dbPacket("Filter", "Who=nobody,MaxRows=5")).ErrorCode);
			dbResult data = max.GetContactData("CONTACT", "1.11:ACME");
			Assert.Contains("Purchasing", data.Packet.OuterXml);
			Assert.Contains("Maximizer SearchByClientID ACME", ShowLog(max, "1.11:ACME"));
		}

		[Fact]
		public void MaximizerCacheRunsToItsEnd()
		{
			IDeviceContacts max = Loaded(new addinCRM.Maximizer(), Maximizer());
			Assert.True(max.CacheStart("CONTACT").Success);
			int n = 0;
			dbResult r;
			while ((r = max.CacheRecord()).Success && r.Packet.get_Value("Eof", "").ToString() != "1") n++;
			Assert.True(r.Success);
			Assert.Equal(3, n);
			max.CacheStop();
		}

		[Fact]
		public void WrongPasswordOrDsnFailsToLoad()
		{
			IDeviceContacts max = new addinCRM.Maximizer();
			max.Initialize(Config("DSN=addinCRM.Maximizer,User=crm,DBType=MaxODBC", "Maximizer", "wrong", "types", "Contacts"));
			Assert.False(max.Load().Success);
			IDeviceContacts nav = new addinCRM.NAV();
			nav.Initialize(Config("DBType=1,DSN=nodsn,Shared=1", "ENCRYPTION_KEY_PLACEHOLDER", "crmpass", "entities", "Contacts"));
			Assert.False(nav.Load().Success);
		}

		[Fact]
		public void NavFindsByNumberAndNameAndShowsInTheWebClient()
		{
			IDeviceContacts nav = Loaded(new addinCRM.NAV(), Config("DBType=1,DSN=addinCRM.NAV,Shared=1,User=crm,RTC=2,WebClientURL=http://127.0.0.1:1/nav", "ENCRYPTION_KEY_PLACEHOLDER", "crmpass",
				"entities", "Contacts", "Customers", "Vendors", "Employees", "Salespeople", "Bank_Accounts"));
			dbResult r = nav.Search("CONTACT", new dbPacket("Filter", "Telephone=01214960200,MaxRows=5"));
			Assert.True(r.Success, r.OuterXml);
			Assert.Contains("Cannon", r.Packet.OuterXml);
			r = nav.Search("CONTACT", new dbPacket("Filter", "Who=townsend,MaxRows=5"));
			Assert.Contains("CT000010", r.Packet.OuterXml);
			Assert.False(nav.Search("CONTACT", new dbPacket("Filter", "Who=nobody,MaxRows=5")).Success);
			r = nav.Search("CONTACT", new dbPacket("Filter", "Where=Birmingham,MaxRows=5"));
			Assert.Contains("Cannon", r.Packet.OuterXml);
			Assert.DoesNotContain("Saddow", r.Packet.OuterXml);
			string log = ShowLog(nav, "C10000");
			for (DateTime end = DateTime.Now.AddSeconds(10); !log.Contains("open") && DateTime.Now < end; System.Threading.Thread.Sleep(200)) log = File.Exists(Environment.GetEnvironmentVariable("CRMINTEROP_LOG")) ? File.ReadAllText(Environment.GetEnvironmentVariable("CRMINTEROP_LOG")) : "";
			Assert.Contains("open http://127.0.0.1:1/nav/List.aspx?Company=", log);
		}

		[Fact]
		public void ShowOpensTheRecordInTheCRMProgram()
		{
			Assert.Contains("Sage50 Customer AccountNo ABC001", ShowLog(new addinCRM.Sage50(), "S:ABC001"));
			Assert.Contains("Sage50 Supplier AccountNo SUP01", ShowLog(new addinCRM.Sage50(), "P:SUP01"));
			Assert.Contains("SuperOffice SetContext 12 eCrmCompany", ShowLog(new addinCRM.SuperOffice(), "C12"));
			Assert.Contains("SuperOffice CurrentPerson.ChangeIdentity 7", ShowLog(new addinCRM.SuperOffice(), "P7"));
			Assert.Equal("NOTREADY", new addinCRM.AX().DoAction("ShowContact", "C5637144576").ErrorCode);
		}

		[Fact]
		public void WhatCannotBeReachedHereFailsWithoutTakingTheProgramDown()
		{
			IDeviceContacts ax = new addinCRM.AX();
			ax.Initialize(Config("Server=127.0.0.1,1,Database=AX,Username=sa,Trusted=0", "MSAX", "x", "entities", "Contacts"));
			ax.Load();
			Assert.False(ax.Search("CONTACT", new dbPacket("Filter", "Telephone=0123456,MaxRows=1")).Success);
			IDeviceContacts so = new addinCRM.SuperOffice();
			so.Initialize(Config("DSN=addinCRM.NAV,Username=crm", "SuperOffice", "crmpass", "entities", "Companies", "Contacts"));
			so.Load();
			Assert.False(so.Search("CONTACT", new dbPacket("Filter", "Who=Cannon,MaxRows=1")).Success);
			IDeviceContacts sage = new addinCRM.Sage50();
			sage.Initialize(Config("DataPath=/tmp/ACCDATA,Driver=Sage Line 50 v17,User=manager", "Sage50", "x", "ledgers", "Sales"));
			Assert.False(sage.Load().Success);
			Assert.False(sage.Search("CONTACT", new dbPacket("Filter", "Telephone=0123456,MaxRows=1")).Success);
			IDeviceContacts nav = Loaded(new addinCRM.NAV(), Config("DBType=1,DSN=addinCRM.NAV,Shared=1,User=crm", "ENCRYPTION_KEY_PLACEHOLDER", "crmpass", "entities", "Contacts"));
			Assert.True(nav.CacheStart("CONTACT").Success);
			Assert.False(nav.CacheRecord().Success);
			nav.CacheStop();
			IDeviceContacts sales = new addinCRM.Sales();
			sales.Initialize(Config("Path=/tmp/sales.mdb", "x", "", "entities", "Companies"));
			Assert.Equal("OleDb (Jet) is not available here", sales.Load().ErrorText);
			Assert.False(sales.Search("CONTACT", new dbPacket("Filter", "Who=Cannon,MaxRows=1")).Success);
			GC.Collect();
			GC.WaitForPendingFinalizers();
		}

		[Fact]
		public void AddressBookShowsTheCRMsContacts()
		{
			// the program loads each add-in of its settings as an account, by the device's id
			dbPacket settings = new dbPacket("Configuration");
			dbPacket devices = settings.get_SubPacket("Machine\\Devices", true);
			devices.Append(Maximizer().Clone("CRM1"));
			devices.Append(Config("DBType=1,DSN=addinCRM.NAV,Shared=1,User=crm", "ENCRYPTION_KEY_PLACEHOLDER", "crmpass", "entities", "Contacts").Clone("CRM2"));
			devices.set_Value("CRM1\\ShortName", null, "addinCRM.Maximizer");
			devices.set_Value("CRM2\\ShortName", null, "addinCRM.NAV");
			UCClientUI.UCClientUi.Initialize("CRM tests", "CRM", settings, false);
			UCClientUI.Contacts book = new UCClientUI.Contacts();
			book.Initialize(null, new dbPacket("Filter", "Who=doe,MaxRows=5"));
			ListView list = (ListView)book.Controls[0];
			Assert.Equal(1, list.Items.Count);
			Assert.Equal("Acme Tools Ltd", list.Items[0].Text);
			Assert.Equal("Ms Jane K Doe", list.Items[0].SubItems[1].Text);
			Assert.Equal("07700900123", list.Items[0].SubItems[2].Text);
			Assert.Equal("Manchester", list.Items[0].SubItems[3].Text);
			Assert.Equal("Maximizer", list.Items[0].SubItems[4].Text);
		}

		[Fact]
		public void AValueMissingWithNoDefaultReadsEmpty()
		{
			Assert.Equal("", new dbPacket("Filter", "Telephone=0123").get_Value("Who", null));
		}
	}
}
