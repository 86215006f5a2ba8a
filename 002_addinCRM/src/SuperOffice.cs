/*
 * Connects the UCClient contacts framework to a SuperOffice CRM database over ODBC, and to the
 * running SuperOffice client over COM. initialize builds the connection from configuration, load
 * opens it and unload closes it, and each query method reopens it if it has been closed. find
 * turns caller criteria into LIKE patterns and runs findCompanies and then findContacts; both fill
 * one shared Entities packet and count against one row limit. getContactData returns full detail
 * for a single C- or P-prefixed id, and actShowContact switches the client to that record.
 * cacheStart, repeated cacheRecord calls and cacheStop stream every company and person, one packet
 * per call, until a result carrying Eof=1.
 */
using System;
using System.Text;
using System.Data.Odbc;
using UCClient;
using System.Windows.Forms;

namespace addinCRM
{
    /// <summary>
    /// ContactsBase calls these overrides. Ids passed in and out are one letter followed by a
    /// number: C plus CONTACT.contact_id for a company, P plus PERSON.person_id for a person. Every
    /// table name in the SQL is qualified by the configured Prefix value, which defaults to crm5.
    /// </summary>
    public class SuperOffice : ContactsBase
    {
        /// <summary>
        /// Built on first read of m_configurationControls and reused afterwards.
        /// </summary>
        private dbPacket _configControls;
        #region required methods.
        /// <summary>
        /// The id must be at least two characters, with a number after the first letter. Otherwise
        /// id[0] or Convert.ToInt32 throws before any context is set.
        /// </summary>
        protected override dbResult actShowContact(string id)
        {
            global::SuperOffice.COM.Application.SOApplicationClass SOapp = new global::SuperOffice.COM.Application.SOApplicationClass();

            // Only the first SOCRM process found is raised. If none is running, the context is
            // still set through COM.
            System.Diagnostics.Process[] processes = System.Diagnostics.Process.GetProcessesByName("SOCRM");

            if (processes.Length > 0)
            {
                Helper.BringToFront(processes[0].MainWindowHandle.ToInt32());
            }

            // Any first letter other than C is treated as a person.
            if (id[0] == 'C')
            {
                SOapp.SetContext(Convert.ToInt32(id.Substring(1)), global::SuperOffice.COM.Application.SOContexts.eCRM, global::SuperOffice.COM.Application.SOSubContexts.eCrmCompany);
            }
            else
            {
                // A person is shown by first switching to the CRM context with no subcontext and
                // then changing the current person's identity to the numeric part of the id.
                SOapp.SetContext(0, global::SuperOffice.COM.Application.SOContexts.eCRM, global::SuperOffice.COM.Application.SOSubContexts.eNoSubContext);
                SOapp.CurrentPerson.ChangeIdentity(Convert.ToInt32(id.Substring(1)));
            }
            return errSuccess;
        }

        /// <summary>
        /// The dialog edits a copy held in its Config property. cfg is replaced only when the user
        /// confirms with OK, so Cancel leaves the caller's configuration as it was.
        /// </summary>
        protected override System.Windows.Forms.DialogResult configure(ref UCClient.dbPacket cfg)
        {
            frmCfgSuperOffice cfgDlg = new frmCfgSuperOffice();
            cfgDlg.Config = cfg;

            DialogResult result = cfgDlg.ShowDialog();
            if (result == DialogResult.OK)
            {
                cfg = cfgDlg.Config;
            }
            return result;
        }

        protected override System.Drawing.Image getPicture(string type, string state)
        {
            return null;
        }

        /// <summary>
        /// Declares a single configuration page whose Id, cfgSuperOffice, is the key getProperty
        /// answers with the page control.
        /// </summary>
        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgSuperOffice</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        /// <summary>
        /// Settings page handed out by getProperty; created on first request and the same instance
        /// returned afterwards.
        /// </summary>
        private cfgSuperOffice pageSuperOffice;

        protected override object getProperty(string prop)
        {
            // Matching is case-insensitive because the name is lowered first; for example,
            // CfgSuperOffice also returns the page.
            switch (prop.ToLower())
            {
                case "cfgsuperoffice":
                    if (pageSuperOffice == null)
                    {
                        pageSuperOffice = new cfgSuperOffice();
                    }
                    return pageSuperOffice;

                // Declares Cache=Yes, which lets the base class use cacheStart, cacheRecord and
                // cacheStop.
                case "capabilities":
                    return new dbPacket("Capabilities", "Cache=Yes");

                default:
                    break;
            }
            // Any other property name yields null.
            return null;
        }

        protected override System.Drawing.Image icon16
        {
            get { return Properties.Resources.so16.ToBitmap(); }
        }

        protected override System.Drawing.Image icon32
        {
            get { return Properties.Resources.so32.ToBitmap(); }
        }

        protected override string name
        {
            get { return "SuperOffice CRM"; }
        }
        #endregion

        /// <summary>
        /// Returns null when no row matches the id. Otherwise it returns a contact packet with Id,
        /// CompanyName, ContactType, Telephone and Address sub-packets, built from three queries
        /// run one after another on the same command.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
            OdbcCommand cmdCommand = odbcDatabase.CreateCommand();

