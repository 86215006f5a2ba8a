// A stand-in for the RealTime Communications web service (an .asmx SOAP 1.1 service) that the RTC
// add-in of addinCRM calls through its wsRTC proxy. It answers on 127.0.0.1 from its own records
// (data.xml) and writes each call and what it found to the console:
//   GetCustomer(ddi, tel)             the name of the customer with that DDI whose number's digits are tel ("" if none)
//   GetContactsFromSearchString(s)    the contacts whose name, number, email or town holds s, as the dataset
//                                     dSet (table PhoneSearch: Name, Telephone, Email, Town), schema and diffgram
//   mono RTCService.exe --port 21191 [--data data.xml]
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace RTCService
{
	static class Program
	{
		const string Soap = "http://schemas.xmlsoap.org/soap/envelope/", Ns = "http://tempuri.org/";
		static XElement data;

		static void Main(string[] args)
		{
			int port = 21191;
			string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml");
			for (int i = 0; i < args.Length; i++)
			{
				if (args[i] == "--port") port = int.Parse(args[++i]);
				else if (args[i] == "--data") file = args[++i];
			}
			data = XElement.Load(file);
			HttpListener listener = new HttpListener();
			listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
			listener.Start();
			Console.WriteLine("RTCService on 127.0.0.1:{0}", port);
			while (true)
			{
				HttpListenerContext ctx = listener.GetContext();
				try { Answer(ctx); }
				catch (Exception ex) { Console.WriteLine("error: " + ex.Message); }
				ctx.Response.Close();
			}
		}

		static string Digits(string s)
		{
			return new string((s ?? "").Where(char.IsDigit).ToArray());
		}

		static void Answer(HttpListenerContext ctx)
		{
			XElement call = XElement.Load(ctx.Request.InputStream).Descendants(XName.Get("Body", Soap)).Elements().First();
			Func<string, string> arg = name => (string)call.Element(XName.Get(name, Ns)) ?? "";
			StringBuilder body = new StringBuilder();
			using (XmlWriter w = XmlWriter.Create(body, new XmlWriterSettings { OmitXmlDeclaration = true }))
			{
				w.WriteStartElement("soap", "Envelope", Soap);
				w.WriteStartElement("soap", "Body", Soap);
				if (call.Name == XName.Get("GetCustomer", Ns))
				{
					XElement customer = data.Elements("Customer").FirstOrDefault(c => (string)c.Attribute("DDI") == arg("ddi") && Digits((string)c.Attribute("Telephone")) == Digits(arg("tel")));
					string name = customer == null ? "" : (string)customer.Attribute("Name");
					Console.WriteLine("GetCustomer {0} {1}: {2}", arg("ddi"), arg("tel"), name == "" ? "none" : name);
					w.WriteStartElement("GetCustomerResponse", Ns);
					w.WriteElementString("GetCustomerResult", Ns, name);
				}
				else if (call.Name == XName.Get("GetContactsFromSearchString", Ns))
				{
					string s = arg("s").ToLowerInvariant();
					DataSet ds = new DataSet("dSet") { Namespace = "http://tempuri.org/dSet.xsd" };
					DataTable table = ds.Tables.Add("PhoneSearch");
					string[] columns = { "Name", "Telephone", "Email", "Town" };
					foreach (string column in columns) table.Columns.Add(column, typeof(string));
					foreach (XElement c in data.Elements("Contact").Where(c => s != "" && columns.Any(col => ((string)c.Attribute(col) ?? "").ToLowerInvariant().Contains(s))))
						table.Rows.Add(columns.Select(col => (object)(string)c.Attribute(col)).ToArray());
					ds.AcceptChanges();
					Console.WriteLine("GetContactsFromSearchString {0}: {1} found", arg("s"), table.Rows.Count);
					w.WriteStartElement("GetContactsFromSearchStringResponse", Ns);
					w.WriteStartElement("GetContactsFromSearchStringResult", Ns);
					ds.WriteXmlSchema(w);
					ds.WriteXml(w, XmlWriteMode.DiffGram);
					w.WriteEndElement();
				}
				else
				{
					Console.WriteLine("unknown call " + call.Name);
					ctx.Response.StatusCode = 500;
					w.WriteStartElement("soap", "Fault", Soap);
					w.WriteElementString("faultcode", "soap:Client");
					w.WriteElementString("faultstring", "No operation " + call.Name.LocalName);
				}
			}
			byte[] bytes = Encoding.UTF8.GetBytes(body.ToString());
			ctx.Response.ContentType = "text/xml; charset=utf-8";
			ctx.Response.ContentLength64 = bytes.Length;
			ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
		}
	}
}
