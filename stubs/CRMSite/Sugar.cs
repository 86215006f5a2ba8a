// Stands in for SugarCRM's SOAP service (soap.php, RPC/encoded, namespace http://www.sugarcrm.com/sugarcrm):
// login (user and md5 of the password), logout, get_entry_list (the query's LIKE/= fragments, offset,
// max_results, next_offset) and get_entry, from the <Sugar> records of data.xml. Each module lists its
// fields in its own order (fields="..."); a record's name_value_list holds the fields asked for in that order.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace CRMSite
{
	static partial class Program
	{
		static readonly HashSet<string> sugarSessions = new HashSet<string>();

		static void Sugar(HttpListenerContext c)
		{
			XElement crm = data.Element("Sugar");
			if (c.Request.HttpMethod == "GET")
			{
				// index.php?action=DetailView&module=M&record=id: the record's page
				XElement r = crm.Elements(c.Request.QueryString["module"]).Elements().FirstOrDefault(x => (string)x.Attribute("id") == c.Request.QueryString["record"]);
				Answer(c, r == null ? 404 : 200, "text/html", r == null ? "not found" : "<html><body><h1>" + SecurityElement.Escape(string.Join(" ", r.Attributes().Select(a => a.Value))) + "</h1></body></html>");
				return;
			}
			XElement body = XElement.Load(c.Request.InputStream).Element(Soap + "Body");
			XElement call = body.Elements().First();
			// a part's value, following href="#id" to the multi-referenced element
			Func<XElement, XElement> deref = e => e == null || e.Attribute("href") == null ? e : body.Elements().First(x => (string)x.Attribute("id") == ((string)e.Attribute("href")).Substring(1));
			Func<string, XElement> part = n => deref(call.Element(n));
			Func<string, string> arg = n => { XElement e = part(n); return e == null ? "" : e.Value; };
			string op = call.Name.LocalName;
			string error = Error("0", "No Error", "No Error");
			if (op == "login")
			{
				XElement auth = part("user_auth");
				string md5 = BitConverter.ToString(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes((string)crm.Attribute("password")))).Replace("-", "").ToLower();
				string id = "";
				if (arg("application_name") != "" && (string)deref(auth.Element("user_name")) == (string)crm.Attribute("user") && (string)deref(auth.Element("password")) == md5)
					lock (sugarSessions) sugarSessions.Add(id = Guid.NewGuid().ToString("N"));
				else error = Error("10", "Invalid Login", "Login attempt failed please check the username and password");
				SugarAnswer(c, op, "set_entry_result", "<id xsi:type=\"xsd:string\">" + id + "</id>" + error);
				return;
			}
			bool valid;
			lock (sugarSessions) valid = op == "logout" ? sugarSessions.Remove(arg("session")) : sugarSessions.Contains(arg("session"));
			if (!valid) error = Error("10", "Invalid Session ID", "The session ID is invalid");
			if (op == "logout") { SugarAnswer(c, op, "error_value", Regex.Replace(error, "^<error[^>]*>|</error>$", "")); return; }
			XElement module = crm.Element(arg("module_name"));
			if (valid && module == null) error = Error("20", "Module Does Not Exist", "This module is not available on this server");
			List<string> defs = module == null ? new List<string>() : ((string)module.Attribute("fields")).Split(' ').ToList();
			XElement fieldsPart = part("select_fields");
			List<string> asked = fieldsPart == null ? new List<string>() : fieldsPart.Elements().Select(e => deref(e).Value).ToList();
			List<string> fields = asked.Count == 0 ? defs : defs.Where(asked.Contains).Concat(asked.Where(f => !defs.Contains(f))).ToList();
			List<XElement> recs = module == null || !valid ? new List<XElement>() : module.Elements().ToList();
			if (op == "get_entry")
			{
				recs = recs.Where(r => (string)r.Attribute("id") == arg("id")).ToList();
				SugarAnswer(c, op, "get_entry_result", Entries(recs, arg("module_name"), fields) + error);
				return;
			}
			recs = recs.Where(SugarQuery(arg("query"))).ToList();
			int offset = int.Parse("0" + arg("offset")), max = int.Parse("0" + arg("max_results"));
			recs = recs.Skip(offset).Take(max > 0 ? max : 20).ToList();
			SugarAnswer(c, op, "get_entry_list_result", "<result_count xsi:type=\"xsd:int\">" + recs.Count + "</result_count><next_offset xsi:type=\"xsd:int\">" + (offset + recs.Count) + "</next_offset>"
				+ Entries(recs, arg("module_name"), fields) + error);
		}

		static string Error(string number, string name, string description)
		{
			return "<error xsi:type=\"tns:error_value\"><number xsi:type=\"xsd:string\">" + number + "</number><name xsi:type=\"xsd:string\">" + name + "</name><description xsi:type=\"xsd:string\">" + description + "</description></error>";
		}

		static string Entries(List<XElement> recs, string module, List<string> fields)
		{
			Func<string, string> s = v => "xsi:type=\"xsd:string\">" + SecurityElement.Escape(v) + "</";
			return "<entry_list xsi:type=\"SOAP-ENC:Array\" SOAP-ENC:arrayType=\"tns:entry_value[" + recs.Count + "]\">" + string.Concat(recs.Select(r =>
				"<item xsi:type=\"tns:entry_value\"><id " + s((string)r.Attribute("id")) + "id><module_name " + s(module) + "module_name>"
				+ "<name_value_list xsi:type=\"SOAP-ENC:Array\" SOAP-ENC:arrayType=\"tns:name_value[" + fields.Count + "]\">"
				+ string.Concat(fields.Select(f => "<item xsi:type=\"tns:name_value\"><name " + s(f) + "name><value " + s((string)r.Attribute(f) ?? "") + "value></item>"))
				+ "</name_value_list></item>")) + "</entry_list>";
		}

		/// <summary>The query's WHERE fragments: groups "(a.f LIKE 'p' OR a.g = 'v' ...)" joined by AND.</summary>
		static Func<XElement, bool> SugarQuery(string query)
		{
			var groups = Regex.Split(query, @"\)\s+AND\s+\(").Where(g => g.Trim() != "").Select(g => Regex.Matches(g, @"\w+\.(\w+)\s*(LIKE|=)\s*'((?:[^'\\]|''|\\.)*)'", RegexOptions.IgnoreCase).Cast<Match>().Select(m =>
			{
				string v = Regex.Replace(m.Groups[3].Value.Replace("''", "'"), @"\\(.)", "$1");
				Regex like = new Regex("^" + (m.Groups[2].Value == "=" ? Regex.Escape(v) : Regex.Escape(v).Replace("%", ".*").Replace("_", ".")) + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
				return new { Field = m.Groups[1].Value, Like = like };
			}).ToList()).ToList();
			return r => groups.All(g => g.Any(l => l.Like.IsMatch((string)r.Attribute(l.Field) ?? "")));
		}

		static void SugarAnswer(HttpListenerContext c, string op, string type, string content)
		{
			Answer(c, 200, "text/xml; charset=utf-8", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><SOAP-ENV:Envelope SOAP-ENV:encodingStyle=\"http://schemas.xmlsoap.org/soap/encoding/\""
				+ " xmlns:SOAP-ENV=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\""
				+ " xmlns:SOAP-ENC=\"http://schemas.xmlsoap.org/soap/encoding/\" xmlns:tns=\"http://www.sugarcrm.com/sugarcrm\"><SOAP-ENV:Body>"
				+ "<ns1:" + op + "Response xmlns:ns1=\"http://www.sugarcrm.com/sugarcrm\"><return xsi:type=\"tns:" + type + "\">" + content + "</return></ns1:" + op + "Response></SOAP-ENV:Body></SOAP-ENV:Envelope>");
		}
	}
}
