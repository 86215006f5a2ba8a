using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.OleDb;
using Microsoft.Office.Interop.Access;
using System.Windows.Forms;
using UCClient;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using namespaceAccess = Microsoft.Office.Interop.Access;
using System.Threading;

namespace addinAccess
{
/// <summary>
/// The Access AddIn
/// </summary>
public class Access : ContactsBase
{
  /// <summary>
  /// Field types
  /// </summary>
  internal enum FieldTypes : int
  {
    Normal = 0,
    Phone = 1,
    Email = 2,
    Address = 3,
  }

  /// <summary>
  /// Holds the access configuration
  /// </summary>
  private dbPacket m_config = null;

  // Ein paar Felder zum Speichern globaler Daten und Zustände
  internal static string[] m_FieldList = new string[0];
  internal static System.Type[] m_FieldTypes = new System.Type[0];
  internal static string sTable = "";
  internal static string sPrimaryKey = "";
  internal static string sMDB = "";
  internal static string field00value = "";

  private ManualResetEvent mreUnloaded = new ManualResetEvent(true); // is unloaded
  private ManualResetEvent mreCaching = new ManualResetEvent(false); // is not caching
  private OleDbConnection odcDatabase = null; // the database
  private OleDbDataReader odrCache; // the cache
  private Object findLock = new Object(); // lock for find
  private string ExternalName = ""; // the name of the addin

  /// <summary>
  /// Stop caching
  /// </summary>
  /// <returns></returns>
  public override dbResult CacheStop()
  {
    mreCaching.Reset();
    if (odrCache != null) { odrCache.Close(); odrCache.Dispose(); }
    odrCache = null;
    return new dbResult("SUCCESS", "NOERROR");
  }

  /// <summary>
  /// Start caching
  /// </summary>
  /// <param name="type"></param>
  /// <returns></returns>
  public override dbResult CacheStart(string type)
  {
    if (type.ToLower() != "contact")
    {
      AddLogRow("CacheStart failed because cannot cache '" + type + "'");
      return new dbResult("FAILURE", "COMMANDNOTSUPPORTED", "Cannot cache '" + type + "'s");
    }
    if (m_config == null)
    {
      AddLogRow("CacheStart failed because configuration has not been set");
      return new dbResult("FAILURE", "MISSINGPARAMETER", "Configuration has not been set");
    }
    if (mreUnloaded.WaitOne(0, true))
    {
      dbResult res = Load();
      if (!res.Success) { return res; }
    }
    if (mreCaching.WaitOne(0, true))
    {
      AddLogRow("CacheStart failed because already caching");
      return new dbResult("FAILURE", "WRONGSTATE", "Already caching");
    }
    OleDbCommand odc = new OleDbCommand(m_config.get_Value("Query", "").ToString(), odcDatabase);
    try
    {
      if (odcDatabase.State == System.Data.ConnectionState.Closed) { odcDatabase.Open(); }
      if (odrCache != null) { odrCache.Close(); odrCache.Dispose(); }
      odrCache = odc.ExecuteReader();
      mreCaching.Set();
      return new dbResult("SUCCESS", "NOERROR");
    }
    catch (Exception ex)
    {
      AddLogRow("CacheStart failed. CommandText: '" + odc.CommandText + "'. Exception: " + ex.Message);
      return new dbResult("FAILURE", "UNDERLYING", ex.Message);
    }
  }

