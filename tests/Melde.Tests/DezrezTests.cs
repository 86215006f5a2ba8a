using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;
using AES = Galrelin.Base.Contacts.Helper;

namespace Melde.Tests
{
	/// <summary>Dezrez as the host calls it. Its SQL Server (catalog DezrezCache) can't be had here: the
	/// server named is a loopback port where none listens, so each job ends as the code says without
	/// it; the cards are shown through the PopListCOM stand-in (stubs/PopListCOM), whose log is read.</summary>
	public class DezrezTests : IDisposable
	{
		private readonly string log = Path.GetTempFileName();
		private readonly string server;

		public DezrezTests()
		{
			Environment.SetEnvironmentVariable("POPLISTCOM_LOG", log);
			TcpListener l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			server = "127.0.0.1," + ((IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
		}

		public void Dispose()
		{
			Environment.SetEnvironmentVariable("POPLISTCOM_LOG", null);
			File.Delete(log);
		}

		/// <summary>The add-in with what its own settings dialog saves.</summary>
		private IDeviceContacts Device()
		{
			IDeviceContacts device = new addinMeldeRo.Dezrez();
			Assert.True(device.Initialize(CRMSiteFixture.Save(new addinMeldeRo.frmCfgDezrez(), "Server=" + server, "Username=dezrez", "EncryptedPassword=dz-K7p2", "Agents", "Branches", "Companies", "Customers")).Success);
			return device;
		}

		private static string Log(IDeviceContacts device)
		{
			return ((dbPacket)device.GetProperty("Log")).OuterXml;
		}

		private string Shown(string text)
		{
			for (DateTime end = DateTime.Now.AddSeconds(10); DateTime.Now < end; Thread.Sleep(200))
				if (File.ReadAllText(log).Contains(text)) break;
			return File.ReadAllText(log);
		}

		[Fact]
		public void SettingsPageOpensSavesAndReadsBack()
		{
			IDeviceContacts device = Device();
			dbPacket config = (dbPacket)device.GetProperty("Configuration");
			Assert.Equal("cfgDezrez", ((dbPacket)device.GetProperty("ConfigurationControls")).get_Value("Page1\\Id", "").ToString());
			dynamic page = device.GetProperty("cfgDezrez");
			page.SetValues(config);
			dbPacket read = page.GetValues();
			foreach (dbPacket value in read.SubPackets) Assert.Equal(config.get_SubPacket(value.Name, false).OuterXml, value.OuterXml);
			Assert.Equal("dz-K7p2", AES.DecryptAES(config.get_Value("EncryptedPassword", "").ToString(), "Dezrez"));
			Assert.Equal(4, config.get_SubPacket("entities", false).SubPackets.Count);
		}

		[Fact]
		public void WithoutItsSqlServerLoadAndTheTestSearchEndWithTheConnectionError()
		{
			IDeviceContacts device = Device();
			dbResult r = device.Load();
			// the settings page's test search shows this ErrorText in its result box
			Assert.False(r.Success);
			Assert.NotEqual("", r.ErrorText);
			Assert.Contains("Load failed. Exception: " + r.ErrorText, Log(device));
			// an inbound caller's and the address book's searches on the add-in that did not load
			r = device.Search("CONTACT", new dbPacket("Filter", "Telephone=0161 496 0312,MaxRows=1"));
			Assert.False(r.Success);
			Assert.Equal("FAILURE", r.ErrorCode);
		}

		[Fact]
		public void WithoutItsSqlServerTheCacheEndsAtOnceAndNoContactDataComes()
		{
			IDeviceContacts device = Device();
			device.Load();
			Assert.True(device.CacheStart("CONTACT").Success);
			dbResult r = device.CacheRecord();
			Assert.True(r.Success, r.ErrorText);
			Assert.Equal("1", r.Packet.get_Value("Eof", "").ToString());
			Assert.Equal(4, Log(device).Split(new[] { "ExecuteReader failed." }, StringSplitOptions.None).Length - 1);
			Assert.True(device.CacheStop().Success);
			Assert.Equal("NODATA", device.GetContactData("CONTACT", "01201").ErrorCode);
			Assert.Contains("GetContactData failed.", Log(device));
		}

		[Theory]
		[InlineData("01201", "", "showOakCardModal Customer 1201: Helen Ashworth (0161 496 0312) tel=")]
		[InlineData("2301", "Tel=01614960550", "showOakCardModal Company 301: Castlefield Lettings Ltd (0161 496 0550) tel=01614960550")]
		[InlineData("0999", "", "showOakCardModal Customer 999: not found")]
		public void ShowContactPopsTheCardOfACustomerOrCompany(string id, string values, string shown)
		{
			// the id's first digit is its type (0 customer, 2 company); a lead's number comes as Tel
			IDeviceContacts device = Device();
			Assert.True(device.DoAction("ShowContact", id, new dbPacket("Values", values)).Success);
			Assert.Contains(shown, Shown(shown));
			Assert.DoesNotContain("Exception while popping", Log(device));
		}
	}
}
