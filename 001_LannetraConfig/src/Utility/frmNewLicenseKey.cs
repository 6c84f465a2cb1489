/*
 * Lets the user load a license key from a file, the clipboard or the text box, shows its licensee,
 * account limit, expiry and options, and then activates it. ShowLicence fills the shared
 * moLicencePmg and mstrSupportContract and makes the Activate button and the result group visible.
 * cmdActivte_Click then writes whatever state the last ShowLicence left in moLicencePmg. The
 * support contract code is captured only from file loads, and it is applied only after the license
 * update succeeds.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using GenUtilB;
using GenUtilC;
using PmgResources;

namespace Lannetra.Config.Utility {
    public class frmNewLicenseKey : Form {
        private IContainer components;
        private GroupBox groupboxFrom;
        private TextBox txtLicKey;
        private Button cmdFromFileBrowse;
        private RadioButton radioFromTextbox;
        private RadioButton radioFromClipboard;
        private RadioButton radioFromFile;
        private Button cmdFromRead;
        private GroupBox groupboxNewLicKey;
        private TextBox txtLicensee;
        private Label lbNumberPop3Accounts;
        private Button cmdCancel;
        private Button cmdActivate;
        private Label lbExpires;
        private Label lbLicenseOptions;

        /// <summary>
        /// License object shared between reading and activating; the values from the last
        /// ShowLicence call are the ones written on activation.
        /// </summary>
        private oclLicensePmg moLicencePmg = new oclLicensePmg();
        /// <summary>
        /// Reset on every ShowLicence, so a text or clipboard load leaves it empty and
        /// UpdateSupport then does nothing.
        /// </summary>
        private string mstrSupportContract = String.Empty;

        public frmNewLicenseKey() {
            InitializeComponent();
            // The designer size is the minimum, and the maximum doubles only the width, so the
            // form can grow horizontally but never vertically.
            MinimumSize = Size;
            MaximumSize = new Size(2*Size.Width, Size.Height);
            this.cmdCancel.Text = Properties.Resources.GEN_Cancel;
        }

        private void cmdFromFileBrowse_Click(object sender, EventArgs e) {
            var ofd = new OpenFileDialog();
            ofd.Title = Properties.Resources.NEWLIC_SelectFile;
            ofd.Filter = Properties.Resources.NEWLIC_FileFilter;
            ofd.FilterIndex = 0;
            ofd.CheckFileExists = true;
            if (ofd.ShowDialog() == DialogResult.OK) {
                ShowLicence(ofd.FileName, true);
               }
        }

        /// <summary>
        /// Loads a license into moLicencePmg either from a file path (fFromFile true) or from a key
        /// string, then fills the result labels from its properties.
        /// </summary>
        private void ShowLicence(string strFilenameOrLicKey, bool fFromFile) {
            moLicencePmg.P_enumCompany = oclLicense.EnumLicCompany.ePyT;
            mstrSupportContract = String.Empty;
            if (fFromFile) {
                moLicencePmg.M_NichtMogeln(oclLicense.GetLicenseFrom.eFic, strFilenameOrLicKey, "BELBEDOR MailGate", 900, false);
                var osupp = new oclProductSupport("BELBEDOR MailGate");
                mstrSupportContract = osupp.M_GetCodeFromIniFile(strFilenameOrLicKey);

                // If the product section is missing from the file, the alternative section is read
                // instead, and the section name is then set back so that activation writes under
                // the main section.
                if (moLicencePmg.P_enumErrCode == oclLicense.EnumLicErrCode.eSecNotFnd) {
                    // Se non č stata trovata la sezione cerco anche nella sezione dellEVVIVIA MailGate
                    moLicencePmg.M_NichtMogeln(oclLicense.GetLicenseFrom.eFic, strFilenameOrLicKey, "EvviviaMailGate", 900, true);
                    moLicencePmg.P_strSection = "BELBEDOR MailGate";
                }
            } else {
                // Only the first line of pasted text is kept, and a "name=value" line is reduced
                // to its value; for example "Code = AB12\r\nxyz" becomes "Code = AB12" and then
                // "AB12". With more than one '=', only the text between the first and second '='
                // is kept.
                var strs = strFilenameOrLicKey.Split(new string[] {Environment.NewLine}, StringSplitOptions.None);
                if (strs != null && strs.Length >= 1) {
                    strFilenameOrLicKey = strs[0].Trim();
                }
                if (strFilenameOrLicKey.IndexOf('=') >= 0) {
                    strs = strFilenameOrLicKey.Split('=');
                    if (strs.Length >= 2) {
                        strFilenameOrLicKey = strs[1].Trim();
                    }
                }
                moLicencePmg.P_strLCode = strFilenameOrLicKey;
                moLicencePmg.M_NichtMogeln(oclLicense.GetLicenseFrom.eChainCode, String.Empty, String.Empty, 900, true);
            }
            cmdActivate.Visible = true;
            groupboxNewLicKey.Visible = true;
            txtLicensee.Text = moLicencePmg.P_Proprio;
            // A license count of 0 is shown as the no-limit text, and an expiry of
            // DateTime.MinValue is shown as never.
            lbNumberPop3Accounts.Text = String.Format(Properties.Resources.LIC_MaxNumber, (moLicencePmg.P_NombreLicences == 0 ? oclLicense.CONST_NoLimit : moLicencePmg.P_NombreLicences.ToString()));
            lbExpires.Text = String.Format(Properties.Resources.GEN_ExpiresOn, (moLicencePmg.P_datExpiration == DateTime.MinValue) ? oclLicense.CONST_Never : moLicencePmg.P_datExpiration.ToShortDateString());
            moLicencePmg.M_AnalyzeExtra();
            lbLicenseOptions.Text = String.Format(Properties.Resources.LIC_Options, moLicencePmg.P_OptionsLabel);
        }

        /// <summary>
        /// Applies the support code only when one was read from a license file.
        /// </summary>
        private void UpdateSupport() {
            if (!String.IsNullOrEmpty(mstrSupportContract)) {
                var osupp = new oclProductSupport("BELBEDOR MailGate");
                osupp.M_UpdateAboutSupport(mstrSupportContract);
            }
        }

        private void radioFromFile_CheckedChanged(object sender, EventArgs e) {
            cmdFromFileBrowse.Enabled = (radioFromFile.Checked);
        }

        private void radioFromClipboardOrText_CheckedChanged(object sender, EventArgs e) {
            // Read is usable for clipboard or text input, and the key box is editable only in text
            // mode; file input goes through Browse instead.
            cmdFromRead.Enabled = radioFromTextbox.Checked || radioFromClipboard.Checked;
            txtLicKey.Enabled = radioFromTextbox.Checked;
        }

        /// <summary>
        /// Clipboard.GetText returns an empty string when the clipboard holds no text, and empty
        /// input is ignored, so nothing is shown.
        /// </summary>
        private void cmdFromRead_Click(object sender, EventArgs e) {
            string strCode = String.Empty;
            if (radioFromClipboard.Checked) {
                strCode = Clipboard.GetText();    
            }
            if (radioFromTextbox.Checked) {
                strCode = txtLicKey.Text;
            }
            if (!String.IsNullOrEmpty(strCode)) {
                ShowLicence(strCode, false);
            }
        }

        /// <summary>
        /// Section and company are set again before writing. The non-expiring flag call and the
        /// support update run only when the registry update succeeds, and the form is hidden in
        /// every case.
        /// </summary>
        private void cmdActivte_Click(object sender, EventArgs e) {
            moLicencePmg.P_strSection = "BELBEDOR MailGate";
            moLicencePmg.P_enumCompany = oclLicense.EnumLicCompany.ePyT;
            if (moLicencePmg.M_UpdateLicenceReg()) {
                if (!moLicencePmg.P_Expires) {
                    oclLicensePmg.M_SchrActVal(false);
                }
                UpdateSupport();
            }
            Hide();
        }

        private void frmNewLicenseKey_Shown(object sender, EventArgs e) {
            // Uses the owner's icon, so the form must be shown with an owner set.
            Icon = Owner.Icon;
        }

        /// <summary>
        /// Shared Paint handler for both group boxes, drawing their frames in black on the form
        /// background.
        /// </summary>
        private void groupbox_Paint(object sender, PaintEventArgs e) {
            var gb = (GroupBox)sender;
            oclUtilC.DrawGroupBox(BackColor, gb, e.Graphics, Color.Black, Color.Black);
        }

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmNewLicenseKey));
            this.groupboxFrom = new System.Windows.Forms.GroupBox();
            this.cmdFromRead = new System.Windows.Forms.Button();
            this.txtLicKey = new System.Windows.Forms.TextBox();
            this.cmdFromFileBrowse = new System.Windows.Forms.Button();
            this.radioFromTextbox = new System.Windows.Forms.RadioButton();
            this.radioFromClipboard = new System.Windows.Forms.RadioButton();
            this.radioFromFile = new System.Windows.Forms.RadioButton();
            this.groupboxNewLicKey = new System.Windows.Forms.GroupBox();
            this.lbLicenseOptions = new System.Windows.Forms.Label();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.cmdActivate = new System.Windows.Forms.Button();
            this.lbExpires = new System.Windows.Forms.Label();
            this.lbNumberPop3Accounts = new System.Windows.Forms.Label();
            this.txtLicensee = new System.Windows.Forms.TextBox();
            this.groupboxFrom.SuspendLayout();
            this.groupboxNewLicKey.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupboxFrom
            // 
            resources.ApplyResources(this.groupboxFrom, "groupboxFrom");
            this.groupboxFrom.BackColor = System.Drawing.Color.Transparent;
            this.groupboxFrom.Controls.Add(this.cmdFromRead);
            this.groupboxFrom.Controls.Add(this.txtLicKey);
            this.groupboxFrom.Controls.Add(this.cmdFromFileBrowse);
            this.groupboxFrom.Controls.Add(this.radioFromTextbox);
            this.groupboxFrom.Controls.Add(this.radioFromClipboard);
            this.groupboxFrom.Controls.Add(this.radioFromFile);
            this.groupboxFrom.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxFrom.Name = "groupboxFrom";
            this.groupboxFrom.TabStop = false;
            this.groupboxFrom.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // cmdFromRead
            // 
            resources.ApplyResources(this.cmdFromRead, "cmdFromRead");
            this.cmdFromRead.Name = "cmdFromRead";
            this.cmdFromRead.UseVisualStyleBackColor = true;
            this.cmdFromRead.Click += new System.EventHandler(this.cmdFromRead_Click);
            // 
            // txtLicKey
            // 
            resources.ApplyResources(this.txtLicKey, "txtLicKey");
            this.txtLicKey.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtLicKey.Name = "txtLicKey";
            // 
            // cmdFromFileBrowse
            // 
            resources.ApplyResources(this.cmdFromFileBrowse, "cmdFromFileBrowse");
            this.cmdFromFileBrowse.Name = "cmdFromFileBrowse";
            this.cmdFromFileBrowse.UseVisualStyleBackColor = true;
            this.cmdFromFileBrowse.Click += new System.EventHandler(this.cmdFromFileBrowse_Click);
            // 
            // radioFromTextbox
            // 
            resources.ApplyResources(this.radioFromTextbox, "radioFromTextbox");
            this.radioFromTextbox.Name = "radioFromTextbox";
            this.radioFromTextbox.TabStop = true;
            this.radioFromTextbox.UseVisualStyleBackColor = true;
            this.radioFromTextbox.CheckedChanged += new System.EventHandler(this.radioFromClipboardOrText_CheckedChanged);
            // 
            // radioFromClipboard
            // 
            resources.ApplyResources(this.radioFromClipboard, "radioFromClipboard");
            this.radioFromClipboard.Name = "radioFromClipboard";
            this.radioFromClipboard.TabStop = true;
            this.radioFromClipboard.UseVisualStyleBackColor = true;
            this.radioFromClipboard.CheckedChanged += new System.EventHandler(this.radioFromClipboardOrText_CheckedChanged);
            // 
            // radioFromFile
            // 
            resources.ApplyResources(this.radioFromFile, "radioFromFile");
            this.radioFromFile.Name = "radioFromFile";
            this.radioFromFile.TabStop = true;
            this.radioFromFile.UseVisualStyleBackColor = true;
            this.radioFromFile.CheckedChanged += new System.EventHandler(this.radioFromFile_CheckedChanged);
            // 
            // groupboxNewLicKey
            // 
            resources.ApplyResources(this.groupboxNewLicKey, "groupboxNewLicKey");
            this.groupboxNewLicKey.BackColor = System.Drawing.Color.Transparent;
            this.groupboxNewLicKey.Controls.Add(this.lbNumberPop3Accounts);
            this.groupboxNewLicKey.Controls.Add(this.lbLicenseOptions);
            this.groupboxNewLicKey.Controls.Add(this.cmdCancel);
            this.groupboxNewLicKey.Controls.Add(this.cmdActivate);
            this.groupboxNewLicKey.Controls.Add(this.txtLicensee);
            this.groupboxNewLicKey.Controls.Add(this.lbExpires);
            this.groupboxNewLicKey.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxNewLicKey.Name = "groupboxNewLicKey";
            this.groupboxNewLicKey.TabStop = false;
            this.groupboxNewLicKey.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbLicenseOptions
            // 
            resources.ApplyResources(this.lbLicenseOptions, "lbLicenseOptions");
            this.lbLicenseOptions.Name = "lbLicenseOptions";
            // 
            // cmdCancel
            // 
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            // 
            // cmdActivate
            // 
            resources.ApplyResources(this.cmdActivate, "cmdActivate");
            this.cmdActivate.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdActivate.Name = "cmdActivate";
            this.cmdActivate.UseVisualStyleBackColor = true;
            this.cmdActivate.Click += new System.EventHandler(this.cmdActivte_Click);
            // 
            // lbExpires
            // 
            resources.ApplyResources(this.lbExpires, "lbExpires");
            this.lbExpires.Name = "lbExpires";
            // 
            // lbNumberPop3Accounts
            // 
            resources.ApplyResources(this.lbNumberPop3Accounts, "lbNumberPop3Accounts");
            this.lbNumberPop3Accounts.Name = "lbNumberPop3Accounts";
            // 
            // txtLicensee
            // 
            resources.ApplyResources(this.txtLicensee, "txtLicensee");
            this.txtLicensee.BackColor = System.Drawing.SystemColors.Window;
            this.txtLicensee.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtLicensee.Name = "txtLicensee";
            this.txtLicensee.ReadOnly = true;
            // 
            // frmNewLicenseKey
            // 
            this.AcceptButton = this.cmdActivate;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdCancel;
            this.Controls.Add(this.groupboxNewLicKey);
            this.Controls.Add(this.groupboxFrom);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmNewLicenseKey";
            this.ShowInTaskbar = false;
            this.Shown += new System.EventHandler(this.frmNewLicenseKey_Shown);
            this.groupboxFrom.ResumeLayout(false);
            this.groupboxFrom.PerformLayout();
            this.groupboxNewLicKey.ResumeLayout(false);
            this.groupboxNewLicKey.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