  /// <summary>
  /// Cache one record
  /// </summary>
  /// <returns></returns>
  public override dbResult CacheRecord()
  {
    // Access exclusively uses the OLEDB provider. Access Jet and ACE OLEDB both allow multiple read only recordsets to be opened on a single connection (because 
    // it doesn't use the underlying Access ODBC driver... so the usual prohibitions on open recordsets with access and multiple DataReaders and MARS et cetera don't
    // apply here.
    // The DataReader is obtained from a command executed on a connection opened during CacheStart and left open while caching. At the end of that process, it is left
    // open (and assigned to the odrCache object). When this function is called, once it is established
    // mreCaching is Set, it calls Read() on the odrCache object. If the read is successful, ie, there is another row present, it extracts the row values using the delegated
    // function (which applies the UC field mapping to DB schema) and returns the packet containing the new row. Otherwise, once the reader has finished, we set mreCaching to 
    // its reset state so that it returns an EOF indicator (ie, something like <Eof>1</Eof> to the call to CacheRecord).
    if (m_config == null)
    {
      AddLogRow("CacheRecord failed because configuration hasn't been set");
      return new dbResult("FAILURE", "DATAERROR", "Configuration has not been set");
    }
    if (!mreCaching.WaitOne(0, true))
    {
      AddLogRow("CacheRecord failed because CacheStart hasn't been called");
      return new dbResult("FAILURE", "WRONGSTATE", "Not caching");
    }
    if (odrCache == null)
    {
      AddLogRow("CacheRecord failed because cache object is not initialized");
      return new dbResult("FAILURE", "WRONGSTATE", "Unexpected error. Try CacheStart again.");
    }
    if (odrCache.IsClosed)
    {
      AddLogRow("CacheRecord failed because cache object is closed");
      return new dbResult("FAILURE", "WRONGSTATE", "Cache object is not open. Try CacheStart again.");
    }
    if (!odrCache.Read())
    {
      mreCaching.Reset();
      return new dbResult("SUCCESS", new dbValues("Eof=1"));
    }
    return new dbResult("SUCCESS", getContactForCache(odrCache));
  }
  private dbPacket getContactForCache(OleDbDataReader rec)
  {
    dbPacket contact = new dbPacket("Contact", "");
    foreach (dbPacket fld in m_config.SubPackets)
    {
      if (fld.Name == "field" && fld.InnerText != "")
      {
        switch (fld.get_Attribute("name", "").ToLower())
        {
          case "contact given name":
            contact.set_Value("ContactName", null, Convert.ToString(rec[fld.InnerText]) + " " + contact.get_Value("ContactName", ""));
            break;
          case "contact surname":
            contact.set_Value("ContactName", null, contact.get_Value("ContactName", "") + Convert.ToString(rec[fld.InnerText]));
            break;
          case "contact full name":
            contact.set_Value("ContactName", null, Convert.ToString(rec[fld.InnerText]));
            break;
          default:
            switch (fld.get_Attribute("type", ""))
            {
              case "Phone number":
                dbPacket telephone = contact.get_SubPacket("Telephone", true);
                telephone.set_Value(fld.get_Attribute("name", "").Replace(" ", ""), null, Convert.ToString(rec[fld.InnerText]));
                break;
              case "Address":
                dbPacket address = contact.get_SubPacket("Address", true);
                dbPacket location = address.get_SubPacket("Default", true);
                location.set_Value(fld.get_Attribute("name", "").Replace(" ", ""), null, Convert.ToString(rec[fld.InnerText]));
                break;
              default:
                contact.set_Value(fld.get_Attribute("name", "").Replace(" ", ""), null, Convert.ToString(rec[fld.InnerText]));
                break;
            }
            break;
        }
      }
    }
    return contact;
  }

