// Stands in for Bond Adapt v9's record object, COM class IRecCOM2.iRecC (stubs/: not the vendor's).
// Only what addinCRM's Adapt9 calls late-bound: Open, error, GetRecordByKey, GetNextRecord,
// GetField, Data, UniqueId. The records are a field grid, (x, y) -> value, in
// <Bond><System Num><File No><Record Id><F x y>value</F> of $ADAPT9_DATA or Interop.IRecCOM2.xml
// beside this assembly; the server must be this machine.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace IRecCOM2
{
	[ProgId("IRecCOM2.iRecC")]
	public class iRecC
	{
		private XElement m_System;
		private readonly Dictionary<int, XElement> m_Current = new Dictionary<int, XElement>();

		/// <summary>Below 0 after a failed Open: -1 the server is not reached, -2 no such system.</summary>
		public int error { get; private set; }
		public string Data { get; private set; }

		/// <summary>The record last found, or "-1" when the last look-up or move found none.</summary>
		public string UniqueId { get; private set; }

		public static string DataFile
		{
			get { return Environment.GetEnvironmentVariable("ADAPT9_DATA") ?? Path.Combine(Path.GetDirectoryName(typeof(iRecC).Assembly.Location), "Interop.IRecCOM2.xml"); }
		}

		public iRecC()
		{
			UniqueId = "-1";
			Data = "";
		}

		public void Open(string server, short sysNum)
		{
			m_System = null;
			if (server != "127.0.0.1" && server != "localhost" && server != "::1") { error = -1; return; }
			m_System = XDocument.Load(DataFile).Root.Elements("System").FirstOrDefault(s => (string)s.Attribute("Num") == sysNum.ToString());
			error = m_System == null ? -2 : 0;
		}

		private List<XElement> records(int fileno)
		{
			if (m_System == null) return new List<XElement>();
			XElement file = m_System.Elements("File").FirstOrDefault(f => (string)f.Attribute("No") == fileno.ToString());
			return file == null ? new List<XElement>() : file.Elements("Record").ToList();
		}

		private void position(int fileno, XElement record)
		{
			m_Current[fileno] = record;
			UniqueId = record == null ? "-1" : (string)record.Attribute("Id");
		}

		/// <summary>Key 0 is the unique id, found exactly; any other key goes to the first record
		/// whose id is not below the key (ids compared as numbers).</summary>
		public void GetRecordByKey(int fileno, int keyIdx, string key)
		{
			List<XElement> all = records(fileno);
			if (keyIdx == 0)
				position(fileno, all.FirstOrDefault(r => (string)r.Attribute("Id") == key));
			else
			{
				long from;
				long.TryParse(key, out from);
				position(fileno, all.Where(r => (long)r.Attribute("Id") >= from).OrderBy(r => (long)r.Attribute("Id")).FirstOrDefault());
			}
		}

		/// <summary>The record after the current one in id order; none past the last.</summary>
		public void GetNextRecord(int fileno)
		{
			XElement current;
			if (!m_Current.TryGetValue(fileno, out current) || current == null) { position(fileno, null); return; }
			long id = (long)current.Attribute("Id");
			position(fileno, records(fileno).Where(r => (long)r.Attribute("Id") > id).OrderBy(r => (long)r.Attribute("Id")).FirstOrDefault());
		}

		/// <summary>Puts field (x, y) of the file's current record in Data ("" when it has none).</summary>
		public void GetField(int fileno, int x, int y)
		{
			XElement current;
			m_Current.TryGetValue(fileno, out current);
			XElement field = current == null ? null : current.Elements("F").FirstOrDefault(f => (int)f.Attribute("x") == x && (int)f.Attribute("y") == y);
			Data = field == null ? "" : field.Value;
		}
	}
}
