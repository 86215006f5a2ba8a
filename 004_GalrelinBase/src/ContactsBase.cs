using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using UCClient;
using UCClient.Interfaces;

namespace Galrelin.Base.Contacts
{
	/// <summary>
	/// The add-ins' template base: the IDeviceContacts members route to the lower-case members
	/// the add-ins override (GetProperty("Name") to name, Search to find, DoAction("ShowContact")
	/// to actShowContact...). Each add-in assembly names it ContactsBase in its own namespace.
	/// </summary>
	public abstract class ContactsBase : IDeviceContacts
	{
		private String m_Id = "";
		private String m_State = "CREATED";
		private bool m_Disabled = false;
		protected dbPacket m_Log = new dbPacket("Log", "");
		protected dbPacket m_config = new dbPacket("Configuration", "");
		protected ManualResetEvent mreCaching = new ManualResetEvent(false);
		public static Translation trans = new Translation();
		protected dbResult errSuccess = new dbResult("SUCCESS");
		protected dbResult errFAILURE = new dbResult("FAILURE");

		#region --- members the add-ins write
		protected abstract Image icon16 { get; }
		protected abstract Image icon32 { get; }
		protected abstract string name { get; }
		protected abstract dbPacket m_configurationControls { get; }
		protected abstract object getProperty(string name);
		protected abstract DialogResult configure(ref dbPacket cfg);
		protected abstract void initialize();
		protected abstract void load();
		protected abstract void unload();
		protected virtual dbResult find(dbPacket vars) { throw new NotSupportedException(); }
		protected virtual dbPacket getContactData(string id) { return null; }
		protected virtual Image getPicture(string type, string state) { return null; }
		protected virtual void cacheStart() { throw new NotSupportedException(); }
		protected virtual dbResult cacheRecord() { throw new NotSupportedException(); }
		protected virtual void cacheStop() { }
		protected virtual dbResult actShowContact(string id) { return new dbResult("FAILURE", "NOTAVAILABLE", ""); }
		protected virtual dbResult actShowContact(string id, dbPacket vars) { return actShowContact(id); }
		protected virtual dbResult actOther(string action, string id, dbPacket vars) { return new dbResult("FAILURE", "NOTAVAILABLE", action); }
		#endregion

		#region --- Delegates and events
		public event IDevice.PendingEventEventHandler PendingEvent { add { } remove { } }
		public event IDevice.DeviceEventEventHandler DeviceEvent { add { } remove { } }
		#endregion

		#region --- IDeviceContacts methods
		public dbResult Initialize(dbPacket config)
		{
			m_config = config;
			m_Id = config.get_Value("Id", m_Id).ToString();
			return call(delegate { initialize(); return errSuccess; });
		}
		public dbResult Load()
		{
			return call(delegate { m_Log = new dbPacket("Log", ""); load(); m_State = "LOADED"; return errSuccess; });
		}
		public dbResult Unload()
		{
			return call(delegate { unload(); m_State = "UNLOADED"; return errSuccess; });
		}
		public dbResult Configure(dbPacket config)
		{
			dbPacket cfg = config;
			DialogResult answer = configure(ref cfg);
			if (answer != DialogResult.OK) return new dbResult("FAILURE", "ABORTED", "");
			Initialize(cfg);
			return new dbResult("SUCCESS", cfg);
		}
		public dbResult Search(string type, dbPacket ucsearchvars)
		{
			return call(delegate { dbResult r = find(ucsearchvars); return r ?? new dbResult("FAILURE", "NODATA", ""); });
		}
		public dbResult GetContactData(String type, String id)
		{
			return call(delegate
			{
				dbPacket contact = getContactData(id);
				return contact == null ? new dbResult("FAILURE", "NODATA", "") : new dbResult("SUCCESS", contact);
			});
		}
		public dbResult DoAction(String action, String id, dbPacket vars)
		{
			if (vars == null) vars = new dbPacket("Values", "");
			return call(delegate { return action.ToLower() == "showcontact" ? actShowContact(id, vars) : actOther(action, id, vars); });
		}
		public dbResult DoAction(String action, String id)
		{
			return DoAction(action, id, null);
		}
		public Image GetPicture(String type, String state)
		{
			switch (type.ToLower())
			{
				case "icon16": return icon16;
				case "icon32": return icon32;
				default: return getPicture(type, state);
			}
		}
		public Image GetPicture(String type)
		{
			return GetPicture(type, "");
		}
		public dbResult Delete(String type, String id)
		{
			return new dbResult("FAILURE", "COMMANDNOTSUPPORTED", "");
		}
		public dbResult CacheStart(String type)
		{
			return call(delegate { cacheStart(); mreCaching.Set(); return errSuccess; });
		}
		public dbResult CacheRecord()
		{
			return call(delegate { return cacheRecord() ?? new dbResult("SUCCESS", new dbValues("Eof=1")); });
		}
		public dbResult CacheStop()
		{
			return call(delegate { cacheStop(); mreCaching.Reset(); return errSuccess; });
		}
		public ValidationResult ValidateDestination(string dest, bool styleOnly)
		{
			return ValidationResult.Ok;
		}
		#endregion

		#region --- IDevice members
		public String Id { get { return m_Id; } set { m_Id = value; } }
		public bool Disabled { get { return m_Disabled; } set { m_Disabled = value; } }
		public String State { get { return m_State; } set { m_State = value; } }

		public void SetProperty(String s, Object o)
		{
			if (s.ToLower() == "translation" && o != null) trans = (Translation)o;
		}

		public Object GetProperty(String property)
		{
			switch (property.ToLower())
			{
				case "name": return name;
				case "configurationcontrols": return m_configurationControls;
				case "configuration": return m_config;
				case "log": return m_Log;
				default: return getProperty(property);
			}
		}
		#endregion

		/// <summary>Adds a row to the Log; a verbose row only when the config asks for Debug.</summary>
		public void AddLogRow(String s)
		{
			dbPacket row = new dbPacket("Row", "");
			row.set_Value("Time", null, DateTime.Now.ToString("s"));
			row.set_Value("Data", null, s);
			m_Log.Append(row);
		}
		public void AddLogRow(String s, bool verbose)
		{
			if (!verbose || (m_config != null && m_config.get_Value("Debug", "").ToString() == "1")) AddLogRow(s);
		}

		private delegate dbResult Job();
		/// <summary>Runs a job: what the add-in throws comes back as a FAILURE with its message (NotSupported as COMMANDNOTSUPPORTED).</summary>
		private dbResult call(Job job)
		{
			try
			{
				return job();
			}
			catch (NotSupportedException ex)
			{
				return new dbResult("FAILURE", "COMMANDNOTSUPPORTED", ex.Message);
			}
			catch (Exception ex)
			{
				AddLogRow(ex.ToString());
				return new dbResult("FAILURE", "FAILURE", ex.Message);
			}
		}
	}
}
