/*
 * Connects the host's contact framework to a Lotus Notes database through the Domino COM classes.
 * load opens a session and database from the saved configuration, and the overridden hooks then
 * read it. They look up a contact by universal ID, page through every document of the configured
 * form for caching, and run find queries built from Notes formulas or full-text search. Every path
 * turns documents into the same packet shape with getContactForCache, driven by the "field"
 * subpackets of m_config. The cache calls keep a cursor in two fields, so cacheStart must come
 * before cacheRecord. actShowContact instead drives the running Notes client through late-bound UI
 * classes.
 */
using System;
using System.Reflection;
using System.Data;
using System.Diagnostics;
using System.Windows.Forms;
using UCClient;
using Domino;

namespace addinCRM
{
    /// <summary>
    /// Connects to LOTUS NOTES DATABASE
    /// </summary>
    public class Notes : addinCRM.ContactsBase
    {
        #region vars

        #region Fields

        /// <summary>
        /// Item names of the configured form, filled by staLoad; being static, the value is shared
        /// by every instance and keeps its old contents when the form is not found.
        /// </summary>
        internal static string[] m_FieldList = new string[0];
        internal static string m_Form = "";

        #endregion Fields

        /// <summary>
        /// Characters that may follow a backslash in a distinguished name and stand for themselves;
        /// any other escape is read as two hex digits.
        /// </summary>
        private const string ESCAPED_CHARS = " #,+\"\\<>;\r\n=/";

        private NotesSession nsNotes = null;
        private NotesDatabase ndNotes = null;
        /// <summary>
        /// Cursor for cacheRecord: null means the next call starts at the first document of
        /// ndcCacheRecs.
        /// </summary>
        private NotesDocument ndCacheRec = null;
        private NotesDocumentCollection ndcCacheRecs = null;

        private cfgNotes pageNotes;
        private cfgNotesFields pageNotesFields;
        #endregion

        private UCClient.dbPacket _configControls;

        #region configs

        protected override System.Drawing.Image icon16
        {
            get
            {
                return addinCRM.Properties.Resources.Notes16.ToBitmap();
            }
        }

        protected override System.Drawing.Image icon32
        {
            get
            {
                return addinCRM.Properties.Resources.Notes32.ToBitmap();
            }
        }

        protected override System.Drawing.Image getPicture(string type, string state)
        {
            return null;
        }

        protected override string name
        {
            get
            {
                return "Lotus Notes";
            }
        }

