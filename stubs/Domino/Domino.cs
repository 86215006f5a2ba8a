// Stands in for Lotus Notes/Domino's interop assembly (Interop.Domino, namespace Domino) and the Notes
// client's workspace (ProgId "Notes.NotesUIWorkspace"), with only the members addinCRM's Notes add-in
// calls. It is not Domino: the IDs and databases are elements of an XML file (Domino.xml beside this
// assembly, or $DOMINO_DATA), documents are read from it, selection formulas and full-text queries
// are evaluated here in the shapes the add-in builds, and EditDocument is written to $CRMINTEROP_LOG.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace Domino
{
	public interface NotesSession
	{
		void Initialize(string password);
		void InitializeUsingNotesUserName(string userName, string password);
		NotesDatabase GetDatabase(string server, string dbfile, bool createOnFail);
	}

	/// <summary>A session under one ID of the data file; only this machine's databases (server empty,
	/// 127.0.0.1 or localhost, with any port) are reached.</summary>
	public class NotesSessionClass : NotesSession
	{
		private XmlElement m_Data;
		private string m_User;

		internal static string DataFile
		{
			get { return Environment.GetEnvironmentVariable("DOMINO_DATA") ?? Path.Combine(Path.GetDirectoryName(typeof(NotesSessionClass).Assembly.Location), "Domino.xml"); }
		}

		/// <summary>Logs on with the password of the data file's first ID (the client's current ID).</summary>
		public void Initialize(string password)
		{
			logon(load().SelectSingleNode("ID") as XmlElement, password);
		}

		public void InitializeUsingNotesUserName(string userName, string password)
		{
			logon(load().SelectNodes("ID").Cast<XmlElement>().FirstOrDefault(e => string.Equals(e.GetAttribute("name"), userName, StringComparison.OrdinalIgnoreCase)), password);
		}

		private XmlElement load()
		{
			XmlDocument doc = new XmlDocument();
			doc.Load(DataFile);
			return doc.DocumentElement;
		}

		private void logon(XmlElement id, string password)
		{
			if (id == null) throw new COMException("Notes error: no such ID");
			if (id.GetAttribute("password") != password) throw new COMException("Notes error: wrong password");
			m_Data = id.OwnerDocument.DocumentElement;
			m_User = id.GetAttribute("name");
		}

		public NotesDatabase GetDatabase(string server, string dbfile, bool createOnFail)
		{
			if (m_Data == null) throw new COMException("Notes error: the session is not initialized");
			string host = server.Split(':')[0];
			if (!(host == "" || host == "127.0.0.1" || string.Equals(host, "localhost", StringComparison.OrdinalIgnoreCase)))
				throw new COMException("Notes error: server " + server + " cannot be reached (only this machine)");
			XmlElement db = m_Data.SelectNodes("Database").Cast<XmlElement>().FirstOrDefault(e => string.Equals(e.GetAttribute("name"), dbfile, StringComparison.OrdinalIgnoreCase));
			return new NotesDatabase(dbfile, db);
		}
	}

	/// <summary>A database of the data file; one that is not there stays closed and fails to open.</summary>
	public class NotesDatabase
	{
		/// <summary>The database the last session opened: the one the client's workspace shows.</summary>
		internal static NotesDatabase Current;

		private readonly string m_Name;
		private readonly List<NotesDocument> m_Documents;
		private bool m_Open;

		internal NotesDatabase(string name, XmlElement db)
		{
			m_Name = name;
			if (db == null) return;
			m_Documents = db.SelectNodes("Document").Cast<XmlElement>().Select(e => new NotesDocument(e)).ToList();
			m_Open = true;
			Current = this;
		}

		public string FilePath { get { return m_Name; } }

		public bool IsOpen { get { return m_Open; } }

		public bool Open()
		{
			if (m_Documents == null) throw new COMException("Notes error: database " + m_Name + " does not exist");
			return m_Open = true;
		}

		/// <summary>The documents the selection formula selects (see Formula).</summary>
		public NotesDocumentCollection Search(string formula, object notesDateTime, int maxDocs)
		{
			IEnumerable<NotesDocument> found = m_Documents.Where(d => Formula.Selects(formula, d));
			return new NotesDocumentCollection(maxDocs > 0 ? found.Take(maxDocs) : found);
		}

		/// <summary>The documents holding the query's phrase as words, in any item.</summary>
		public NotesDocumentCollection FTSearch(string query, int maxDocs, int sortOptions, int otherOptions)
		{
			return new NotesDocumentCollection(m_Documents).FTSearchIn(query, maxDocs);
		}

		public NotesDocument GetDocumentByUNID(string unid)
		{
			return m_Documents.FirstOrDefault(d => string.Equals(d.UniversalID, unid, StringComparison.OrdinalIgnoreCase));
		}

		/// <summary>A form, as far as its documents show it: the items they carry; null when none uses it.</summary>
		public NotesForm GetForm(string name)
		{
			List<NotesDocument> docs = m_Documents.Where(d => string.Equals(d.Item("Form").FirstOrDefault(), name, StringComparison.OrdinalIgnoreCase)).ToList();
			return docs.Count == 0 ? null : new NotesForm(docs.SelectMany(d => d.ItemNames).Where(n => n != "Form").Distinct().ToArray());
		}
	}

	public class NotesForm
	{
		private readonly object[] m_Fields;
		internal NotesForm(object[] fields) { m_Fields = fields; }
		public object Fields { get { return m_Fields; } }
	}

	public class NotesDocumentCollection
	{
		private List<NotesDocument> m_Documents;

		internal NotesDocumentCollection(IEnumerable<NotesDocument> documents) { m_Documents = documents.ToList(); }

		public int Count { get { return m_Documents.Count; } }

		public NotesDocument GetFirstDocument()
		{
			return m_Documents.FirstOrDefault();
		}

		public NotesDocument GetNextDocument(NotesDocument document)
		{
			int i = m_Documents.IndexOf(document);
			return i >= 0 && i + 1 < m_Documents.Count ? m_Documents[i + 1] : null;
		}

		/// <summary>Keeps the documents that hold the query's phrase.</summary>
		public void FTSearch(string query, int maxDocs)
		{
			m_Documents = FTSearchIn(query, maxDocs).m_Documents;
		}

		/// <summary>A query is a phrase in quotes ("" a quote in it); it is found as whole words, in any case; an empty one finds nothing.</summary>
		internal NotesDocumentCollection FTSearchIn(string query, int maxDocs)
		{
			string phrase = query.Trim();
			if (phrase.Length >= 2 && phrase[0] == '"' && phrase[phrase.Length - 1] == '"') phrase = phrase.Substring(1, phrase.Length - 2).Replace("\"\"", "\"");
			Regex words = new Regex(@"(?<!\w)" + Regex.Escape(phrase) + @"(?!\w)", RegexOptions.IgnoreCase);
			IEnumerable<NotesDocument> found = m_Documents.Where(d => phrase != "" && d.ItemNames.Any(n => d.Item(n).Any(v => words.IsMatch(v))));
			return new NotesDocumentCollection(maxDocs > 0 ? found.Take(maxDocs) : found);
		}
	}

	/// <summary>A document: &lt;Document unid="…"&gt;&lt;Item name="…"&gt;value&lt;/Item&gt;…; an item named twice holds a list.</summary>
	public class NotesDocument
	{
		private readonly XmlElement m_Element;

		internal NotesDocument(XmlElement element) { m_Element = element; }

		public string UniversalID { get { return m_Element.GetAttribute("unid"); } }

		/// <summary>The item's values; an item the document lacks reads as one empty text.</summary>
		public object GetItemValue(string name)
		{
			return Item(name).ToArray<object>();
		}

		internal IEnumerable<string> ItemNames
		{
			get { return m_Element.SelectNodes("Item").Cast<XmlElement>().Select(e => e.GetAttribute("name")); }
		}

		internal List<string> Item(string name)
		{
			List<string> values = m_Element.SelectNodes("Item").Cast<XmlElement>().Where(e => string.Equals(e.GetAttribute("name"), name, StringComparison.OrdinalIgnoreCase)).Select(e => e.InnerText).ToList();
			if (values.Count == 0) values.Add("");
			return values;
		}
	}

	/// <summary>The selection formulas the Notes add-in builds, no more: SELECT, ( ), a &amp; b, a = b,
	/// lists a:b, "text" (backslash escapes), item names, @Contains(list; list), @Matches(list; "pattern"
	/// with * and ?) and @LowerCase(list). A value is a list of texts; true is "1". Anything else is a
	/// formula error.</summary>
	internal class Formula
	{
		private readonly string s;
		private readonly NotesDocument doc;
		private int i;

		private Formula(string formula, NotesDocument document) { s = formula; doc = document; }

		public static bool Selects(string formula, NotesDocument document)
		{
			Formula f = new Formula(formula, document);
			f.skip();
			if (f.s.Substring(f.i).StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase)) f.i += 7;
			List<string> v = f.and();
			f.skip();
			if (f.i < f.s.Length) throw f.error();
			return v.Contains("1");
		}

		private Exception error()
		{
			return new COMException("Notes error: formula error at " + i + " in " + s);
		}

		private void skip() { while (i < s.Length && char.IsWhiteSpace(s[i])) i++; }

		private bool eat(char c)
		{
			skip();
			if (i < s.Length && s[i] == c) { i++; return true; }
			return false;
		}

		private void expect(char c) { if (!eat(c)) throw error(); }

		private static List<string> boolean(bool b) { return new List<string> { b ? "1" : "0" }; }

		private List<string> and()
		{
			List<string> v = compare();
			while (eat('&'))
			{
				List<string> w = compare();
				v = boolean(v.Contains("1") && w.Contains("1"));
			}
			return v;
		}

		private List<string> compare()
		{
			List<string> v = list();
			if (!eat('=')) return v;
			List<string> w = list();
			return boolean(v.Any(a => w.Any(b => string.Equals(a, b, StringComparison.OrdinalIgnoreCase))));
		}

		private List<string> list()
		{
			List<string> v = atom();
			while (eat(':')) v.AddRange(atom());
			return v;
		}

		private List<string> atom()
		{
			if (eat('(')) { List<string> v = and(); expect(')'); return v; }
			if (eat('"'))
			{
				StringBuilder text = new StringBuilder();
				for (; i < s.Length && s[i] != '"'; i++) text.Append(s[i] == '\\' && i + 1 < s.Length ? s[++i] : s[i]);
				expect('"');
				return new List<string> { text.ToString() };
			}
			int start = i;
			while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '$' || (s[i] == '@' && i == start))) i++;
			string name = s.Substring(start, i - start);
			if (name == "" || name == "@") throw error();
			if (name[0] != '@') return doc.Item(name);
			expect('(');
			List<List<string>> args = new List<List<string>> { and() };
			while (eat(';')) args.Add(and());
			expect(')');
			switch (name.ToLower() + "/" + args.Count)
			{
				case "@lowercase/1": return args[0].Select(a => a.ToLower()).ToList();
				case "@contains/2": return boolean(args[0].Any(a => args[1].Any(b => a.Contains(b))));
				case "@matches/2": return boolean(args[0].Any(a => args[1].Any(p => Regex.IsMatch(a, "^" + Regex.Escape(p).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.Singleline))));
			}
			throw error();
		}
	}

	/// <summary>The Notes client's workspace. The add-in calls every member through this type's
	/// InvokeMember, also on the UI database and the database it returns, so one type answers them
	/// all: the workspace (no database), or a database of the session's data.</summary>
	[ProgId("Notes.NotesUIWorkspace")]
	public class NotesUIWorkspace
	{
		private readonly NotesDatabase m_Database;

		public NotesUIWorkspace() { }

		private NotesUIWorkspace(NotesDatabase db) { m_Database = db; }

		/// <summary>The database the client shows: the one this process's session opened last; null before.</summary>
		public object CurrentDatabase
		{
			get { return NotesDatabase.Current == null ? null : new NotesUIWorkspace(NotesDatabase.Current); }
		}

		public object Database
		{
			get { return m_Database == null ? null : new NotesUIWorkspace(m_Database); }
		}

		public object GetDocumentByUNID(string unid)
		{
			return m_Database.GetDocumentByUNID(unid);
		}

		/// <summary>Opens the document in a window: written to $CRMINTEROP_LOG (default CRMInterop.log in the temp folder).</summary>
		public object EditDocument(bool editMode, object document, bool notesDocumentReadOnly, string documentAnchor, bool forceView, bool newInstance)
		{
			NotesDocument doc = (NotesDocument)document;
			string log = Environment.GetEnvironmentVariable("CRMINTEROP_LOG") ?? Path.Combine(Path.GetTempPath(), "CRMInterop.log");
			File.AppendAllText(log, "Domino EditDocument " + doc.UniversalID + " form " + doc.Item("Form")[0] + (editMode ? " edit" : " read") + Environment.NewLine);
			return this;
		}
	}
}