  /// <summary>
  /// Find a contact
  /// </summary>
  /// <param name="vars"></param>
  /// <returns></returns>
  private dbResult find(dbPacket vars)
  {
    dbPacket contacts = null;
    int maxrow = int.Parse(vars.get_Value("MaxRows", 1).ToString());
    if (maxrow > 200) { maxrow = 200; } // stop massive queries!
    int count = 0;
    string who = vars.get_Value("Who", null).ToString();
    string where = vars.get_Value("Where", null).ToString();
    string what = vars.get_Value("What", null).ToString();
    string telephone = vars.get_Value("Telephone", null).ToString();
    string sLike = "";
    if (telephone != "")
    {
      telephone = "";
      for (int ix = 0; ix < vars.get_Value("Telephone", "").ToString().Length; ix++) // strip out all non number characters
      {
        char c = vars.get_Value("Telephone", "").ToString()[ix];
        if (c >= '0' && c <= '9')
        {
          telephone += c;
        }
      }
      if (telephone != "")
      {
        if (telephone.Length > 4) // 4 covers all area codes and mobile prefixes we'd encounter.
        {
          if (telephone[0] == '0')
          { // strip any leading 0, which wouldn't be present in DB
            telephone = telephone.Substring(1);
          }
        }
        sLike = "";
        foreach (Char c in telephone)
        {
          sLike = sLike + "%" + c;
        }
        telephone = sLike + "%";
      }
    }

    StringBuilder SQL = new StringBuilder(m_config.get_Value("Query", "").ToString());
    OleDbCommand odcSearch = new OleDbCommand();
    if (SQL.ToString().ToUpper().Contains(" WHERE "))
    {
      SQL.Append(" AND (");
    }
    else
    {
      SQL.Append(" WHERE (");
    }
    if (telephone != "")
    {
      foreach (dbPacket fld in m_config.SubPackets)
      {
        if (fld.Name == "field" && fld.InnerText != "" && fld.get_Attribute("type", "") == "Phone number") {
          // We found a phone field
          if (!SQL.ToString().EndsWith(" ("))
          {
            SQL.Append(" OR ");
          }
          SQL.Append(whereFieldLikeParam(odcSearch, fld.InnerText, telephone));
        }
      }
      if (!SQL.ToString().EndsWith(" ("))
      {
        SQL.Append(")");
      }
    }

    // Because Who is by definition a name to search for we separate it from the rest and say find anything where someone by this name exists
    if (who != "")
    {
      foreach (dbPacket fld in m_config.SubPackets)
      {
        if (fld.Name == "field" && fld.InnerText != "")
        {
          switch (fld.get_Attribute("name", ""))
          {
            case "Contact Name":
            case "Company Name":
            case "Contact Given Name":
            case "Contact Surname":
            case "Contact Full Name":
              // Yes, Given Name CAN be an empty string.
              if (SQL.ToString().EndsWith(")"))
              {
                SQL.Append(" AND (");
              }
              else if (!SQL.ToString().EndsWith(" ("))
              {
                SQL.Append(" OR ");
              }
              SQL.Append(whereFieldLikeParam(odcSearch, fld.InnerText, "%" + who + "%"));
              break;
            default:
              break;
          }
        }
      }

      if (!SQL.ToString().EndsWith(")") && !SQL.ToString().EndsWith(" ("))
      {
        SQL.Append(")");
      }
    }

    // Place is by definition an address
    if (where != "")
    {
      foreach (dbPacket fld in m_config.SubPackets)
      {
        if (fld.Name == "field" && fld.InnerText != "" && fld.get_Attribute("type", "") == "Address")
        {
          if (SQL.ToString().EndsWith(")"))
          {
            SQL.Append(" AND (");
          }
          else if (!SQL.ToString().EndsWith(" ("))
          {
            SQL.Append(" OR ");
          }
          SQL.Append(whereFieldLikeParam(odcSearch, fld.InnerText, "%" + where + "%"));
        }
      }
      if (!SQL.ToString().EndsWith(")") && !SQL.ToString().EndsWith(" ("))
      {
        SQL.Append(")");
      }
    }

    // What is anything else
    if (what != "")
    {
      foreach (dbPacket fld in m_config.SubPackets)
      {
        if (fld.Name == "field" && fld.InnerText != "")
        {
          if (fld.get_Attribute("type", "") != "Phone number" && fld.get_Attribute("type", "") != "Address")
          {

            switch (fld.get_Attribute("name", ""))
            {
              case "Contact Name":
              case "Company Name":
              case "ContactName":
              case "CompanyName":
              case "Id":
                // Nothing. Names, companies and ids are not searched with this string, so that
                // a company name is not matched against a contact's name and vice versa.
                break;
              default:
                if (SQL.ToString().EndsWith(")"))
                {
                  SQL.Append(" AND (");
                }
                else if (!SQL.ToString().EndsWith(" ("))
                {
                  SQL.Append(" OR ");
                }
                SQL.Append(whereFieldLikeParam(odcSearch, fld.InnerText, "%" + what + "%"));
                break;
            }
          }
        }
      }
      if (!SQL.ToString().EndsWith(")") && !SQL.ToString().EndsWith(" ("))
      {
        SQL.Append(")");
      }
    }

    if (SQL.ToString().EndsWith("("))
    {
      return new dbResult("FAILURE", "MISSINGPARAMETER", "Nothing to search for");
    }
    OleDbDataReader odr = null;

    try
    {
      if (odcDatabase.State != System.Data.ConnectionState.Open)
      {
        AddLogRow("Connection is " + odcDatabase.State.ToString());
        try { AddLogRow("Attempting to close connection"); odcDatabase.Close(); }
        catch (Exception close) { AddLogRow("Exception closing connection: " + close.Message); }
        AddLogRow("Attempting to open connection");
        odcDatabase.Open();
      }
      odcSearch.CommandText = SQL.ToString();
      odcSearch.Connection = odcDatabase;
      odr = odcSearch.ExecuteReader();
      if (!odr.HasRows) {
        odr.Close();
        odr.Dispose();
        odcSearch.Dispose();
        return new dbResult("FAILURE", "NODATA");
      }
      contacts = new dbPacket("Entities", "");
      while (count < maxrow && odr.Read())
      {
        // Rows matched by the query are assumed to match; when a telephone number was searched for,
        // the fuzzy match is asserted afterwards in code.
        bool bHit = true;
        if (telephone != "")
        {
          bHit = testFuzzyTel(odr, telephone); // a tel was searched for so test it for a fuzzy match
        }
        if (bHit)
        {
          count++;
          contacts.SubPackets.Add(getContactForCache(odr));
        }
      }
      odr.Close();
      odr.Dispose();
      odcSearch.Dispose();
      if (contacts.SubPackets.Count == 0)
      {
        return new dbResult("FAILURE", "NODATA");
      }
      else
      {
        dbPacket packets = new dbPacket("packet", "");
        packets.SubPackets.Add(contacts);
        return new dbResult("SUCCESS", packets);
      }
    }
    catch (Exception ex)
    {
      AddLogRow("Query failed. CommandText: '" + SQL.ToString() + "'. Exception: " + ex.Message);
      if (odr != null) { odr.Close(); }
      odcSearch.Dispose();
      return new dbResult("FAILURE", "UNDERLYING", ex.Message);
    }
  }
  private bool testFuzzyTel(OleDbDataReader rdr, string tel) {
    string tel1 = "";
    for (int ix = 0; ix < tel.Length; ix++) // strip out all non number characters
    {
      char c = tel[ix];
      if (c >= '0' && c <= '9')
      {
        tel1 += c;
      }
    }
    if (tel1 == "") { return true; } // no tel specified, match everything

    for (int ix = 0; ix < rdr.FieldCount; ix++) {

      foreach (dbPacket dbPacketField in m_config.SubPackets) {
        if (dbPacketField.Name == "field" && dbPacketField.InnerText == rdr.GetName(ix)) {
          // Found it we found the field we're engaged with
          if (dbPacketField.get_Attribute("type", "") != "Phone number" || rdr[ix] == null) {
            break;
          }
          string tel2 = "";
          for (int j = 0; j < Convert.ToString(rdr[ix]).Length; j++) // strip out all non number characters
          {
            char c = Convert.ToString(rdr[ix])[j];
            if (c >= '0' && c <= '9') {
              tel2 += c;
            }
          }
          if (tel1 != "" && tel2.Contains(tel1)) {
            return true;
          }
          break;
        }
      }
    }
    return false;
  }
  /// <summary>
  /// Writes a LIKE where clause for a field, adding the square brackets around the field name where they are missing.
  /// </summary>
  /// <param name="field"></param>
  /// <param name="val"></param>
  /// <returns></returns>
  private string whereFieldLikeVal(string field, string val)
  {
    // If it doesn't start with [, add a [ to the beginning.
    // If it doesn't end with ], add a ] to the end
    return string.Format("{0}{1}{2} LIKE '{3}'",
                         field.StartsWith("[") ? "" : "[",
                         field,
                         field.EndsWith("]") ? "" : "]",
                         val);
  }
  /// <summary>
  /// Writes a LIKE where clause for a field with a positional parameter holding the value, adding the square brackets around the field name where they are missing.
  /// </summary>
  /// <param name="cmd"></param>
  /// <param name="field"></param>
  /// <param name="val"></param>
  /// <returns></returns>
  private string whereFieldLikeParam(OleDbCommand cmd, string field, string val)
  {
    cmd.Parameters.AddWithValue("@p" + cmd.Parameters.Count, val);
    return string.Format("{0}{1}{2} LIKE ?",
                         field.StartsWith("[") ? "" : "[",
                         field,
                         field.EndsWith("]") ? "" : "]");
  }
  private dbPacket getContactForSearch(OleDbDataReader rec)
  {
    dbPacket contact = new dbPacket("Contact", "");
    dbPacket telephone = null;
    dbPacket address = null;
    foreach (dbPacket fld in m_config.SubPackets)
    {
      if (fld.Name == "field" && fld.InnerText != "")
      {
        switch (fld.get_Attribute("name", "").ToLower())
        {
          case "contactname":
          case "companyname":
          case "id":
          case "contacttype":
          case "contact name":
          case "company name":
            contact.set_Value(fld.get_Attribute("name", "").Replace(" ", ""), null, Convert.ToString(rec[fld.InnerText]));
            break;
          case "contact full name":
            contact.set_Value("ContactName", null, Convert.ToString(rec[fld.InnerText]));
            break;
          case "contact given name":
            contact.set_Value("ContactName", null, Convert.ToString(rec[fld.InnerText]) + " " + contact.get_Value("ContactName", ""));
            break;
          case "contact surname":
            contact.set_Value("ContactName", null, contact.get_Value("ContactName", "") + Convert.ToString(rec[fld.InnerText]));
            break;
          default:
            if (fld.get_Attribute("type", "") == "Phone number")
            {
              telephone = contact.get_SubPacket("Telephone", true);
              telephone.set_Value(fld.get_Attribute("name", "").Replace(" ", ""), null, Convert.ToString(rec[fld.InnerText]));
            }
            if (fld.get_Attribute("type", "") == "Address")
            {
              address = contact.get_SubPacket("Address", true);
              address = address.get_SubPacket("Business", true);
              address.set_Value(fld.get_Attribute("name", "").Replace(" ", ""), null, Convert.ToString(rec[fld.InnerText]));
            }
            if (fld.get_Attribute("type", "") == "Email")
            {
              telephone = new dbPacket("Email");
              telephone.InnerText = Convert.ToString(rec[fld.InnerText]);
              contact.SubPackets.Add(telephone);
              break;
            }
            break;
        }
      }
    }
    return contact;
  }