        /// <summary>
        /// Built once on first read and reused; each page Id matches a key that getProperty answers
        /// case-insensitively, which is how the host gets the page controls.
        /// </summary>
        protected override UCClient.dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    _configControls = new UCClient.dbPacket(UCClient.XmlHelper.StringToElement(
                        "<ConfigurationControls>" + 
                         "<Page1>" +
                          "<Id>cfgNotes</Id>" +
                          "<Name>Form</Name>" + 
                         "</Page1>" +
                         "<Page2>" + 
                          "<Id>cfgNotesFields</Id>" +
                          "<Name>Fields</Name>" +
                          "</Page2>" +
                        "</ConfigurationControls>"));
                }
                return this._configControls;
            }
        }

        /// <summary>
        /// The caller's packet is replaced only when the dialog closes with OK, so a cancelled edit
        /// leaves cfg untouched.
        /// </summary>
        protected override DialogResult configure(ref UCClient.dbPacket cfg)
        {
            frmCfgNotes frm = new frmCfgNotes();
            frm.Config = cfg;
            DialogResult dr = frm.ShowDialog();
            if (dr == DialogResult.OK)
            {
                cfg = frm.Config;
            }
            return dr;
        }
        #endregion

        #region Actions

        /// <summary>
        /// Get contact data by it's entry ID
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        protected override dbPacket getContactData(string id)
        {
            NotesDocument ndContactData = null;
            // Looks in the database opened by load, so load must have succeeded first; an unknown
            // ID gives null and no packet.
            ndContactData = ndNotes.GetDocumentByUNID(id);
            if (ndContactData == null)
            {
                return null;
            }
            else
            {
                return getContactForCache(ndContactData);
            }
        }

        #region cache

        /// <summary>
        /// Page controls are created lazily and the same instance is returned on later calls;
        /// unrecognised names return null.
        /// </summary>
        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                case "cfgnotes":
                    if (pageNotes == null) pageNotes = new cfgNotes();
                    return pageNotes;
                case "cfgnotesfields":
                    if (pageNotesFields == null) pageNotesFields = new cfgNotesFields();
                    return pageNotesFields;
                case "capabilities":
                    // Tells the host that this source supports the
                    // cacheStart/cacheRecord/cacheStop sequence.
                    return new dbPacket("Capabilities",
                        "Cache=Yes");
            }
            return null;
        }

        /// <summary>
        /// Returns one document per call; the host calls it repeatedly until the values contain
        /// Eof=1, and each document is converted with getContactForCache.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            if (ndcCacheRecs == null)
            {
                return new dbResult("FAILURE", "WRONGSTATE", "Documents have not been retrieved");
            }
            if (ndCacheRec == null)
            {
                ndCacheRec = ndcCacheRecs.GetFirstDocument();
            }
            else
            {
                ndCacheRec = ndcCacheRecs.GetNextDocument(ndCacheRec);
            }
            if (ndCacheRec == null)
            {
                return new dbResult("SUCCESS", new dbValues("Eof=1"));
            }
            return new dbResult("SUCCESS", getContactForCache(ndCacheRec));
        }

        /// <summary>
        /// Notes item values come back as arrays; only the first element is used, so a multi-value
        /// item yields its first entry, and a missing value gives "".
        /// </summary>
        private string obj2str(object o)
        {
            if (o == null) return "";
            Array ar = (Array)o;
            return Convert.ToString(ar.GetValue(0));
        }

        /// <summary>
        /// Parses a comma-separated distinguished name and returns the value of its CN part, or the
        /// input unchanged when there is no CN or parsing throws. For example, "CN=Sales
        /// Desk,O=Org" returns "Sales Desk", and an escaped "\2C" inside a value becomes a comma.
        /// </summary>
        private string getCommonNameFromDistinguishedName(string dn)
        {
            try
            {
                string tag = "";
                string val = "";
                bool bTag = true;
                for (int i = 0; i < dn.Length; i++)
                {
                    if (bTag)
                    {
                        if (dn[i] == '=')
                        {
                            bTag = false;
                        }
                        else
                        {
                            tag += dn[i];
                        }
                    }
                    else //val
                    {
                        if (dn[i] == '\\')
                        {
                            // Reads past the backslash; a trailing backslash throws here and the
                            // catch returns the whole input.
                            if (ESCAPED_CHARS.IndexOf(dn[i + 1]) != -1) //escaped printable
                            {
                                val += dn[i + 1];
                                i++;
                            }
                            else //escape hex
                            {
                                string sa = string.Format("0x{0}{1}", dn[i + 1], dn[i + 2]);
                                val += (char)int.Parse(sa, System.Globalization.NumberStyles.AllowHexSpecifier);
                                i += 2;
                            }
                        }
                        else if (dn[i] == ',')
                        {
                            // Returns at the first CN part, so later parts are never parsed.
                            if (tag == "CN")
                            {
                                return val;
                            }
                            val = "";
                            tag = "";
                            bTag = true;
                        }
                        else
                        {
                            val += dn[i];
                        }
                    }
                }
                if (tag == "CN")
                {
                    return val;
                }
                // Reached when the last part was not CN, so a plain name with no "=" comes back as
                // given.
                return dn;
            }
            catch
            {
                return dn;
            }
        }

        /// <summary>
        /// Builds one contact packet. Each configured field packet holds a Notes item name in its
        /// inner text and a target name in its "name" attribute. The "type" attribute is checked
        /// first, and phone, address and email fields leave the loop early. Other fields go through
        /// the name switch, and a failure on one field is logged without stopping the rest.
        /// </summary>
        private dbPacket getContactForCache(NotesDocument nd)
        {
            dbPacket retpkt = new dbPacket("Document");
            retpkt.set_Value("Id", null, nd.UniversalID);


            foreach (dbPacket fld in m_config.get_SubPackets("field"))
            {
                try
                {
                    if (fld.InnerText != "")
                    {
                        switch (fld.get_Attribute("type", "").ToString())
                        {
                            case "Phone number":
                                // Phone fields nest under Telephone and address fields under
                                // Address\Business, keyed by their configured name.
                                retpkt.set_Value("Telephone\\" + fld.get_Attribute("name", ""), null,
                                    obj2str(nd.GetItemValue(fld.InnerText)));
                                continue;
                            case "Address":
                                retpkt.set_Value("Address\\Business\\" + fld.get_Attribute("name", ""), null,
                                    obj2str(nd.GetItemValue(fld.InnerText)));
                                continue;
                            case "Email address":
                                // Appended rather than set, so several email fields give several
                                // Email values.
                                retpkt.AppendValues("Email=" + obj2str(nd.GetItemValue(fld.InnerText)));
                                continue;
                        }
                        string temp = "";
                        switch (fld.get_Attribute("name", "").ToString().ToLower())
                        {
                            // Full name is reduced to its CN part and replaces whatever
                            // ContactName holds so far, so field order in the configuration
                            // decides which name parts survive.
                            case "contact full name":
                            case "contactfullname":
                                retpkt.set_Value("ContactName", null,
                                    getCommonNameFromDistinguishedName(obj2str(nd.GetItemValue(fld.InnerText))));
                                break;
                            case "contact given name":
                            case "contactgivenname":
                                temp = obj2str(nd.GetItemValue(fld.InnerText));
                                // Given name is placed before the current ContactName and surname
                                // after it, so they combine whichever comes first.
                                retpkt.set_Value("ContactName", null, temp + " " +
                                retpkt.get_Value("ContactName", "").ToString());
                                break;
                            case "contact surname":
                            case "contactsurname":
                                temp = obj2str(nd.GetItemValue(fld.InnerText));
                                retpkt.set_Value("ContactName", null,
                                    retpkt.get_Value("ContactName", "").ToString() + " " + temp);
                                break;
                            default:
                                retpkt.set_Value(fld.get_Attribute("name", ""), null,
                                    obj2str(nd.GetItemValue(fld.InnerText)));
                                break;
                        }//switch
                    }//if
                }//try
                catch (Exception e)
                {
                    AddLogRow("Could not get field '" + fld.InnerXml + "': " + e.ToString());
                }
            }//foreach

            return retpkt;
        }

        protected override void cacheStart()
        {
            ndCacheRec = null;
            // Selects every document whose Form item equals the configured form name; resetting
            // ndCacheRec first makes cacheRecord restart at the first document.
            ndcCacheRecs = ndNotes.Search("Form = \"" + m_config.get_Value("Form", "").ToString() + "\"", null, 0);
        }

        /// <summary>
        /// Dropping the collection makes any later cacheRecord return WRONGSTATE until cacheStart
        /// runs again.
        /// </summary>
        protected override void cacheStop()
        {
            ndCacheRec = null;
            ndcCacheRecs = null;
        }

        /// <summary>
        /// Opens the contact in the running Notes client rather than through the back-end session.
        /// It finds the workspace, the database currently open there and the document with the
        /// given universal ID, then calls EditDocument on it.
        /// </summary>
        protected override dbResult actShowContact(string id)
        {
            try
            {
                //late binding
                Type NotesUIWorkspaceClass = Helper.GetTypeFromProgID("Notes.NotesUIWorkspace");
                // Created by ProgID at run time, so no compile-time reference to the UI classes is
                // needed; a missing registration gives a null type and the failure below.
                object nuiCur = NotesUIWorkspaceClass == null ? null : Activator.CreateInstance(NotesUIWorkspaceClass);

                if (nuiCur == null)
                {
                    AddLogRow("ShowContact failed because could not connect to Notes workspace");
                    return new dbResult("FAILURE", "WRONGSTATE", "Failed to connect to workspace");
                }

                // Raises the first Notes client window found so the opened document is visible.
                Process[] notes = Process.GetProcessesByName("notes2");
                if (notes.Length > 0)
                {
                    IntPtr hWnd = notes[0].MainWindowHandle;
                    Helper.BringToFront(hWnd.ToInt32());
                }

                // The document is looked up in the database open in the client, not in ndNotes, so
                // the ID only resolves when the client has that database open.
                object ndoCur = NotesUIWorkspaceClass.InvokeMember("CurrentDatabase",
                                                             BindingFlags.GetProperty,
                                                             null,
                                                             nuiCur,
                                                             null);
                if (ndoCur == null)
                {
                    AddLogRow("ShowContact failed because database is not open");
                    return new dbResult("FAILURE", "WRONGSTATE", "Database is not open");
                }

                object ndCur = NotesUIWorkspaceClass.InvokeMember("Database",
                                                      BindingFlags.GetProperty,
                                                      null,
                                                      ndoCur,
                                                      null);

                if (ndCur == null)
                {
                    AddLogRow("ShowContact failed because could not connect to database");
                    return new dbResult("FAILURE", "WRONGSTATE", "Failed to connect to database");
                }

                object[] mParameters = new object[] { id };
                object ndCon = NotesUIWorkspaceClass.InvokeMember("GetDocumentByUNID",
                                                          BindingFlags.InvokeMethod,
                                                          null,
                                                          ndCur,
                                                          mParameters);
                if (ndCon == null)
                {
                    AddLogRow("ShowContact failed because could not find contact");
                    return new dbResult("FAILURE", "DATAERROR", "Failed to find contact");
                }

                // Arguments to EditDocument in order; the first false asks for read mode rather
                // than edit mode.
                object[] mParametersP = new object[] { false, ndCon, false, "", false, false };
                object retVal = NotesUIWorkspaceClass.InvokeMember("EditDocument",
                                                          BindingFlags.InvokeMethod,
                                                          null,
                                                          nuiCur,
                                                          mParametersP);
                return errSuccess;
            }
            catch (Exception e)
            {
                AddLogRow("ShowContact failed. Exception: " + e.Message);
                return new dbResult("FAILURE", "UNDERLYING", e.Message);
            }
        }

        /// <summary>
        /// Override or do nothing
        /// </summary>
        protected override void initialize()
        {
        }

        //***This is a workaround for a time out in NotesSession.GetDatabase.
        //(according support at Lotus it could occur after 5 hours)
        //Call it consistently 5 times until it works (happens occasionally when working with big databases)
        private void getSess(string user, string pass)
        {
            // Creates a session only when none exists; an empty user name initialises with the
            // current Notes ID and password. Any failure is logged and leaves nsNotes null, which
            // getDB and load then report.
            try
            {
                if (nsNotes == null)
                {
                    nsNotes = new NotesSessionClass();
                    if (user == "")
                    {
                        nsNotes.Initialize(pass);
                    }
                    else
                    {
                        nsNotes.InitializeUsingNotesUserName(user, pass);
                    }
                }
            }
            catch (Exception e)
            {
                AddLogRow("Could not initialize session: " + e.ToString());
                nsNotes = null;
                return;
            }
        }

        /// <summary>
        /// Tries up to five times, retrying both a thrown exception and a null result; without a
        /// session it logs once and returns null at once.
        /// </summary>
        private NotesDatabase getDB(string server, string db)
        {
            for (int i = 0; i < 5; i++)
            {
                try
                {
                    if (nsNotes != null)
                    {
                        NotesDatabase ndb = nsNotes.GetDatabase(server, db, false);
                        if (ndb != null)
                        {
                            return ndb;
                        }
                    }
                    else
                    {
                        AddLogRow("Could not get database, no session");
                        return null;
                    }
                }
                catch (Exception e)
                {
                    AddLogRow("Db error: " + e.ToString());
                }
            }
            return null;
        }

        private void staLoad()
        {
            // The stored password is decrypted first; when that gives "", the plain "Password"
            // value is used instead.
            string pass = Helper.DecryptAES((m_config.get_Value("EncryptedPassword", "").ToString()), "Notes");
            if (pass == "")
            {
                pass = m_config.get_Value("Password", "").ToString();//backwards comp
            }
            getSess(m_config.get_Value("Username", "").ToString(), pass);
            ndNotes = getDB(m_config.get_Value("Server", "").ToString(),
                            m_config.get_Value("Database", "").ToString());
            // Failures here are logged and the method returns or goes on, without throwing; load
            // checks the resulting state.
            if (ndNotes == null)
            {
                AddLogRow("Load failed. GetDatabase failed.");
                return;
            }
            if (!ndNotes.IsOpen)
            {
                ndNotes.Open();
            }
            if (!ndNotes.IsOpen)
            {
                AddLogRow("Load failed. Database is not open.");
            }
            m_Form = m_config.get_Value("Form", "").ToString();
            NotesForm nfForm = ndNotes.GetForm(m_Form);
            // Fields is returned as an object array and converted to strings for m_FieldList.
            if (nfForm != null) m_FieldList = Array.ConvertAll((object[])nfForm.Fields, Convert.ToString);
        }

        /// <summary>
        /// Clears any previous session and database so staLoad builds fresh ones, then throws if
        /// the session, database or open state is missing.
        /// </summary>
        protected override void load()
        {
            try
            {
                nsNotes = null;
                ndNotes = null;
                staLoad();
                if (nsNotes == null || ndNotes == null || !ndNotes.IsOpen)
                {
                    throw new System.Exception("Not loaded.");
                }
            }
            catch (Exception e)
            {
                AddLogRow("Load failed. Exception: " + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Convert to FieldPacket as defined in Index.xml/fields
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        private dbPacket getContactForSearch(NotesDocument doc)
        {
            return getContactForCache(doc);
        }

        /// <summary>
        /// Backslashes are doubled before quotes are escaped, so the backslashes added for quotes
        /// are not doubled again; a"b becomes a\"b inside a formula string literal.
        /// </summary>
        private string escapeFormula(string text)
        {
            return text.Replace("\\", "\\\\").Replace("\"", "\\\"");
        }

        /// <summary>
        /// Turns the request packet into a Notes query. With only free text it runs a full-text
        /// phrase search; otherwise it builds a SELECT formula from the who, telephone and where
        /// terms joined by &amp;, and then narrows the result by the free text. Phone matches are
        /// checked again on digits, results stop at MaxRows, and the list is wrapped as
        /// packet/Entities/Document.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            dbPacket retpktlist = null;
            // Who and where are lowercased to match the @LowerCase items in the formula; what
            // keeps its case for the full-text search.
            string who = vars.get_Value("Who", null).ToString().ToLower();
            string where = vars.get_Value("Where", null).ToString().ToLower();
            string what = vars.get_Value("What", null).ToString();
            string telTyped = "";
            foreach (char c in vars.get_Value("Telephone", "").ToString())
            {
                if (c >= '0' && c <= '9')
                {
                    telTyped += c;
                }
            }
            if (telTyped != "")
            {
                // One leading zero is dropped when more than four digits are typed, and every
                // digit is then separated by wildcards. For example, "012 345" gives the digits
                // 012345, then 12345, then the pattern *1*2*3*4*5*.
                if (telTyped.Length > 4 && telTyped[0] == '0')
                {
                    telTyped = telTyped.Substring(1);
                }
                string telPattern = "";
                foreach (char c in telTyped)
                {
                    telPattern += "*" + c;
                }
                telTyped = telPattern + "*";
            }
            string digitsOnlyTyped = telTyped.Replace("*", "");
            string telFields = "";
            // MaxRows defaults to 1 and is capped at 200; it limits the full-text search and the
            // loop that collects results.
            int maxRows = Int32.Parse(vars.get_Value("MaxRows", 1).ToString());

            int maxMaxReturnedEntries = 200;
            if (maxRows > maxMaxReturnedEntries) maxRows = maxMaxReturnedEntries;
            int n = 0;

            NotesDocumentCollection ndcFound;
            if (who == "" && where == "" && telTyped == "")
            {
                //***SEARCH METHOD# 1
                //Using the NotesDocumentCollection::FTSearch
                //Its a little tricky since it does'nt handle wildcards
                //Currently it search only for the full words typed by user
                //to suppress this I add at beggin and at end of string a '"'
                what = what.Replace("\"", "\"\"");
                // Inner quotes are doubled and the whole text is quoted, so it is searched as one
                // phrase.
                ndcFound = ndNotes.FTSearch("\"" + what + "\"", (int)maxRows, 0, 0);
            }
            else
            {
                //***SEARCH METHOD# 2
                //Using a selection formula with @Matches and @Contains;
                // can be used for forcing a search with wildcards at begin of a word
                string sOnlineSelect = "SELECT (";
                if (who != "")
                {
                    sOnlineSelect += "(@Contains(";
                    foreach (dbPacket fld in m_config.get_SubPackets("field"))
                    {
                        if (fld.InnerText != "")
                        {
                            switch (fld.get_Attribute("name", "").ToString().ToLower())
                            {
                                case "contact full name":
                                case "contact given name":
                                case "contact surname":
                                case "company name":
                                    //in online o mode only one name is returned,
                                    //in offline full name is returned
                                    sOnlineSelect += String.Format("@LowerCase({0}):", fld.InnerText);
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                    // The trailing colon is cut and the term closes the @Contains. For example,
                    // with items FullName and Company and who "ann", this part reads
                    // ((@Contains(@LowerCase(FullName):@LowerCase(Company);"ann")) & .
                    sOnlineSelect = String.Format("{0};\"{1}\")) & ",
                                sOnlineSelect.Substring(0, sOnlineSelect.Length - 1),
                                escapeFormula(who));
                }
                if (telTyped != "")
                {
                    sOnlineSelect += "(@Matches(";
                    foreach (dbPacket fld in m_config.get_SubPackets("field"))
                    {
                        if (fld.InnerText != "" && fld.get_Attribute("type", "").ToString() == "Phone number")
                        {
                            sOnlineSelect += String.Format("{0}:", fld.InnerText);
                            // Remembers the phone items so the loop below can test their digits
                            // directly.
                            telFields += fld.InnerText + ",";
                        }
                    }
                    // Only digits and asterisks come from telTyped, so no escaping is applied
                    // here.
                    sOnlineSelect = String.Format("{0};\"{1}\")) & ",
                                sOnlineSelect.Substring(0, sOnlineSelect.Length - 1),
                                telTyped);
                }

                //not exatly in documentation
                if (where != "")
                {
                    sOnlineSelect += "(@Contains(";
                    foreach (dbPacket fld in m_config.get_SubPackets("field"))
                    {
                        if (fld.InnerText != "" && fld.get_Attribute("type", "").ToString() == "Address")
                        {
                            sOnlineSelect += String.Format("@LowerCase({0}):", fld.InnerText);
                        }
                    }
                    sOnlineSelect = String.Format("{0};\"{1}\")) & ",
                                sOnlineSelect.Substring(0, sOnlineSelect.Length - 1),
                                escapeFormula(where));
                }
                // Removes the final " & " and closes the SELECT's opening parenthesis, giving
                // SELECT ((@Contains(@LowerCase(FullName):@LowerCase(Company);"ann"))) in the
                // example above.
                sOnlineSelect = sOnlineSelect.Substring(0, sOnlineSelect.Length - 3) + ")";
                // A null start date and 0 maximum select every matching document.
                ndcFound = ndNotes.Search(sOnlineSelect, null, 0);
                if (what != "" && ndcFound.Count > 0)
                {
                    //filtered within search ('contains' not available for fulltext indexes)
                    ndcFound.FTSearch(String.Format("\"{0}\"", what.Replace("\"", "\"\"")), 0);
                }
            }
            if (ndcFound.Count != 0)
            {
                NotesDocument ndFound = ndcFound.GetFirstDocument();
                while (ndFound != null)
                {
                    bool include = true;
                    // The wildcard pattern lets other characters fall between digits; this check
                    // keeps a document only if some phone item's digits contain the typed digits
                    // in one unbroken run.
                    if (telTyped != "")
                    {
                        include = false;
                        foreach (string fld in telFields.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                        {
                            string parsTel = digitsOnly(obj2str(ndFound.GetItemValue(fld)));
                            if (parsTel != "" && parsTel.Contains(digitsOnlyTyped))
                            {
                                include = true;
                                break;
                            }
                        }
                    }
                    if (include)
                    {
                        if (retpktlist == null) retpktlist = new dbPacket("Entities", "");
                        retpktlist.SubPackets.Add(getContactForSearch(ndFound));
                        n++;
                        if (n >= maxRows)
                            break;
                    }
                    ndFound = ndcFound.GetNextDocument(ndFound);
                }
            }
            // No accepted document gives a FAILURE result instead of an empty list.
            if (retpktlist == null)
                return new dbResult("FAILURE", "DATAERROR", "No results");
            else
            {
                dbPacket returnpkt = new dbPacket("packet", "");
                returnpkt.SubPackets.Add(retpktlist);
                return new dbResult("SUCCESS", returnpkt);
            }

        }

        /// <summary>
        /// Removes every non-digit; the index steps back after a removal so the character that
        /// moved into that slot is also checked. For example, "+1 (2)" gives "12".
        /// </summary>
        private string digitsOnly(string tel)
        {
            string digits = tel;
            for (int c = 0; c < digits.Length; c++)
            {
                if (digits[c] < '0' || digits[c] > '9')
                {
                    digits = digits.Remove(c, 1);
                    c--;
                }
            }
            return digits;
        }

        /// <summary>
        /// Releases every Domino reference and the configuration, so m_config must be set again
        /// before load can run.
        /// </summary>
        protected override void unload()
        {
            ndNotes = null;
            ndCacheRec = null;
            nsNotes = null;
            ndcCacheRecs = null;
            m_config = null;
        }
        #endregion
        #endregion
    }
}
