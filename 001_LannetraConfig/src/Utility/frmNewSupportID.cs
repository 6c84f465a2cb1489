/*
 * Imports a typed support contract ID and checks it with a fresh oclProductSupport. When the ID is
 * valid, it writes the ID through the support object the caller passed in. If that object already
 * holds a valid contract that expires later than the new one, the user must confirm the
 * replacement. An expired ID and an invalid ID each get their own warning. Import is enabled only
 * while the box holds non-blank text.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using GenUtilB;
using PmgResources;

namespace Lannetra.Config.Utility {
    public class frmNewSupportID : Form {
        /// <summary>
        /// Caller's current support object; it is used for the expiry comparison and is the object
        /// that receives the new ID.
        /// </summary>
        private oclProductSupport mobjOldSupport;

        private IContainer components;
        private TextBox txtSupportID;
        private Button cmdImport;

        public frmNewSupportID(oclProductSupport objExistingSupportID) {
            InitializeComponent();
            mobjOldSupport = objExistingSupportID;
        }

        private void cmdImport_Click(object sender, EventArgs e) {
            // Normalises input: "  pmg-ab12 " becomes "PMG-AB12" and then "AB12". Replace removes
            // every "PMG-", not only a leading one.
            var strSupportID = txtSupportID.Text.ToUpper().Trim();
            strSupportID = strSupportID.Replace("PMG-", String.Empty);
            if (!String.IsNullOrEmpty(strSupportID)) {
                var objNewSupport = new oclProductSupport("BELBEDOR MailGate");
                objNewSupport.M_CheckSupportID(strSupportID);
                if (objNewSupport.P_IsValid) {
                    bool fUpdateSupportID;
                    if (mobjOldSupport.P_IsValid) {
                        // Short-circuit: the question appears only when the new expiry is earlier,
                        // and it defaults to No.
                        fUpdateSupportID = (objNewSupport.P_datSupportExpiration >= mobjOldSupport.P_datSupportExpiration) ||
                                           (MessageBox.Show(this, "The expiration date of the previous support contract ID is later than the expiration date of the new support contract ID. Continue?",
                                                                                Text, 
                                                                                MessageBoxButtons.YesNo,
                                                                                MessageBoxIcon.Question,
                                                                                MessageBoxDefaultButton.Button2) == DialogResult.Yes);
                    } else {
                        fUpdateSupportID = true;

                    }
                    if (fUpdateSupportID) {
                        mobjOldSupport.M_UpdateAboutSupport(strSupportID);
                    }
                    // Hidden after any valid ID, including when the user declined the replacement.
                    Hide();
                } else if (objNewSupport.P_IsExpired) {
                    MessageBox.Show(this, "The support contract ID is expired.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                } else {
                    MessageBox.Show(this, String.Format("Your support contract ID is not valid ({0}).", strSupportID), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
        }

        private void txtSupportID_TextChanged(object sender, EventArgs e) {
            // Whitespace-only text keeps Import disabled.
            cmdImport.Enabled = !String.IsNullOrEmpty(txtSupportID.Text.Trim());
        }

        private void frmNewSupportID_Shown(object sender, EventArgs e) {
            // Requires an owner; its icon is copied.
            Icon = Owner.Icon;
        }

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmNewSupportID));
            this.txtSupportID = new System.Windows.Forms.TextBox();
            this.cmdImport = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // txtSupportID
            // 
            this.txtSupportID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtSupportID, "txtSupportID");
            this.txtSupportID.Name = "txtSupportID";
            this.txtSupportID.TextChanged += new System.EventHandler(this.txtSupportID_TextChanged);
            // 
            // cmdImport
            // 
            this.cmdImport.DialogResult = System.Windows.Forms.DialogResult.OK;
            resources.ApplyResources(this.cmdImport, "cmdImport");
            this.cmdImport.Name = "cmdImport";
            this.cmdImport.UseVisualStyleBackColor = true;
            this.cmdImport.Click += new System.EventHandler(this.cmdImport_Click);
            // 
            // frmNewSupportID
            // 
            this.AcceptButton = this.cmdImport;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.cmdImport);
            this.Controls.Add(this.txtSupportID);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmNewSupportID";
            this.ShowInTaskbar = false;
            this.Shown += new System.EventHandler(this.frmNewSupportID_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
