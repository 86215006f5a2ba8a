using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using UCClient;

namespace Galrelin.SIMS
{
	/// <summary>The SIMS add-in behind addinCRM's SIMS, published by Galrelin.exe: it logs in to the school
	/// with the settings it is given (Server, School, User, SIMSPassword) and searches, reads and caches
	/// the entities checked under entities (Agencies, People; both when none is).</summary>
	public class Addin : Galrelin.Base.Addin
	{
		private dbPacket m_config;
		private SIMSApi.Session session;
		private Queue<SIMSApi.Record> cache;

		public override void initialize(dbPacket config)
		{
			m_config = config;
			session = null;
		}

		public override void load()
		{
			session = SIMSApi.Session.Login(m_config.get_Value("Server", "").ToString(), m_config.get_Value("School", "").ToString(),
				m_config.get_Value("User", "").ToString(), m_config.get_Value("SIMSPassword", "").ToString());
		}

		protected override void unload()
		{
			session = null;
			cache = null;
		}

		private string[] entities()
		{
			string[] names = m_config.get_SubPacket("entities", false).SubPackets.Cast<dbPacket>().Select(p => p.Name).ToArray();
			return names.Length == 0 ? getListForConfig(null) : names;
		}

		public override dbResult find(dbPacket vars)
		{
			int max = Math.Min(int.Parse(vars.get_Value("MaxRows", 1).ToString()), 200);
			string tel = new string(vars.get_Value("Telephone", "").ToString().Where(char.IsDigit).ToArray());
			if (tel.Length > 4 && tel.StartsWith("0")) tel = tel.Substring(1);
			dbPacket found = new dbPacket("Entities", "");
			foreach (string entity in entities())
				foreach (SIMSApi.Record r in session.Find(entity, tel, vars.get_Value("Who", "").ToString(), vars.get_Value("Where", "").ToString(), max - found.SubPackets.Count))
					found.Append(contact(r));
			if (found.SubPackets.Count == 0) return new dbResult("FAILURE", "DATAERROR", "No results");
			dbPacket results = new dbPacket("packet", "");
			results.Append(found);
			return new dbResult("SUCCESS", results);
		}

		public override dbPacket getContactData(string id)
		{
			SIMSApi.Record r = session.Get(id);
			return r == null ? null : contact(r);
		}

		public override void cacheStart()
		{
			cache = new Queue<SIMSApi.Record>(entities().SelectMany(e => session.List(e)));
		}

		public override dbResult cacheRecord()
		{
			if (cache == null || cache.Count == 0)
			{
				cache = null;
				return new dbResult("SUCCESS", new dbValues("Eof=1"));
			}
			return new dbResult("SUCCESS", contact(cache.Dequeue()));
		}

		public override void cacheStop()
		{
			cache = null;
		}

		public override dbResult doAction(string action, string id, dbPacket vars)
		{
			return new dbResult("FAILURE", "NOTAVAILABLE", action);
		}

		public override Image getPicture(string type, string state)
		{
			return null;
		}

		/// <summary>Logs in with the settings given: "OK", or why not.</summary>
		public override string test(dbPacket vars)
		{
			initialize(vars);
			try { load(); return "OK"; }
			catch (Exception ex) { return ex.Message; }
		}

		public override string[] getListForConfig(dbPacket vars)
		{
			return new[] { "Agencies", "People" };
		}

		private static dbPacket contact(SIMSApi.Record r)
		{
			dbPacket c = new dbPacket("contact");
			c.set_Value("Id", null, r.Id);
			if (r.Entity == "Agencies")
			{
				c.set_Value("ContactType", null, "Company");
				c.set_Value("CompanyName", null, r.Name);
			}
			else
			{
				c.set_Value("ContactType", null, "Contact");
				c.set_Value("ContactName", null, r.Name);
				c.set_Value("Title", null, r["Role"]);
			}
			dbPacket tel = c.get_SubPacket("Telephone", true);
			if (r["Phone"] != "") tel.set_Value("Business", null, r["Phone"]);
			if (r["Mobile"] != "") tel.set_Value("Mobile", null, r["Mobile"]);
			if (r["Fax"] != "") tel.set_Value("Fax", null, r["Fax"]);
			c.set_Value("Email", null, r["Email"]);
			dbPacket address = c.get_SubPacket("Address", true).get_SubPacket("Business", true);
			address.set_Value("Street", null, r["Street"]);
			address.set_Value("Town", null, r["Town"]);
			address.set_Value("PostalCode", null, r["Postcode"]);
			return c;
		}
	}
}
