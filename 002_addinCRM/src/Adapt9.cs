/*
 * Adapts a COM record object, resolved by ProgID and driven entirely through late-bound
 * reflection, to the ContactsBase contact-provider contract. initialize resolves the type, load
 * creates two instances and opens both against the configured server and system number, and unload
 * drops them. A caching pass starts with cacheStart cloning the configured table list. Each
 * cacheRecord call then moves the primary instance along and maps its current record into a
 * "contact" packet. getContactData fetches one record by an id whose first character is the file
 * number. The secondary instance only serves the company lookup while a contact is mapped.
 */
using System;
using UCClient;
using UCClient.CRM;
using System.Drawing;

namespace addinCRM
{
    public class Adapt9 : ContactsBase
    {
        /// <summary>
        /// Table names still waiting to be cached in this pass; set by cacheStart and emptied
        /// head-first by cacheRecord.
        /// </summary>
        private dbPacket cacheEntities;
        /// <summary>
        /// Table being walked; its value plus one is the file number given to the COM calls
        /// (Contacts gives 1, Companies gives 2).
        /// </summary>
        private Tables cacheEntity;
        private dbPacket _configControls = null;
        /// <summary>
        /// Primary record object, used for navigation and every getField read.
        /// </summary>
        private object iRecC;
        /// <summary>
        /// Secondary record object, used only for the company lookup in getContactForCache.
        /// </summary>
        private object iRecC2;
        /// <summary>
        /// Stays null when the ProgID cannot be resolved, which makes load throw.
        /// </summary>
        private Type tlbiRec;

        /// <summary>
        /// Names must match the child packet names under the "tables" setting, since cacheRecord
        /// turns them back into values with Enum.Parse.
        /// </summary>
        internal enum Tables
        {
            Contacts = 0,
            Companies = 1
        }

        /// <summary>
        /// Built once on first access; the page Id is the same key that getProperty answers with
        /// the configuration page.
        /// </summary>
        protected override dbPacket m_configurationControls
        {
            get
            {
                if (_configControls == null)
                {
                    _configControls = new dbPacket(UCClient.XmlHelper.StringToElement(
                        @"<ConfigurationControls><Page1><Id>cfgAdapt9</Id><Name>Configuration</Name></Page1></ConfigurationControls>"));
                }

                return _configControls;
            }
        }

        protected override Image getPicture(string type, string state)
        {
            return null;
        }

        /// <summary>
        /// Created on the first request and reused afterwards.
        /// </summary>
        cfgAdapt9 pageAdapt9;
        /// <summary>
        /// Names are matched case-insensitively, and unknown names return null; the capabilities
        /// value declares cache support without live lookups.
        /// </summary>
        protected override object getProperty(string prop)
        {
            switch (prop.ToLower())
            {
                case "cfgadapt9":
                    if (pageAdapt9 == null)
                    {
                        pageAdapt9 = new cfgAdapt9();
                    }

                    return pageAdapt9;
                case "capabilities":
                    return new dbPacket("Capabilities", "Cache=Yes,Live=No");
            }

            return null;
        }

        protected override Image icon16
        {
            get
            {
                return addinCRM.Properties.Resources.adapt16.ToBitmap();
            }
        }

        protected override Image icon32
        {
            get
            {
                return addinCRM.Properties.Resources.adapt32.ToBitmap();
            }
        }

        protected override string name
        {
            get
            {
                return "Bond Adapt v9";
            }
        }

        protected override dbResult actShowContact(string id)
        {
            return errSuccess;
        }

        /// <summary>
        /// The caller's packet is replaced only when the dialog returns OK, so a cancel leaves the
        /// configuration untouched.
        /// </summary>
        protected override System.Windows.Forms.DialogResult configure(ref dbPacket cfg)
        {
            frmCfgAdapt9 frm = new frmCfgAdapt9();
            frm.Config = cfg;
            System.Windows.Forms.DialogResult result = frm.ShowDialog();

            if (result == System.Windows.Forms.DialogResult.OK)
            {
                cfg = frm.Config;
            }

            return result;
        }

        /// <summary>
        /// An x and y of both -1 read the record's UniqueId instead of a field; otherwise GetField
        /// selects the field and Data returns its value. A null result comes back as an empty
        /// string.
        /// </summary>
        private string getField(int fileno, int x, int y)
        {
            object output = null;

            if (x == -1 && y == -1)
            {
                output = tlbiRec.InvokeMember("UniqueId", System.Reflection.BindingFlags.GetProperty, null, iRecC, null);
            }
            else
            {
                tlbiRec.InvokeMember("GetField", System.Reflection.BindingFlags.InvokeMethod, null, iRecC, new object[] { fileno, x, y });
                output = tlbiRec.InvokeMember("Data", System.Reflection.BindingFlags.GetProperty, null, iRecC, null);
            }

            return Convert.ToString(output);
        }

