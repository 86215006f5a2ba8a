using System;
using System.IO;

namespace CRMInterop
{
	public static class Log
	{
		public static string File
		{
			get { return Environment.GetEnvironmentVariable("CRMINTEROP_LOG") ?? Path.Combine(Path.GetTempPath(), "CRMInterop.log"); }
		}

		public static void Write(string call)
		{
			System.IO.File.AppendAllText(File, call + Environment.NewLine);
		}
	}
}

namespace MaximizerTLB
{
	public interface AttachToCurrentInstance
	{
		Application GetApplicationObject();
		CurrentRecord GetCurrentRecordObject();
	}

	public interface Application { void ActivateWindow(string window); }

	public interface CurrentRecord { void SearchByClientID(string clientId, int a, int b); }

	public class AttachToCurrentInstanceClass : AttachToCurrentInstance, Application, CurrentRecord
	{
		public Application GetApplicationObject() { return this; }
		public CurrentRecord GetCurrentRecordObject() { return this; }
		public void ActivateWindow(string window) { CRMInterop.Log.Write("Maximizer ActivateWindow " + window); }
		public void SearchByClientID(string clientId, int a, int b) { CRMInterop.Log.Write("Maximizer SearchByClientID " + clientId); }
	}
}

namespace SDOAPPLib
{
	public interface IControl { string Text { get; set; } }

	public interface IControls
	{
		object AccountNo { get; }
		object Item(object index);
	}

	public class DialogClass : IControls, IControl
	{
		private string m_Ledger;
		public DialogClass(string ledger) { m_Ledger = ledger; }
		public object Controls { get { return this; } }
		public object AccountNo { get { return "AccountNo"; } }
		public object Item(object index) { return this; }
		public string Text
		{
			get { return ""; }
			set { CRMInterop.Log.Write("Sage50 " + m_Ledger + " AccountNo " + value); }
		}
	}

	public class SupplierClass
	{
		public object Record { get { return "Supplier"; } }
		public object Show(object record) { CRMInterop.Log.Write("Sage50 Show Supplier"); return new DialogClass("Supplier"); }
	}

	public class CustomerClass
	{
		public object Record { get { return "Customer"; } }
		public object Show(object record) { CRMInterop.Log.Write("Sage50 Show Customer"); return new DialogClass("Customer"); }
	}
}

namespace SuperOffice.COM.Application
{
	public enum SOContexts { eCRM }
	public enum SOSubContexts { eNoSubContext, eCrmCompany }

	public class SOPerson
	{
		public void ChangeIdentity(int personId) { CRMInterop.Log.Write("SuperOffice CurrentPerson.ChangeIdentity " + personId); }
	}

	public class SOApplicationClass
	{
		public SOPerson CurrentPerson { get { return new SOPerson(); } }
		public void SetContext(int id, SOContexts context, SOSubContexts sub) { CRMInterop.Log.Write("SuperOffice SetContext " + id + " " + sub); }
	}
}
