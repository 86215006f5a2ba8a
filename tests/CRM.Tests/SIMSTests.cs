using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;

namespace CRM.Tests
{
	/// <summary>SIMS's jobs as the host runs them: the add-in starts Galrelin.exe, which publishes the Galrelin
	/// SIMS add-in over IPC, against the SIMS API stand-in (bin/SIMSApi.xml); Show through PopSIMS.net.exe's stand-in.</summary>
	public class SIMSTests
	{
		private static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;

		private static dbPacket Config(string password)
		{
			dbPacket cfg = new dbPacket("Configuration", "Id=CRM1,Server=127.0.0.1,User=office");
			cfg.set_Value("School", null, "Greenfield Primary");
			cfg.set_Value("EncryptedPassword", null, Galrelin.Base.Contacts.Helper.EncryptAES(Encoding.UTF8.GetBytes(password), "SIMS"));
			cfg.get_SubPacket("entities", true).AppendValues("Agencies");
			cfg.get_SubPacket("entities", false).AppendValues("People");
			return cfg;
		}

		private static IDeviceContacts Loaded()
		{
			IDeviceContacts sims = new addinCRM.SIMS();
			Assert.True(sims.Initialize(Config("simspass")).Success);
			Assert.True(sims.Load().Success);
			return sims;
		}

		/// <summary>The Galrelin.exe processes that this process started.</summary>
		private static string[] Hosts()
		{
			string me = Process.GetCurrentProcess().Id.ToString();
			return Directory.GetDirectories("/proc").Where(d => Char.IsDigit(Path.GetFileName(d)[0])).Where(d =>
			{
				try { string stat = File.ReadAllText(d + "/stat"); return File.ReadAllText(d + "/cmdline").Contains("Galrelin.exe") && stat.Substring(stat.LastIndexOf(')') + 2).Split(' ')[1] == me; }
				catch (IOException) { return false; }
			}).ToArray();
		}

		private static bool Within(int seconds, Func<bool> done)
		{
			for (DateTime end = DateTime.Now.AddSeconds(seconds); DateTime.Now < end; Thread.Sleep(100)) if (done()) return true;
			return done();
		}

		[Fact]
		public void PageSavesAndReadsBackItsSettings()
		{
			addinCRM.SIMS sims = new addinCRM.SIMS();
			dbPacket page = ((dbPacket)sims.GetProperty("ConfigurationControls")).SubPackets[0];
			Control control = (Control)sims.GetProperty(page.get_Value("Id", "").ToString());
			((dynamic)control).SetValues(Config("simspass"));
			dbPacket back = (dbPacket)((dynamic)control).GetValues();
			Assert.Equal("Greenfield Primary", back.get_Value("School", "").ToString());
			Assert.Equal("simspass", Galrelin.Base.Contacts.Helper.DecryptAES(back.get_Value("EncryptedPassword", "").ToString(), "SIMS"));
			Assert.Equal(2, back.get_SubPacket("entities", false).SubPackets.Count);
			addinCRM.frmCfgSIMS dlg = new addinCRM.frmCfgSIMS();
			dlg.Config = new dbPacket("Configuration", "Server=127.0.0.1");
			Assert.Equal("127.0.0.1", dlg.Config.get_Value("Server", "").ToString());
		}

		[Fact]
		public void FindsByNumberAndNameAndReadsContactData()
		{
			IDeviceContacts sims = Loaded();
			try
			{
				dbResult r = sims.Search("CONTACT", new dbPacket("Filter", "Telephone=0113 496 0222,MaxRows=5"));
				Assert.True(r.Success, r.OuterXml);
				Assert.Contains("Emma Clarke", r.Packet.OuterXml);
				Assert.DoesNotContain("Okafor", r.Packet.OuterXml);
				r = sims.Search("CONTACT", new dbPacket("Filter", "Who=clark,MaxRows=5"));
				Assert.Contains("Sarah Clarkson", r.Packet.OuterXml);
				Assert.Contains("Emma Clarke", r.Packet.OuterXml);
				Assert.Equal("DATAERROR", sims.Search("CONTACT", new dbPacket("Filter", "Who=nobody,MaxRows=5")).ErrorCode);
				dbResult data = sims.GetContactData("CONTACT", "A1");
				Assert.True(data.Success, data.OuterXml);
				Assert.Contains("County Education Welfare", data.Packet.OuterXml);
				Assert.Contains("0113 496 0100", data.Packet.OuterXml);
			}
			finally { sims.Unload(); }
		}

