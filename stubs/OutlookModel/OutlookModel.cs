// A stand-in for Outlook's MAPI object model: the RDO classes ("OutlookModel.rdoSession") that devOutlookSrv (011)
// uses early-bound, and Outlook.Application's Namespace that devOutlook (012) uses late-bound. Only the members those
// two call. Not Outlook: contacts, appointments, tasks and mail live in one XML file that every process shares
// (OUTLOOKMODEL_DATA, else OutlookModel.xml beside this assembly), with stable EntryIDs. Display() shows the item
// in a small window (OutlookModel.Window.exe, stubs/OutlookWindow), which appends a line to <data file>.log.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml;

namespace interop.outlookmodel
{
    public enum rdoDefaultFolders { olFolderInbox = 6, olFolderCalendar = 9, olFolderContacts = 10, olFolderTasks = 13 }
    public enum rdoFolderKind { fkGeneric = 1, fkSearch = 2 }

    /// <summary>The shared data file: read again when another process changed it, written on Save/Send.</summary>
    public static class Data
    {
        static XmlDocument doc;
        static DateTime stamp;
        public static readonly object Lock = new object();

        public static string FileName
        {
            get
            {
                string s = Environment.GetEnvironmentVariable("OUTLOOKMODEL_DATA");
                if (!string.IsNullOrEmpty(s)) return s;
                return Path.Combine(Path.GetDirectoryName(typeof(Data).Assembly.Location), "OutlookModel.xml");
            }
        }

        public static XmlDocument Doc
        {
            get
            {
                lock (Lock)
                {
                    DateTime t = File.GetLastWriteTimeUtc(FileName);
                    if (doc == null || t != stamp) { doc = new XmlDocument(); doc.Load(FileName); stamp = t; }
                    return doc;
                }
            }
        }

        public static void Save()
        {
            lock (Lock) { doc.Save(FileName); stamp = File.GetLastWriteTimeUtc(FileName); }
        }

        public static XmlElement Find(string id)
        {
            if (string.IsNullOrEmpty(id)) return null;
            return (XmlElement)Doc.SelectSingleNode("//Item[@EntryID='" + id.Replace("'", "") + "']");
        }

        public static RDOMail Wrap(XmlElement e)
        {
            if (e == null) return null;
            string c = (e.GetAttribute("MessageClass") ?? "").ToUpperInvariant();
            if (c.StartsWith("IPM.CONTACT")) return new RDOContactItem(e);
            if (c.StartsWith("IPM.APPOINTMENT")) return new RDOAppointmentItem(e);
            if (c.StartsWith("IPM.TASK")) return new RDOTaskItem(e);
            return new RDOMailClass(e);
        }
    }

    [ProgId("OutlookModel.rdoSession")]
    public class RDOSession
    {
        public bool LoggedOn { get; private set; }
        string m_Profile;

        public void Logon(object ProfileName = null, object Password = null, object ShowDialog = null, object NewSession = null)
        {
            string s = Convert.ToString(ProfileName);
            foreach (string p in Profiles) if (string.Equals(p, s, StringComparison.OrdinalIgnoreCase)) { LoggedOn = true; m_Profile = p; return; }
            throw new COMException("Profile not found: " + s);
        }

        public void Logoff() { LoggedOn = false; }

        public IEnumerable Profiles
        {
            get
            {
                var l = new List<string>();
                foreach (XmlElement e in Data.Doc.SelectNodes("/Outlook/Profile")) l.Add(e.GetAttribute("Name"));
                return l;
            }
        }

        public RDOStores Stores { get { return new RDOStores(this); } }

        internal XmlElement ProfileElement
        {
            get
            {
                if (!LoggedOn) throw new COMException("Not logged on");
                return (XmlElement)Data.Doc.SelectSingleNode("/Outlook/Profile[@Name='" + m_Profile + "']");
            }
        }

        public RDOFolder GetDefaultFolder(rdoDefaultFolders FolderType)
        {
            var e = (XmlElement)ProfileElement.SelectSingleNode(".//Folder[@Default='" + FolderType + "']");
            return e == null ? null : new RDOFolder(e);
        }

        public RDOMail GetMessageFromID(string EntryID) { return Data.Wrap(Data.Find(EntryID)); }

        /// <summary>Outlook Namespace's name that the server calls late-bound on its RDO session.</summary>
        public object GetItemFromID(string EntryID) { return Data.Wrap(Data.Find(EntryID)); }
    }

