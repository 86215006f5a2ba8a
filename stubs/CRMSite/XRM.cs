// Stands in for a Dynamics CRM 2011 organization's Organization service (XRMServices/2011/Organization.svc/web,
// SOAP 1.1, the SDK's IOrganizationService data contracts) for Galrelin.MSCRM: Execute (WhoAmI), RetrieveMultiple
// (QueryExpression: Like/Equal conditions in And/Or filters, paging with a page cookie) and Retrieve, answered from
// the <XRM> records of data.xml (one element a record, its attributes the record's fields); HTTP Basic "DOMAIN\user".
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace CRMSite
{
	static partial class Program
	{
		static readonly XNamespace Svc = "http://schemas.microsoft.com/xrm/2011/Contracts/Services",
			Xrm = "http://schemas.microsoft.com/xrm/2011/Contracts", Gen = "http://schemas.datacontract.org/2004/07/System.Collections.Generic",
			Xsd = "http://www.w3.org/2001/XMLSchema", Ser = "http://schemas.microsoft.com/2003/10/Serialization/",
			Arr = "http://schemas.microsoft.com/2003/10/Serialization/Arrays";

		/// <summary>/xrm/{org}/XRMServices/2011/Organization.svc/web</summary>
		static void XRM(HttpListenerContext c, string[] seg)
		{
			XElement crm = data.Element("XRM");
			if (seg.Length < 5 || seg[1] != (string)crm.Attribute("org") || seg[2] != "XRMServices") { Answer(c, 404, "text/plain", "not found"); return; }
			if (Basic(c) != (string)crm.Attribute("user") + ":" + (string)crm.Attribute("password"))
			{
				c.Response.AddHeader("WWW-Authenticate", "Basic realm=\"" + seg[1] + "\"");
				Answer(c, 401, "text/html", "401 - Unauthorized: Access is denied due to invalid credentials.");
				return;
			}
			XElement op = XElement.Parse(new StreamReader(c.Request.InputStream).ReadToEnd()).Element(Soap + "Body").Elements().First();
			XElement result;
			switch (op.Name.LocalName)
			{
				case "Execute":
					if (op.Descendants(Xrm + "RequestName").First().Value != "WhoAmI") { Fault(c, "The request " + op.Descendants(Xrm + "RequestName").First().Value + " is not supported here."); return; }
					result = new XElement(Svc + "ExecuteResult", new XElement(Xrm + "ResponseName", "WhoAmI"), new XElement(Xrm + "Results",
						new[] { "UserId", "BusinessUnitId", "OrganizationId" }.Select(k => Pair(k, "guid", Ser, Id(k, (string)crm.Attribute("user")).ToString()))));
					break;
				case "Retrieve":
					string name = op.Element(Svc + "entityName").Value, id = op.Element(Svc + "id").Value;
					XElement rec = crm.Elements(name).FirstOrDefault(r => Id(r) == new Guid(id));
					if (rec == null) { Fault(c, name + " With Id = " + id + " Does Not Exist"); return; }
					result = new XElement(Svc + "RetrieveResult", Record(rec));
					break;
				case "RetrieveMultiple":
					XElement q = op.Element(Svc + "query"), page = q.Element(Xrm + "PageInfo");
					string entity = q.Element(Xrm + "EntityName").Value;
					List<XElement> recs = crm.Elements(entity).Where(r => Match(r, q.Element(Xrm + "Criteria"))).ToList();
					int count = page == null || page.Element(Xrm + "Count").Value == "0" ? 5000 : int.Parse(page.Element(Xrm + "Count").Value);
					int number = page == null || page.Element(Xrm + "PageNumber").Value == "0" ? 1 : int.Parse(page.Element(Xrm + "PageNumber").Value);
					result = new XElement(Svc + "RetrieveMultipleResult",
						new XElement(Xrm + "Entities", recs.Skip((number - 1) * count).Take(count).Select(r => new XElement(Xrm + "Entity", Record(r)))),
						new XElement(Xrm + "EntityName", entity), new XElement(Xrm + "MinActiveRowVersion", "-1"),
						new XElement(Xrm + "MoreRecords", recs.Count > number * count ? "true" : "false"),
						new XElement(Xrm + "PagingCookie", new XElement("cookie", new XAttribute("page", number)).ToString()),
						new XElement(Xrm + "TotalRecordCount", "-1"), new XElement(Xrm + "TotalRecordCountLimitExceeded", "false"));
					break;
				default: Fault(c, op.Name.LocalName + " is not supported here."); return;
			}
			XElement body = new XElement(Svc + op.Name.LocalName + "Response", result);
			result.Add(new XAttribute(XNamespace.Xmlns + "a", Xrm), new XAttribute(XNamespace.Xmlns + "i", Xsi), new XAttribute(XNamespace.Xmlns + "b", Gen));
			Answer(c, 200, "text/xml; charset=utf-8", new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "s", Soap), new XElement(Soap + "Body", body)).ToString(SaveOptions.DisableFormatting));
		}

		static void Fault(HttpListenerContext c, string message)
		{
			Answer(c, 500, "text/xml; charset=utf-8", new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "s", Soap), new XElement(Soap + "Body",
				new XElement(Soap + "Fault", new XElement("faultcode", "s:Client"), new XElement("faultstring", message)))).ToString(SaveOptions.DisableFormatting));
		}

		/// <summary>A record's id: its id attribute, or one made from what it holds.</summary>
		static Guid Id(XElement r) { return r.Attribute("id") != null ? new Guid((string)r.Attribute("id")) : Id(r.Name.LocalName, string.Concat(r.Attributes())); }
		static Guid Id(string kind, string text) { return new Guid(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(kind + text))); }

		static XElement Pair(string key, string type, XNamespace ns, object value)
		{
			return new XElement(Xrm + "KeyValuePairOfstringanyType", new XElement(Gen + "key", key),
				new XElement(Gen + "value", new XAttribute(Xsi + "type", (ns == Xrm ? "a" : ns == Ser ? "ser" : "x") + ":" + type), new XAttribute(XNamespace.Xmlns + "ser", Ser), new XAttribute(XNamespace.Xmlns + "x", Xsd), value));
		}

		/// <summary>An Entity's data members: attributes (strings; {entity}id a guid; creditlimit Money; a value "entity:guid|Name" a reference), formatted values, id, name.</summary>
		static object[] Record(XElement r)
		{
			string entity = r.Name.LocalName;
			List<XElement> attrs = new List<XElement> { Pair(entity + "id", "guid", Ser, Id(r).ToString()) }, formatted = new List<XElement>();
			foreach (XAttribute a in r.Attributes().Where(a => a.Name != "id"))
			{
				Match m = Regex.Match(a.Value, @"^(\w+):([0-9a-f-]{36})\|(.*)$");
				if (m.Success) attrs.Add(Pair(a.Name.LocalName, "EntityReference", Xrm, new object[] { new XElement(Xrm + "Id", m.Groups[2].Value), new XElement(Xrm + "LogicalName", m.Groups[1].Value), new XElement(Xrm + "Name", m.Groups[3].Value) }));
				else if (a.Name == "creditlimit") attrs.Add(Pair(a.Name.LocalName, "Money", Xrm, new XElement(Xrm + "Value", a.Value)));
				else attrs.Add(Pair(a.Name.LocalName, "string", Xsd, a.Value));
				if (a.Name == "creditlimit") formatted.Add(new XElement(Xrm + "KeyValuePairOfstringstring", new XElement(Gen + "key", a.Name.LocalName), new XElement(Gen + "value", "£" + decimal.Parse(a.Value).ToString("#,0.00"))));
			}
			return new object[] { new XElement(Xrm + "Attributes", attrs), new XElement(Xrm + "EntityState", new XAttribute(Xsi + "nil", "true")), new XElement(Xrm + "FormattedValues", formatted),
				new XElement(Xrm + "Id", Id(r).ToString()), new XElement(Xrm + "LogicalName", entity), new XElement(Xrm + "RelatedEntities") };
		}

		/// <summary>Whether the record meets a FilterExpression: its conditions (Like with %, Equal, NotNull) and sub-filters, joined by And or Or.</summary>
		static bool Match(XElement r, XElement filter)
		{
			if (filter == null) return true;
			IEnumerable<bool> parts = filter.Element(Xrm + "Conditions").Elements(Xrm + "ConditionExpression").Select(cond =>
			{
				string value = (string)r.Attribute(cond.Element(Xrm + "AttributeName").Value) ?? "";
				string[] values = cond.Element(Xrm + "Values").Elements().Select(v => v.Value).ToArray();
				switch (cond.Element(Xrm + "Operator").Value)
				{
					case "Like": return values.Any(v => Regex.IsMatch(value, "^" + Regex.Escape(v).Replace("%", ".*") + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline));
					case "Equal": return values.Any(v => string.Equals(value, v, StringComparison.OrdinalIgnoreCase));
					case "NotNull": return value != "";
					default: return false;
				}
			}).Concat(filter.Element(Xrm + "Filters").Elements(Xrm + "FilterExpression").Select(f => Match(r, f))).ToList();
			return filter.Element(Xrm + "FilterOperator").Value == "Or" ? !parts.Any() || parts.Any(p => p) : parts.All(p => p);
		}
	}
}
