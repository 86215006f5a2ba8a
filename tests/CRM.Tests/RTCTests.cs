using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;

namespace CRM.Tests
{
	/// <summary>Starts the RealTime Communications service's stand-in (stubs/RTCService) on a free port of 127.0.0.1.</summary>
	public class RTCServiceFixture : IDisposable
	{
		public readonly string Url;
		private readonly Process service;

		public RTCServiceFixture()
		{
			TcpListener free = new TcpListener(IPAddress.Loopback, 0);
			free.Start();
			int port = ((IPEndPoint)free.LocalEndpoint).Port;
			free.Stop();
			Url = "http://127.0.0.1:" + port + "/Service1.asmx";
			service = Process.Start(new ProcessStartInfo("mono", string.Format("\"{0}\" --port {1}", Path.Combine(DbFixture.Root, "stubs", "RTCService", "bin", "RTCService.exe"), port)) { UseShellExecute = false, RedirectStandardOutput = true });
			Assert.StartsWith("RTCService on", service.StandardOutput.ReadLine());
		}

		public void Dispose()
		{
			service.Kill();
		}
	}

	/// <summary>The RTC add-in's jobs as the host runs them against the stand-in service: its page, search by
	/// number (a customer under the DDI) and by name (contacts), nothing found, Show through RTCCTI.exe.</summary>
	public class RTCTests : IClassFixture<RTCServiceFixture>
	{
		private readonly RTCServiceFixture fixture;

		public RTCTests(RTCServiceFixture fixture)
		{
			this.fixture = fixture;
		}

		private IDeviceContacts Loaded(string ddi)
		{
			dbPacket cfg = new dbPacket("Configuration", "DDI=" + ddi);
			cfg.set_Value("ServiceURL", null, fixture.Url);
			IDeviceContacts rtc = new addinCRM.RTC();
			Assert.True(rtc.Initialize(cfg).Success);
			Assert.True(rtc.Load().Success);
			return rtc;
		}

		[Fact]
		public void RTCPageSavesAndReadsBack()
		{
			IDeviceContacts rtc = new addinCRM.RTC();
			Assert.Equal("cfgRTC", ((dbPacket)rtc.GetProperty("ConfigurationControls")).SubPackets[0].get_Value("Id", ""));
			Control page = (Control)rtc.GetProperty("cfgRTC");
			((dynamic)page).SetValues(new dbPacket("Configuration", "ServiceURL=http://127.0.0.1:21191/Service1.asmx,DDI=01134960100"));
			dbPacket back = (dbPacket)((dynamic)page).GetValues();
			Assert.Equal("http://127.0.0.1:21191/Service1.asmx", back.get_Value("ServiceURL", ""));
			Assert.Equal("01134960100", back.get_Value("DDI", ""));
			addinCRM.frmCfgRTC dlg = new addinCRM.frmCfgRTC();
			dlg.Config = new dbPacket("Configuration", "DDI=01134960200");
			Assert.Equal("01134960200", dlg.Config.get_Value("DDI", ""));
			Assert.Equal("No", ((dbPacket)rtc.GetProperty("Capabilities")).get_Value("Cache", ""));
		}

		[Fact]
		public void RTCFindsTheCustomerOfANumberUnderItsDDI()
		{
			dbResult r = Loaded("01134960100").Search("CONTACT", new dbPacket("Filter", "Telephone=0113 496 0611,MaxRows=1"));
			Assert.True(r.Success, r.OuterXml);
			dbPacket customer = r.Packet.SubPackets[0].SubPackets[0];
			Assert.Equal("Northgate Plumbing Ltd", customer.get_Value("CompanyName", ""));
			Assert.Equal("01134960611", customer.get_Value("Id", ""));
			r = Loaded("01134960200").Search("CONTACT", new dbPacket("Filter", "Telephone=01134960611,MaxRows=1"));
			Assert.Contains("Headingley Lettings", r.Packet.OuterXml);
		}

