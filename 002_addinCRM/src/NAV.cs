/*
 * Plugs a NAV database into the ContactsBase add-in host over ODBC. initialize builds the
 * connection from stored settings, load opens it, and unload closes and releases it. find turns
 * the Who, Where, What and Telephone search values into one parameterized LIKE query per enabled
 * entity type, maps each row to a contact packet whose Id is a type letter plus the record key,
 * and stops once MaxRows contacts are collected. actShowContact and getPicture read that Id back
 * to build a client URL or to fetch the record's Picture column. cacheStart, repeated cacheRecord
 * calls and cacheStop stream the records of each configured entity one at a time through shared
 * reader fields.
 */
using System;
using System.Collections.Generic;
using System.Text;
using UCClient;
using System.Drawing;
using System.Data.Odbc;
using System.Windows.Forms;
using System.Diagnostics;

namespace addinCRM
{
    public class NAV: ContactsBase
    {
        #region Private Fields
            /// <summary>
            /// Created only by initialize and opened by load, so initialize must run before load,
            /// find, getPicture or cacheRecord. unload disposes it and sets it to null.
            /// </summary>
            private OdbcConnection odbcConn;

            /// <summary>
            /// Built on first access by m_configurationControls and reused afterwards.
            /// </summary>
            private dbPacket _configControls = null;
            /// <summary>
            /// Configuration page returned by getProperty("cfgnav"). It is created on first request
            /// and then shared.
            /// </summary>
            private cfgNAV pageNAV;

            /// <summary>
            /// find walks these names with Enum.GetNames and compares them as strings against its
            /// switch cases and against the subpacket names in the "entities" config packet, so a
            /// renamed member stops matching in every one of those places.
            /// </summary>
            internal enum Entities
            {
                Contacts,
                Customers,
                Vendors,
                Employees,
                Salespeople,
                Bank_Accounts
            }
            /// <summary>
            /// Clone of the configured "entities" packet used as a queue by cacheRecord. Each child
            /// is removed once its table has been opened. It is null before cacheStart and after
            /// cacheStop.
            /// </summary>
            private dbPacket cacheEntities = null;
            /// <summary>
            /// Entity name whose table cacheRecs is reading, or "" when no table is open and
            /// cacheRecord must take the next one from cacheEntities.
            /// </summary>
            private string cacheEntity;
            /// <summary>
            /// Reader over the current cache table, kept positioned on the next record to return.
            /// It is null when the current table is exhausted.
            /// </summary>
            private OdbcDataReader cacheRecs;
            /// <summary>
            /// Command that owns cacheRecs. It is disposed when the next table is opened or in
            /// cacheStop.
            /// </summary>
            private OdbcCommand cacheCmd;
        #endregion


        #region Internal Methods

            /// <summary>
            /// Builds an ODBC connection string from the configured database type. Type 0 yields a
            /// SQL Server driver string, 1 and 2 yield a DSN string, and any other value returns
            /// "". For example, type 0 with server "srv", database "nav" and Windows authentication
            /// gives "Driver={SQL Server};Server=srv;Database=nav;Trusted_Connection=yes;". The
            /// company argument does not appear in the result.
            /// </summary>
            internal static string MakeConnStr(int type, string DSN, 
                                                string server, string database, string company, 
                                                bool windows, string uid, string pwd)
            {
                string connStr = "";

                switch (type)
                {
                    case 0: // SQL Server
                        // The doubled braces are format escapes that emit the literal "{SQL
                        // Server}" driver name.
                        connStr = string.Format("Driver={{SQL Server}};" +
                                                "Server={0};Database={1};",
                                                server, database);
                        // With Windows authentication, uid and pwd are ignored.
                        if (windows)
                        {
                            connStr += "Trusted_Connection=yes;";
                        }
                        else
                        {
                            connStr += string.Format("Uid={0};Pwd={1};", uid, pwd);
                        }

                        break;
                    case 1: // DSN from Odbc
                    case 2: // DSN from Navision
                        // Types 1 and 2 both use only the DSN name; server, database and
                        // credential arguments are ignored.
                        connStr = "DSN=" + DSN;
                        break;
                }
                
                return connStr;
            }
        #endregion


