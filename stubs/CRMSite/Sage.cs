// Sage CRM's web service (SOAP, document/literal) for addinMeldeRo's Sage add-in, answered from the
// <Sage> records of data.xml: /sage/{install}/eware.dll/WebServices/SOAP. Each <install> has its
// version (before 7.1 a phone row names its company and person; from 7.1 on a PhoneLink row does).
// logon checks user and password and opens a session (SessionHeader); query/next, queryrecord/
// nextqueryrecord page 5 records at a time with "more"; queryidnodate, queryentity (xsi:type),
// getversionstring, logoff. Where clauses: (..) AND (.. OR ..) of "COALESCE(f,'')+.. LIKE 'p'",
// "f LIKE 'p'" and "f = n". /sage/{install}/eware.dll/Do?SID=&Key1|Key2|Key44= shows a record.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace CRMSite
{
	static partial class Program
	{
		const int SagePage = 5;
		static readonly XNamespace SageNs = "http://tempuri.org/";
		class SageSession { public Queue<XElement> Query = new Queue<XElement>(), Record = new Queue<XElement>(); }
		static Dictionary<string, SageSession> sageSessions = new Dictionary<string, SageSession>();

		static void Sage(HttpListenerContext c, string[] seg)
		{
			XElement crm = data.Element("Sage");
			XElement install = crm.Elements("install").FirstOrDefault(i => (string)i.Attribute("name") == seg[1]);
			if (install == null || seg.Length < 4) { Answer(c, 404, "text/plain", "not found"); return; }
			bool v71 = new Version(Regex.Match((string)install.Attribute("version"), @"^\d+\.\d+").Value) >= new Version(7, 1);
			if (seg[3] == "Do") { SageShow(c, crm); return; }
			XElement env = XElement.Load(c.Request.InputStream);
			XElement call = env.Element(Soap + "Body").Elements().First();
			Func<string, string> arg = n => (string)call.Elements().FirstOrDefault(e => e.Name.LocalName == n) ?? "";
			string op = call.Name.LocalName, sid = (string)env.Descendants().FirstOrDefault(e => e.Name.LocalName == "sessionId") ?? "";
			lock (log) log.Add("  sage " + op + " " + string.Join(" | ", call.Elements().Select(e => e.Value)));
			Action<object> ok = r => Answer(c, 200, "text/xml; charset=utf-8", new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XAttribute(XNamespace.Xmlns + "xsi", Xsi),
				new XElement(Soap + "Body", new XElement(SageNs + (op + "Response"), op == "logoff" ? null : new XElement(SageNs + "result", r)))).ToString(SaveOptions.DisableFormatting));
			Action<string> fault = text => Answer(c, 500, "text/xml; charset=utf-8", new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap),
				new XElement(Soap + "Body", new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", text)))).ToString(SaveOptions.DisableFormatting));
			if (op == "logon")
			{
				if (arg("username") != (string)crm.Attribute("user") || arg("password") != (string)crm.Attribute("password")) { fault("Logon failed: invalid user name or password"); return; }
				sid = new Random().Next(100000000, 999999999).ToString();
				sageSessions[sid] = new SageSession();
				ok(new XElement(SageNs + "sessionid", sid));
				return;
			}
			SageSession s;
			if (!sageSessions.TryGetValue(sid, out s)) { fault("Invalid session id"); return; }
			Func<Queue<XElement>, IEnumerable<XElement>> page = q => { var l = new List<XElement>(); while (q.Count > 0 && l.Count < SagePage) l.Add(q.Dequeue()); return l; };
			Func<XElement, string, XElement> ewarebase = (r, kind) => new XElement(SageNs + "records", new XAttribute(Xsi + "type", kind), r.Elements().Select(f => f.HasElements
				? new XElement(SageNs + f.Name.LocalName, f.Elements().Select(i => new XElement(SageNs + "records", new XAttribute(Xsi + "type", i.Name.LocalName), i.Elements().Select(x => new XElement(SageNs + x.Name.LocalName, x.Value)))))
				: new XElement(SageNs + f.Name.LocalName, f.Value)));
			string entity = arg("entityname").ToLower();
			try
			{
				switch (op)
				{
					case "logoff": sageSessions.Remove(sid); ok(null); break;
					case "getversionstring": ok(new XElement(SageNs + "versionstring", (string)install.Attribute("version"))); break;
					case "queryentity":
						XElement rec = SageRows(crm, entity, v71).FirstOrDefault(r => SageField(r, "x_" + entity + "id", v71) == arg("entityid"));
						ok(rec == null ? null : ewarebase(rec, entity));
						break;
					case "queryidnodate":
						ok(SageWhere(crm, entity, arg("queryString"), v71).Select(r => new XElement(SageNs + "records", new XElement(SageNs + "id", SageField(r, "x_" + entity + "id", v71)))));
						break;
					case "query":
						s.Query = new Queue<XElement>(SageWhere(crm, entity, arg("queryString"), v71).Select(r => ewarebase(r, entity)));
						goto case "next";
					case "next":
						ok(new object[] { page(s.Query), new XElement(SageNs + "more", s.Query.Count > 0 ? "true" : "false") });
						break;
					case "queryrecord":
						string[] fields = arg("fieldlist").Trim() == "*" ? (entity == "phone" ? new[] { "phon_phoneid", "phon_countrycode", "phon_areacode", "phon_number", "phon_type" } : new string[0])
							: arg("fieldlist").Split(',').Select(f => f.Trim()).ToArray();
						// from 7.1 on a phone row no longer names its company or person
						if (v71 && entity == "phone" && fields.Any(f => f.ToLower() == "phon_companyid" || f.ToLower() == "phon_personid")) { fault("Invalid column name in field list: " + arg("fieldlist")); return; }
						s.Record = new Queue<XElement>(SageWhere(crm, entity, arg("queryString"), v71).Select(r => new XElement(SageNs + "records",
							fields.Select(f => new XElement(SageNs + "records", new XElement(SageNs + "value", SageField(r, f, v71)))))));
						goto case "nextqueryrecord";
					case "nextqueryrecord":
						ok(new object[] { page(s.Record), new XElement(SageNs + "more", s.Record.Count > 0 ? "true" : "false") });
						break;
					default: fault("Unknown operation " + op); break;
				}
			}
			catch (FormatException ex) { fault(ex.Message); }
		}

		/// <summary>The rows of an entity ("table"): company, person, lead; phone (each company's and
		/// person's phones); phonelink (from 7.1 on: a phone's entity, 5 company / 13 person, and record).</summary>
		static IEnumerable<XElement> SageRows(XElement crm, string entity, bool v71)
		{
			switch (entity)
			{
				case "phone": return crm.Elements().Elements("phone").Elements("phone");
				case "phonelink": return v71 ? crm.Elements().Elements("phone").Elements("phone").Select(p => new XElement("phonelink", new XElement("phoneid", V(p, "phoneid")),
					new XElement("entityid", p.Parent.Parent.Name == "company" ? "5" : "13"), new XElement("recordid", V(p.Parent.Parent, p.Parent.Parent.Name + "id")))) : new XElement[0];
				default: return crm.Elements(entity);
			}
		}

		/// <summary>A column (prefix_name) of a row; a phone row before 7.1 also names its company or person.</summary>
		static string SageField(XElement row, string column, bool v71)
		{
			string f = column.Substring(column.IndexOf('_') + 1).ToLower();
			if (row.Name == "phone" && (f == "companyid" || f == "personid"))
				return row.Parent.Parent.Name + "id" == f ? V(row.Parent.Parent, f) : "";
			return V(row, f);
		}

		/// <summary>The rows a where clause picks: groups joined by AND, each of terms joined by OR.</summary>
		static IEnumerable<XElement> SageWhere(XElement crm, string entity, string where, bool v71)
		{
			if (where.Trim() == "") return SageRows(crm, entity, v71);
			var groups = Regex.Split(where, @"\s+AND\s+").Select(g => Regex.Split(g, @"\s+OR\s+").Select(t =>
			{
				Match like = Regex.Match(t, @"^(.*?)\s+LIKE\s+N?'((?:[^']|'')*)'");
				Match eq = Regex.Match(t, @"^[\s(]*(\w+)\s*=\s*'?([^')]*)'?");
				if (!like.Success && !eq.Success) throw new FormatException("Incorrect syntax near " + t);
				string[] cols = like.Success ? Regex.Matches(like.Groups[1].Value, @"COALESCE\((\w+)").Cast<Match>().Select(m => m.Groups[1].Value).DefaultIfEmpty(Regex.Match(like.Groups[1].Value, @"\w+").Value).ToArray() : new[] { eq.Groups[1].Value };
				Regex rx = new Regex("^" + (like.Success ? Regex.Escape(like.Groups[2].Value.Replace("''", "'")).Replace("%", ".*").Replace("_", ".") : Regex.Escape(eq.Groups[2].Value.Trim())) + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
				return (Func<XElement, bool>)(r => rx.IsMatch(string.Concat(cols.Select(col => SageField(r, col, v71)))));
			}).ToList()).ToList();
			return SageRows(crm, entity, v71).Where(r => groups.All(g => g.Any(t => t(r)))).ToList();
		}

		/// <summary>The CRM's page of a record (Do?SID=..&Key1 company | Key2 person | Key44 lead) for a live session.</summary>
		static void SageShow(HttpListenerContext c, XElement crm)
		{
			var q = c.Request.QueryString;
			if (!sageSessions.ContainsKey(q["SID"] ?? "")) { Answer(c, 200, "text/html", "<html><body>Sage CRM: log on</body></html>"); return; }
			XElement rec = q["Key1"] != null ? crm.Elements("company").FirstOrDefault(r => V(r, "companyid") == q["Key1"])
				: q["Key2"] != null ? crm.Elements("person").FirstOrDefault(r => V(r, "personid") == q["Key2"])
				: crm.Elements("lead").FirstOrDefault(r => V(r, "leadid") == q["Key44"]);
			if (rec == null) { Answer(c, 404, "text/html", "<html><body>no such record</body></html>"); return; }
			Answer(c, 200, "text/html", "<html><body><h1>" + System.Security.SecurityElement.Escape(V(rec, "name") + V(rec, "firstname") + " " + V(rec, "lastname") + V(rec, "personlastname")) + "</h1></body></html>");
		}
	}
}