  /// <summary>
  /// Search access.
  /// </summary>
  /// <param name="type"></param>
  /// <param name="ucsearchvars"></param>
  /// <returns></returns>
  public override dbResult Search(string type, dbPacket ucsearchvars)
  {
    if (type.ToLower() != "contact")
    {
      AddLogRow("Search failed because can't search '" + type + "'");
      return new dbResult("FAILURE", "COMMANDNOTSUPPORTED", "");
    }
    if (mreUnloaded.WaitOne(0, true))
    {
      AddLogRow("Search failed because not loaded");
      return new dbResult("FAILURE", "NOSESSION", "Not loaded");
    }
    if (ucsearchvars.get_Value("Telephone", "").ToString() == "" && ucsearchvars.get_Value("Who", "").ToString() == "" && ucsearchvars.get_Value("Where", "").ToString() == "" && ucsearchvars.get_Value("What", "").ToString() == "") {
      AddLogRow("Search failed because nothing to search for");
      return new dbResult("FAILURE", "MISSINGPARAMETER", "Search string must be specified");
    }
    int timeout = (int)ucsearchvars.get_Value("Timeout", (int)m_config.get_Value("Timeout", 10000));
    if (System.Threading.Monitor.TryEnter(findLock, timeout))
    {
      try { return find(ucsearchvars); }
      catch (Exception ex) { AddLogRow("Search failed. Exception: " + ex.Message); return new dbResult("FAILURE", "UNDERLYING", ex.Message); }
      finally { System.Threading.Monitor.Exit(findLock); }
    }
    AddLogRow("Search failed because timeout waiting for previous search(es) to finish");
    return new dbResult("FAILURE", "TIMEOUT", "");
  }

