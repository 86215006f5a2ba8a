using System;
using System.Windows.Forms;

namespace addinCRM
{
    public partial class frmCfgMax : Form
    {
        private UCClient.dbPacket _config;

        public UCClient.dbPacket Config
        {
            set
            {
                _config = value;
            }
            get
            {
                _config.data.SetValue("Companies",ckbCompanies.Checked);
                _config.data.SetValue("Contacts",ckbContacts.Checked);
                _config.data.SetValue("Individuals",ckbIndividuals.Checked);
                return _config;
            }
        }

        public frmCfgMax()
        {
            InitializeComponent();
        }

        public void UpdateData(bool bSaveandValidate)
        {
            if (bSaveandValidate)
            {
                _config.data.SetValue("Companies", ckbCompanies.Checked);
                _config.data.SetValue("Contacts", ckbContacts.Checked);
                _config.data.SetValue("Individuals", ckbIndividuals.Checked);
            }
            else
            {
                ckbCompanies.Checked = ((string)_config.data.GetValue("Companies")).ToLower() == "true";
                ckbContacts.Checked = ((string)_config.data.GetValue("Contacts")).ToLower() == "true";
                ckbIndividuals.Checked = ((string)_config.data.GetValue("Individuals")).ToLower() == "true";
            }
        }
    }
}
