namespace addinCRM
{
	partial class cfgEMIS
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.label3 = new System.Windows.Forms.Label();
			this.tbProductId = new System.Windows.Forms.TextBox();
			this.tbAddress = new System.Windows.Forms.TextBox();
			this.label2 = new System.Windows.Forms.Label();
			this.cbAppType = new System.Windows.Forms.ComboBox();
			this.label1 = new System.Windows.Forms.Label();
			this.label4 = new System.Windows.Forms.Label();
			this.tbUCI = new System.Windows.Forms.TextBox();
			this.label5 = new System.Windows.Forms.Label();
			this.tbVolGroup = new System.Windows.Forms.TextBox();
			this.tbDBName = new System.Windows.Forms.TextBox();
			this.label6 = new System.Windows.Forms.Label();
			this.chkAutoLogon = new System.Windows.Forms.CheckBox();
			this.label7 = new System.Windows.Forms.Label();
			this.tbUser = new System.Windows.Forms.TextBox();
			this.label8 = new System.Windows.Forms.Label();
			this.tbPwd = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(0, 64);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(65, 15);
			this.label3.TabIndex = 6;
			this.label3.Text = "Product id:";
			this.label3.Visible = false;
			this.label3.Resize += new System.EventHandler(this.label_Resize);
			// 
			// tbProductId
			// 
			this.tbProductId.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbProductId.Location = new System.Drawing.Point(103, 62);
			this.tbProductId.Name = "tbProductId";
			this.tbProductId.Size = new System.Drawing.Size(269, 23);
			this.tbProductId.TabIndex = 7;
			this.tbProductId.Visible = false;
			// 
			// tbAddress
			// 
			this.tbAddress.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbAddress.Location = new System.Drawing.Point(103, 32);
			this.tbAddress.Name = "tbAddress";
			this.tbAddress.Size = new System.Drawing.Size(269, 23);
			this.tbAddress.TabIndex = 3;
			this.tbAddress.Text = "webinterop.spine.emis.thirdparty.nhs.uk";
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(0, 34);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(52, 15);
			this.label2.TabIndex = 2;
			this.label2.Text = "Address:";
			this.label2.Resize += new System.EventHandler(this.label_Resize);
			// 
			// cbAppType
			// 
			this.cbAppType.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.cbAppType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbAppType.FormattingEnabled = true;
			this.cbAppType.Items.AddRange(new object[] {
			"LV",
			"PCS",
			"EMIS Web"});
			this.cbAppType.Location = new System.Drawing.Point(103, 0);
			this.cbAppType.Name = "cbAppType";
			this.cbAppType.Size = new System.Drawing.Size(269, 23);
			this.cbAppType.TabIndex = 1;
			this.cbAppType.SelectedIndexChanged += new System.EventHandler(this.cbAppType_SelectedIndexChanged);
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(0, 3);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(97, 15);
			this.label1.TabIndex = 0;
			this.label1.Text = "Application type:";
			this.label1.Resize += new System.EventHandler(this.label_Resize);
			// 
			// label4
			// 
			this.label4.AutoSize = true;
			this.label4.Location = new System.Drawing.Point(0, 65);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(29, 15);
			this.label4.TabIndex = 4;
			this.label4.Text = "UCI:";
			// 
			// tbUCI
			// 
			this.tbUCI.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbUCI.Location = new System.Drawing.Point(103, 62);
			this.tbUCI.Name = "tbUCI";
			this.tbUCI.Size = new System.Drawing.Size(269, 23);
			this.tbUCI.TabIndex = 5;
			// 
			// label5
			// 
			this.label5.AutoSize = true;
			this.label5.Location = new System.Drawing.Point(0, 94);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(86, 15);
			this.label5.TabIndex = 8;
			this.label5.Text = "Volume group:";
			this.label5.Resize += new System.EventHandler(this.label_Resize);
			// 
			// tbVolGroup
			// 
			this.tbVolGroup.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbVolGroup.Location = new System.Drawing.Point(103, 91);
			this.tbVolGroup.Name = "tbVolGroup";
			this.tbVolGroup.Size = new System.Drawing.Size(269, 23);
			this.tbVolGroup.TabIndex = 9;
			// 
			// tbDBName
			// 
			this.tbDBName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbDBName.Location = new System.Drawing.Point(103, 120);
			this.tbDBName.Name = "tbDBName";
			this.tbDBName.Size = new System.Drawing.Size(269, 23);
			this.tbDBName.TabIndex = 11;
			// 
			// label6
			// 
			this.label6.AutoSize = true;
			this.label6.Location = new System.Drawing.Point(0, 120);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(88, 30);
			this.label6.TabIndex = 10;
			this.label6.Text = "Database name\r\n/ organization:";
			this.label6.Resize += new System.EventHandler(this.label_Resize);
			// 
			// chkAutoLogon
			// 
			this.chkAutoLogon.AutoSize = true;
			this.chkAutoLogon.Location = new System.Drawing.Point(103, 158);
			this.chkAutoLogon.Name = "chkAutoLogon";
			this.chkAutoLogon.Size = new System.Drawing.Size(217, 19);
			this.chkAutoLogon.TabIndex = 12;
			this.chkAutoLogon.Text = "Auto logon (client must be running)";
			this.chkAutoLogon.UseVisualStyleBackColor = true;
			this.chkAutoLogon.CheckedChanged += new System.EventHandler(this.chkAutoLogon_CheckedChanged);
			// 
			// label7
			// 
			this.label7.AutoSize = true;
			this.label7.Location = new System.Drawing.Point(0, 186);
			this.label7.Name = "label7";
			this.label7.Size = new System.Drawing.Size(66, 15);
			this.label7.TabIndex = 13;
			this.label7.Text = "User name:";
			this.label7.Resize += new System.EventHandler(this.label_Resize);
			// 
			// tbUser
			// 
			this.tbUser.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbUser.Location = new System.Drawing.Point(103, 183);
			this.tbUser.Name = "tbUser";
			this.tbUser.Size = new System.Drawing.Size(269, 23);
			this.tbUser.TabIndex = 14;
			// 
			// label8
			// 
			this.label8.AutoSize = true;
			this.label8.Location = new System.Drawing.Point(0, 215);
			this.label8.Name = "label8";
			this.label8.Size = new System.Drawing.Size(60, 15);
			this.label8.TabIndex = 15;
			this.label8.Text = "Password:";
			this.label8.Resize += new System.EventHandler(this.label_Resize);
			// 
			// tbPwd
			// 
			this.tbPwd.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbPwd.Location = new System.Drawing.Point(103, 212);
			this.tbPwd.Name = "tbPwd";
			this.tbPwd.Size = new System.Drawing.Size(269, 23);
			this.tbPwd.TabIndex = 16;
			this.tbPwd.UseSystemPasswordChar = true;
			// 
			// cfgEMIS
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.Transparent;
			this.Controls.Add(this.tbPwd);
			this.Controls.Add(this.label8);
			this.Controls.Add(this.tbUser);
			this.Controls.Add(this.label7);
			this.Controls.Add(this.chkAutoLogon);
			this.Controls.Add(this.label6);
			this.Controls.Add(this.tbDBName);
			this.Controls.Add(this.tbVolGroup);
			this.Controls.Add(this.label5);
			this.Controls.Add(this.tbUCI);
			this.Controls.Add(this.label4);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.tbProductId);
			this.Controls.Add(this.tbAddress);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.cbAppType);
			this.Controls.Add(this.label1);
			this.Font = new System.Drawing.Font("Segoe UI", 9F);
			this.Name = "cfgEMIS";
			this.Size = new System.Drawing.Size(372, 235);
			this.Layout += new System.Windows.Forms.LayoutEventHandler(this.cfgEMIS_Layout);
			this.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.cfgEMIS_MouseDoubleClick);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.TextBox tbProductId;
		private System.Windows.Forms.TextBox tbAddress;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.ComboBox cbAppType;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.TextBox tbUCI;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.TextBox tbVolGroup;
		private System.Windows.Forms.TextBox tbDBName;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.CheckBox chkAutoLogon;
		private System.Windows.Forms.Label label7;
		private System.Windows.Forms.TextBox tbUser;
		private System.Windows.Forms.Label label8;
		private System.Windows.Forms.TextBox tbPwd;
	}
}
