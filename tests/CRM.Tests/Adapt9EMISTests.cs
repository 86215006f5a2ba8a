using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;

namespace CRM.Tests
{
	/// <summary>Bond Adapt v9 and EMIS as the host runs them, against their stand-ins' data
	/// (stubs/Adapt9, stubs/EMIS): Adapt9's cache and contact data, EMIS' search, Show and logon.</summary>
	[Collection("CRMDb")]
	public class Adapt9EMISTests
	{
		private static dbPacket Config(string values, string key, string password)
		{
			dbPacket cfg = new dbPacket("Configuration", values);
			cfg.set_Value("EncryptedPassword", null, Galrelin.Base.Contacts.Helper.EncryptAES(Encoding.UTF8.GetBytes(password), key));
			return cfg;
		}

		private static dbPacket Adapt9(string server)
		{
			dbPacket cfg = new dbPacket("Configuration", "Server=" + server + ",SysNum=1");
			cfg.get_SubPacket("tables", true).AppendValues("Contacts,Companies");
			return cfg;
		}

		private static dbPacket Emis(string appType, string db, string autoLogon, string password)
		{
			return Config("AppType=" + appType + ",Address=127.0.0.1,UCI=U2,VolumeGroup=V2,DatabaseName=" + db + ",ProductId=UCCLIENT-TEST,AutoLogon=" + autoLogon + ",Username=reception", "EMIS", password);
		}

		private static IDeviceContacts Loaded(IDeviceContacts addin, dbPacket cfg)
		{
			Assert.True(addin.Initialize(cfg).Success);
			dbResult loaded = addin.Load();
			Assert.True(loaded.Success, loaded.OuterXml);
			return addin;
		}

		[Fact]
		public void Adapt9CacheRunsToItsEndAndGivesContactData()
		{
			IDeviceContacts adapt = Loaded(new addinCRM.Adapt9(), Adapt9("127.0.0.1"));
			// it only caches: a search says why it can't
			Assert.NotEqual("", adapt.Search("CONTACT", new dbPacket("Filter", "Telephone=01632 960 422,MaxRows=2")).ErrorText);
			Assert.True(adapt.CacheStart("CONTACT").Success);
			StringBuilder cached = new StringBuilder();
			int n = 0;
			dbResult r;
			while ((r = adapt.CacheRecord()).Success && r.Packet.get_Value("Eof", "").ToString() != "1") { cached.Append(r.Packet.OuterXml); n++; }
			Assert.True(r.Success, r.OuterXml);
			Assert.Equal(5, n);
			Assert.Contains("<Id>1101</Id>", cached.ToString());
			Assert.Contains("Northgate Recruitment Ltd", cached.ToString());
			dbResult data = adapt.GetContactData("CONTACT", "1102");
			Assert.Equal("Marcus Webb", data.Packet.get_Value("ContactName", "").ToString());
			Assert.Equal("Minster Staffing", data.Packet.get_Value("CompanyName", "").ToString());
			Assert.Equal("01632 960 422", data.Packet.get_Value("Telephone\\Phone1", "").ToString());
			IDeviceContacts elsewhere = new addinCRM.Adapt9();
			elsewhere.Initialize(Adapt9("bond.invalid"));
			Assert.False(elsewhere.Load().Success);
		}

