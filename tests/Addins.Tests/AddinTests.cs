using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;

namespace Addins.Tests
{
	/// <summary>What the settings dialog does with the add-ins (lists them, opens their pages,
	/// saves and reads back their settings), Access through the code, and the Helper's AES.</summary>
	public class AddinTests
	{
		[Fact]
		public void TheAddinsOfEveryAddinDllAreListed()
		{
			List<string> names = new List<string>();
			string bin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "bin"));
			foreach (string file in Directory.GetFiles(bin, "addin*.dll"))
				foreach (Type t in Assembly.LoadFrom(file).GetExportedTypes())
					if (t.GetInterface("IDeviceContacts", true) != null && t.Name.ToUpper() != "CONTACTSBASE" && !t.Name.StartsWith("_"))
						names.Add((string)((IDeviceContacts)Activator.CreateInstance(t)).GetProperty("Name"));
			Assert.Contains("Microsoft Access", names);
			Assert.Contains("National Directories", names);
			Assert.Contains("Google Places", names);
			Assert.Contains("Batchbook", names);
		}

		/// <summary>Each page named in ConfigurationControls, given the settings, gives them back.</summary>
		private static dbPacket RoundTrip(IDeviceContacts addin, dbPacket settings)
		{
			dbPacket saved = new dbPacket("Configuration", "");
			foreach (dbPacket page in ((dbPacket)addin.GetProperty("ConfigurationControls")).SubPackets)
			{
				Control control = (Control)addin.GetProperty(page.get_Value("Id", "").ToString());
				((dynamic)control).SetValues(settings);
				foreach (dbPacket value in ((dbPacket)((dynamic)control).GetValues()).SubPackets) saved.Append(value);
			}
			return saved;
		}

		[Fact]
		public void DirectoryPagesSaveAndReadBackTheirSettings()
		{
			dbPacket saved = RoundTrip(new addinNationalDirectories.NationalDirectory(), new dbPacket("Configuration", "Locale=fr-BE,APIKey=k1,Proxy=127.0.0.1:3128"));
			Assert.Equal("fr-BE", saved.get_Value("Locale", "").ToString());
			Assert.Equal("k1", saved.get_Value("APIKey", "").ToString());
			saved = RoundTrip(new addinNationalDirectories.Google(), new dbPacket("Configuration", "CountryCode=ch"));
			Assert.Equal("ch", saved.get_Value("CountryCode", "").ToString());
		}

		[Fact]
		public void AccessPagesSaveAndReadBackTheirSettings()
		{
			dbPacket settings = new dbPacket("Configuration", "File=/tmp/contacts.mdb,ShowContactForm=Contacts");
			settings.set_Value("EncryptedPassword", null, Galrelin.Base.Contacts.Helper.EncryptAES(Encoding.UTF8.GetBytes("s3cret"), "Access"));
			settings.Append(new dbPacket(UCClient.XmlHelper.StringToElement("<field name=\"Contact Name\" type=\"\">Name</field>")));
			dbPacket saved = RoundTrip(new addinAccess.Access(), settings);
			Assert.Equal("/tmp/contacts.mdb", saved.get_Value("File", "").ToString());
			Assert.Equal("Contacts", saved.get_Value("ShowContactForm", "").ToString());
			Assert.Equal("s3cret", Galrelin.Base.Contacts.Helper.DecryptAES(saved.get_Value("EncryptedPassword", "").ToString(), "Access"));
			Assert.Contains("<field name=\"Contact Name\" type=\"\">Name</field>", saved.OuterXml);
		}

		[Fact]
		public void AccessSearchFailsWithoutTakingTheProgramDown()
		{
			IDeviceContacts access = new addinAccess.Access();
			Assert.Equal("NOTAVAILABLE", access.Initialize(new dbPacket("Configuration", "File=/tmp/contacts.mdb,Username=admin")).ErrorCode);
			Assert.False(access.Load().Success);
			Assert.Equal("NOSESSION", access.Search("CONTACT", new dbPacket("Filter", "Telephone=0123,MaxRows=2")).ErrorCode);
			Assert.False(access.GetContactData("CONTACT", "1").Success);
			Assert.False(access.DoAction("ShowContact", "1").Success);
			GC.Collect();
			GC.WaitForPendingFinalizers();
		}

		[Fact]
		public void HelperAesRoundTrip()
		{
			string cipher = Galrelin.Base.Contacts.Helper.EncryptAES(Encoding.UTF8.GetBytes("pässwort"), "Access");
			Assert.NotEqual("pässwort", cipher);
			Assert.Equal("pässwort", Galrelin.Base.Contacts.Helper.DecryptAES(cipher, "Access"));
			Assert.Equal("", Galrelin.Base.Contacts.Helper.DecryptAES("", "Access"));
		}
	}
}
