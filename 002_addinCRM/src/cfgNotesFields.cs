/*
 * A WinForms user control that edits a mapping from a fixed list of contact fields to the fields
 * of a form, shown as rows of a one-column grid. Each row keeps its translated label in the header
 * cell's Value, the untranslated key in the header cell's Tag, a type in the row's Tag, and the
 * mapped form field in its only cell. The grid is the only store: the Config getter builds an
 * "addinconfig" packet from the rows on every call, and the setter rebuilds the fixed rows before
 * filling or appending rows from "field" packets. SetValues and GetValues wrap Config for loading
 * and saving. The Guess button fills the column from Notes.m_FieldList, using a preset list for
 * some Notes.m_Form values and name matching otherwise.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;

namespace addinCRM
{
    /// <summary>
    /// Rows 0 to fields.Length-1 are the fixed rows built by initFields, in array order; rows after
    /// them are user-added, and only those can be removed.
    /// </summary>
    public class cfgNotesFields : UserControl
    {
        /// <summary>
        /// Attribute names on each "field" packet: the row's untranslated key and its type. The
        /// mapped form field itself travels as the packet's inner text.
        /// </summary>
        const string MDB_FIELD_INDEX_NAME = "name";
        const string MDB_FIELD_INDEX_TYPE = "type";

        /// <summary>
        /// The order is load-bearing: defaultPersonFields and defaultContactFields write to rows by
        /// index (2 is "Contact Given Name", 15 is "Street", 27 is "Photo"), and fields.Length (28)
        /// is the first index of a user-added row.
        /// </summary>
        string[] fields = { "Contact Type", "Contact Full Name", "Contact Given Name", "Contact Surname", "Company Name", "Phone", "Phone 2", "Phone 3", "Phone 4", "Phone 5", "Phone 6", "Phone 7", "Phone 8", "Phone 9", "Phone 10", "Street", "Town", "Postal Code", "Country", "Email", "Email 2", "Email 3", "Email 4", "Email 5", "Email 6", "Website", "Notes", "Photo" };

        public cfgNotesFields()
        {
            InitializeComponent();
            // Runs after InitializeComponent because translation needs the child controls to exist
            // already.
            ContactsBase.trans.TranslateComponent(this);
        }

        /// <summary>
        /// A null or invalid packet resets the grid to the blank fixed rows. A packet without
        /// "addinconfig" children is read as the config itself; otherwise every "addinconfig" child
        /// is merged into one new packet, so the "field" entries of all of them are loaded.
        /// </summary>
        public void SetValues(UCClient.dbPacket cfg)
        {
            if (cfg == null || !cfg.Valid())
            {
                Config = null;
                return;
            }
            var packets = cfg.get_SubPackets("addinconfig");
            if (packets.Count == 0)
            {
                Config = cfg;
            }
            else
            {
                var p = new UCClient.dbPacket();
                for (int i = 0; i < packets.Count; i++)
                    p.Merge(packets[i], false);
                Config = p;
            }
        }

        /// <summary>
        /// Wraps the "field" packets built by the Config getter in an "xml" packet, leaving out the
        /// "addinconfig" level that the getter adds.
        /// </summary>
        public UCClient.dbPacket GetValues()
        {
            var p = new UCClient.dbPacket("xml");
            foreach (UCClient.dbPacket f in Config.SubPackets) p.Append(f);
            return p;
        }

        /// <summary>
        /// No backing field: each get rebuilds a packet from the grid, and each set rewrites the
        /// grid.
        /// </summary>
        public UCClient.dbPacket Config
        {
            get
            {
                var cfg = new UCClient.dbPacket("addinconfig");
                for (int i = 0; i < dgvFields.Rows.Count; i++)
                {
                    // Only a null cell is skipped. An empty string still yields a packet, so after
                    // Guess clears the column every row is written, even rows that got no match.
                    if (dgvFields[0, i].Value != null)
                    {
                        var f = new UCClient.dbPacket("field", string.Empty);
                        f.set_Attribute(MDB_FIELD_INDEX_NAME, string.Empty, dgvFields.Rows[i].HeaderCell.Tag.ToString());
                        // Convert.ToString turns a null row Tag into an empty string, so untyped
                        // rows such as "Contact Type" are saved with an empty type.
                        f.set_Attribute(MDB_FIELD_INDEX_TYPE, string.Empty, Convert.ToString(dgvFields.Rows[i].Tag));
                        f.InnerText = Convert.ToString(dgvFields[0, i].Value);
                        cfg.Append(f);
                    }
                }
                return cfg;
            }
            set
            {
                // Clears every row, user-added ones included, and rebuilds the fixed rows, so
                // assigning null leaves just the blank fixed rows.
                initFields();
                if (value != null)
                {
                    foreach (UCClient.dbPacket p in value.SubPackets)
                    {
                        if (p.Name == "field")
                        {
                            // Searches by the untranslated key in HeaderCell.Tag, not the
                            // translated label, so saved keys match whatever language the labels
                            // are in.
                            int i = 0; for (; i < dgvFields.Rows.Count; i++)
                                if (Convert.ToString(dgvFields.Rows[i].HeaderCell.Tag) == p.get_Attribute(MDB_FIELD_INDEX_NAME, string.Empty)) break;
                            if (i == dgvFields.Rows.Count)
                            {
                                var row = new DataGridViewRow();
                                row.HeaderCell.Value = ContactsBase.trans.Translate(p.get_Attribute(MDB_FIELD_INDEX_NAME, string.Empty));
                                row.HeaderCell.Tag = p.get_Attribute(MDB_FIELD_INDEX_NAME, string.Empty);
                                // Reads the type with a null default, so the row Tag may be null;
                                // the getter then saves it as an empty type.
                                row.Tag = p.get_Attribute(MDB_FIELD_INDEX_TYPE, null);
                                dgvFields.Rows.Add(row);
                            }
                            // When two packets carry the same key, the later one overwrites the
                            // earlier value.
                            dgvFields[0, i].Value = p.InnerText;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Ignores which cell was clicked and edits the current row through the Edit button's
        /// handler.
        /// </summary>
        void dgvFields_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            btnEditField_Click(sender, new EventArgs());
        }

        /// <summary>
        /// Only user-added rows can be removed. With 28 fixed rows, entering row 27 ("Photo")
        /// disables Remove and entering row 28 enables it.
        /// </summary>
        void dgvFields_RowEnter(object sender, DataGridViewCellEventArgs e)
        {
            btnRemoveField.Enabled = (e.RowIndex >= fields.Length);
        }

        void btnAddField_Click(object sender, EventArgs e)
        {
            var frm = new frmNotesField();
            frm.FieldList = Notes.m_FieldList;
            // Opens the dialog with empty values and true, the same flag Edit passes for a
            // user-added row. On OK the new row goes to the end, so its cell is at index
            // Rows.Count - 1.
            if (frm.GetMap(string.Empty, string.Empty, string.Empty, string.Empty, true, this) == DialogResult.OK)
            {
                var row = new DataGridViewRow();
                row.HeaderCell.Value = frm.UCFieldTranslated;
                row.HeaderCell.Tag = frm.UCField;
                row.Tag = frm.MappedType;
                dgvFields.Rows.Add(row);
                dgvFields[0, dgvFields.Rows.Count - 1].Value = frm.MappedField;
            }
        }

        /// <summary>
        /// Fills fixed rows by position in the fields array. Rows it does not list keep the empty
        /// string set by the Guess handler. The names are written whether or not they appear in
        /// Notes.m_FieldList.
        /// </summary>
        private void defaultPersonFields()
        {
            dgvFields[0, 2].Value = "FirstName";
            dgvFields[0, 3].Value = "LastName";
            dgvFields[0, 4].Value = "CompanyName";
            dgvFields[0, 5].Value = "OfficePhoneNumber";
            dgvFields[0, 6].Value = "CellPhoneNumber";
            dgvFields[0, 7].Value = "PhoneNumber";

            dgvFields[0, 11].Value = "PhoneNumber_6";
            dgvFields[0, 12].Value = "internationaliSDNNumber";

            dgvFields[0, 15].Value = "OfficeStreetAddress";
            dgvFields[0, 16].Value = "OfficeCity";
            dgvFields[0, 17].Value = "OfficeZIP";
            dgvFields[0, 18].Value = "OfficeCountry";

            dgvFields[0, 25].Value = "WebSite";

            dgvFields[0, 27].Value = "PhotoURL";
        }

        /// <summary>
        /// Same positional fill as defaultPersonFields, but it also sets the extra phone rows, the
        /// email rows 19 to 24, and "Notes" (26).
        /// </summary>
        private void defaultContactFields()
        {
            dgvFields[0, 2].Value = "FirstName";
            dgvFields[0, 3].Value = "LastName";
            dgvFields[0, 4].Value = "CompanyName";
            dgvFields[0, 5].Value = "OfficePhoneNumber";
            dgvFields[0, 6].Value = "CellPhoneNumber";
            dgvFields[0, 7].Value = "PhoneNumber";

            dgvFields[0, 11].Value = "PhoneNumber_6";
            dgvFields[0, 12].Value = "PhoneNumber_8";
            dgvFields[0, 13].Value = "PhoneNumber_9";
            dgvFields[0, 14].Value = "PhoneNumber_10";

            dgvFields[0, 15].Value = "OfficeStreetAddress";
            dgvFields[0, 16].Value = "OfficeCity";
            dgvFields[0, 17].Value = "OfficeZIP";
            dgvFields[0, 18].Value = "OfficeCountry";

            dgvFields[0, 19].Value = "email_1";
            dgvFields[0, 20].Value = "email_5";
            dgvFields[0, 21].Value = "mobileEmail";

            dgvFields[0, 22].Value = "MiscPhone1";
            dgvFields[0, 23].Value = "MiscPhone2";
            dgvFields[0, 24].Value = "MiscPhone3";

            dgvFields[0, 25].Value = "WebSite";
            dgvFields[0, 26].Value = "Comment";
            dgvFields[0, 27].Value = "Photo";
        }

        private void btnGuessFields_Click(object sender, EventArgs e)
        {
            // With an empty form field list the grid is left as it was; the clearing below does
            // not happen.
            if (Notes.m_FieldList.Length < 1) return;

            // Clear current value
            for (int r = 0; r < dgvFields.Rows.Count; r++)
                dgvFields[0, r].Value = string.Empty;

            // A preset form fills the grid and returns, so the matching heuristic below runs only
            // for other forms.
            switch (Notes.m_Form)
            {
                case "Person":
                    defaultPersonFields();
                    return;

                case "Contact":
                    defaultContactFields();
                    return;
            }

            // lastOK is the list index of the last match made by exact name or by the phone
            // search; the phone search resumes just after it. usedFields holds used indices as
            // ",0,3," so that searching for ",3," does not match inside ",13,", and each list
            // entry is claimed by at most one row.
            int lastOK = -1;
            bool IsOK = false;
            var usedFields = new System.Text.StringBuilder(",");
            // First pass for each row: a case-insensitive exact match of the row's translated
            // label against any unused list entry.
            for (int r = 0; r < dgvFields.Rows.Count; r++)
            {
                IsOK = false;
                int i = 0; for (; i < Notes.m_FieldList.Length; i++)
                    if (usedFields.ToString().IndexOf("," + i + ",") == -1
                        && Notes.m_FieldList[i].Equals(dgvFields.Rows[r].HeaderCell.Value.ToString(), StringComparison.OrdinalIgnoreCase))
                    {
                        usedFields.Append(i + ",");
                        lastOK = i;
                        IsOK = true;
                        break;
                    }
                // Fallback, keyed on the untranslated row key in lower case. i starts at Length,
                // so keys with no case below (such as "country", "notes", "email 4") end with no
                // match.
                if (i >= Notes.m_FieldList.Length || !IsOK)
                {
                    //Handle  also some common abbreviations
                    i = Notes.m_FieldList.Length; IsOK = false;

                    switch (dgvFields.Rows[r].HeaderCell.Tag.ToString().ToLower())
                    {
                        // Each alias case scans unused entries from index 0 and takes the first
                        // whose lower-case name is in its list. On a match the break leaves i at
                        // that entry; otherwise the loop ends with i equal to Length.
                        case "contact type":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "type":
                                        case "contact type":
                                        case "recordtype": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;

                        case "contact full name":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "fullname":
                                        case "full name":
                                        case "contact name":
                                        case "contact full name":
                                        // "name" is an alias here and for the given name. Rows are
                                        // processed in order, so "Contact Full Name" (row 1)
                                        // claims it first and the given-name row must find another
                                        // alias.
                                        case "name":
                                        case "contact": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;

                        case "contact given name":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "firstname":
                                        case "first name":
                                        case "given name":
                                        case "givenname":
                                        case "christian name":
                                        case "name": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;

                        case "contact surname":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "surname":
                                        case "familyname":
                                        case "family name":
                                        case "lastname":
                                        case "last name": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;

                        case "company name":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "company name":
                                        case "companyname":
                                        case "customer":
                                        case "company": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;

                        case "phone":
                        case "phone 2":
                        case "phone 3":
                        case "phone 4":
                        case "phone 5":
                        case "phone 6":
                        case "phone 7":
                        case "phone 8":
                        case "phone 9":
                        case "phone 10":
                            // Circular search for a name containing "phone", "tel" or "mobile",
                            // starting after lastOK. With 5 entries and lastOK 2 it checks 3 and
                            // 4, wraps to 0 and 1, and stops on reaching 2. If lastOK is the last
                            // index, the start is already past the end and the first check ends
                            // the search.
                            i = (lastOK + 1);
                            for (; i != lastOK; i++)
                            {
                                if (i >= Notes.m_FieldList.Length) break;
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1
                                    && (Notes.m_FieldList[i].ToLower().Contains("phone") || Notes.m_FieldList[i].ToLower().Contains("tel") || Notes.m_FieldList[i].ToLower().Contains("mobile")))
                                {
                                    usedFields.Append(i + ",");
                                    lastOK = i;
                                    IsOK = true;
                                    break;
                                }
                                // Setting i to -1 lets the loop's i++ restart at 0. When lastOK is
                                // -1, this also makes i equal lastOK, so the search stops after
                                // one full pass.
                                if (i == Notes.m_FieldList.Length - 1) i = -1;
                                if (i == lastOK) break;
                            }
                            break;

                        case "street":
                        // No fixed key is "address", so this label matches only a user-added row
                        // whose key is "address".
                        case "address":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "addr":
                                        case "mainaddress":
                                        case "main address":
                                        case "homeaddress":
                                        case "home address":
                                        case "postal address":
                                        case "postaladdress":
                                        case "work address":
                                        case "workaddress": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;

                        case "town":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "city":
                                        case "address2":
                                        case "address 2": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;

                        case "postal code":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "zip":
                                        case "zip code":
                                        case "zipcode":
                                        case "post code":
                                        case "postcode":
                                        case "address 3":
                                        case "postal code":
                                        case "postalcode": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;

                        // Only the first three email rows are guessed; each takes the first unused
                        // entry whose name contains "email".
                        case "email":
                        case "email 2":
                        case "email 3":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1 && Notes.m_FieldList[i].ToLower().Contains("email"))
                                {
                                    IsOK = true; usedFields.Append(i + ","); break;
                                }
                            break;

                        case "website":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "web address":
                                        case "webaddress":
                                        case "web site":
                                        case "website":
                                        case "web":
                                        case "url": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;

                        case "photo":
                            i = 0;
                            for (; i < Notes.m_FieldList.Length; i++)
                                if (usedFields.ToString().IndexOf("," + i + ",") == -1)
                                {
                                    switch (Notes.m_FieldList[i].ToLower())
                                    {
                                        case "photo url":
                                        case "photourl":
                                        case "picture":
                                        case "contactpicture":
                                        case "contact picture": IsOK = true; usedFields.Append(i + ","); break;
                                        default: IsOK = false; break;
                                    }
                                    if (IsOK) break;
                                }
                            break;
                    }
                }
                // Both checks are needed: IsOK rules out leftovers such as i = -1 from the phone
                // search or an unmatched i below Length.
                if (i < Notes.m_FieldList.Length)
                    if (IsOK)
                        dgvFields[0, r].Value = Notes.m_FieldList[i];
            }
        }

        void btnRemoveField_Click(object sender, EventArgs e)
        {
            // Remove is enabled only when a user-added row is current, so fixed rows are never
            // removed here.
            dgvFields.Rows.Remove(dgvFields.CurrentRow);
        }

        void btnEditField_Click(object sender, EventArgs e)
        {
            var frm = new frmNotesField();
            frm.FieldList = Notes.m_FieldList;
            // Passes the row's key, translated label, type, current mapping and user-added flag.
            // On OK all four row values are replaced, so the key may change too.
            if (frm.GetMap(dgvFields.CurrentRow.HeaderCell.Tag.ToString(),
                dgvFields.CurrentRow.HeaderCell.Value.ToString(),
                Convert.ToString(dgvFields.CurrentRow.Tag),
                Convert.ToString(dgvFields.CurrentRow.Cells[0].Value),
                (dgvFields.CurrentRow.Index >= fields.Length),
                this) == DialogResult.OK)
            {
                dgvFields.CurrentRow.Cells[0].Value = frm.MappedField;
                dgvFields.CurrentRow.HeaderCell.Value = frm.UCFieldTranslated;
                dgvFields.CurrentRow.HeaderCell.Tag = frm.UCField;
                dgvFields.CurrentRow.Tag = frm.MappedType;
            }
        }

        /// <summary>
        /// Builds one row per fields entry. Contains is case-sensitive: "Phone" and "Email" match
        /// their numbered variants, the four address parts get "Address", and all other rows keep a
        /// null type.
        /// </summary>
        void initFields()
        {
            dgvFields.Rows.Clear();
            foreach (string s in fields)
            {
                var row = new DataGridViewRow();
                row.HeaderCell.Value = ContactsBase.trans.Translate(s);
                row.HeaderCell.Tag = s;
                if (s.Contains("Phone")) row.Tag = "Phone number";
                if (s.Contains("Email")) row.Tag = "Email address";
                switch (s)
                {
                    case "Street":
                    case "Town":
                    case "Postal Code":
                    case "Country":
                        row.Tag = "Address";
                        break;
                }
                dgvFields.Rows.Add(row);
            }
        }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            this.btnEditField = new System.Windows.Forms.Button();
            this.btnRemoveField = new System.Windows.Forms.Button();
            this.btnAddField = new System.Windows.Forms.Button();
            this.btnGuessFields = new System.Windows.Forms.Button();
            this.dgvFields = new System.Windows.Forms.DataGridView();
            this.MDBField = new System.Windows.Forms.DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.dgvFields)).BeginInit();
            this.SuspendLayout();
            // 
            // btnEditField
            // 
            this.btnEditField.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnEditField.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.btnEditField.Location = new System.Drawing.Point(200, 246);
            this.btnEditField.Name = "btnEditField";
            this.btnEditField.Size = new System.Drawing.Size(87, 27);
            this.btnEditField.TabIndex = 3;
            this.btnEditField.Text = "Edit...";
            this.btnEditField.UseVisualStyleBackColor = true;
            this.btnEditField.Click += new System.EventHandler(this.btnEditField_Click);
            // 
            // btnRemoveField
            // 
            this.btnRemoveField.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnRemoveField.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.btnRemoveField.Location = new System.Drawing.Point(294, 246);
            this.btnRemoveField.Name = "btnRemoveField";
            this.btnRemoveField.Size = new System.Drawing.Size(87, 27);
            this.btnRemoveField.TabIndex = 4;
            this.btnRemoveField.Text = "Remove";
            this.btnRemoveField.UseVisualStyleBackColor = true;
            this.btnRemoveField.Click += new System.EventHandler(this.btnRemoveField_Click);
            // 
            // btnAddField
            // 
            this.btnAddField.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAddField.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.btnAddField.Location = new System.Drawing.Point(105, 246);
            this.btnAddField.Name = "btnAddField";
            this.btnAddField.Size = new System.Drawing.Size(87, 27);
            this.btnAddField.TabIndex = 2;
            this.btnAddField.Text = "Add...";
            this.btnAddField.UseVisualStyleBackColor = true;
            this.btnAddField.Click += new System.EventHandler(this.btnAddField_Click);
            // 
            // btnGuessFields
            // 
            this.btnGuessFields.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.btnGuessFields.Location = new System.Drawing.Point(0, 246);
            this.btnGuessFields.Name = "btnGuessFields";
            this.btnGuessFields.Size = new System.Drawing.Size(87, 27);
            this.btnGuessFields.TabIndex = 1;
            this.btnGuessFields.Text = "Guess";
            this.btnGuessFields.UseVisualStyleBackColor = true;
            this.btnGuessFields.Click += new System.EventHandler(this.btnGuessFields_Click);
            // 
            // dgvFields
            // 
            this.dgvFields.AllowUserToAddRows = false;
            this.dgvFields.AllowUserToDeleteRows = false;
            this.dgvFields.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvFields.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvFields.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            this.dgvFields.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvFields.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.MDBField});
            this.dgvFields.Location = new System.Drawing.Point(0, 0);
            this.dgvFields.Name = "dgvFields";
            this.dgvFields.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.dgvFields.RowsDefaultCellStyle = dataGridViewCellStyle1;
            this.dgvFields.RowTemplate.DefaultCellStyle.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.dgvFields.Size = new System.Drawing.Size(381, 239);
            this.dgvFields.TabIndex = 0;
            this.dgvFields.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvFields_CellDoubleClick);
            this.dgvFields.RowEnter += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvFields_RowEnter);
            // 
            // MDBField
            // 
            this.MDBField.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.MDBField.HeaderText = "Form field";
            this.MDBField.Name = "MDBField";
            this.MDBField.ReadOnly = true;
            this.MDBField.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.MDBField.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // cfgNotesFields
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Transparent;
            this.Controls.Add(this.btnEditField);
            this.Controls.Add(this.btnRemoveField);
            this.Controls.Add(this.btnAddField);
            this.Controls.Add(this.btnGuessFields);
            this.Controls.Add(this.dgvFields);
            this.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.Name = "cfgNotesFields";
            this.Size = new System.Drawing.Size(381, 272);
            ((System.ComponentModel.ISupportInitialize)(this.dgvFields)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button btnEditField;
        private System.Windows.Forms.Button btnRemoveField;
        private System.Windows.Forms.Button btnAddField;
        private System.Windows.Forms.Button btnGuessFields;
        /// <summary>
        /// The grid is public, but its rows hold all of this control's state, so code outside must
        /// keep the header Tag and row Tag conventions used by Config.
        /// </summary>
        public System.Windows.Forms.DataGridView dgvFields;
        /// <summary>
        /// The column is read-only: values change only through the dialog, Guess and the Config
        /// setter.
        /// </summary>
        private System.Windows.Forms.DataGridViewTextBoxColumn MDBField;
    }
}
