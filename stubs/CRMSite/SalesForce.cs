// Stands in for Salesforce's partner SOAP API 26.0 (document/literal), for addinMeldeRo's SalesForce
// add-in: login (user and password of the <SalesForce> element; else the INVALID_LOGIN fault), then,
// with the session it gave in the SessionHeader (else INVALID_SESSION_ID): describeSObjects,
// describeSObject, query (SOQL: SELECT f, .. FROM T [WHERE (f LIKE '..' OR f = '..') AND ..] [LIMIT n]),
// queryMore (200 records a batch), search (SOSL: FIND {a OR b} IN PHONE FIELDS RETURNING T(f, ..), .. LIMIT n),
// retrieve, logout. Records answer in the partner shape: sf:type, sf:Id, then the fields asked, in order.
// GET /salesforce/<Id> is the record's page (urlDetail).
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
		static readonly XNamespace sfP = "urn:partner.soap.sforce.com", sfO = "urn:sobject.partner.soap.sforce.com";
		static HashSet<string> sfSessions = new HashSet<string>();
		static Dictionary<string, List<XElement>> sfBatches = new Dictionary<string, List<XElement>>();

		static void SalesForce(HttpListenerContext c, string[] seg)
		{
			XElement crm = data.Element("SalesForce");
			if (c.Request.HttpMethod == "GET")
			{
				XElement rec = crm.Elements().FirstOrDefault(e => (string)e.Attribute("Id") == seg.Last());
				if (rec == null) Answer(c, 404, "text/plain", "not found");
				else Answer(c, 200, "text/html", "<html><body><h1>" + System.Security.SecurityElement.Escape((string)rec.Attribute("Name")) + "</h1></body></html>");
				return;
			}
			XElement env = XElement.Load(c.Request.InputStream);
			XElement call = env.Element(Soap + "Body").Elements().First();
			string op = call.Name.LocalName, site = "http://" + c.Request.Url.Authority + "/salesforce";
			Func<string, string> arg = n => (string)call.Element(sfP + n);
			lock (log) log.Add("salesforce " + op + " " + (arg("queryString") ?? arg("searchString") ?? arg("queryLocator") ?? ""));
			if (op == "login")
			{
				if (arg("username") != (string)crm.Attribute("user") || arg("password") != (string)crm.Attribute("password"))
				{
					SfFault(c, "INVALID_LOGIN", "Invalid username, password, security token; or user locked out.");
					return;
				}
				string id = "00D000000000001!" + Guid.NewGuid().ToString("N");
				sfSessions.Add(id);
				SfReply(c, op, new XElement(sfP + "result", new XElement(sfP + "passwordExpired", "false"),
					new XElement(sfP + "serverUrl", site + "/services/Soap/u/26.0/00D000000000001"), new XElement(sfP + "sessionId", id)));
				return;
			}
			XElement header = env.Elements(Soap + "Header").Elements(sfP + "SessionHeader").Elements(sfP + "sessionId").FirstOrDefault();
			if (header == null || !sfSessions.Contains(header.Value))
			{
				SfFault(c, "INVALID_SESSION_ID", "Invalid Session ID found in SessionHeader: Illegal Session");
				return;
			}
			Match m;
			switch (op)
			{
				case "logout":
					sfSessions.Remove(header.Value);
					SfReply(c, op);
					break;
				case "describeSObjects":
				case "describeSObject":
					SfReply(c, op, call.Elements(sfP + "sObjectType").Select(t =>
					{
						List<string> fields = crm.Elements(t.Value).Attributes().Select(a => a.Name.LocalName).Distinct().ToList();
						return new XElement(sfP + "result",
							fields.Select(f => new XElement(sfP + "fields", new XElement(sfP + "filterable", f != "Description" ? "true" : "false"), new XElement(sfP + "name", f))),
							new XElement(sfP + "name", t.Value), new XElement(sfP + "queryable", "true"), new XElement(sfP + "retrieveable", "true"),
							new XElement(sfP + "searchable", "true"), new XElement(sfP + "urlDetail", site + "/{ID}"), new XElement(sfP + "urlNew", site + "/new?type=" + t.Value));
					}));
					break;
				case "query":
					m = Regex.Match(arg("queryString"), @"^SELECT\s+(.*?)\s+FROM\s+(\w+)(?:\s+WHERE\s+(.*?))?(?:\s+LIMIT\s+(\d+))?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
					if (!m.Success) { SfFault(c, "MALFORMED_QUERY", "unexpected token"); return; }
					string[] select = SfList(m.Groups[1].Value);
					int i = 0;
					List<string> tokens = Regex.Matches(m.Groups[3].Value, @"\(|\)|'(?:\\.|[^'\\])*'|=|[\w.%]+").Cast<Match>().Select(t => t.Value).ToList();
					Func<XElement, bool> where = tokens.Count == 0 ? (e => true) : SfOr(crm, tokens, ref i);
					IEnumerable<XElement> found = crm.Elements(m.Groups[2].Value).Where(where);
					if (m.Groups[4].Success) found = found.Take(int.Parse(m.Groups[4].Value));
					SfBatch(c, op, found.Select(e => SfRecord(crm, "records", e, select)).ToList());
					break;
				case "queryMore":
					if (!sfBatches.ContainsKey(arg("queryLocator"))) { SfFault(c, "INVALID_QUERY_LOCATOR", "invalid query locator"); return; }
					List<XElement> rest = sfBatches[arg("queryLocator")];
					sfBatches.Remove(arg("queryLocator"));
					SfBatch(c, op, rest);
					break;
				case "search":
					m = Regex.Match(arg("searchString"), @"^FIND\s*\{(.*?)\}\s*IN\s+PHONE\s+FIELDS\s+RETURNING\s+(.*?)(?:\s+LIMIT\s+(\d+))?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
					if (!m.Success) { SfFault(c, "MALFORMED_SEARCH", "unexpected token"); return; }
					List<Regex> terms = Regex.Split(m.Groups[1].Value, @"\s+OR\s+").Select(t => new Regex("^" + Regex.Replace(t, @"[^0-9*]", "").Replace("*", @"\d*") + "$")).ToList();
					IEnumerable<XElement> hits = Regex.Matches(m.Groups[2].Value, @"(\w+)\(([^)]*)\)").Cast<Match>().SelectMany(r =>
						crm.Elements(r.Groups[1].Value).Where(e => e.Attributes().Any(a => (a.Name.LocalName.EndsWith("Phone") || a.Name.LocalName == "Fax") && a.Value != "" && terms.Any(t => t.IsMatch(Digits(a.Value)))))
							.Select(e => new XElement(sfP + "searchRecords", SfRecord(crm, "record", e, SfList(r.Groups[2].Value)))));
					if (m.Groups[3].Success) hits = hits.Take(int.Parse(m.Groups[3].Value));
					SfReply(c, op, new XElement(sfP + "result", hits));
					break;
				case "retrieve":
					string[] fieldList = SfList(arg("fieldList"));
					SfReply(c, op, call.Elements(sfP + "ids").Select(id => crm.Elements(arg("sObjectType")).FirstOrDefault(e => (string)e.Attribute("Id") == id.Value))
						.Select(e => e == null ? new XElement(sfP + "result", new XAttribute(Xsi + "nil", "true")) : SfRecord(crm, "result", e, fieldList)));
					break;
				default:
					SfFault(c, "UNKNOWN_EXCEPTION", "No operation available for request " + op);
					break;
			}
		}

		static string[] SfList(string fields) { return fields.Split(',').Select(f => f.Trim()).Where(f => f != "").ToArray(); }

		/// <summary>A field's value; "Account.Name" follows the record's AccountId.</summary>
		static string SfValue(XElement crm, XElement rec, string field)
		{
			if (field.StartsWith(rec.Name.LocalName + ".")) field = field.Substring(rec.Name.LocalName.Length + 1);
			int dot = field.IndexOf('.');
			if (dot < 0) return (string)rec.Attribute(field) ?? "";
			XElement to = crm.Elements(field.Substring(0, dot)).FirstOrDefault(e => (string)e.Attribute("Id") == (string)rec.Attribute(field.Substring(0, dot) + "Id"));
			return to == null ? "" : SfValue(crm, to, field.Substring(dot + 1));
		}

		static XElement SfRecord(XElement crm, string tag, XElement rec, IEnumerable<string> fields)
		{
			return new XElement(sfP + tag, new XAttribute(Xsi + "type", "sf:sObject"),
				new XElement(sfO + "type", rec.Name.LocalName), new XElement(sfO + "Id", (string)rec.Attribute("Id")), fields.Select(f => SfField(crm, rec, f)));
		}

		static XElement SfField(XElement crm, XElement rec, string field)
		{
			if (field.StartsWith(rec.Name.LocalName + ".")) field = field.Substring(rec.Name.LocalName.Length + 1);
			int dot = field.IndexOf('.');
			if (dot < 0)
			{
				string v = (string)rec.Attribute(field) ?? "";
				return v == "" ? new XElement(sfO + field, new XAttribute(Xsi + "nil", "true")) : new XElement(sfO + field, v);
			}
			string rel = field.Substring(0, dot);
			XElement to = crm.Elements(rel).FirstOrDefault(e => (string)e.Attribute("Id") == (string)rec.Attribute(rel + "Id"));
			if (to == null) return new XElement(sfO + rel, new XAttribute(Xsi + "nil", "true"));
			return new XElement(sfO + rel, new XAttribute(Xsi + "type", "sf:sObject"), new XElement(sfO + "type", rel),
				new XElement(sfO + "Id", new XAttribute(Xsi + "nil", "true")), SfField(crm, to, field.Substring(dot + 1)));
		}

		// WHERE: or-terms of and-terms of (..) or field LIKE|= 'value'
		static Func<XElement, bool> SfOr(XElement crm, List<string> t, ref int i)
		{
			Func<XElement, bool> f = SfAnd(crm, t, ref i);
			while (i < t.Count && t[i].ToUpper() == "OR") { i++; var a = f; var b = SfAnd(crm, t, ref i); f = e => a(e) || b(e); }
			return f;
		}

		static Func<XElement, bool> SfAnd(XElement crm, List<string> t, ref int i)
		{
			Func<XElement, bool> f = SfTerm(crm, t, ref i);
			while (i < t.Count && t[i].ToUpper() == "AND") { i++; var a = f; var b = SfTerm(crm, t, ref i); f = e => a(e) && b(e); }
			return f;
		}

		static Func<XElement, bool> SfTerm(XElement crm, List<string> t, ref int i)
		{
			if (t[i] == "(") { i++; var f = SfOr(crm, t, ref i); i++; return f; }
			string field = t[i], op = t[i + 1].ToUpper(), v = Regex.Replace(t[i + 2].Substring(1, t[i + 2].Length - 2), @"\\(.)", "$1");
			i += 3;
			if (op == "=") return e => string.Equals(SfValue(crm, e, field), v, StringComparison.OrdinalIgnoreCase);
			Regex like = new Regex("^" + Regex.Escape(v).Replace("%", ".*").Replace("_", ".") + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
			return e => like.IsMatch(SfValue(crm, e, field));
		}

		/// <summary>A query's answer, 200 records a batch; the rest under a queryLocator for queryMore.</summary>
		static void SfBatch(HttpListenerContext c, string op, List<XElement> records)
		{
			string locator = null;
			if (records.Count > 200)
			{
				locator = "01g000000000001-" + Guid.NewGuid().ToString("N");
				sfBatches[locator] = records.Skip(200).ToList();
			}
			SfReply(c, op, new XElement(sfP + "result", new XElement(sfP + "done", locator == null ? "true" : "false"),
				locator == null ? new XElement(sfP + "queryLocator", new XAttribute(Xsi + "nil", "true")) : new XElement(sfP + "queryLocator", locator),
				records.Take(200), new XElement(sfP + "size", records.Count)));
		}

		static void SfReply(HttpListenerContext c, string op, params object[] content)
		{
			XElement env = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soapenv", Soap), new XAttribute("xmlns", sfP),
				new XAttribute(XNamespace.Xmlns + "sf", sfO), new XAttribute(XNamespace.Xmlns + "xsi", Xsi),
				new XElement(Soap + "Body", new XElement(sfP + (op + "Response"), content)));
			Answer(c, 200, "text/xml; charset=utf-8", "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + env.ToString(SaveOptions.DisableFormatting));
		}

		static void SfFault(HttpListenerContext c, string code, string text)
		{
			XElement env = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soapenv", Soap),
				new XElement(Soap + "Body", new XElement(Soap + "Fault",
					new XElement("faultcode", new XAttribute(XNamespace.Xmlns + "sf", "urn:fault.partner.soap.sforce.com"), "sf:" + code),
					new XElement("faultstring", code + ": " + text))));
			Answer(c, 500, "text/xml; charset=utf-8", "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + env.ToString(SaveOptions.DisableFormatting));
		}
	}
}
