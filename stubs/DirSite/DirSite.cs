// A stand-in for the web sites the national-directory and Google add-ins read (tel.search.ch,
// www.infobel.com, gulasidorna.eniro.se, www.google.*): an HTTP proxy on 127.0.0.1 that answers
// every request from its own entries (data.xml), filtered by the query, in the formats the
// add-ins' parsers read. The add-ins reach it through their Proxy setting (or http_proxy).
//   mono DirSite.exe --port 21171 [--data data.xml] [--quiet]
// GET http://dirsite/log lists the addresses asked so far, one a line.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Web;
using System.Xml.Linq;

namespace DirSite
{
	class Entry
	{
		public string Country, Id, Type, FirstName, Name, Phone, Street, StreetNo, Zip, City, State, Email, Website, What;
		public string FullName { get { return (FirstName + " " + Name).Trim(); } }
		public bool Person { get { return Type == "Person"; } }
	}

	static class Program
	{
		static List<Entry> entries = new List<Entry>();
		static List<string> log = new List<string>();
		static bool quiet;

		static int Main(string[] args)
		{
			int port = 21171;
			string data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml");
			for (int i = 0; i < args.Length; i++)
			{
				if (args[i] == "--port") port = int.Parse(args[++i]);
				else if (args[i] == "--data") data = args[++i];
				else if (args[i] == "--quiet") quiet = true;
			}
			foreach (XElement e in XDocument.Load(data).Root.Elements("Entry"))
			{
				Func<string, string> a = n => (string)e.Attribute(n) ?? "";
				entries.Add(new Entry { Country = a("Country"), Id = a("Id"), Type = a("Type"), FirstName = a("FirstName"), Name = a("Name"), Phone = a("Phone"), Street = a("Street"), StreetNo = a("StreetNo"), Zip = a("Zip"), City = a("City"), State = a("State"), Email = a("Email"), Website = a("Website"), What = a("What") });
			}
			TcpListener listener = new TcpListener(IPAddress.Loopback, port);
			listener.Start();
			if (!quiet) Console.WriteLine("DirSite on 127.0.0.1:{0}", port);
			while (true)
			{
				TcpClient client = listener.AcceptTcpClient();
				new Thread(() => Serve(client)) { IsBackground = true }.Start();
			}
		}

		static void Serve(TcpClient client)
		{
			try
			{
				using (client)
				using (NetworkStream stream = client.GetStream())
				{
					StreamReader reader = new StreamReader(stream, Encoding.ASCII);
					string line = reader.ReadLine() ?? "";
					string host = "";
					string header;
					while (!string.IsNullOrEmpty(header = reader.ReadLine()))
						if (header.StartsWith("Host:", StringComparison.OrdinalIgnoreCase)) host = header.Substring(5).Trim();
					string[] parts = line.Split(' ');
					if (parts.Length < 2) return;
					Uri url = parts[1].StartsWith("http://") ? new Uri(parts[1]) : new Uri("http://" + host + parts[1]);
					lock (log) log.Add(url.OriginalString);
					if (!quiet) Console.WriteLine(url.OriginalString);
					string type = "text/html; charset=utf-8";
					string body = Answer(url, ref type);
					byte[] bytes = Encoding.UTF8.GetBytes(body ?? "Not found");
					string head = string.Format("HTTP/1.1 {0}\r\nContent-Type: {1}\r\nContent-Length: {2}\r\nConnection: close\r\n\r\n", body == null ? "404 Not Found" : "200 OK", type, bytes.Length);
					byte[] h = Encoding.ASCII.GetBytes(head);
					stream.Write(h, 0, h.Length);
					stream.Write(bytes, 0, bytes.Length);
				}
			}
			catch (Exception ex)
			{
				if (!quiet) Console.WriteLine(ex.Message);
			}
		}

