using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;
using Xunit;

namespace CRM.Tests
{
	/// <summary>The Notes add-in's jobs as the host runs them, against the Domino stand-in (stubs/Domino,
	/// its names.nsf in Domino.xml): pages, search by number, name, place and words, contact data, the
	/// cache to its end, Show in the client's workspace, and a wrong password. In the CRM tests' collection,
	/// as Show's log ($CRMINTEROP_LOG) is the process's.</summary>
	[Collection("CRMDb")]
	public class NotesTests
	{
		private const string Ada = "8F3A1C2B4D5E6F708192A3B4C5D6E7F1";

		/// <summary>The settings the pages save: the cfgNotes values, and the mapping the fields page's
		/// Guess makes for the Contact form once the add-in has opened the database.</summary>
		private static dbPacket Config(string password)
		{
			dbPacket cfg = new dbPacket("Configuration", "Server=127.0.0.1,Database=names.nsf,Form=Contact");
			cfg.set_Value("Username", null, "Notes User/Example");
			cfg.set_Value("EncryptedPassword", null, Galrelin.Base.Contacts.Helper.EncryptAES(Encoding.UTF8.GetBytes(password), "Notes"));
			IDeviceContacts opened = new addinCRM.Notes();
			opened.Initialize(cfg);
			opened.Load();
			Control page = (Control)opened.GetProperty("cfgNotesFields");
			((dynamic)page).SetValues(cfg);
			((Button)page.Controls["btnGuessFields"]).PerformClick();
			foreach (dbPacket p in ((dbPacket)((dynamic)page).GetValues()).SubPackets) cfg.Append(p);
			return cfg;
		}

		private static IDeviceContacts Loaded()
		{
			IDeviceContacts notes = new addinCRM.Notes();
			Assert.True(notes.Initialize(Config("notespass")).Success);
			dbResult r = notes.Load();
			Assert.True(r.Success, r.OuterXml + ((dbPacket)notes.GetProperty("Log")).OuterXml);
			return notes;
		}

		private static string Found(IDeviceContacts notes, string filter)
		{
			dbResult r = notes.Search("CONTACT", new dbPacket("Filter", filter + ",MaxRows=5"));
			return r.Success ? r.Packet.OuterXml : r.ErrorCode;
		}

		[Fact]
		public void PagesSaveAndReadBackTheirSettings()
		{
			dbPacket cfg = Config("notespass");
			Control form = (Control)new addinCRM.Notes().GetProperty("cfgNotes");
			((dynamic)form).SetValues(cfg);
			dbPacket back = (dbPacket)((dynamic)form).GetValues();
			Assert.Equal("names.nsf", back.get_Value("Database", "").ToString());
			Assert.Equal("Notes User/Example", back.get_Value("Username", "").ToString());
			Assert.Equal("notespass", Galrelin.Base.Contacts.Helper.DecryptAES(back.get_Value("EncryptedPassword", "").ToString(), "Notes"));
			Control fields = (Control)new addinCRM.Notes().GetProperty("cfgNotesFields");
			((dynamic)fields).SetValues(cfg);
			dbPacket mapped = (dbPacket)((dynamic)fields).GetValues();
			Assert.Equal(cfg.get_SubPackets("field").Count, mapped.get_SubPackets("field").Count);
			Assert.Equal(cfg.get_SubPackets("field")[5].OuterXml, mapped.get_SubPackets("field")[5].OuterXml);
			addinCRM.frmCfgNotes dlg = new addinCRM.frmCfgNotes();
			dlg.Config = cfg;
			Assert.Equal("Contact", dlg.Config.get_Value("Form", "").ToString());
		}

		[Fact]
		public void FieldsPageGuessesTheContactFormsItemsAndTheirTypes()
		{
			string xml = Config("notespass").OuterXml;
			Assert.Contains("<field name=\"Contact Given Name\" type=\"\">FirstName</field>", xml);
			Assert.Contains("<field name=\"Phone\" type=\"Phone number\">OfficePhoneNumber</field>", xml);
			Assert.Contains("<field name=\"Town\" type=\"Address\">OfficeCity</field>", xml);
			Assert.Contains("<field name=\"Email\" type=\"Email address\">email_1</field>", xml);
		}

		[Fact]
		public void FindsByNumberNamePlaceAndWords()
		{
			IDeviceContacts notes = Loaded();
			string r = Found(notes, "Telephone=0113 496 0301");
			Assert.Contains(Ada, r);
			Assert.DoesNotContain("Babbage", r);
			Assert.Contains("Hopper", Found(notes, "Who=COMPILER"));
			r = Found(notes, "Who=lovelace");
			Assert.Contains(Ada, r);
			Assert.DoesNotContain("Hopper", r);
			Assert.Contains("Bradford", Found(notes, "Where=bradford"));
			Assert.Contains("Babbage", Found(notes, "What=spare gears"));
			Assert.Equal("DATAERROR", Found(notes, "Who=nobody"));
		}

		[Fact]
		public void ContactDataComesBackByItsId()
		{
			IDeviceContacts notes = Loaded();
			dbResult r = notes.GetContactData("CONTACT", Ada);
			Assert.True(r.Success, r.OuterXml);
			Assert.Equal("ada@analytical.example", r.Packet.get_Value("Email", "").ToString());
			Assert.Equal("+44 113 496 0301", r.Packet.get_Value("Telephone\\Phone", "").ToString());
			Assert.Equal("Leeds", r.Packet.get_Value("Address\\Business\\Town", "").ToString());
			Assert.Equal("NODATA", notes.GetContactData("CONTACT", "00000000000000000000000000000000").ErrorCode);
		}

		[Fact]
		public void CacheRunsThroughTheFormsDocumentsToItsEnd()
		{
			IDeviceContacts notes = Loaded();
			Assert.True(notes.CacheStart("CONTACT").Success);
			int n = 0;
			dbResult r;
			while ((r = notes.CacheRecord()).Success && r.Packet.get_Value("Eof", "").ToString() != "1") n++;
			Assert.True(r.Success, r.OuterXml);
			Assert.Equal(3, n);
			notes.CacheStop();
		}

		[Fact]
		public void ShowOpensTheDocumentInTheWorkspace()
		{
			IDeviceContacts notes = Loaded();
			string log = Path.Combine(Path.GetTempPath(), "CRMInterop-" + Guid.NewGuid().ToString("N") + ".log");
			Environment.SetEnvironmentVariable("CRMINTEROP_LOG", log);
			dbResult shown = notes.DoAction("ShowContact", Ada);
			Assert.True(shown.Success, shown.OuterXml);
			Assert.Contains("Domino EditDocument " + Ada + " form Contact read", File.ReadAllText(log));
			Assert.Equal("DATAERROR", notes.DoAction("ShowContact", "00000000000000000000000000000000").ErrorCode);
		}

		[Fact]
		public void WrongPasswordEndsTheLoad()
		{
			IDeviceContacts notes = new addinCRM.Notes();
			dbPacket cfg = Config("wrong");
			notes.Initialize(cfg);
			Assert.False(notes.Load().Success);
			string log = ((dbPacket)notes.GetProperty("Log")).OuterXml;
			Assert.Contains("Could not initialize session", log);
			Assert.Contains("Load failed. GetDatabase failed.", log);
		}
	}
}
