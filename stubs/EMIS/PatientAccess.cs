// Stands in for the EMIS partner API's COM classes EM_PACC.PatientAccess (EMIS LV, PCS) and
// EM_PACC.PatientAccessEMISWebV3_2 (EMIS Web) (stubs/: not the vendor's). Only what addinCRM's EMIS
// invokes: InitializeWithID, Logon, GetMatchedPatient, SwapPatient, whose outs come as by-ref
// objects. Organisations, their users and patients are read from $EMIS_DATA or Interop.EM_PACC.xml
// beside this assembly; SwapPatient is written as a line to $CRMINTEROP_LOG (default
// CRMInterop.log in the temp folder).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace EM_PACC
{
	public abstract class PatientAccessBase
	{
		private class Session { public int AppType; public XElement Organisation; }

		private static readonly Dictionary<string, Session> logins = new Dictionary<string, Session>();
		private static readonly Dictionary<string, Session> sessions = new Dictionary<string, Session>();
		private const string ns = "http://www.e-mis.com/emisopen/MedicalRecord";

		public static string DataFile
		{
			get { return Environment.GetEnvironmentVariable("EMIS_DATA") ?? Path.Combine(Path.GetDirectoryName(typeof(PatientAccessBase).Assembly.Location), "Interop.EM_PACC.xml"); }
		}

		private static string newId(Dictionary<string, Session> into, Session s)
		{
			string id = Guid.NewGuid().ToString("N");
			lock (into) into[id] = s;
			return id;
		}

		private static Session find(Dictionary<string, Session> from, string id)
		{
			Session s = null;
			lock (from) if (id != null) from.TryGetValue(id, out s);
			return s;
		}

		/// <summary>LV (0) and PCS (1) reach their server at the address, which must be this machine;
		/// EMIS Web (2) goes through the client on this machine. The organisation is found by UCI and
		/// volume group (LV) or database name (PCS, Web); the supplier id must be the organisation's.
		/// A user signed in to the client (SignedIn) logs on at once (4), else a login id is given (1).</summary>
		protected int initialize(int appType, string address, string uci, string volumeGroup, string databaseName, string supplierId,
			out string sessionId, out int vcdb, out string productName, out string version, out string loginId, out string error, out int outcome)
		{
			sessionId = productName = version = loginId = error = "";
			vcdb = 0;
			outcome = -1;
			if (appType != 2 && address != "127.0.0.1" && address != "localhost" && address != "::1")
			{
				outcome = 2;
				error = "Could not connect to " + address;
				return 0;
			}
			XElement org = XDocument.Load(DataFile).Root.Elements("Organisation").FirstOrDefault(o => appType == 0
				? (string)o.Attribute("UCI") == uci && (string)o.Attribute("VolumeGroup") == volumeGroup
				: (string)o.Attribute("DatabaseName") == databaseName);
			if (org == null)
			{
				error = "No such organisation";
				return 0;
			}
			if ((string)org.Attribute("SupplierId") != supplierId)
			{
				outcome = 3;
				error = "Invalid supplier id";
				return 0;
			}
			vcdb = (int)org.Attribute("CDB");
			productName = (string)org.Attribute("Product");
			version = (string)org.Attribute("Version");
			Session s = new Session { AppType = appType, Organisation = org };
			if (org.Attribute("SignedIn") != null)
			{
				sessionId = newId(sessions, s);
				outcome = 4;
			}
			else
			{
				loginId = newId(logins, s);
				outcome = 1;
			}
			return 1;
		}

		public int Logon(string loginID, string userName, string password, ref object sessionID, ref object error, ref object outcome)
		{
			sessionID = error = "";
			Session s = find(logins, loginID);
			XElement user = s == null ? null : s.Organisation.Elements("User").FirstOrDefault(u => (string)u.Attribute("Name") == userName);
			if (s == null) { outcome = 4; error = "Invalid login id"; return 0; }
			if (user == null || (string)user.Attribute("Password") != password) { outcome = 3; error = "Invalid user name or password"; return 0; }
			if ((string)user.Attribute("Expired") == "1") { outcome = 2; error = "Login expired"; return 0; }
			sessionID = newId(sessions, s);
			outcome = 1;
			return 1;
		}

		/// <summary>The term is comma-separated parts; every part must match a patient: digits with '*'
		/// (any digits) match the whole id or home telephone (its digits), other words match within
		/// the names, town or id, ignoring case. The list is in the MatchedList shape (LV without
		/// the namespace).</summary>
		public int GetMatchedPatient(string sessionID, string matchTerm, ref object matchedList, ref object error, ref object outcome)
		{
			matchedList = error = "";
			Session s = find(sessions, sessionID);
			if (s == null) { outcome = 2; error = "Access denied"; return 0; }
			string[] parts = (matchTerm ?? "").Split(',').Select(p => p.Trim()).Where(p => p != "").ToArray();
			List<XElement> found = s.Organisation.Elements("Patient").Where(p => parts.Length > 0 && parts.All(t => matches(p, t))).ToList();
			if (found.Count == 0) { outcome = 3; return 1; }
			XNamespace x = s.AppType == 0 ? XNamespace.None : ns;
			matchedList = new XElement(x + "PatientMatches", new XElement(x + "PatientList", found.Select(p => new XElement(x + "Patient",
				new XElement(x + "DBID", (string)p.Attribute("DBID")),
				p.Elements().Where(e => e.Name != "Town").Select(e => new XElement(x + e.Name.LocalName, e.Value)),
				new XElement(x + "Address", new XElement(x + "Town", (string)p.Element("Town"))))))).ToString();
			outcome = 1;
			return 1;
		}

		private static bool matches(XElement patient, string term)
		{
			string id = (string)patient.Attribute("DBID");
			if (Regex.IsMatch(term, @"^[0-9*]+$"))
			{
				Regex rx = new Regex("^" + Regex.Escape(term).Replace(@"\*", "[0-9]*") + "$");
				return rx.IsMatch(id) || rx.IsMatch(Regex.Replace((string)patient.Element("HomeTelephone") ?? "", "[^0-9]", ""));
			}
			string text = id + " " + (string)patient.Element("FirstNames") + " " + (string)patient.Element("FamilyName") + " " + (string)patient.Element("Town");
			return text.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0;
		}

		/// <summary>Opens the patient in the client: written to the log.</summary>
		public int SwapPatient(string sessionID, string patientId, ref object error, ref object outcome)
		{
			error = "";
			Session s = find(sessions, sessionID);
			XElement patient = s == null ? null : s.Organisation.Elements("Patient").FirstOrDefault(p => (string)p.Attribute("DBID") == patientId);
			if (s == null) { outcome = -1; error = "Not logged on"; return 0; }
			if (patient == null) { outcome = -1; error = "No patient " + patientId; return 0; }
			string log = Environment.GetEnvironmentVariable("CRMINTEROP_LOG") ?? Path.Combine(Path.GetTempPath(), "CRMInterop.log");
			File.AppendAllText(log, "EMIS SwapPatient " + patientId + " " + (string)patient.Element("FirstNames") + " " + (string)patient.Element("FamilyName") + Environment.NewLine);
			outcome = 1;
			return 1;
		}
	}

	/// <summary>EMIS LV and PCS: LV's outs begin with the session id, PCS's end with it.</summary>
	[ProgId("EM_PACC.PatientAccess")]
	public class PatientAccess : PatientAccessBase
	{
		public int InitializeWithID(int appType, string address, string uci, string volumeGroup, string databaseName, string supplierId,
			ref object o6, ref object o7, ref object o8, ref object o9, ref object o10, ref object o11, ref object o12)
		{
			string sessionId, productName, version, loginId, error;
			int vcdb, outcome;
			int ret = initialize(appType, address, uci, volumeGroup, databaseName, supplierId, out sessionId, out vcdb, out productName, out version, out loginId, out error, out outcome);
			if (appType == 0) { o6 = sessionId; o7 = vcdb; o8 = productName; o9 = version; o10 = loginId; o11 = error; o12 = outcome; }
			else { o6 = vcdb; o7 = productName; o8 = version; o9 = loginId; o10 = error; o11 = outcome; o12 = sessionId; }
			return ret;
		}
	}

	[ProgId("EM_PACC.PatientAccessEMISWebV3_2")]
	public class PatientAccessEMISWebV3_2 : PatientAccessBase
	{
		public int InitializeWithID(int appType, string address, string uci, string volumeGroup, string organisationId, string supplierId,
			ref object vcdb, ref object productName, ref object version, ref object loginId, ref object error, ref object outcome, ref object sessionId)
		{
			string s, p, v, l, e;
			int c, o;
			int ret = initialize(appType, address, uci, volumeGroup, organisationId, supplierId, out s, out c, out p, out v, out l, out e, out o);
			vcdb = c; productName = p; version = v; loginId = l; error = e; outcome = o; sessionId = s;
			return ret;
		}
	}
}