        /// <summary>
        /// The id is a one-digit file number followed by the record key; for example, "2ABC" calls
        /// GetRecordByKey(2, 0, "ABC"). A first character that is not a digit makes int.Parse
        /// throw.
        /// </summary>
        protected override dbPacket getContactData(string id)
        {
            int fileno = int.Parse(id.Substring(0, 1));

            tlbiRec.InvokeMember("GetRecordByKey", System.Reflection.BindingFlags.InvokeMethod, null, iRecC, new object[] { fileno, 0, id.Substring(1) });
            return getContactForCache(fileno);
        }

        protected override void load()
        {
            if (tlbiRec == null)
            {
                throw new Exception("Could not create iRecC. Is AdaptNetObjects installed?");
            }

            iRecC = Activator.CreateInstance(tlbiRec);
            iRecC2 = Activator.CreateInstance(tlbiRec);

            tlbiRec.InvokeMember("Open", System.Reflection.BindingFlags.InvokeMethod, null, iRecC,     //open a connection
                new object[] { m_config.get_Value("Server", "127.0.0.1").ToString(), Convert.ToInt16(m_config.get_Value("SysNum", "1")) });

            if (iRecC == null)
            {
                throw new Exception("Could not create iRecC. Is AdaptNetObjects installed?");
            }

            object intError = tlbiRec.InvokeMember("error", System.Reflection.BindingFlags.GetProperty, null, iRecC, null);

            // Any negative error code fails the load except -666, which is let through.
            if (Convert.ToInt32(intError) < 0 && Convert.ToInt32(intError) != -666)
            {
                throw new Exception("Error " + Convert.ToString(intError) + " opening connection to Bond");
            }

            ///open another iRec connection to use when reading entries and editing
            ///because something like GetNextRecord does not update the properties properly
            tlbiRec.InvokeMember("Open", System.Reflection.BindingFlags.InvokeMethod, null, iRecC2,     //open a connection
                new object[] { m_config.get_Value("Server", "127.0.0.1").ToString(), Convert.ToInt16(m_config.get_Value("SysNum", "1")) });
        }

        protected override void unload()
        {
            iRecC = null;
            iRecC2 = null;
        }

        protected override void initialize()
        {
            iRecC = null;
            iRecC2 = null;

            this.tlbiRec = Helper.GetTypeFromProgID("IRecCOM2.iRecC");
        }

        string lastId = "0";
        /// <summary>
        /// After cacheStart, lastId is "-1", so the advance is skipped and the loop takes the first
        /// table name. It positions on that table with GetRecordByKey(file, 1, "0") and rereads the
        /// UniqueId, moving to the next name while the id is still "-1". Later calls advance with
        /// GetNextRecord until the id becomes "-1" again. Once no names remain, caching is
        /// signalled to stop and Eof=1 is returned instead of a record.
        /// </summary>
        protected override dbResult cacheRecord()
        {
            if (lastId != "-1")
            {
                tlbiRec.InvokeMember("GetNextRecord", System.Reflection.BindingFlags.InvokeMethod, null, iRecC, new object[] { (int) cacheEntity + 1 });
                lastId = getField((int) cacheEntity + 1, -1, -1);
            }

            while (lastId == "-1")
            {
                if (cacheEntities.SubPackets.Count == 0)
                {
                    cacheEntities = null;
                    mreCaching.Reset(); //no more caching
                    return new dbResult("SUCCESS", new dbValues("Eof=1"));
                }

                // A name outside Tables makes Enum.Parse throw, which ends this call with an
                // exception.
                cacheEntity = (Tables)Enum.Parse(cacheEntity.GetType(), cacheEntities.SubPackets[0].Name);
                // Removing the head is what keeps each table from being visited more than once per
                // pass.
                cacheEntities.SubPackets[0].RemoveFromParent();

                tlbiRec.InvokeMember("GetRecordByKey", System.Reflection.BindingFlags.InvokeMethod, null, iRecC, 
                    new object[] { (int)cacheEntity + 1, 1, "0" });
                lastId = getField((int) cacheEntity + 1, -1, -1);
            }

            return new dbResult("SUCCESS", getContactForCache((int)cacheEntity + 1));
        }

