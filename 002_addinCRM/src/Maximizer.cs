/*
 * Connects the contacts framework to a Maximizer database over ODBC, and to a running Maximizer
 * client over COM. initialize builds the connection from configuration, load opens it and unload
 * closes it. getContactData, find and the cacheStart, cacheRecord, cacheStop sequence all query
 * that one connection. Every query switches on the DBType setting: "MaxODBC" uses the Client table
 * with quoted text record types, and any other value uses AMGR_Client with numeric ones. Record
 * ids are built as Data_Machine_Id.Sequence_Number:Client_Id, so getContactData reads the part
 * before the colon and actShowContact the part after it.
 */
using System;
using System.Collections.Generic;
using UCClient;
using System.Windows.Forms;
using System.Drawing;
using System.Data.Odbc;
using System.Data;
using MaximizerTLB;

namespace addinCRM
{
	/// <summary>
	/// Record types 1, 31 and 2 correspond to Companies, Contacts and Individuals in every query
	/// and converter below.
	/// </summary>
	public class Maximizer : ContactsBase
	{
		#region Member data

		/// <summary>
		/// Created by initialize and opened by load; every command in this class comes from it, so
		/// both must run before any query.
		/// </summary>
		private OdbcConnection odbcConn;

        // Data to support caching of records
        private dbPacket cacheEntities;
        /// <summary>
        /// cacheEntity names the type whose rows are being streamed, and null tells cacheRecord to
        /// start the next type; cacheEntities, above, is a clone of the configured types packet
        /// whose subpackets are removed one by one as each type is started.
        /// </summary>
        private string cacheEntity = "";
        /// <summary>
        /// One configuration page, created on first request in getProperty and reused after that.
        /// </summary>
        private cfgMax pageMax;
        /// <summary>
        /// Reader over the current type's rows, kept open across cacheRecord calls so each call can
        /// hand back the next row; closed when exhausted and in cacheStop.
        /// </summary>
        private OdbcDataReader odbcCache;
        /// <summary>
        /// Command that owns odbcCache; it is replaced for each new type and disposed in cacheStop.
        /// </summary>
        private OdbcCommand odbcCacheCommand;

        /// <summary>
        /// Member names match the subpacket names Companies, Contacts and Individuals that
        /// cacheRecord and find look up in the types packet.
        /// </summary>
        internal enum Entities
        {
            Contacts,
            Companies,
            Individuals
        }

        #endregion Member data

        #region Overridables

        /// <summary>
        /// No per-type or per-state pictures are supplied; every input returns null.
        /// </summary>
        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        protected override Image icon16
        {
            get
            {
                return Properties.Resources.max16.ToBitmap();
            }
        }

        protected override Image icon32
        {
            get
            {
                return Properties.Resources.max32.ToBitmap();
            }
        }

        protected override string name
        {
            get
            {
                return "Maximizer";
            }
        }

        private dbPacket _configControls;
        /// <summary>
        /// Built once on first read; the single page Id cfgMax is the same key getProperty answers
        /// with the cfgMax page.
        /// </summary>
        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgMax</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        /// <summary>
        /// Shows frmCfgMax modally and replaces cfg with the dialog's Config only when it closes
        /// with OK; any other result leaves the caller's reference unchanged.
        /// </summary>
        protected override System.Windows.Forms.DialogResult configure(ref dbPacket cfg)
        {
            frmCfgMax dlg = new frmCfgMax();
            dlg.Config = cfg;
            DialogResult result = dlg.ShowDialog();
            if (result == System.Windows.Forms.DialogResult.OK)
                cfg = dlg.Config;
            return result;
        }

        ///<summary>
        /// returns a value if property prop is supported
        ///</summary>
        protected override object getProperty(string prop)
        {
            // Lowercases the key so any casing of "cfgMax" or "Capabilities" matches; unknown keys
            // fall through to null.
            switch (prop.ToLower())
            {
                case "cfgmax":
                    if (pageMax == null)
                        {
                            pageMax = new cfgMax();
                        }

                    return pageMax;
                case "capabilities":
                    // Reports the cache capability that the cacheStart, cacheRecord and cacheStop
                    // overrides implement.
                    return new dbPacket("Capabilities", "Cache=Yes");
            }
            return null;
        }
        
