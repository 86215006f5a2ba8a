/*
 * Serves contacts from a database opened through the Jet OLE DB provider. Its tables [S], [O] and
 * [F] are keyed by a Code column and mapped to company or person contacts. load finds the database
 * from the configured Path or a registry setting. find builds a LIKE query over the configured
 * tables with a checked ORDER BY and refilters rows by phone suffix. getContactData reads one
 * record by a prefixed id such as "S:100", and cacheStart, cacheRecord and cacheStop stream every
 * row of each configured entity. Phone numbers are unpacked from one text column by the nested
 * Telephone struct.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Galrelin.Base;
using UCClient;
using System.Data.OleDb;

namespace addinCRM
{
    public class Sales: ContactsBase
    {
        /// <summary>
        /// Opened by load and closed, disposed and set to null by unload. Every query runs on it.
        /// </summary>
        private OleDbConnection oleDb;
        /// <summary>
        /// The entity packet cacheRecord is streaming. Besides its Name, its subpackets may list
        /// Status values that filter the [S] query.
        /// </summary>
        private dbPacket cacheEntity = null;
        /// <summary>
        /// Reader over the current entity's table, advanced once per returned record.
        /// </summary>
        private OleDbDataReader oleCache;
        /// <summary>
        /// Working copy of the configured "entities" list. cacheRecord removes entries from the
        /// front as it moves on.
        /// </summary>
        private dbPacket cacheEntities;

        /// <summary>
        /// Holds phone numbers packed into one string in which each number is followed by a marker
        /// naming its field. For example, "0123&lt;i=54&gt;0456&lt;i=55&gt;" holds TxtPhone "0123"
        /// and TxtFax "0456". Set unpacks such a string and Modified packs the fields back in a
        /// fixed order.
        /// </summary>
        struct Telephone
        {
            public string Original;
            public string TxtPhone;
            public string TxtFax;
            public string TxtMobile;
            public string TxtDirectPhone;
            public string TxtHomePhone;

            /// <summary>
            /// Appends each non-empty field with its marker in the order phone, fax, mobile,
            /// direct, home. Fields left null, as in a new struct before Clear or Set, are not
            /// equal to "", so they still emit their marker with nothing before it.
            /// </summary>
            public string Modified
            {
                get
                {
                    StringBuilder sb = new StringBuilder();
                    if (TxtPhone != "")
                    {
                        sb.AppendFormat("{0}<i=54>", TxtPhone);
                    }
                    if (TxtFax != "")
                    {
                        sb.AppendFormat("{0}<i=55>", TxtFax);
                    }
                    if (TxtMobile != "")
                    {
                        sb.AppendFormat("{0}<i=56>", TxtMobile);
                    }
                    if (TxtDirectPhone != "")
                    {
                        sb.AppendFormat("{0}<i=57>", TxtDirectPhone);
                    }
                    if (TxtHomePhone != "")
                    {
                        sb.AppendFormat("{0}<i=2234>", TxtHomePhone);
                    }
                    return sb.ToString();
                }
            }

            /// <summary>
            /// Original keeps the trimmed input minus trailing markers, with each check working on
            /// the result of the one before, so "0123&lt;i=54&gt;" gives "0123". Parsing walks the
            /// untrimmed input. Text before each marker goes to the field that marker names, text
            /// under an unknown marker code is dropped, and text after the last marker is ignored.
            /// Fields with no marker keep their earlier values, since Set does not clear them.
            /// </summary>
            public void Set(string orig)
            {
                StringBuilder sb = new StringBuilder();
                Original = orig.Trim();
                int i = 0;
                int j;
                if (Original.EndsWith("<i=54>"))
                {
                    Original = Original.Substring(0, Original.Length - 6);
                }
                if (Original.EndsWith("<i=55>"))
                {
                    Original = Original.Substring(0, Original.Length - 6);
                }
                if (Original.EndsWith("<i=56>"))
                {
                    Original = Original.Substring(0, Original.Length - 6);
                }
                if (Original.EndsWith("<i=57>"))
                {
                    Original = Original.Substring(0, Original.Length - 6);
                }
                if (Original.EndsWith("<i=2234>"))
                {
                    Original = Original.Substring(0, Original.Length - 8);
                }
                while (i < orig.Length)
                {
                    j = orig.IndexOf("<i=", i);
                    if (j < 0) break;
                    sb.Append(orig, i, j - i);
                    i = j + 3;
                    // A marker without a closing '>' leaves j at -1, and the Substring call then
                    // throws.
                    j = orig.IndexOf('>', i);
                    switch (orig.Substring(i, j - i))
                    {
                        case "54":
                            TxtPhone = sb.ToString();
                            break;
                        case "55":
                            TxtFax = sb.ToString();
                            break;
                        case "56":
                            TxtMobile = sb.ToString();
                            break;
                        case "57":
                            TxtDirectPhone = sb.ToString();
                            break;
                        case "2234":
                            TxtHomePhone = sb.ToString();
                            break;
                    }
                    // A fresh builder means each number holds only the text since the previous
                    // marker.
                    sb = new StringBuilder();
                    i = j + 1;
                }
            }

            public void Clear()
            {
                TxtPhone = "";
                TxtFax = "";
                TxtMobile = "";
                TxtDirectPhone = "";
                TxtHomePhone = "";
            }
        }

        public Sales()
        {
        }

        private dbPacket _configControls = null;
        /// <summary>
        /// Built once on first read. The page Id is the key that getProperty matches in lower case.
        /// </summary>
        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls==null)
                {
                    _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>frmCfgSalesBase</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        /// <summary>
        /// Returns a new page object on every matching request; any other key gives null.
        /// </summary>
        protected override object getProperty(string prop)
        {
            return prop.ToLower() == "frmcfgsalesbase" ? new cfgSalesBase() : null;
        }

        /// <summary>
        /// Returns the DBPathName setting from the current user's registry, or null when the
        /// settings key does not exist.
        /// </summary>
        private string getRegistryDbPath()
        {
            string res = null;
            using (Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\\Integrate Software\\SalesBase\\Settings\\Setup",false))
            {
                if (rk != null)
                {
                    res = rk.GetValue("DBPathName",null).ToString();
                }
            }
            return res;
        }


        protected override System.Drawing.Image icon16
        {
            get { return addinCRM.Properties.Resources.SalesBase16.ToBitmap(); }
        }

        protected override System.Drawing.Image icon32
        {
            get { return addinCRM.Properties.Resources.SalesBase32.ToBitmap(); }
        }

        protected override string name
        {
            get { return "Sage CRM (SalesBase)"; }
        }

        /// <summary>
        /// This source cannot show a contact, and the call always fails with NOTIMPL.
        /// </summary>
        protected override dbResult actShowContact(string id)
        {
            return new dbResult("FAILURE", "NOTIMPL", "Not implemented");
        }

        /// <summary>
        /// The form is disposed when the using block ends, and cfg is replaced only on OK.
        /// </summary>
        protected override System.Windows.Forms.DialogResult configure(ref dbPacket cfg)
        {
            using (frmCfgSalesBase cfgMain = new frmCfgSalesBase())
            {
                cfgMain.Config = cfg;
                DialogResult dr = cfgMain.ShowDialog();
                if (dr == DialogResult.OK)
                {
                    cfg = cfgMain.Config;
                }
                return dr;
            }
        }
        /// <summary>
        /// The id's first character picks the table: 'O' reads [O], 'F' reads [F] and anything else
        /// reads [S]. The text after the two-character prefix is bound as Code. getContact receives
        /// the same character, so an unknown prefix such as "X:100" reads [S] and returns Id
        /// "S:100". Returns null when no row matches.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
            string queryText = "select * from";

            switch (id[0])
            {
                case 'O':
                    queryText = queryText + " [O]";
                    break;
                case 'F':
                    queryText = queryText + " [F]";
                    break;
                default:
                    queryText = queryText + " [S]";
                    break;
            }
            queryText = queryText + " where [Code] = @Code";
            OleDbCommand oc = new OleDbCommand(queryText, oleDb);
            // OleDb binds parameters by position, so the @Code name plays no part in matching.
            oc.Parameters.AddWithValue("@Code", id.Substring(2));
            OleDbDataReader or = oc.ExecuteReader();
            dbPacket ctc;
            if (or.Read())
            {
                ctc = getContact(id[0], or);
            }
            else return null;
            or.Close();
            or.Dispose();
            oc.Dispose();
            return ctc;
        }



        /// <summary>
        /// Chooses the data source from the Path setting. "&lt;p&gt;" uses the registry path with
        /// mode 1, and "&lt;r&gt;" uses the registry path with the combined mode. Any other text is
        /// itself the data source, with the combined mode. Either marker throws
        /// ApplicationException when the registry has no path. The connection opened here is held
        /// until unload.
        /// </summary>
        protected override void load()
        {
            string rd = getRegistryDbPath();
            string cs = m_config.get_Value("Path", null).ToString();
            int mode = 4 | 1 | 8 | 16;
            if (cs == "<p>")
            {
                if (rd == null)
                {
                    throw new ApplicationException("No data source set and not SalesBase registered");
                }
                cs = rd;
                mode = 1;
            }
            else if (cs == "<r>")
            {
                if (rd == null)
                {
                    throw new ApplicationException("No data source set and not SalesBase registered");
                }
                cs = rd;
            }
                
            if (Type.GetType("Mono.Runtime") != null) throw new NotSupportedException("OleDb (Jet) is not available here"); // an OleDb object's finalizer would end the program
            oleDb = new OleDbConnection(string.Format("Provider=Microsoft.Jet.OLEDB.4.0;Mode={1};Data Source={0}", cs, mode));
            oleDb.Open();
        }

        /// <summary>
        /// The null check lets unload run when load failed or never ran.
        /// </summary>
        protected override void unload()
        {
            if (oleDb != null)
            {
                if (oleDb.State == ConnectionState.Open)
                {
                    oleDb.Close();
                }
                oleDb.Dispose();
                oleDb = null;
            }
        }

        /// <summary>
        /// Nothing to prepare here; the connection is created in load.
        /// </summary>
        protected override void initialize()
        {
        }

        /// <summary>
        /// Builds one query over the tables of the configured entities, Companies as [S] and
        /// Contacts as [O]. The LIKE criteria from Telephone, Who, Where and What are ANDed, and
        /// getOrderBy checks the ORDER BY. The MaxRows limit (default 1, capped at 200) is applied
        /// while reading. Rows are refiltered by testTels and wrapped as packet/Entities.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            StringBuilder tableNames = new StringBuilder();
            List<string> tables = new List<string>();
            foreach(dbPacket p in m_config.get_SubPacket("entities",false).SubPackets)
            {
                if (p.Name == "Companies")
                {
                    tableNames.Append(",[S]");
                    tables.Add("S");
                }
                else if (p.Name == "Contacts")
                {
                    tableNames.Append(",[O]");
                    tables.Add("O");
                }
            }
            // With no recognised entity names there is nothing to search, so the call fails before
            // any query runs.
            if (tableNames.Length == 0)
            {
                return new dbResult("FAILURE", "DATAERROR", "No record types specified for search");
            }
            string queryText = "select * from ";
            // A length of 4 means a single ",[X]" entry. When both tables are listed, they go in
            // parentheses after the leading comma is removed.
            if (tableNames.Length == 4)
            {
                queryText = queryText+ tableNames.Remove(0, 1).ToString();
            }
            else
            {
                queryText = queryText + "(" + tableNames.Remove(0, 1).ToString() + ")";
            }
            int maxrows = int.Parse(vars.get_Value("MaxRows", 1).ToString());
            if (maxrows > 200)
            {
                maxrows = 200;
            }
            string Telephone = vars.get_Value("Telephone", "").ToString();
            string tels = "";
            // Only digits are kept, and unlike the ODBC ledger source no leading zero is dropped.
            // The parameter below is "%" plus the digits, so a LIKE match needs those digits
            // together at the end of the value.
            for (int j = 0; j < Telephone.Length; j++)
            {
                char s = Telephone[j];
                if ((s >= '0') && (s <= '9'))
                {
                    tels += s;
                }
            }
     
            string Who = vars.get_Value("Who", null).ToString();
            string Where = vars.get_Value("Where", null).ToString();
            string What = vars.get_Value("What", null).ToString();
            if (Who != "")
            {
                Who = "%" + Who + "%";
            }
            if (Where != "")
            {
                Where = "%" + Where + "%";
            }
            if (What != "")
            {
                What = "%" + What + "%";
            }
            bool Anded = false;
            // Only non-empty criteria add a group. The Substring below cuts the final "and ",
            // leaving one space before ORDER BY.
            if (tels != "" || Who != ""|| Where != ""|| What != "")
            {
                Anded = true;
                queryText = queryText + " where ";
                if (tels != "")
                {
                    queryText = queryText + "(TxtPhone like @TxtPhone or TxtFax like @TxtPhone or TxtMobile like @TxtPhone or TxtDirectPhone like @TxtPhone) and ";
                }
                if (Who != "")
                {
                    queryText = queryText + "(";
                    queryText = queryText + "TxtSurname like @Who or TxtFirstName like @Who or TxtCompany like @Who) and ";
                }
                if (Where != "")
                {
                    queryText = queryText + "(TxtPostCode like @Where or [Text] like @Where or Txt61 like @Where or TxtWebSiteURL like @Where or TxtEmail like @Where) and ";
                }
                if (What != "")
                {
                    queryText = queryText + "(TxtCode like @What or SubIndustry like @What or Txt65 like @What or TxtTitle like @What) and ";
                }
                queryText = queryText.Substring(0, queryText.Length - 4);
            }

            // With no OrderBy given, the default is the Code column of [S], or of [O] when only
            // contacts are searched. Any term getOrderBy cannot verify fails the call with
            // "Invalid sort order".
            string orderBy = getOrderBy(vars.get_Value("OrderBy", tables.Contains("S") ? "[S].[Code]" : "[O].[Code]").ToString(), tables);
            if (orderBy == null)
            {
                return new dbResult("FAILURE", "DATAERROR", "Invalid sort order");
            }
            queryText = queryText + "ORDER BY " + orderBy;
            OleDbCommand oleComm = new OleDbCommand(queryText, oleDb);
            // Parameters are added in the order their groups appear in the query text.
            if (tels != "")
            {
                oleComm.Parameters.AddWithValue("@TxtPhone", "%" + tels);
            }
            if (Who != "")
            {
                oleComm.Parameters.AddWithValue("@Who", Who);
            }
            if (Where != "")
            {
                oleComm.Parameters.AddWithValue("@Where", Where);
            }
            if (What != "")
            {
                oleComm.Parameters.AddWithValue("@What", What);
            }
            OleDbDataReader oleReader = oleComm.ExecuteReader();
            dbPacket re = null;
            int countrows = 0;
            try
            {
                StringBuilder sb = new StringBuilder();
                while (oleReader.Read())
                {
                    if (testTels(oleReader, tels))
                    {
                        if (re == null)
                        {
                            re = new dbPacket("Entities", "");
                        }
                        // The row decides the contact type: Individual true gives 'F', otherwise a
                        // Code starting with "O" gives 'O', and everything else gives 'S'.
                        re.SubPackets.Add(getContact(Convert.ToBoolean(oleReader["Individual"]) ? 'F' : (Convert.ToString(oleReader["Code"]).StartsWith("O") ? 'O' : 'S'), oleReader));
                        countrows++;
                        if (countrows >= maxrows)
                        {
                            break;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                return new dbResult("FAILURE", "UNDERLYING", "Find failed: " + e.Message);
            }
            finally
            {
                // Runs on both success and failure, after any return value has been decided.
                oleComm.Dispose();
                oleReader.Close();
            }
            if (re == null)
            {
                // An empty result is reported as NODATA, not as an empty Entities packet.
                return new dbResult("FAILURE", "NODATA", "No data");
            }
            else
            {
                dbPacket pp = new dbPacket("packet", "");
                pp.SubPackets.Add(re);
                return new dbResult("SUCCESS", pp);
            }
        }

        /// <summary>
        /// Rebuilds an ORDER BY list from comma-separated terms. Each term is an optional table and
        /// a column, with optional brackets and an optional trailing ASC or DESC in any case. Each
        /// column is looked up in the schema of the searched tables, only in the named table when
        /// one is given, and the schema's spelling is used. A term with more than one dot, an
        /// unknown column, or a table not being searched makes the whole result null. With tables
        /// {S}, "[S].[Code] desc" becomes "[S].[Code] DESC".
        /// </summary>
        private string getOrderBy(string orderBy, List<string> tables)
        {
            StringBuilder sb = new StringBuilder();
            foreach (string item in orderBy.Split(','))
            {
                string term = item.Trim();
                string dir = "";
                if (term.EndsWith(" DESC", StringComparison.OrdinalIgnoreCase))
                {
                    dir = " DESC";
                    term = term.Substring(0, term.Length - 5).TrimEnd();
                }
                else if (term.EndsWith(" ASC", StringComparison.OrdinalIgnoreCase))
                {
                    dir = " ASC";
                    term = term.Substring(0, term.Length - 4).TrimEnd();
                }
                string[] parts = term.Split('.');
                if (parts.Length > 2)
                {
                    return null;
                }
                string column = parts[parts.Length - 1].Trim().TrimStart('[').TrimEnd(']');
                string table = parts.Length == 2 ? parts[0].Trim().TrimStart('[').TrimEnd(']') : null;
                string matchedTable = null;
                foreach (string t in tables)
                {
                    if (table != null && !string.Equals(t, table, StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }
                    // The restriction array is catalog, schema, table, column, so only rows for
                    // this column in table t come back.
                    DataTable cols = oleDb.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, new object[] { null, null, t, column });
                    if (cols != null && cols.Rows.Count > 0)
                    {
                        column = cols.Rows[0]["COLUMN_NAME"].ToString();
                        matchedTable = t;
                        break;
                    }
                }
                if (matchedTable == null)
                {
                    return null;
                }
                if (sb.Length > 0)
                {
                    sb.Append(", ");
                }
                // A qualified term stays qualified by the matched table name; an unqualified one
                // stays unqualified.
                if (table != null)
                {
                    sb.Append("[").Append(matchedTable).Append("].");
                }
                sb.Append("[").Append(column).Append("]").Append(dir);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Returns true when no phone digits were given. Otherwise it accepts the row when the
        /// digits of any of five phone columns end with the filter digits. The Individual flag
        /// decides the columns: F1, F2, F3, F91 and F93 when true, otherwise txt54, F2, txt56,
        /// txt57 and txt2234. For the filter "1234567", a column holding "+44 (0)1234 567" gives
        /// digits "4401234567" and passes.
        /// </summary>
        private bool testTels(OleDbDataReader rec, string tel)
        {
            string ftel = "";
            if (tel != "")
            {
                ftel = tel.Replace("%", "");
            }
            // "X" cannot come from the digit-only filter, so it stands for the no-filter case.
            if (ftel == "")
            {
                ftel = "X";
            }
            if (ftel == "X")
            {
                return true;
            }
            StringBuilder sb = new StringBuilder();
            string tels;

            if (Convert.ToBoolean(rec["Individual"]))
            {
                tels = Convert.ToString(rec["F1"]);
            }
            else
            {
                tels = Convert.ToString(rec["txt54"]);
            }
            for (int j = 0; j < tels.Length; j++)
            {
                char s = tels[j];
                if ((s >= '0') && (s <= '9'))
                {
                    sb.Append(s);
                }
            }
            if (sb.ToString().EndsWith(ftel))
            {
                return true;
            }
            sb = new StringBuilder();
            tels = Convert.ToString(rec["F2"]);
            for (int j = 0; j < tels.Length; j++)
            {
                char s = tels[j];
                if ((s >= '0') && (s <= '9'))
                {
                    sb.Append(s);
                }
            }
            if (sb.ToString().EndsWith(ftel))
            {
                return true;
            }

            sb = new StringBuilder();

            if (Convert.ToBoolean(rec["Individual"]))
            {
                tels = Convert.ToString(rec["F3"]);
            }
            else
            {
                tels = Convert.ToString(rec["txt56"]);
            }
            for (int j = 0; j < tels.Length; j++)
            {
                char s = tels[j];
                if ((s >= '0') && (s <= '9'))
                {
                    sb.Append(s);
                }
            }
            if (sb.ToString().EndsWith(ftel))
            {
                return true;
            }

            sb = new StringBuilder();
            string tels2;

            if (Convert.ToBoolean(rec["Individual"]))
            {
                tels = Convert.ToString(rec["F91"]);
                tels2 = Convert.ToString(rec["F93"]);
            }
            else
            {
                tels = Convert.ToString(rec["txt57"]);
                tels2 = Convert.ToString(rec["txt2234"]);
            }
            for (int j = 0; j < tels.Length; j++)
            {
                char s = tels[j];
                if ((s >= '0') && (s <= '9'))
                {
                    sb.Append(s);
                }
            }
            if (sb.ToString().EndsWith(ftel))
            {
                return true;
            }
            sb = new StringBuilder();

            for (int j = 0; j < tels2.Length; j++)
            {
                char s = tels2[j];
                if ((s >= '0') && (s <= '9'))
                {
                    sb.Append(s);
                }
            }
            if (sb.ToString().EndsWith(ftel))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Maps a row to a contact by type. 'F' is a Person named "Surname, FirstName". 'O' is a
        /// Company whose contact name adds ", FirstName" only when a first name exists. Any other
        /// type is a Company whose contact name is the surname, and the Id prefix follows the same
        /// choice. Phones come from the Text column via Telephone. Addresses are Business and Home
        /// for 'F', and Main, Deliveries and Billing otherwise.
        /// </summary>
        private dbPacket getContact(char ctype, OleDbDataReader rec)
        {
            Telephone t = new Telephone();
            // Set parses the marked phone string; fields with no marker in it stay null.
            t.Set(Convert.ToString(rec["Text"]));
            dbPacket ctc = new dbPacket("contact");
            string il;
            switch (ctype)
            {
                case 'F':
                    ctc.set_Value("ContactType", null, "Person");
                    // Unlike the 'O' case, the comma is always added, so surname "A" with an empty
                    // first name gives "A, ".
                    il = rec["TxtSurname"] + ", " + rec["TxtFirstName"];
                    ctc.set_Value("ContactName", null, il);
                    ctc.set_Value("CompanyName", null, rec["TxtCompany"].ToString());
                    ctc.set_Value("Id", null, "F:" + rec["Code"].ToString());
                    break;
                case 'O':
                    ctc.set_Value("ContactType", null, "Company");
                    ctc.set_Value("CompanyName", null, rec["TxtCompany"].ToString());
                    il = rec["TxtSurname"].ToString();
                    if (rec["TxtFirstName"].ToString() != "")
                    {
                        il = il + ", " + rec["TxtFirstName"];
                    }
                    ctc.set_Value("ContactName", null, il);
                    ctc.set_Value("Id", null, "O:" + rec["Code"].ToString());
                    break;
                default:
                    ctc.set_Value("ContactType", null, "Company");
                    ctc.set_Value("CompanyName", null, rec["TxtCompany"].ToString());
                    ctc.set_Value("ContactName", null, rec["TxtSurname"].ToString());
                    ctc.set_Value("Id", null, "S:" + rec["Code"].ToString());
                    break;
            }
            ctc.set_Value("Website", null, rec["TxtWebSiteURL"].ToString());
            ctc.set_Value("Email", null, rec["TxtEmail"].ToString());
            ctc.set_Value("Department", null, rec["Txt61"].ToString());
            ctc.set_Value("Industry", null, rec["SubIndustry"].ToString());
            ctc.set_Value("Title", null, rec["TxtTitle"].ToString());
            ctc.set_Value("Owner", null, rec["SalesPerson"].ToString());
            dbPacket tele = ctc.get_SubPacket("Telephone", true);
            tele.set_Value("Main", null, t.TxtPhone);
            tele.set_Value("Fax", null, t.TxtFax);
            tele.set_Value("Mobile", null, t.TxtMobile);
            tele.set_Value("Direct", null, t.TxtDirectPhone);
            tele.set_Value("Home", null, t.TxtHomePhone);
            dbPacket address = ctc.get_SubPacket("Address", true);
            dbPacket breakup;
            switch (ctype)
            {
                case 'F':
                    breakup = address.get_SubPacket("Business", true);
                    breakup.set_Value("Street", null, rec["TxtOtherAddress"].ToString());
                    breakup.set_Value("Town", null, rec["Txt62"].ToString());
                    breakup.set_Value("State", null, rec["Txt63"].ToString());
                    breakup.set_Value("PostalCode", null, rec["TxtPostCode"].ToString());
                    breakup = address.get_SubPacket("Home", true);
                    breakup.set_Value("Street", null, rec["TxtAddress"].ToString());
                    breakup.set_Value("Street2", null, rec["TxtAddress2"].ToString());
                    breakup.set_Value("Town", null, rec["TxtSuburb"].ToString());
                    breakup.set_Value("State", null, rec["TxtState"].ToString());
                    breakup.set_Value("PostalCode", null, rec["Zip"].ToString());
                    break;
                default:
                    // Street, Street2, Town, State and PostalCode are filled in that order from
                    // consecutive columns: Txt24 to Txt28 for Deliveries and Txt29 to Txt33 for
                    // Billing.
                    breakup = address.get_SubPacket("Main", true);
                    breakup.set_Value("Street", null, rec["TxtAddress"].ToString());
                    breakup.set_Value("Street2", null, rec["TxtAddress2"].ToString());
                    breakup.set_Value("Town", null, rec["TxtSuburb"].ToString());
                    breakup.set_Value("State", null, rec["TxtState"].ToString());
                    breakup.set_Value("PostalCode", null, rec["TxtPostCode"].ToString());
                    breakup = address.get_SubPacket("Deliveries", true);
                    breakup.set_Value("Street", null, rec["Txt24"].ToString());
                    breakup.set_Value("Street2", null, rec["Txt25"].ToString());
                    breakup.set_Value("Town", null, rec["Txt26"].ToString());
                    breakup.set_Value("State", null, rec["Txt27"].ToString());
                    breakup.set_Value("PostalCode", null, rec["Txt28"].ToString());
                    breakup = address.get_SubPacket("Billing", true);
                    breakup.set_Value("Street", null, rec["Txt29"].ToString());
                    breakup.set_Value("Street2", null, rec["Txt30"].ToString());
                    breakup.set_Value("Town", null, rec["Txt31"].ToString());
                    breakup.set_Value("State", null, rec["Txt32"].ToString());
                    breakup.set_Value("PostalCode", null, rec["Txt33"].ToString());
                    break;
            }
            return ctc;
        }

        /// <summary>
        /// Returns one contact per call, moving through the entities copied by cacheStart and
        /// selecting every row of each. "Individual" reads [F] and "Contacts" reads [O]. Any other
        /// name reads [S], filtered by [Status] when the entity has subpackets. When no entity is
        /// left it clears the run state, resets mreCaching and returns Eof=1. cacheStart must have
        /// run first.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            // The Read in this condition advances to the record returned below. A reader that
            // still reaches the body is read once more, and closed if that also fails.
            while (cacheEntity == null || (oleCache == null || !oleCache.Read()))
            {
                if (oleCache != null && (!oleCache.Read()))
                {
                    oleCache.Close();
                    oleCache.Dispose();
                    oleCache = null;
                }
                if (cacheEntities.SubPackets.Count == 0)
                {
                    cacheEntity = null;
                    cacheEntities = null;
                    mreCaching.Reset();
                    return new dbResult("SUCCESS", new dbValues("Eof=1"));
                }
                // The first remaining entity becomes current and is removed, so the next pass
                // moves on.
                cacheEntity = cacheEntities.SubPackets[0];
                cacheEntities.SubPackets[0].RemoveFromParent();

                OleDbCommand oc = oleDb.CreateCommand();
                string QueryText;
                switch (cacheEntity.Name)
                {
                    case "Individual":
                        QueryText = "select * from [F]";
                        break;
                    case "Contacts":
                        QueryText = "select * from [O]";
                        break;
                    default:
                        QueryText = "select * from [S]";
                        // Subpacket names are written straight into the IN list, so subpackets "1"
                        // and "3" give "select * from [S] where [Status] IN (1,3)".
                        if (cacheEntity.SubPackets.Count > 0)
                        {
                            QueryText = QueryText + " where [Status] IN (";
                            string comma = "";
                            foreach (dbPacket p in cacheEntity.SubPackets)
                            {
                                QueryText = QueryText + comma + p.Name;
                                comma = ",";
                            }
                            QueryText = QueryText + ")";
                        }
                        break;
                }
                oc.CommandText = QueryText;

                oleCache = oc.ExecuteReader();
                // An empty table's reader is closed at once so the loop tries the next entity.
                if (!oleCache.HasRows)
                {
                    oleCache.Close();
                    oleCache.Dispose();
                    oleCache = null;
                }
            }
            if (oleCache.IsClosed)
            {
                AddLogRow("CacheRecord failed because cache object is closed");
                return new dbResult("FAILURE", "WRONGSTATE", "Cache object is not open. Try CacheStart again.");
            }
            // Uses the same name-to-type mapping as the query choice to give getContact 'F', 'O'
            // or 'S'.
            return new dbResult("SUCCESS", getContact( (cacheEntity.Name == "Individual" ) ? 'F' : (cacheEntity.Name =="Contacts" ? 'O' : 'S'), oleCache));
        }

        /// <summary>
        /// Clones the configured entities so that consuming them during caching leaves m_config
        /// unchanged.
        /// </summary>
        protected override void cacheStart()
        {
            cacheEntities = m_config.get_SubPacket("entities", false).Clone("");
            cacheEntity = null;
        }

        /// <summary>
        /// Closes the reader. cacheEntities is left as it is; the next cacheStart replaces it.
        /// </summary>
        protected override void cacheStop()
        {
            cacheEntity = null;
            if (oleCache != null)
            {
                oleCache.Close();
                oleCache.Dispose();
                oleCache = null;
            }
        }

    }
}
