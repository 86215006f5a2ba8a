using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.ServiceModel;
using Microsoft.Xrm.Sdk;
using Microsoft.Xrm.Sdk.Query;
using UCClient;
using Entity = Microsoft.Xrm.Sdk.Entity;

namespace Galrelin.MSCRM
{
	/// <summary>The CRM 2011 add-in behind addinMeldeRo's MSCRM (Use2011 = 1), published by Galrelin.exe: it
	/// talks to the organization's Organization.svc (web endpoint, SDK contract) with the settings it is given
	/// (Server, HTTPS, Organization, AuthenticationType, Username, Domain, EncryptedPassword/Password) and searches,
	/// reads and caches the entities checked (Accounts, Contacts, Leads, Users); ids are "entity:{GUID}".</summary>
	public class Addin : Galrelin.Base.Addin
	{
		private dbPacket m_config;
		private IOrganizationService svc;
		private ChannelFactory<IOrganizationService> factory;
		private string webAppUrl;
		private NetworkCredential creds;
		private Queue<string> cacheEntities;
		private EntityCollection cacheRecs;
		private int cacheIndex;

		public override void initialize(dbPacket config)
		{
			m_config = config;
		}

		public override void load()
		{
			string server = m_config.get_Value("Server", "").ToString();
			if (!server.StartsWith("http://", StringComparison.OrdinalIgnoreCase) && !server.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
				server = (Convert.ToBoolean(m_config.get_Value("HTTPS", false)) ? "https://" : "http://") + server;
			webAppUrl = server.TrimEnd('/') + "/" + m_config.get_Value("Organization", "");
			BasicHttpBinding binding = new BasicHttpBinding(webAppUrl.StartsWith("https") ? BasicHttpSecurityMode.Transport : BasicHttpSecurityMode.TransportCredentialOnly) { MaxReceivedMessageSize = int.MaxValue };
			factory = new ChannelFactory<IOrganizationService>(binding, new EndpointAddress(webAppUrl + "/XRMServices/2011/Organization.svc/web"));
			if (m_config.get_Value("AuthenticationType", "").ToString() == "Integrated")
			{
				binding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Windows;
				creds = CredentialCache.DefaultNetworkCredentials;
				factory.Credentials.Windows.ClientCredential = creds;
			}
			else
			{
				string pass = DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "MSCRM");
				if (pass == "") pass = m_config.get_Value("Password", "").ToString();
				string domain = m_config.get_Value("Domain", "").ToString();
				creds = new NetworkCredential(m_config.get_Value("Username", "").ToString(), pass, domain);
				binding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic;
				factory.Credentials.UserName.UserName = (domain == "" ? "" : domain + @"\") + creds.UserName;
				factory.Credentials.UserName.Password = pass;
			}
			svc = factory.CreateChannel();
			svc.Execute(new OrganizationRequest("WhoAmI"));
		}

		protected override void unload()
		{
			if (factory != null) factory.Abort();
			factory = null;
			svc = null;
			cacheRecs = null;
		}

		private static readonly string[] all = { "Accounts", "Contacts", "Leads", "Users" };

		private static string Entity(string name)
		{
			switch (name.ToLower())
			{
				case "accounts": return "account";
				case "contacts": return "contact";
				case "leads": return "lead";
				default: return "systemuser";
			}
		}

		private static string[] Phones(string entity)
		{
			switch (entity)
			{
				case "systemuser": return new[] { "mobilephone", "homephone", "address1_telephone2", "address1_telephone1" };
				case "lead": return new[] { "telephone1", "telephone2", "telephone3", "mobilephone", "pager" };
				case "account": return new[] { "telephone1", "telephone2", "telephone3", "address1_telephone1", "address1_telephone2", "address1_telephone3", "address2_telephone1", "address2_telephone2", "address2_telephone3" };
				default: return new[] { "telephone1", "telephone2", "telephone3", "mobilephone", "pager", "address1_telephone1", "address1_telephone2", "address1_telephone3", "address2_telephone1", "address2_telephone2", "address2_telephone3" };
			}
		}

		private static FilterExpression Any(string value, params string[] fields)
		{
			FilterExpression fe = new FilterExpression(LogicalOperator.Or);
			foreach (string f in fields) fe.AddCondition(f, ConditionOperator.Like, value);
			return fe;
		}

		private static string Digits(string s) { return new string((s ?? "").Where(char.IsDigit).ToArray()); }

		public override dbResult find(dbPacket vars)
		{
			int limit = Math.Min(int.Parse(vars.get_Value("MaxRows", 1).ToString()), 200);
			string who = vars.get_Value("Who", "").ToString(), where = vars.get_Value("Where", "").ToString(), what = vars.get_Value("What", "").ToString();
			string tel = Digits(vars.get_Value("Telephone", "").ToString());
			if (tel.Length > 4 && tel[0] == '0') tel = tel.Substring(1);
			dbPacket entities = new dbPacket("Entities", "");
			foreach (dbPacket use in m_config.get_SubPacket("Entities", false).SubPackets)
			{
				QueryExpression query = new QueryExpression(Entity(use.Name)) { ColumnSet = new ColumnSet(true) };
				if (tel != "") query.Criteria.AddFilter(Any("%" + string.Join("%", tel.ToCharArray()) + "%", Phones(query.EntityName)));
				if (where != "") query.Criteria.AddFilter(Any("%" + where + "%", new[] { 1, 2 }.SelectMany(n => new[] { "line1", "line2", "line3", "city", "county", "stateorprovince", "postalcode", "country" }.Select(f => "address" + n + "_" + f)).ToArray()));
				if (what != "") query.Criteria.AddFilter(Any("%" + what + "%", query.EntityName == "systemuser" ? new[] { "domainname", "internalemailaddress", "jobtitle", "mobilealertemail", "personalemailaddress", "photourl", "skills", "windowsliveid" }
					: new[] { "websiteurl", "emailaddress1", "emailaddress2", "emailaddress3", "description", "fax" }.Concat(query.EntityName == "account" ? new[] { "accountnumber", "tickersymbol" } : new[] { "jobtitle", query.EntityName == "contact" ? "department" : "subject" }).ToArray()));
				if (who != "") query.Criteria.AddFilter(Any("%" + who + "%", query.EntityName == "account" ? new[] { "name" } : query.EntityName == "lead" ? new[] { "fullname", "companyname" } : new[] { "fullname" }));
				query.PageInfo = new PagingInfo { PageNumber = 1, Count = limit };
				EntityCollection response;
				do
				{
					response = svc.RetrieveMultiple(query);
					foreach (Entity e in response.Entities)
						if (tel == "" || Phones(e.LogicalName).Any(f => Digits(e.GetAttributeValue<string>(f)).Contains(tel)))
							entities.Append(Contact(e, false));
					query.PageInfo.PageNumber += 1;
					query.PageInfo.PagingCookie = response.PagingCookie;
				} while (response.MoreRecords && entities.SubPackets.Count < limit);
				if (entities.SubPackets.Count >= limit) break;
			}
			if (entities.SubPackets.Count == 0) return new dbResult("FAILURE", "DATAERROR", "No results");
			dbPacket pack = new dbPacket("packet", "");
			pack.Append(entities);
			return new dbResult("SUCCESS", pack);
		}

		private Entity Retrieve(string id)
		{
			return svc.Retrieve(id.Substring(0, id.IndexOf(':')), new Guid(id.Substring(id.IndexOf(':') + 1)), new ColumnSet(true));
		}

		public override dbPacket getContactData(string id)
		{
			return Contact(Retrieve(id), true);
		}

		public override void cacheStart()
		{
			cacheEntities = new Queue<string>(m_config.get_SubPacket("entities", false).SubPackets.Cast<dbPacket>().Select(p => Entity(p.Name)));
			cacheRecs = null;
			cacheIndex = 0;
		}

		public override dbResult cacheRecord()
		{
			while (cacheRecs == null || cacheIndex >= cacheRecs.Entities.Count)
			{
				QueryExpression query;
				if (cacheRecs != null && cacheRecs.MoreRecords)
					query = new QueryExpression(cacheRecs.EntityName) { PageInfo = new PagingInfo { Count = 1000, PagingCookie = cacheRecs.PagingCookie,
						PageNumber = int.Parse(System.Xml.Linq.XElement.Parse(cacheRecs.PagingCookie).Attribute("page").Value) + 1 } };
				else if (cacheEntities == null || cacheEntities.Count == 0)
					return new dbResult("SUCCESS", new dbValues("Eof=1"));
				else
					query = new QueryExpression(cacheEntities.Dequeue()) { PageInfo = new PagingInfo { Count = 1000, PageNumber = 1 } };
				query.ColumnSet = new ColumnSet(true);
				cacheRecs = svc.RetrieveMultiple(query);
				cacheRecs.EntityName = query.EntityName;
				cacheIndex = 0;
			}
			return new dbResult("SUCCESS", Contact(cacheRecs.Entities[cacheIndex++], true));
		}

		public override void cacheStop()
		{
			cacheEntities = null;
			cacheRecs = null;
			cacheIndex = 0;
		}

		public override dbResult doAction(string action, string id, dbPacket vars)
		{
			switch (action.ToLower())
			{
				case "showcontact":
					string entity = id.Substring(0, id.IndexOf(':'));
					browseTo((entity == "contact" ? "/SFA/conts" : entity == "account" ? "/SFA/accts" : entity == "lead" ? "/SFA/leads" : "/Biz/users") + "/edit.aspx?id=" + id.Substring(id.IndexOf(':') + 1));
					return new dbResult("SUCCESS", "", "");
				case "create phone activity":
				case "createphoneactivity":
					if (vars == null) vars = new dbPacket();
					if (id == "")
						browseTo(string.Format("/Activities/phone/edit.aspx?contactInfo={0}", vars.get_Value("Tel", "???????")));
					else
					{
						string type = Array.IndexOf(new[] { "account", "contact", "lead", "systemuser" }, id.Substring(0, id.IndexOf(':')).ToLower()) + 1 + "";
						browseTo(string.Format("/Activities/phone/edit.aspx?contactInfo={1}&etn={0}&pId={2}&pType={3}&partyaddressused=&partyid={2}&partytype={3}", "phonecall", vars.get_Value("Tel", ""), id.Substring(id.IndexOf(':') + 1), type == "0" ? "" : type));
					}
					return new dbResult("SUCCESS", "", "");
			}
			return new dbResult("FAILURE", "COMMANDNOTSUPPORTED", action);
		}

		private void browseTo(string path)
		{
			if (Environment.OSVersion.Platform == PlatformID.Unix) Process.Start("xdg-open", webAppUrl + path); else Process.Start(webAppUrl + path);
		}

		/// <summary>The user's photo (photourl) of the record whose id is the state, fetched with the add-in's credentials.</summary>
		public override Image getPicture(string type, string state)
		{
			string url = state.Contains(":") ? Retrieve(state).GetAttributeValue<string>("photourl") : null;
			if (string.IsNullOrEmpty(url)) return null;
			using (WebClient web = new WebClient { Credentials = creds })
				return Image.FromStream(new MemoryStream(web.DownloadData(url)));
		}

		/// <summary>Connects with the settings given: "OK", or why not.</summary>
		public override string test(dbPacket vars)
		{
			initialize(vars);
			try { load(); return "OK"; }
			catch (Exception ex) { return ex.Message; }
		}

		public override string[] getListForConfig(dbPacket vars)
		{
			return all;
		}

		/// <summary>A record as addinMeldeRo's MSCRM gives it: the search's short form, or the full one of the cache and contact data.</summary>
		private static dbPacket Contact(Entity e, bool full)
		{
			Func<string, string> v = f => !e.Contains(f) ? null : e[f] is string ? (string)e[f] : e[f] is EntityReference ? ((EntityReference)e[f]).Name : e.FormattedValues.Contains(f) ? e.FormattedValues[f] : Convert.ToString(e[f]);
			string entity = e.LogicalName;
			bool user = entity == "systemuser";
			dbPacket c = new dbPacket(entity, "");
			c.set_Value("Id", null, entity + ":" + e.Id.ToString("B"));
			string person = v("fullname");
			c.set_Value("ContactType", null, entity == "account" || (entity == "lead" && string.IsNullOrEmpty(person)) ? "Company" : "Contact");
			if (entity != "account") c.set_Value("ContactName", null, person);
			c.set_Value("CompanyName", null, entity == "account" ? v("name") : entity == "lead" ? v("companyname") : v("parentcustomerid"));
			dbPacket tel = c.get_SubPacket("Telephone", true);
			string[] telNames = user ? new[] { "Mobile", "Home", "Other", "Main" } : new[] { "Phone1", "Phone2", "Phone3", "Mobile", "Pager", "Address1Phone1", "Address1Phone2", "Address1Phone3", "Address2Phone1", "Address2Phone2", "Address2Phone3" };
			string[] phones = Phones(entity);
			for (int i = 0; i < phones.Length; i++)
				if (!full || user || !phones[i].StartsWith("address"))
					tel.set_Value(entity == "account" && !user ? telNames[i < 3 ? i : i + 2] : telNames[i], null, v(phones[i]));
			dbPacket address = c.get_SubPacket("Address", true);
			if (!full)
			{
				address.get_SubPacket("Business", true).set_Value("Town", null, v("address1_city"));
				c.set_Value("Email", null, v(user ? "internalemailaddress" : "emailaddress1"));
				foreach (string f in user ? new[] { "mobilealertemail", "personalemailaddress" } : new[] { "emailaddress2", "emailaddress3" })
				{
					dbPacket email = new dbPacket("Email");
					email.InnerText = v(f);
					c.Append(email);
				}
				return c;
			}
			for (int n = 1; n <= 2; n++)
			{
				string a = "address" + n + "_";
				dbPacket at = address.get_SubPacket("Address" + n, true);
				at.set_Value("Town", null, v(a + "city"));
				at.set_Value("Country", null, v(a + "country"));
				at.set_Value("Street", null, string.Join("\r\n", new[] { "line1", "line2", "line3" }.Select(l => v(a + l)).Where(s => s != null)));
				at.set_Value("PostalCode", null, v(a + "postalcode"));
				at.set_Value("State", null, string.Join("\r\n", new[] { "county", "stateorprovince" }.Select(l => v(a + l)).Where(s => s != null)));
			}
			string[][] fields = user
				? new[] { new[] { "Domain", "domainname" }, new[] { "EmailInternal", "internalemailaddress" }, new[] { "JobTitle", "jobtitle" }, new[] { "EmailMobile", "mobilealertemail" },
					new[] { "EmailHome", "personalemailaddress" }, new[] { "PhotoURL", "photourl" }, new[] { "Skills", "skills" }, new[] { "WindowsLiveID", "windowsliveid" } }
				: new[] { new[] { "AccountNumber", "accountnumber" }, new[] { "CreditLimit", "creditlimit" }, new[] { "OnHold", "creditonhold" }, new[] { "Department", "department" },
					new[] { "Description", "description" }, new[] { "Email1", "emailaddress1" }, new[] { "Email2", "emailaddress2" }, new[] { "Email3", "emailaddress3" }, new[] { "Fax", "fax" },
					new[] { "JobTitle", "jobtitle" }, new[] { "Subject", "subject" }, new[] { "TickerSymbol", "tickersymbol" }, new[] { "Website", "websiteurl" } };
			foreach (string[] f in fields) c.set_Value(f[0], null, v(f[1]));
			return c;
		}
	}
}
