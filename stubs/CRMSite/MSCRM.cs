// Microsoft Dynamics CRM 3.0 and 4.0 (the MSCRM add-in), SOAP document/literal, from data.xml's <MSCRM>:
//   /MSCRMServices/2006/CrmService.asmx                  CRM 3: Execute(WhoAmI), RetrieveMultiple, Retrieve; HTTP Basic
//   /MSCRMServices/2007/{AD|SPLA}/CrmDiscoveryService.asmx  CRM 4 discovery: RetrieveOrganizations, RetrieveCrmTicket;
//                                                        AD: HTTP Basic, SPLA: the user and password in the request
//   /MSCRMServices/2007/CrmService.asmx                  CRM 4: as CRM 3, with the CrmAuthenticationToken header
//                                                        (type 0: HTTP Basic, type 2: a ticket the discovery gave)
// The real servers ask for NTLM/Negotiate; on loopback Basic stands for them (the add-in's NetworkCredential answers it).
// RetrieveMultiple applies the query's FilterExpressions (Like, And/Or) and pages by PageNumber/Count with a PagingCookie.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace CRMSite
{
	static partial class Program
	{
		static readonly HashSet<string> crmTickets = new HashSet<string>();

		static void MSCRM(HttpListenerContext c, string[] seg)
		{
			XElement crm = data.Element("MSCRM");
			foreach (XElement id in crm.Descendants().Where(e => e.Name.LocalName.EndsWith("id") && e.Value.Contains("-")))
				id.Value = MsGuid(id.Value).ToString();
			string service = string.Join("/", seg.Skip(1));
			XElement env = XElement.Parse(new StreamReader(c.Request.InputStream).ReadToEnd());
			XElement reqEl = env.Descendants().FirstOrDefault(e => e.Name.LocalName == "Request");
			string reqType = reqEl == null ? "" : (string)reqEl.Attribute(Xsi + "type") ?? "";
			reqType = reqType.Substring(reqType.IndexOf(':') + 1);
			foreach (XElement e in env.DescendantsAndSelf())
			{
				e.Name = e.Name.LocalName;
				e.Attributes().Where(a => a.IsNamespaceDeclaration || a.Name.Namespace != XNamespace.None).Remove();
			}
			XElement op = env.Element("Body").Elements().First(), header = env.Element("Header");
			string user = (string)crm.Attribute("user"), password = (string)crm.Attribute("password"), org = (string)crm.Attribute("organization");
			Func<string, string, bool> userOk = (u, p) => u != null && u.Substring(u.IndexOf('\\') + 1) == user && p == password;
			string basic = Basic(c);
			bool basicOk = basic != null && basic.Contains(":") && userOk(basic.Remove(basic.IndexOf(':')), basic.Substring(basic.IndexOf(':') + 1));
			if (service.StartsWith("2007/SPLA/"))
			{
				XElement req = op.Element("Request");
				if (!userOk(V(req, "UserId"), V(req, "Password"))) { MsFault(c, "0x8004A101", "The user Id or password is invalid."); return; }
			}
			else if (service == "2007/CrmService.asmx" && V(header, "CrmAuthenticationToken/AuthenticationType") == "2")
			{
				if (!crmTickets.Contains(V(header, "CrmAuthenticationToken/CrmTicket"))) { MsFault(c, "0x8004A102", "The CRM ticket is invalid or has expired."); return; }
			}
			else if (!basicOk)
			{
				c.Response.AddHeader("WWW-Authenticate", "Basic realm=\"MSCRM\"");
				Answer(c, 401, "text/html", "<html><body>401 Unauthorized</body></html>");
				return;
			}
			if (service == "2007/CrmService.asmx" && V(header, "CrmAuthenticationToken/OrganizationName") != org) { MsFault(c, "0x80040216", "Invalid organization name."); return; }
			string ns = service.Contains("Discovery") ? "http://schemas.microsoft.com/crm/2007/CrmDiscoveryService" : service.StartsWith("2006") ? "http://schemas.microsoft.com/crm/2006/WebServices" : "http://schemas.microsoft.com/crm/2007/WebServices";
			XElement answer;
			if (op.Name == "Execute")
			{
				XElement res = new XElement("Response", new XAttribute(Xsi + "type", reqType.Replace("Request", "Response")));
				if (reqType == "RetrieveOrganizationsRequest")
					res.Add(new XElement("OrganizationDetails", new XElement("OrganizationDetail",
						new XElement("OrganizationName", org), new XElement("FriendlyName", (string)crm.Attribute("friendly")), new XElement("OrganizationVersion", (string)crm.Attribute("version")),
						new XElement("CrmServiceUrl", c.Request.Url.GetLeftPart(UriPartial.Authority) + "/MSCRMServices/2007/CrmService.asmx"),
						new XElement("WebApplicationUrl", c.Request.Url.GetLeftPart(UriPartial.Authority) + "/" + org + "/loader.aspx"))));
				else if (reqType == "RetrieveCrmTicketRequest" && V(op, "Request/OrganizationName") == org)
				{
					string ticket = Guid.NewGuid().ToString("N");
					lock (crmTickets) crmTickets.Add(ticket);
					res.Add(new XElement("CrmTicket", ticket));
				}
				else if (reqType == "WhoAmIRequest") res.Add(new XElement("UserId", V(crm.Element("systemuser"), "systemuserid")));
				else { MsFault(c, "0x80040203", "Invalid " + reqType); return; }
				answer = new XElement("ExecuteResponse", res);
			}
			else if (op.Name == "Retrieve")
			{
				XElement rec = crm.Elements(V(op, "entityName")).FirstOrDefault(e => MsGuid(V(e, V(op, "entityName") + "id")) == MsGuid(V(op, "id")));
				if (rec == null) { MsFault(c, "0x80040217", V(op, "entityName") + " With Id = " + V(op, "id") + " Does Not Exist"); return; }
				answer = new XElement("RetrieveResponse", MsEntity("RetrieveResult", rec));
			}
			else
			{
				XElement query = op.Element("query");
				string entity = V(query, "EntityName");
				int count = int.Parse(V(query, "PageInfo/Count") == "" ? "5000" : V(query, "PageInfo/Count"));
				int page = Math.Max(1, int.Parse(V(query, "PageInfo/PageNumber") == "" ? "1" : V(query, "PageInfo/PageNumber")));
				List<XElement> recs = crm.Elements(entity).Where(e => MsMatch(e, query.Element("Criteria"))).ToList();
				List<XElement> pageRecs = recs.Skip((page - 1) * count).Take(count).ToList();
				string cookie = pageRecs.Count == 0 ? "" : new XElement("cookie", new XAttribute("page", page), new XElement(entity + "id",
					new XAttribute("last", "{" + V(pageRecs.Last(), entity + "id").ToUpper() + "}"), new XAttribute("first", "{" + V(pageRecs[0], entity + "id").ToUpper() + "}"))).ToString(SaveOptions.DisableFormatting);
				answer = new XElement("RetrieveMultipleResponse", new XElement("RetrieveMultipleResult", new XAttribute("EntityName", entity),
					new XAttribute("MoreRecords", recs.Count > page * count ? "true" : "false"), new XAttribute("PagingCookie", cookie),
					new XElement("BusinessEntities", pageRecs.Select(r => MsEntity("BusinessEntity", r)))));
			}
			foreach (XElement e in answer.DescendantsAndSelf()) e.Name = XName.Get(e.Name.LocalName, ns);
			MsSoap(c, 200, answer);
		}

		/// <summary>A GUID written short in data.xml (copies: c0000000-0000-0000-0000-{n}): the last group padded.</summary>
		static Guid MsGuid(string s)
		{
			s = s.Trim('{', '}');
			return new Guid(s.Substring(0, s.LastIndexOf('-') + 1) + s.Substring(s.LastIndexOf('-') + 1).PadLeft(12, '0'));
		}

		static XElement MsEntity(string name, XElement rec)
		{
			return new XElement(name, new XAttribute(Xsi + "type", rec.Name.LocalName), rec.Elements().Select(f => new XElement(f.Name.LocalName, f.Attributes(), f.Value)));
		}

		static bool MsMatch(XElement rec, XElement filter)
		{
			if (filter == null) return true;
			List<bool> tests = filter.Elements("Conditions").Elements("ConditionExpression").Select(ce => new Regex("^" + Regex.Escape(V(ce, "Values/Value")).Replace("%", ".*").Replace("_", ".") + "$",
				RegexOptions.IgnoreCase | RegexOptions.Singleline).IsMatch(V(rec, V(ce, "AttributeName"))))
				.Concat(filter.Elements("Filters").Elements("FilterExpression").Select(f => MsMatch(rec, f))).ToList();
			return tests.Count == 0 || (V(filter, "FilterOperator") == "Or" ? tests.Any(t => t) : tests.All(t => t));
		}

		static void MsFault(HttpListenerContext c, string code, string text)
		{
			MsSoap(c, 500, new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"),
				new XElement("faultstring", "Server was unable to process request."),
				new XElement("detail", new XElement("error", new XElement("code", code), new XElement("description", text), new XElement("type", "Platform")))));
		}

		static void MsSoap(HttpListenerContext c, int status, XElement body)
		{
			XElement env = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XAttribute(XNamespace.Xmlns + "xsi", Xsi),
				new XAttribute(XNamespace.Xmlns + "xsd", "http://www.w3.org/2001/XMLSchema"), new XElement(Soap + "Body", body));
			Answer(c, status, "text/xml; charset=utf-8", "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + env.ToString(SaveOptions.DisableFormatting));
		}
	}
}
