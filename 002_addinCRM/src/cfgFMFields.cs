/*
 * Maps sixteen built-in contact fields, plus any custom fields the user adds, onto FileMaker field
 * names shown in a one-column grid. SetValues merges the stored addinconfig packets and passes
 * them to the Config setter. That setter rebuilds the default rows and fills in the mapped names.
 * GetValues reads the grid back through the Config getter. Each row keeps its untranslated key in
 * HeaderCell.Tag, its data type in Row.Tag and the FileMaker field in column 0. The Add, Edit,
 * Remove and Guess handlers change rows, and rows below fields.Length are treated as built-in.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using System.Windows.Forms;

namespace addinCRM
{
	public class cfgFMFields : UserControl
	{
		/// <summary>
		/// Built-in keys in display order. A row index below fields.Length marks a built-in row,
		/// which gates the Remove button and the custom flag passed to the edit dialog, and row 0
		/// is taken to be Id elsewhere.
		/// </summary>
		string[] fields = new string[]  {
			"Id",
			"Contact Type",
			"Contact Full Name",
			"Contact Given Name",
			"Contact Surname",
			"Company Name",
			"Phone",
			"Phone 2",
			"Phone 3",
			"Street",
			"Town",
			"Postal Code",
			"Country",
			"Email",
			"Website",
			"Notes"
		};
		
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Button btnEditField;
		private System.Windows.Forms.Button btnRemoveField;
		private System.Windows.Forms.Button btnAddField;
		private System.Windows.Forms.Button btnGuessFields;
		private System.Windows.Forms.DataGridView dgvFields;
		private System.Windows.Forms.DataGridViewTextBoxColumn ODBCField;
		
		public cfgFMFields()
		{
			InitializeComponent();
			ContactsBase.trans.TranslateComponent(this);
		}
		
		/// <summary>
		/// Accepts either a wrapper holding one or more addinconfig sub-packets, merged in order
		/// into one packet, or a packet that is itself the config. A null or invalid packet still
		/// resets the grid to empty defaults through the Config setter.
		/// </summary>
		public void SetValues(UCClient.dbPacket cfg)
		{
			if (cfg != null && cfg.Valid())
			{
				UCClient.dbPacketList addinconfigs = cfg.get_SubPackets("addinconfig");
				if (addinconfigs.Count > 0)
				{
					UCClient.dbPacket addinconfig = new UCClient.dbPacket();
					for (int lp = 0; lp < addinconfigs.Count; lp++)
						addinconfig.Merge(addinconfigs[lp]);
					Config = addinconfig;
				}
				else Config = cfg;
			}
			else Config = null;
		}
		
		public UCClient.dbPacket GetValues()
		{
			// Wraps the mapping in an xml root, the shape SetValues unwraps again through its
			// addinconfig lookup.
			UCClient.dbPacket Packet = new UCClient.dbPacket("xml");
			Packet.Append(Config);
			return Packet;
		}

		/// <summary>
		/// Rebuilds the sixteen default rows with no mapped values. The header shows the translated
		/// name, while HeaderCell.Tag keeps the untranslated key that Config and the guesser match
		/// on.
		/// </summary>
		private void initFields()
		{
			dgvFields.Rows.Clear();
			foreach(string field in fields)
			{
				DataGridViewRow row = new DataGridViewRow();
				row.HeaderCell.Value = ContactsBase.trans.Translate(field);
				row.HeaderCell.Tag = field;
				// Any key containing Phone (Phone, Phone 2, Phone 3) gets the Phone number type.
				// Rows not named here keep a null Tag, which the Config getter writes as an empty
				// type.
				if (field.Contains("Phone"))
					row.Tag = "Phone number";
				switch(field)
				{
					case "Street":
					case "Town":
					case "Postal Code":
					case "Country":
						row.Tag = "Address";
						break;
					case "Email":
						row.Tag = "Email address";
						break;
				}
				dgvFields.Rows.Add(row);
			}
		}
		
		public UCClient.dbPacket Config
		{
			get
			{
				UCClient.dbPacket Packet = new UCClient.dbPacket("addinconfig");
				for(int lp=0;lp<dgvFields.Rows.Count;lp++)
				{
					// Only rows with a mapped FileMaker field are saved, so unmapped built-in rows
					// are left out; the setter recreates them from initFields anyway.
					if (dgvFields[0, lp].Value != null)
					{
						UCClient.dbPacket field = new UCClient.dbPacket("field", "");
						// The name attribute uses the untranslated key, so reloading matches rows
						// whatever the interface language.
						field.set_Attribute("name", "", dgvFields.Rows[lp].HeaderCell.Tag.ToString());
						field.set_Attribute("type", "", Convert.ToString(dgvFields.Rows[lp].Tag));
						field.InnerText = Convert.ToString(dgvFields[0, lp].Value);
						Packet.Append(field);
					}
				}
				return Packet;
			}
			set
			{
				// Starting from the default rows means a load never keeps earlier mappings; a null
				// or invalid value leaves just these empty rows.
				initFields();
				if (value != null && value.Valid())
				{
					foreach(UCClient.dbPacket field in value.SubPackets)
					{
						if (field.Name == "field")
						{
							int lp = 0;
							// Linear search by untranslated name. When no row matches, lp ends at
							// Rows.Count, which is exactly the index the new row gets after Add
							// below, so the assignment after the if works in both cases.
							for(;lp<dgvFields.Rows.Count;lp++)
								if (Convert.ToString(dgvFields.Rows[lp].HeaderCell.Tag) == field.get_Attribute("name", ""))
									break;
							if (lp == dgvFields.Rows.Count)
							{
								DataGridViewRow row = new DataGridViewRow();
								row.HeaderCell.Value = ContactsBase.trans.Translate(field.get_Attribute("name", ""));
								row.HeaderCell.Tag = field.get_Attribute("name", "");
								// Only custom rows take their type from the stored attribute;
								// built-in rows keep the type set by initFields.
								row.Tag = field.get_Attribute("type", null);
								dgvFields.Rows.Add(row);
							}
							dgvFields[0, lp].Value = field.InnerText;
						}
					}
				}
			}
		}

		private void btnAddField_Click(object sender, EventArgs e)
		{
			frmFMField dlg = new frmFMField();
			dlg.FieldList = Filemaker.m_FieldList;
			// Empty values and a true custom flag open the dialog for a new field; on OK the row
			// is appended and its cell is set through the last row index.
			if (dlg.GetMap("", "", "", "", true, this) == DialogResult.OK)
			{
    			DataGridViewRow row = new DataGridViewRow();
    			row.HeaderCell.Value = dlg.UCFieldTranslated;
    			row.HeaderCell.Tag = dlg.UCField;
    			row.Tag = dlg.MappedType;
    			dgvFields.Rows.Add(row);
    			dgvFields[0, dgvFields.Rows.Count-1].Value = dlg.MappedField;
			}
		}

		/// <summary>
		/// Fills rows from Filemaker.m_FieldList in two passes per row: an exact case-insensitive
		/// match against the translated header text, then a synonym list chosen by the untranslated
		/// key. A FileMaker field is assigned at most once per run, and rows with no match keep
		/// their existing value.
		/// </summary>
		private void btnGuessFields_Click(object sender, EventArgs e)
		{
			// Index of the last field taken by an exact match or a phone match. Phone 2 and Phone
			// 3 start searching just after it, and -1 makes them start at 0.
			int phonefield = -1;
			bool found = false;
			// Taken indexes kept as a comma-delimited string that starts and ends with a comma, so
			// a lookup for ,1, never hits the 1 inside ,11,. Example: after taking indexes 3 and 7
			// it reads ,3,7,.
			StringBuilder used = new StringBuilder(",");
			for (int lp = 0; lp < dgvFields.Rows.Count; lp++)
			{
				found = false;
				int lp2;
				for (lp2 = 0; lp2 < Filemaker.m_FieldList.Length; lp2++)
        			if ((used.ToString().IndexOf("," + lp2 + ",") == -1) && (Filemaker.m_FieldList[lp2].ToLower() == dgvFields.Rows[lp].HeaderCell.Value.ToString().ToLower()))
        			{
        				used.Append(lp2 + ",");
        				phonefield = lp2;
						found = true;
        				break;
        			}
				
				// Falling through resets lp2 to the list length, so a key with no case below (such
				// as notes or an unknown custom name) stays out of range and writes nothing.
				if (lp2 >= Filemaker.m_FieldList.Length || !found)
				{
					lp2 = Filemaker.m_FieldList.Length;
					found = false;
					// Most cases scan from index 0 for the first unused field whose lowercased
					// name is in their list, mark it used and stop with found set. Reaching the
					// end leaves lp2 at the length.
					switch(Convert.ToString(dgvFields.Rows[lp].HeaderCell.Tag).ToLower())
					{
						case "id":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "uniqueid":
									case "unique id":
									case "accountnumber":
									case "account number":
										used.Append(lp2 + ",");
										found = true;
										break;
		
									default:
										// Also accepts the view name followed by id, e.g. a view
										// named contacts matches a field contactsid. m_View is
										// compared as it is, not lowercased.
										if (Filemaker.m_FieldList[lp2].ToLower() == Filemaker.m_View+"id")
										{
											used.Append(lp2 + ",");
											found = true;
										}
										else found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "contact type":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "type":
									case "contact type":
									case "recordtype":
										found = true;
										used.Append(lp2 + ",");
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "contact full name":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "fullname":
									case "full name":
									case "contact name":
									case "name":
									case "contact":
										found = true;
										used.Append(lp2 + ",");
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "contact given name":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "firstname":
									case "first name":
									case "givenname":
									case "given name":
									case "christian name":
									case "christianname":
										found = true;
										used.Append(lp2 + ",");
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "contact surname":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "surname":
									case "family name":
									case "familyname":
									case "lastname":
									case "last name":
										found = true;
										used.Append(lp2 + ",");
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "company name":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "company name":
									case "customer":
									case "company":
										found = true;
										used.Append(lp2 + ",");
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "phone":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "maintel":
									case "tel":
									case "telephone":
									case "mainphone":
									case "main phone":
									case "main tel":
									case "tel1":
									case "phone1":
									case "mainnumber":
									case "main number":
									case "companytel":
									case "company tel":
									case "company phone":
									case "companyphone":
									case "primarytel":
									case "primary tel":
									case "primaryphone":
									case "primary phone":
										found = true;
										used.Append(lp2 + ",");
										phonefield = lp2;
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "phone 2":
							// Circular scan after phonefield for an unused name containing phone,
							// tel or mobile. On the last index lp2 becomes -1 so the increment
							// wraps to 0, and reaching phonefield ends the search. Example with 5
							// fields and phonefield 2: indexes 3, 4, 0 and 1 are tried. If
							// phonefield is the last index, the start is past the end and the
							// first check exits at once. With -1, one plain pass runs from 0.
							lp2 = phonefield + 1;
							while(lp2 != phonefield)
							{
								if (lp2 >= Filemaker.m_FieldList.Length)
									break;
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
        						if (Filemaker.m_FieldList[lp2].ToLower().Contains("phone") ||
        							Filemaker.m_FieldList[lp2].ToLower().Contains("tel") ||
        							Filemaker.m_FieldList[lp2].ToLower().Contains("mobile"))
                				{
                					used.Append(lp2 + ",");
                					// Moving phonefield forward makes Phone 3 begin after the
                					// field Phone 2 took.
                					phonefield = lp2;
                					found = true;
                					break;
                				}
                				if (lp2 == Filemaker.m_FieldList.Length-1)
                					lp2 = -1;
                				if (lp2 == phonefield)
                					break;
								lp2++;
							}
							break;
						case "phone 3":
							// Same circular scan as Phone 2, starting after the field Phone 2 took
							// when it found one.
							lp2 = phonefield + 1;
							while(lp2 != phonefield)
							{
								if (lp2 >= Filemaker.m_FieldList.Length)
									break;
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
        						if (Filemaker.m_FieldList[lp2].ToLower().Contains("phone") ||
        							Filemaker.m_FieldList[lp2].ToLower().Contains("tel") ||
        							Filemaker.m_FieldList[lp2].ToLower().Contains("mobile"))
                				{
                					used.Append(lp2 + ",");
                					phonefield = lp2;
                					found = true;
                					break;
                				}
                				if (lp2 == Filemaker.m_FieldList.Length-1)
                					lp2 = -1;
                				if (lp2 == phonefield)
                					break;
								lp2++;
							}
							break;
						// address matches a custom row with that key, since the built-in row's key
						// is street.
						case "street":
						case "address":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "addr":
									case "mainaddress":
									case "main address":
									case "homeaddress":
									case "home address":
									case "postal address":
									case "postaladdress":
									case "work address":
									case "workaddress":
										found = true;
										used.Append(lp2 + ",");
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "town":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									// Town also accepts a second address line, and Postal Code
									// below accepts a third.
									case "city":
									case "address2":
									case "address 2":
										found = true;
										used.Append(lp2 + ",");
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "postal code":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "zip":
									case "zipcode":
									case "postcode":
									case "zip code":
									case "post code":
									case "address 3":
									case "postal code":
										found = true;
										used.Append(lp2 + ",");
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
						case "email":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
            					if (Filemaker.m_FieldList[lp2].ToLower().Contains("email"))
                				{
                					found = true;
                					used.Append(lp2 + ",");
                					break;
                				}
								lp2++;
							}
							break;
						case "website":
							lp2 = 0;
							while(lp2 < Filemaker.m_FieldList.Length)
							{
								if (used.ToString().IndexOf("," + lp2 + ",") == -1)
								switch(Filemaker.m_FieldList[lp2].ToLower())
								{
									case "webaddress":
									case "web site":
									case "web address":
									case "web":
									case "url":
										found = true;
										used.Append(lp2 + ",");
										break;
									default:
										found = false;
										break;
								}
								if (found)
									break;
								lp2++;
							}
							break;
					}
				}
				// A phone scan can stop back at phonefield, in range but unmatched, so found is
				// checked as well.
				if (lp2 < Filemaker.m_FieldList.Length)
				{
					if (found)
					{
						dgvFields[0, lp].Value = Filemaker.m_FieldList[lp2];
						// Row 0 is Id, so its type is copied from the chosen FileMaker field's
						// type.
						if (lp == 0)	//"Id"
							dgvFields.Rows[lp].Tag = Filemaker.m_FieldTypes[lp2];
					}
				}
			}
		}

		/// <summary>
		/// dgvFields_RowEnter enables Remove only on custom rows, so built-in rows stay in place.
		/// </summary>
		private void btnRemoveField_Click(object sender, EventArgs e)
		{
			dgvFields.Rows.Remove(dgvFields.CurrentRow);
		}

		private void btnEditField_Click(object sender, EventArgs e)
		{
			frmFMField dlg = new frmFMField();
			dlg.FieldList = Filemaker.m_FieldList;
			// The last argument tells the dialog whether the row is custom, meaning its index is
			// at or past the built-in count.
			if (dlg.GetMap(dgvFields.CurrentRow.HeaderCell.Tag.ToString(), dgvFields.CurrentRow.HeaderCell.Value.ToString(), Convert.ToString(dgvFields.CurrentRow.Tag), Convert.ToString(dgvFields.CurrentRow.Cells[0].Value),dgvFields.CurrentRow.Index >= fields.Length,this) == DialogResult.OK)
			{
				dgvFields.CurrentRow.Cells[0].Value = dlg.MappedField;
				dgvFields.CurrentRow.HeaderCell.Value = dlg.UCFieldTranslated;
				dgvFields.CurrentRow.HeaderCell.Tag = dlg.UCField;
				// Only the Id row takes a new type from the dialog; other rows keep their existing
				// Tag.
				if (dgvFields.CurrentRow.Index == 0)	//"Id"
					dgvFields.CurrentRow.Tag = dlg.MappedDataType;
			}
		}

		/// <summary>
		/// A double click opens the same editor as the Edit button, acting on the current row.
		/// </summary>
		private void dgvFields_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
		{
			btnEditField_Click(sender, new EventArgs());
		}

		private void dgvFields_RowEnter(object sender, DataGridViewCellEventArgs e)
		{
			btnRemoveField.Enabled = e.RowIndex >= fields.Length;
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// The single grid column is read-only and user row adding and deleting are off, so
		/// mappings change only through the button handlers and Config.
		/// </summary>
		private void InitializeComponent()
		{
			this.btnEditField = new System.Windows.Forms.Button();
			this.btnRemoveField = new System.Windows.Forms.Button();
			this.btnAddField = new System.Windows.Forms.Button();
			this.btnGuessFields = new System.Windows.Forms.Button();
			this.dgvFields = new System.Windows.Forms.DataGridView();
			this.ODBCField = new System.Windows.Forms.DataGridViewTextBoxColumn();
			((System.ComponentModel.ISupportInitialize)(this.dgvFields)).BeginInit();
			this.SuspendLayout();
			// 
			// btnEditField
			// 
			this.btnEditField.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnEditField.Location = new System.Drawing.Point(212, 277);
			this.btnEditField.Name = "btnEditField";
			this.btnEditField.Size = new System.Drawing.Size(87, 27);
			this.btnEditField.TabIndex = 3;
			this.btnEditField.Text = "Edit...";
			this.btnEditField.UseVisualStyleBackColor = true;
			this.btnEditField.Click += new System.EventHandler(this.btnEditField_Click);
			// 
			// btnRemoveField
			// 
			this.btnRemoveField.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnRemoveField.Location = new System.Drawing.Point(306, 277);
			this.btnRemoveField.Name = "btnRemoveField";
			this.btnRemoveField.Size = new System.Drawing.Size(87, 27);
			this.btnRemoveField.TabIndex = 4;
			this.btnRemoveField.Text = "Remove";
			this.btnRemoveField.UseVisualStyleBackColor = true;
			this.btnRemoveField.Click += new System.EventHandler(this.btnRemoveField_Click);
			// 			// btnAddField
			// 
			this.btnAddField.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnAddField.Location = new System.Drawing.Point(117, 277);
			this.btnAddField.Name = "btnAddField";
			this.btnAddField.Size = new System.Drawing.Size(87, 27);
			this.btnAddField.TabIndex = 2;
			this.btnAddField.Text = "Add...";
			this.btnAddField.UseVisualStyleBackColor = true;
			this.btnAddField.Click += new System.EventHandler(this.btnAddField_Click);
			// 
			// btnGuessFields
			// 
			this.btnGuessFields.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.btnGuessFields.Location = new System.Drawing.Point(0, 277);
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
			this.dgvFields.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.dgvFields.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
			this.dgvFields.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
			this.dgvFields.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.dgvFields.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.ODBCField});
			this.dgvFields.Location = new System.Drawing.Point(0, 0);
			this.dgvFields.Name = "dgvFields";
			this.dgvFields.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders;
			this.dgvFields.Size = new System.Drawing.Size(393, 268);
			this.dgvFields.TabIndex = 0;
			this.dgvFields.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvFields_CellDoubleClick);
			this.dgvFields.RowEnter += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvFields_RowEnter);
			// 
			// ODBCField
			// 
			this.ODBCField.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
			this.ODBCField.HeaderText = "FileMaker field";
			this.ODBCField.Name = "ODBCField";
			this.ODBCField.ReadOnly = true;
			this.ODBCField.Resizable = System.Windows.Forms.DataGridViewTriState.True;
			this.ODBCField.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
			//
			// cfgFMFields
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
			this.Name = "cfgFMFields";
			this.Size = new System.Drawing.Size(393, 304);
			((System.ComponentModel.ISupportInitialize)(this.dgvFields)).EndInit();
			this.ResumeLayout(false);
		}
	}
}