    public class RDOSessionClass : RDOSession { }

    public class RDOStores
    {
        readonly List<XmlElement> list = new List<XmlElement>();
        internal RDOStores(RDOSession s) { foreach (XmlElement e in s.ProfileElement.SelectNodes("Store")) list.Add(e); }
        public int Count { get { return list.Count; } }
        public RDOStore _Item(object Index)
        {
            if (Index is string) { foreach (var e in list) if (string.Equals(e.GetAttribute("Name"), (string)Index, StringComparison.OrdinalIgnoreCase)) return new RDOStore(e); return null; }
            int i = Convert.ToInt32(Index);
            return i >= 1 && i <= list.Count ? new RDOStore(list[i - 1]) : null;
        }
    }

    public class RDOStore
    {
        readonly XmlElement e;
        internal RDOStore(XmlElement e) { this.e = e; }
        public string Name { get { return e.GetAttribute("Name"); } }
        public int StoreKind { get { return e.HasAttribute("Kind") ? int.Parse(e.GetAttribute("Kind")) : 1; } }
        /// <summary>IPM_SUBTREE, whose folders are Inbox, Calendar, Contacts, Tasks ...</summary>
        public RDOFolder RootFolder { get { return new RDOFolder((XmlElement)e.SelectSingleNode("Folder")); } }
    }

    public class RDOFolder
    {
        internal readonly XmlElement e;
        internal RDOFolder(XmlElement e) { this.e = e; }
        public string Name { get { return e.GetAttribute("Name"); } }
        public object Parent { get { return e.ParentNode.Name == "Folder" ? new RDOFolder((XmlElement)e.ParentNode) : null; } }
        public int FolderKind { get { return e.GetAttribute("Search") == "1" ? (int)rdoFolderKind.fkSearch : (int)rdoFolderKind.fkGeneric; } }
        public string DefaultMessageClass { get { return e.GetAttribute("Class"); } }
        public RDOStore Store
        {
            get { XmlNode n = e; while (n != null && n.Name != "Store") n = n.ParentNode; return new RDOStore((XmlElement)n); }
        }
        public RDOFolders Folders { get { return new RDOFolders(e); } }
        public RDOItems Items { get { return new RDOItems(this); } }
    }

    public class RDOFolders
    {
        readonly List<XmlElement> list = new List<XmlElement>();
        internal RDOFolders(XmlElement parent) { foreach (XmlElement f in parent.SelectNodes("Folder")) list.Add(f); }
        public int Count { get { return list.Count; } }
        public RDOFolder _Item(object Index) { int i = Convert.ToInt32(Index); return i >= 1 && i <= list.Count ? new RDOFolder(list[i - 1]) : null; }
        public RDOFolder this[object Index] { get { return _Item(Index); } }
    }

    public class RDOItems
    {
        readonly RDOFolder folder;
        readonly List<XmlElement> list = new List<XmlElement>();
        int next;
        internal RDOItems(RDOFolder f) { folder = f; foreach (XmlElement i in f.e.SelectNodes("Item")) list.Add(i); }
        public int Count { get { return list.Count; } }
        public RDOMail _Item(object Index) { int i = Convert.ToInt32(Index); return i >= 1 && i <= list.Count ? Data.Wrap(list[i - 1]) : null; }
        public RDOMail Item(object Index) { return _Item(Index); }
        public RDOMail GetFirst() { next = 1; return GetNext(); }
        public RDOMail GetNext() { return _Item(next++); }
        /// <summary>Returns the whole folder: the caller tests every item itself.</summary>
        public RDOItems Restrict(string Filter) { return this; }

        /// <summary>A new item of the folder's class (or Type), kept in the folder when it is saved or sent.</summary>
        public RDOMail Add(object Type = null)
        {
            XmlElement i = folder.e.OwnerDocument.CreateElement("Item");
            i.SetAttribute("EntryID", "00000000" + Guid.NewGuid().ToString("N").ToUpperInvariant());
            string c = Type as string;
            i.SetAttribute("MessageClass", string.IsNullOrEmpty(c) ? folder.DefaultMessageClass : c);
            i.SetAttribute("CreationTime", XmlConvert.ToString(DateTime.Now, XmlDateTimeSerializationMode.Local));
            var m = Data.Wrap(i);
            m.folder = folder.e;
            return m;
        }
    }

