using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using UCClient;
using Xunit;
using AES = Galrelin.Base.Contacts.Helper;

namespace Melde.Tests
{
	/// <summary>Galrelin.MSCRM (CRM 2011) as MSCRM with Use2011 calls it through Galrelin.exe (initialize, load,
	/// find, getContactData, getPicture, cache*, doAction), against the stand-in Organization service of the web CRM site.</summary>
	public class XRMTests : IClassFixture<CRMSiteFixture>
	{
		private readonly CRMSiteFixture site;
		public XRMTests(CRMSiteFixture site) { this.site = site; }

		/// <summary>MSCRM's settings as its page saves them.</summary>
		private dbPacket Config(string password, params string[] entities)
		{
			dbPacket cfg = new dbPacket("Configuration", "Organization=Demo,Use2011=1,HTTPS=False,AuthenticationType=AD,Username=crmadmin,Domain=CORP");
			cfg.set_Value("Server", null, site.Url + "/xrm");
			cfg.set_Value("EncryptedPassword", null, AES.EncryptAES(Encoding.UTF8.GetBytes(password), "MSCRM"));
			foreach (string e in entities.Length == 0 ? new[] { "Accounts", "Contacts", "Leads", "Users" } : entities) cfg.get_SubPacket("Entities", true).AppendValues(e);
			return cfg;
		}

		private Galrelin.MSCRM.Addin Loaded()
		{
			Galrelin.MSCRM.Addin addin = new Galrelin.MSCRM.Addin();
			addin.initialize(Config("x1-Crm2011"));
			addin.load();
			return addin;
		}

		private static dbResult Find(Galrelin.Base.Addin addin, string values)
		{
			return addin.find(new dbPacket("searchvars", values + ",MaxRows=10"));
		}

		[Fact]
		public void FindsByNumberAndByName()
		{
			Galrelin.MSCRM.Addin addin = Loaded();
			dbResult r = Find(addin, "Telephone=0161 496 0211");
			Assert.True(r.Success, r.OuterXml);
			dbPacket found = r.Packet.get_SubPacket("Entities", false);
			Assert.Single(found.SubPackets);
			Assert.Equal("contact:{c2e4d6f8-1a2b-4c3d-9e4f-5a6b7c8d9e02}", found.SubPackets[0].get_Value("Id", "").ToString());
			Assert.Equal("Pennine Fabrics Ltd", found.SubPackets[0].get_Value("CompanyName", "").ToString());
			Assert.Contains("lead:{d3f5e7a9", Find(addin, "Who=Aire Valley").Packet.OuterXml);
			Assert.Contains("Frank Miller", Find(addin, "Telephone=07700 900244").Packet.OuterXml);
			Assert.Equal("DATAERROR", Find(addin, "Telephone=0999 000 0000").ErrorCode);
			Assert.Equal(10, Find(addin, "Who=Paging").Packet.get_SubPacket("Entities", false).SubPackets.Count);
		}

		[Fact]
		public void ReadsContactDataAndUserPicture()
		{
			Galrelin.MSCRM.Addin addin = Loaded();
			dbPacket c = addin.getContactData("account:{a1f3c2d4-5b6e-4f70-8a91-b2c3d4e5f601}");
			Assert.Equal("Company", c.get_Value("ContactType", "").ToString());
			Assert.Equal("12 Mill Lane", c.get_Value("Address\\Address1\\Street", "").ToString());
			Assert.Equal("£25,000.00", c.get_Value("CreditLimit", "").ToString());
			Assert.NotNull(addin.getPicture("Picture", "systemuser:{e4a6b8c0-3c4d-4e5f-9a6b-7c8d9e0f1a05}"));
			Assert.Null(addin.getPicture("Picture", "contact:{c2e4d6f8-1a2b-4c3d-9e4f-5a6b7c8d9e03}"));
		}

		[Fact]
		public void CacheRunsThroughEveryPageToItsEnd()
		{
			Galrelin.MSCRM.Addin addin = new Galrelin.MSCRM.Addin();
			addin.initialize(Config("x1-Crm2011", "Contacts", "Users"));
			addin.load();
			addin.cacheStart();
			int n = 0;
			for (dbResult r = addin.cacheRecord(); r.Packet.get_Value("Eof", "").ToString() != "1"; r = addin.cacheRecord()) n++;
			addin.cacheStop();
			Assert.Equal(2 + 1002 + 1, n); // contacts over two pages of 1000, then the user
			Assert.Contains("Organization.svc", site.Log());
		}

		[Fact]
		public void ShowsRecordsAndCreatesPhoneActivities()
		{
			Galrelin.MSCRM.Addin addin = Loaded();
			Assert.True(addin.doAction("SHOWCONTACT", "contact:{c2e4d6f8-1a2b-4c3d-9e4f-5a6b7c8d9e02}", null).Success);
			Assert.True(site.Asked("/xrm/Demo/SFA/conts/edit.aspx?id={c2e4d6f8-1a2b-4c3d-9e4f-5a6b7c8d9e02}"));
			Assert.True(addin.doAction("Create Phone Activity", "lead:{d3f5e7a9-2b3c-4d4e-8f5a-6b7c8d9e0f04}", new dbPacket("vars", "Tel=01134960233")).Success);
			Assert.True(site.Asked("/xrm/Demo/Activities/phone/edit.aspx?contactInfo=01134960233&etn=phonecall&pId={d3f5e7a9-2b3c-4d4e-8f5a-6b7c8d9e0f04}&pType=3"));
		}

		[Fact]
		public void WrongPasswordFailsTheLoad()
		{
			Galrelin.MSCRM.Addin addin = new Galrelin.MSCRM.Addin();
			addin.initialize(Config("wrong"));
			Assert.ThrowsAny<Exception>(() => addin.load());
			Assert.Contains("401", addin.test(Config("wrong")));
			Assert.Equal("OK", addin.test(Config("x1-Crm2011")));
		}

		[Fact]
		public void GalrelinPublishesItOverIpc()
		{
			string guid = Guid.NewGuid().ToString("N");
			string bin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "bin"));
			Process host = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(bin, "Galrelin.exe") + "\" " + guid + " MSCRM") { UseShellExecute = false });
			try
			{
				Galrelin.Base.Addin remote = (Galrelin.Base.Addin)Activator.GetObject(typeof(Galrelin.Base.Addin), "ipc://UC.Galrelin." + guid + "/Galrelin.MSCRM.Addin");
				for (DateTime end = DateTime.Now.AddSeconds(20); ; Thread.Sleep(100))
					try { remote.nop(); break; } catch (Exception) { if (DateTime.Now > end) throw; }
				remote.initialize(Config("x1-Crm2011"));
				remote.load();
				Assert.Contains("Clara Jones", remote.find(new dbPacket("searchvars", "Telephone=01614960211,MaxRows=5")).Packet.OuterXml);
				Assert.Equal(new[] { "Accounts", "Contacts", "Leads", "Users" }, remote.getListForConfig(null));
				try { remote.unloadAndExit(); } catch (Exception) { }
				Assert.True(host.WaitForExit(10000));
			}
			finally { if (!host.HasExited) host.Kill(); }
		}
	}
}
