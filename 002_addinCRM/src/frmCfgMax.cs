/*
 * Designer layout for the Maximizer configuration dialog: three checkboxes for the record types to
 * display, plus OK and Cancel buttons that close it with the matching DialogResult.
 */
namespace addinCRM
{
  partial class frmCfgMax : System.Windows.Forms.Form
  {
    private System.ComponentModel.IContainer components = null;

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

    #region Windows Form Designer generated code
    private void InitializeComponent()
    {
      this.gpbCheckObjectsToDisplay = new System.Windows.Forms.GroupBox();
      this.ckbIndividuals = new UCClient.uiCheckBox();
      this.ckbCompanies = new UCClient.uiCheckBox();
      this.ckbContacts = new UCClient.uiCheckBox();
      this.cmdOk = new System.Windows.Forms.Button();
      this.cmdCancel = new System.Windows.Forms.Button();
      this.gpbCheckObjectsToDisplay.SuspendLayout();
      this.SuspendLayout();
      // 
      // gpbCheckObjectsToDisplay
      // 
      this.gpbCheckObjectsToDisplay.Controls.Add(this.ckbIndividuals);
      this.gpbCheckObjectsToDisplay.Controls.Add(this.ckbCompanies);
      this.gpbCheckObjectsToDisplay.Controls.Add(this.ckbContacts);
      this.gpbCheckObjectsToDisplay.Location = new System.Drawing.Point(1, 3);
      this.gpbCheckObjectsToDisplay.Name = "gpbCheckObjectsToDisplay";
      this.gpbCheckObjectsToDisplay.Size = new System.Drawing.Size(183, 98);
      this.gpbCheckObjectsToDisplay.TabIndex = 13;
      this.gpbCheckObjectsToDisplay.TabStop = false;
      this.gpbCheckObjectsToDisplay.Text = "Select the type of records to display";
      // 
      // ckbIndividuals
      // 
      this.ckbIndividuals.ADODataType = -7;
      this.ckbIndividuals.ADOName = "";
      this.ckbIndividuals.AutoSize = true;
      this.ckbIndividuals.Location = new System.Drawing.Point(29, 72);
      this.ckbIndividuals.Name = "ckbIndividuals";
      this.ckbIndividuals.NextControl = null;
      this.ckbIndividuals.Size = new System.Drawing.Size(80, 17);
      this.ckbIndividuals.TabIndex = 2;
      this.ckbIndividuals.Text = "Individuals";
      this.ckbIndividuals.UseVisualStyleBackColor = true;
      // 
      // ckbCompanies
      // 
      this.ckbCompanies.ADODataType = -7;
      this.ckbCompanies.ADOName = "";
      this.ckbCompanies.AutoSize = true;
      this.ckbCompanies.Location = new System.Drawing.Point(29, 48);
      this.ckbCompanies.Name = "ckbCompanies";
      this.ckbCompanies.NextControl = null;
      this.ckbCompanies.Size = new System.Drawing.Size(84, 17);
      this.ckbCompanies.TabIndex = 1;
      this.ckbCompanies.Text = "Companies";
      this.ckbCompanies.UseVisualStyleBackColor = true;
      // 
      // ckbContacts
      // 
      this.ckbContacts.ADODataType = -7;
      this.ckbContacts.ADOName = "";
      this.ckbContacts.AutoSize = true;
      this.ckbContacts.Location = new System.Drawing.Point(29, 24);
      this.ckbContacts.Name = "ckbContacts";
      this.ckbContacts.NextControl = null;
      this.ckbContacts.Size = new System.Drawing.Size(70, 17);
      this.ckbContacts.TabIndex = 0;
      this.ckbContacts.Text = "Contacts";
      this.ckbContacts.UseVisualStyleBackColor = true;
      // 
      // cmdOk
      // 
      this.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.cmdOk.Location = new System.Drawing.Point(37, 120);
      this.cmdOk.Name = "cmdOk";
      this.cmdOk.Size = new System.Drawing.Size(60, 23);
      this.cmdOk.TabIndex = 14;
      this.cmdOk.Text = "&OK";
      // 
      // cmdCancel
      // 
      this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.cmdCancel.Location = new System.Drawing.Point(110, 120);
      this.cmdCancel.Name = "cmdCancel";
      this.cmdCancel.Size = new System.Drawing.Size(60, 23);
      this.cmdCancel.TabIndex = 15;
      this.cmdCancel.Text = "&Cancel";
      // 
      // frmCfgMax
      // 
      this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
      this.CancelButton = this.cmdCancel;
      this.ClientSize = new System.Drawing.Size(214, 151);
      this.Controls.Add(this.gpbCheckObjectsToDisplay);
      this.Controls.Add(this.cmdOk);
      this.Controls.Add(this.cmdCancel);
      this.Name = "frmCfgMax";
      this.Text = "Maximizer configuration";
      this.gpbCheckObjectsToDisplay.ResumeLayout(false);
      this.gpbCheckObjectsToDisplay.PerformLayout();
      this.ResumeLayout(false);

    }
    #endregion
    private System.Windows.Forms.GroupBox gpbCheckObjectsToDisplay;
    private UCClient.uiCheckBox ckbIndividuals;
    private UCClient.uiCheckBox ckbCompanies;
    private UCClient.uiCheckBox ckbContacts;
    private System.Windows.Forms.Button cmdOk;
    /// <summary>
    /// Cancel is also the form's CancelButton, so Escape closes the dialog with Cancel.
    /// </summary>
    private System.Windows.Forms.Button cmdCancel;
  }
}