    /// <summary>Every item: its properties are the attributes of its element in the data file.</summary>
    public class RDOMail
    {
        internal readonly XmlElement e;
        internal XmlElement folder;
        internal RDOMail(XmlElement e) { this.e = e; }

        protected string S(string name) { return e.GetAttribute(name); }
        protected void S(string name, object value) { e.SetAttribute(name, Convert.ToString(value)); }
        protected DateTime D(string name) { string s = S(name); return s == "" ? new DateTime(4501, 1, 1) : XmlConvert.ToDateTime(s, XmlDateTimeSerializationMode.Local); }
        protected int I(string name) { string s = S(name); return s == "" ? 0 : int.Parse(s); }

        public string EntryID { get { return S("EntryID"); } }
        public string MessageClass { get { return S("MessageClass"); } }
        public string Subject { get { return S("Subject"); } set { S("Subject", value); } }
        public string Body { get { return S("Body"); } set { S("Body", value); } }
        public string Categories { get { return S("Categories"); } }
        public int Importance { get { return I("Importance"); } }
        public int Sensitivity { get { return I("Sensitivity"); } }
        public RDOAttachments Attachments { get { return new RDOAttachments(this); } }
        public RDORecipients Recipients { get { return new RDORecipients(this); } }

        internal void Save()
        {
            lock (Data.Lock) { if (e.ParentNode == null) folder.AppendChild(e); Data.Save(); }
        }

        /// <summary>Opens the item's window, a program of its own (OutlookModel.Window.exe beside this assembly), which
        /// notes it in the data file's log once it is shown.</summary>
        public void Display()
        {
            var text = new List<string> { "Display " + MessageClass + " " + EntryID + " " + Title, Title };
            foreach (XmlAttribute a in e.Attributes) text.Add(a.Name + ": " + a.Value);
            foreach (XmlElement r in e.SelectNodes("Recipient")) text.Add("To: " + r.GetAttribute("Name"));
            string file = Path.GetTempFileName();
            File.WriteAllLines(file, text);
            string exe = Path.Combine(Path.GetDirectoryName(typeof(Data).Assembly.Location), "OutlookModel.Window.exe");
            Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" \"" + file + "\" \"" + Data.FileName + ".log\"")
                { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
        }

        internal virtual string Title { get { return MessageClass + ": " + Subject; } }
    }

    public class RDOContactItem : RDOMail
    {
        internal RDOContactItem(XmlElement e) : base(e) { }
        public string FullName { get { return S("FullName"); } }
        public string CompanyName { get { return S("CompanyName"); } }
        public string FileAs { get { return S("FileAs"); } }
        public string Department { get { return S("Department"); } }
        public string JobTitle { get { return S("JobTitle"); } }
        public string AssistantName { get { return S("AssistantName"); } }
        public string PrimaryTelephoneNumber { get { return S("PrimaryTelephoneNumber"); } }
        public string BusinessTelephoneNumber { get { return S("BusinessTelephoneNumber"); } set { S("BusinessTelephoneNumber", value); } }
        public string Business2TelephoneNumber { get { return S("Business2TelephoneNumber"); } }
        public string HomeTelephoneNumber { get { return S("HomeTelephoneNumber"); } }
        public string Home2TelephoneNumber { get { return S("Home2TelephoneNumber"); } }
        public string MobileTelephoneNumber { get { return S("MobileTelephoneNumber"); } set { S("MobileTelephoneNumber", value); } }
        public string OtherTelephoneNumber { get { return S("OtherTelephoneNumber"); } }
        public string BusinessFaxNumber { get { return S("BusinessFaxNumber"); } }
        public string BusinessAddressStreet { get { return S("BusinessAddressStreet"); } }
        public string BusinessAddressCity { get { return S("BusinessAddressCity"); } set { S("BusinessAddressCity", value); } }
        public string BusinessAddressState { get { return S("BusinessAddressState"); } }
        public string BusinessAddressPostalCode { get { return S("BusinessAddressPostalCode"); } }
        public string BusinessAddressCountry { get { return S("BusinessAddressCountry"); } }
        public string WebPage { get { return S("WebPage"); } }
        public string Email1Address { get { return S("Email1Address"); } }
        public string Email2Address { get { return S("Email2Address"); } }
        public string Email3Address { get { return S("Email3Address"); } }
        internal override string Title { get { return "Contact: " + (FullName != "" ? FullName : BusinessTelephoneNumber + MobileTelephoneNumber); } }
    }