  public override dbResult Initialize(dbPacket config)
  {      
    m_config = config.get_SubPacket("addinconfig", false);
    ExternalName = m_config.get_Value("Name", "Microsoft Access").ToString();
    if (m_config.OuterXml == "") { m_config = config; }

    string ConnectionString;
    string sPass = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "Access");
    if (sPass == "") { sPass = m_config.get_Value("Password", "").ToString(); }
    if (m_config.get_Value("File", "").ToString().EndsWith(".accdb"))
    {
      ConnectionString = @"Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + m_config.get_Value("File", null).ToString() +
                          ";User Id=" + m_config.get_Value("Username", null).ToString() +
                          ";Password=" + sPass +
                          ";Mode=1;" +
                          ""; // Mode 1 is read only
    }
    else
    {
      ConnectionString = @"Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + m_config.get_Value("File", null).ToString() +
                          ";User Id=" + m_config.get_Value("Username", null).ToString() +
                          ";Password=" + sPass +
                          ";Mode=1;" +
                          ""; // Mode 1 is read only
      // If database is secured, we must also include location of system file
      if (m_config.get_Value("UseMDW", "0").ToString() == "1") {
        ConnectionString += "Jet OLEDB:System Database='" + m_config.get_Value("MDW", "").ToString() + "';";
      }
    }
    if (Type.GetType("Mono.Runtime") != null) // Mono has no OleDb: an OleDb object's finalizer would end the program
    {
      AddLogRow("Initialize failed: OleDb (Jet/ACE) is not implemented here");
      return new dbResult("FAILURE", "NOTAVAILABLE", "OleDb (Jet/ACE) is not available here");
    }
    odcDatabase = new OleDbConnection(ConnectionString);
    m_State = "CREATED";
    AddLogRow("Initialize succeeded");
    return new dbResult("SUCCESS", "NOERROR");
  }