		[Fact]
		public void RTCFindsContactsByNameOrTown()
		{
			IDeviceContacts rtc = Loaded("01134960100");
			dbResult r = rtc.Search("CONTACT", new dbPacket("Filter", "Who=whit,MaxRows=5"));
			Assert.True(r.Success, r.OuterXml);
			Assert.Equal(2, r.Packet.SubPackets[0].SubPackets.Count);
			dbPacket alan = r.Packet.SubPackets[0].SubPackets[0];
			Assert.Equal("Alan Whitaker", alan.get_Value("ContactName", ""));
			Assert.Equal("alan@northgate.example", alan.get_Value("Email", ""));
			Assert.Equal("Leeds", alan.get_Value("Address\\Business\\Town", ""));
			Assert.Equal("#", alan.get_Value("Id", ""));
			r = rtc.Search("CONTACT", new dbPacket("Filter", "Where=Sheffield,MaxRows=5"));
			Assert.Single(r.Packet.SubPackets[0].SubPackets);
			Assert.Contains("Carl Whitfield", r.Packet.OuterXml);
			Assert.Single(rtc.Search("CONTACT", new dbPacket("Filter", "Who=whit,MaxRows=1")).Packet.SubPackets[0].SubPackets);
		}

		[Fact]
		public void RTCFindsNothingForAnUnknownNumberOrName()
		{
			IDeviceContacts rtc = Loaded("01134960100");
			Assert.Equal("DATAERROR", rtc.Search("CONTACT", new dbPacket("Filter", "Telephone=0999 000,MaxRows=1")).ErrorCode);
			Assert.Equal("DATAERROR", rtc.Search("CONTACT", new dbPacket("Filter", "Who=nobody,MaxRows=5")).ErrorCode);
			Assert.Equal("MISSINGPARAMETER", rtc.Search("CONTACT", new dbPacket("Filter", "MaxRows=5")).ErrorCode);
		}

		[Fact]
		public void RTCShowRunsRTCCTIWithTheDDIAndNumber()
		{
			IDeviceContacts rtc = Loaded("01134960100");
			string log = Path.Combine(Path.GetTempPath(), "CRMInterop-" + Guid.NewGuid().ToString("N") + ".log");
			Environment.SetEnvironmentVariable("CRMINTEROP_LOG", log);
			string cwd = Environment.CurrentDirectory;
			Environment.CurrentDirectory = Path.Combine(DbFixture.Root, "bin");	// Program Files is "" under Mono: RTCCTI.exe is looked for from here
			dbResult shown = rtc.DoAction("ShowContact", "01134960611");
			Environment.CurrentDirectory = cwd;
			Assert.True(shown.Success, shown.OuterXml);
			for (DateTime end = DateTime.Now.AddSeconds(10); !File.Exists(log) && DateTime.Now < end; System.Threading.Thread.Sleep(200)) { }
			Assert.Equal("RTCCTI 01134960100 01134960611", File.ReadAllText(log).Trim());
			Timer close = new Timer { Interval = 500 };
			close.Tick += (s, e) => { foreach (Form f in new System.Collections.ArrayList(Application.OpenForms)) if (f.Text == "RealTime Communications") f.Close(); };
			close.Start();
			Assert.Equal("FAILURE", rtc.DoAction("ShowContact", "#").Status);
			close.Stop();
		}

		[Fact]
		public void AddressBookShowsRTCsContacts()
		{
			UCClientUI.Contacts book = new UCClientUI.Contacts();
			book.Initialize(Loaded("01134960100"), new dbPacket("Filter", "Who=ormerod,MaxRows=5"));
			ListView list = (ListView)book.Controls[0];
			Assert.Single(list.Items);
			Assert.Equal("Beth Ormerod", list.Items[0].Text);
			Assert.Equal("Leeds", list.Items[0].SubItems[3].Text);
		}
	}
}
