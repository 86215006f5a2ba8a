using System;
using System.Drawing;
using UCClient;
using UCClient.Interfaces;

namespace addinAccess
{
	/// <summary>
	/// This class defines a base implementation of the IDeviceContacts interface
	/// This class does not have logic that enables it to store contacts. If you inherit from
	/// this class and want to fetch contacts from another source, you need to implement all
	/// public methods.
	/// </summary>
	public abstract class ContactsBase : IDeviceContacts
	{
		protected ContactsBase()
		{}
		private String m_Id = "";
		public String m_State = "CREATED";
		private bool m_Disabled = false;
		protected dbPacket m_Log = new dbPacket("Log","");
		internal static Translation trans = new Translation();

		#region --- Delegates and events
		public event IDevice.PendingEventEventHandler PendingEvent
		{
			add
			{}
			remove
			{}
		}

		public event IDevice.DeviceEventEventHandler DeviceEvent
		{
			add
			{}
			remove
			{}
		}
		#endregion

		#region --- IDeviceContacts methods...
		public abstract dbResult DoAction(String action, String id, dbPacket vars);
        public dbResult DoAction(String action, String id)
        {
            return DoAction(action, id, null);
        }
		public abstract dbResult GetContactData(String type, String id, dbPacket vars);
		public dbResult GetContactData(String type, String id)
        {
            return GetContactData(type, id, null);
        }
		public abstract Image GetPicture(String type, String state);
        public Image GetPicture(String type)
        {
            return GetPicture(type, "");
        }
        public dbResult Delete(String type, String id)
        {
            return new dbResult("FAILURE", "COMMANDNOTSUPPORTED", "");
        }
        public dbResult Save(string type, string id, dbPacket values)
        {
            return new dbResult("FAILURE", "COMMANDNOTSUPPORTED", "");
        }
		public abstract dbResult Load();
		public abstract dbResult Unload();
		public abstract dbResult Configure(dbPacket config);
		public abstract dbResult Initialize(dbPacket config);
		public abstract dbResult Search(string type, dbPacket ucsearchvars);
		public abstract dbResult CacheRecord();
		public abstract dbResult CacheStart(String type);
		public abstract dbResult CacheStop();
		#endregion

		#region --- IDevice methods...
		public String Id
		{
			get { return m_Id; }
			set { m_Id = value; }
		}

        public bool Disabled
        {
            get { return m_Disabled; }
            set { m_Disabled = value; }
        }

        public String State
		{
			get { return m_State; }
			set { m_State = value; }
        }

        public void SetProperty(String s, Object o)
        {
            switch (s.ToLower())
            {
                case "translation":
                    trans = (Translation)o;
                    break;
                default:
                    break;
            }
        }

		/// <summary>
		/// Provides a base implementation this method to support the base Log property
		/// </summary>
		/// <param name="name">Name of a property</param>
		/// <returns>Log or null</returns>
		public virtual Object GetProperty(String name)
        {
			switch(name.ToLower())
			{
				case "log":
					return m_Log;
				default:
					return null;
			}
		}

		/// <summary>
		/// Adds a row to the Log
		/// </summary>
		/// <param name="s">Content of the row element. Time stamp is also added.</param>
		public void AddLogRow(String s)
		{
			dbPacket row = new dbPacket("Row","");
			row.set_Value("Time", null, DateTime.Now.ToString("s"));
			row.set_Value("Data", null, s);
			m_Log.Append(row);
		}
		#endregion

        public ValidationResult ValidateDestination(string dest, bool styleOnly)
        {
            return ValidationResult.Ok;
        }

        public dbPacket GetActions(dbPacket entity, String type)
        {
            return new dbPacket();
        }
	}
}