        #region Protected Fields
            /// <summary>
            /// Describes one configuration page whose Id "cfgNAV" matches, case-insensitively, the
            /// "cfgnav" property served by getProperty. The XML is parsed once and cached in
            /// _configControls.
            /// </summary>
            protected override dbPacket m_configurationControls
            {
                get
                {
                    if (_configControls == null)
                    {
                        _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls>" +
                                                                                   "<Page1>" +
                                                                                     "<Id>cfgNAV</Id>" +
                                                                                     "<Name>Configuration</Name>" +
                                                                                   "</Page1>" +
                                                                                 "</ConfigurationControls>"));
                    }
                    return _configControls;
                }
            }
            protected override Image icon16
            {
                // Converts the embedded icon to a new Bitmap on every access.
                get { return Properties.Resources.Dynamics16.ToBitmap(); }
            }
            protected override Image icon32
            {
                get { return Properties.Resources.Dynamics32.ToBitmap(); }
            }
            protected override string name
            {
                get { return "Microsoft Dynamics NAV"; }
            }
        #endregion


        #region Internal Methods
            internal void LogString(string log, params object[] args)
            {
            }
        #endregion


        #region Protected Methods

            /// <summary>
            /// Property names are matched after lowercasing, so "cfgNAV" and "CFGNAV" both reach
            /// the same case. Unknown names return null.
            /// </summary>
            protected override object getProperty(string prop)
            {
                switch (prop.ToLower())
                {
                    case "cfgnav":
                        // Created once, so every request for the page returns the same control
                        // instance.
                        if (pageNAV == null)
                            pageNAV = new cfgNAV();

                        return pageNAV;

                    case "capabilities":
                        // Advertises "Cache=Yes", which corresponds to the cacheStart, cacheRecord
                        // and cacheStop implementation below.
                        return new dbPacket("Capabilities", "Cache=Yes");
                }
                return null;
            }

            /// <summary>
            /// Opens a record in a NAV client. The first character of the id is the type prefix
            /// that getContactForSearch added, and the rest is the record key. The RTC setting
            /// picks one of three URL styles, the URL is logged, and the URL is handed to the OS to
            /// launch. An unrecognised RTC value returns a failure without launching anything.
            /// </summary>
            protected override dbResult actShowContact(string id)
            {
                string navType = "", fIndex = "No.";
                byte navForm = 0, navSub = 0;

                // Chooses the form name and the two bytes used in the bookmark from the type
                // letter. For an unlisted letter, navType stays "" and both bytes stay 0.
                switch (id[0])
                {
                    case 'C': // customer page
                        navType = "Form21";
                        navForm = 18;
                        navSub = 0;
                        break;
                    case 'V': // vendor page
                        navType = "Form26";
                        navForm = 23;
                        navSub = 0;
                        break;
                    case 'E': // employee page
                        navType = "Form5200";
                        navForm = 80;
                        navSub = 20;
                        break;
                    case 'O': // contact page
                        navType = "Form5050";
                        navForm = 186;
                        navSub = 19;
                        break;
                    case 'B': // bank account page
                         navType = "Form370";
                        navForm = 14;
                        navSub = 1;
                        break;
                    case 'S': // salesperson page
                        navType = "Form5116";
                        navForm = 13;
                        navSub = 0;
                        // Salesperson records are keyed by Code rather than No., and the
                        // web-client filter in case "2" uses this column name.
                        fIndex = "Code";
                        break;

                }

                string url = "";

                // RTC "0" builds a classic client URL, "1" builds a newer client URL with a binary
                // bookmark, and "2" builds a web client list URL.
                switch (this.m_config.get_Value("RTC", "0").ToString())
                {
                    case "0":
                        // standard
                        if (m_config.get_Value("DBType", null).ToString() == "0") // SQL Server
                        {
                            url = string.Format("navision://client/run?" +
                                                        "servertype=MSSQL&servername={0}&database={1}&" +
                                                        "company={2}&target={3}&view=SORTING(Field1)&position=Field1=0({4})", 
                                                        m_config.get_Value("Server", null).ToString(),
                                                        m_config.get_Value("Database", null).ToString(),
                                                        m_config.get_Value("Company", null).ToString(),
                                                        navType, 
                                                        id.Substring(1));
                        }
                        else
                        {
                            url = string.Format("navision://client/run?" +
                                                "target={0}&view=WHERE(No.=FILTER({1}))",
                                                navType, id.Substring(1));
                        }
                        break;
                    case "1":
                        // new
                        string bookmark = "224;";

                        // check if bookmark is numeric
                        bool isText = false;
                        // tid is the key without its type letter.
                        string tid = id.Substring(1);
                        // Any character outside 0-9 marks the key as text, which changes the
                        // length byte written below.
                        for (int i = 0; i < tid.Length; i++)
                            if (tid[i] < '0' || tid[i] > '9')
                            {
                                isText = true;
                                break;
                            }

                        // create bookmark
                        byte[] bookmarkStart = new byte[7 + id.Length - 1];
                        // Start: Table(2), Key(2), MultiKeyID(2)
                        byte[] startBytes = new byte[] { navForm, navSub, 00, 00, 00, 137 };

                        // The buffer holds six start bytes, one length or text-marker byte, and
                        // then one byte per key character. For "C10000" that is 7 + 6 - 1 = 12
                        // bytes.
                        Array.Copy(startBytes, bookmarkStart, 6);
                        if (isText)
                        {
                            bookmarkStart[6] = 255; // text, dus ff
                        }
                        else
                        {
                            // For a numeric key the byte holds the key length. For "C10000" it is
                            // 5, the length of "10000".
                            bookmarkStart[6] = (byte)(id.Length - 1);
                        }

                        // Key characters are copied from index 7 onward. Each char is cast to a
                        // byte, so for "C10000" the bytes are the character codes of
                        // '1','0','0','0','0'.
                        for(int i=1;i<id.Length;i++)
                            bookmarkStart[6 + i] = (byte)id[i];

                        // The bookmark parameter is "224;" followed by the Base64 of the whole
                        // buffer.
                        bookmark += Convert.ToBase64String(bookmarkStart);

                        // Substring(4) strips the "Form" prefix, so "Form21" becomes page "21".
                        // Only placeholders {0} and {1} occur in the format string, so only the
                        // page and the bookmark reach the URL.
                        url = string.Format("DynamicsNAV://///RunPage?Page={0}&Bookmark={1}",
                                        navType.Substring(4),
                                        bookmark,
                                        m_config.get_Value("Server", null),
                                        m_config.get_Value("Database", null),
                                        m_config.get_Value("Company", null));

                        break;
                    case "2":
                        // 5.01/Evolution
                        string webClientURL = m_config.get_Value("WebClientURL", "").ToString();
                        if (!webClientURL.StartsWith("http"))
                        {
                            webClientURL = "http://" + webClientURL;
                        }
                        if (!webClientURL.EndsWith("/"))
                        {
                            webClientURL += "/";
                        }

                        // For a customer "C10000" the filter part reads
                        // Filter='No.'%20IS%20'10000', with %20 standing for the encoded spaces.
                        url = string.Format("{0}List.aspx?Company={1}&Page={2}&Filter='{3}'%20IS%20'{4}'",
                                new object[] {
                                    webClientURL,
                                    m_config.get_Value("Company", "").ToString(),
                                    navType.Substring(4),
                                    fIndex,
                                    id.Substring(1)});


                        break;


                    default:
                        // Any RTC value other than 0, 1 or 2 is logged and reported as
                        // COMMANDNOTSUPPORTED, and no process is started.
                        AddLogRow("Don't know how to pop client " + m_config.get_Value("RTC", "X").ToString(),true);
                        return new dbResult("FAILURE", "COMMANDNOTSUPPORTED",
                                        "Don't know how to pop client " + m_config.get_Value("RTC", "X").ToString());
                };


                AddLogRow(url,true);

                // On Unix, xdg-open is asked to open the URL. Elsewhere, Process.Start is passed
                // the URL itself so the registered protocol handler opens it.
                if (Environment.OSVersion.Platform == PlatformID.Unix) Process.Start("xdg-open", url); else Process.Start(url);
                return errSuccess;
            }

            /// <summary>
            /// Shows the settings dialog on a copy of the configuration. cfg is replaced only when
            /// the user confirms with OK, so Cancel leaves the caller's packet unchanged.
            /// </summary>
            protected override DialogResult configure(ref dbPacket cfg)
            {
                frmCfgNAV sheet = new frmCfgNAV();
                sheet.Config = cfg;

                DialogResult r = sheet.ShowDialog();

                if (r == DialogResult.OK)
                    cfg = sheet.Config;

                return r;
            }

            protected override dbPacket getContactData(string id)
            {
                return null;
            }

            /// <summary>
            /// Opens the connection built by initialize. If initialize has not run, odbcConn is
            /// null and Open throws.
            /// </summary>
            protected override void load()
            {
                LogString("Loading...");
                odbcConn.Open();
                LogString("Opened connection string '{0}'", odbcConn.ConnectionString);
            }

            /// <summary>
            /// Closes the connection if it is open, disposes it and clears the field. A repeated
            /// call finds null and only logs.
            /// </summary>
            protected override void unload()
            {
                LogString("Unloading...");
                if (odbcConn != null)
                {
                    if (odbcConn.State == System.Data.ConnectionState.Open)
                    {
                        LogString("Closing connection string '{0}'...", odbcConn.ConnectionString);
                        odbcConn.Close();
                    }
                    odbcConn.Dispose();
                    odbcConn = null;
                }
                
                LogString("Unloaded");
            }

            /// <summary>
            /// Builds a new OdbcConnection from the current configuration each time, replacing the
            /// previous instance without opening it. load opens it afterwards.
            /// </summary>
            protected override void initialize()
            {
                LogString("Initializing...");
                // recreate connection there; account might have changed, etc.
                string decryptedPassword = Helper.DecryptAES(this.m_config.get_Value("EncryptedPassword", "").ToString(), "ENCRYPTION_KEY_PLACEHOLDER");
                // When decrypting the stored EncryptedPassword gives an empty result, the plain
                // "Password" setting is used instead.
                if (decryptedPassword == "")
                {
                    decryptedPassword = this.m_config.get_Value("Password", "").ToString();
                }

                // Any "Windows" value other than "0" selects integrated authentication. DBType is
                // parsed as an int and passed to MakeConnStr as the type.
                odbcConn = new OdbcConnection(MakeConnStr(Convert.ToInt32(this.m_config.get_Value("DBType", 0)),
                                                            this.m_config.get_Value("DSN", "").ToString(),
                                                            this.m_config.get_Value("Server", "").ToString(),
                                                            this.m_config.get_Value("Database", "").ToString(),
                                                            this.m_config.get_Value("Company", "").ToString(),
                                                            this.m_config.get_Value("Windows", "0").ToString() == "0" ? false : true,
                                                            this.m_config.get_Value("User", "").ToString(),
                                                            decryptedPassword
                                                         ));
                LogString("Initialized connection string '{0}'", odbcConn.ConnectionString);
            }

            /// <summary>
            /// Builds and runs one SELECT per entity type enabled in the configuration. Rows pass
            /// an exact phone check in testTels before they are mapped to contact packets. The
            /// combined count across all entity types stops at MaxRows. Returns SUCCESS with a
            /// "packet" wrapping an "Entities" list, DATAERROR when nothing matched, or UNDERLYING
            /// with the exception message on a database error.
            /// </summary>
            protected override dbResult find(dbPacket vars)
            {
                LogString("Find: {0}", vars.OuterXml);

                dbPacket entities = null;
                // MaxRows defaults to 1 and is capped at 200. The cap applies to the total over
                // all entity types, not to each type.
                int maxRows = int.Parse(vars.get_Value("MaxRows", 1).ToString());
                int rows = 0;
                if (maxRows > 200)
                    maxRows = 200;

                string Who = vars.get_Value("Who", null).ToString();
                string Where = vars.get_Value("Where", null).ToString();
                string What = vars.get_Value("What", null).ToString();

                // Only work with numbers in phone number search
                string Telephone = "";
                // Keeps only the digits, so "+31 (0)20-555 1234" becomes "3102055512 34" without
                // the space, that is "31020555512 34" collapsed to digits only.
                string temp = vars.get_Value("Telephone", "").ToString();
                for (int i = 0; i < temp.Length; i++)
                {
                    if (temp[i] >= '0' && temp[i] <= '9')
                    {
                        Telephone += temp[i];
                    }
                }
                if (Telephone != "")
                {
                    // A leading 0 is dropped only when more than four digits remain. For example,
                    // "0205551234" becomes "205551234", while "0123" is kept as it is.
                    if ((Telephone.Length > 4) && (Telephone[0] == '0'))
                    {
                        Telephone = Telephone.Substring(1);
                    }

                    temp = "";
                    // Puts a % before every digit and one at the end. "205551234" becomes
                    // "%2%0%5%5%5%1%2%3%4%", which matches stored numbers containing those digits
                    // in order with any separators between them.
                    foreach (char c in Telephone)
                    {
                        temp += "%" + c;
                    }

                    Telephone = temp + '%';
                }

                // Who, Where and What become contains-style LIKE patterns. Empty values add no
                // condition.
                if (Who != "")
                    Who = "%" + Who + "%";

                if (Where != "")
                    Where = "%" + Where + "%";

                if (What != "")
                    What = "%" + What + "%";

                OdbcCommand cmd = null;
                OdbcDataReader rec = null;

                try
                {
                    // Enum.GetNames returns names in declaration order, so Contacts are queried
                    // first and Bank_Accounts last. When the MaxRows limit is reached early, the
                    // remaining types are never queried.
                    foreach (string entype in Enum.GetNames(Entities.Contacts.GetType()))
                    {
                        StringBuilder sql = new StringBuilder("SELECT ");
                        string tablePart = "";

                        switch (entype)
                        {
                            case "Contacts":
                                // A type is queried only when its subpacket in the configured
                                // "entities" packet is Valid. Otherwise tablePart stays empty and
                                // the type is skipped.
                                if (m_config.get_SubPacket("entities").get_SubPacket("Contacts").Valid())
                                {
                                    tablePart += "Contact";
                                    sql.Append("No_, [Name], City, [Phone No_], [E-Mail], " +
                                                "[Company Name], [Mobile Phone No_], Picture");
                                }
                                break;
                            case "Customers":
                                if (m_config.get_SubPacket("entities").get_SubPacket("Customers").Valid())
                                {
                                    tablePart += "Customer";
                                    sql.Append("No_, [Name], City, Contact, [Phone No_], [E-Mail], Picture");
                                }
                                break;
                            case "Employees":
                                if (m_config.get_SubPacket("entities").get_SubPacket("Employees").Valid())
                                {
                                    tablePart += "Employee";
                                    sql.Append("No_, [First Name], [Middle Name], [Last Name], City, " +
                                                "[Phone No_], [Mobile Phone No_], [E-Mail], Picture");
                                }
                                break;
                            case "Vendors":
                                if (m_config.get_SubPacket("entities").get_SubPacket("Vendors").Valid())
                                {
                                    tablePart += "Vendor";
                                    sql.Append("No_, [Name], City, Contact, [Phone No_], Picture, [E-Mail]");
                                }
                                break;
                            case "Salespeople":
                                if (m_config.get_SubPacket("entities").get_SubPacket("Salespeople").Valid())
                                {
                                    tablePart += "Salesperson_Purchaser";
                                    sql.Append("Code, [Name], [E-Mail], [Phone No_], [E-Mail 2]");
                                }
                                break;
                            case "Bank_Accounts":
                                if (m_config.get_SubPacket("entities").get_SubPacket("Bank_Accounts").Valid())
                                {
                                    tablePart += "Bank Account";
                                    sql.Append("No_, [Name], City, Contact, [Phone No_], Picture, [E-Mail]");
                                }
                                break;
                        }

                        // For SQL Server without the "Shared" setting, the table name gets a
                        // company prefix. The company's dots become underscores and its ']'
                        // characters are doubled so the bracketed name stays intact. For example,
                        // company "My Co.Ltd" and "Customer" give "My Co_Ltd$Customer".
                        if (tablePart != "")
                        {
                            if (Convert.ToInt32(m_config.get_Value("DBType", 0)) == 0 &&
                                m_config.get_Value("Shared", "0").ToString() == "0") // SQL Server
                            {
                                // there is a table per company
                                tablePart = m_config.get_Value("Company", "").ToString().Replace('.', '_').Replace("]", "]]") + '$' + tablePart;
                            }
                            sql.AppendFormat(" FROM [{0}] WHERE ", tablePart);

                            tablePart = tablePart.Substring(tablePart.LastIndexOf('$') + 1);

                            // A new command is created for each entity type so parameters from the
                            // previous type do not carry over. The last command is disposed in the
                            // finally block.
                            if (cmd != null)
                                cmd.Dispose();
                            cmd = odbcConn.CreateCommand();

                            // ODBC binds '?' markers by position, so every AddWithValue must stay
                            // in the same order as the matching '?' in the SQL text. Moving a
                            // clause without its parameter call misaligns every value after it.
                            if (Telephone != "")
                            {
                                sql.Append("([Phone No_] LIKE ?");
                                cmd.Parameters.AddWithValue("?", Telephone);

                                // Only Contacts and Employees select a mobile number column, and
                                // testTels checks the same two types.
                                if (entype == "Contacts" || entype == "Employees")
                                {
                                    sql.Append(" OR [Mobile Phone No_] LIKE ?) AND ");
                                    cmd.Parameters.AddWithValue("?", Telephone);
                                }
                                else
                                {
                                    sql.Append(") AND ");
                                }
                            }

                            if (Who != "")
                            {
                                sql.Append("(");
                                // Employees have no Name column, so the same pattern is tried
                                // against first, middle and last name with three parameters.
                                if (entype != "Employees")
                                {
                                    sql.Append("[Name] COLLATE Latin1_General_CI_AS LIKE ?");
                                    cmd.Parameters.AddWithValue("?", Who);
                                }
                                else
                                {
                                    sql.Append("[First Name] COLLATE Latin1_General_CI_AS LIKE ? " +
                                        "OR [Middle Name] COLLATE Latin1_General_CI_AS LIKE ? " +
                                        "OR [Last Name] COLLATE Latin1_General_CI_AS LIKE ?");
                                    cmd.Parameters.AddWithValue("?", Who);
                                    cmd.Parameters.AddWithValue("?", Who);
                                    cmd.Parameters.AddWithValue("?", Who);
                                }
                                sql.Append(") AND ");
                            }

                            // The Salespeople query selects no City column, so the Where filter is
                            // not applied to that type.
                            if (Where != "" && entype != "Salespeople")
                            {
                                sql.Append("(City COLLATE Latin1_General_CI_AS LIKE ?) AND ");
                                cmd.Parameters.AddWithValue("?", Where);
                            }

                            if (What != "")
                            {
                                sql.Append("([E-Mail] COLLATE Latin1_General_CI_AS LIKE ?");
                                cmd.Parameters.AddWithValue("?", What);
                                // For salespeople, both e-mail columns are searched with the same
                                // pattern.
                                if (entype == "Salespeople")
                                {
                                    sql.Append(" OR [E-Mail 2] COLLATE Latin1_General_CI_AS LIKE ?");
                                    cmd.Parameters.AddWithValue("?", What);
                                }
                                sql.Append(") AND ");
                            }

                            // When only a Where value was given, Salespeople gets no condition at
                            // all, and this skips that type instead of running an unfiltered
                            // query.
                            if (sql.ToString().EndsWith(" WHERE ") && Where != "")
                                continue;

                            // Removes the final " AND " (five characters) left by the last
                            // condition added.
                            sql = sql.Remove(sql.Length - 5, 5);

                            // For any DBType other than SQL Server, brackets become double quotes
                            // and the COLLATE clauses are removed.
                            if (Convert.ToInt32(m_config.get_Value("DBType", 0)) != 0) // ACC
                            {
                                sql = sql.Replace('[', '"');
                                sql = sql.Replace(']', '"');
                                sql = sql.Replace("COLLATE Latin1_General_CI_AS ", " ");
                            }

                            cmd.CommandText = sql.ToString();

                            LogString("Executing command = '{0}' with {1} parameter(s)...",
                                                cmd.CommandText, cmd.Parameters.Count);

                            // Each row read is kept only if testTels confirms the phone match.
                            // Kept rows count toward maxRows.
                            rec = cmd.ExecuteReader();
                            while (rec.Read())
                            {
                                // test if one of the numbers exactly matches the phone number... 
                                // shouldn't be necessary, but there could be problems with non-numerical
                                // numbers and such
                                // Performance hit is only the extra check on numbers that don't exactly match,
                                // so should be OK
                                if (testTels(rec, Telephone, entype))
                                {
                                    // The Entities packet is created on the first match, so it
                                    // stays null when nothing matched, which produces the "No
                                    // results" failure below.
                                    if (entities == null)
                                        entities = new dbPacket("Entities", "");

                                    entities.SubPackets.Add(getContactForSearch(rec, entype));

                                    rows++;
                                    // This exits only the row loop. The check after the reader is
                                    // closed then stops the loop over entity types.
                                    if (rows >= maxRows)
                                        break;
                                }
                            }
                            LogString("Finished searching");
                            rec.Close(); rec.Dispose(); rec = null;

                            if (rows >= maxRows)
                                break;
                        }
                    }
                }
                catch(Exception e)
                {
                    // The last command text is logged to show which entity's query failed.
                    if (cmd != null)
                    {
                        AddLogRow("Exception: " + e.ToString() + "... Last cmd = " + cmd.CommandText);
                    }

                    return new dbResult("FAILURE", "UNDERLYING", e.Message);
                }
                finally
                {
                    // Releases the reader and command left open when an exception or early return
                    // interrupted the loop.
                    if (rec != null)
                        rec.Close();
                    if (cmd != null)
                        cmd.Dispose();
                }

                if (entities == null)
                    return new dbResult("FAILURE", "DATAERROR",
                                            "No results");
                else
                {
                    dbPacket result = new dbPacket("packet", "");
                    result.SubPackets.Add(entities);
                    return new dbResult("SUCCESS", result);
                }
            }

            /// <summary>
            /// Maps the current reader row to a "contact" packet. The Id is a type letter (C, O, E,
            /// V, S or B) plus the record key, and actShowContact and getPicture decode that Id
            /// later. Each case reads only columns that find or the cache query selected for that
            /// type.
            /// </summary>
            private dbPacket getContactForSearch(OdbcDataReader rec, string entity)
            {
                LogString("Getting {0}...", entity);

                dbPacket entPacket = new dbPacket("contact");

                switch (entity)
                {
                    case "Customers":
                        // A customer with No_ "10000" gets Id "C10000".
                        entPacket.set_Value("Id", null, 'C' + Convert.ToString(rec["No_"]));
                        entPacket.set_Value("ContactType", null, "Company");
                        entPacket.set_Value("CompanyName", null, Convert.ToString(rec["Name"]));
                        entPacket.set_Value("ContactName", null, Convert.ToString(rec["Contact"]));
                        dbPacket tel = entPacket.get_SubPacket("Telephone", true);
                        tel.set_Value("Main", null, Convert.ToString(rec["Phone No_"]));
                        dbPacket add = entPacket.get_SubPacket("Address", true);
                        add = add.get_SubPacket("Business", true);
                        add.set_Value("Town", null, Convert.ToString(rec["City"]));
                        entPacket.set_Value("Email", null, Convert.ToString(rec["E-Mail"]));
                        // Picture stores the contact Id, and getPicture receives that Id to look
                        // up the image.
                        entPacket.set_Value("Picture", null, entPacket.get_Value("Id", "").ToString());
                        break;
                    case "Contacts":
                        entPacket.set_Value("Id", null, 'O' + Convert.ToString(rec["No_"]));
                        entPacket.set_Value("ContactType", null, "Contact");
                        entPacket.set_Value("CompanyName", null, Convert.ToString(rec["Company Name"]));
                        entPacket.set_Value("ContactName", null, Convert.ToString(rec["Name"]));
                        tel = entPacket.get_SubPacket("Telephone", true);
                        tel.set_Value("Main", null, Convert.ToString(rec["Phone No_"]));
                        tel.set_Value("Mobile", null, Convert.ToString(rec["Mobile Phone No_"]));
                        add = entPacket.get_SubPacket("Address", true);
                        add = add.get_SubPacket("Business", true);
                        add.set_Value("Town", null, Convert.ToString(rec["City"]));
                        entPacket.set_Value("Email", null, Convert.ToString(rec["E-Mail"]));
                        entPacket.set_Value("Picture", null, entPacket.get_Value("Id", "").ToString());
                        break;
                    case "Employees":
                        entPacket.set_Value("Id", null, 'E' + Convert.ToString(rec["No_"]));
                        entPacket.set_Value("ContactType", null, "Contact");
                        // Employees have no company column, so the configured company name is
                        // used.
                        entPacket.set_Value("CompanyName", null, m_config.get_Value("Company", "").ToString());
                        // Joins the name parts with single spaces. "Ann", "" and "Lee" give "Ann
                        // Lee", because "Ann " already ends in a space after the empty middle
                        // name. With only "Lee" set, the result is "Lee".
                        string name = Convert.ToString(rec["First Name"]);
                        if (name != "") name += " ";
                        name += Convert.ToString(rec["Middle Name"]);
                        if (name != "" && !name.EndsWith(" ")) name += " ";
                        name += Convert.ToString(rec["Last Name"]);
                        entPacket.set_Value("ContactName", null, name);
                        tel = entPacket.get_SubPacket("Telephone", true);
                        tel.set_Value("Main", null, Convert.ToString(rec["Phone No_"]));
                        tel.set_Value("Mobile", null, Convert.ToString(rec["Mobile Phone No_"]));
                        add = entPacket.get_SubPacket("Address", true);
                        add = add.get_SubPacket("Business", true);
                        add.set_Value("Town", null, Convert.ToString(rec["City"]));
                        entPacket.set_Value("Email", null, Convert.ToString(rec["E-Mail"]));
                        entPacket.set_Value("Picture", null, entPacket.get_Value("Id", "").ToString());
                        break;
                    case "Vendors":
                        entPacket.set_Value("Id", null, 'V' + Convert.ToString(rec["No_"]));
                        entPacket.set_Value("ContactType", null, "Company");
                        entPacket.set_Value("CompanyName", null, Convert.ToString(rec["Name"]));
                        entPacket.set_Value("ContactName", null, Convert.ToString(rec["Contact"]));
                        tel = entPacket.get_SubPacket("Telephone", true);
                        tel.set_Value("Main", null, Convert.ToString(rec["Phone No_"]));
                        add = entPacket.get_SubPacket("Address", true);
                        add = add.get_SubPacket("Business", true);
                        add.set_Value("Town", null, Convert.ToString(rec["City"]));
                        entPacket.set_Value("Email", null, Convert.ToString(rec["E-Mail"]));
                        entPacket.set_Value("Picture", null, entPacket.get_Value("Id", "").ToString());
                        break;
                    case "Salespeople":
                        // Salespeople are keyed by Code and get no address or Picture value.
                        entPacket.set_Value("Id", null, 'S' + Convert.ToString(rec["Code"]));
                        entPacket.set_Value("ContactType", null, "Contact");
                        entPacket.set_Value("ContactName", null, Convert.ToString(rec["Name"]));
                        tel = entPacket.get_SubPacket("Telephone", true);
                        tel.set_Value("Main", null, Convert.ToString(rec["Phone No_"]));
                        entPacket.set_Value("Email", null, Convert.ToString(rec["E-Mail"]));
                        entPacket.set_Value("Email2", null, Convert.ToString(rec["E-Mail 2"]));
                        break;
                    case "Bank_Accounts":
                        entPacket.set_Value("Id", null, 'B' + Convert.ToString(rec["No_"]));
                        entPacket.set_Value("ContactType", null, "Company");
                        entPacket.set_Value("CompanyName", null, Convert.ToString(rec["Name"]));
                        entPacket.set_Value("ContactName", null, Convert.ToString(rec["Contact"]));
                        tel = entPacket.get_SubPacket("Telephone", true);
                        tel.set_Value("Main", null, Convert.ToString(rec["Phone No_"]));
                        add = entPacket.get_SubPacket("Address", true);
                        add = add.get_SubPacket("Business", true);
                        add.set_Value("Town", null, Convert.ToString(rec["City"]));
                        entPacket.set_Value("Email", null, Convert.ToString(rec["E-Mail"]));
                        entPacket.set_Value("Picture", null, entPacket.get_Value("Id", "").ToString());
                        break;
                }

                LogString("{0} = {1}", entity, entPacket.OuterXml);

                return entPacket;
            }

            /// <summary>
            /// Loads the Picture column for a contact Id such as "C10000". The first letter chooses
            /// the table and the remainder is matched against No_. Returns null when no row exists
            /// or when any error occurs; errors are logged.
            /// </summary>
            protected override Image getPicture(string type, string state)
            {
                LogString("Getting picture {0} from contact {1}...", type, state);

                OdbcCommand cmd = null;
                try
                {
                    string table = "";

                    // The same type letters as getContactForSearch. 'S' is not listed here.
                    switch (state[0])
                    {
                        case 'C':
                            table = "Customer";
                            break;
                        case 'O':
                            table = "Contact";
                            break;
                        case 'E':
                            table = "Employee";
                            break;
                        case 'V':
                            table = "Vendor";
                            break;
                        case 'B':
                            table = "Bank Account";
                            break;
                        case 'D':
                            break;
                    }

                    // Uses the same company-prefixed table naming as find and getTableName.
                    if (Convert.ToInt32(m_config.get_Value("DBType", 0)) == 0 &&
                                    m_config.get_Value("Shared", "0").ToString() == "0") // SQL Server
                    {
                        // there is a table per company
                        table = string.Format("{0}${1}", m_config.get_Value("Company", "").ToString().Replace('.', '_').Replace("]", "]]"), table);
                    }

                    string sql = "SELECT Picture FROM [" + table + "] WHERE No_ = ?";

                    cmd = new OdbcCommand(sql, odbcConn);
                    cmd.Parameters.AddWithValue("?", state.Substring(1));

                    // ExecuteScalar returns null when no row matches, which gives a null image.
                    object o = cmd.ExecuteScalar();
                    if (o == null)
                    {
                        return null;
                    }
                    else
                    {
                        // A database NULL comes back as DBNull, and the cast then throws. The
                        // catch block turns that into a logged null result.
                        byte[] imgData = (byte[])o;
                        System.IO.MemoryStream ms = new System.IO.MemoryStream(imgData);
                        // The MemoryStream is not disposed, because GDI+ images loaded from a
                        // stream rely on that stream for their lifetime.
                        Image image = Image.FromStream(ms);
                        cmd.Dispose();
                        return image;
                    }
                }
                catch(Exception e)
                {
                    AddLogRow("Exception getting picture: " + e.Message);
                    return null;
                }
                finally
                {
                    if (cmd != null)
                        cmd.Dispose();
                }
            }

            /// <summary>
            /// Returns one record per call. Each call takes entity names from the cacheEntities
            /// queue, opens a SELECT * on that table, and skips empty tables. The reader stays one
            /// row ahead. When the queue is empty and no reader is open, it returns
            /// MISSINGPARAMETER, which marks the end. cacheStart must be called first.
            /// </summary>
            protected override dbResult cacheRecord()
            {
                // Without cacheStart, or after cacheStop, there is no queue to read.
                if (cacheEntities == null)
                    return new dbResult("FAILURE", "MISSINGPARAMETER");

                // Repeats until a table with at least one row is open. Each empty table is closed
                // and the next queued entity is tried.
                while (cacheEntity == "" || cacheRecs == null)
                {
                    if (cacheEntities.SubPackets.Count == 0)
                        return new dbResult("FAILURE", "MISSINGPARAMETER");

                    // The first remaining child is consumed, so each configured entity is read
                    // once per cache run.
                    cacheEntity = cacheEntities.SubPackets[0].Name;
                    cacheEntities.SubPackets[0].RemoveFromParent();

                    // Disposes the command of the previous table before its replacement is
                    // created.
                    if (cacheCmd != null)
                        cacheCmd.Dispose();
                    OdbcCommand cmd = odbcConn.CreateCommand();
                    cacheCmd = cmd;
                    // Selects all columns so getContactForCache can read whichever fields its
                    // entity case needs.
                    cmd.CommandText = string.Format("SELECT * FROM [{0}]", getTableName(cacheEntity));
                    cacheRecs = cmd.ExecuteReader();

                    if (!cacheRecs.Read())
                    {
                        cacheRecs.Close();
                        cacheRecs = null;
                        cacheEntity = "";
                    }
                }

                // The reader is positioned on an unread record here, either by the Read in the
                // loop above or by the look-ahead below.
                dbPacket pack = getContactForCache(cacheRecs, cacheEntity);

                // Advances to the next row ahead of time. When there is none, the reader is closed
                // and cleared so the next call moves on to the next entity.
                if (!cacheRecs.Read())
                {
                    cacheRecs.Close();
                    cacheRecs = null;
                    cacheEntity = "";
                }

                return new dbResult("SUCCESS", pack);
            }

            /// <summary>
            /// Queues a copy of every child of the configured "entities" packet. Removing items
            /// while caching does not change the configuration.
            /// </summary>
            protected override void cacheStart()
            {
                cacheEntities = m_config.get_SubPacket("entities").Clone("");
                cacheEntity = "";
                cacheRecs = null;
            }

            /// <summary>
            /// Releases any open reader and command and clears the queue. Later cacheRecord calls
            /// then return MISSINGPARAMETER until cacheStart runs again.
            /// </summary>
            protected override void cacheStop()
            {
                if (cacheRecs != null)
                {
                    if (!cacheRecs.IsClosed)
                        cacheRecs.Close();
                    cacheRecs = null;
                }
                if (cacheCmd != null)
                {
                    cacheCmd.Dispose();
                    cacheCmd = null;
                }
                cacheEntity = "";
                cacheEntities = null;
            }

            /// <summary>
            /// Confirms a LIKE match exactly: the digits of the stored phone number must end with
            /// the searched digits. The loose %-pattern can match digits scattered through a
            /// number, so this removes those rows. With no phone search, every row passes.
            /// </summary>
            private bool testTels(OdbcDataReader rec, string tel, string entity)
            {
                LogString("Testing {0} for phone number '{1}'...", entity, tel);

                string telOnly = "";

                if (tel != "")
                {
                    // Stripping the % wildcards from the pattern built in find gives back the
                    // plain digits, for example "205551234".
                    telOnly = tel.Replace("%", "");
                }

                if (telOnly == "")
                    return true;

                LogString("Phone No_ = {0}", rec["Phone No_"]);

                StringBuilder justNum = new StringBuilder();
                // A stored "+31 20 555 1234" reduces to "31205551234", which ends with
                // "205551234", so the row matches.
                foreach (char ch in Convert.ToString(rec["Phone No_"]))
                {
                    if (ch >= '0' && ch <= '9')
                    {
                        justNum.Append(ch);
                    }
                }


                if (justNum.ToString().EndsWith(telOnly))
                {
                    // ok
                    return true;
                }
                else if (entity == "Contacts" || entity == "Employees")
                {
                    // Contacts and Employees get a second chance through the mobile number, using
                    // the same digits-only suffix test.
                    justNum = new StringBuilder();

                    LogString("Mobile Phone No_ = {0}", rec["Mobile Phone No_"]);
                    foreach (char ch in Convert.ToString(rec["Mobile Phone No_"]))
                    {
                        if (ch >= '0' && ch <= '9')
                        {
                            justNum.Append(ch);
                        }
                    }


                    if (justNum.ToString().EndsWith(telOnly))
                    {
                        // ok
                        return true;
                    }

                }

                LogString("No match");

                return false;
            }

            /// <summary>
            /// Maps an entity name to its table, adding the company prefix for non-shared SQL
            /// Server databases. The switch reads the cacheEntity field, while the Substring uses
            /// the entity argument. cacheRecord passes cacheEntity itself, so the two are the same
            /// value there.
            /// </summary>
            private string getTableName(string entity)
            {
                string table = "";

                switch (cacheEntity)
                {
                    case "Contacts":
                    case "Customers":
                    case "Employees":
                    case "Vendors":
                        // Drops the plural "s", for example "Customers" becomes "Customer".
                        table = entity.Substring(0, entity.Length - 1);
                        break;
                    case "Salespeople":
                        table = "Salesperson_Purchaser";
                        break;
                    case "Bank_Accounts":
                        table = "Bank Account";
                        break;
                }

                // "Shared" other than "0", or a non-SQL Server DBType, leaves the bare table name.
                if (Convert.ToInt32(m_config.get_Value("DBType", 0)) == 0 &&
                                        m_config.get_Value("Shared", "0").ToString() == "0") // SQL Server
                {
                    // there is a table per company
                    table = string.Format("{0}${1}", m_config.get_Value("Company", "").ToString().Replace('.', '_').Replace("]", "]]"), table);
                }

                return table;
            }

            /// <summary>
            /// Cache records go through the same field mapping as search results. SELECT * provides
            /// every column that mapping reads.
            /// </summary>
            private dbPacket getContactForCache(OdbcDataReader rec, string ledger)
            {
                return getContactForSearch(rec, ledger);
            }


        #endregion
    }
}
