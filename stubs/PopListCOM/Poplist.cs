// Stands in for Dezrez's pop-up card object, COM class PopListCOM.Poplist (stubs/: not the vendor's).
// Only what addinMeldeRo's Dezrez invokes late-bound: attach, then showOakCardModal(type, id, tel)
// with type 0 a customer and 2 a company. The records are read from $POPLISTCOM_DATA or
// Interop.PopListCOM.xml beside this assembly; the card shown (or the id not found) is written as
// a line to $POPLISTCOM_LOG (default PopListCOM.log in the temp folder).
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace PopListCOM
{
	[ProgId("PopListCOM.Poplist")]
	public class Poplist
	{
		private bool attached;

		public static string DataFile
		{
			get { return Environment.GetEnvironmentVariable("POPLISTCOM_DATA") ?? Path.Combine(Path.GetDirectoryName(typeof(Poplist).Assembly.Location), "Interop.PopListCOM.xml"); }
		}

		public static string LogFile
		{
			get { return Environment.GetEnvironmentVariable("POPLISTCOM_LOG") ?? Path.Combine(Path.GetTempPath(), "PopListCOM.log"); }
		}

		/// <summary>Joins the running Dezrez program (here: its records file).</summary>
		public void attach(object application, object window)
		{
			attached = File.Exists(DataFile);
			if (!attached) throw new COMException("Dezrez is not running", unchecked((int)0x800401E3));
		}

		/// <summary>Shows the card of a customer (0) or company (2); tel is the caller's number, if any.</summary>
		public void showOakCardModal(short idType, int id, string tel)
		{
			if (!attached) throw new COMException("Not attached", unchecked((int)0x8000FFFF));
			string kind = idType == 0 ? "Customer" : idType == 2 ? "Company" : "Type" + idType;
			XElement rec = XDocument.Load(DataFile).Root.Elements(kind).FirstOrDefault(r => (string)r.Attribute("Id") == id.ToString());
			string line = rec == null
				? string.Format("showOakCardModal {0} {1}: not found", kind, id)
				: string.Format("showOakCardModal {0} {1}: {2} ({3}) tel={4}", kind, id, (string)rec.Attribute("Name"), (string)rec.Attribute("Tel"), tel);
			lock (typeof(Poplist)) File.AppendAllText(LogFile, line + Environment.NewLine);
		}
	}
}
