// A stand-in for the web CRMs addinMeldeRo's add-ins read: one HTTP server on 127.0.0.1 that answers
// each add-in's requests from its own records (data.xml, each CRM's records in that CRM's own shape),
// filtered by the request, with that CRM's authentication:
//   /batchbook/service/{people|companies}.xml?limit&offset | ?custom_42|title|name|custom_63|custom_46=v,
//      /service/records/N.xml; Basic token:x          (Batchbook REST XML)
//   /highrise/{people|companies}.xml[?n=], /{people|companies}/search.xml?criteria[..]=, /{people|companies}/N.xml,
//      /avatar/N.png; Basic token: after a 401 challenge (Highrise REST XML)
//   /zoho/crm/private/xml/{Module}/getRecords?fromIndex&toIndex | getSearchRecords?searchCondition=(F|contains|*v*); authtoken
//   /vtiger/webservice.php getchallenge, login (POST, md5(token+accesskey)), query (SELECT .. FROM m WHERE f LIKE '..' OR .. LIMIT a,n),
//      retrieve, logout  (compact JSON)
//   /openerp/xmlrpc/common login|logout, /openerp/xmlrpc/object execute(db, uid, pwd, model, search|read, ..)  (XML-RPC)
//   /xrm/{org}/XRMServices/2011/Organization.svc/web Execute(WhoAmI), RetrieveMultiple, Retrieve; Basic DOMAIN\user  (CRM 2011 SOAP, XRM.cs)
//   /sugar/soap.php login (md5), logout, get_entry_list (query, offset, max_results), get_entry  (SOAP RPC/encoded, Sugar.cs)
//   /sage/{install}/eware.dll/WebServices/SOAP logon, query/next, queryrecord/nextqueryrecord, queryidnodate, queryentity, ..  (SOAP; Sage.cs)
//   /salesforce/services/Soap/u/26.0[/org] login, describeSObject(s), query, queryMore, search, retrieve, logout (SOAP, SalesForce.cs)
//   /MSCRMServices/2006/CrmService.asmx, /MSCRMServices/2007/{AD|SPLA/}CrmDiscoveryService.asmx|CrmService.asmx  (Dynamics CRM 3/4 SOAP, MSCRM.cs)
// Records with copies="n" stand for n records, "{n}" in their text replaced by 1..n.
//   mono CRMSite.exe --port 21184 [--data data.xml] [--quiet]      GET /log lists the paths asked so far.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml.Linq;

namespace CRMSite
{
	static partial class Program
	{
		const string Png = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg==";
		static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/", Xsi = "http://www.w3.org/2001/XMLSchema-instance";
		static XElement data;
		static List<string> log = new List<string>();
		static string challenge = "", session = "";

		static int Main(string[] args)
		{
			int port = 21184;
			string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml");
			bool quiet = false;
			for (int i = 0; i < args.Length; i++)
			{
				if (args[i] == "--port") port = int.Parse(args[++i]);
				else if (args[i] == "--data") file = args[++i];
				else if (args[i] == "--quiet") quiet = true;
			}
			data = XElement.Parse(File.ReadAllText(file).Replace("127.0.0.1:PORT", "127.0.0.1:" + port));
			foreach (XElement e in data.Descendants().Where(x => x.Attribute("copies") != null).ToList())
			{
				for (int n = int.Parse((string)e.Attribute("copies")); n > 0; n--)
				{
					XElement copy = XElement.Parse(e.ToString().Replace("{n}", n.ToString()));
					copy.SetAttributeValue("copies", null);
					e.AddAfterSelf(copy);
				}
				e.Remove();
			}
			HttpListener listener = new HttpListener();
			listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
			listener.Start();
			if (!quiet) Console.WriteLine("CRMSite on 127.0.0.1:{0}", port);
			while (true)
			{
				HttpListenerContext c = listener.GetContext();
				try { Serve(c); }
				catch (Exception ex) { Answer(c, 500, "text/plain", ex.ToString()); }
			}
		}

		static void Answer(HttpListenerContext c, int status, string type, string body)
		{
			Answer(c, status, type, Encoding.UTF8.GetBytes(body));
		}

