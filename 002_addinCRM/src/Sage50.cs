/*
 * Connects a CRM add-in contact source to an accounting database over ODBC, and can also show an
 * account in the accounting desktop's own dialog. initialize writes a per-user ODBC data source
 * from the saved configuration and builds the connection. load opens it, and unload closes it and
 * drops it, so initialize must run before load. find searches the purchase and sales ledgers with
 * LIKE patterns and then refilters rows by phone suffix. getContactData fetches one account by its
 * prefixed id, and cacheStart, cacheRecord and cacheStop stream every row of the configured
 * ledgers, one contact per call. Contact ids are a ledger letter, one separator character and the
 * account reference, such as "S:ABC01".
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Data.Odbc;
using Galrelin.Base;
using SDOAPPLib;
using UCClient;

namespace addinCRM
{
    public class Sage50: ContactsBase
    {
        /// <summary>
        /// Name of the ledger whose reader cacheRecord is streaming. It is null before the first
        /// record of a run and after the run ends.
        /// </summary>
        private string cacheEntity = "";
        internal enum Ledgers { Purchase, Sales };
        /// <summary>
        /// Created by initialize and opened by load. unload closes it, disposes it and sets it to
        /// null. Every query in this class runs on it.
        /// </summary>
        private OdbcConnection odbcConn;

        /// <summary>
        /// Working copy of the configured "ledgers" packet. cacheRecord removes its first subpacket
        /// each time it moves to a new ledger. It is null once a run ends or is stopped.
        /// </summary>
        private dbPacket cacheEntities;
        /// <summary>
        /// Open reader over the ledger named by cacheEntity, advanced once per returned record. It
        /// is null when no ledger is in progress.
        /// </summary>
        OdbcDataReader odbcCache;
        /// <summary>
        /// Command behind odbcCache. It is kept so it can be disposed when the next ledger's
        /// command replaces it, or in cacheStop.
        /// </summary>
        OdbcCommand odbcCacheCommand;

        private dbPacket _configControls;
        /// <summary>
        /// Built once on first read and reused. The page Id "cfgSage50" is the key that getProperty
        /// matches in lower case.
        /// </summary>
        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    _configControls = new dbPacket(XmlHelper.StringToElement("<ConfigurationControls><Page1><Id>cfgSage50</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }
                return _configControls;
            }
        }

        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        cfgSage50 pageSage50 = null;
        /// <summary>
        /// Keys are compared in lower case. "capabilities" advertises Cache=Yes, which matches the
        /// caching overrides below. "cfgsage50" returns one page object, created on first request
        /// and reused afterwards. Any other key gives null.
        /// </summary>
        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                case "capabilities":
                    return new dbPacket("Capabilities", "Cache=Yes");
                case "cfgsage50":
                    if (pageSage50 == null)
                    {
                        pageSage50 = new cfgSage50();
                    }
                    return pageSage50;
            }
            return null;
        }

        protected override System.Drawing.Image icon16
        {
            get { return addinCRM.Properties.Resources.sage5016.ToBitmap(); }
        }

        protected override System.Drawing.Image icon32
        {
            get { return addinCRM.Properties.Resources.sage5032.ToBitmap(); }
        }

        protected override string name
        {
            get { return "Sage 50 Accounts"; }
        }

        /// <summary>
        /// Brings the accounting desktop window forward, restoring it if minimised, then opens a
        /// supplier or customer record dialog and puts the account reference into it. The id's
        /// first character picks the dialog: 'P' opens a supplier, anything else a customer. The
        /// text from index 2 becomes the account number, so "P:ABC01" opens the supplier dialog on
        /// "ABC01". Failures inside the try come back as UNDERLYING results whose message names the
        /// step held in txt.
        /// </summary>
        protected override dbResult actShowContact(string id)
        {
            string txt = "";
            int process = 0;

            // Only the first process with this name is used. With none running, process stays 0
            // and the window calls below receive a zero handle.
            Process[] processes=Process.GetProcessesByName("SBDDesktop");
            if (processes.Length > 0)
            {
                process = processes[0].MainWindowHandle.ToInt32();
            }

            Helper.WINDOWPLACEMENT place = new Helper.WINDOWPLACEMENT();
            // The length field must be filled in before GetWindowPlacement reads into the
            // structure.
            place.length = 44;
            Helper.GetWindowPlacement(process,ref place);
            // Only a minimised window is changed. It goes back to maximised when its flags show it
            // was maximised before minimising; otherwise showCmd is set to 9. The new placement is
            // applied before the window is brought to the foreground.
            if(place.showCmd==Helper.SW_SHOWMINIMIZED)
            {
                const uint WPF_RESTORETOMAXIMIZED = 0x0002u;
                if( (place.flags & WPF_RESTORETOMAXIMIZED) != 0)
                {
                    place.showCmd = Helper.SW_MAXIMIZE;
                }
                else
                {
                    place.showCmd = 9;
                }
                Helper.SetWindowPlacement(process, ref place);
            }
            Helper.SetForegroundWindow(new IntPtr(process));
            
            
            DialogClass dlg;
            try
            {
                // txt is updated before each step so that the catch block can report which step
                // threw.
                txt = "creating dialog";
                // An empty id throws here, inside the try, and is reported as a failure while
                // "creating dialog".
                switch (id[0])
                {
                    case 'P':
                        txt = "creating Supplier";
                        SupplierClass dbSuppliers = new SupplierClass();
                        txt = "showing Supplier";
                        dlg = (DialogClass)dbSuppliers.Show(dbSuppliers.Record);
                        break;
                    case 'S':
                    default:
                        txt = "creating Customer";
                        CustomerClass dbCustomers = new CustomerClass();
                        txt = "showing Customer";
                        dlg = (DialogClass)dbCustomers.Show(dbCustomers.Record);
                        break;
                }
                // A null dialog from Show is reported as WRONGSTATE, with a message that the
                // accounting application is not loaded.
                if (dlg == null)
                {
                    return new dbResult("FAILURE", "WRONGSTATE", "Sage 50 Accounts doesn't appear to be loaded");
                }
                txt = "setting dialog AccountNo";
                // An id shorter than two characters makes Substring throw, which the catch reports
                // under the "setting dialog AccountNo" step.
                IControls controls = (IControls)dlg.Controls;
                ((IControl)controls.Item(controls.AccountNo)).Text = id.Substring(2);
            }
            catch (Exception e)
            {
                return new dbResult("FAILURE", "UNDERLYING", "Exception " + txt + ": " + e.ToString());
            }
            return errSuccess;
        }

        /// <summary>
        /// Shows the configuration form modally and replaces cfg only when the user pressed OK. A
        /// cancelled dialog leaves the caller's packet untouched. The dialog result is returned for
        /// the caller to act on.
        /// </summary>
        protected override System.Windows.Forms.DialogResult configure(ref dbPacket cfg)
        {
            frmCfgSage50 cfgMain = new frmCfgSage50();

            cfgMain.Config = cfg;
            System.Windows.Forms.DialogResult k = cfgMain.ShowDialog();
            if (k == System.Windows.Forms.DialogResult.OK)
            {
                cfg = cfgMain.Config;
            }
            return k;
        }

        /// <summary>
        /// Reads one account by its prefixed id. 'P' selects the purchase ledger and any other
        /// first character selects the sales ledger. The reference after the two-character prefix
        /// is bound as the only parameter. The whole id is passed to getContactForCache as the
        /// ledger, and its first character rebuilds the same prefix, so "P:ABC01" comes back with
        /// Id "P:ABC01". Returns null when no row matches.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
            string s = "select ACCOUNT_REF, NAME, ADDRESS_1, ADDRESS_2, ADDRESS_3, ADDRESS_4, ADDRESS_5, CONTACT_NAME, TELEPHONE, TELEPHONE_2, E_MAIL, WEB_ADDRESS,"
                + " DEL_ADDRESS_1, DEL_ADDRESS_2, DEL_ADDRESS_3, DEL_ADDRESS_4, DEL_ADDRESS_5, DEL_TELEPHONE, DEPT_NAME from ";
            switch (id[0])
            {
                case 'P':
                    s = s + "PURCHASE_LEDGER";
                    break;
                case 'S':
                default:
                    s = s + "SALES_LEDGER";
                    break;
            }
            s = s + " where ACCOUNT_REF = ?";
            OdbcCommand odbcComm = new OdbcCommand(s, odbcConn);
            // ODBC binds "?" markers by position, so the name given here plays no part in
            // matching.
            odbcComm.Parameters.AddWithValue("?", id.Substring(2));
            OdbcDataReader odbcReader = odbcComm.ExecuteReader();
            dbPacket ctc = null;
            if (odbcReader.Read())
            {
                ctc=getContactForCache(odbcReader, id);
            }
            odbcReader.Close();
            odbcReader.Dispose();
            odbcComm.Dispose();
            return ctc;
        }

        /// <summary>
        /// Requires initialize to have created odbcConn first. The connection stays open until
        /// unload.
        /// </summary>
        protected override void load()
        {
            odbcConn.Open();
        }

        /// <summary>
        /// The null check lets unload run when load never ran or after an earlier unload. Clearing
        /// the field means a later initialize builds a fresh connection.
        /// </summary>
        protected override void unload()
        {
            if (odbcConn != null)
            {
                if (odbcConn.State == ConnectionState.Open)
                {
                    odbcConn.Close();
                }
                odbcConn.Dispose();
                odbcConn = null;
            }
        }

        /// <summary>
        /// Writes the data source "addinCRM.Sage50" under the current user's ODBC.INI key with the
        /// configured DataPath and Driver, so the connection string below can name it by DSN alone.
        /// The password is EncryptedPassword after decryption, falling back to the plain Password
        /// value when decryption yields an empty string. User and password go into the connection
        /// string. The connection is only built here; load opens it.
        /// </summary>
        protected override void initialize()
        {
            Microsoft.Win32.RegistryKey rkOdbc = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("software\\ODBC\\ODBC.INI");
            if(rkOdbc!=null)
            {
                Microsoft.Win32.RegistryKey rk = rkOdbc.CreateSubKey("addinCRM.Sage50");
                if (rk != null)
                {
                    rk.SetValue("DataPathname", m_config.get_Value("DataPath", "").ToString());
                    rk.SetValue("Driver", m_config.get_Value("Driver", "").ToString());
                    rk.Close();
                }
                rkOdbc.Close();
            }
            string pswd = Helper.DecryptAES(m_config.get_Value("EncryptedPassword", "").ToString(), "Sage50");
            if (pswd == "")
            {
                pswd=m_config.get_Value("Password","").ToString();
            }
            odbcConn = new OdbcConnection(string.Format("DSN=addinCRM.Sage50;Uid={0};Pwd={1}", m_config.get_Value("User", "").ToString(), pswd));
        }

        /// <summary>
        /// Searches up to two ledgers with LIKE criteria built from the Telephone, Who, Where and
        /// What values. It returns at most MaxRows contacts (default 1, capped at 200). Each
        /// criterion group ORs its columns, the groups are ANDed, and empty inputs add no group.
        /// Rows are refiltered by testTels before they count, and results are wrapped as
        /// packet/Entities.
        /// </summary>
        protected override dbResult find(dbPacket vars)
        {
            dbPacket re = null;
            int maxrows = int.Parse(vars.get_Value("MaxRows", 1).ToString());
            int currentrows = 0;
            if (maxrows > 200)
            {
                maxrows = 200;
            }
            string Who = vars.get_Value("Who", null).ToString();
            string Where = vars.get_Value("Where", null).ToString();
            string What = vars.get_Value("What", null).ToString();
            string tels = "";
            string Telephone = vars.get_Value("Telephone", "").ToString();
            // Keeps only the digits of the phone input, so "(01234) 567-890" becomes
            // "01234567890".
            for (int j = 0; j < Telephone.Length; j++)
            {
                char s = Telephone[j];
                if ((s >= '0') && (s <= '9'))
                {
                    tels += s;
                }
            }
            if (tels!="")
            {
                // A leading zero is dropped only when there are more than four digits. A % is then
                // placed before each digit and at the end, so "01234567" becomes
                // "%1%2%3%4%5%6%7%". That pattern matches the digits in order with anything
                // between them.
                if (tels.Length>4 && tels[0]=='0')
                {
                    tels = tels.Substring(1);
                }
                string theTele = "";
                foreach (char cc in tels)
                {
                    theTele = theTele + "%" + cc;
                }
                tels = theTele + "%";
            }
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
            try
            {
                // Pass 0 queries the purchase ledger and pass 1 the sales ledger, each only when
                // its subpacket under "ledgers" is valid. TOP asks only for the rows still wanted,
                // so with MaxRows 10 and 3 purchase hits the sales query uses TOP 7.
                for (int j = 0; j < 2; j++)
                {
                    System.Text.StringBuilder sb = new System.Text.StringBuilder();
                    sb.AppendFormat("select top {0} ACCOUNT_REF, NAME, ADDRESS_3, CONTACT_NAME, TELEPHONE, TELEPHONE_2, DEL_ADDRESS_3, DEL_TELEPHONE, E_MAIL from ", maxrows-currentrows);
                    OdbcCommand rec1 = odbcConn.CreateCommand();
                    if (j==0 && m_config.get_SubPacket("ledgers",false).get_SubPacket("Purchase",false).Valid())
                    {
                        sb.Append("PURCHASE_LEDGER where ");
                    }
                    if (j == 1 && m_config.get_SubPacket("ledgers", false).get_SubPacket("Sales", false).Valid())
                    {
                        sb.Append("SALES_LEDGER where ");
                    }
                    // A ledger that is not enabled leaves the text without " where ", and the
                    // whole pass is skipped.
                    if (sb.ToString().EndsWith(" where "))
                    {
                        if (tels != "")
                        {
                            // Parameters are added in the same order as their "?" markers, because
                            // ODBC binds them by position.
                            sb.Append("(TELEPHONE like ? or TELEPHONE_2 like ? or DEL_TELEPHONE like ?) and ");
                            rec1.Parameters.AddWithValue("?", tels);
                            rec1.Parameters.AddWithValue("?", tels);
                            rec1.Parameters.AddWithValue("?", tels);
                        }
                        if (Who != "")
                        {
                            sb.Append("(");
                            sb.Append("NAME like ? or CONTACT_NAME like ?) and ");
                            rec1.Parameters.AddWithValue("?", Who);
                            rec1.Parameters.AddWithValue("?", Who);
                        }
                        if (Where != "")
                        {
                            sb.Append("(ADDRESS_1 like ? or ADDRESS_2 like ? or ADDRESS_3 like ? or ADDRESS_4 like ? or ADDRESS_5 like ? or DEL_ADDRESS_1 like ? or DEL_ADDRESS_2 like ? or DEL_ADDRESS_3 like ? or DEL_ADDRESS_4 like ? or DEL_ADDRESS_5 like ?) and ");
                            rec1.Parameters.AddWithValue("?", Where);
                            rec1.Parameters.AddWithValue("?", Where);
                            rec1.Parameters.AddWithValue("?", Where);
                            rec1.Parameters.AddWithValue("?", Where);
                            rec1.Parameters.AddWithValue("?", Where);
                            rec1.Parameters.AddWithValue("?", Where);
                            rec1.Parameters.AddWithValue("?", Where);
                            rec1.Parameters.AddWithValue("?", Where);
                            rec1.Parameters.AddWithValue("?", Where);
                            rec1.Parameters.AddWithValue("?", Where);
                        }
                        if (What != "")
                        {
                            sb.Append("(ACCOUNT_REF like ? or E_MAIL like ? or WEB_ADDRESS like ? or DEPT_NAME like ?) and ");
                            rec1.Parameters.AddWithValue("?", What);
                            rec1.Parameters.AddWithValue("?", What);
                            rec1.Parameters.AddWithValue("?", What);
                            rec1.Parameters.AddWithValue("?", What);
                        }
                     
                        // Trims the five characters of the trailing " and " left by the last
                        // criterion group.
                        rec1.CommandText = sb.Remove(sb.Length - 5, 5).ToString();
                        using (OdbcDataReader rs1 = rec1.ExecuteReader())
                        while (rs1.Read())
                        {
                            // Rows whose phone numbers fail the suffix test are skipped and do not
                            // count toward maxrows.
                            if (testTels(rs1, tels))
                            {
                                if (re == null)
                                {
                                    re = new dbPacket("Entities", "");
                                }
                                re.SubPackets.Add(getContactForSearch(rs1,j==0?"P":"S"));
                                currentrows++;
                                // This break leaves only the reader loop; the check after Dispose
                                // stops the outer pass loop as well.
                                if (currentrows>=maxrows)
                                {
                                    break;
                                }
                            }
                        }
                        rec1.Dispose();
                        if (currentrows >= maxrows)
                        {
                            break;
                        }
                    }
                }
                
                
            }
            catch (Exception e)
            {
                // Any query error ends the search with UNDERLYING and the exception message, and
                // rows already gathered are discarded.
                return new dbResult("FAILURE", "UNDERLYING", e.Message);
            }
            // When neither ledger matches, the result is DATAERROR rather than an empty success.
            if (re == null)
            {
                return new dbResult("FAILURE", "DATAERROR", "No results");
            }
            dbPacket pp = new dbPacket("packet", "");
            pp.SubPackets.Add(re);
            return new dbResult("SUCCESS", pp);
        }

        /// <summary>
        /// Maps a search row to a contact using only the fields the search query selects. The Id is
        /// the entity letter plus ACCOUNT_REF. Names, e-mail and three phone numbers are copied,
        /// and ADDRESS_3 becomes the business town.
        /// </summary>
        private dbPacket getContactForSearch(OdbcDataReader rec, string entity)
        {
            dbPacket ctc = new dbPacket("contact");
            ctc.set_Value("Id", null, entity[0] + ":" + Convert.ToString(rec["ACCOUNT_REF"]));

            ctc.set_Value("ContactType", null, "Company");
            ctc.set_Value("CompanyName", null, Convert.ToString(rec["NAME"]));
            ctc.set_Value("ContactName", null, Convert.ToString(rec["CONTACT_NAME"]));
            ctc.set_Value("Email", null, Convert.ToString(rec["E_MAIL"]));

            dbPacket tele = ctc.get_SubPacket("Telephone", true);
            tele.set_Value("Main", null, Convert.ToString(rec["TELEPHONE"]));
            tele.set_Value("Alternative", null, Convert.ToString(rec["TELEPHONE_2"]));
            tele.set_Value("Deliveries", null, Convert.ToString(rec["DEL_TELEPHONE"]));

            dbPacket address = ctc.get_SubPacket("Address", true);
            address = address.get_SubPacket("Business", true);

            address.set_Value("Town", null, Convert.ToString(rec["ADDRESS_3"]));
            return ctc;
        }

        /// <summary>
        /// Returns true when no phone filter was given. Otherwise it strips the % signs to recover
        /// the digit string and accepts the row when the digits of TELEPHONE, TELEPHONE_2 or
        /// DEL_TELEPHONE end with it. For the filter "%1%2%3%4%5%6%7%" and TELEPHONE "+44 (0)1234
        /// 567", the digits "4401234567" end with "1234567", so the row passes.
        /// </summary>
        private bool testTels(OdbcDataReader rec, string tel)
        {
            string ftel = "";
            if (tel != "")
            {
                ftel = tel.Replace("%", "");
            } if (ftel == "")
            {
                // "X" can never come from the digit-only filter, so it marks the no-filter case
                // checked just below.
                ftel = "X";
            }
            if (ftel == "X")
            {
                return true;
            }
            StringBuilder sb = new StringBuilder();
            string tels;
            tels = Convert.ToString(rec["TELEPHONE"]);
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
            tels = Convert.ToString(rec["TELEPHONE_2"]);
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
            tels = Convert.ToString(rec["DEL_TELEPHONE"]);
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
            return false;
        }


        /// <summary>
        /// Returns one contact per call, moving through the ledgers copied by cacheStart in order
        /// and selecting every row of each. When no ledger is left it clears the run state, resets
        /// mreCaching and returns Eof=1. cacheStart must have run first, because the ledger list is
        /// read here without a null check.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            // The loop runs until a reader has produced a row. The Read in this condition is what
            // advances to the record returned below.
            while (cacheEntity == null ||  (odbcCache == null || !odbcCache.Read()))
            {
                // A reader that reaches this point is read once more, and closed if that Read also
                // fails.
                if (odbcCache != null && (!odbcCache.Read()))
                {
                    odbcCache.Close();
                    odbcCache.Dispose();
                    odbcCache = null;
                }
                if (cacheEntities.SubPackets.Count == 0)
                {
                    cacheEntity = null;
                    cacheEntities = null;
                    mreCaching.Reset();
                    return new dbResult("SUCCESS", new dbValues("Eof=1"));
                }
                // The first remaining ledger becomes current and is removed from the list, so the
                // next pass through the loop moves on.
                cacheEntity = cacheEntities.SubPackets[0].Name;
                cacheEntities.SubPackets[0].RemoveFromParent();

                if (odbcCacheCommand != null)
                    odbcCacheCommand.Dispose();
                OdbcCommand odc = odbcConn.CreateCommand();
                odbcCacheCommand = odc;
                string QueryText = "select ACCOUNT_REF, NAME, ADDRESS_1, ADDRESS_2, ADDRESS_3, ADDRESS_4, ADDRESS_5, CONTACT_NAME, TELEPHONE, TELEPHONE_2, E_MAIL, WEB_ADDRESS,"
                    + " DEL_ADDRESS_1, DEL_ADDRESS_2, DEL_ADDRESS_3, DEL_ADDRESS_4, DEL_ADDRESS_5, DEL_TELEPHONE, DEPT_NAME from ";
                // Only "Purchase" selects the purchase ledger; any other name reads the sales
                // ledger.
                switch (cacheEntity)
                {
                    case "Purchase":
                        QueryText = QueryText + "PURCHASE_LEDGER";
                        break;
                    case "Sales":
                    default:
                        QueryText = QueryText + "SALES_LEDGER";
                        break;
                }
                odc.CommandText = QueryText;

                odbcCache = odc.ExecuteReader();
                // An empty ledger's reader is closed at once so the loop moves on to the next
                // ledger.
                if (!odbcCache.HasRows)
                {
                    odbcCache.Close();
                    odbcCache.Dispose();
                    odbcCache = null;
                }
            }
            if (odbcCache.IsClosed)
            {
                AddLogRow("CacheRecord failed because cache object is closed");
                return new dbResult("FAILURE", "WRONGSTATE", "Cache object is not open. Try CacheStart again.");
            }
            // The first letter of the ledger name, 'P' or 'S', becomes the id prefix.
            return new dbResult("SUCCESS", getContactForCache(odbcCache, cacheEntity));
        }

        /// <summary>
        /// Clones the configured ledger list so that consuming it during caching leaves m_config
        /// unchanged. It also clears cacheEntity so that the first cacheRecord opens a reader.
        /// </summary>
        protected override void cacheStart()
        {
            cacheEntities = m_config.get_SubPacket("ledgers",false).Clone("");
            cacheEntity = null;
        }

        /// <summary>
        /// Ends a caching run early. It clears the ledger list and the current ledger, then closes
        /// and disposes the reader and its command.
        /// </summary>
        protected override void cacheStop()
        {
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
        /// Maps a full ledger row to a contact. The Id is the first character of ledger plus
        /// ACCOUNT_REF. Names, e-mail, website, department and three phones are copied.
        /// ADDRESS_1..5 fill the Main address and DEL_ADDRESS_1..5 fill Deliveries, each in the
        /// order Street, Street2, Town, State, PostalCode.
        /// </summary>
        private dbPacket getContactForCache(OdbcDataReader rec, string ledger)
        {
            dbPacket ctc = new dbPacket("contact");
            ctc.set_Value("Id", null, ledger[0] + ":" + Convert.ToString(rec["ACCOUNT_REF"]));
            ctc.set_Value("ContactName", null, Convert.ToString(rec["CONTACT_NAME"]));
            ctc.set_Value("CompanyName", null, Convert.ToString(rec["NAME"]));
            ctc.set_Value("ContactType", null, "Company");
            ctc.set_Value("Email", null, Convert.ToString(rec["E_MAIL"]));
            ctc.set_Value("Website", null, Convert.ToString(rec["WEB_ADDRESS"]));
            ctc.set_Value("Department", null, Convert.ToString(rec["DEPT_NAME"]));

            dbPacket tele = ctc.get_SubPacket("Telephone", true);
            tele.set_Value("Main", null, Convert.ToString(rec["TELEPHONE"]));
            tele.set_Value("Alternative", null, Convert.ToString(rec["TELEPHONE_2"]));
            tele.set_Value("Deliveries", null, Convert.ToString(rec["DEL_TELEPHONE"]));

            dbPacket address = ctc.get_SubPacket("Address", true);
            dbPacket breakup = address.get_SubPacket("Main", true);

            breakup.set_Value("Street", null, Convert.ToString(rec["ADDRESS_1"]));
            breakup.set_Value("Street2", null, Convert.ToString(rec["ADDRESS_2"]));
            breakup.set_Value("Town", null, Convert.ToString(rec["ADDRESS_3"]));
            breakup.set_Value("State", null, Convert.ToString(rec["ADDRESS_4"]));
            breakup.set_Value("PostalCode", null, Convert.ToString(rec["ADDRESS_5"]));

            breakup = address.get_SubPacket("Deliveries", true);

            breakup.set_Value("Street", null, Convert.ToString(rec["DEL_ADDRESS_1"]));
            breakup.set_Value("Street2", null, Convert.ToString(rec["DEL_ADDRESS_2"]));
            breakup.set_Value("Town", null, Convert.ToString(rec["DEL_ADDRESS_3"]));
            breakup.set_Value("State", null, Convert.ToString(rec["DEL_ADDRESS_4"]));
            breakup.set_Value("PostalCode", null, Convert.ToString(rec["DEL_ADDRESS_5"]));
            return ctc;
        }
    }
}
