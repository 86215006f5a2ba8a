using CookComputing.XmlRpc;

namespace addinMeldeRo
{
	/// <summary>OpenERP's xmlrpc/common service: login gives the user's id.</summary>
	public interface IOpenERPCommon : IXmlRpcProxy
	{
		[XmlRpcMethod("login")]
		int login(string db, string user, string pwd);
		[XmlRpcMethod("logout")]
		object logout();
	}

	/// <summary>OpenERP's xmlrpc/object service: execute(db, uid, pwd, model, "search"|"read", ...).</summary>
	public interface IOpenERPObject : IXmlRpcProxy
	{
		[XmlRpcMethod("execute")]
		object[] search(string db, int uid, string pwd, string model, string method);
		[XmlRpcMethod("execute")]
		object[] search(string db, int uid, string pwd, string model, string method, object[] domain);
		[XmlRpcMethod("execute")]
		XmlRpcStruct[] read(string db, int uid, string pwd, string model, string method, object[] ids);
		[XmlRpcMethod("execute")]
		XmlRpcStruct[] read(string db, int uid, string pwd, string model, string method, object[] ids, object[] fields);
	}
}
