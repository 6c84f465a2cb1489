/*
 * A configuration page that shows version, license, support-contract and file information from the
 * shared oclPmgConfig passed to its constructor, and lets the user change the UI language,
 * activate a license key, import a support ID or move external list files back into the INI file.
 * The host calls M_DisplayConfig to fill the controls and M_Commit to learn whether anything
 * changed. When the config folder came from the command line, the license actions, support box and
 * wizard button are hidden and the license title names the remote machine. A language change or
 * the wizard button closes the host form with a distinct DialogResult.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using TalneFen;
using GenUtilC;

namespace Lannetra.Config
{
    public partial class uctlAbout : uctlConfig
    {
        /// <summary>
        /// Configuration object shared with the host; every display and action reads or writes
        /// through it.
        /// </summary>
        private oclPmgConfig moPmgConfig;
        
        /// <summary>
        /// Set by SetDirty; M_Commit returns true only while this is set.
        /// </summary>
        private bool mfDirty = false;

        public uctlAbout(oclPmgConfig oPmgConfig)
        {
            this.InitializeComponent();

            // The designer texts hold format placeholders, so they are kept in Tag and each
            // M_DisplayConfig call formats from that template rather than from an already-filled
            // Text.
            this.lbVersion.Tag = this.lbVersion.Text;
            this.lbConfigFile.Tag = this.lbConfigFile.Text;

            this.moPmgConfig = oPmgConfig;
            
            Lannetra.Templates.oclTemplateSwitchLanguage.AddItemsToCombobox(this.cmbDisplayLanguage);
            // The "(Automatic)" entry goes at index 0, ahead of the languages added by
            // AddItemsToCombobox, and carries oeLangID.Default.
            this.cmbDisplayLanguage.Items.Insert(0, new Lannetra.Templates.oclTemplateSwitchLanguage(oclConfig.oeLangID.Default, "(Automatic)"));

            // Example: in command-line mode with remote machine name M, the title is GEN_Licensee,
            // a space, then GEN_OnMachine formatted with M; otherwise GEN_Licensee alone.
            this.groupboxLicenseKey.Text = PmgResources.Properties.Resources.GEN_Licensee
                + (this.moPmgConfig.PConfig.PConfigFolderFromCommandLine ? " " + String.Format(PmgResources.Properties.Resources.GEN_OnMachine, this.moPmgConfig.PConfig.P_RemoteMachineName) : String.Empty);
            this.groupboxSupport.Text = PmgResources.Properties.Resources.GEN_SupportContract;
            this.lbContractID.Text = PmgResources.Properties.Resources.GEN_ContractID;
            this.linkCheckforUpgrade.Text = PmgResources.Properties.Resources.GEN_CheckForUpgrade;
        }

        /// <summary>
        /// Raised by SetDirty with a null sender whenever the page becomes dirty.
        /// </summary>
        public event EventHandler SettingsChanged;

        public override void M_DisplayConfig()
        {
            this.linkHttpBelbedor.Text = oclConfig.URL_Pmg;
            this.linkHttpBelbedor.Links.Clear();
            // One link spans the whole text, and its LinkData is the URL itself, which the click
            // handler passes on.
            this.linkHttpBelbedor.Links.Add(new LinkLabel.Link(0, this.linkHttpBelbedor.Text.Length, this.linkHttpBelbedor.Text));
            this.txtEmailSupport.Text = PmgResources.Properties.Resources.ABOUT_EmailSupport;
            string strVerTag;
            // ConstructAppVersionEx always returns an empty tag, so lbVerTag is cleared on each
            // display.
            this.lbVersion.Text = String.Format((string) this.lbVersion.Tag, ConstructAppVersionEx(out strVerTag));
            this.lbVerTag.Text = strVerTag;
            DisplayLicenseInfo();
            this.lbConfigFile.Text = String.Format((string)this.lbConfigFile.Tag, this.moPmgConfig.PConfig.ConfigIniFile);

            // Setting SelectedItem fires SelectedIndexChanged, but the chosen ID already equals
            // P_UI_Language, so the handler does not restart. If no item matches, the selection is
            // left as it was.
            foreach (Lannetra.Templates.oclTemplateSwitchLanguage item in this.cmbDisplayLanguage.Items)
            {
                if (item.PLangID == this.moPmgConfig.POptions.P_UI_Language)
                {
                    this.cmbDisplayLanguage.SelectedItem = item;
                    break;
                }
            }

            // The label appears only when the accounts live in a separate file; it shows the
            // account count (0 when the list is empty) and the file name without its folder.
            this.lbAccountsFile.Visible = !String.IsNullOrEmpty(this.moPmgConfig.PPop3Accounts.PPop3AccountsFile);
            if (this.lbAccountsFile.Visible)
            {
                // Unlike lbVersion, this formats the label's current Text in place rather than a
                // saved template.
                this.lbAccountsFile.Text = String.Format(this.lbAccountsFile.Text,
                    this.moPmgConfig.PPop3Accounts.PListEmpty ? 0 : this.moPmgConfig.PPop3Accounts.PList.Count,
                    new FileInfo(this.moPmgConfig.PPop3Accounts.PPop3AccountsFile).Name);
            }

            this.lbRecipientsFile.Visible = !String.IsNullOrEmpty(this.moPmgConfig.PRecipients.PRecipientsFile);
            if (this.lbRecipientsFile.Visible)
            {
                this.lbRecipientsFile.Text = String.Format(this.lbRecipientsFile.Text,
                    this.moPmgConfig.PRecipients.PListEmpty ? 0 : this.moPmgConfig.PRecipients.PList.Count,
                    new FileInfo(this.moPmgConfig.PRecipients.PRecipientsFile).Name);
            }

            // The wizard button is hidden in command-line mode.
            this.cmdStartWizard.Visible = !this.moPmgConfig.PConfig.PConfigFolderFromCommandLine;
        }

        private void DisplayLicenseInfo()
        {
            this.lbLicensee.Text = this.moPmgConfig.PLicensePmg.P_Proprio;
            // A license count of 0 is shown as the no-limit text; for example 5 shows "5" inside
            // LIC_MaxNumber.
            this.lbNumberPop3Accounts.Text = String.Format(PmgResources.Properties.Resources.LIC_MaxNumber,
                this.moPmgConfig.PLicensePmg.P_NombreLicences == 0 ? GenUtilB.oclLicense.CONST_NoLimit : this.moPmgConfig.PLicensePmg.P_NombreLicences.ToString());
            // DateTime.MinValue stands for no expiry and is shown as the never text.
            this.lbExpires.Text = String.Format(PmgResources.Properties.Resources.GEN_ExpiresOn,
                this.moPmgConfig.PLicensePmg.P_datExpiration == DateTime.MinValue ? GenUtilB.oclLicense.CONST_Never : this.moPmgConfig.PLicensePmg.P_datExpiration.ToShortDateString());
            this.lbLicenseOptions.Text = String.Format(PmgResources.Properties.Resources.LIC_Options, this.moPmgConfig.PLicensePmg.P_OptionsLabel);
            this.txtFingerprint.Text = this.moPmgConfig.PLicensePmg.P_LicenseFingerPrintV2;
            ShowsupportInfo();

            // License activation, the agreement and the support box are all hidden in command-line
            // mode.
            this.cmdActivateLicKey.Visible = !this.moPmgConfig.PConfig.PConfigFolderFromCommandLine;
            this.cmdLicenseAgreement.Visible = !this.moPmgConfig.PConfig.PConfigFolderFromCommandLine;
            this.groupboxSupport.Visible = !this.moPmgConfig.PConfig.PConfigFolderFromCommandLine;
        }

        private void ShowsupportInfo()
        {
            // Shared uctlConfig helper fills the contract ID box, expiry label, tooltip and
            // upgrade link from the license.
            uctlConfig.MShowsupportInfo(
                this.moPmgConfig.PLicensePmg,
                this.txtSupportContractID,
                this.lbSupportContractExpires,
                this.toolTip,
                this.linkCheckforUpgrade);
        }

        /// <summary>
        /// Returns false with fStayInForm false when nothing changed; otherwise returns the result
        /// of ValidateParms, which passes its fStayInForm back to the caller.
        /// </summary>
        public override bool M_Commit(out bool fStayInForm)
        {
            fStayInForm = false;

            if (!this.mfDirty)
            {
                // rien à faire
                return false;
            }

            if (!this.ValidateParms(out fStayInForm))
            {
                return false;
            }

            return true;
        }

        private bool ValidateParms(out bool fStayInForm)
        {
            fStayInForm = false;
            // form parfaitement valide sachant que c'est a l'utilisateur de mettre à jour les parametres.

            return true;
        }

        // Construit le numéro de version de l'application.
        private String ConstructAppVersionEx(out String strVerTag)
        {
            strVerTag = String.Empty;
            return oclUtilC.ConstructAppVersionNumber();
        }

        /// <summary>
        /// Clearing the flag raises no event; only a change to dirty notifies listeners.
        /// </summary>
        private void SetDirty(bool fDirty)
        {
            this.mfDirty = fDirty;
            if (fDirty && this.SettingsChanged != null)
            {
                this.SettingsChanged(null, new EventArgs());
            }
        }

        /// <summary>
        /// Event handler wrapper that marks the page dirty whatever the sender.
        /// </summary>
        private void Setdirty_call(object sender, EventArgs e)
        {
            this.SetDirty(true);
        }

        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            // Both group boxes share this handler, so the box to draw comes from sender.
            GroupBox oGrp = (GroupBox)sender;
            oclUtilC.DrawGroupBox(this.BackColor, oGrp, e.Graphics, Color.Black, Color.Black);
        }

        private void cmdActivateLicKey_Click(object sender, EventArgs e)
        {
            // On OK the license is reloaded from its files, the config is flagged as changed and
            // the page becomes dirty; the license info is redisplayed whether or not the dialog
            // was confirmed.
            Utility.frmNewLicenseKey fNewLicense = new Utility.frmNewLicenseKey();
            if (fNewLicense.ShowDialog(this.FindForm()) == System.Windows.Forms.DialogResult.OK)
            {
                this.moPmgConfig.PLicensePmg.M_Init(GenUtilB.oclLicense.GetLicenseFrom.CheckFiles, true);
                this.moPmgConfig.PConfig.ParmsChanged();
                this.SetDirty(true);
            }
            this.DisplayLicenseInfo();
        }

        private void linkCheckforUpgrade_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            oclUtilC.LinkLabelOpenLink(e);
        }

        private void cmdImportSuppID_Click(object sender, EventArgs e)
        {
            // The support object is loaded before the dialog opens, and on OK only the support
            // fields are refreshed, not the page's dirty state.
            GenUtilB.oclProductSupport oSupport = new GenUtilB.oclProductSupport("BELBEDOR MailGate");
            oSupport.M_AboutSupport();

            Utility.frmNewSupportID frmNewSuID = new Utility.frmNewSupportID(oSupport);
            if (frmNewSuID.ShowDialog(this.FindForm()) == System.Windows.Forms.DialogResult.OK)
            {
                this.ShowsupportInfo();
            }

        }

        private void cmbDisplayLanguage_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The language is saved at once; DialogResult.Ignore tells the host why the form
            // closes, and the close itself is done by the timer tick after this handler has
            // returned.
            Lannetra.Templates.oclTemplateSwitchLanguage item = (Lannetra.Templates.oclTemplateSwitchLanguage)this.cmbDisplayLanguage.SelectedItem;


            if (item.PLangID != this.moPmgConfig.POptions.P_UI_Language)
            {
                // Must restart !
                this.moPmgConfig.POptions.P_UI_Language = item.PLangID;

                this.FindForm().DialogResult = DialogResult.Ignore;
                this.timerCloseForLangChange.Enabled = true;
                this.timerCloseForLangChange.Start();
            }
        }

        private void linkHttpBelbedor_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            oclUtilC.LinkLabelOpenLink(e);
        }

        private void cmdLicenseAgreement_Click(object sender, EventArgs e)
        {
            Utility.frmRtfRead frmRtfLicense = new Utility.frmRtfRead();
            frmRtfLicense.ShowDialog(this.FindForm());
        }

        private void lbAccountsFile_DoubleClick(object sender, EventArgs e)
        {
            // Nothing happens for an empty list; lists over 200 entries are refused with a
            // warning, and the confirmation defaults to No.
            if (!this.moPmgConfig.PPop3Accounts.PListEmpty)
            {
                if (this.moPmgConfig.PPop3Accounts.PList.Count <= 200)
                {
                    if (MessageBox.Show(this, "Put POP3 Accounts list back into PMailGat.INI file?", this.FindForm().Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
                    {
                        // The old path is saved before the property is cleared, because
                        // PPop3AccountsFileCommit needs it after the list has been written.
                        String OldFile = this.moPmgConfig.PPop3Accounts.PPop3AccountsFile;
                        this.moPmgConfig.PPop3Accounts.PPop3AccountsFile = String.Empty;
                        this.moPmgConfig.PPop3Accounts.M_Pop3AccountsToFile(this.moPmgConfig.PRecipients);
                        this.moPmgConfig.PPop3Accounts.PPop3AccountsFileCommit(OldFile);

                        this.lbAccountsFile.Visible = false;
                    }
                }
                else
                {
                    MessageBox.Show(this, "Too many POP3 Accounts (> 200). Ini file would grow too big.", this.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
        }

        private void lbRecipientsFile_DoubleClick(object sender, EventArgs e)
        {
            // Same flow as the accounts label: empty list ignored, over 200 refused, No as the
            // default answer.
            if (!this.moPmgConfig.PRecipients.PListEmpty)
            {
                if (this.moPmgConfig.PRecipients.PList.Count <= 200)
                {
                    if (MessageBox.Show(this, "Put Recipients list back into PMailGat.INI file?", this.FindForm().Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
                    {
                        // The old path is saved before the property is cleared, because
                        // PRecipientsFileCommit needs it after MToFile has run.
                        String OldFile = this.moPmgConfig.PRecipients.PRecipientsFile;
                        this.moPmgConfig.PRecipients.PRecipientsFile = String.Empty;
                        this.moPmgConfig.PRecipients.MToFile();
                        this.moPmgConfig.PRecipients.PRecipientsFileCommit(OldFile);

                        this.lbRecipientsFile.Visible = false;
                    }
                }
                else
                {
                    MessageBox.Show(this, "Too many Recipients (> 200). Ini file would grow too big.", this.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
        }

        private void cmdStartWizard_Click(object sender, EventArgs e)
        {
            // DialogResult.Retry tells the host that the wizard was requested rather than a normal
            // close.
            this.FindForm().DialogResult = DialogResult.Retry;
            this.FindForm().Close();
        }

        private void timerCloseForLangChange_Tick(object sender, EventArgs e)
        {
            // The timer is stopped first so the close runs on a single tick only.
            this.timerCloseForLangChange.Enabled = false;
            this.FindForm().Close();
        }
    }
}
