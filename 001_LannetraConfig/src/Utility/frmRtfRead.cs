/*
 * Read-only rich-text viewer whose content comes from resources. When shown, it takes the owner's
 * icon and centres on it, and Escape closes it because KeyPreview lets the form see keys first.
 */
using System;
using System.Windows.Forms;
using PmgResources;
using Lannetra.Controls.Specials;

namespace Lannetra.Config.Utility {
    public partial class frmRtfRead : Form {
        public frmRtfRead() {
            InitializeComponent();
        }

        private void frmTextRead_Shown(object sender, EventArgs e) {
            Icon = Owner.Icon;
            CenterToParent();
        }

        private void frmRtfRead_KeyDown(object sender, KeyEventArgs e) {
            if (e.KeyCode == Keys.Escape) {
                Close();
            }
        }
    }
}
