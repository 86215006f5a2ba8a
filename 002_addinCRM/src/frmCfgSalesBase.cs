/*
 * Configuration dialog for the OLE DB contact source, editing a database path and which record
 * types are searched. Assigning Config loads the controls. Reading Config builds a fresh packet
 * with Path and an "entities" subpacket of the checked names, which the source's find and cache
 * code read. Test opens the chosen database and counts its Companies rows, and Browse picks an
 * .mdb file. OK and Cancel set DialogResult and hide the form, so the caller can still read Config
 * after ShowDialog returns.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using UCClient;

namespace addinCRM
{
    public class frmCfgSalesBase : Form
    {
        public frmCfgSalesBase()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Each read builds a new packet, so later edits to the form do not change packets already
        /// handed out.
        /// </summary>
        public dbPacket Config
        {
            get
            {
                dbPacket outpacket = new dbPacket("config");
                outpacket.set_Value("Path", null, tbPath.Text);
                dbPacket entities = new dbPacket("entities", "");
                foreach (string s in clbEntities.CheckedItems)
                {
                    entities.AppendValues(s);
                }
                outpacket.SubPackets.Add(entities);
                return outpacket;
            }
            // A valid packet sets the path and checks each listed entity that appears in the list,
            // leaving other items as they were. A null or invalid packet clears the path and
            // checks every item. An empty path is then filled from the registry's DBPathName when
            // the settings key exists.
            set
            {
                if (value != null && value.Valid())
                {
                    tbPath.Text = value.get_Value("Path", "").ToString();
                    foreach (dbPacket Entity in value.get_SubPacket("entities", false).SubPackets)
                    {
                        if (clbEntities.Items.Contains(Entity.Name))
                        {
                            clbEntities.SetItemChecked(clbEntities.Items.IndexOf(Entity.Name), true);
                        }
                    }
                }
                else
                {
                    tbPath.Text = "";
                    for (int i = 0; i < clbEntities.Items.Count; i++)
                    {
                        clbEntities.SetItemChecked(i, true);
                    }
                }
                if (tbPath.Text == "")
                {
                    using (Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\\Integrate Software\\SalesBase\\Settings\\Setup", false))
                    {
                        if (rk != null)
                        {
                            tbPath.Text = rk.GetValue("DBPathName", "").ToString();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Setting DialogResult ends ShowDialog. The form is hidden rather than closed, and the
        /// caller's using block disposes it.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            this.Hide();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            this.Hide();
        }

        /// <summary>
        /// Opens the typed path with Mode=1 and counts the rows in Companies. A message box shows
        /// the count or the error message, and nothing is stored.
        /// </summary>
        private void btnTest_Click(object sender, EventArgs e)
        {
            try
            {
                if (Type.GetType("Mono.Runtime") != null) throw new NotSupportedException("OleDb (Jet) is not available here"); // an OleDb object's finalizer would end the program
                using (System.Data.OleDb.OleDbConnection oleDb = new System.Data.OleDb.OleDbConnection(string.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Mode=1", tbPath.Text)))
                {
                    oleDb.Open();
                    using (System.Data.OleDb.OleDbCommand oc = new System.Data.OleDb.OleDbCommand("SELECT Count(*) FROM Companies", oleDb))
                    {
                        int i = (int)oc.ExecuteScalar();
                        MessageBox.Show("Test succeeded!\r\n" + i.ToString() + " companies in selected database", "Integrate SalesBase", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
            }
            catch (Exception k)
            {
                MessageBox.Show("Test failed.\r\n" + k.Message, "Integrate SalesBase", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// The file dialog starts from the current path, and the text box changes only when a file
        /// is chosen.
        /// </summary>
        private void btnBrowse_Click(object sender, EventArgs e)
        {
            openFileDialog1.FileName = tbPath.Text;
            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                tbPath.Text = openFileDialog1.FileName;
            }
        }

        #region " Windows Form Designer generated code "

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// "Companies" and "Contacts" are the names Sales.find maps to tables. Entity names in a
        /// loaded packet are checked only when they match one of these items.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmCfgSalesBase));
            this.label1 = new System.Windows.Forms.Label();
            this.tbPath = new System.Windows.Forms.TextBox();
            this.btnBrowse = new System.Windows.Forms.Button();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.label2 = new System.Windows.Forms.Label();
            this.clbEntities = new System.Windows.Forms.CheckedListBox();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnTest = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 17);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(80, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Database path:";
            // 
            // tbPath
            // 
            this.tbPath.Location = new System.Drawing.Point(98, 14);
            this.tbPath.Name = "tbPath";
            this.tbPath.Size = new System.Drawing.Size(134, 20);
            this.tbPath.TabIndex = 1;
            // 
            // btnBrowse
            // 
            this.btnBrowse.Location = new System.Drawing.Point(238, 12);
            this.btnBrowse.Name = "btnBrowse";
            this.btnBrowse.Size = new System.Drawing.Size(75, 23);
            this.btnBrowse.TabIndex = 2;
            this.btnBrowse.Text = "Browse...";
            this.btnBrowse.UseVisualStyleBackColor = true;
            this.btnBrowse.Click += new System.EventHandler(this.btnBrowse_Click);
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.DefaultExt = "mdb";
            this.openFileDialog1.Filter = "Database files (*.mdb)|*.mdb|All files (*.*)|*.*";
            this.openFileDialog1.SupportMultiDottedExtensions = true;
            this.openFileDialog1.Title = "Select the SalesBase database...";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 41);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(73, 13);
            this.label2.TabIndex = 3;
            this.label2.Text = "Record types:";
            // 
            // clbEntities
            // 
            this.clbEntities.FormattingEnabled = true;
            this.clbEntities.Items.AddRange(new object[] {
            "Companies",
            "Contacts"});
            this.clbEntities.Location = new System.Drawing.Point(98, 41);
            this.clbEntities.Name = "clbEntities";
            this.clbEntities.Size = new System.Drawing.Size(215, 34);
            this.clbEntities.TabIndex = 4;
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(238, 81);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(157, 81);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 6;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnTest
            // 
            this.btnTest.Location = new System.Drawing.Point(12, 81);
            this.btnTest.Name = "btnTest";
            this.btnTest.Size = new System.Drawing.Size(75, 23);
            this.btnTest.TabIndex = 7;
            this.btnTest.Text = "Test";
            this.btnTest.UseVisualStyleBackColor = true;
            this.btnTest.Click += new System.EventHandler(this.btnTest_Click);
            // 
            // frmCfgSalesBase
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(325, 115);
            this.Controls.Add(this.btnTest);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.clbEntities);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.btnBrowse);
            this.Controls.Add(this.tbPath);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "frmCfgSalesBase";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Integrate SalesBase Configuration";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox tbPath;
        private System.Windows.Forms.Button btnBrowse;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.CheckedListBox clbEntities;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnTest;

        #endregion
    }
}
