// Stand-in for the programming interface of the SIMS school information system (outside code, not the
// vendor's): only what the Galrelin SIMS add-in (004_GalrelinBase/SIMS) calls. A session logs in to a
// school of its data file with a user and password on a server that must be this machine; it finds
// agencies and people by number, name and town, reads one by its id and lists an entity for the cache.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace SIMSApi
{
	/// <summary>An agency or a person: its fields are the attributes of its element in the data file.</summary>
	public class Record
	{
		private readonly XElement e;
		internal Record(XElement e) { this.e = e; }

		public string this[string field] { get { return (string)e.Attribute(field) ?? ""; } }
		public string Id { get { return this["Id"]; } }
		public string Entity { get { return e.Parent.Name.LocalName; } }
		public string Name { get { return this["Name"] != "" ? this["Name"] : (this["Forename"] + " " + this["Surname"]).Trim(); } }
		public string[] Phones { get { return new[] { "Phone", "Mobile", "Fax" }.Select(f => this[f]).Where(p => p != "").ToArray(); } }
	}

	public class Session
	{
		private readonly XElement data;
		public string School { get; private set; }

		private Session(XElement data, string school) { this.data = data; School = school; }

		public static string DataFile
		{
			get { return Environment.GetEnvironmentVariable("SIMSAPI_DATA") ?? Path.Combine(Path.GetDirectoryName(typeof(Session).Assembly.Location), "SIMSApi.xml"); }
		}

		/// <summary>Opens the school for the user; fails on another server than this machine, an unknown school or a wrong password.</summary>
		public static Session Login(string server, string school, string user, string password)
		{
			IPAddress address;
			if (!(string.Equals(server, "localhost", StringComparison.OrdinalIgnoreCase) || (IPAddress.TryParse(server ?? "", out address) && IPAddress.IsLoopback(address))))
				throw new InvalidOperationException("SIMS server '" + server + "' is not reachable");
			XElement root = XElement.Load(DataFile);
			XElement s = root.Elements("School").FirstOrDefault(x => string.Equals((string)x.Attribute("Name"), school, StringComparison.OrdinalIgnoreCase));
			if (s == null) throw new ArgumentException("No school '" + school + "' on the SIMS server");
			if (!s.Elements("User").Any(u => string.Equals((string)u.Attribute("Name"), user, StringComparison.OrdinalIgnoreCase) && (string)u.Attribute("Password") == password))
				throw new UnauthorizedAccessException("SIMS login failed for '" + user + "'");
			return new Session(root, (string)s.Attribute("Name"));
		}

		private static string Digits(string s) { return new string((s ?? "").Where(char.IsDigit).ToArray()); }

		/// <summary>The entity's records (Agencies or People).</summary>
		public Record[] List(string entity)
		{
			XElement list = data.Element(entity);
			return list == null ? new Record[0] : list.Elements("Record").Select(x => new Record(x)).ToArray();
		}

		/// <summary>Up to max records of the entity: a number of theirs holds the digits, the name holds name, the town holds town (empty: any).</summary>
		public Record[] Find(string entity, string digits, string name, string town, int max)
		{
			digits = Digits(digits);
			return List(entity).Where(r =>
				(digits == "" || r.Phones.Any(p => Digits(p).Contains(digits))) &&
				(string.IsNullOrEmpty(name) || r.Name.IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0) &&
				(string.IsNullOrEmpty(town) || r["Town"].IndexOf(town, StringComparison.OrdinalIgnoreCase) >= 0)).Take(max).ToArray();
		}

		/// <summary>The record with the id, or null.</summary>
		public Record Get(string id)
		{
			return data.Elements().SelectMany(l => l.Elements("Record")).Where(x => (string)x.Attribute("Id") == id).Select(x => new Record(x)).FirstOrDefault();
		}
	}
}