		static string Answer(Uri url, ref string type)
		{
			string host = url.Host.ToLower();
			string path = Uri.UnescapeDataString(url.AbsolutePath);
			var q = HttpUtility.ParseQueryString(url.Query);
			if (host == "dirsite" && path == "/log") { type = "text/plain"; lock (log) return string.Join("\n", log); }
			if (host == "tel.search.ch")
			{
				if (path.StartsWith("/api")) { type = "application/atom+xml; charset=utf-8"; return SearchCH(q, url); }
				return Page(Find("CH", "", new[] { path.Substring(path.LastIndexOf('/') + 1) }, "", true));
			}
			if (host.EndsWith("infobel.com"))
			{
				string page = path.Substring(path.LastIndexOf('/') + 1).ToLower();
				if (page == "inverse.aspx") return ListBE(Find("BE", q["qPhone"], new string[0], "", false));
				if (page == "people.aspx") return ListBE(Find("BE", "", new[] { q["qfirstname"], q["qlastname"] }, q["qcity"], false).Where(e => e.Person));
				if (page == "business.aspx") return ListBE(Find("BE", "", new[] { q["qLastnameb"], q["qNace"] }, q["qCityb"], false).Where(e => !e.Person));
				return ListBE(Find("BE", "", new[] { page.Replace(".aspx", "") }, "", true));
			}
			if (host == "gulasidorna.eniro.se")
			{
				if (path.StartsWith("/hitta:"))
				{
					string terms = path.Substring(7, path.LastIndexOf('/') - 7);
					string tel = string.Concat(terms.Split('+').Where(t => t != "" && t.All(char.IsDigit)));
					return ListSE(Find("SE", tel, terms.Split('+').Where(t => !t.All(char.IsDigit)), path.Substring(path.LastIndexOf('/') + 1).Replace('+', ' '), false));
				}
				return Page(Find("SE", "", new[] { path.Substring(path.LastIndexOf('/') + 1) }, "", true));
			}
			if (host.StartsWith("www.google."))
			{
				if (path == "/maps/place") return Page(Find("G", "", new[] { q["cid"] }, "", true));
				if (path == "/maps" && q["output"] == "json")
				{
					type = "text/javascript; charset=utf-8";
					string[] terms = (q["q"] ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
					return MapsJson(Find("G", string.Concat(terms.Where(t => t.All(char.IsDigit))), terms.Where(t => !t.All(char.IsDigit)), "", false));
				}
			}
			return null;
		}

		static string Digits(string s) { return new string((s ?? "").Where(char.IsDigit).ToArray()).TrimStart('0'); }

		/// <summary>The country's entries that match: by number (the end of theirs), by every word
		/// (in the name or trade) and by town; byId looks the first word up as an Id. A query with
		/// nothing in it finds nothing.</summary>
		static IEnumerable<Entry> Find(string country, string tel, IEnumerable<string> words, string where, bool byId)
		{
			List<string> w = words.Where(s => !string.IsNullOrWhiteSpace(s)).Select(s => s.Trim().ToLower()).ToList();
			if (byId) return entries.Where(e => e.Country == country && w.Count > 0 && e.Id == w[0]);
			tel = Digits(tel);
			where = (where ?? "").Trim().ToLower();
			if (tel == "" && w.Count == 0 && where == "") return new Entry[0];
			return entries.Where(e => e.Country == country
				&& (tel == "" || Digits(e.Phone).EndsWith(tel))
				&& w.All(s => (e.FullName + " " + e.What).ToLower().Contains(s))
				&& (where == "" || e.City.ToLower().Contains(where)));
		}

		static string X(string s) { return System.Security.SecurityElement.Escape(s ?? ""); }

		static string Page(IEnumerable<Entry> found)
		{
			Entry e = found.FirstOrDefault();
			return e == null ? null : string.Format("<html><body><h1>{0}</h1><p>{1}</p><p>{2} {3}</p></body></html>", X(e.FullName), X(e.Phone), X(e.Zip), X(e.City));
		}

		static string SearchCH(System.Collections.Specialized.NameValueCollection q, Uri url)
		{
			IEnumerable<Entry> found;
			if (q["id"] != null) found = Find("CH", "", new[] { q["id"] }, "", true);
			else
			{
				string was = (q["was"] ?? "").Replace('+', ' ').Trim();
				string[] words = was.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
				found = words.Length == 0 && string.IsNullOrWhiteSpace(q["wo"]) ? entries.Where(e => e.Country == "CH")
					: Find("CH", string.Concat(words.Where(t => t.All(char.IsDigit))), words.Where(t => !t.All(char.IsDigit)), q["wo"], false);
			}
			int max = int.Parse(q["maxnum"] ?? "10"), pos = int.Parse(q["pos"] ?? "1");
			List<Entry> all = found.ToList();
			StringBuilder s = new StringBuilder("<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<feed xmlns=\"http://www.w3.org/2005/Atom\" xmlns:tel=\"http://tel.search.ch/api/spec/result/1.0/\">\n");
			s.AppendFormat("<title>tel.search.ch</title><tel:totalResults>{0}</tel:totalResults>\n", all.Count);
			if (pos - 1 + max < all.Count)
				s.AppendFormat("<link href=\"{0}\" rel=\"next\" type=\"application/atom+xml\" />\n", X(url.GetLeftPart(UriPartial.Path) + "?key=" + q["key"] + "&wo=" + q["wo"] + "&was=" + q["was"] + "&maxnum=" + max + "&pos=" + (pos + max)));
			foreach (Entry e in all.Skip(pos - 1).Take(max))
			{
				s.AppendFormat("<entry><id>urn:uuid:{0}</id><title>{1}</title><link href=\"http://tel.search.ch/detail/{0}\" rel=\"alternate\" type=\"text/html\" />", e.Id, X(e.FullName));
				s.AppendFormat("<tel:id>{0}</tel:id><tel:type>{1}</tel:type><tel:name>{2}</tel:name>", e.Id, e.Type, X(e.Name));
				if (e.Person) s.AppendFormat("<tel:firstname>{0}</tel:firstname>", X(e.FirstName));
				s.AppendFormat("<tel:street>{0}</tel:street><tel:streetno>{1}</tel:streetno><tel:zip>{2}</tel:zip><tel:city>{3}</tel:city><tel:canton>{4}</tel:canton><tel:phone>{5}</tel:phone>", X(e.Street), X(e.StreetNo), X(e.Zip), X(e.City), X(e.State), X(e.Phone));
				if (e.Email != "") s.AppendFormat("<tel:extra type=\"email\">{0}</tel:extra>", X(e.Email));
				if (e.Website != "") s.AppendFormat("<tel:extra type=\"website\">{0}</tel:extra>", X(e.Website));
				s.Append("</entry>\n");
			}
			return s.Append("</feed>\n").ToString();
		}

		static string ListBE(IEnumerable<Entry> found)
		{
			StringBuilder s = new StringBuilder("<html><body><div id=\"results\">\n");
			foreach (Entry e in found)
			{
				s.Append("<div class=\"result-item\"><div><div><h2>");
				if (e.Person) s.AppendFormat("<a href=\"detail/{0}.aspx\">{1}</a>", e.Id, X(e.FullName));
				else s.AppendFormat("<a href=\"detail/{0}.aspx\"><span>{1}</span></a>", e.Id, X(e.Name));
				s.AppendFormat("</h2><ul><li class=\"adr\"><div><span class=\"locality\">{0}</span></div></li>", X(e.City));
				s.AppendFormat("<li><span>Tel:</span><div class=\"data tel\">{0}</div></li></ul></div></div></div>\n", X(e.Phone));
			}
			return s.Append("</div></body></html>").ToString();
		}

		static string ListSE(IEnumerable<Entry> found)
		{
			StringBuilder s = new StringBuilder("<html><body><div id=\"result-list\" class=\"company-result\">\n");
			foreach (Entry e in found)
			{
				s.AppendFormat("<div class=\"hit vcard\"><div class=\"header\"><h2><a href=\"/f/{0}\">{1}</a></h2></div>", e.Id, X(e.Name));
				s.AppendFormat("<div class=\"row body\"><div class=\"column grid-64\"><div class=\"row\"><div><ul><li class=\"tel\"><span class=\"title\">Telefon</span><a class=\"value\" href=\"tel:{0}\">{1}</a></li>", Digits(e.Phone), X(e.Phone));
				s.AppendFormat("<li class=\"adr-wrap\"><strong><span><span class=\"locality\">{0}</span></span></strong></li></ul></div></div></div></div></div>\n", X(e.City));
			}
			return s.Append("</div></body></html>").ToString();
		}

		static string J(string s) { return "\"" + (s ?? "").Replace("\\", "\\\\").Replace("\"", "\\\"") + "\""; }

		static string MapsJson(IEnumerable<Entry> found)
		{
			List<string> markers = new List<string>();
			foreach (Entry e in found)
				markers.Add(string.Format("{{cid:{0},name:{1},sxsn:{2},sxst:{3},sxpr:{4},sxpo:{5},sxcn:{6},sxct:{7},latlng:{{lat:0,lng:0}},infoWindow:{{hp:{{actual_url:{8}}},phones:[{{number:{9}}}],photoUrl:{10},cat2:[{{name:{11}}}]}}}}",
					J(e.Id), J(e.Name), J(e.StreetNo), J(e.Street), J(e.State), J(e.Zip), J(""), J(e.City), J(e.Website), J(e.Phone), J(""), J(e.What)));
			if (markers.Count == 0) return "while(1);{overlays:{layers:[]}}"; // nothing found: no markers
			return "while(1);{overlays:{markers:[" + string.Join(",", markers) + "]}}";
		}
	}
}