        ///<summary>
        ///ShowContact method in driver interface
        ///</summary>
        protected override dbResult actShowContact(String id)
        {
            try
            {
              // Keeps only the Client_Id after the colon: for "3.1207:ABC" tid is "ABC". With no
              // colon IndexOf gives -1, so the whole id is used.
              string tid = id.Substring(id.IndexOf(":") + 1);
              // get the open instance of Maximizer
              MaximizerTLB.AttachToCurrentInstance attachToCurrent = new MaximizerTLB.AttachToCurrentInstanceClass();
              MaximizerTLB.Application max = attachToCurrent.GetApplicationObject();
              System.Diagnostics.Process[] maxProcess;
              // Brings the first MaxApp process window forward before activating the Client
              // window; with no such process this step is skipped and the COM calls still run.
              maxProcess = System.Diagnostics.Process.GetProcessesByName("MaxApp");
              if (maxProcess.Length > 0)
              {
                 Helper.BringToFront(maxProcess[0].MainWindowHandle.ToInt32());
              }
              // activate it
              max.ActivateWindow("Client");
              
              // search for the contact to show it in the 'current' version of Maximizer
              string popmaxPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "PopMax.exe");
              // A PopMax.exe beside this assembly takes precedence and receives the client id as
              // its command line; only without it is the record located through the COM
              // CurrentRecord object.
              if (System.IO.File.Exists(popmaxPath))
              {
                 System.Diagnostics.Process.Start(popmaxPath, tid);
              }
              else
              {
                 MaximizerTLB.CurrentRecord curRecord = attachToCurrent.GetCurrentRecordObject();
                 curRecord.SearchByClientID(tid, 0, 0);
                 curRecord = null;
                 max = null;
                 attachToCurrent = null;
              }
            }
            catch (Exception e)
            {
                // Any exception is logged and reported as a WRONGSTATE failure instead of being
                // thrown to the caller.
                AddLogRow("Exception showing contact: " + e.Message);
                Console.WriteLine(e.Message);
                return new dbResult("FAILURE", "WRONGSTATE", e.Message);
            }
            // Success means the request was dispatched; PopMax is started without waiting for it
            // to exit.
            return base.errSuccess;
		}
                    
        ///<summary>
        ///GetContactData method in driver interface
        ///</summary>
        protected override dbPacket getContactData(String id)
        {
            // Fetches one record by its composite key, limited to the three known record types,
            // and converts it with getContactForCache, so single lookups and cached rows share one
            // shape.
            OdbcCommand odbcGetCommand = odbcConn.CreateCommand();
           	string maxType = "";
            // Any DBType other than MaxODBC, including an empty value, selects AMGR_Client.
            if (m_config.get_Value("DBType", "").ToString() == "MaxODBC")
            {
                maxType = "Client";
            }
            else
            {
                maxType = "AMGR_Client";
            }
            string sqlStatement = "SELECT Data_Machine_Id, Sequence_Number, Record_Type, ";
            if (maxType == "AMGR_Client")
            {
                sqlStatement += "MrMs, ";
            }
            else
            {
                // The MaxODBC column is named Mr/Ms and needs quoting because of the slash;
                // AMGR_Client names it MrMs.
                sqlStatement += "\"Mr/Ms\", ";
            }
            sqlStatement += "First_Name, Initial, Name, Phone_1, Phone_2, Phone_3, Phone_4, Title, Department, Firm, Division, Address_Line_1, Address_Line_2, City, State_Province, Country, Zip_Code, Client_Id, Phone_1_Desc, Phone_2_Desc, Phone_3_Desc, Phone_4_Desc FROM " + maxType + " WHERE Data_Machine_Id=? AND Sequence_Number=? AND ";
            if (maxType == "Client")
            {
                // MaxODBC stores Record_Type as text, so the values are quoted; the AMGR_Client
                // branch compares numbers.
                sqlStatement += "(Record_Type='31' OR Record_Type='1' OR Record_Type='2')";
            }
            else
            {
                sqlStatement += "(Record_Type=31 OR Record_Type=1 OR Record_Type=2)";
            }
            odbcGetCommand.CommandText = sqlStatement;

            // Splits the key before the colon at the dot: "3.1207:ABC" gives tid "3.1207" and
            // parameters 3 and 1207, bound in the same order as the two positional ? markers.
            string tid = id.Substring(0, id.IndexOf(":"));
            odbcGetCommand.Parameters.AddWithValue("?", System.Convert.ToInt32(tid.Substring(0, tid.IndexOf("."))));
            odbcGetCommand.Parameters.AddWithValue("?", System.Convert.ToInt32(tid.Substring(tid.IndexOf(".") + 1)));
            OdbcDataReader reader = odbcGetCommand.ExecuteReader();

            dbPacket contact = null;
            // Only the first row is used; when none matches, contact stays null and null is
            // returned.
            if (reader.Read())
            {
                string type = "";
                // Maps the record type to the type name getContactForCache expects; any other
                // value leaves type empty, which the converter handles as a person record.
                switch (System.Convert.ToInt32(reader["Record_Type"]))
                {
                    case 1:
                        type="Companies";
                        break;
                    case 31:
                        type="Contacts";
                        break;
                    case 2:
                        type="Individuals";
                        break;
                }
                contact = getContactForCache(reader, type);
            }
            reader.Close();
            reader.Dispose();
            odbcGetCommand.Dispose();
            return contact;
        }

