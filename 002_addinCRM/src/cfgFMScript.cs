/*
 * Edits three text settings: a FileMaker document name, a script to run and a destination window.
 * They are stored as the FMDocument, FMScript and FMWindow values of an addinconfig packet.
 * SetValues unwraps and merges stored packets before the Config setter fills the boxes, and
 * GetValues wraps the getter's packet in an xml root. Label resizes record the widest label, so
 * the layout handler can line the boxes up after it.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace addinCRM
{
	public class cfgFMScript : UserControl
	{
		/// <summary>
		/// Stays false until any label resizes, so the designer positions hold until then.
		/// </summary>
		bool translated = false;
		int widestLabel = 0;
		
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox tbDoc;
		private System.Windows.Forms.TextBox tbScript;
		private System.Windows.Forms.Label label10;
		private System.Windows.Forms.TextBox tbWindow;
		private System.Windows.Forms.Label label11;
		
		public cfgFMScript()
		{
			InitializeComponent();
			ContactsBase.trans.TranslateComponent(this);
		}
		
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
			UCClient.dbPacket Packet = new UCClient.dbPacket("xml");
			Packet.Append(Config);
			return Packet;
		}

		public UCClient.dbPacket Config
		{
			get
			{
				UCClient.dbPacket Packet = new UCClient.dbPacket("addinconfig");
				Packet.set_Value("FMDocument", null, tbDoc.Text);
				Packet.set_Value("FMScript", null, tbScript.Text);
				Packet.set_Value("FMWindow", null, tbWindow.Text);
				return Packet;
			}
			set
			{
				// Unlike the field grid, only null is checked here; a null config clears all three
				// boxes.
				if (value != null)
				{
					tbDoc.Text = value.get_Value("FMDocument", "").ToString();
					tbScript.Text = value.get_Value("FMScript", "").ToString();
					tbWindow.Text = value.get_Value("FMWindow", "").ToString();
				}
				else
				{
					tbDoc.Text = "";
					tbScript.Text = "";
					tbWindow.Text = "";
				}
			}
		}

		private void labels_Resize(object sender, EventArgs e)
		{
			translated = true;
			// widestLabel only grows, so a label that shrinks never pulls the boxes back left.
			if (((Control)sender).Right > widestLabel) widestLabel = ((Control)sender).Right;
		}

		private void cfgFMScript_Layout(object sender, LayoutEventArgs e)
		{
			if (translated)
			{
				// Example: label right edges of 99, 75 and 115 put every box at 123 and stretch it
				// to the control's right edge.
				tbDoc.Left = tbScript.Left = tbWindow.Left = widestLabel + 8;
				tbDoc.Width = tbScript.Width = tbWindow.Width = (this.Width - tbDoc.Left);
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.tbDoc = new System.Windows.Forms.TextBox();
			this.tbScript = new System.Windows.Forms.TextBox();
			this.label10 = new System.Windows.Forms.Label();
			this.tbWindow = new System.Windows.Forms.TextBox();
			this.label11 = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Font = new System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label1.Location = new System.Drawing.Point(0, 4);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(99, 15);
			this.label1.TabIndex = 0;
			this.label1.Text = "Document name:";
			this.label1.Resize += new System.EventHandler(this.labels_Resize);
			// 
			// tbDoc
			// 
			this.tbDoc.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbDoc.Font = new System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tbDoc.Location = new System.Drawing.Point(141, 1);
			this.tbDoc.Name = "tbDoc";
			this.tbDoc.Size = new System.Drawing.Size(243, 23);
			this.tbDoc.TabIndex = 1;
			// 
			// tbScript
			// 
			this.tbScript.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbScript.Font = new System.Drawing.Font("Segoe UI", 9F);
			this.tbScript.Location = new System.Drawing.Point(141, 30);
			this.tbScript.Name = "tbScript";
			this.tbScript.Size = new System.Drawing.Size(243, 23);
			this.tbScript.TabIndex = 3;
			// 
			// label10
			// 
			this.label10.AutoSize = true;
			this.label10.Font = new System.Drawing.Font("Segoe UI", 9F);
			this.label10.Location = new System.Drawing.Point(0, 33);
			this.label10.Name = "label10";
			this.label10.Size = new System.Drawing.Size(75, 15);
			this.label10.TabIndex = 2;
			this.label10.Text = "Script to run:";
			this.label10.Resize += new System.EventHandler(this.labels_Resize);
			// 
			// tbWindow
			// 
			this.tbWindow.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.tbWindow.Font = new System.Drawing.Font("Segoe UI", 9F);
			this.tbWindow.Location = new System.Drawing.Point(141, 59);
			this.tbWindow.Name = "tbWindow";
			this.tbWindow.Size = new System.Drawing.Size(243, 23);
			this.tbWindow.TabIndex = 5;
			// 
			// label11
			// 
			this.label11.AutoSize = true;
			this.label11.Font = new System.Drawing.Font("Segoe UI", 9F);
			this.label11.Location = new System.Drawing.Point(0, 62);
			this.label11.Name = "label11";
			this.label11.Size = new System.Drawing.Size(115, 15);
			this.label11.TabIndex = 4;
			this.label11.Text = "Destination window:";
			this.label11.Resize += new System.EventHandler(this.labels_Resize);
			// 
			// cfgFMScript
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.Transparent;
			this.Controls.Add(this.tbWindow);
			this.Controls.Add(this.label11);
			this.Controls.Add(this.tbScript);
			this.Controls.Add(this.label10);
			this.Controls.Add(this.tbDoc);
			this.Controls.Add(this.label1);
			this.Font = new System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.Name = "cfgFMScript";
			this.Size = new System.Drawing.Size(385, 82);
			this.Layout += new System.Windows.Forms.LayoutEventHandler(this.cfgFMScript_Layout);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