  /// <summary>
  /// configure the Access addin
  /// </summary>
  /// <param name="config"></param>
  /// <returns></returns>
  public override dbResult Configure(dbPacket config)
  {
    frmCfgAccess frmConfig = new frmCfgAccess();
    dbPacket dbPacketaddinconfig = null;
    if (config != null) // this is usually null, except when it comes from the clock.
    {
      dbPacketaddinconfig = config.get_SubPacket("addinconfig", false);
    }
    if (dbPacketaddinconfig == null || dbPacketaddinconfig.OuterXml == "") { dbPacketaddinconfig = config; }
    frmConfig.Config = dbPacketaddinconfig;
    if (frmConfig.ShowDialog() == DialogResult.OK)
    {
      Initialize(frmConfig.Config);
      return new dbResult("SUCCESS", frmConfig.Config);
    }
    return new dbResult("FAILURE", "ABORTED", "Cancelled");
  }

  /// <summary>
  /// Unload access
  /// </summary>
  /// <returns></returns>
  public override UCClient.dbResult Unload()
  {
    if (odcDatabase != null)
    {
      if (odcDatabase.State != System.Data.ConnectionState.Closed)
      {
        odcDatabase.Close();
      }
    }
    mreUnloaded.Set(); // Inverse of how load/unload is done elsewhere obviously.
    m_State = "UNLOADED";
    m_config = null;
    AddLogRow("Unload succeeded");
    return new dbResult("SUCCESS", "NOERROR");
  }

  public override UCClient.dbResult Load()
  {
    m_Log = new dbPacket("Log", "");
    if (m_config == null)
    {
      AddLogRow("Load failed because configuration hasn't been set");
      return new dbResult("FAILURE", "NODATA", "Configuration has not been set");
    }
    if (!mreUnloaded.WaitOne(0, true))
    {
      AddLogRow("Load will be skipped because already loaded");
      return new dbResult("SUCCESS", "NOERROR", "Already loaded");
    }
    try
    {
      odcDatabase.Open();
      mreUnloaded.Reset();
      m_State = "LOADED";
      AddLogRow("Load succeeded");
      return new dbResult("SUCCESS", "NOERROR");
    }
    catch (Exception ex)
    {
      m_State = "ERROR";
      AddLogRow("Load failed. Exception: " + ex.Message);
      return new dbResult("FAILURE", "UNDERLYING", ex.Message);
    }
  }

  /// <summary>
  /// returns Access logo
  /// </summary>
  /// <param name="type"></param>
  /// <param name="state"></param>
  /// <returns></returns>
  public override System.Drawing.Image GetPicture(string type, string state)
  {
    switch (type.ToLower())
    {
      case "icon16":
        return Properties.Resources.Access16.ToBitmap();
      default:
        return Properties.Resources.Access32.ToBitmap();
    }
  }

  /// <summary>
  /// Get additional properties from access addIn
  /// </summary>
  /// <param name="name"></param>
  /// <returns></returns>
  public override object GetProperty(string name)
  {
    switch (name.ToLower())
    {
      case "name":
        if (m_config != null && m_config.Valid() && (!string.IsNullOrEmpty(m_config.get_Value("Name", null) + "") || !string.IsNullOrEmpty(ExternalName)))
          return m_config.get_Value("Name", ExternalName).ToString();
        else
          return "Microsoft Access";
      case "shortname":
        return "addinAccess.Access";
      case "configurationcontrols":
        return new UCClient.dbPacket(UCClient.XmlHelper.StringToElement
          (@"<ConfigurationControls>" +
          @"<Page1><Id>cfgDatabase</Id><Name>Database</Name></Page1>" +
          @"<Page2><Id>cfgFields</Id><Name>Field mapping</Name></Page2>" +
          @"<Page3><Id>cfgActions</Id><Name>Show Contact</Name></Page3>" +
          @"</ConfigurationControls>"));
      case "configuration":
        return m_config;
      case "cfgdatabase":
        if (pageDatabase == null) { pageDatabase = new cfgDatabase(); }
        return pageDatabase;
      case "cfgfields":
        if (pageFields == null) { pageFields = new cfgFields(); }
        return pageFields;
      case "cfgactions":
        if (pageActions == null) { pageActions = new cfgActions(); }
        return pageActions;
      case "capabilities":
        return new UCClient.dbPacket("Capabilities",
          "Cache=Yes");
      default:
        return base.GetProperty(name);
    }
  }
  cfgDatabase pageDatabase = null;
  cfgFields pageFields = null;
  cfgActions pageActions = null;

