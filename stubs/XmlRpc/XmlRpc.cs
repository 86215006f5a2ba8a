// A stand-in for the XML-RPC.NET client (CookComputing.XmlRpc): XmlRpcProxyGen.Create<T>() gives an
// object of the interface T whose calls POST an XML-RPC methodCall to its Url ([XmlRpcMethod] names
// the remote method, else the member's name) and return the methodResponse's value; a fault throws
// XmlRpcFaultException. Values: int, bool, string, double, DateTime, byte[] (base64), arrays, structs.
using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Text;
using System.Xml;

namespace CookComputing.XmlRpc
{
	public interface IXmlRpcProxy
	{
		string Url { get; set; }
	}

	[AttributeUsage(AttributeTargets.Method)]
	public class XmlRpcMethodAttribute : Attribute
	{
		public readonly string Method;
		public XmlRpcMethodAttribute() { }
		public XmlRpcMethodAttribute(string method) { Method = method; }
	}

	[AttributeUsage(AttributeTargets.Interface | AttributeTargets.Class)]
	public class XmlRpcUrlAttribute : Attribute
	{
		public readonly string Uri;
		public XmlRpcUrlAttribute(string uri) { Uri = uri; }
	}

	public class XmlRpcStruct : Hashtable { }

	[Serializable]
	public class XmlRpcFaultException : Exception
	{
		protected XmlRpcFaultException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
		public readonly int FaultCode;
		public readonly string FaultString;
		public XmlRpcFaultException(int code, string text) : base("Server returned a fault exception: [" + text + "]") { FaultCode = code; FaultString = text; }
	}

	[Serializable]
	public class XmlRpcTypeMismatchException : Exception
	{
		protected XmlRpcTypeMismatchException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
		public XmlRpcTypeMismatchException(string text) : base(text) { }
	}

	public static class XmlRpcProxyGen
	{
		public static T Create<T>()
		{
			return (T)new Proxy(typeof(T)).GetTransparentProxy();
		}

		private class Proxy : RealProxy
		{
			private string url;

			public Proxy(Type type) : base(type)
			{
				XmlRpcUrlAttribute a = (XmlRpcUrlAttribute)Attribute.GetCustomAttribute(type, typeof(XmlRpcUrlAttribute));
				if (a != null) url = a.Uri;
			}

			public override IMessage Invoke(IMessage msg)
			{
				IMethodCallMessage call = (IMethodCallMessage)msg;
				MethodInfo method = (MethodInfo)call.MethodBase;
				try
				{
					if (method.Name == "set_Url") { url = (string)call.Args[0]; return new ReturnMessage(null, null, 0, call.LogicalCallContext, call); }
					if (method.Name == "get_Url") return new ReturnMessage(url, null, 0, call.LogicalCallContext, call);
					XmlRpcMethodAttribute a = (XmlRpcMethodAttribute)Attribute.GetCustomAttribute(method, typeof(XmlRpcMethodAttribute));
					object result = Convert(Send(a != null && a.Method != null ? a.Method : method.Name, call.Args), method.ReturnType);
					return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
				}
				catch (Exception ex)
				{
					return new ReturnMessage(ex, call);
				}
			}

			private object Send(string name, object[] args)
			{
				StringBuilder sb = new StringBuilder("<?xml version=\"1.0\"?><methodCall><methodName>" + name + "</methodName><params>");
				foreach (object arg in args) { sb.Append("<param>"); Write(sb, arg); sb.Append("</param>"); }
				sb.Append("</params></methodCall>");
				HttpWebRequest req = (HttpWebRequest)WebRequest.Create(url);
				req.Method = "POST";
				req.ContentType = "text/xml";
				byte[] body = Encoding.UTF8.GetBytes(sb.ToString());
				using (Stream s = req.GetRequestStream()) s.Write(body, 0, body.Length);
				XmlDocument doc = new XmlDocument();
				using (WebResponse resp = req.GetResponse()) doc.Load(resp.GetResponseStream());
				XmlNode fault = doc.SelectSingleNode("/methodResponse/fault/value");
				if (fault != null)
				{
					Hashtable f = (Hashtable)Read(fault);
					throw new XmlRpcFaultException(System.Convert.ToInt32(f["faultCode"]), (string)f["faultString"]);
				}
				return Read(doc.SelectSingleNode("/methodResponse/params/param/value"));
			}

			private static void Write(StringBuilder sb, object v)
			{
				sb.Append("<value>");
				if (v is string) sb.Append("<string>" + System.Security.SecurityElement.Escape((string)v) + "</string>");
				else if (v is int) sb.Append("<int>" + v + "</int>");
				else if (v is bool) sb.Append("<boolean>" + ((bool)v ? "1" : "0") + "</boolean>");
				else if (v is double) sb.Append("<double>" + ((double)v).ToString(CultureInfo.InvariantCulture) + "</double>");
				else if (v is DateTime) sb.Append("<dateTime.iso8601>" + ((DateTime)v).ToString("yyyyMMdd'T'HH':'mm':'ss") + "</dateTime.iso8601>");
				else if (v is byte[]) sb.Append("<base64>" + System.Convert.ToBase64String((byte[])v) + "</base64>");
				else if (v is IDictionary)
				{
					sb.Append("<struct>");
					foreach (DictionaryEntry e in (IDictionary)v) { sb.Append("<member><name>" + e.Key + "</name>"); Write(sb, e.Value); sb.Append("</member>"); }
					sb.Append("</struct>");
				}
				else if (v is Array)
				{
					sb.Append("<array><data>");
					foreach (object o in (Array)v) Write(sb, o);
					sb.Append("</data></array>");
				}
				else sb.Append("<nil/>");
				sb.Append("</value>");
			}

			private static object Read(XmlNode value)
			{
				if (value == null) return null;
				XmlNode t = value.FirstChild;
				if (t == null || t.NodeType != XmlNodeType.Element) return value.InnerText;
				switch (t.Name)
				{
					case "int": case "i4": return int.Parse(t.InnerText.Trim());
					case "boolean": return t.InnerText.Trim() == "1";
					case "double": return double.Parse(t.InnerText.Trim(), CultureInfo.InvariantCulture);
					case "base64": return System.Convert.FromBase64String(t.InnerText.Trim());
					case "dateTime.iso8601": return DateTime.ParseExact(t.InnerText.Trim(), "yyyyMMdd'T'HH':'mm':'ss", CultureInfo.InvariantCulture);
					case "nil": return null;
					case "struct":
						XmlRpcStruct s = new XmlRpcStruct();
						foreach (XmlNode m in t.SelectNodes("member")) s[m.SelectSingleNode("name").InnerText] = Read(m.SelectSingleNode("value"));
						return s;
					case "array":
						XmlNodeList values = t.SelectNodes("data/value");
						object[] a = new object[values.Count];
						for (int i = 0; i < a.Length; i++) a[i] = Read(values[i]);
						return a;
					default: return t.InnerText;
				}
			}

			private static object Convert(object v, Type type)
			{
				if (type == typeof(void) || v == null || type.IsInstanceOfType(v)) return v;
				if (type.IsArray && v is object[])
				{
					object[] src = (object[])v;
					Array a = Array.CreateInstance(type.GetElementType(), src.Length);
					for (int i = 0; i < src.Length; i++) a.SetValue(Convert(src[i], type.GetElementType()), i);
					return a;
				}
				throw new XmlRpcTypeMismatchException("response contains " + v.GetType().Name + " value where " + type.Name + " expected");
			}
		}
	}
}
