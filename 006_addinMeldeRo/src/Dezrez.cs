/*
 * Connects a contacts add-in to a SQL Server database named DezrezCache and exposes four kinds of
 * record from it: agents, branches, companies and customers. load opens one shared connection,
 * which cacheRecord, getContactData and find all use, and unload closes it. A full export runs as
 * cacheStart, then repeated cacheRecord calls that each return one record, then cacheStop. find
 * builds a separate parameterised query per configured entity and gathers matches up to a row
 * limit. actShowContact opens a card for a customer or company through a COM object on a separate
 * thread.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Reflection;
using CookComputing.XmlRpc;
using System.Data.SqlClient;
using System.Data;
using System.Threading;
using UCClient;

namespace addinMeldeRo
{
    /// <summary>
    /// Each record gets a string id that starts with one digit for its kind: 0 customer, 1 agent, 2
    /// company, 3 branch. The rest is the numeric key from the database. getContactData and
    /// actShowContact split ids by this prefix.
    /// </summary>
    public class Dezrez : ContactsBase
    {
        /// <summary>
        /// The member names match the entity names that the string switches in this class compare
        /// against, and that appear as subpacket names under the "entities" configuration packet.
        /// </summary>
        internal enum Entities { Agents, Branches, Companies, Customers };

        /// <summary>
        /// Opened in load and released in unload. cacheRecord, getContactData and find all run
        /// their commands on this single connection.
        /// </summary>
        SqlConnection sqlConn;
        /// <summary>
        /// The configuration page. getProperty creates it on first request and hands back the same
        /// instance after that.
        /// </summary>
        private cfgDezrez pageDezrez;

        // Cache
        dbPacket cacheEntities;
        /// <summary>
        /// State for the cache cursor, kept between calls. cacheEntities holds the entity names
        /// still to export, cacheRecs is the open reader for the current entity, and cacheEntity is
        /// that entity's name.
        /// </summary>
        SqlDataReader cacheRecs;
        string cacheEntity;

        #region ContactsBase implementation

        /// <summary>
        /// No picture exists for any type or state, so callers always get null here.
        /// </summary>
        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        protected override Image icon16
        {
            get { return Properties.Resources.Dezrez16.ToBitmap(); }
        }

        protected override Image icon32
        {
            get { return Properties.Resources.Dezrez32.ToBitmap(); }
        }

        protected override string name
        {
            get { return "Dezrez"; }
        }

        private dbPacket _configControls;
        /// <summary>
        /// Built lazily once. The page Id "cfgDezrez" is the key that getProperty matches, after
        /// lowercasing, to return the page object.
        /// </summary>
        protected override dbPacket m_configurationControls
        {
            get 
            {
                if (_configControls == null)
                    _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgDezrez</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                return _configControls; 
            }
        }

        /// <summary>
        /// The property name is lowercased before the switch, so "cfgDezrez" and "CFGDEZREZ" both
        /// match the page case. Unknown names fall through and return null.
        /// </summary>
        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                case "cfgdezrez":
                    if (pageDezrez == null)
                    {
                        pageDezrez = new cfgDezrez();
                    }
                    return pageDezrez;
                // Advertises cache support, which cacheStart, cacheRecord and cacheStop implement
                // below.
                case "capabilities":
                    return new dbPacket("Capabilities",
                        "Cache=Yes"
                        );

            }
            return null;
        }

        /// <summary>
        /// The dialog edits the configuration it is given. cfg is replaced only when the user
        /// confirms with OK; for any other result the caller's packet is left as it was.
        /// </summary>
        protected override DialogResult configure(ref dbPacket cfg)
        {
            frmCfgDezrez frm = new frmCfgDezrez();

            frm.Config = cfg;

            DialogResult res = frm.ShowDialog();
            if (res == DialogResult.OK)
                cfg = frm.Config;

            return res;
        }

        /// <summary>
        /// Builds a SQL login connection string from the configured Server and Username and opens
        /// the connection. Any failure is logged and then thrown again, so the host sees the load
        /// fail.
        /// </summary>
        protected override void load()
        {
            try
            {
                // The stored password is decrypted with the key "Dezrez". If the result is empty,
                // the plain Password value is used instead.
                string pwd = pwd = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "Dezrez");
                if (pwd == "") pwd = m_config.get_Value("Password", "").ToString();//for backwards compatibility
                SqlConnectionStringBuilder csb = new SqlConnectionStringBuilder();
                csb.InitialCatalog = "DezrezCache";
                csb.DataSource = m_config.get_Value("Server", "").ToString();
                csb.UserID = m_config.get_Value("Username", "").ToString();
                csb.Password = pwd;
                sqlConn = new SqlConnection(csb.ConnectionString);
                sqlConn.Open();
            }
            catch (Exception ex)
            {
                AddLogRow("Load failed. Exception: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Returns one record per call. If the current reader still has a row, that row is
        /// converted and returned. Otherwise the loop closes the reader and takes the next entity
        /// name from cacheEntities. It removes that name so it is not read again, then opens a
        /// query for it. An entity whose query throws, or that has no rows, is skipped, and the
        /// loop moves on. Once no entity names remain, the result carries Eof=1. cacheStart must
        /// run first, because cacheEntities is only assigned there.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            if (cacheRecs == null || !cacheRecs.Read())
            {
                while (true)
                {
                    if (cacheRecs != null)
                    {
                        cacheRecs.Close();
                        cacheRecs.Dispose();
                        cacheRecs = null;
                    }

                    // End of the export: every configured entity has been read or skipped.
                    if (cacheEntities.SubPackets.Count == 0)
                        return new dbResult("SUCCESS", new dbValues("Eof=1"));
                    cacheEntity = cacheEntities.SubPackets[0].Name;
                    cacheEntities.SubPackets[0].RemoveFromParent();

                    SqlCommand sqlComm = new SqlCommand();
                    sqlComm.Connection = sqlConn;
                    // Any name other than the first three, including unknown ones, reads from the
                    // customer view.
                    switch (cacheEntity)
                    {
                        case "Agents":
                            sqlComm.CommandText = "SELECT * FROM vwAgent";
                            break;
                        case "Branches":
                            sqlComm.CommandText = "SELECT * FROM vwBranch";
                            break;
                        case "Companies":
                            sqlComm.CommandText = "SELECT * FROM vwCompany";
                            break;
                        case "Customers":
                        default:
                            sqlComm.CommandText = "SELECT * FROM vwCustomer";
                            break;
                    }

                    try
                    {
                        cacheRecs = sqlComm.ExecuteReader();
                    }
                    catch (Exception ex)
                    {
                        AddLogRow("ExecuteReader failed. Exception: " + ex.Message);
                        cacheRecs = null;
                    }

                    // The first row must be read here, before leaving the loop, so that the return
                    // below converts a current row. An empty result goes round the loop again to
                    // the next entity.
                    if (cacheRecs != null && cacheRecs.Read())
                        break;
                }
            }

            return new dbResult("SUCCESS",getContactForCache(cacheRecs, cacheEntity));
        }

        /// <summary>
        /// Maps the current reader row to a contact packet named after the entity, with the id
        /// prefix for that kind. For example, CustomerID 57 becomes Id "057". Street joins the
        /// address lines with CRLF; a database null becomes an empty string in this concatenation,
        /// so the blank line stays. An unknown entity name yields a packet with no values.
        /// </summary>
        private dbPacket getContactForCache(SqlDataReader ent, string entityName)
        {
            dbPacket res;

            dbPacket contact = new dbPacket(entityName, "");
        
            switch (entityName)
            {
                // An agent is a Contact. Its company name comes from the Name column.
                case "Agents"://just contact values required for children
                    contact.set_Value("ContactType", null, "Contact");
                    contact.set_Value("ContactName", null, ent["ContactName"]);
                    contact.set_Value("CompanyName", null, ent["Name"]);
                    contact.set_Value("Id", null, "1" + ent["ID"]); //branch ID
                    contact.set_Value("Telephone\\Mobile", null, ent["Mobile"]);

                    // The second argument true creates the nested Address\Business packet if it is
                    // missing, so the address values below are written under it.
                    res = contact.get_SubPacket("Address\\Business", true);
                    res.set_Value("Street", null, ent["StreetAddress1"] + "\r\n" + ent["StreetAddress2"] + "\r\n" + ent["Town"]);
                    res.set_Value("Town", null, ent["City"]);
                    res.set_Value("PostalCode", null, ent["Postcode"]);
                    break;
                case "Branches":
                    // A branch is a Company with prefix 3. Its full address includes County and
                    // Country, which the agent mapping does not set.
                    contact.set_Value("ContactType", null, "Company");
                    contact.set_Value("CompanyName", null, ent["Name"]);
                    contact.set_Value("Id", null, "3" + ent["EstateAgentBranchID"]);
                    contact.set_Value("Telephone\\Main", null, ent["Telephone"]);
                    contact.set_Value("Telephone\\Alternate", null, ent["Telephone2"]);
                    contact.set_Value("Email", null, ent["Email"]);
                    contact.set_Value("Website", null, ent["URL"]);

                    res = contact.get_SubPacket("Address\\Business", true);
                    res.set_Value("Street", null, ent["StreetAddress1"] + "\r\n" + ent["StreetAddress2"] + "\r\n" + ent["Town"]);
                    res.set_Value("Town", null, ent["City"]);
                    res.set_Value("County", null, ent["County"]);
                    res.set_Value("PostalCode", null, ent["Postcode"]);
                    res.set_Value("Country", null, ent["Country"]);
                    break;
                case "Companies":
                    // A company is a Company with prefix 2. Its address columns (TownCity,
                    // Address4) differ from those of agents and branches, and up to four phone
                    // numbers are copied.
                    contact.set_Value("ContactType", null, "Company");
                    contact.set_Value("CompanyName", null, ent["CompanyName"]);
                    contact.set_Value("Id", null, "2" + ent["CompanyID"]);

                    res = contact.get_SubPacket("Address\\Business", true);
                    res.set_Value("Street", null, ent["StreetAddress1"] + "\r\n" + ent["StreetAddress2"]);
                    res.set_Value("Town", null, ent["TownCity"]);
                    res.set_Value("County", null, ent["Address4"]);
                    res.set_Value("PostalCode", null, ent["Postcode"]);

                    contact.set_Value("Telephone\\Main", null, ent["Tel"]);
                    contact.set_Value("Telephone\\Alternate1", null, ent["Tel1"]);
                    contact.set_Value("Telephone\\Alternate2", null, ent["Tel2"]);
                    contact.set_Value("Telephone\\Alternate3", null, ent["Tel3"]);
                    break;
                case "Customers":
                    // A customer is a Contact with prefix 0. It uses the same address and phone
                    // columns as companies, but takes its name from the Names column.
                    contact.set_Value("ContactType", null, "Contact");
                    contact.set_Value("ContactName", null, ent["Names"]);
                    contact.set_Value("Id", null, "0" + ent["CustomerID"]);

                    res = contact.get_SubPacket("Address\\Business", true);
                    res.set_Value("Street", null, ent["StreetAddress1"] + "\r\n" + ent["StreetAddress2"]);
                    res.set_Value("Town", null, ent["TownCity"]);
                    res.set_Value("County", null, ent["Address4"]);
                    res.set_Value("PostalCode", null, ent["Postcode"]);

                    contact.set_Value("Telephone\\Main", null, ent["Tel"]);
                    contact.set_Value("Telephone\\Alternate1", null, ent["Tel1"]);
                    contact.set_Value("Telephone\\Alternate2", null, ent["Tel2"]);
                    contact.set_Value("Telephone\\Alternate3", null, ent["Tel3"]);
                    break;
                default:
                    break;
            }

            return contact;
        }

        /// <summary>
        /// Resets the cache cursor. cacheRecord consumes cacheEntities by removing one subpacket
        /// per entity, so this packet is taken afresh from the configuration at each start.
        /// </summary>
        protected override void cacheStart()
        {
            //clone the entities packet
            cacheEntities = m_config.get_SubPacket("entities").Clone("");
            //initialise variables
            cacheEntity = null;
            cacheRecs = null;
        }

        /// <summary>
        /// Closes any reader still open, for example when the export stops before Eof, and clears
        /// the cursor. Calling it twice does no harm, because each field is null-checked or simply
        /// set to null.
        /// </summary>
        protected override void cacheStop()
        {
            if (cacheRecs != null)
            {
                if(!cacheRecs.IsClosed)
                    cacheRecs.Close();
                cacheRecs.Dispose();
                cacheRecs = null;
            }
            cacheEntities = null;
            cacheEntity = null;
        }

        // Actions

        protected override dbResult actShowContact(string id)
        {
            return actShowContact(id, null);
        }

        /// <summary>
        /// Arguments passed as one object to the thread started by actShowContact. idType is the id
        /// prefix digit and id is the numeric key.
        /// </summary>
        struct showOakCardParams
        {
            public short idType;
            public int id;
            public string tel;
            public bool upd;
        }

        /// <summary>
        /// Runs on its own thread, so the modal card does not block the caller. It creates the COM
        /// object late-bound from its ProgID, calls attach with two nulls, and then calls
        /// showOakCardModal with the prefix, the key and the phone number. Every exception is
        /// caught and logged, because nothing outside this thread could catch it.
        /// </summary>
        private void threadShowContact(object parameters) 
        {
            try
            {
                showOakCardParams p = (showOakCardParams)parameters;
                Type tg = Helper.GetTypeFromProgID("PopListCOM.Poplist");
                // The ProgID lookup gives null when the object is not registered. In that case the
                // method logs and does nothing more.
                if (tg == null)
                {
                    AddLogRow("PopListCOM object is not registered");
                    return;
                }
                object plo = Activator.CreateInstance(tg);
                tg.InvokeMember("attach", BindingFlags.InvokeMethod, null, plo, new object[] { null, null });
                tg.InvokeMember("showOakCardModal", BindingFlags.InvokeMethod, null, plo, new object[] { p.idType, p.id, p.tel });
            }
            catch (System.Exception ex)
            {
                AddLogRow("Exception while popping: " + ex.ToString());
            }
        }

        /// <summary>
        /// Only customer ids (prefix 0) and company ids (prefix 2) can be shown. For example, "257"
        /// becomes idType 2 with id 57. Any other digit shows a warning box and returns
        /// FAILURE/NOTAVAILABLE. A first character that is not a digit makes Convert.ToInt16 throw.
        /// </summary>
        protected override dbResult actShowContact(string id, dbPacket packet)
        {
            short idType = 0;

            idType = Convert.ToInt16(id[0].ToString());

            if (idType == 0 || idType == 2)
            {
                int actId = Convert.ToInt32(id.Substring(1));
                string tel = "";
                if (packet != null) //for the particular case of lead capture, the tel number is passed in the packet
                {
                    tel = packet.get_Value("Tel", "").ToString();
                }

                showOakCardParams p = new showOakCardParams();
                p.idType = idType;
                p.id = actId;
                p.tel = tel;
                p.upd = false;
                
                // The method returns success as soon as the thread starts, not when the card
                // closes or after the COM calls succeed.
                Thread t = new Thread(threadShowContact);
                t.Start(p);

                return errSuccess;
            }
            else
            {
                MessageBox.Show("Contacts of this type cannot be popped. Try a customer or company instead.",
                                            "Dezrez", 
                                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return new dbResult("FAILURE", "NOTAVAILABLE", "Cannot show contacts of this type");
                    
            }
        }	

        /// <summary>
        /// Picks the view from the id prefix, then looks up the key made from the remaining
        /// characters. For example, "3012" looks up EstateAgentBranchID 12. The row is mapped the
        /// same way as during caching. It returns null when no row matches, or when parsing or the
        /// query throws; those errors are logged.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
            string entityName = "";
            try
            {
                SqlCommand sqlComm = new SqlCommand();
                sqlComm.Connection = sqlConn;
                switch (id[0])
                {
                    case '2':
                        sqlComm.CommandText = "SELECT TOP 1 * FROM vwCompany WHERE CompanyID=@id";
                        entityName = "Companies";
                        break;
                    case '1':
                        sqlComm.CommandText = "SELECT TOP 1 * FROM vwAgent WHERE ID=@id";
                        entityName = "Agents";
                        break;
                    case '0':
                        sqlComm.CommandText = "SELECT TOP 1 * FROM vwCustomer WHERE CustomerID=@id";
                        entityName = "Customers";
                        break;
                    case '3':
                    // Prefix 3 and any other first character read from the branch view.
                    default:
                        sqlComm.CommandText = "SELECT TOP 1 * FROM vwBranch WHERE EstateAgentBranchID=@id";
                        entityName = "Branches";
                        break;
                }
                sqlComm.Parameters.AddWithValue("@id", Convert.ToInt32(id.Substring(1)));
                SqlDataReader res = sqlComm.ExecuteReader();
                sqlComm.Dispose();
                dbPacket rec;

                if (res.Read())
                {
                    rec = getContactForCache(res, entityName);
                }
                else
                {
                    rec = null;
                }

                res.Close();
                res.Dispose();

                return rec;
            }
            catch (Exception ex)
            {
                AddLogRow("GetContactData failed. Exception: " + ex.Message);
            }

            return null;
        }

        /// <summary>
        /// MaxRows defaults to 1 and is capped at 200. Criteria come from Who, Where, What and
        /// Telephone. Each configured entity gets its own query, made of the non-empty criteria
        /// joined with AND. Matching rows from all entities collect in one "Entities" packet,
        /// wrapped in a "packet" packet. Searching stops once the total reaches maxRows. If nothing
        /// matches at all, the result is FAILURE/DATAERROR.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            dbPacket res = null;

            int maxRows = int.Parse(vars.get_Value("MaxRows", 1).ToString());
            if (maxRows > 200) maxRows = 200;
            int foundRows = 0;

            string who = vars.get_Value("Who", null).ToString();
            string where = vars.get_Value("Where", null).ToString();
            string what = vars.get_Value("What", null).ToString();

            // Keeps only the digits of the phone number, so "(020) 79-46" becomes "0207946".
            string tel = "";//clean the telephone number to just be the numbers (+the lookup will be fuzzy with the dbreader separately)
            string telInput = vars.get_Value("Telephone", "").ToString();
            for (int i = 0; i < telInput.Length; i++)
            {
                if (telInput[i] >= '0' && telInput[i] <= '9')
                    tel += telInput[i];
            }
            // Worked example: "0207946" has more than four digits and starts with 0, so it becomes
            // "207946" and then "%2%0%7%9%4%6%". LIKE then matches these digits in order with any
            // characters between them, such as spaces or dashes. testFuzzyTel checks the digits
            // again afterwards.
            if (tel != "")//if there is a phone number, trim the initial 0 (if it exists) then wrap with '%' so that the searching is fuzzy.
            {
                if ((tel.Length > 4) && (tel[0] == '0'))
                    tel = tel.Substring(1);
                string fTel = "";
                foreach (char c in tel)
                    fTel += "%" + c;
                tel = fTel + "%";
            }

            string sqlquery;//separate query for each entity

            // The "true" argument creates the entities subpacket if it is missing. Entities are
            // searched in the order they appear there, which decides which ones fill the row limit
            // first.
            foreach (dbPacket entType in m_config.get_SubPacket("entities", true).SubPackets)
            {
                SqlCommand sqlComm = new SqlCommand();
                sqlComm.Connection = sqlConn;
                switch (entType.Name)
                {
                    case "Agents":
                        sqlquery = "SELECT * FROM vwAgent WHERE ";
                        if (tel != "")
                        {
                            sqlquery += "(Mobile LIKE @tel) AND ";
                            sqlComm.Parameters.AddWithValue("@tel", tel);
                        }
                        if (who != "")
                        {
                            sqlquery += "(ContactName LIKE @who " + 
                                ") AND ";
                            sqlComm.Parameters.AddWithValue("@who", "%" + who + "%");
                        }
                        if (where != "")
                        {
                            sqlquery += "(StreetAddress1 LIKE @where OR StreetAddress2 LIKE @where OR Town LIKE @where OR City LIKE @where OR Postcode LIKE @where) AND ";
                            sqlComm.Parameters.AddWithValue("@where", "%" + where + "%");
                        }
                        // Cuts off the trailing " AND ", which is five characters, left by the
                        // last clause that was added.
                        sqlquery = sqlquery.Substring(0, sqlquery.Length - 5);
                        break;
                    case "Branches":
                        sqlquery = "SELECT * FROM vwBranch WHERE ";
                        if (tel != "")
                        {
                            sqlquery += "(Telephone LIKE @tel OR Telephone2 LIKE @tel" +
                                    ") AND ";
                            sqlComm.Parameters.AddWithValue("@tel", tel);
                        }
                        if (who != "")
                        {
                            sqlquery += "(Name LIKE @who " + 
                                ") AND ";
                            sqlComm.Parameters.AddWithValue("@who", "%" + who + "%");
                        }
                        if (where != "")
                        {
                            sqlquery += "(StreetAddress1 LIKE @where OR StreetAddress2 LIKE @where OR Town LIKE @where" +
                                        " OR City LIKE @where OR County LIKE @where" +
                                        " OR Postcode LIKE @where OR Country LIKE @where) AND ";
                            sqlComm.Parameters.AddWithValue("@where", "%" + where + "%");
                        }
                        // What, matched against Email and URL, is a criterion only for branches.
                        // The other entities ignore it.
                        if (what != "")
                        {
                            sqlquery += "(Email LIKE @what OR URL LIKE @what) AND ";
                            sqlComm.Parameters.AddWithValue("@what", "%" + what + "%");
                        }
                        // ORDER BY Deleted ASC puts rows that are not deleted ahead of deleted
                        // ones, so they take the limited result slots first.
                        sqlquery = sqlquery.Substring(0, sqlquery.Length - 5) + " ORDER BY Deleted ASC";//Non-deleted found first
                        break;
                    case "Companies":
                        sqlquery = "SELECT * FROM vwCompany WHERE ";
                        if (tel != "")
                        {
                            sqlquery += "(Tel LIKE @tel OR Tel1 LIKE @tel OR Tel2 LIKE @tel OR Tel3 LIKE @tel) AND ";
                            sqlComm.Parameters.AddWithValue("@tel", tel);
                        }
                        if (who != "")
                        {
                            sqlquery += "(CompanyName LIKE @who " + 
                                ") AND ";
                            sqlComm.Parameters.AddWithValue("@who", "%" + who + "%");
                        }
                        if (where != "")
                        {
                            sqlquery += "(StreetAddress1 LIKE @where OR StreetAddress2 LIKE @where OR TownCity LIKE @where OR Address4 LIKE @where OR Postcode LIKE @where) AND ";
                            sqlComm.Parameters.AddWithValue("@where", "%" + where + "%");
                        }
                        sqlquery = sqlquery.Substring(0, sqlquery.Length - 5) + " ORDER BY Deleted ASC, Active DESC";//Non-deleted and active found first
                        break;
                    case "Customers":
                    // Any entity name other than the first three is searched in the customer view.
                    default:
                        sqlquery = "SELECT * FROM vwCustomer WHERE ";
                        if (tel != "")
                        {
                            sqlquery += "(Tel LIKE @tel OR Tel1 LIKE @tel OR Tel2 LIKE @tel OR Tel3 LIKE @tel) AND ";
                            sqlComm.Parameters.AddWithValue("@tel", tel);
                        }
                        if (who != "")
                        {
                            sqlquery += "(Names LIKE @who " + 
                                ") AND ";
                            sqlComm.Parameters.AddWithValue("@who", "%" + who + "%");
                        }
                        if (where != "")
                        {
                            sqlquery += "(StreetAddress1 LIKE @where OR StreetAddress2 LIKE @where OR TownCity LIKE @where OR Address4 LIKE @where OR Postcode LIKE @where) AND ";
                            sqlComm.Parameters.AddWithValue("@where", "%" + where + "%");
                        }
                        sqlquery = sqlquery.Substring(0, sqlquery.Length - 5) + " ORDER BY Deleted ASC, Active DESC";//Non-deleted and active found first
                        break;
                }

                // When the only criterion given is What, the entities other than branches have no
                // parameters, so they are skipped without running a query.
                if (sqlComm.Parameters.Count == 0 && what != "")//no criteria apply to this entity
                {
                    sqlComm.Dispose();
                    continue;
                }
                sqlComm.CommandText = sqlquery;
                SqlDataReader recs = sqlComm.ExecuteReader();

                // Each row must also pass testFuzzyTel, because the LIKE pattern can match digits
                // that are far apart. Only rows that pass count toward maxRows.
                while (recs.Read() && (foundRows < maxRows))
                {
                    if (testFuzzyTel(tel, recs, entType.Name))
                    {
                        if (res == null)
                            res = new dbPacket("Entities", "");
                        foundRows++;
                        res.SubPackets.Add(getContactForSearch(recs, entType.Name));
                    }
                }
                recs.Close();
                recs.Dispose();
                
                // Once the limit is reached, the remaining entities are not queried.
                if (foundRows >= maxRows) break;
            }

            if (res == null)
                return new dbResult("FAILURE", "DATAERROR", "No results");
            else
            {
                dbPacket sres = new dbPacket("packet","");
                sres.SubPackets.Add(res);

                return new dbResult("SUCCESS", sres);
            }
        }

        /// <summary>
        /// Checks that the searched digits appear side by side in at least one phone column of the
        /// row. It strips the % wildcards from tel and the non-digits from each column, then tests
        /// whether the column contains the searched digits. For example, search "%2%0%7%" gives
        /// "207"; a Tel of "020 7946" gives "0207946", which contains "207", so the row matches.
        /// With no phone number searched it returns true, so rows found by other criteria are kept.
        /// </summary>
        private bool testFuzzyTel(string tel, SqlDataReader rec, string entityName)
        {
            if (tel != "")
            {
                string fuzzyTel = "";
                foreach (char c in tel)//remove wildcards from tel
                {
                    if (c != '%')
                        fuzzyTel += c;
                }

                string tTel;
                int fRec;
                switch (entityName)
                {
                    case "Agents":
                        if (rec["Mobile"] == null)
                            return false;
                        tTel = "";
                        foreach (char c in rec["Mobile"].ToString())
                            if (c >= '0' && c <= '9') tTel += c;
                        if ((tTel != "") && (tTel.Contains(fuzzyTel))) return true;
                        return false;
                    // The columns are tried in order, and a later one is checked only while no
                    // earlier column has matched.
                    case "Branches":
                        fRec = 0;
                        if (rec["Telephone"] != null)
                        {
                            tTel = "";
                            foreach (char c in rec["Telephone"].ToString())
                                if (c >= '0' && c <= '9') tTel += c;
                            if ((tTel != "") && (tTel.Contains(fuzzyTel))) fRec++;
                        }
                        if ((fRec == 0) && (rec["Telephone2"] != null))
                        {
                            tTel = "";
                            foreach (char c in rec["Telephone2"].ToString())
                                if (c >= '0' && c <= '9') tTel += c;
                            if ((tTel != "") && (tTel.Contains(fuzzyTel))) fRec++;
                        }
                        if(fRec > 0) return true;
                        return false;
                    // Companies, customers and unknown names share the same four columns, Tel to
                    // Tel3, as in their queries.
                    case "Companies":
                    case "Customers":
                    default:
                        fRec = 0;
                        if (rec["Tel"] != null)
                        {
                            tTel = "";
                            foreach (char c in rec["Tel"].ToString())
                                if (c >= '0' && c <= '9') tTel += c;
                            if ((tTel != "") && (tTel.Contains(fuzzyTel))) fRec++;
                        }
                        if ((fRec == 0) && (rec["Tel1"] != null))
                        {
                            tTel = "";
                            foreach (char c in rec["Tel1"].ToString())
                                if (c >= '0' && c <= '9') tTel += c;
                            if ((tTel != "") && (tTel.Contains(fuzzyTel))) fRec++;
                        }
                        if ((fRec == 0) && (rec["Tel2"] != null))
                        {
                            tTel = "";
                            foreach (char c in rec["Tel2"].ToString())
                                if (c >= '0' && c <= '9') tTel += c;
                            if ((tTel != "") && (tTel.Contains(fuzzyTel))) fRec++;
                        }
                        if ((fRec == 0) && (rec["Tel3"] != null))
                        {
                            tTel = "";
                            foreach (char c in rec["Tel3"].ToString())
                                if (c >= '0' && c <= '9') tTel += c;
                            if ((tTel != "") && (tTel.Contains(fuzzyTel))) fRec++;
                        }
                        if(fRec > 0) return true;
                        return false;
                }

            }
            return true;
        }

        /// <summary>
        /// A shorter mapping for search results than getContactForCache. Only the town is kept from
        /// the address, and the full street, county and postcode are left out. The id prefixes are
        /// the same, so a search result's Id works with getContactData and actShowContact.
        /// </summary>
        private dbPacket getContactForSearch(SqlDataReader ent, string type)
        {
            dbPacket contact = new dbPacket(type, "");

            switch (type)
            {
                case "Agents":
                    contact.set_Value("ContactType", null, "Contact");
                    contact.set_Value("ContactName", null, ent["ContactName"]);
                    contact.set_Value("CompanyName", null, ent["Name"]);
                    contact.set_Value("Id", null, "1" + ent["ID"]);
                    contact.set_Value("Telephone\\Mobile", null, ent["Mobile"]);
                    contact.set_Value("Address\\Business\\Town", null, ent["City"]);
                    break;
                case "Branches":
                    contact.set_Value("ContactType", null, "Company");
                    contact.set_Value("CompanyName", null, ent["Name"]);
                    contact.set_Value("Id", null, "3" + ent["EstateAgentBranchID"]);
                    contact.set_Value("Telephone\\Main", null, ent["Telephone"]);
                    contact.set_Value("Telephone\\Alternate", null, ent["Telephone2"]);
                    contact.set_Value("Email", null, ent["Email"]);
                    contact.set_Value("Address\\Business\\Town", null, ent["City"]);
                    break;
                case "Companies":
                    contact.set_Value("ContactType", null, "Company");
                    contact.set_Value("CompanyName", null, ent["CompanyName"]);
                    contact.set_Value("Id", null, "2" + ent["CompanyID"]);
                    contact.set_Value("Address\\Business\\Town", null, ent["TownCity"]);
                    contact.set_Value("Telephone\\Main", null, ent["Tel"]);
                    contact.set_Value("Telephone\\Alternate1", null, ent["Tel1"]);
                    contact.set_Value("Telephone\\Alternate2", null, ent["Tel2"]);
                    contact.set_Value("Telephone\\Alternate3", null, ent["Tel3"]);
                    break;
                case "Customers":
                default:
                    contact.set_Value("ContactType", null, "Contact");
                    contact.set_Value("ContactName", null, ent["Names"]);
                    contact.set_Value("Id", null, "0" + ent["CustomerID"]);
                    contact.set_Value("Address\\Business\\Town", null, ent["TownCity"]);
                    contact.set_Value("Telephone\\Main", null, ent["Tel"]);
                    contact.set_Value("Telephone\\Alternate1", null, ent["Tel1"]);
                    contact.set_Value("Telephone\\Alternate2", null, ent["Tel2"]);
                    contact.set_Value("Telephone\\Alternate3", null, ent["Tel3"]);
                    break;
            }

            return contact;
        }

        /// <summary>
        /// Closes the connection if it is open, disposes it and clears the field. A later load
        /// creates a new connection, and unload with no connection does nothing.
        /// </summary>
        protected override void unload()
        {
            //clean up
            if (sqlConn != null)
            {
                if (sqlConn.State == ConnectionState.Open)
                    sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
            }
        }

        /// <summary>
        /// No work is done here; the connection is opened in load instead.
        /// </summary>
        protected override void initialize()
        {
        }
        #endregion
    }
}