		[Fact]
		public void CacheRunsToItsEnd()
		{
			IDeviceContacts sims = Loaded();
			try
			{
				Assert.True(sims.CacheStart("CONTACT").Success);
				int n = 0;
				dbResult r;
				while ((r = sims.CacheRecord()).Success && r.Packet.get_Value("Eof", "").ToString() != "1") n++;
				Assert.True(r.Success, r.OuterXml);
				Assert.Equal(5, n);
				sims.CacheStop();
			}
			finally { sims.Unload(); }
		}

		[Fact]
		public void ShowPopsTheRecordInTheSIMSWindowAndAnInboundCallerIsShown()
		{
			IDeviceContacts sims = Loaded();
			Assert.Equal("NOTREADY", sims.DoAction("ShowContact", "P2").ErrorCode);
			string log = Path.Combine(Path.GetTempPath(), "PopSIMS-" + Guid.NewGuid().ToString("N") + ".log");
			Environment.SetEnvironmentVariable("POPSIMS_LOG", log);
			Process window = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, "PopSIMS.net.exe") + "\" --window") { UseShellExecute = false });
			try
			{
				Assert.True(Within(20, () => Win32.FindWindowRegex("^SIMS .net: .*") != 0));
				dbResult shown = sims.DoAction("ShowContact", "P2");
				Assert.True(shown.Success, shown.OuterXml);
				Assert.True(Within(20, () => File.Exists(log) && File.ReadAllText(log).Contains("show P2 Daniel Okafor in ")));
				// the program's lookup of a new call's number, then Show through the device id it keeps (UCClient.Device)
				dbResult found = sims.Search("CONTACT", new dbPacket("Filter", "Telephone=07700900456,MaxRows=1"));
				Assert.Contains("Sarah Clarkson", found.FirstEntity.OuterXml);
				Device program = new Device();
				program.AddAccount(sims);
				Assert.Equal("CRM1", sims.Id);
				Assert.True(program.DoAction("ShowContact", sims.Id + ":" + found.FirstEntity.Id).Success);
				Assert.True(Within(20, () => File.ReadAllText(log).Contains("show P3 Sarah Clarkson in ")));
			}
			finally { window.Kill(); sims.Unload(); }
		}

		[Fact]
		public void WrongPasswordFailsToLoad()
		{
			IDeviceContacts sims = new addinCRM.SIMS();
			sims.Initialize(Config("wrong"));
			dbResult r = sims.Load();
			sims.Unload();
			Assert.False(r.Success);
			Assert.Contains("login failed", r.ErrorText);
		}

		[Fact]
		public void UnloadEndsGalrelin()
		{
			string[] before = Hosts();
			IDeviceContacts sims = Loaded();
			string[] started = Hosts().Except(before).ToArray();
			Assert.Single(started);
			sims.Unload();
			Assert.True(Within(10, () => !Directory.Exists(started[0])));
		}

		[Fact]
		public void GalrelinPublishesTheNamedAddinAndEndsWithItsStarter()
		{
			string guid = Guid.NewGuid().ToString("N");
			Process starter = Process.Start(new ProcessStartInfo("sh", "-c 'mono \"" + Path.Combine(Bin, "Galrelin.exe") + "\" " + guid + " SIMS & echo $!; sleep 5'") { UseShellExecute = false, RedirectStandardOutput = true });
			string host = "/proc/" + starter.StandardOutput.ReadLine().Trim();
			Galrelin.Base.Addin addin = (Galrelin.Base.Addin)Activator.GetObject(typeof(Galrelin.Base.Addin), "ipc://UC.Galrelin." + guid + "/Galrelin.SIMS.Addin");
			Assert.True(Within(20, () => { try { addin.nop(); return true; } catch (Exception) { return false; } }));
			dbPacket cfg = Config("");
			cfg.set_Value("SIMSPassword", null, "simspass");
			Assert.Equal("OK", addin.test(cfg));
			cfg.set_Value("SIMSPassword", null, "wrong");
			Assert.Contains("login failed", addin.test(cfg));
			starter.WaitForExit();
			Assert.True(Within(10, () => !Directory.Exists(host)));
		}
	}
}