            // P selects the person joined to its company and country. Any other first letter
            // selects a CONTACT row by contact_id.
            if (id[0] == 'P')
            {
                cmdCommand.CommandText = String.Format("SELECT {0}.CONTACT.name, {0}.COUNTRY.name as country, {0}.PERSON.mrmrs, {0}.PERSON.firstname, {0}.PERSON.middleName, {0}.PERSON.lastname, {0}.PERSON.title " +
                "FROM {0}.PERSON, {0}.CONTACT, {0}.COUNTRY " +
                "WHERE {0}.CONTACT.country_id = {0}.COUNTRY.country_id AND {0}.CONTACT.contact_id = {0}.PERSON.contact_id AND person_id = ?", m_config.get_Value("Prefix", "crm5").ToString());
                // ODBC binds ? markers by position, so this single parameter is matched to the
                // only marker in the text.
                cmdCommand.Parameters.AddWithValue("?", Convert.ToInt32(id.Substring(1)));
            }
            else
            {
                cmdCommand.CommandText = String.Format("SELECT {0}.CONTACT.name, {0}.CONTACT.department, {0}.COUNTRY.name as country " +
                "FROM {0}.CONTACT, {0}.COUNTRY WHERE {0}.CONTACT.country_id={0}.COUNTRY.country_id AND contact_id = ?", m_config.get_Value("Prefix", "crm5").ToString());
                cmdCommand.Parameters.AddWithValue("?", Convert.ToInt32(id.Substring(1)));


            }

            // The connection may have been closed since load, so it is reopened here before the
            // reader runs.
            if (odbcDatabase.State == System.Data.ConnectionState.Closed)
            {
                odbcDatabase.Open();
            }
            // SingleRow asks the provider for at most one row, because the id identifies one
            // record.
            OdbcDataReader dtrResults = cmdCommand.ExecuteReader(System.Data.CommandBehavior.SingleRow);
            if (dtrResults.Read())
            {
                dbPacket dbpResults = new dbPacket("contact");
                // Country is read now because the reader is closed before the address query, and
                // every address packet below is stamped with this value.
                string sCountry = dtrResults["country"].ToString();
                dbpResults.set_Value("Id", null, id);
                dbpResults.set_Value("CompanyName", null, dtrResults["name"].ToString());
                // Replacing CommandText keeps the parameter already added, so the single ? in the
                // phone query binds to the same numeric id. Here owner_id is matched against a
                // person_id or a contact_id.
                cmdCommand.CommandText = String.Format("SELECT phone, description FROM {0}.PHONE WHERE owner_id = ?", m_config.get_Value("Prefix", "crm5").ToString());
                if (id[0] == 'P')
                {
                    cmdCommand.CommandText += " and ptype_idx>=16384"; //limit the type to personal phones
                    // The person's name is the mrmrs value followed by each non-empty part, joined
                    // with single spaces. For example, Dr, Anna, an empty middle name and Berg
                    // give Dr Anna Berg.
                    string sName = dtrResults["mrmrs"].ToString();
                    if (dtrResults["firstname"].ToString() != "") { sName += " " + dtrResults["firstname"].ToString(); }
                    if (dtrResults["middleName"].ToString() != "") { sName += " " + dtrResults["middleName"].ToString(); }
                    if (dtrResults["lastname"].ToString() != "") { sName += " " + dtrResults["lastname"].ToString(); }
                    dbpResults.set_Value("ContactName", null, sName);
                    dbpResults.set_Value("ContactType", null, "Contact");
                    dbpResults.set_Value("Title", null, dtrResults["title"].ToString());
                }
                else
                {
                    dbpResults.set_Value("ContactType", null, "Company");
                    dbpResults.set_Value("Department", null, dtrResults["department"].ToString());
                    // Type 3 is excluded from company phones as well as every personal type.
                    cmdCommand.CommandText += " AND ptype_idx<16384 AND ptype_idx<>3"; //limit the type to company phones
                }
                dtrResults.Close();
                // The reader for the first query is closed before this runs, because a command's
                // reader must be closed before the command is executed again.
                dtrResults = cmdCommand.ExecuteReader();
                dbPacket dbPhone = dbpResults.get_SubPacket("Telephone", true);

                while (dtrResults.Read())
                {
                    try
                    {
                        // Each phone becomes a value named Tel plus its description. Any exception
                        // from set_Value for a row is swallowed, so that phone is skipped and the
                        // loop goes on.
                        dbPhone.set_Value("Tel" + dtrResults["description"].ToString(), null, dtrResults["phone"].ToString());
                    }
                    catch
                    {
                    }
                }

                dtrResults.Close();

                // The address query reuses the same command and bound id once more. It runs only
                // after the phone reader has been closed.
                cmdCommand.CommandText = String.Format("SELECT address1,address2,address3,city, state, county, zipcode FROM {0}.ADDRESS WHERE owner_id = ?", m_config.get_Value("Prefix", "crm5").ToString());
                if (id[0] == 'P')
                {
                    cmdCommand.CommandText += " and atype_idx>=16384"; //limit the type to personal addresses
                }
                else
                {
                    cmdCommand.CommandText += " and atype_idx<16384"; //limit the type to company addresses
                }

                dtrResults = cmdCommand.ExecuteReader();
                dbPacket dbAddr = dbpResults.get_SubPacket("Address", true);
                while (dtrResults.Read())
                {
                    // get_SubPacket is called with the same name on every row, and each row's
                    // address fields are written into the sub-packet that call returns.
                    dbPacket tmp = dbAddr.get_SubPacket("Address", true);
                    tmp.set_Value("Address1", null, dtrResults["address1"].ToString());
                    tmp.set_Value("Address2", null, dtrResults["address2"].ToString());
                    tmp.set_Value("Address3", null, dtrResults["address3"].ToString());
                    tmp.set_Value("Town", null, dtrResults["city"].ToString());
                    tmp.set_Value("State", null, dtrResults["state"].ToString());
                    tmp.set_Value("County", null, dtrResults["county"].ToString());
                    tmp.set_Value("PostalCode", null, dtrResults["zipcode"].ToString());
                    tmp.set_Value("Country", null, sCountry);
                }
                dtrResults.Close();
                dtrResults.Dispose();
                return dbpResults;
            }
            else
            {
                // When no row matches, the reader is released before returning null, so nothing
                // stays open on the connection.
                dtrResults.Close();
                dtrResults.Dispose();
                return null;
            }
        }