        protected override void load()
        {
            // Requires initialize to have created odbcConn.
            odbcConn.Open();
        }

        protected override void unload()
        {
            // Null-safe, so unload can run twice in a row; odbcConn is cleared so a later
            // initialize starts fresh.
            if (odbcConn != null)
            {
                if (odbcConn.State == System.Data.ConnectionState.Open)
                    odbcConn.Close();
                odbcConn.Dispose();
                odbcConn = null;
            }
        }
        
        protected override void initialize()
        {
            // Creates a connection reference from the configuration settings
        
            // decrypt password
            string decryptedPassword = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "Maximizer");
            // An empty decryption result falls back to the plain Password setting.
            if (decryptedPassword == "")
            {
                decryptedPassword = m_config.get_Value("Password", "").ToString();
            }
            // Values from configuration are placed into the connection string as they are; the
            // connection is only opened later, by load.
            odbcConn = new OdbcConnection(String.Format("DSN={0};Uid={1};Pwd={2}", m_config.get_Value("DSN", "").ToString(), m_config.get_Value("User", "").ToString(), decryptedPassword));
        }
		

        protected override void cacheStart()
        {
            // Clones the configured types so cacheRecord can remove each type as it starts without
            // changing m_config; setting cacheEntity to null makes cacheRecord open the first
            // type.
            cacheEntities = m_config.get_SubPacket("types", false).Clone("");
            cacheEntity = null;
        }

        protected override void cacheStop()
        {
            // Clears the pending types as well as the open reader and command, so cacheStart must
            // be called again before cacheRecord.
            cacheEntity = null;
            cacheEntities = null;

            if (odbcCache != null)
            {
                odbcCache.Close();
                odbcCache.Dispose();
                odbcCache = null;
            }
            if (odbcCacheCommand != null)
            {
                odbcCacheCommand.Dispose();
                odbcCacheCommand = null;
            }
        }

        /// <summary>
        /// Returns one record per call, taking the types in the order they appear in the cloned
        /// packet. The loop keeps opening the next type until a reader with rows is positioned, so
        /// types with no rows are passed over without returning anything. Once no types remain it
        /// clears state, resets mreCaching and returns Eof=1.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            while (cacheEntity == null || odbcCache == null || !odbcCache.Read())
            {
                if (odbcCache != null && !odbcCache.Read()) //close the table and release the query
                {
                    odbcCache.Close();
                    odbcCache.Dispose();
                    odbcCache = null;
                }
                // When all types are used up, the end of the cache is signalled with Eof=1 rather
                // than with a failure.
                if (cacheEntities.SubPackets.Count == 0)
                {
                    cacheEntity = null;
                    cacheEntities = null;
                    mreCaching.Reset();
                    return new dbResult("SUCCESS", new dbValues("Eof=1"));
    				
                }

                // Takes the first remaining type and removes it from the clone, so each type is
                // queried once per cacheStart.
                cacheEntity = cacheEntities.SubPackets[0].Name;
        
                // Grab next table
                // Remove from the packet so we don't treat it again
                cacheEntities.SubPackets[0].RemoveFromParent();
        
                // create the appropriate cursor for the table
                if (odbcCacheCommand != null)
                    odbcCacheCommand.Dispose();
                // The previous type's command is disposed above before this one takes its place in
                // odbcCacheCommand, leaving one live cache command.
                OdbcCommand odbcGetCommand = odbcConn.CreateCommand();
                odbcCacheCommand = odbcGetCommand;
                string sqlStatement = "";
                string maxType = "";
                if (m_config.get_Value("DBType", "").ToString() == "MaxODBC")
                {
                    maxType = "Client";
                }
                else
                {
                    maxType = "AMGR_Client";
                }
                // Companies select no person columns, because getContactForCache reads only
                // company fields for that type; Contacts and Individuals share one column list and
                // differ only in Record_Type.
                switch (cacheEntity)
                {
                    case "Companies":
                        sqlStatement = "SELECT Data_Machine_Id, Sequence_Number, Name, Phone_1, Phone_2, Phone_3, Phone_4, Address_Line_1, Address_Line_2, City, State_Province, Country, Zip_Code, Client_Id, Phone_1_Desc, Phone_2_Desc, Phone_3_Desc, Phone_4_Desc FROM " + maxType + " WHERE Record_Type=";
                        if (maxType == "Client")
                        {
                            sqlStatement += "'1'";
                        }
                        else
                        {
                            sqlStatement += "1";
                        }
                        break;
                    case "Contacts":
                        sqlStatement = "SELECT Data_Machine_Id, Sequence_Number, ";
						if (maxType == "AMGR_Client")
                        {
                            sqlStatement += "MrMs, ";
                        }
                        else
                        {
                            sqlStatement += "\"Mr/Ms\", ";
                        }
                        sqlStatement += "First_Name, Initial, Name, Phone_1, Phone_2, Phone_3, Phone_4, Title, Department, Firm, Division, Address_Line_1, Address_Line_2, City, State_Province, Country, Zip_Code, Client_Id, Phone_1_Desc, Phone_2_Desc, Phone_3_Desc, Phone_4_Desc FROM " + maxType + " WHERE Record_Type=";
                        if (maxType == "Client")
                        {
                            sqlStatement += "'31'";
                        }
                        else
                        {
                            sqlStatement += "31";
                        }
                        break;
                    case "Individuals":
                        sqlStatement = "SELECT Data_Machine_Id, Sequence_Number, ";
						if (maxType == "AMGR_Client")
                        {
                            sqlStatement += "MrMs, ";
                        }
                        else
                        {
                            sqlStatement += "\"Mr/Ms\", ";
                        }
                        sqlStatement += "First_Name, Initial, Name, Phone_1, Phone_2, Phone_3, Phone_4, Title, Department, Firm, Division, Address_Line_1, Address_Line_2, City, State_Province, Country, Zip_Code, Client_Id, Phone_1_Desc, Phone_2_Desc, Phone_3_Desc, Phone_4_Desc FROM " + maxType + " WHERE Record_Type=";
                        if (maxType == "Client")
                        {
                            sqlStatement += "'2'";
                        }
                        else
                        {
                            sqlStatement += "2";
                        }
                        break;
                }
                odbcGetCommand.CommandText = sqlStatement;
                odbcCache = odbcGetCommand.ExecuteReader();
                // A type with no rows is closed at once and odbcCache left null, so the loop moves
                // on to the next type.
                if (!odbcCache.HasRows)
                {
                    odbcCache.Close();
                    odbcCache.Dispose();
                    odbcCache = null;
                }
            }
            // Make sure the cache object isn't closed for some reason
            if (odbcCache.IsClosed)
            {
                // Covers a reader that was closed between calls; the caller is told to restart
                // with cacheStart.
                AddLogRow("CacheRecord failed because cache object is closed");
                return new dbResult("FAILURE", "WRONGSTATE", "Cache object is not open. Try CacheStart again.");
            }
            else
                return new dbResult("SUCCESS", getContactForCache(odbcCache, cacheEntity));
        }
		
		// This method converts the current row in the OdbcDataReader to UC Packet format, businessContact
        private dbPacket getContactForCache(OdbcDataReader rec, string type)
        {
            // Builds the Id as Data_Machine_Id.Sequence_Number:Client_Id, the form that
            // getContactData and actShowContact parse back.
            dbPacket temp = new dbPacket("contact");
            temp.set_Value("Id", null, (System.Convert.ToString(rec["Data_Machine_Id"]) + "." + System.Convert.ToString(rec["Sequence_Number"]) + ":" + System.Convert.ToString(rec["Client_Id"])));
            string contactName = "";
            if (type.ToLower() != "companies")
            {
                if (m_config.get_Value("DBType", "").ToString() == "MaxODBC")
                {
                    contactName = System.Convert.ToString(rec["Mr/Ms"]);
                }
                else
                {
                    contactName = System.Convert.ToString(rec["MrMs"]);
                }
                // Joins title, first name, initial and last name with single spaces: a space is
                // added only when the text does not already end in one, so empty parts add
                // nothing. Title "Mr.", first "Ann", an empty initial and name "Lee" give "Mr. Ann
                // Lee"; Trim then removes the leading space an empty title leaves.
                if (!contactName.EndsWith(" "))
                {
                    contactName += " ";
                }
                contactName += System.Convert.ToString(rec["First_Name"]);
                if (!contactName.EndsWith(" "))
                {
                    contactName += " ";
                }
                contactName += System.Convert.ToString(rec["Initial"]);
                if (!contactName.EndsWith(" "))
                {
                    contactName += " ";
                }
                contactName += System.Convert.ToString(rec["Name"]);
                temp.set_Value("ContactName", null, contactName.Trim());
                temp.set_Value("ContactType", null, "Contact");
            }
            else //companies
            {
                temp.set_Value("ContactType", null, "Company");
            }

            // Companies keep their own Name as CompanyName; people take Firm.
            if (type.ToLower() == "companies")
            {
                temp.set_Value("CompanyName", null, System.Convert.ToString(rec["Name"]));
            }
            else
            {
                temp.set_Value("CompanyName", null, System.Convert.ToString(rec["Firm"]));
            }
            // Each phone is stored with its description as the value name, so the four
            // Phone_n_Desc columns decide the keys in the Telephone subpacket.
            dbPacket telephone = temp.get_SubPacket("Telephone", true);
            telephone.set_Value(System.Convert.ToString(rec["Phone_1_Desc"]), null, System.Convert.ToString(rec["Phone_1"]));
            telephone.set_Value(System.Convert.ToString(rec["Phone_2_Desc"]), null, System.Convert.ToString(rec["Phone_2"]));
            telephone.set_Value(System.Convert.ToString(rec["Phone_3_Desc"]), null, System.Convert.ToString(rec["Phone_3"]));
            telephone.set_Value(System.Convert.ToString(rec["Phone_4_Desc"]), null, System.Convert.ToString(rec["Phone_4"]));
           

            // Full postal address goes under Address/Address; the search converter writes only the
            // town, under Address/Business.
            dbPacket addresses = temp.get_SubPacket("Address", true);
            dbPacket address = addresses.get_SubPacket("Address", true);
            address.set_Value("Street", null, System.Convert.ToString(rec["Address_Line_1"]));
            address.set_Value("Street2", null, System.Convert.ToString(rec["Address_Line_2"]));
            address.set_Value("Town", null, System.Convert.ToString(rec["City"]));
            address.set_Value("State", null, System.Convert.ToString(rec["State_Province"]));
            address.set_Value("PostalCode", null, System.Convert.ToString(rec["Zip_Code"]));
            address.set_Value("Country", null, System.Convert.ToString(rec["Country"]));

            // Job fields are written only for person records; the Companies query does not select
            // these columns.
            if (type.ToLower() != "companies")
            {
                temp.set_Value("Title", null, System.Convert.ToString(rec["Title"]));
                temp.set_Value("Department", null, System.Convert.ToString(rec["Department"]));
                temp.set_Value("Division", null, System.Convert.ToString(rec["Division"]));
            }

            return temp;

        }

        /// <summary>
        /// Combines the Telephone, Who, Where and What filters and the configured types into one
        /// parameterized query, and returns at most MaxRows contacts wrapped as packet, Entities,
        /// contact.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            dbPacket searchResults = null;
            // MaxRows defaults to 1; values above 200 are lowered to 200.
            int maxReturn = int.Parse(vars.get_Value("MaxRows", 1).ToString());
            if (maxReturn > 200)
            {
                maxReturn = 200;
            }

            string who = vars.get_Value("Who", null).ToString();
            string where = vars.get_Value("Where", null).ToString();
            string what = vars.get_Value("What", null).ToString();

            string strippedPhone = "";
            string telephone = vars.get_Value("Telephone", "").ToString();
            // Keeps only the digits of the telephone, so separators, spaces and a plus sign are
            // dropped.
            for(int i = 0; i < telephone.Length; i++)
            {
                Char number = telephone[i];
                if (number >= '0' && number <= '9')
                {
                    strippedPhone += number;
                }
            }
            
            //handle country codes and general whoop-de-doo
            if (strippedPhone != "")
            {
                // A leading 0 is dropped only when more than four digits remain, so short numbers
                // keep theirs.
                if (strippedPhone.Length > 4)
                {
                    if ((strippedPhone[0] == '0')) //get rid of leading 0
                    {
                        strippedPhone = strippedPhone.Substring(1);
                    }
                }
            }
            //reverse the string
            char[] charArray = strippedPhone.ToCharArray();
            // Reversing the digits and adding a trailing % turns a suffix match into a prefix LIKE
            // on the Reverse_Phone columns: "012 345 678" becomes "12345678", then "87654321%",
            // which finds any number ending in 12345678.
            Array.Reverse(charArray);
            strippedPhone = new string(charArray);
           
			OdbcCommand odbcFindCommand = odbcConn.CreateCommand();
			string maxType = "";
            string sqlStatement = "";
            if (m_config.get_Value("DBType", "").ToString() == "MaxODBC")
            {
                maxType = "Client";
                // MaxODBC gets no TOP clause; the read loop below enforces maxReturn for both back
                // ends.
                sqlStatement = "SELECT";
            }
            else
            {
                maxType = "AMGR_Client";
                sqlStatement = "SELECT TOP " + maxReturn;
            }
            sqlStatement += " Data_Machine_Id, Sequence_Number, Client_Id, Record_Type, City, Name, ";
            if (maxType == "AMGR_Client")
            {
                // Email columns are selected only for AMGR_Client, from AMGR_User_Fields rows of
                // three fixed Type_Id values; getContactForSearch reads Email1 to Email3 only for
                // that back end.
                sqlStatement += "MrMs, (SELECT TOP 1 AlphaNumericCol FROM AMGR_User_Fields WHERE Client_Id = AMGR_Client.Client_Id AND Type_Id=58850) AS Email1, (SELECT TOP 1 AlphaNumericCol FROM AMGR_User_Fields WHERE Client_Id = AMGR_Client.Client_Id AND Type_Id=58852) AS Email2, (SELECT TOP 1 AlphaNumericCol FROM AMGR_User_Fields WHERE Client_Id = AMGR_Client.Client_Id AND Type_Id=58853) AS Email3, ";
            }
            else
            {
                sqlStatement += "\"Mr/Ms\", ";
            }
            // Every filter clause below ends in " AND ", and the last one is trimmed off once the
            // WHERE part is complete.
            sqlStatement += "First_Name, Initial, Firm, Phone_1, Phone_2, Phone_3, Phone_4, Phone_1_Desc, Phone_2_Desc, Phone_3_Desc, Phone_4_Desc FROM " + maxType + " WHERE ";
            if (strippedPhone != "")
            {
                strippedPhone += "%";
                // ODBC parameters are positional, so each ? needs its own AddWithValue in clause
                // order; the same value is bound four times, once per phone column.
                sqlStatement += "(Reverse_Phone_1 LIKE ? OR Reverse_Phone_2 LIKE ? OR Reverse_Phone_3 LIKE ? OR Reverse_Phone_4 LIKE ?) AND ";
                odbcFindCommand.Parameters.AddWithValue("?", strippedPhone);
                odbcFindCommand.Parameters.AddWithValue("?", strippedPhone);
                odbcFindCommand.Parameters.AddWithValue("?", strippedPhone);
                odbcFindCommand.Parameters.AddWithValue("?", strippedPhone);
            }
						
            if (who != "")
            {
                sqlStatement += "(";
                if (maxType == "AMGR_Client")
                {
                    sqlStatement += "(Name LIKE ? OR First_Name LIKE ? OR Initial LIKE ? OR Firm LIKE ?)) AND ";
                }
                else
                {
                    // lcase lowers the MaxODBC columns to match the lowercased search text, giving
                    // a case-insensitive contains match.
                    sqlStatement += "(lcase(Name) LIKE ? OR lcase(First_Name) LIKE ? OR lcase(Initial) LIKE ? OR lcase(Firm) LIKE ?)) AND ";
                }
                // Wraps the text in % so it matches anywhere in the column: "Lee" becomes "%lee%".
                who = "%" + who.ToLower() + "%";
                odbcFindCommand.Parameters.AddWithValue("?", who);
                odbcFindCommand.Parameters.AddWithValue("?", who);
                odbcFindCommand.Parameters.AddWithValue("?", who);
                odbcFindCommand.Parameters.AddWithValue("?", who);
            }
            if (where != "")
            {
                if (maxType == "AMGR_Client")
                {
                    sqlStatement += "(Address_Line_1 LIKE ? OR Address_Line_2 LIKE ? OR City LIKE ? OR State_Province LIKE ? OR Country LIKE ? OR Zip_Code LIKE ?) AND ";
                }
                else
                {
                    sqlStatement += "(lcase(Address_Line_1) LIKE ? OR lcase(Address_Line_2) LIKE ? OR lcase(City) LIKE ? OR lcase(State_Province) LIKE ? OR lcase(Country) LIKE ? OR lcase(Zip_Code) LIKE ?) AND ";
                }
                where = "%" + where.ToLower() + "%";
                odbcFindCommand.Parameters.AddWithValue("?", where);
                odbcFindCommand.Parameters.AddWithValue("?", where);
                odbcFindCommand.Parameters.AddWithValue("?", where);
                odbcFindCommand.Parameters.AddWithValue("?", where);
                odbcFindCommand.Parameters.AddWithValue("?", where);
                odbcFindCommand.Parameters.AddWithValue("?", where);
            }
            if (what != "")
            {
                if (maxType == "AMGR_Client")
                {
                    sqlStatement += "(Department LIKE ? OR Firm LIKE ? OR Division LIKE ?) AND ";
                }
                else
                {
                    sqlStatement += "(lcase(Department) LIKE ? OR lcase(Firm) LIKE ? OR lcase(Division) LIKE ?) AND ";
                }
                what = "%" + what.ToLower() + "%";
                odbcFindCommand.Parameters.AddWithValue("?", what);
                odbcFindCommand.Parameters.AddWithValue("?", what);
                odbcFindCommand.Parameters.AddWithValue("?", what);
            }
            // Configured types restrict Record_Type; types missing from the packet are left out of
            // the OR list.
            dbPacket types = m_config.get_SubPacket("types", false);
            if (types != null)
            {
                sqlStatement += "(";
                if (types.get_SubPacket("Companies", false) != null)
                {
                    if (maxType == "Client")
                    {
                        sqlStatement += "Record_Type='1' OR ";
                    }
                    else
                    {
                        sqlStatement += "Record_Type=1 OR ";
                    }
                }
                if (types.get_SubPacket("Contacts", false) != null)
                {
                    if (maxType == "Client")
                    {
                        sqlStatement += "Record_Type='31' OR ";
                    }
                    else
                    {
                        sqlStatement += "Record_Type=31 OR ";
                    }
                }
                if (types.get_SubPacket("Individuals", false) != null)
                {
                    if (maxType == "Client")
                    {
                        sqlStatement += "Record_Type='2' OR ";
                    }
                    else
                    {
                        sqlStatement += "Record_Type=2 OR ";
                    }
                }
                // Cuts the last " OR " (4 characters) and closes the group: "(Record_Type=1 OR
                // Record_Type=31 OR " becomes "(Record_Type=1 OR Record_Type=31) AND ".
                sqlStatement = sqlStatement.Remove(sqlStatement.Length - 4) + ") AND ";
			}
            // Removes the final " AND " (5 characters) left by the last clause.
            sqlStatement = sqlStatement.Remove(sqlStatement.Length - 5);
            odbcFindCommand.CommandText = sqlStatement;

            OdbcDataReader reader = odbcFindCommand.ExecuteReader();
            int i2;
			// Stops at maxReturn rows even when the reader has more; this is the only row limit on
			// the MaxODBC branch.
			for (i2 = 0; reader.Read() && i2 < maxReturn; i2++)
			{
				if (searchResults == null)
				{
					searchResults = new dbPacket("Entities", "");
				}

				searchResults.SubPackets.Add(getContactForSearch(reader));
			}

			reader.Close();
			reader.Dispose();
            odbcFindCommand.Dispose();

            // Return if no results were found
            if (searchResults == null)
            {
                // No matching rows is reported as a DATAERROR failure rather than as an empty
                // list.
                return new dbResult("FAILURE", "DATAERROR", "No results");
            }

            // Results are nested as packet, then Entities, then one contact per row.
            dbPacket results = new dbPacket("packet", "");
            results.SubPackets.Add(searchResults);
            return new dbResult("SUCCESS", results);
        }
		
        // This method converts the current row in the OdbcDataReader to UC Packet format, businessContact
        private dbPacket getContactForSearch(OdbcDataReader rec)
        {
            // Takes Record_Type from the row itself, unlike getContactForCache, which is told the
            // type: 1 gives a Company, 2 and 31 give a Contact with name and firm, and other
            // values leave ContactType unset.
            dbPacket temp = new dbPacket("contact");
            temp.set_Value("Id", null, (System.Convert.ToString(rec["Data_Machine_Id"]) + "." + System.Convert.ToString(rec["Sequence_Number"]) + ":" + System.Convert.ToString(rec["Client_Id"])));
            string contactName = "";
            switch (System.Convert.ToInt32(rec["Record_Type"]))
            {
                case 1:
                    temp.set_Value("ContactType", null, "Company");
                    temp.set_Value("CompanyName", null, System.Convert.ToString(rec["Name"]));
                    break;
                case 2:
                case 31:
                    if (m_config.get_Value("DBType", "").ToString() == "MaxODBC")
                    {
                        contactName = System.Convert.ToString(rec["Mr/Ms"]);
                    }
                    else
                    {
                        contactName = System.Convert.ToString(rec["MrMs"]);
                    }
                    // Same spacing rule as getContactForCache, but the name is not trimmed here,
                    // so an empty title leaves a leading space.
                    if (!contactName.EndsWith(" "))
                    {
                        contactName += " ";
                    }
                    contactName += System.Convert.ToString(rec["First_Name"]);
                    if (!contactName.EndsWith(" "))
                    {
                        contactName += " ";
                    }
                    contactName += System.Convert.ToString(rec["Initial"]);
                    if (!contactName.EndsWith(" "))
                    {
                        contactName += " ";
                    }
                    contactName += System.Convert.ToString(rec["Name"]);
                    temp.set_Value("ContactName", null, contactName);
                    temp.set_Value("ContactType", null, "Contact");
                    temp.set_Value("CompanyName", null, System.Convert.ToString(rec["Firm"]));
                    break;
            }

            dbPacket telephone = temp.get_SubPacket("Telephone", true);
            telephone.set_Value(System.Convert.ToString(rec["Phone_1_Desc"]), null, System.Convert.ToString(rec["Phone_1"]));
            telephone.set_Value(System.Convert.ToString(rec["Phone_2_Desc"]), null, System.Convert.ToString(rec["Phone_2"]));
            telephone.set_Value(System.Convert.ToString(rec["Phone_3_Desc"]), null, System.Convert.ToString(rec["Phone_3"]));
            telephone.set_Value(System.Convert.ToString(rec["Phone_4_Desc"]), null, System.Convert.ToString(rec["Phone_4"]));

            dbPacket addresses = temp.get_SubPacket("Address", true);
            dbPacket address = addresses.get_SubPacket("Business", true);
            address.set_Value("Town", null, System.Convert.ToString(rec["City"]));
            // Only AMGR_Client queries select Email1 to Email3; the first becomes the Email value
            // and the other two are appended as extra Email elements, even when they are empty.
            if (m_config.get_Value("DBType", "").ToString() != "MaxODBC")
            {
                temp.set_Value("Email", null, System.Convert.ToString(rec["Email1"]));
                dbPacket addr = new dbPacket("Email");
                addr.InnerText = System.Convert.ToString(rec["Email2"]);
                temp.Append(addr);
                addr = new dbPacket("Email");
                addr.InnerText = System.Convert.ToString(rec["Email3"]);
                temp.Append(addr);
            }

            return temp;
        }

        #endregion Overridables
    }
}
