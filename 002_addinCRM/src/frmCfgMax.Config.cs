/*
 * Keeps three record-type flags in step between a dbPacket configuration and three checkboxes.
 * Assigning Config loads the packet's "types" subpackets into the checkboxes, and reading Config
 * writes the checkbox states back before returning that same packet. UpdateData runs either
 * direction on demand. Config must be assigned before it is read or UpdateData is called, because
 * both use _config.
 */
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
                UpdateData(false);
            }
            get
            {
                // Each checked box stores a new subpacket named after its type; an unchecked box
                // passes null for that path.
                _config.set_SubPacket("types\\Companies", false, ckbCompanies.Checked ? new UCClient.dbPacket("Companies") : null);
                _config.set_SubPacket("types\\Contacts", false, ckbContacts.Checked ? new UCClient.dbPacket("Contacts") : null);
                _config.set_SubPacket("types\\Individuals", false, ckbIndividuals.Checked ? new UCClient.dbPacket("Individuals") : null);
                return _config;
            }
        }

        public frmCfgMax()
        {
            InitializeComponent();
        }

        /// <summary>
        /// true copies the checkbox states into _config; false copies _config into the checkboxes.
        /// </summary>
        public void UpdateData(bool bSaveandValidate)
        {
            if (bSaveandValidate)
            {
                _config.set_SubPacket("types\\Companies", false, ckbCompanies.Checked ? new UCClient.dbPacket("Companies") : null);
                _config.set_SubPacket("types\\Contacts", false, ckbContacts.Checked ? new UCClient.dbPacket("Contacts") : null);
                _config.set_SubPacket("types\\Individuals", false, ckbIndividuals.Checked ? new UCClient.dbPacket("Individuals") : null);
            }
            else
            {
                // A box is ticked only when the subpacket at its path reports Valid().
                ckbCompanies.Checked = _config.get_SubPacket("types\\Companies", false).Valid();
                ckbContacts.Checked = _config.get_SubPacket("types\\Contacts", false).Valid();
                ckbIndividuals.Checked = _config.get_SubPacket("types\\Individuals", false).Valid();
            }
        }
    }
}