  /// <summary>
  /// Access the show contact addon - looks for the contact in the access database referenced by id.
  /// </summary>
  /// <param name="id"></param>
  /// <param name="vars"></param>
  /// <returns></returns>
  private dbResult actShowContact(string id, dbPacket vars)
  {
    try
    {
      // Access the specified database with the config from the FindRecord addin
      string database = m_config.get_Value("PopDatabase", m_config.get_Value("File", "").ToString()).ToString(); // deprecated setting

      namespaceAccess.Application appAccess;

      if (Convert.ToInt32(m_config.get_Value("ShowContact", 0)) == 0)
      {
        if (m_config.get_Value("ShowContactForm", "").ToString() == "" || m_config.get_Value("ShowContactControl", "").ToString() == "")
        {
          AddLogRow("ShowContact failed because action configuration hasn't been set");
          return new dbResult("FAILURE", "COMMANDNOTSUPPORTED", "Action configuration not set");
        }
      }
      appAccess = (namespaceAccess.Application)Marshal.BindToMoniker(database);
      Helper.WINDOWPLACEMENT wp = new Helper.WINDOWPLACEMENT();
      wp.length = Marshal.SizeOf(wp);
      Helper.GetWindowPlacement(appAccess.hWndAccessApp(), ref wp);
      if (wp.showCmd == Helper.SW_SHOWMINIMIZED)
      {
        if ((wp.flags & Helper.WPF_RESTORETOMAXIMIZED) != 0)
        {
          wp.showCmd = Helper.SW_MAXIMIZE;
        }
        else
        {
          wp.showCmd = 9; // SW_RESTORE
        }
        Helper.SetWindowPlacement(appAccess.hWndAccessApp(), ref wp);
      }
      Helper.SetForegroundWindow(appAccess.hWndAccessApp());

      if (Convert.ToInt32(m_config.get_Value("ShowContact", 0)) == 0)
      {
        appAccess.DoCmd.OpenForm(m_config.get_Value("ShowContactForm", ""), namespaceAccess.AcFormView.acNormal, null, null, namespaceAccess.AcFormOpenDataMode.acFormEdit, namespaceAccess.AcWindowMode.acWindowNormal, null);
        appAccess.DoCmd.GoToControl(m_config.get_Value("ShowContactControl", ""));
        appAccess.DoCmd.FindRecord(id, namespaceAccess.AcFindMatch.acEntire, false, namespaceAccess.AcSearchDirection.acSearchAll, false, namespaceAccess.AcFindField.acCurrent, true);
      }
      else
      {
        string[] args = m_config.get_Value("ShowContactArgs", "").ToString().Split(',');
        object[] cargs = new object[30];
        for (int i = 0; i < 30; i++) { cargs[i] = System.Reflection.Missing.Value; }
        for (int i = 0; i < args.Length; i++)
        {
          object tmp = args[i];
          if (tmp.ToString().StartsWith("%"))
          {
            if (tmp.ToString() == "%%")
            {
              tmp = "%";
            }
            else if (tmp.ToString().Equals("%id%", StringComparison.CurrentCultureIgnoreCase))
            {
              tmp = id;
            }
            else
            {
              string varval = string.Empty;
              if (vars != null && vars.Valid())
              {
                varval = vars.get_Value(tmp.ToString().Substring(1, tmp.ToString().Length - 2), "").ToString();
              }              
              if (string.IsNullOrEmpty(varval))
              {
                dbPacket contact = GetContactData("Contact", id).Packet;
                tmp = contact.get_Value(tmp.ToString().Substring(1, tmp.ToString().Length - 2), "");
              }
              else
	            {
                tmp = varval;
	            }
            }
          }
          cargs[i] = tmp;
        }
        appAccess.Run(m_config.get_Value("ShowContactProc", "").ToString(), ref cargs[0], ref cargs[1], ref cargs[2], ref cargs[3], 
          ref cargs[4], ref cargs[5], ref cargs[6], ref cargs[7], 
          ref cargs[8], ref cargs[9], ref cargs[10], ref cargs[11], 
          ref cargs[12], ref cargs[13], ref cargs[14], ref cargs[15], 
          ref cargs[16], ref cargs[17], ref cargs[18], ref cargs[19],
          ref cargs[20], ref cargs[21], ref cargs[22], ref cargs[23],
          ref cargs[24], ref cargs[25], ref cargs[26], ref cargs[27],
          ref cargs[28], ref cargs[29]);
      }
      return new dbResult("SUCCESS", "NOERROR", "");
    }
    catch (Exception ex)
    {
      AddLogRow("ShowContact failed. Exception: " + ex.Message);
      return new dbResult("FAILURE", "UNDERLYING", ex.Message);
    }
  }

