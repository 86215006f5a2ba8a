/*
 * A WinForms user control that edits the settings for reaching a FileMaker data source over ODBC
 * and saves them as a dbPacket. On load it fills the data source list from the registry. Editing
 * the data source, user or password reconnects and reloads the list of tables. Choosing a view
 * reads that view's column names and types into static fields on Filemaker, which other code can
 * then read. SetValues and GetValues convert between the stored packet and the Config property,
 * which reads and writes the controls directly.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Reflection;
using System.Data;
using System.Data.Odbc;
using UCClient;

namespace addinCRM
{
	public class cfgFMDSN : System.Windows.Forms.UserControl
	{
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.ComboBox cbDSN;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.TextBox tbPassword;
		private System.Windows.Forms.TextBox tbUser;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ComboBox cbView;

		#region Create configuration

		public cfgFMDSN()
		{
			InitializeComponent();
			ContactsBase.trans.TranslateComponent(this);
		}

		/// <summary>
		/// If cfg holds "addinconfig" sub-packets, they are merged in order into one new packet. If
		/// it holds none, cfg itself is taken as the configuration. A null or invalid cfg clears
		/// every field.
		/// </summary>
		public void SetValues(dbPacket cfg)
		{
			if (cfg != null && cfg.Valid())
			{
				dbPacketList cfgList = cfg.get_SubPackets("addinconfig");
				if (cfgList.Count == 0)
				{
					this.Config = cfg;
					return;
				}

				dbPacket newcfg = new dbPacket();
				for (int i = 0; i < cfgList.Count; i++)
				{
					newcfg.Merge(cfgList[i], false);
				}
				this.Config = newcfg;
			}
			else
				this.Config = null;
		}

		/// <summary>
		/// The "addinconfig" packet is wrapped in an "xml" root, so passing this result back to
		/// SetValues goes down the sub-packet branch.
		/// </summary>
		public dbPacket GetValues()
		{
			dbPacket cfg = new dbPacket("xml");
			cfg.Append(this.Config);
			return cfg;
		}

		/// <summary>
		/// Each get builds a new packet from the current control text. The password is kept only in
		/// encrypted form, and ODBCPass is written empty.
		/// </summary>
		public dbPacket Config 
		{
			get  
			{ 
				dbPacket config = new dbPacket("addinconfig"); 
	  
				config.set_Value("Datasource", null, this.cbDSN.Text); 
				config.set_Value("ODBCUser", null, this.tbUser.Text); 
				config.set_Value("ODBCPass", null, ""); 
				config.set_Value("EncryptedODBCPass", null, Helper.EncryptAES(Encoding.UTF8.GetBytes(this.tbPassword.Text), "FileMaker")); 
				config.set_Value("View", null, this.cbView.Text); 

				return config; 
			}

			set 
			{ 
				if (value == null || !value.Valid())
				{
					this.cbDSN.Text = "";
					this.tbUser.Text = "";
					this.tbPassword.Text = "";
					this.cbView.Text = "";
				}
				else
				{
					this.cbDSN.Text = value.get_Value("Datasource", "").ToString();
					this.tbUser.Text = value.get_Value("ODBCUser", "").ToString();
					this.tbPassword.Text = Helper.DecryptAES(value.get_Value("EncryptedODBCPass", "").ToString(), "FileMaker");
					// If decryption gives an empty string, the password falls back to the plain
					// ODBCPass value. This covers packets that carry only ODBCPass.
					if (this.tbPassword.Text == "")
						this.tbPassword.Text = value.get_Value("ODBCPass", "").ToString();
					this.cbView.Text = value.get_Value("View", "").ToString();
				}
			}
		}

		#endregion

		/// <summary>
		/// The builder escapes values containing characters such as ';'. Joining the strings by
		/// hand would not.
		/// </summary>
		private string BuildConnectionString()
		{
			OdbcConnectionStringBuilder builder = new OdbcConnectionStringBuilder();
			builder.Dsn = cbDSN.Text;
			builder["Uid"] = tbUser.Text;
			builder["Pwd"] = tbPassword.Text;
			return builder.ConnectionString;
		}

		/// <summary>
		/// Wraps the name in double quotes and doubles any quotes inside it. For example, My"View
		/// becomes "My""View". Null becomes "".
		/// </summary>
		private static string QuoteIdentifier(string name)
		{
			return "\"" + (name ?? "").Replace("\"", "\"\"") + "\"";
		}

		/// <summary>
		/// Every error, including failing to connect, is caught and shown in a message box. A null
		/// count is reported as a failed test.
		/// </summary>
		public void Test()
		{
			try
			{
				using (OdbcConnection conn = new OdbcConnection(BuildConnectionString()))
				{
					conn.Open();

					OdbcCommand cmd = conn.CreateCommand();
					cmd.CommandText = "SELECT Count(*) FROM " + QuoteIdentifier(cbView.Text);
					Object recordcount = cmd.ExecuteScalar();

					if (recordcount != null)
						MessageBox.Show("Test succeeded! " + Convert.ToInt32(recordcount) + " records in view.", "FileMaker Pro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					else
						MessageBox.Show("Test failed. No records in view.", "FileMaker Pro", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

					conn.Close();
				}
			}
			catch (Exception exp)
			{
				MessageBox.Show("Test failed. Exception: " + exp.Message, "FileMaker Pro", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
		}

		/// <summary>
		/// Machine-wide DSNs are scanned first, then per-user ones. A DSN is listed only if its
		/// Driver value contains "fmodbc", ignoring case. A name found in both places is added
		/// twice.
		/// </summary>
		private void cfgFMDSN_Load(object sender, EventArgs e)
		{
			cbDSN.Items.Clear();

			Microsoft.Win32.RegistryKey regodbc = null;
			Microsoft.Win32.RegistryKey regdsn = null;
			
			regodbc = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("software\\ODBC\\ODBC.INI", false);
			if (regodbc != null)
			{
				foreach (string dsn in regodbc.GetSubKeyNames())
				{
					regdsn = regodbc.OpenSubKey(dsn, false);
					if (regdsn != null)
					{
						if (regdsn.GetValue("Driver", "").ToString().ToLower().Contains("fmodbc"))
							cbDSN.Items.Add(dsn);
						regdsn.Close();
					}
				}
				regodbc.Close();
			}

			regodbc = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\\ODBC\\ODBC.INI", false);
			if (regodbc != null)
			{
				foreach (string dsn in regodbc.GetSubKeyNames())
				{
					regdsn = regodbc.OpenSubKey(dsn, false);
					if (regdsn != null)
					{
						if (regdsn.GetValue("Driver", "").ToString().ToLower().Contains("fmodbc"))
							cbDSN.Items.Add(dsn);
						regdsn.Close();
					}
				}
				regodbc.Close();
			}
		}

		/// <summary>
		/// This handler also runs on TextChanged of the user and password boxes, so each keystroke
		/// opens a new connection. Any error is swallowed and leaves the view list empty.
		/// </summary>
		private void cbDSN_TextChanged(object sender, EventArgs e)
		{
			cbView.Items.Clear();
			List<String> lsTables = new List<String>();
			try
			{
				using (OdbcConnection conn = new OdbcConnection(BuildConnectionString()))
				{
					conn.Open();

					DataTable dt = conn.GetSchema(OdbcMetaDataCollectionNames.Tables);
					foreach (DataRow row in dt.Rows)
					{
						lsTables.Add(row["TABLE_NAME"].ToString());
					}
					cbView.Items.AddRange(lsTables.ToArray());
				}
			}
			catch (Exception)
			{ }
		}

		private void cbView_TextChanged(object sender, EventArgs e)
		{
			OdbcCommand cmd = null;

			// The view name is stored before the connection is tried. If the query fails, m_View
			// is still updated while the field arrays keep their old values.
			Filemaker.m_View = cbView.Text;

			try
			{
				using (OdbcConnection cs = new OdbcConnection(BuildConnectionString()))
				{
					cs.Open();
			
					using (cmd = new OdbcCommand("SELECT * FROM " + QuoteIdentifier(cbView.Text), cs))
					using (OdbcDataReader odr = cmd.ExecuteReader())
					{
						// Both arrays are sized by FieldCount and are parallel: index i holds a
						// column's name and its type.
						Filemaker.m_FieldList = new string[odr.FieldCount];
						Filemaker.m_FieldTypes = new System.Type[odr.FieldCount];
						for (int i = 0; i < Filemaker.m_FieldList.Length; i++)
						{
							Filemaker.m_FieldList[i] = odr.GetName(i);
							Filemaker.m_FieldTypes[i] = odr.GetFieldType(i);
						}
					}
				}
			}
			catch (Exception exp)
			{
				logstr(exp.ToString());
			}
		}

		/// <summary>
		/// Appends a line to log.txt next to the executing assembly. Any failure to write is
		/// ignored.
		/// </summary>
		private void logstr(string str)
		{
			try
			{
				using (TextWriter tw = File.AppendText(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "log.txt")))
				{
					tw.WriteLine(str);
					tw.Close();
				}
			}
			catch (Exception) {}
		}

		#region Layout code
		private bool translated = false;
		private int widestLabel = 0;

		/// <summary>
		/// Fires when an AutoSize label changes size, for example after translation, and keeps the
		/// largest right edge seen. Until a label has resized, the layout handler leaves the
		/// designer positions alone.
		/// </summary>
		private void label_Resize(object sender, System.EventArgs e)
		{
			this.translated = true;
			int right;
			if ((right = ((Control)sender).Right) > this.widestLabel)
				this.widestLabel = right;
		}

		/// <summary>
		/// Places the inputs 8 pixels right of the widest label and stretches them to the right
		/// edge. For example, with a widest edge of 95 and a control width of 285, each input gets
		/// Left 103 and Width 182.
		/// </summary>
		private void cfgFMDSN_Layout(object sender, LayoutEventArgs e)
		{
			if (translated)
			{
				this.cbDSN.Left = this.cbView.Left = this.tbUser.Left = this.tbPassword.Left = this.widestLabel + 8;
				this.cbDSN.Width = this.cbView.Width = this.tbUser.Width = this.tbPassword.Width = this.Width - this.cbDSN.Left;
			}
		}
		#endregion

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code
		private void InitializeComponent()
		{
			this.cbDSN = new System.Windows.Forms.ComboBox();
			this.label6 = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.tbPassword = new System.Windows.Forms.TextBox();
			this.tbUser = new System.Windows.Forms.TextBox();
			this.label2 = new System.Windows.Forms.Label();
			this.label1 = new System.Windows.Forms.Label();
			this.cbView = new System.Windows.Forms.ComboBox();
			this.SuspendLayout();
			// 
			// cbDSN
			// 
			this.cbDSN.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
			this.cbDSN.FormattingEnabled = true;
			this.cbDSN.Location = new System.Drawing.Point(100, 0);
			this.cbDSN.Name = "cbDSN";
			this.cbDSN.Size = new System.Drawing.Size(185, 23);
			this.cbDSN.TabIndex = 1;
			this.cbDSN.TextChanged += new System.EventHandler(this.cbDSN_TextChanged);
			// 
			// label6
			// 
			this.label6.AutoSize = true;
			this.label6.Location = new System.Drawing.Point(0, 3);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(72, 15);
			this.label6.TabIndex = 0;
			this.label6.Text = "Data source:";
			this.label6.Resize += new System.EventHandler(this.label_Resize);
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(0, 61);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(95, 15);
			this.label3.TabIndex = 4;
			this.label3.Text = "ODBC password:";
			this.label3.Resize += new System.EventHandler(this.label_Resize);
			// 
			// tbPassword
			// 
			this.tbPassword.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
			this.tbPassword.Location = new System.Drawing.Point(100, 58);
			this.tbPassword.Name = "tbPassword";
			this.tbPassword.Size = new System.Drawing.Size(185, 23);
			this.tbPassword.TabIndex = 5;
			this.tbPassword.UseSystemPasswordChar = true;
			this.tbPassword.TextChanged += new System.EventHandler(this.cbDSN_TextChanged);
			// 
			// tbUser
			// 
			this.tbUser.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
			this.tbUser.Location = new System.Drawing.Point(100, 29);
			this.tbUser.Name = "tbUser";
			this.tbUser.Size = new System.Drawing.Size(185, 23);
			this.tbUser.TabIndex = 3;
			this.tbUser.TextChanged += new System.EventHandler(this.cbDSN_TextChanged);
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(0, 32);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(67, 15);
			this.label2.TabIndex = 2;
			this.label2.Text = "ODBC user:";
			this.label2.Resize += new System.EventHandler(this.label_Resize);
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(0, 90);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(35, 15);
			this.label1.TabIndex = 6;
			this.label1.Text = "View:";
			this.label1.Resize += new System.EventHandler(this.label_Resize);
			// 
			// cbView
			// 
			this.cbView.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
			this.cbView.FormattingEnabled = true;
			this.cbView.Location = new System.Drawing.Point(100, 87);
			this.cbView.Name = "cbView";
			this.cbView.Size = new System.Drawing.Size(185, 23);
			this.cbView.TabIndex = 7;
			this.cbView.TextChanged += new System.EventHandler(this.cbView_TextChanged);
			// 
			// cfgFMDSN
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.Transparent;
			this.Controls.Add(this.cbView);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.tbPassword);
			this.Controls.Add(this.tbUser);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.cbDSN);
			this.Controls.Add(this.label6);
			this.Font = new System.Drawing.Font("Segoe UI", 9F);
			this.Name = "cfgFMDSN";
			this.Size = new System.Drawing.Size(285, 110);
			this.Load += new System.EventHandler(this.cfgFMDSN_Load);
			this.Layout += new System.Windows.Forms.LayoutEventHandler(this.cfgFMDSN_Layout);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