    public class RDOAppointmentItem : RDOMail
    {
        internal RDOAppointmentItem(XmlElement e) : base(e) { }
        public bool AllDayEvent { get { return S("AllDayEvent") == "1"; } }
        public int BusyStatus { get { return I("BusyStatus"); } }
        public DateTime Start { get { return D("Start"); } set { S("Start", XmlConvert.ToString(value, XmlDateTimeSerializationMode.Local)); } }
        public DateTime End { get { return D("End"); } set { S("End", XmlConvert.ToString(value, XmlDateTimeSerializationMode.Local)); } }
        public int Duration { get { return (int)(End - Start).TotalMinutes; } }
        public string Location { get { return S("Location"); } }
        internal override string Title { get { return "Appointment: " + Subject + " " + S("Start"); } }
    }

    public class RDOTaskItem : RDOMail
    {
        internal RDOTaskItem(XmlElement e) : base(e) { }
        public DateTime DueDate { get { return D("DueDate"); } }
        public DateTime StartDate { get { return D("StartDate"); } }
    }

    public interface MessageItem
    {
        string EntryID { get; }
        int Importance { get; }
        string Subject { get; set; }
        DateTime CreationTime { get; }
        DateTime ReceivedTime { get; }
        string SenderName { get; }
        bool Sent { get; }
        string Body { get; set; }
        string MessageClass { get; }
    }

    public class RDOMailClass : RDOMail, MessageItem
    {
        internal RDOMailClass(XmlElement e) : base(e) { }
        public DateTime CreationTime { get { return D("CreationTime"); } }
        public DateTime ReceivedTime { get { return D("ReceivedTime"); } }
        public string SenderName { get { return S("SenderName"); } }
        public string SenderEmailAddress { get { return S("SenderEmailAddress"); } }
        public bool Sent { get { return S("Sent") == "1"; } }

        /// <summary>Keeps the message in its folder as sent.</summary>
        public void Send()
        {
            S("Sent", "1");
            S("ReceivedTime", XmlConvert.ToString(DateTime.Now, XmlDateTimeSerializationMode.Local));
            Save();
        }
    }

    public class RDOAttachments
    {
        readonly List<XmlElement> list = new List<XmlElement>();
        internal RDOAttachments(RDOMail m) { foreach (XmlElement a in m.e.SelectNodes("Attachment")) list.Add(a); }
        public int Count { get { return list.Count; } }
        public RDOAttachment Item(object Index) { int i = Convert.ToInt32(Index); return i >= 1 && i <= list.Count ? new RDOAttachment(list[i - 1]) : null; }
    }

    public class RDOAttachment
    {
        readonly XmlElement e;
        internal RDOAttachment(XmlElement e) { this.e = e; }
        public string DisplayName { get { return e.GetAttribute("DisplayName"); } }
        /// <summary>Copies the attachment's file (relative to the data file) to Path.</summary>
        public void SaveAsFile(string Path)
        {
            File.Copy(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(Data.FileName)), e.GetAttribute("File")), Path, true);
        }
    }

    public class RDORecipients
    {
        readonly RDOMail m;
        internal RDORecipients(RDOMail m) { this.m = m; }
        public RDORecipient Add(object Name)
        {
            XmlElement r = m.e.OwnerDocument.CreateElement("Recipient");
            r.SetAttribute("Name", Convert.ToString(Name));
            m.e.AppendChild(r);
            return new RDORecipient(r);
        }
        public bool ResolveAll() { return true; }
    }

    public class RDORecipient
    {
        readonly XmlElement e;
        internal RDORecipient(XmlElement e) { this.e = e; }
        public bool Resolve() { return true; }
    }

    /// <summary>Outlook.Application: the Namespace that devOutlook's ShowContact and CreateAppointment use late-bound.</summary>
    [ProgId("Outlook.Application")]
    public class OutlookApplication
    {
        public OutlookNamespace GetNamespace(string Type) { return new OutlookNamespace(); }
    }

    public class OutlookNamespace
    {
        readonly RDOSession s = new RDOSession();
        public void Logon(object Profile = null, object Password = null, object ShowDialog = null, object NewSession = null) { s.Logon(Profile); }
        public object GetItemFromID(string EntryID) { return s.GetItemFromID(EntryID); }
        public RDOFolder GetDefaultFolder(int FolderType) { return s.GetDefaultFolder((rdoDefaultFolders)FolderType); }
    }
}