  public override dbResult DoAction(string action, string id, dbPacket vars)
  {
    if (action == "")
    {
      AddLogRow("DoAction failed because action was not specified");
      return new dbResult("FAILURE", "MISSINGPARAMETER", "Action must be specified");
    }
    switch (action.ToLower())
    {
      case "showcontact":
        if (id == "")
        {
          AddLogRow("DoAction failed because id was not specified");
          return new dbResult("FAILURE", "MISSINGPARAMETER", "Id must be specified");
        }
        return actShowContact(id, vars);
    }
    AddLogRow("DoAction failed because don't know how to '" + action + "'");
    return new dbResult("FAILURE", "NOTAVAILABLE", "");
  }

  /// <summary>
  /// Get contact data using the access addIn.
  /// </summary>
  /// <param name="type"></param>
  /// <param name="id"></param>
  /// <returns></returns>
  public override dbResult GetContactData(string type, string id, dbPacket vars)
  {
    if (type.ToLower() != "contact")
    {
      AddLogRow("GetContactData failed because type '" + type + "' is not supported");
      return new dbResult("FAILURE", "NOTAVAILABLE", "");
    }
    if (m_config == null)
    {
      AddLogRow("GetContactData failed because configuration has not been set");
      return new dbResult("FAILURE", "NODATA", "Configuration has not been set");
    }
    if (id == "")
    {
      AddLogRow("GetContactData failed because id was not specified");
      return new dbResult("FAILURE", "MISSINGPARAMETER", "Id must be specified");
    }
    if (mreUnloaded.WaitOne(0, true))
    {
      dbResult res = Load();
      if (!res.Success) { return res; }
    }

    string query = m_config.get_Value("Query", "").ToString();
    OleDbCommand odc = null;
    try
    {
      if (odcDatabase.State == System.Data.ConnectionState.Closed) { odcDatabase.Open(); }
      odc = odcDatabase.CreateCommand();

      foreach (dbPacket dbPacketField in m_config.SubPackets)
      {
        if (dbPacketField.Name == "field" && dbPacketField.get_Attribute("name", "") == "Id")
        {
          if (query.ToUpper().Contains(" WHERE "))
          {
            query += " AND ";
          }
          else
          {
            query += " WHERE ";
          }
          query += (dbPacketField.InnerText.StartsWith("[") ? "" : "[") + dbPacketField.InnerText + (dbPacketField.InnerText.EndsWith("]") ? " = " : "] = ") + "@id";
          odc.Parameters.AddWithValue("@id", Convert.ChangeType(id, Type.GetType(dbPacketField.get_Attribute("type", "System.String"))));
          break;
        }
      }

      odc.CommandText = query;
      using (OleDbDataReader odr = odc.ExecuteReader(System.Data.CommandBehavior.SingleRow))
      {
        if (odr.Read())
        {
          return new dbResult("SUCCESS", getContactForCache(odr));
        }
        else
        {
          AddLogRow("GetContactData failed because query returned no rows");
          return new dbResult("FAILURE", "NODATA", "Contact not found");
        }
      }

    }
    catch (Exception ex)
    {
      AddLogRow("GetContactData failed. Exception: " + ex.Message);
      return new dbResult("FAILURE", "UNDERLYING", ex.Message);
    }
    finally
    {
      if (odc != null) { odc.Dispose(); }
    }
  }
}
}
