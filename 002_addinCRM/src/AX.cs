/*
 * Connects a contact-lookup add-in to an AX SQL Server database and, on request, asks a running AX
 * client to display a record. initialize builds the SqlConnection from the stored configuration,
 * load opens it and unload closes it; find, actShowContact and the cache methods all run their
 * commands over that one shared connection. find builds a parameterised LIKE query per enabled
 * entity, then filters rows again in code by telephone digits before turning them into packets.
 * Each result carries an Id made of a one-letter type prefix plus the row's RECID, and
 * actShowContact decodes that prefix to pick the AX table. It sends that table to the client as an
 * autorun file over a named pipe. Caching walks the enabled entities one row per cacheRecord call,
 * keeping a reader open between calls.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using UCClient;
using System.Drawing;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using Microsoft.Win32.SafeHandles;

namespace addinCRM
{
    /// <summary>
    /// Every ContactsBase override here reads settings through m_config, so initialize must run
    /// before load, find or any cache call.
    /// </summary>
    public class AX : ContactsBase
    {
        /// <summary>
        /// Declaration order sets the order in which find searches entities. Each name must also
        /// match a case in BuildQuery and in getContactForSearch, and a child packet name under the
        /// "entities" configuration packet.
        /// </summary>
        internal enum Entities
        {
            Contacts,
            Customers,
            Vendors,
            Business_Relations,
            Bank_Accounts,
            Bank_Groups
        }

        /// <summary>
        /// Entity packets still waiting to be cached; cacheRecord consumes them from the front, and
        /// null means no cache run is active.
        /// </summary>
        UCClient.dbPacket cacheEntities;
        string cacheEntity;
        /// <summary>
        /// Reader kept open between cacheRecord calls and always positioned on the next row to
        /// return; null when the current entity is exhausted.
        /// </summary>
        SqlDataReader cacheRecs;
        /// <summary>
        /// Created by initialize, opened by load, closed and nulled by unload.
        /// </summary>
        SqlConnection sqlConn;

        UCClient.dbPacket _configControls;
        /// <summary>
        /// Built once on first access; the page Id "cfgAX" is the key getProperty answers with the
        /// configuration page.
        /// </summary>
        protected override UCClient.dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    _configControls = new UCClient.dbPacket(UCClient.XmlHelper.StringToElement(@"<ConfigurationControls><Page1><Id>cfgAX</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        cfgAX pageAX;
        /// <summary>
        /// Property names are matched case-insensitively by lowering them first, so "cfgAX" and
        /// "CFGAX" both return the same lazily created page; unknown names return null.
        /// </summary>
        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                case "cfgax":
                    if (pageAX == null) { pageAX = new cfgAX(); }
                    return pageAX;

                case "capabilities":
                    // Advertises Cache=Yes in the capabilities packet, alongside the cacheStart,
                    // cacheRecord and cacheStop overrides below.
                    return new dbPacket("Capabilities", "Cache=Yes");
            }
            return null;
        }

        protected override Image icon16 { get { return addinCRM.Properties.Resources.Dynamics16.ToBitmap(); } }
        protected override Image icon32 { get { return addinCRM.Properties.Resources.Dynamics32.ToBitmap(); } }

        protected override string name { get { return "Microsoft Dynamics AX"; } }

        /// <summary>
        /// The id is a type letter followed by a RECID, as produced by getContactForSearch, for
        /// example "C5637144576" for a customer row. The method writes an autorun XML file naming
        /// the table and RECID, then writes an AUTORUN_ command pointing at that file into the AX
        /// client's event pipe.
        /// </summary>
        protected override UCClient.dbResult actShowContact(string id)
        {
            // Updated before each step so the catch block can log which step threw.
            string call = "showing contact";
            try
            {
                call = "finding ax window";
                // Returns early without touching the database or pipe when no window whose class
                // matches AxMainFrame is found.
                IntPtr hAx = Helper.FindWindowRegex("", @"AxMainFrame", IntPtr.Zero);
                if (hAx == IntPtr.Zero)
                {
                    AddLogRow("Could not find AX window");
                    return new UCClient.dbResult("FAILURE", "NOTREADY", "AX does not appear to be running");
                }
                call = "bringing ax to front";
                Helper.BringToFront((int)hAx);

                call = "constructing pipe name";
                // The pipe name combines the configured DrillDownID (default "0") with the current
                // logon id, so it can only be opened when both match the pipe the running client
                // created.
                string pipeName = string.Format(@"\\.\pipe\Dynamics\Event\{0}{1}", ((string)(m_config.get_Value("DrillDownID", "0"))), Helper.ClsLookupAccountName.GetLogonId());
                call = "constructing temp file name";
                // A fixed name in the temp folder, so each call overwrites the previous file.
                string file = Path.Combine(Path.GetTempPath(), @"popAX.xml");

                call = "getting pop table";
                String table = "";
                String typeText = "";
                // id[0] throws on an empty id; that exception lands in the catch and is reported
                // as UNDERLYING.
                switch (id[0])
                {
                    case 'C':
                        { table = typeText = "CustTable"; break; }
                    case 'B':
                        { table = "BankAccountTable"; typeText = "BankAccountTableDetails"; break; }
                    case 'V':
                        { table = typeText = "VendTable"; break; }
                    case 'R':
                        { table = typeText = "SMMBusRelTable"; break; }
                    case 'P':
                        { table = typeText = "ContactPerson"; break; }
                    case 'G':
                        { table = typeText = "BankGroup"; break; }
                    // An 'L' id holds a business relation RECID, and its relationship type decides
                    // whether it opens as a customer, vendor or contact person.
                    case 'L':
                        {
                            call = "looking up ledger type";
                            String sql = "select SMMRELATIONSHIPTYPEID from SMMBUSRELTABLE where RECID = @RECID";
                            SqlCommand cmd = sqlConn.CreateCommand();
                            cmd.CommandText = sql;
                            cmd.Parameters.AddWithValue("@RECID", id.Substring(1));
                            SqlDataReader rec = cmd.ExecuteReader();
                            try
                            {
                                call = "reading ledger type";
                                // No row means the RECID does not exist in SMMBUSRELTABLE, so the
                                // method fails before writing any file.
                                if (!rec.Read())
                                {
                                    AddLogRow(string.Format("Ledger ({0}) not found in AX", id.Substring(1)));
                                    return errFAILURE;
                                }
                                String ledger = Convert.ToString(rec["SMMRELATIONSHIPTYPEID"]);
                                switch (ledger)
                                {
                                    case "1":
                                        { table = typeText = "CustTable"; break; }
                                    case "2":
                                        { table = typeText = "VendTable"; break; }
                                    case "4":
                                        { table = typeText = "ContactPerson"; break; }
                                    default:
                                        {
                                            // Logs the unknown type along with the hex code of its
                                            // first character; an empty ledger string would throw
                                            // here and reach the outer catch.
                                            AddLogRow(string.Format("Swap ledger type id unknown: {0} (0x{1})", ledger, ((int)ledger[0]).ToString("X")));
                                            return errFAILURE;
                                        }
                                }
                                // Leaves the switch from inside try; the finally still closes the
                                // reader before the file is written.
                                break;
                            }
                            finally
                            {
                                rec.Close();
                            }
                        }
                    default:
                        {
                            // Letters are matched case-sensitively, so a lowercase 'c' also ends
                            // up here.
                            AddLogRow(string.Format("Swap id[0] unknown: {0} (0x{1})", id[0].ToString(), ((int)id[0]).ToString("X")));
                            return errFAILURE;
                        }
                }

                call = "constructing file contents";
                // For 'B' ids the menu item name differs from the table name; for the other
                // letters both placeholders get the same value.
                String text = string.Format("<AxaptaAutoRun exitWhenDone=\"false\" version=\"4.0\" logFile=\"popAX.xml\"><Run type=\"displayMenuItem\" name=\"{2}\" table=\"{0}\" recID=\"{1}\" /></AxaptaAutoRun>", table, id.Substring(1), typeText);
                call = string.Format("writing '{0}' to '{1}'", text, file);
                System.IO.File.WriteAllText(file, text);

                call = "constructing command";
                String command = String.Format("AUTORUN_{0}", file);
                call = "getting command bytes";
                // The command is encoded as UTF-16 LE, two bytes per character; "AUTORUN_x" is 9
                // chars, so 18 bytes.
                byte[] commandBytes = System.Text.UnicodeEncoding.Unicode.GetBytes(command);
                call = "double-null terminating command bytes";
                // Adds two zero bytes, one UTF-16 null character, so the 18-byte example becomes
                // 20 bytes on the wire.
                Array.Resize(ref commandBytes, commandBytes.Length + 2);
                commandBytes[commandBytes.Length - 1] = 0;
                commandBytes[commandBytes.Length - 2] = 0;
                call = string.Format("opening named pipe at '{0}'", pipeName);
                // OpenExisting means the pipe must already exist; the call does not create one.
                Microsoft.Win32.SafeHandles.SafeFileHandle hFile = addinCRM.Helper.CreateFile(pipeName, Helper.EFileAccess.GenericWrite, addinCRM.Helper.EFileShare.Read, IntPtr.Zero, Helper.ECreationDisposition.OpenExisting, addinCRM.Helper.EFileAttributes.Normal, IntPtr.Zero);
                FileStream fp = new System.IO.FileStream(hFile, System.IO.FileAccess.Write);
                using (fp)
                {
                    call = string.Format("writing '{0}' to pipe", command);
                    fp.Write(commandBytes, 0, commandBytes.Length);
                    fp.Flush();
                    fp.Close();
                }
                // The FileStream wraps hFile, so hFile is closed again here after the using block
                // has already closed fp.
                hFile.Close();
                hFile.Dispose();

                return errSuccess;
            }
            catch (System.Exception e)
            {
                // The log row names the failing step from call, while the returned result carries
                // only the exception message.
                AddLogRow(string.Format("Exception while {0}: {1}", call, e.ToString()), true);
                return new UCClient.dbResult("FAILURE", "UNDERLYING", e.Message);
            }
        }

        /// <summary>
        /// The edited packet replaces cfg only when the dialog returns OK; Cancel leaves the
        /// caller's configuration untouched.
        /// </summary>
        protected override DialogResult configure(ref UCClient.dbPacket cfg)
        {
            frmCfgAX f = new frmCfgAX();
            f.Config = cfg;
            DialogResult result = f.ShowDialog();
            if (result == DialogResult.OK)
            {
                cfg = f.Config;
            }
            return result;
        }

        protected override UCClient.dbPacket getContactData(string id)
        {
            return null;
        }

        /// <summary>
        /// Throws a NullReferenceException if initialize has not created sqlConn first.
        /// </summary>
        protected override void load()
        {
            AddLogRow("Loading...", true);
            sqlConn.Open();
            AddLogRow(string.Format("Opened connection string '{0}'", sqlConn.ConnectionString), true);
        }

        /// <summary>
        /// Safe to call repeatedly: a null connection is skipped, and it is only closed while Open.
        /// </summary>
        protected override void unload()
        {
            AddLogRow("Unloading...", true);
            if (sqlConn != null)
            {
                if (sqlConn.State == ConnectionState.Open)
                {
                    AddLogRow(string.Format("Closing connection string '{0}'...", sqlConn.ConnectionString), true);
                    sqlConn.Close();
                }
                sqlConn.Dispose();
                sqlConn = null;
            }
            AddLogRow("Unloaded", true);
        }

        /// <summary>
        /// Builds the connection but does not open it; load does that.
        /// </summary>
        protected override void initialize()
        {
            AddLogRow("Initializing...", true);
            // A non-empty decrypted EncryptedPassword wins; an empty result falls back to the
            // plain Password value.
            string passwd = Helper.DecryptAES(((string)m_config.get_Value("EncryptedPassword", "")), "MSAX");
            if (passwd == "")
            {
                passwd = (string)m_config.get_Value("Password", "");
            }
            // Trusted is "1" for True; any other value, including a missing one, gives False.
            sqlConn = new SqlConnection(String.Format(@"Server={0};Database={1};User ID={2};Password={3};Trusted_Connection={4};",
                (string)m_config.get_Value("Server", ""),
                (string)m_config.get_Value("Database", ""),
                (string)m_config.get_Value("Username", ""),
                passwd,
                ((string)m_config.get_Value("Trusted", "0")) == "1" ? "True" : "False"
                ));
            // The string is rebuilt with the password replaced by asterisks so the log row never
            // includes the password.
            SqlConnectionStringBuilder logConn = new SqlConnectionStringBuilder(sqlConn.ConnectionString);
            logConn.Password = "*****";
            AddLogRow(string.Format("Initialized connection string '{0}'", logConn.ConnectionString), true);
        }

        /// <summary>
        /// Returns a select with no WHERE clause and sets table to the AX table name. An entity
        /// name outside the six cases leaves table unchanged and returns SQL that ends in "from ".
        /// </summary>
        string BuildQuery(string entity, ref string table)
        {
            StringBuilder sql = new StringBuilder(@"select RECID, NAME, PHONE, CELLULARPHONE, PHONELOCAL, CITY, EMAIL, STREET, ZIPCODE, URL from ");
            switch (entity)
            {
                case "Contacts":
                    {
                        table = "CONTACTPERSON";
                        sql.Append("CONTACTPERSON");
                        break;
                    }
                case "Customers":
                    {
                        table = "CUSTTABLE";
                        sql.Append("CUSTTABLE");
                        break;
                    }
                case "Vendors":
                    {
                        table = "VENDTABLE";
                        sql.Append("VENDTABLE");
                        break;
                    }
                case "Business_Relations":
                    {
                        table = "SMMBUSRELTABLE";
                        sql.Append("SMMBUSRELTABLE");
                        break;
                    }
                case "Bank_Accounts":
                    {
                        table = "BANKACCOUNTTABLE";
                        sql.Append("BANKACCOUNTTABLE");
                        break;
                    }
                case "Bank_Groups":
                    {
                        table = "BANKGROUP";
                        sql.Append("BANKGROUP");
                        break;
                    }
            }
            return sql.ToString();
        }

        /// <summary>
        /// Searches each enabled entity in enum order, adding matching rows until MaxRows is
        /// reached. The Who, Where and What values are null-checked only by ToString, so a missing
        /// key throws before the try block.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {

            AddLogRow(string.Format("Find: {0}", vars.OuterXml), true);

            UCClient.dbPacket results = null;

            // MaxRows defaults to 1 when absent.
            int cMax = int.Parse(vars.get_Value("MaxRows", 1).ToString());
            int cNum = 0;

            // Capped at 200, so a request for 500 returns at most 200 rows.
            if (cMax > 200) { cMax = 200; }

            string who = vars.get_Value("Who", null).ToString();
            string where = vars.get_Value("Where", null).ToString();
            string what = vars.get_Value("What", null).ToString();
            String tel = "";
            // Only digits are kept, so "(01) 234-56" becomes "0123456".
            String telMatch = (string)vars.get_Value("Telephone", "");
            for (int i = 0; i < telMatch.Length; i++)
            {
                if (telMatch[i] >= '0' && telMatch[i] <= '9')
                {
                    tel += telMatch[i];
                }
            }
            if (tel != "")
            {
                // A leading 0 is dropped only when more than four digits remain: "0123456" becomes
                // "123456", but "0123" stays.
                if (tel.Length > 4 && tel[0] == '0')
                {
                    tel = tel.Substring(1);
                }
                // Wraps every digit in wildcards, so "123" becomes "%1%2%3%", letting SQL match
                // numbers with separators between the digits.
                String like = "";
                foreach (char c in tel)
                {
                    like += "%" + c;
                }
                tel = like + "%";
            }

            // Who, Where and What become contains-matches, so "smith" becomes "%smith%".
            if (who != "") { who = "%" + who + "%"; }
            if (where != "") { where = "%" + where + "%"; }
            if (what != "") { what = "%" + what + "%"; }


            SqlCommand cmd = null;
            try
            {
                foreach (String entity in Enum.GetNames(Entities.Contacts.GetType()))
                {

                    StringBuilder sql = new StringBuilder();
                    String table = "";

                    // An entity is searched only when the "entities" configuration packet has a
                    // valid child with its name; otherwise table stays "" and the entity is
                    // skipped.
                    if (m_config.get_SubPacket("entities", false).get_SubPacket(entity, false).Valid())
                    {
                        sql.Append(BuildQuery(entity, ref table));
                    }
                    if (table == "")
                    { continue; }

                    // Each filter below appends a clause ending in " AND ", which is trimmed after
                    // the last one.
                    sql.Append(" where ");

                    cmd = sqlConn.CreateCommand();

                    if (tel != "")
                    {
                        // The same @tel pattern is tested against all three phone columns.
                        sql.Append(@"(PHONE like @tel or CELLULARPHONE like @tel or PHONELOCAL like @tel) AND ");
                        cmd.Parameters.AddWithValue("@tel", tel);
                    }
                    if (who != "")
                    {
                        sql.Append(@"(NAME like @who) AND ");
                        cmd.Parameters.AddWithValue("@who", who);
                    }
                    if (where != "")
                    {
                        sql.Append(@"(CITY like @where or STREET like @where or ZIPCODE like @where) AND ");
                        cmd.Parameters.AddWithValue("@where", where);
                    }
                    if (what != "")
                    {
                        sql.Append(@"(EMAIL like @what or URL like @what) AND ");
                        cmd.Parameters.AddWithValue("@what", what);
                    }

                    // Strips the trailing " AND " (five characters) left by the last filter
                    // appended.
                    sql = sql.Remove(sql.Length - 5, 5);
                    cmd.CommandText = sql.ToString();

                    AddLogRow(string.Format("Executing command = '{0}' with {1} parameters...", cmd.CommandText, cmd.Parameters.Count), true);
                    SqlDataReader rec = cmd.ExecuteReader();

                    while (rec.Read())
                    {
                        // The SQL pattern lets other characters sit between digits; testTels then
                        // requires the digits to be contiguous once non-digits are removed from a
                        // phone field.
                        if (testTels(rec, tel, entity))
                        {
                            if (results == null) { results = new dbPacket("Entities", ""); }

                            dbPacket z = getContactForSearch(rec, entity);
                            results.SubPackets.Add(z);
                            cNum++;

                            if (cNum >= cMax) { break; }
                        }
                    }

                    AddLogRow("Finished searching", true);
                    rec.Close();
                    rec.Dispose();

                    // Also stops searching the remaining entities once the cap is reached inside
                    // this one.
                    if (cNum >= cMax) { break; }
                }
            }
            catch (System.Exception e)
            {
                // cmd is null only if the exception came before the first command was created, in
                // which case nothing is logged.
                if (cmd != null)
                {
                    AddLogRow("Exception: " + e.ToString() + "... Last cmd = " + cmd.CommandText);
                }
                return new dbResult("FAILURE", "UNDERLYING", e.Message);
            }

            // No matching row in any enabled entity is reported as a DATAERROR failure, not as an
            // empty success.
            if (results == null)
            {
                return new UCClient.dbResult("FAILURE", "DATAERROR", "No results");
            }

            // The "Entities" packet is nested inside a "packet" wrapper before being returned.
            UCClient.dbPacket packet = new UCClient.dbPacket("packet", "");
            packet.SubPackets.Add(results);
            return new UCClient.dbResult("SUCCESS", packet);
        }

        /// <summary>
        /// Maps the ten selected columns into the packet shape the caller expects and builds the Id
        /// from a type letter plus RECID. Those letters are the ones actShowContact decodes.
        /// </summary>
        private dbPacket getContactForSearch(SqlDataReader rec, string entity)
        {
            AddLogRow(string.Format("Getting {0}...", entity), true);
            UCClient.dbPacket p = new UCClient.dbPacket(entity);
            // Every entity stores NAME as CompanyName except Contacts, which stores it as
            // ContactName.
            String nameField = "CompanyName";
            p.set_Value("Telephone\\Phone", null, Convert.ToString(rec["PHONE"]));
            p.set_Value("Telephone\\Cellular", null, Convert.ToString(rec["CELLULARPHONE"]));
            p.set_Value("Telephone\\Local", null, Convert.ToString(rec["PHONELOCAL"]));
            p.set_Value("Address\\Business\\City", null, Convert.ToString(rec["CITY"]));
            p.set_Value("Address\\Business\\Street", null, Convert.ToString(rec["STREET"]));
            p.set_Value("Address\\Business\\PostalCode", null, Convert.ToString(rec["ZIPCODE"]));
            p.set_Value("Email", null, Convert.ToString(rec["EMAIL"]));
            p.set_Value("Website", null, Convert.ToString(rec["URL"]));
            // An entity name outside these cases leaves the packet with no Id.
            switch (entity)
            {
                case "Customers":
                    p.set_Value("Id", null, 'C' + Convert.ToString(rec["RECID"]));
                    break;
                case "Contacts":
                    p.set_Value("Id", null, 'P' + Convert.ToString(rec["RECID"]));
                    nameField = "ContactName";
                    break;
                case "Bank_Accounts":
                    p.set_Value("Id", null, 'B' + Convert.ToString(rec["RECID"]));
                    break;
                case "Vendors":
                    p.set_Value("Id", null, 'V' + Convert.ToString(rec["RECID"]));
                    break;
                case "Bank_Groups":
                    p.set_Value("Id", null, 'G' + Convert.ToString(rec["RECID"]));
                    break;
                case "Business_Relations":
                    p.set_Value("Id", null, 'R' + Convert.ToString(rec["RECID"]));
                    break;
            }
            p.set_Value(nameField, null, Convert.ToString(rec["NAME"]));
            AddLogRow(string.Format("{0} = {1}", entity, p.OuterXml), true);
            return p;
        }

        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        /// <summary>
        /// Returns true when the search had no telephone digits; otherwise it checks whether any of
        /// the three phone fields, stripped to digits, contains the searched digits in one run.
        /// </summary>
        private bool testTels(SqlDataReader rec, string tel, string entity)
        {
            AddLogRow(string.Format("Testing {0} for phone number '{1}'...", entity, tel), true);
            String match = "";
            if (tel != string.Empty)
            {
                match = tel.Replace("%", "");
            }
            // After the wildcards are removed, an empty match becomes "X" and the next line
            // accepts the row; for "%1%2%3%" the match is "123".
            if (match == string.Empty) { match = "X"; };
            if (match == "X") { return true; };
            String[] fields = new String[]{"PHONE",
                "PHONELOCAL",
                "CELLULARPHONE"};
            foreach (String field in fields)
            {
                StringBuilder tels = new StringBuilder();
                foreach (char c in Convert.ToString(rec[field]))
                {
                    if (c >= '0' && c <= '9')
                    {
                        tels.Append(c);
                    }
                }
                // Rows with "1-23" in PHONE match "123", but a row with "1 9 23" does not, even
                // though its SQL LIKE succeeded.
                if(tels.ToString().Contains(match)) { return true; }
            }
            AddLogRow(string.Format("No match"), true);
            return false;
        }

        /// <summary>
        /// Returns one record per call and reports MISSINGPARAMETER once every entity is exhausted,
        /// which also happens if cacheStart was never called. The reader stays open between calls.
        /// </summary>
        protected override UCClient.dbResult cacheRecord()
        {
            //when starting a cache, a packet of points of interest are given
            //for each point of interest, a packet is generateed for each contact matching what interests us

            if (cacheEntities == null) { return new UCClient.dbResult("FAILURE", "MISSINGPARAMETER"); }

            // Skips entities whose query returns no rows, so one call may run several queries
            // before it finds a record.
            while (cacheEntity == "" || cacheRecs == null)
            {
                if (cacheEntities.SubPackets.Count == 0) { return new UCClient.dbResult("FAILURE", "MISSINGPARAMETER"); }
                cacheEntity = cacheEntities.SubPackets[0].Name;
                // Removing the packet after reading its name makes the next loop pass take the
                // following entity.
                cacheEntities.SubPackets[0].RemoveFromParent();

                SqlCommand cmd = sqlConn.CreateCommand();
                String table = "";
                cmd.CommandText = BuildQuery(cacheEntity, ref table);
                cacheRecs = cmd.ExecuteReader();
                // On success this leaves the reader on the first row, ready for
                // getContactForCache.
                if (!cacheRecs.HasRows || !cacheRecs.Read())
                {
                    cacheRecs.Close();
                    cacheRecs = null;
                    cacheEntity = "";
                }
            }

            // The packet is read before the reader moves on, so the reader always sits one row
            // ahead and exhaustion is detected here, not on the next call.
            UCClient.dbPacket p = getContactForCache(cacheRecs, cacheEntity);
            if (!cacheRecs.Read())
            {
                cacheRecs.Close();
                cacheRecs = null;
                cacheEntity = "";
            }
            return new UCClient.dbResult("SUCCESS", p);
        }

        /// <summary>
        /// Copies the "entities" configuration packet, so consuming entities during caching leaves
        /// m_config unchanged.
        /// </summary>
        protected override void cacheStart()
        {
            cacheEntities = m_config.get_SubPacket("entities", false).Clone("");
            cacheEntity = "";
            cacheRecs = null;
        }

        /// <summary>
        /// Closes any open reader so the shared connection is free again for find and
        /// actShowContact.
        /// </summary>
        protected override void cacheStop()
        {
            if (cacheRecs != null)
            {
                if (!cacheRecs.IsClosed) { cacheRecs.Close(); }
                cacheRecs = null;
            }
            cacheEntity = "";
            cacheEntities = null;
        }

        /// <summary>
        /// Cached records use exactly the same packet layout and Id prefixes as search results.
        /// </summary>
        private UCClient.dbPacket getContactForCache(SqlDataReader rec, string ledger)
        {
            return getContactForSearch(rec, ledger);
        }
    }
}