		static void Answer(HttpListenerContext c, int status, string type, byte[] body)
		{
			c.Response.KeepAlive = false;
			c.Response.StatusCode = status;
			c.Response.ContentType = type;
			c.Response.ContentLength64 = body.Length;
			c.Response.OutputStream.Write(body, 0, body.Length);
			c.Response.Close();
		}

		static string Digits(string s) { return new string((s ?? "").Where(char.IsDigit).ToArray()); }
		static bool Has(string text, string part) { return (text ?? "").IndexOf(part, StringComparison.OrdinalIgnoreCase) >= 0; }
		static string V(XElement e, string path) { XElement f = path.Split('/').Aggregate(e, (x, n) => x == null ? null : x.Element(n)); return f == null ? "" : f.Value; }
		static string Basic(HttpListenerContext c)
		{
			string h = c.Request.Headers["Authorization"] ?? "";
			return h.StartsWith("Basic ") ? Encoding.Default.GetString(Convert.FromBase64String(h.Substring(6))) : null;
		}

		static void Serve(HttpListenerContext c)
		{
			string path = c.Request.Url.AbsolutePath;
			string query = c.Request.Url.Query;
			lock (log) log.Add(path + query);
			string[] seg = path.Trim('/').Split('/');
			var q = HttpUtility.ParseQueryString(query.TrimStart('?'));
			if (path == "/log") { lock (log) Answer(c, 200, "text/plain", string.Join("\n", log)); return; }
			switch (seg[0])
			{
				case "batchbook": Batchbook(c, seg, q); break;
				case "highrise": Highrise(c, seg, q); break;
				case "zoho": Zoho(c, seg, q); break;
				case "vtiger": Vtiger(c, seg, q); break;
				case "openerp": OpenERP(c, seg); break;
				case "xrm": XRM(c, seg); break;
				case "sugar": Sugar(c); break;
				case "sage": Sage(c, seg); break;
				case "salesforce": SalesForce(c, seg); break;
				case "MSCRMServices": MSCRM(c, seg); break;
				case "image": Answer(c, 200, "image/png", Convert.FromBase64String(Png)); break;
				default: Answer(c, 404, "text/plain", "not found"); break;
			}
		}