        protected override void cacheStart()
        {
            // Cloned so that cacheRecord's removals leave the stored configuration intact; setting
            // Contacts also gives Enum.Parse a type to work with.
            cacheEntities = m_config.get_SubPacket("tables").Clone();
            cacheEntity = Tables.Contacts;
            // "-1" makes the first cacheRecord call pick a table before reading anything.
            lastId = "-1";
        }

        protected override void cacheStop()
        {
            cacheEntities = null;
            lastId = "-1";
        }

        /// <summary>
        /// File 1 maps as a contact and file 2 as a company; any other number yields a packet with
        /// no values. Ids are prefixed with the file number so that getContactData can parse them
        /// back.
        /// </summary>
        private dbPacket getContactForCache(int fileno)
        {
            dbPacket tmp = new dbPacket("contact");

            switch (fileno)
            {
                case 1:
                    tmp.set_Value("Id", null, "1" + getField(fileno, -1, -1));
                    tmp.set_Value("Type", null, "Contact");
                    tmp.set_Value("ContactName", null, getField(fileno, 1, 1));
                    tmp.set_Value("Telephone\\Phone1", null, getField(fileno, 38, 2));
                    tmp.set_Value("Telephone\\Phone2", null, getField(fileno, 38, 3));
                    tmp.set_Value("Telephone\\Phone3", null, getField(fileno, 38, 1));
                    tmp.set_Value("Website", null, getField(fileno, 118, 1));
                    tmp.set_Value("Email", null, getField(fileno, 33, 2));
                    tmp.set_Value("Address\\Business\\Address1", null, getField(fileno, 109, 1));
                    tmp.set_Value("Address\\Business\\Address2", null, getField(fileno, 109, 2));
                    tmp.set_Value("Address\\Business\\Town", null, getField(fileno, 109, 3));
                    tmp.set_Value("Address\\Business\\PostalCode", null, getField(fileno, 110, 1));
                    tmp.set_Value("Address\\Business\\Country", null, getField(fileno, 109, 5));

                    // The contact's field (16,1) is used as a key into file 2 on the secondary
                    // instance, and that record's field (1,1) is read, the same position the
                    // company branch maps to CompanyName.
                    tlbiRec.InvokeMember("GetRecordByKey", System.Reflection.BindingFlags.InvokeMethod, null, iRecC2, new object[] { 2, 0, getField(fileno, 16, 1) });
                    tlbiRec.InvokeMember("GetField", System.Reflection.BindingFlags.InvokeMethod, null, iRecC2, new object[] { 2, 1, 1 });
                    tmp.set_Value("CompanyName", null, tlbiRec.InvokeMember("Data", System.Reflection.BindingFlags.GetProperty, null, iRecC2, null));

                    break;
                case 2:
                    tmp.set_Value("Id", null, "2" + getField(fileno, -1, -1));
                    tmp.set_Value("Type", null, "Company");
                    tmp.set_Value("CompanyName", null, getField(fileno, 1, 1));
                    tmp.set_Value("Telephone\\Phone1", null, getField(fileno, 28, 1));
                    tmp.set_Value("Website", null, getField(fileno, 71, 1));
                    tmp.set_Value("Address\\Business\\Address1", null, getField(fileno, 25, 1));
                    tmp.set_Value("Address\\Business\\Address2", null, getField(fileno, 25, 2));
                    tmp.set_Value("Address\\Business\\Town", null, getField(fileno, 25, 3));
                    tmp.set_Value("Address\\Business\\PostalCode", null, getField(fileno, 33, 1));
                    tmp.set_Value("Address\\Business\\Country", null, getField(fileno, 25, 5));
                    break;
            }

            return tmp;
        }
    }

    internal static class ExtensionMethods
    {
        internal enum FieldTypes
        {
            Normal = 0,
            Phone = 1,
            Email = 2,
            Address = 3
        }

        internal static string GetFieldTypeString(this FieldTypes fieldType)
        {
            switch (fieldType)
            {
                case FieldTypes.Normal:
                    return "(Normal)";
                case FieldTypes.Phone:
                    return "Phone number";
                case FieldTypes.Email:
                    return "Email address";
                case FieldTypes.Address:
                    return "Address";
                default:
                    // Values outside the named cases fall back to the enum's own string, such as
                    // its number.
                    return fieldType.ToString();
            }
        }
    }
}