		[Fact]
		public void EmisFindsByNumberAndByNameAndShows()
		{
			IDeviceContacts emis = Loaded(new addinCRM.EMIS(), Emis("Web", "50001", "1", ""));
			dbResult r = emis.Search("CONTACT", new dbPacket("Filter", "Telephone=01632 960741,MaxRows=5"));
			Assert.True(r.Success, r.OuterXml);
			Assert.Equal("Eleanor May Ashworth", r.FirstEntity.get_Value("ContactName", "").ToString());
			Assert.Equal("4001", r.FirstEntity.get_Value("Id", "").ToString());
			Assert.Equal("Leeds", r.FirstEntity.get_Value("Address\\Business\\Town", "").ToString());
			r = emis.Search("CONTACT", new dbPacket("Filter", "Who=ashworth,MaxRows=5"));
			Assert.Equal(2, r.Entities.Count);
			Assert.Equal("DATAERROR", emis.Search("CONTACT", new dbPacket("Filter", "Who=nobody,MaxRows=5")).ErrorCode);
			string log = Path.Combine(Path.GetTempPath(), "CRMInterop-" + Guid.NewGuid().ToString("N") + ".log");
			Environment.SetEnvironmentVariable("CRMINTEROP_LOG", log);
			Assert.True(emis.DoAction("ShowContact", "4002").Success);
			Assert.Contains("EMIS SwapPatient 4002 Thomas Bramley", File.ReadAllText(log));
			Assert.Equal("UNDERLYING", emis.DoAction("ShowContact", "9999").ErrorCode);
		}

		[Fact]
		public void EmisLogonWithAWrongPasswordFailsAndSearchSaysNotLoggedIn()
		{
			IDeviceContacts emis = new addinCRM.EMIS();
			emis.Initialize(Emis("PCS", "50002", "0", "wrong"));
			dbResult loaded = emis.Load();
			Assert.False(loaded.Success);
			Assert.Contains("Logon failed. Invalid user name or password", loaded.ErrorText);
			Assert.Contains("LogonUnsuccessful", ((dbPacket)emis.GetProperty("Log")).OuterXml);
			Assert.Equal("NOTREADY", emis.Search("CONTACT", new dbPacket("Filter", "Who=calloway,MaxRows=5")).ErrorCode);
			IDeviceContacts lv = Loaded(new addinCRM.EMIS(), Emis("LV", "", "0", "emispass"));
			dbResult r = lv.Search("CONTACT", new dbPacket("Filter", "Telephone=01632961074,MaxRows=5"));
			Assert.True(r.Success, r.OuterXml);
			Assert.Equal("Ruth Calloway", r.FirstEntity.get_Value("ContactName", "").ToString());
		}

		[Fact]
		public void PagesSaveAndReadBackTheSettingsTheAddinsRead()
		{
			Control page = (Control)new addinCRM.EMIS().GetProperty("cfgEMIS");
			((dynamic)page).SetValues(Emis("Web", "50001", "0", "emispass"));
			dbPacket saved = new dbPacket("Configuration", "");
			foreach (dbPacket value in ((dbPacket)((dynamic)page).GetValues()).SubPackets) saved.Append(value);
			Assert.Equal("50001", saved.get_Value("DatabaseName", "").ToString());
			Assert.Equal("emispass", Galrelin.Base.Contacts.Helper.DecryptAES(saved.get_Value("EncryptedPassword", "").ToString(), "EMIS"));
			Assert.True(Loaded(new addinCRM.EMIS(), saved).Search("CONTACT", new dbPacket("Filter", "Who=bramley,MaxRows=5")).Success);
			addinCRM.frmCfgEMIS dlg = new addinCRM.frmCfgEMIS();
			dlg.Config = saved;
			Assert.Equal("127.0.0.1", dlg.Config.get_Value("Address", "").ToString());

			dbPacket cfg = new dbPacket("Configuration", "Server=127.0.0.1,SysNum=1");
			cfg.get_SubPacket("tables", true).AppendValues("Companies");
			addinCRM.frmCfgAdapt9 frm = new addinCRM.frmCfgAdapt9();
			frm.Config = cfg;
			dbPacket back = frm.Config;
			Assert.Equal("1", back.get_Value("SysNum", "").ToString());
			Assert.True(back.get_SubPacket("tables\\Companies", false).Valid());
			Assert.False(back.get_SubPacket("tables\\Contacts", false).Valid());
			Assert.NotNull(new addinCRM.Adapt9().GetProperty("cfgAdapt9"));
		}
	}
}