		static void Batchbook(HttpListenerContext c, string[] seg, System.Collections.Specialized.NameValueCollection q)
		{
			XElement crm = data.Element("Batchbook");
			if (Basic(c) != (string)crm.Attribute("token") + ":x") { Answer(c, 401, "text/plain", "HTTP Basic: Access denied."); return; }
			if (seg.Length == 4 && seg[2] == "records")
			{
				XElement rec = crm.Elements().FirstOrDefault(e => V(e, "id") + ".xml" == seg[3]);
				if (rec == null) { Answer(c, 404, "text/plain", "not found"); return; }
				Answer(c, 200, "application/xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + new XElement("record", rec.Elements()));
				return;
			}
			string type = seg[2] == "people.xml" ? "person" : "company";
			IEnumerable<XElement> recs = crm.Elements(type);
			Func<XElement, string, IEnumerable<string>> loc = (e, f) => e.Elements("locations").Elements("location").Select(l => V(l, f));
			if (q["custom_42"] != null) recs = recs.Where(e => loc(e, "phone").Concat(loc(e, "cell")).Any(t => Digits(t).EndsWith(q["custom_42"])));
			if (q["title"] != null) recs = recs.Where(e => Has(V(e, "first_name") + " " + V(e, "last_name"), q["title"]));
			if (q["name"] != null) recs = recs.Where(e => Has(V(e, "name"), q["name"]));
			if (q["custom_63"] != null) recs = recs.Where(e => loc(e, "city").Any(t => Has(t, q["custom_63"])));
			if (q["custom_46"] != null) recs = recs.Where(e => Has(V(e, "notes"), q["custom_46"]));
			if (q["offset"] != null) recs = recs.Skip(int.Parse(q["offset"]));
			if (q["limit"] != null) recs = recs.Take(int.Parse(q["limit"]));
			Answer(c, 200, "application/xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + new XElement(type == "person" ? "people" : "companies", recs).ToString(SaveOptions.DisableFormatting));
		}

		static void Highrise(HttpListenerContext c, string[] seg, System.Collections.Specialized.NameValueCollection q)
		{
			XElement crm = data.Element("Highrise");
			if (Basic(c) != (string)crm.Attribute("token") + ":")
			{
				c.Response.AddHeader("WWW-Authenticate", "Basic realm=\"Highrise\"");
				Answer(c, 401, "text/plain", "HTTP Basic: Access denied.");
				return;
			}
			if (seg[1] == "avatar") { Answer(c, 200, "image/png", Convert.FromBase64String(Png)); return; }
			string plural = seg[1].Replace(".xml", ""), type = plural == "people" ? "person" : "company";
			IEnumerable<XElement> recs = crm.Elements(type);
			if (seg.Length == 3 && seg[2] != "search.xml")
			{
				XElement rec = recs.FirstOrDefault(e => V(e, "id") + ".xml" == seg[2]);
				if (rec == null) Answer(c, 404, "text/plain", "not found");
				else Answer(c, 200, "application/xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + rec.ToString(SaveOptions.DisableFormatting));
				return;
			}
			if (seg.Length == 3)
			{
				Func<string, string> crit = k => q["criteria[" + k + "]"];
				if (crit("phone") != null) recs = recs.Where(e => e.Descendants("number").Any(n => Digits(n.Value).Contains(crit("phone"))));
				if (crit("name") != null) recs = recs.Where(e => Has(V(e, "first-name") + " " + V(e, "last-name") + " " + V(e, "name"), crit("name")));
				if (crit("city") != null) recs = recs.Where(e => e.Descendants("city").Any(n => Has(n.Value, crit("city"))));
				if (crit("email") != null) recs = recs.Where(e => e.Descendants("address").Elements("address").Any(n => Has(n.Value, crit("email"))) || e.Descendants("email-address").Any(n => Has(V(n, "address"), crit("email"))));
			}
			else recs = recs.Skip(int.Parse(q["n"] ?? "0")).Take(25);
			Answer(c, 200, "application/xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + new XElement(plural, recs).ToString(SaveOptions.DisableFormatting));
		}

		static void Zoho(HttpListenerContext c, string[] seg, System.Collections.Specialized.NameValueCollection q)
		{
			XElement crm = data.Element("ZohoCRM");
			string module = seg[4];
			Func<XElement, string> answer = x => "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + x.ToString(SaveOptions.DisableFormatting);
			if (q["authtoken"] != (string)crm.Attribute("authtoken"))
			{
				Answer(c, 200, "text/xml", answer(new XElement("response", new XAttribute("uri", c.Request.Url.AbsolutePath), new XElement("error", new XElement("code", "4834"), new XElement("message", "Invalid Ticket Id")))));
				return;
			}
			List<XElement> rows = crm.Elements(module).Elements("row").ToList();
			if (seg[5] == "getRecords")
				rows = rows.Skip(int.Parse(q["fromIndex"]) - 1).Take(int.Parse(q["toIndex"]) - int.Parse(q["fromIndex"]) + 1).ToList();
			else
			{
				Match m = Regex.Match(q["searchCondition"] ?? "", @"^\((.*)\|contains\|(.*)\)$");
				Regex like = new Regex("^" + Regex.Escape(m.Groups[2].Value).Replace(@"\*", ".*") + "$", RegexOptions.IgnoreCase);
				string field = m.Groups[1].Value == "Lead Name" ? null : m.Groups[1].Value;
				rows = rows.Where(r => like.IsMatch(field == null ? (ZohoField(r, "First Name") + " " + ZohoField(r, "Last Name")) : ZohoField(r, field))).ToList();
			}
			for (int i = 0; i < rows.Count; i++) rows[i] = new XElement("row", new XAttribute("no", i + 1), rows[i].Elements());
			Answer(c, 200, "text/xml", answer(new XElement("response", new XAttribute("uri", c.Request.Url.AbsolutePath),
				rows.Count == 0 ? (object)new XElement("nodata", new XElement("code", "4422")) : new XElement("result", new XElement(module, rows)))));
		}

		static string ZohoField(XElement row, string field) { XElement f = row.Elements("FL").FirstOrDefault(e => (string)e.Attribute("val") == field); return f == null ? "" : f.Value; }

		static string Json(XElement rec) { return "{" + string.Join(",", rec.Attributes().Select(a => "\"" + a.Name.LocalName + "\":\"" + a.Value + "\"")) + "}"; }

		static void Vtiger(HttpListenerContext c, string[] seg, System.Collections.Specialized.NameValueCollection q)
		{
			XElement crm = data.Element("vtiger");
			if (c.Request.HttpMethod == "POST") q = HttpUtility.ParseQueryString(new StreamReader(c.Request.InputStream).ReadToEnd());
			Action<string> ok = r => Answer(c, 200, "application/json", "{\"success\":true,\"result\":" + r + "}");
			Action<string, string> fail = (code, text) => Answer(c, 200, "application/json", "{\"success\":false,\"error\":{\"code\":\"" + code + "\",\"message\":\"" + text + "\"}}");
			string op = q["operation"];
			if (op == "getchallenge")
			{
				challenge = Guid.NewGuid().ToString("N").Substring(0, 13);
				ok("{\"token\":\"" + challenge + "\",\"serverTime\":" + DateTime.Now.Ticks + ",\"expireTime\":" + DateTime.Now.AddMinutes(5).Ticks + "}");
				return;
			}
			if (op == "login")
			{
				string key = BitConverter.ToString(MD5.Create().ComputeHash(Encoding.ASCII.GetBytes(challenge + (string)crm.Attribute("accesskey")))).Replace("-", "").ToLower();
				if (q["username"] != (string)crm.Attribute("user") || q["accessKey"] != key) { fail("INVALID_USER_CREDENTIALS", "Invalid username or password"); return; }
				session = Guid.NewGuid().ToString("N");
				ok("{\"sessionName\":\"" + session + "\",\"userId\":\"19x1\",\"version\":\"0.22\",\"vtigerVersion\":\"5.4.0\"}");
				return;
			}
			if (session == "" || q["sessionName"] != session) { fail("INVALID_SESSIONID", "Session Identifier provided is Invalid"); return; }
			if (op == "logout") { session = ""; ok("{\"message\":\"successfull\"}"); return; }
			if (op == "retrieve")
			{
				XElement rec = crm.Elements().FirstOrDefault(e => (string)e.Attribute("id") == q["id"]);
				if (rec == null) fail("INVALID_ID_ATTRIBUTE", "Id specified is incorrect");
				else ok(Json(rec));
				return;
			}
			// query: SELECT cols FROM module WHERE f LIKE 'p' OR ... AND ... LIMIT a,n;
			Match m = Regex.Match(q["query"] ?? "", @"FROM\s+(\w+)(?:\s+WHERE(.*?))?(?:\s+LIMIT\s+(\d+)\s*,\s*(\d+))?\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
			IEnumerable<XElement> recs = crm.Elements().Where(e => string.Equals(e.Name.LocalName, m.Groups[1].Value, StringComparison.OrdinalIgnoreCase));
			if (m.Groups[2].Value.Trim() != "")
			{
				var and = Regex.Split(m.Groups[2].Value, @"\s+AND\s+").Select(part => Regex.Matches(part, @"(\w+)\s+LIKE\s+'([^']*)'").Cast<Match>()
					.Select(l => new { Field = l.Groups[1].Value, Like = new Regex("^" + Regex.Escape(l.Groups[2].Value).Replace("%", ".*") + "$", RegexOptions.IgnoreCase) }).ToList()).ToList();
				recs = recs.Where(e => and.All(or => or.Any(l => l.Like.IsMatch((string)e.Attribute(l.Field) ?? ""))));
			}
			// vtiger answers at most 100 rows a query
			recs = m.Groups[3].Success ? recs.Skip(int.Parse(m.Groups[3].Value)).Take(Math.Min(100, int.Parse(m.Groups[4].Value))) : recs.Take(100);
			ok("[" + string.Join(",", recs.Select(Json)) + "]");
		}

		static void OpenERP(HttpListenerContext c, string[] seg)
		{
			XElement crm = data.Element("OpenERP");
			XElement call = XElement.Load(c.Request.InputStream);
			string method = (string)call.Element("methodName");
			List<object> p = call.Elements("params").Elements("param").Select(x => Read(x.Element("value"))).ToList();
			Action<object> ok = v => Answer(c, 200, "text/xml", "<?xml version=\"1.0\"?><methodResponse><params><param>" + Write(v) + "</param></params></methodResponse>");
			Action<string> fault = text => Answer(c, 200, "text/xml", "<?xml version=\"1.0\"?><methodResponse><fault>" + Write(new Dictionary<string, object> { { "faultCode", 1 }, { "faultString", text } }) + "</fault></methodResponse>");
			if (seg[2] == "common")
			{
				if (method == "logout") ok(true);
				else if (method == "login") ok((string)p[0] == (string)crm.Attribute("db") && (string)p[1] == (string)crm.Attribute("user") && (string)p[2] == (string)crm.Attribute("password") ? (object)1 : false);
				else fault("Method not found: " + method);
				return;
			}
			if (method != "execute" || (int)p[1] != 1 || (string)p[2] != (string)crm.Attribute("password")) { fault("AccessDenied"); return; }
			List<XElement> recs = crm.Elements((string)p[3]).ToList();
			if ((string)p[4] == "search")
			{
				object[] domain = p.Count > 5 ? (object[])p[5] : new object[0];
				// Polish notation: "|" joins the next two terms; [field, op, value] a term; terms in a row are joined by and.
				int i = 0;
				Func<XElement, bool> term = null;
				Func<Func<XElement, bool>> parse = null;
				parse = () =>
				{
					object t = domain[i++];
					if (t is string && (string)t == "|") { var a = parse(); var b = parse(); return e => a(e) || b(e); }
					if (t is string && (string)t == "&") { var a = parse(); var b = parse(); return e => a(e) && b(e); }
					object[] cond = (object[])t;
					string f = (string)cond[0], op = (string)cond[1], v = Convert.ToString(cond[2]);
					if (crm.Elements().All(e => e.Attribute(f) == null) && f != "id") throw new ArgumentException("Invalid field " + f + " in leaf " + f);
					if (op == "=") return e => (string)e.Attribute(f) == v;
					Regex like = new Regex("^" + Regex.Escape("%" + v + "%").Replace("%", ".*").Replace("_", ".") + "$", RegexOptions.IgnoreCase);
					return e => like.IsMatch((string)e.Attribute(f) ?? "");
				};
				try
				{
					while (i < domain.Length) { var next = parse(); var before = term; term = before == null ? next : (e => before(e) && next(e)); }
				}
				catch (ArgumentException ex) { fault(ex.Message); return; }
				ok(recs.Where(e => term == null || term(e)).Select(e => (object)int.Parse((string)e.Attribute("id"))).ToArray());
				return;
			}
			object[] ids = (object[])p[5];
			object[] fields = p.Count > 6 ? (object[])p[6] : null;
			ok(ids.Select(id => recs.First(e => (string)e.Attribute("id") == id.ToString())).Select(e =>
			{
				var s = new Dictionary<string, object> { { "id", int.Parse((string)e.Attribute("id")) } };
				foreach (XAttribute a in e.Attributes()) if (a.Name != "id" && (fields == null || fields.Contains(a.Name.LocalName))) s[a.Name.LocalName] = a.Value == "" ? (object)false : a.Value;
				return (object)s;
			}).ToArray());
		}

		static object Read(XElement value)
		{
			XElement t = value.Elements().FirstOrDefault();
			if (t == null) return value.Value;
			switch (t.Name.LocalName)
			{
				case "int": case "i4": return int.Parse(t.Value);
				case "boolean": return t.Value == "1";
				case "array": return t.Elements("data").Elements("value").Select(Read).ToArray();
				case "struct": return t.Elements("member").ToDictionary(m => (string)m.Element("name"), m => Read(m.Element("value")));
				default: return t.Value;
			}
		}

		static string Write(object v)
		{
			if (v is int) return "<value><int>" + v + "</int></value>";
			if (v is bool) return "<value><boolean>" + ((bool)v ? 1 : 0) + "</boolean></value>";
			if (v is object[]) return "<value><array><data>" + string.Concat(((object[])v).Select(Write)) + "</data></array></value>";
			if (v is Dictionary<string, object>) return "<value><struct>" + string.Concat(((Dictionary<string, object>)v).Select(m => "<member><name>" + m.Key + "</name>" + Write(m.Value) + "</member>")) + "</struct></value>";
			return "<value><string>" + System.Security.SecurityElement.Escape(Convert.ToString(v)) + "</string></value>";
		}
	}
}