        /// <summary>
        /// initialize must have created odbcDatabase before this runs.
        /// </summary>
        protected override void load()
        {
            odbcDatabase.Open();
        }

        /// <summary>
        /// Safe to call more than once: the connection is nulled after disposal, and the null check
        /// skips the second call.
        /// </summary>
        protected override void unload()
        {
            if (odbcDatabase != null)
            {
                if (odbcDatabase.State == System.Data.ConnectionState.Open)
                {
                    odbcDatabase.Close();
                }

                odbcDatabase.Dispose();
                odbcDatabase = null;
            }
        }

        /// <summary>
        /// Builds the connection string from configuration. For example, DSN so and Username u give
        /// DSN=so;Uid=u, followed by ;Pwd= only when either password setting is non-empty.
        /// </summary>
        protected override void initialize()
        {
            string connstr = "DSN=" + m_config.get_Value("DSN", "").ToString();
            if (m_config.get_Value("Username", "").ToString() != "")
            {
                connstr += ";Uid=" + m_config.get_Value("Username", "").ToString();
            }

            if (m_config.get_Value("Password", "").ToString() != "" || m_config.get_Value("EncryptedPassword", "").ToString() != "")
            {
                // EncryptedPassword is tried first. If decryption yields an empty string, the
                // plain Password value is used instead.
                string password = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "SuperOffice");
                if (password == "")
                {
                    password = m_config.get_Value("Password", "").ToString();
                }
                connstr += ";Pwd=" + password;
            }
            odbcDatabase = new OdbcConnection(connstr);
        }

        /// <summary>
        /// Returns FAILURE UNDERLYING with the exception message if either query throws, FAILURE
        /// DATAERROR when nothing matched, and otherwise SUCCESS with a packet wrapping the
        /// Entities list.
        /// </summary>
        protected override dbResult find(UCClient.dbPacket vars)
        {
            // Program to query for contact details
            dbPacket dbpResults = null;
            // MaxRows defaults to 1 when absent and is capped at 200 just below.
            int iLimit = int.Parse(vars.get_Value("MaxRows", 1).ToString());
            int iFound = 0;

            if (iLimit > 200)        // Limit the returned results to 200 
            {
                iLimit = 200;
            }

            string sWho = vars.get_Value("Who", null).ToString();
            string sWhere = vars.get_Value("Where", null).ToString();
            string sWhat = vars.get_Value("What", null).ToString();
            string sTel = "";
            char ch;
            string strP;
            string tel = vars.get_Value("Telephone", "").ToString();

            // Keeps only the digits of the requested number; spaces, plus signs, brackets and
            // dashes are dropped.
            for (int k = 0; k < tel.Length; k++)
            {
                ch = tel[k];
                if (ch >= '0' && ch <= '9')
                {
                    sTel = sTel + ch;
                }
            }
            if (sTel != "")
            {
                // A leading zero is removed only when more than four digits remain, so a short
                // extension such as 0123 keeps it.
                if (sTel.Length > 4 && sTel[0] == '0')
                {
                    sTel = sTel.Substring(1);
                }
                // A % is placed before each digit and one more after the last, so the database
                // matches the digits in order with anything between them. For example, 020 7946
                // 0018 becomes 2079460018 and then %2%0%7%9%4%6%0%0%1%8%.
                strP = "";
                foreach (char c in sTel)
                {
                    strP = strP + "%" + c;
                }
                sTel = strP + "%";
            }
            // Text criteria become contains-matches, so Who=berg becomes %berg%.
            if (sWho != "") { sWho = "%" + sWho + "%"; }
            if (sWhere != "") { sWhere = "%" + sWhere + "%"; }
            if (sWhat != "") { sWhat = "%" + sWhat + "%"; }

            try
            {
                // Each search runs only when its entity sub-packet exists in the configuration.
                // Companies are searched first and raise iFound through ref.
                if (m_config.get_SubPacket("entities", false).get_SubPacket("Companies", false).Valid())
                {
                    findCompanies(sTel, sWho, sWhere, sWhat, iLimit, ref iFound, ref dbpResults);
                }
                if (m_config.get_SubPacket("entities", false).get_SubPacket("Contacts", false).Valid())
                {
                    // Contacts receive the company count by value, so their own limit check starts
                    // from the number of companies already counted.
                    findContacts(sTel, sWho, sWhere, sWhat, iLimit, iFound, ref dbpResults);
                }
            }
            catch (Exception ex)
            {
                return new dbResult("FAILURE", "UNDERLYING", ex.Message);
            }
            // dbpResults stays null when neither search created an Entities packet.
            if (dbpResults == null)
            {
                return new dbResult("FAILURE", "DATAERROR", "No results");
            }
            else
            {
                dbPacket entities = new dbPacket("packet", "");
                entities.SubPackets.Add(dbpResults);
                return new dbResult("SUCCESS", entities);
            }
        }

        /// <summary>
        /// Adds one Entity per person, with Id P plus person_id, to dbpResults, creating that
        /// packet if it is still null. Each person carries one Tel value for every matching phone
        /// row.
        /// </summary>
        private void findContacts(string sTel, string sWho, string sWhere, string sWhat, int iLimit, int iFound, ref dbPacket dbpResults)
        {
            // The query starts from PHONE, so a person appears only through a phone row. The base
            // text ends with AND ( so that the filters below can close the bracket.
            StringBuilder sqlCmdStr = new StringBuilder(String.Format("SELECT {0}.PERSON.person_id, {0}.PHONE.phone, {0}.PHONE.description, " +
                "{0}.PERSON.mrmrs, {0}.PERSON.firstname, {0}.PERSON.middleName, {0}.PERSON.lastname, " +
                "{0}.CONTACT.name, (SELECT TOP 1 {0}.EMAIL.email_address FROM {0}.EMAIL " +
                "WHERE {0}.EMAIL.person_id = {0}.PERSON.person_id) AS email_address FROM {0}.PHONE " +
                "LEFT OUTER JOIN ({0}.PERSON inner join {0}.CONTACT on {0}.person.contact_id={0}.contact.contact_id) ON {0}.phone.owner_id = {0}.person.person_id " +
                "WHERE (ptype_idx >= 16384 OR ptype_idx is null) AND (", m_config.get_Value("Prefix", "crm5").ToString()));
            
            OdbcCommand cmdCommand = odbcDatabase.CreateCommand();
            
            // ODBC parameters are positional, so each AddWithValue must follow the order in which
            // its ? is appended. Who adds two values because its condition has two markers.
            if (sTel != "")
            {
                sqlCmdStr.Append("phone LIKE ?)");
                cmdCommand.Parameters.AddWithValue("?", sTel);
            }

            if (sWho != "")
            {
                // A closing bracket at the end means an earlier filter was written, so this one is
                // joined with AND. For example, Telephone and Who give AND (phone LIKE ?) AND
                // (firstname LIKE ? OR lastname LIKE ?).
                if (sqlCmdStr[sqlCmdStr.Length - 1] == ')') { sqlCmdStr.Append(" AND ("); }
                sqlCmdStr.Append("firstname LIKE ? OR lastname LIKE ?)");
                cmdCommand.Parameters.AddWithValue("?", sWho);
                cmdCommand.Parameters.AddWithValue("?", sWho);
            }

            if (sWhat != "")
            {
                if (sqlCmdStr[sqlCmdStr.Length - 1] == ')') { sqlCmdStr.Append(" AND ("); }
                sqlCmdStr.Append("title LIKE ?)");
                cmdCommand.Parameters.AddWithValue("?", sWhat);
            }

            if (sWhere != "")
            {
                if (sqlCmdStr[sqlCmdStr.Length - 1] == ')') { sqlCmdStr.Append(" AND ("); }
                sqlCmdStr.Append(String.Format("EXISTS (SELECT 1 FROM {0}.ADDRESS WHERE {0}.ADDRESS.owner_id = {0}.PERSON.person_id AND {0}.ADDRESS.atype_idx>=16384 AND {0}.ADDRESS.city LIKE ?))", m_config.get_Value("Prefix", "crm5").ToString()));
                cmdCommand.Parameters.AddWithValue("?", sWhere);
            }

            // With no filters the text still ends in the open bracket from the base query, and
            // 1=1) closes it so every phone row qualifies.
            if (sqlCmdStr[sqlCmdStr.Length - 1] == '(') { sqlCmdStr.Append("1=1)"); }
            OdbcDataReader dtrResults;
            try
            {
                if (odbcDatabase.State == System.Data.ConnectionState.Closed)
                {
                    odbcDatabase.Open();
                }

                cmdCommand.CommandText = sqlCmdStr.ToString();
                dtrResults = cmdCommand.ExecuteReader();
            }
            catch (Exception ex)
            {
                // The failing SQL text is logged before the exception is rethrown to find, which
                // turns it into a FAILURE result.
                AddLogRow("Contact query failed. CommandText: '" + sqlCmdStr.ToString() + "'. Exception: " + ex.Message);
                throw ex;
            }

            dbPacket dbpCompany = null;
            int lastId = 0;
            // Reading stops once iFound reaches iLimit, even if more rows remain.
            while (dtrResults.Read() && iFound < iLimit)
            {
                // The LIKE pattern allows any characters between digits. This second check keeps
                // only rows whose phone contains the wanted digits with nothing between them.
                if (sTel == "" || testFuzzyTel(dtrResults["phone"].ToString(), sTel))
                {
                    // Rows are merged only while consecutive rows carry the same person_id. A
                    // different id closes the pending entity and starts a new one.
                    if (!lastId.Equals(dtrResults["person_id"]))
                    {
                        lastId = Convert.ToInt32(dtrResults["person_id"]);
                        if (dbpCompany != null)
                        {
                            if (dbpResults == null)
                            {
                                dbpResults = new dbPacket("Entities");
                            }
                            // A finished entity is counted when it is added. At iLimit the loop
                            // breaks with nothing pending, so at most iLimit entities come from
                            // the loop.
                            dbpResults.SubPackets.Add(dbpCompany);
                            dbpCompany = null;
                            iFound++;
                            if (iFound == iLimit) { break; }
                        }
                        dbpCompany = new dbPacket("Entity");
                        dbpCompany.set_Value("Id", null, "P" + lastId.ToString());
                        dbpCompany.set_Value("CompanyName", null, dtrResults["name"].ToString());
                        dbpCompany.set_Value("ContactType", null, "Contact");
                        string sName = dtrResults["mrmrs"].ToString();
                        if (dtrResults["firstname"].ToString() != "") { sName += " " + dtrResults["firstname"].ToString(); }
                        if (dtrResults["middleName"].ToString() != "") { sName += " " + dtrResults["middleName"].ToString(); }
                        if (dtrResults["lastname"].ToString() != "") { sName += " " + dtrResults["lastname"].ToString(); }
                        dbpCompany.set_Value("ContactName", null, sName);
                        dbpCompany.set_Value("Email", null, Convert.ToString(dtrResults["email_address"]));
                    }

                    // Each qualifying row adds its own Tel node under Telephone, so a person with
                    // three matching phones gets three nodes.
                    dbPacket dbpPhone = new dbPacket("Tel" + dtrResults["description"].ToString());
                    dbpPhone.InnerText = Convert.ToString(dtrResults["phone"]);
                    dbpCompany.get_SubPacket("Telephone", true).Append(dbpPhone);
                }
            }
            // The entity still pending when reading ends is added here, without raising iFound.
            if (dbpCompany != null)
            {
                if (dbpResults == null)
                {
                    dbpResults = new dbPacket("Entities");
                }
                dbpResults.SubPackets.Add(dbpCompany);
            }
            
            dtrResults.Close();
            dtrResults.Dispose();
        }

        /// <summary>
        /// Same flow as findContacts, but for companies: Id is C plus contact_id, and Who and What
        /// match the company name and department. iFound is passed by ref so the caller sees how
        /// many company entities were counted.
        /// </summary>
        private void findCompanies(string sTel, string sWho, string sWhere, string sWhat, int iLimit, ref int iFound, ref dbPacket dbpResults)
        {
            // Program to query for contact details
            StringBuilder sqlCmdStr = new StringBuilder(String.Format("SELECT {0}.CONTACT.contact_id, {0}.PHONE.phone, {0}.PHONE.description, {0}.CONTACT.name, " +
                "(SELECT TOP 1 {0}.EMAIL.email_address FROM {0}.EMAIL WHERE " +
                "{0}.EMAIL.contact_id = {0}.CONTACT.contact_id) AS email_address FROM {0}.PHONE LEFT OUTER JOIN {0}.CONTACT " +
                "ON {0}.phone.owner_id = {0}.contact.contact_id WHERE ((ptype_idx < 16384 and ptype_idx<>3) OR ptype_idx is null) AND (", m_config.get_Value("Prefix", "crm5").ToString()));

            OdbcCommand cmdCommand = odbcDatabase.CreateCommand();

            if (sTel != "")
            {
                sqlCmdStr.Append("phone LIKE ?)");
                cmdCommand.Parameters.AddWithValue("?", sTel);
            }

            if (sWho != "")
            {
                if (sqlCmdStr[sqlCmdStr.Length - 1] == ')') { sqlCmdStr.Append(" AND ("); }
                // Only the company name is matched for Who, so a single parameter is added.
                sqlCmdStr.Append("name LIKE ?)");
                cmdCommand.Parameters.AddWithValue("?", sWho);
            }

            if (sWhat != "")
            {
                if (sqlCmdStr[sqlCmdStr.Length - 1] == ')') { sqlCmdStr.Append(" AND ("); }
                sqlCmdStr.Append("department LIKE ?)");
                cmdCommand.Parameters.AddWithValue("?", sWhat);
            }

            if (sWhere != "")
            {
                if (sqlCmdStr[sqlCmdStr.Length - 1] == ')') { sqlCmdStr.Append(" AND ("); }
                sqlCmdStr.Append(String.Format("EXISTS (SELECT 1 FROM {0}.ADDRESS WHERE {0}.ADDRESS.owner_id = {0}.CONTACT.contact_id AND {0}.ADDRESS.atype_idx<16384 AND {0}.ADDRESS.city LIKE ?))", m_config.get_Value("Prefix", "crm5").ToString()));
                cmdCommand.Parameters.AddWithValue("?", sWhere);
            }

            // Closes the open bracket when no filter was given, the same way findContacts does.
            if (sqlCmdStr[sqlCmdStr.Length - 1] == '(') { sqlCmdStr.Append("1=1)"); }

            OdbcDataReader dtrResults;
            try
            {
                if (odbcDatabase.State == System.Data.ConnectionState.Closed)
                {
                    odbcDatabase.Open();
                }

                cmdCommand.CommandText = sqlCmdStr.ToString();
                dtrResults = cmdCommand.ExecuteReader();
            }
            catch (Exception ex)
            {
                AddLogRow("Contact query failed. CommandText: '" + sqlCmdStr.ToString() + "'. Exception: " + ex.Message);
                throw ex;
            }
            dbPacket dbpCompany = null;
            int lastId = 0;
            // The shared limit check also covers entities counted by an earlier caller, since
            // iFound arrives already set.
            while (dtrResults.Read() && iFound < iLimit)
            {
                if (sTel == "" || testFuzzyTel(dtrResults["phone"].ToString(), sTel))
                {
                    // A change of contact_id from the previous row finishes the pending company,
                    // following the same grouping as findContacts.
                    if (!lastId.Equals(dtrResults["contact_id"]))
                    {
                        lastId = Convert.ToInt32(dtrResults["contact_id"]);
                        if (dbpCompany != null)
                        {
                            if (dbpResults == null)
                            {
                                dbpResults = new dbPacket("Entities");
                            }
                            dbpResults.SubPackets.Add(dbpCompany);
                            dbpCompany = null;
                            // At iLimit the loop ends with no pending company, so nothing further
                            // is added below.
                            iFound = iFound + 1;
                            if (iFound == iLimit) { break; }
                        }
                        dbpCompany = new dbPacket("Entity");
                        dbpCompany.set_Value("Id", null, "C" + lastId.ToString());
                        dbpCompany.set_Value("CompanyName", null, dtrResults["name"].ToString());
                        dbpCompany.set_Value("ContactType", null, "Company");
                        dbpCompany.set_Value("Email", null, Convert.ToString(dtrResults["email_address"]));
                    }
                    dbPacket dbpTel = new dbPacket("Tel" + dtrResults["description"].ToString());
                    dbpTel.InnerText = Convert.ToString(dtrResults["phone"]);
                    dbpCompany.get_SubPacket("Telephone", true).Append(dbpTel);
                }
            }
            // The last company built is added after the loop without raising iFound.
            if (dbpCompany != null)
            {
                if (dbpResults == null)
                {
                    dbpResults = new dbPacket("Entities");
                }
                dbpResults.SubPackets.Add(dbpCompany);
            }

            dtrResults.Close();
            dtrResults.Dispose();
        }

        /// <summary>
        /// Returns true when the digits of tel appear as one unbroken run inside the digits of
        /// test. For example, pattern %2%0%7%9% gives 2079, and phone +44 20 7946 0018 gives
        /// 442079460018, which contains it.
        /// </summary>
        private bool testFuzzyTel(string test, string tel)
        {
            string sTel = "";
            char ch;
            foreach (char c in tel)
            {
                ch = c;
                if (ch >= '0' && ch <= '9')
                {
                    sTel = sTel + ch;
                }
            }
            // A pattern with no digits accepts every number.
            if (sTel == "")
            {
                return true;
            }
            string sTest = "";
            foreach (char c2 in test)
            {
                ch = c2;
                if (ch >= '0' && ch <= '9')
                {
                    sTest = sTest + ch;
                }
            }
            if (sTel != "" && sTest.Contains(sTel))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Created by initialize, opened by load and reopened on demand by the query methods;
        /// unload disposes it and sets it to null.
        /// </summary>
        private OdbcConnection odbcDatabase;

        /// <summary>
        /// Each call returns one finished company or contact packet. When every configured entity
        /// type is exhausted it returns a SUCCESS result with Eof=1 and clears the cache state, so
        /// cacheStart must run before the next pass.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            dbResult dbrResult = null;
            dbPacket DBP;
            dbPacket dbpTel;
            // cacheEntity is null before the first call and after a type's rows run out. The loop
            // then takes the next entity type and skips any type whose query returns no rows.
            while(cacheEntity == null)
            {
                // No entity types remain, so the reader and cache fields are released and
                // mreCaching is reset before Eof=1 is returned.
                if(cacheEntities.SubPackets.Count == 0)
                {
                    mreCaching.Reset();
                    if(cacheRecs != null)
                    {
                        if(!cacheRecs.IsClosed)
                        {
                            cacheRecs.Close();
                        }
                        cacheRecs.Dispose();
                        cacheRecs = null;
                    }
                    cacheNext = null;
                    cacheEntities = null;
                    cacheLastId = 0;
                    return new dbResult("SUCCESS", new dbValues("Eof=1"));
                }

                //Next entity type to cache
                cacheEntity = cacheEntities.SubPackets[0].Name;
                // The type is removed from the cloned list, so each type is queried once per pass.
                cacheEntities.SubPackets[0].RemoveFromParent(); 

                cacheNext = null;
                cacheLastId = 0;
                // The command from the previous entity type is released before a new one replaces
                // it.
                if (cacheCmd != null)
                    cacheCmd.Dispose();
                // Only the name Companies selects the company query; any other entity name runs
                // the person query.
                if(cacheEntity == "Companies")
                {
                    OdbcCommand cmdCommand = odbcDatabase.CreateCommand();
                    cmdCommand.CommandText = String.Format("SELECT {0}.CONTACT.contact_id, {0}.CONTACT.name, {0}.CONTACT.department, {0}.COUNTRY.name as Country, {0}.PHONE.phone, {0}.PHONE.description, " +
                        "{0}.ADDRESS.address1, {0}.ADDRESS.address2, {0}.ADDRESS.address3, {0}.ADDRESS.city, {0}.ADDRESS.state, {0}.ADDRESS.county, {0}.ADDRESS.zipcode " +
                        "FROM {0}.PHONE LEFT OUTER JOIN {0}.CONTACT " +
                        "ON {0}.phone.owner_id = {0}.contact.contact_id LEFT OUTER JOIN {0}.ADDRESS ON {0}.contact.contact_id = {0}.address.owner_id, {0}.COUNTRY " +
                        "WHERE {0}.CONTACT.country_id={0}.COUNTRY.country_id AND ((ptype_idx < 16384 and ptype_idx<>3) OR ptype_idx is null) and (atype_idx<16384 or atype_idx is null)", m_config.get_Value("Prefix", "crm5").ToString());
                    cacheCmd = cmdCommand;
                    cacheRecs = cmdCommand.ExecuteReader();
                    // An empty result clears cacheEntity, so the while loop moves on to the next
                    // entity type.
                    if(!cacheRecs.HasRows)
                    {
                        cacheRecs.Close();
                        cacheRecs = null; //trigger a skip of this entity type
                        cacheEntity = null;
                        cacheNext = null;
                        cacheLastId = 0;
                    }
                }
                else
                {
                    OdbcCommand cmdCommand = odbcDatabase.CreateCommand();
                    cmdCommand.CommandText = String.Format("SELECT {0}.PERSON.person_id, {0}.PERSON.mrmrs, {0}.PERSON.firstname, {0}.PERSON.middleName, {0}.PERSON.lastname, {0}.PERSON.title, {0}.CONTACT.name, " +
                        "{0}.COUNTRY.name as Country, {0}.PHONE.phone, {0}.PHONE.description, {0}.ADDRESS.address1, {0}.ADDRESS.address2, {0}.ADDRESS.address3, {0}.ADDRESS.city, {0}.ADDRESS.state, {0}.ADDRESS.county, {0}.ADDRESS.zipcode FROM {0}.PHONE " +
                        "LEFT OUTER JOIN ({0}.PERSON inner join {0}.CONTACT on {0}.person.contact_id={0}.contact.contact_id) " +
                        "ON {0}.phone.owner_id = {0}.person.person_id " +
                        " left OUTER JOIN {0}.ADDRESS ON {0}.person.person_id = {0}.address.owner_id, {0}.COUNTRY " +
                        "WHERE {0}.CONTACT.country_id = {0}.COUNTRY.country_id AND (ptype_idx >= 16384 OR ptype_idx is null) and (atype_idx>=16384 or atype_idx is null)", m_config.get_Value("Prefix", "crm5").ToString());
                    cacheCmd = cmdCommand;
                    cacheRecs = cmdCommand.ExecuteReader(); 
                    if(!cacheRecs.HasRows)
                    {
                        cacheRecs.Close();
                        cacheRecs = null; //trigger a skip of this entity type
                        cacheEntity = null;
                        cacheNext = null;
                        cacheLastId = 0;
                    }
                }
            }

            // Rows are grouped by id while they arrive one after another. A packet is returned
            // only when a row with a new id appears, so the row that ends one entity also starts
            // the next.
            while(cacheRecs.Read())
            {
                if(cacheEntity == "Companies")
                {
                    // cacheLastId is 0 at the start of each type, so the first row always starts a
                    // packet. Since there is no earlier packet yet, nothing is returned for that
                    // row.
                    if(!cacheLastId.Equals(cacheRecs["contact_id"]))
                    {
                        if (cacheNext != null) //a new result packet is ready to go
                        {
                            // The finished packet is wrapped now, before cacheNext is replaced by
                            // the packet for the new id.
                            dbrResult = new dbResult("SUCCESS", cacheNext);
                        }

                        //Start of new result
                        cacheLastId = Convert.ToInt32(cacheRecs["contact_id"]);
                        cacheNext = new dbPacket("company");
                        cacheNext.set_Value("Id", null, "C" + cacheLastId);
                        cacheNext.set_Value("CompanyName", null, cacheRecs["name"].ToString());
                        cacheNext.set_Value("ContactType", null, "Company");
                        cacheNext.set_Value("Department", null, cacheRecs["department"].ToString());
                        // Address parts use backslash paths, so they land under Address, then
                        // Business, in the packet.
                        cacheNext.set_Value("Address\\Business\\Street1", null, cacheRecs["address1"].ToString());
                        cacheNext.set_Value("Address\\Business\\Street2", null, cacheRecs["address2"].ToString());
                        cacheNext.set_Value("Address\\Business\\Street3", null, cacheRecs["address3"].ToString());
                        cacheNext.set_Value("Address\\Business\\Town", null, cacheRecs["city"].ToString());
                        cacheNext.set_Value("Address\\Business\\State", null, cacheRecs["state"].ToString());
                        cacheNext.set_Value("Address\\Business\\PostalCode", null, cacheRecs["zipcode"].ToString());
                        cacheNext.set_Value("Address\\Business\\County", null, cacheRecs["county"].ToString());
                        cacheNext.set_Value("Address\\Business\\Country", null, cacheRecs["Country"].ToString());
                        dbpTel = cacheNext.get_SubPacket("Telephone", true);
                        // Values are keyed Tel plus description. A later row with the same
                        // description is written under that same key.
                        dbpTel.set_Value("Tel" + cacheRecs["description"].ToString(), null, cacheRecs["phone"].ToString());
                        if (dbrResult != null)
                        {
                            // The new packet stays in cacheNext with the reader positioned on its
                            // first row, and the next call continues reading from there.
                            return dbrResult; //return until we hit the next id
                        }
                    }
                    else //still in the same record so append phone number
                    {
                        dbpTel = cacheNext.get_SubPacket("Telephone", true);
                        dbpTel.set_Value("Tel" + cacheRecs["description"].ToString(), null, cacheRecs["phone"].ToString());
                    }
                }
                else //contacts
                {
                    // The contact branch follows the same grouping rules as companies, keyed on
                    // person_id.
                    if (!cacheLastId.Equals(cacheRecs["person_id"]))
                    {
                        if(cacheNext != null) //a new result packet is ready to go
                        {
                            dbrResult = new dbResult("SUCCESS", cacheNext);
                        }

                        //Start of new result
                        cacheLastId = Convert.ToInt32(cacheRecs["person_id"]);
                        cacheNext = new dbPacket("contact");
                        cacheNext.set_Value("Id", null, "P" + cacheLastId);
                        cacheNext.set_Value("CompanyName", null, cacheRecs["name"].ToString());
                        // The name is built from mrmrs and the non-empty name parts, as in
                        // getContactData.
                        string sName = cacheRecs["mrmrs"].ToString();
                        if (cacheRecs["firstname"].ToString() != "") { sName += " " + cacheRecs["firstname"].ToString(); }
                        if (cacheRecs["middleName"].ToString() != "") { sName += " " + cacheRecs["middleName"].ToString(); }
                        if (cacheRecs["lastname"].ToString() != "") { sName += " " + cacheRecs["lastname"].ToString(); }
                        cacheNext.set_Value("ContactName", null, sName);

                        cacheNext.set_Value("ContactType", null, "Contact");
                        cacheNext.set_Value("Title", null, cacheRecs["title"].ToString());
                        cacheNext.set_Value("Address\\Business\\Street1", null, cacheRecs["address1"].ToString());
                        cacheNext.set_Value("Address\\Business\\Street2", null, cacheRecs["address2"].ToString());
                        cacheNext.set_Value("Address\\Business\\Street3", null, cacheRecs["address3"].ToString());
                        cacheNext.set_Value("Address\\Business\\Town", null, cacheRecs["city"].ToString());
                        cacheNext.set_Value("Address\\Business\\State", null, cacheRecs["state"].ToString());
                        cacheNext.set_Value("Address\\Business\\PostalCode", null, cacheRecs["zipcode"].ToString());
                        cacheNext.set_Value("Address\\Business\\County", null, cacheRecs["county"].ToString());
                        cacheNext.set_Value("Address\\Business\\Country", null, cacheRecs["Country"].ToString());
                        dbpTel = cacheNext.get_SubPacket("Telephone", true);
                        dbpTel.set_Value("Tel" + cacheRecs["description"].ToString(), null, cacheRecs["phone"].ToString());
                        if(dbrResult != null)
                        {
                            return dbrResult; //return until we hit the next id
                        }
                    }
                    else //still in the same record so append phone number
                    {
                        dbpTel = cacheNext.get_SubPacket("Telephone", true);
                        dbpTel.set_Value("Tel" + cacheRecs["description"].ToString(), null, cacheRecs["phone"].ToString());
                    }
                }
            }
            // The reader is exhausted, so the last packet is returned. Clearing cacheEntity makes
            // the next call move on to the next entity type.
            cacheRecs.Close();
            cacheRecs.Dispose();

            cacheRecs = null;
            cacheEntity = null;
            return new dbResult("SUCCESS", cacheNext); //this will exit cacheStart and return back to caller.
        }

        /// <summary>
        /// Must be called before cacheRecord. The configured entities are cloned so that
        /// cacheRecord can remove types from its copy without changing m_config.
        /// </summary>
        protected override void cacheStart()
        {
            cacheEntities = m_config.get_SubPacket("entities", false).Clone("");
            cacheEntity = null;
            cacheRecs = null;

            if (odbcDatabase.State == System.Data.ConnectionState.Closed)
            {
                odbcDatabase.Open();
            }
        }

        /// <summary>
        /// Releases the reader and command and clears every cache field, so a later cacheStart
        /// begins a fresh pass.
        /// </summary>
        protected override void cacheStop()
        {
            if (cacheRecs != null)
            {
                if (!cacheRecs.IsClosed)
                {
                    cacheRecs.Close();
                }
                cacheRecs.Dispose();
                cacheRecs = null;
            }
            if (cacheCmd != null)
            {
                cacheCmd.Dispose();
                cacheCmd = null;
            }
            cacheEntities = null;
            cacheEntity = null;
            cacheNext = null;
            cacheLastId = 0;
        }
        /// <summary>
        /// Packet being built for cacheLastId; it is returned when a new id appears or when the
        /// reader ends.
        /// </summary>
        dbPacket cacheNext;
        /// <summary>
        /// Open reader for the entity type in cacheEntity; null between types.
        /// </summary>
        OdbcDataReader cacheRecs;
        /// <summary>
        /// Command owning cacheRecs, kept so it can be disposed when the next type starts or on
        /// cacheStop.
        /// </summary>
        OdbcCommand cacheCmd;
        /// <summary>
        /// Entity type now being read; null means cacheRecord must pick the next type.
        /// </summary>
        string cacheEntity;
        /// <summary>
        /// Cloned list of entity types still to be cached; its first sub-packet is consumed on each
        /// change of type.
        /// </summary>
        dbPacket cacheEntities;
        /// <summary>
        /// Id of the rows gathered into cacheNext; 0 means no row has been read for the current
        /// type.
        /// </summary>
        int cacheLastId;
        /// <summary>
        /// Member names match the entity sub-packet names Companies and Contacts used in the
        /// configuration.
        /// </summary>
        internal enum Entities { Companies, Contacts }
    }
}
