using System;
using System.Threading;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;

namespace Addins.Tests
{
	/// <summary>The national directories and Google through their base class, as the host calls
	/// them (Initialize, Load, Search, GetContactData, DoAction), against the stand-in site.</summary>
	public class DirectoryTests : IClassFixture<SiteFixture>
	{
		private readonly SiteFixture site;
		public DirectoryTests(SiteFixture site) { this.site = site; }

		private IDeviceContacts Device(IDeviceContacts device, string settings)
		{
			dbPacket config = new dbPacket("Configuration", settings);
			config.set_Value("Proxy", null, site.Proxy);
			Assert.True(device.Initialize(config).Success);
			Assert.True(device.Load().Success);
			return device;
		}

		private static dbResult Search(IDeviceContacts device, string values)
		{
			return device.Search("CONTACT", new dbPacket("Filter", values + ",MaxRows=5"));
		}

		[Theory]
		[InlineData("de-CH", "0441234567", "Anna Muster", "Who=Huber", "Baeckerei Huber", "detail/ch02")]
		[InlineData("nl-BE", "025123456", "Jan Peeters", "Who=Jan Peeters", "Jan Peeters", "Belgium/detail/be01.aspx")]
		[InlineData("sv-SE", "081234567", "Svensson Bygg AB", "What=blommor", "Lunds Blommor", "eniro.se/f/se02")]
		public void NationalDirectorySearchesByNumberAndNameAndShows(string locale, string tel, string byTel, string who, string byName, string shown)
		{
			IDeviceContacts nd = Device(new addinNationalDirectories.NationalDirectory(), "Locale=" + locale);
			dbResult r = Search(nd, "Telephone=" + tel);
			Assert.True(r.Success, r.ErrorText);
			Assert.Contains(byTel, r.FirstEntity.OuterXml);
			r = Search(nd, who);
			Assert.True(r.Success, r.ErrorText);
			Assert.Contains(byName, r.FirstEntity.OuterXml);
			Assert.True(nd.DoAction("ShowContact", r.FirstEntity.get_Value("Id", "").ToString(), r.FirstEntity).Success);
			for (DateTime end = DateTime.Now.AddSeconds(10); !site.Log().Contains(shown) && DateTime.Now < end; ) Thread.Sleep(200);
			Assert.Contains(shown, site.Log());
		}

		[Fact]
		public void NationalDirectoryGivesContactDataOfAResult()
		{
			IDeviceContacts nd = Device(new addinNationalDirectories.NationalDirectory(), "Locale=de-CH");
			string id = Search(nd, "Telephone=031 765 43 21").FirstEntity.get_Value("Id", "").ToString();
			dbResult r = nd.GetContactData("CONTACT", id);
			Assert.True(r.Success, r.ErrorText);
			Assert.Contains("Marktgasse", r.Packet.get_Value("Address\\Business\\Address1", "").ToString());
			Assert.Equal("3011", r.Packet.get_Value("Address\\Business\\PostalCode", "").ToString());
		}

		[Fact]
		public void EmptySearchFindsNothing()
		{
			IDeviceContacts nd = Device(new addinNationalDirectories.NationalDirectory(), "Locale=nl-BE"), google = null;
			dbResult r = Search(nd, "Telephone=");
			Assert.True(r.ErrorCode == "DATAERROR", r.ErrorCode + " " + r.ErrorText + " " + ((dbPacket)nd.GetProperty("Log")).OuterXml);
			google = Device(new addinNationalDirectories.Google(), "CountryCode=com");
			r = Search(google, "Telephone=");
			Assert.True(r.ErrorCode == "DATAERROR", r.ErrorCode + " " + r.ErrorText + " " + ((dbPacket)nd.GetProperty("Log")).OuterXml + ((dbPacket)google.GetProperty("Log")).OuterXml);
		}

		[Fact]
		public void GoogleSearchesByNumberAndNameAndShows()
		{
			IDeviceContacts google = Device(new addinNationalDirectories.Google(), "CountryCode=ch");
			dbResult r = Search(google, "Telephone=031 320 45 45");
			Assert.True(r.Success, r.ErrorText);
			Assert.Equal("Hotel Bellevue", r.FirstEntity.get_Value("CompanyName", "").ToString());
			r = Search(google, "Who=Blue Bottle");
			Assert.True(r.Success, r.ErrorText);
			Assert.Equal("(415) 555-0134", r.FirstEntity.get_Value("Telephone\\Phone1", "").ToString());
			Assert.True(google.DoAction("ShowContact", r.FirstEntity.get_Value("Id", "").ToString()).Success);
			for (DateTime end = DateTime.Now.AddSeconds(10); !site.Log().Contains("cid=7001") && DateTime.Now < end; ) Thread.Sleep(200);
			Assert.Contains("www.google.ch/maps/place?cid=7001", site.Log());
			// a town asked for keeps only the places there
			Assert.False(Search(google, "Who=Blue Bottle,Where=Bern").Success);
			Assert.True(Search(google, "Who=Hotel Bellevue,Where=Bern").Success);
		}

		[Fact]
		public void AddressBookShowsTheDirectorysResults()
		{
			IDeviceContacts nd = Device(new addinNationalDirectories.NationalDirectory(), "Locale=de-CH");
			UCClientUI.Contacts book = new UCClientUI.Contacts();
			book.Initialize(nd, new dbPacket("Filter", "Who=Muster,MaxRows=5"));
			ListView list = (ListView)book.Controls[0];
			Assert.Equal(2, list.Items.Count);
			Assert.Equal("National Directories", list.Items[0].SubItems[4].Text);
			Assert.Equal("Anna Muster", list.Items[0].Text);
			Assert.Equal("Zuerich", list.Items[0].SubItems[3].Text);
		}
	}
}
