/*
 * A WinForms dialog for creating or editing one POP3 account. The constructor stores the shared
 * configuration and the account, and the Shown event runs DisplayProps, which fills the controls
 * from the account or from defaults and builds the recipients control. Nearly every input's change
 * event ends in SetDirtyState, which drives the Save and Cancel/Close buttons. Saving goes through
 * UpdatePop3Account: ValidatePop3AccountData checks the fields first, then the control values are
 * written back into the account and its recipients. FormClosing uses mfDirty and mfSaveClicked to
 * decide whether to offer a save or to stop the close.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Drawing;
using TalneFen;
using GenUtilC;
using System.ComponentModel;
using Lannetra.Config.Controls;

namespace Lannetra.Config
{
    /// <summary>
    /// Property dialog for one POP3 account. GetAltAcceleratorKey, SelectFile,
    /// PrepFilenameForProperty, MCancelCloseAnyway, MTrySaveBeforeClose and cmdCancel_Click are
    /// called here without being defined in this class, so they come from frmProp or a class above
    /// it.
    /// </summary>
    public class frmPropsPop3Account : frmProp
    {

        /* ****************************************************************************** *\
        ** property routing begin
        \* ****************************************************************************** */
        private const int DEFAULT_DeleteAfter = 7;
        /* ****************************************************************************** *\
        *! property routing end
        \* ****************************************************************************** */

        /* ****************************************************************************** *\
        ** incoming begin
        \* ****************************************************************************** */
        private const int INCOMING_MIN_SizeLimit_kb = 100;
        /// <summary>
        /// Lower and upper bounds in kB for the incoming size limit, so 100 to 1024000.
        /// ValidatePop3AccountData passes both to MCheckSizeLimits when the size-limit box is
        /// checked.
        /// </summary>
        private const int INCOMING_MAX_SizeLimit_kb = 1024000;
        /* ****************************************************************************** *\
        ** incoming end
        \* ****************************************************************************** */

        private oclPmgConfig moLannetraConfig; // not owned
        /// <summary>
        /// The account being edited. It is null for a new account until DisplayProps creates one,
        /// and UpdatePop3Account writes every saved value into it; PPop3Account exposes it to the
        /// caller.
        /// </summary>
        private oclPop3Account moPop3Account; // not owned

        /// <summary>
        /// Created in DisplayProps, not by the designer, because it needs the recipients filtered
        /// for this account; the Recipients tab and the save path both rely on it being set.
        /// </summary>
        private uctlRecipients muctlRecipients;
        
        /* ****************************************************************************** *\
        ** property routing begin
        \* ****************************************************************************** */

        private bool mfCheckWarnDomainAddrVal;
        /// <summary>
        /// Designer text of lbLeftOrgFileName, captured in the constructor before any file name
        /// replaces it, so it can be shown again when the file selection is cleared.
        /// </summary>
        private string mstrFileNoneSelected;
        /// <summary>
        /// Combined PDontDelete state of this account's recipients when the dialog loaded.
        /// UpdatePop3Account compares the current radio choice against it to decide whether to
        /// overwrite every recipient.
        /// </summary>
        private CheckState mDontDeleteBefore;

        /* ****************************************************************************** *\
        ** property routing end
        \* ****************************************************************************** */

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.Button cmdSave;
        private System.Windows.Forms.Button cmdTryMessageRouting;
        private System.Windows.Forms.Button cmdTryConnection;
        private System.Windows.Forms.Button cmdViewDeleteMessages;
        private System.Windows.Forms.Button cmdLeftCompanySelectFile;
        private System.Windows.Forms.Button cmdClearMessageIDs;
        private System.Windows.Forms.CheckBox chkDisable;
        private System.Windows.Forms.CheckBox chkAppendSmtpAddrFromRecips;
        private System.Windows.Forms.CheckBox chkDaysBeforeDeleteMsg;
        private System.Windows.Forms.CheckBox chkLeftCompanySendBounce;
        private System.Windows.Forms.CheckBox chkLeftCompanySendBounceAndDeliver;
        private System.Windows.Forms.CheckBox chkRetrieveMsgHeadersFirst;
        private System.Windows.Forms.CheckBox chkNotifySender4SizeLimit;
        private System.Windows.Forms.CheckBox chkSizeLimit;
        private System.Windows.Forms.CheckBox chkUnknownInDomainBounce;
        private System.Windows.Forms.CheckBox chkUnknownInDomainSendBounceAndDeliver;
        private System.Windows.Forms.ComboBox cmbSpecialHeader;
        private System.Windows.Forms.Label lbComment;
        private System.Windows.Forms.Label lbDays;
        private System.Windows.Forms.Label lbDontDelete;
        private System.Windows.Forms.Label lbLeftOrgFileName;
        private System.Windows.Forms.Label lbNotAllowed;
        private System.Windows.Forms.Label lbPassword;
        private System.Windows.Forms.Label lbPop3Account;
        private System.Windows.Forms.Label lbPort;
        private System.Windows.Forms.Label lbSizeLimitNotify;
        private System.Windows.Forms.Label lbSmtpAddress;
        private System.Windows.Forms.Label lbSwitchTab;
        private System.Windows.Forms.Label lbInThisHeader;
        private System.Windows.Forms.GroupBox groupNotifications;
        private System.Windows.Forms.GroupBox groupAddrValid;
        private System.Windows.Forms.GroupBox groupCleanup;
        private System.Windows.Forms.GroupBox groupRoutingCriteria;
        private System.Windows.Forms.GroupBox groupSizelimit;
        private System.Windows.Forms.NumericUpDown numericDeleteAfterDays;
        private System.Windows.Forms.RadioButton optSpecialHeaderAlso;
        private System.Windows.Forms.RadioButton optSpecialHeaderOnly;
        private System.Windows.Forms.RadioButton radioDelete;
        private System.Windows.Forms.RadioButton radioDeleteDont;
        private System.Windows.Forms.RadioButton radioDeleteMaybe;
        private System.Windows.Forms.TabControl tabControlProps;
        private System.Windows.Forms.TabPage tabPageGeneral;
        private System.Windows.Forms.TabPage tabPageMisc;
        private System.Windows.Forms.TabPage tabpageNotifications;
        private System.Windows.Forms.TabPage tabPageMsgRouting;
        private System.Windows.Forms.TabPage tabPageRecipients;
        private System.Windows.Forms.TextBox txtAddressValidation;
        private System.Windows.Forms.TextBox txtComment;
        private System.Windows.Forms.TextBox txtPop3Server;
        private System.Windows.Forms.TextBox txtPort;
        private System.Windows.Forms.TextBox txtUsername;
        private System.Windows.Forms.ToolTip toolTips;
        private uctlSizelimit uctlSizelimit;
        private uctlSSL uctlSslOption;
        private uctlPassword uctlPop3Password;
        private uctlDragButton uctlEditList;

        /// <summary>
        /// True once any input changed since loading or the last successful save. It enables Save,
        /// switches the close button label, and makes FormClosing and MCheckIfDirtyAndUpdate offer
        /// to save.
        /// </summary>
        private bool mfDirty;
        /* ****************************************************************************** *\
        !! routing end
        \* ****************************************************************************** */

        private bool mfSaveClicked;

        /// <summary>
        /// Raised from RecipientSettingsChanged, with a null sender, whenever the embedded
        /// recipients control reports a change.
        /// </summary>
        public event EventHandler RecipientsChanged;

        /// <summary>
        /// Takes the configuration and the account to edit, which may be null for a new account.
        /// Neither is owned by the form. Control values are not filled here: DisplayProps does that
        /// later from the Shown event.
        /// </summary>
        public frmPropsPop3Account(oclPmgConfig oLannetraConfig, oclPop3Account oPop3Account)
        {
            InitializeComponent();
            // Must read the label before anything sets a file name into it, or the "none selected"
            // text would be lost.
            mstrFileNoneSelected = lbLeftOrgFileName.Text;
            moLannetraConfig = oLannetraConfig;
            moPop3Account = oPop3Account;
            // Reading Handle forces the native text box to be created, so the digit-only
            // restriction can be applied now rather than after the form shows.
            GenUtilC.oclUtilC.TextboxRestrictToNumbers(txtPort.Handle);

            // Without the rules licence, the whole notifications group is disabled, and a
            // highlighted notice is brought in front of it.
            bool fLicenseOk = oLannetraConfig.PLicensePmg.P_AllowRules;
            groupNotifications.Enabled = fLicenseOk;
            if (!fLicenseOk)
            {
                lbSizeLimitNotify.Text += " " + PmgResources.Properties.Resources.GEN_NotActivatedByLicenseKey;
                lbNotAllowed.BringToFront();
                lbNotAllowed.Visible = true;
                lbNotAllowed.BackColor = frmConfigMain.COLOR_Alert;
            }

            AutoCompleteStringCollection acsc4HostName = new AutoCompleteStringCollection();
            // Offers every configured account's server name as a suggestion while typing. Repeated
            // server names are added as they are, one entry per account.
            foreach (oclPop3Account oPop3 in moLannetraConfig.PPop3Accounts.PList)
            {
                acsc4HostName.Add(oPop3.PPop3Server);
            }
            txtPop3Server.AutoCompleteCustomSource = acsc4HostName;
            txtPop3Server.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;

            // static texts
            GetAltAcceleratorKey(tabControlProps);
            lbSwitchTab.Text = PmgResources.Properties.Resources.GEN_SwitchTab;
            cmdCancel.Text = PmgResources.Properties.Resources.GEN_Close;
            cmdSave.Text = PmgResources.Properties.Resources.GEN_Save;
            cmdTryConnection.Text = PmgResources.Properties.Resources.GEN_TryConnection;
            lbPop3Account.Text = PmgResources.Properties.Resources.GEN_Username;
            lbPassword.Text = PmgResources.Properties.Resources.GEN_Password;

            uctlEditList.PstrButtonText = PmgResources.Properties.Resources.GEN_ListEdit;
            uctlEditList.PstrToolTip = PmgResources.Properties.Resources.GEN_ListEditTooltip;

            // The checkbox's designer text is a format pattern; {0} receives the label of the
            // left-organisation list from the rules configuration.
            chkLeftCompanySendBounce.Text = string.Format(chkLeftCompanySendBounce.Text, moLannetraConfig.PRules.P_LabelLeftOrgList);
        }


        /// <summary>
        /// Returns the edited account. After DisplayProps has run for a new account, this is the
        /// object created there, not null.
        /// </summary>
        public oclPop3Account PPop3Account
        {
            get { return moPop3Account; }
        }

        // **********************************************************************************
        #region Startup
        // **********************************************************************************

        private void DisplayProps()
        {
            // Loading the controls fires their change events and marks the form dirty, so the
            // final SetDirtyState puts back this value. It starts false and turns true only when
            // an SSL setting had to be downgraded for licence reasons, so that the user is pushed
            // to save the corrected values.
            bool fRedisplayDirtyState = false;

            if (moPop3Account == null)
            {
                // A new account gets an object right away, so the recipients lookup and the
                // oclPop3Accounts wrapper below have an account to refer to.
                moPop3Account = new oclPop3Account();
                moPop3Account.PPop3Server = PmgResources.Properties.Resources.LABEL_NewAccount;
                txtPort.Text = 110.ToString();
                uctlSslOption.PSelectedOption = RenroLin.oclVBSmtpClient.SSLOption.NoSSL;
                // Recipients of this account only; for a freshly created account this is whatever
                // the configuration links to the new object.
                oclRecipients oRecipients = new oclRecipients(moLannetraConfig.PRecipients.PlistRecipients4Pop3Account(moPop3Account));
                oclPop3Accounts oPop3Accounts = new oclPop3Accounts(moPop3Account);
                muctlRecipients = new uctlRecipients(moLannetraConfig, oRecipients, oPop3Accounts, true, false);

                /* ****************************************************************************** *\
                ** property routing begin
                \* ****************************************************************************** */
                radioDelete.Checked = true;
                /* ****************************************************************************** *\
                !! property routing end
                \* ****************************************************************************** */

                /* ****************************************************************************** *\
                ** incoming begin
                \* ****************************************************************************** */
                chkSizeLimit.Checked = false;
                // Prefills the limit with the value last saved for any account; UpdatePop3Account
                // records that value whenever a limit is saved.
                uctlSizelimit.PValue = moLannetraConfig.PConfig.PintLastIncomingSizeLimit_kB;
                chkNotifySender4SizeLimit.Checked = false;
                chkDaysBeforeDeleteMsg.Checked = false;
                numericDeleteAfterDays.Value = DEFAULT_DeleteAfter;
                // Across this form the label's Tag holds the full path to the list file and its
                // Text holds what is displayed; an empty Tag means no file is chosen.
                lbLeftOrgFileName.Tag = string.Empty; // mfotoufpath
                uctlEditList.PstrPathToFileToEdit = string.Empty; // mfotoufpath
                FillEnvelopeToList(PmgResources.Properties.Resources.LABEL_NONE);
                p_EnvelopeHeaderExclusive = true;
                // New accounts start armed, so the first save with a keyword header set can offer
                // a domain entry for address validation.
                mfCheckWarnDomainAddrVal = true;

                /* ****************************************************************************** *\
                *! incoming end
                \* ****************************************************************************** */

                /* ****************************************************************************** *\
                ** freetx begin
                \* ****************************************************************************** */
                chkRetrieveMsgHeadersFirst.Checked = true;
                /* ****************************************************************************** *\
                *! freetx end
                \* ****************************************************************************** */
            }
            else
            {
                txtPop3Server.Text = moPop3Account.PPop3Server;
                // An SSL setting that the licence does not allow is refused: the user is warned,
                // and the controls fall back to no SSL on port 110 instead of the stored values.
                if (!moLannetraConfig.PLicensePmg.P_AllowSSL && (moPop3Account.PSslOption != RenroLin.oclVBSmtpClient.SSLOption.NoSSL))
                {
                    MessageBox.Show(this,
                        PmgResources.Properties.Resources.POP3ACCNT_SslNotAllowed, Text,
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    uctlSslOption.PSelectedOption = RenroLin.oclVBSmtpClient.SSLOption.NoSSL;
                    txtPort.Text = 110.ToString();
                    fRedisplayDirtyState = true;
                }
                else
                {
                    txtPort.Text = moPop3Account.PintPop3Port.ToString();
                    uctlSslOption.PSelectedOption = moPop3Account.PSslOption;
                }
                txtUsername.Text = moPop3Account.PPop3UserName;
                // The stored password is shown masked, and the reveal button is disabled;
                // uctlPop3Password_Text_Changed enables it only once the field has been emptied.
                uctlPop3Password.txtPassword.Text = moPop3Account.PPop3Password;
                uctlPop3Password.cmdShow.Enabled = false;

                oclRecipients oRecipients = new oclRecipients(moLannetraConfig.PRecipients.PlistRecipients4Pop3Account(moPop3Account));
                oclPop3Accounts oPop3Accounts = new oclPop3Accounts(moPop3Account);
                // Aggregates the recipients' PDontDelete flags into one state and selects the
                // matching radio button: Unchecked for Delete, Checked for Don't delete, and
                // Indeterminate for the mixed option.
                mDontDeleteBefore = DontDelete(oRecipients);  
                switch (mDontDeleteBefore)
                {
                    case CheckState.Unchecked:
                        radioDelete.Checked = true;
                        break;
                    case CheckState.Checked:
                        radioDeleteDont.Checked = true;
                        break;
                    default:
                        radioDeleteMaybe.Checked = true;
                        break;
                }
                // The last argument tells the recipients control that every recipient of this
                // account currently has PDontDelete set.
                muctlRecipients = new uctlRecipients(moLannetraConfig, oRecipients, oPop3Accounts, true, mDontDeleteBefore == CheckState.Checked);
                // A stored limit of zero or less means no limit; the box is unchecked and the
                // value control shows 0.
                chkSizeLimit.Checked = moPop3Account.PintIncomingSizeLimit_kB > 0;
                if (moPop3Account.PintIncomingSizeLimit_kB > 0)
                {
                    uctlSizelimit.PValue = moPop3Account.PintIncomingSizeLimit_kB;
                }
                else
                {
                    uctlSizelimit.PValue = 0;
                }
                chkNotifySender4SizeLimit.Checked = moPop3Account.PfTooBigSendBounceMsg;
                // A positive day count turns on automatic deletion with that count; otherwise the
                // box is cleared and the spinner falls back to 7 days.
                if (moPop3Account.PintDaysBeforeDeleteMsg > 0)
                {
                    chkDaysBeforeDeleteMsg.Checked = true;
                    numericDeleteAfterDays.Value = moPop3Account.PintDaysBeforeDeleteMsg;
                }
                else
                {
                    chkDaysBeforeDeleteMsg.Checked = false;
                    numericDeleteAfterDays.Value = DEFAULT_DeleteAfter;
                }

                txtAddressValidation.Text = moPop3Account.PstrAddress;
                chkAppendSmtpAddrFromRecips.Checked = moPop3Account.PfAppendLocalSmtpToAddrValid;

                // Header name and occurrence are combined into one string, which
                // FillEnvelopeToList selects or appends. Filling the combo raises its change
                // events, and those set mfCheckWarnDomainAddrVal to true.
                FillEnvelopeToList(oclEnvelopeHeader.MakeRoutingInfoHeaderWithOccurr(moPop3Account.PstrEnvelopeInfoHeader, moPop3Account.PintEnvelopeInfoHeaderOccurr));
                p_EnvelopeHeaderExclusive = moPop3Account.PfEnvelopeHeaderExclusive;
                // This must stay after the combo is filled: it clears the flag that filling just
                // set, so loading an existing account does not count as a header change.
                mfCheckWarnDomainAddrVal = false;
                chkUnknownInDomainBounce.Checked = moPop3Account.PfUnknownInDomainSendBounceMsg;
                // The stored flags mean "bounce only", while the checkboxes mean "bounce and
                // deliver", so both values are inverted here and inverted back in
                // UpdatePop3Account.
                chkUnknownInDomainSendBounceAndDeliver.Checked = !moPop3Account.PfUnknownInDomainSendBounceMsgOnly;
                chkLeftCompanySendBounce.Checked = moPop3Account.PfLeftCompanyBounce;
                chkLeftCompanySendBounceAndDeliver.Checked = !moPop3Account.PfLeftCompanyBounceOnly;


                if (string.IsNullOrEmpty(moPop3Account.PstrLeftCompanyListFile))
                {
                    uctlEditList.PstrPathToFileToEdit = string.Empty; // mfotoufpath
                }
                else
                {
                    FillLeftCompanyFileName(moPop3Account.PstrLeftCompanyListFile);
                    // Warns at once if the stored list file is missing; the result is ignored at
                    // load, but ValidatePop3AccountData repeats the check and blocks saving.
                    LeftCompanyCheckFileRef();
                }

                chkRetrieveMsgHeadersFirst.Checked = moPop3Account.PfTopSupported;
                txtComment.Text = moPop3Account.PstrComment;
                chkDisable.Checked = moPop3Account.PfDisable;
                // Initial check of the account: it runs only if the account has not had its
                // initial unroutable check yet.
                M_Check4UnroutableDest(this, moPop3Account, moLannetraConfig.PRecipients, true, false);
            }

            // Both branches end here, so the recipients control fills the Recipients tab whether
            // the account is new or existing.
            tabPageRecipients.Controls.Add(muctlRecipients);
            muctlRecipients.Dock = DockStyle.Fill;
            tabPageRecipients.AutoScrollMinSize = new Size();
            // Subscribing after the control has been created and filled means changes made during
            // its construction do not reach RecipientSettingsChanged.
            muctlRecipients.SettingsChanged += new EventHandler(RecipientSettingsChanged); // after call of ctor! (muctlRecipients may callet the event ?)

            cmdClearMessageIDs.Enabled = moPop3Account != null;

            // %%%()%% let name selected
            txtPop3Server.SelectionLength = 0;
            txtPop3Server.SelectionStart = 0;
            // SSL selection stays locked without the SSL licence, which matches the downgrade done
            // above.
            uctlSslOption.Enabled = moLannetraConfig.PLicensePmg.P_AllowSSL;

            chkLeftCompanySendBounce.Enabled = moLannetraConfig.PLicensePmg.P_AllowRules;
            // The &= keeps any disabling already done by chkLeftCompanySendBounce_CheckedChanged
            // when bouncing is off, and adds the licence condition on top.
            chkLeftCompanySendBounceAndDeliver.Enabled &= moLannetraConfig.PLicensePmg.P_AllowRules;
            // Clears the dirty state raised while the controls were being filled, unless a forced
            // SSL downgrade requires a save.
            SetDirtyState(fRedisplayDirtyState);
        }

        /* ****************************************************************************** *\
        ** property routing begin
        \* ****************************************************************************** */
        private void FillEnvelopeToList(string strAddThis)
        {
            // Rebuilds the header list each time: the "none" label comes first, followed by seven
            // known envelope header names. strAddThis is matched against them ignoring case, so
            // "x-rcpt-to" selects "X-RCPT-TO". A value not in the list is appended and selected;
            // for example "X-Custom" becomes item index 8. An empty value leaves no item selected.
            cmbSpecialHeader.Items.Clear();
            cmbSpecialHeader.Items.Add(PmgResources.Properties.Resources.LABEL_NONE);
            cmbSpecialHeader.Items.Add("Delivered-To");
            cmbSpecialHeader.Items.Add("Envelope-TO");
            cmbSpecialHeader.Items.Add("Original-Recipient");
            cmbSpecialHeader.Items.Add("Received");
            cmbSpecialHeader.Items.Add("X-Envelope-TO");
            cmbSpecialHeader.Items.Add("X-POP3-Rcpt");
            cmbSpecialHeader.Items.Add("X-RCPT-TO");
            if (string.IsNullOrEmpty(strAddThis))
            {
                cmbSpecialHeader.SelectedItem = null;
            }
            else
            {
                foreach (string strCur in cmbSpecialHeader.Items)
                {
                    if (string.Equals(strCur, strAddThis, StringComparison.InvariantCultureIgnoreCase))
                    {
                        cmbSpecialHeader.SelectedItem = strCur;
                        break;
                    }
                }
                if (cmbSpecialHeader.SelectedItem == null)
                {
                    cmbSpecialHeader.SelectedIndex = cmbSpecialHeader.Items.Add(strAddThis);
                }
            }
        }

        /// <summary>
        /// Checks the inputs in order: server, port, credentials, duplicate account, recipients,
        /// size limit, list file. The first failure shows a message, usually focuses the offending
        /// control, and returns false. Trimming writes back into the text boxes, so their change
        /// events fire and mark the form dirty.
        /// </summary>
        private bool ValidatePop3AccountData()
        {

            txtPop3Server.Text = txtPop3Server.Text.Trim();
            if (string.IsNullOrEmpty(txtPop3Server.Text))
            {
                MessageBox.Show(this, PmgResources.Properties.Resources.POP3ACCNT_NeedHostName, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                txtPop3Server.Focus();
                return false;
            }
            string strErr;
            // Host names may end with a dot; strErr receives the description shown to the user.
            if (!oclInetMail.ValidDnsName(txtPop3Server.Text, /*fAllowPointAtEnd*/true, out strErr))
            {
                MessageBox.Show(this, strErr, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                txtPop3Server.Focus();
                return false;
            }

            int nPop3Port;
            // Rejects text that is not a number and ports outside 1 to 65535. For example "0",
            // "70000" and "abc" all fail, while "995" passes.
            if (!int.TryParse(txtPort.Text, out nPop3Port) || (nPop3Port > 65535) || (nPop3Port < 1))
            {
                MessageBox.Show(this, PmgResources.Properties.Resources.POP3ACCNT_InvalidPort, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                txtPort.Focus();
                return false;
            }

            txtUsername.Text = txtUsername.Text.Trim();
            // Both a user name and a password are required; focus goes to the user name in either
            // case.
            if (string.IsNullOrEmpty(txtUsername.Text) || string.IsNullOrEmpty(uctlPop3Password.txtPassword.Text))
            {
                MessageBox.Show(this, PmgResources.Properties.Resources.POP3ACCNT_MissingCredentials, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                txtUsername.Focus();
                return false;
            }

            foreach (oclPop3Account oAccnt in moLannetraConfig.PPop3Accounts.PList)
            {
                // Account identity is the key built from server and user name, compared ignoring
                // case. The reference check skips the account being edited, so re-saving it is not
                // flagged as a duplicate.
                if ((oAccnt != moPop3Account) && string.Equals(oclPop3Account.MMakeKey(txtPop3Server.Text, txtUsername.Text), oAccnt.PstrKey, StringComparison.InvariantCultureIgnoreCase))
                {
                    MessageBox.Show(this, PmgResources.Properties.Resources.POP3ACCNT_Duplicate, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
            }

            // With no recipients the user is asked a question: Yes aborts the save and opens the
            // Recipients tab, while No saves anyway.
            if ((muctlRecipients.PRecipientCount == 0)
                && (DialogResult.Yes == MessageBox.Show(this, PmgResources.Properties.Resources.POP3ACCNT_NoRecipients, this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)))
            {
                tabControlProps.SelectedTab = tabPageRecipients;
                return false;
            }

            if (chkSizeLimit.Checked)
            {
                if (uctlSizelimit.PIsValid)
                {
                    // The value must parse and lie within 100 to 1024000 kB; the third argument is
                    // passed through as given.
                    if (!uctlSizelimit.MCheckSizeLimits(INCOMING_MIN_SizeLimit_kb, INCOMING_MAX_SizeLimit_kb, 1024, out strErr))
                    {
                        uctlSizelimit.Focus();
                        MessageBox.Show(this, strErr, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return false;
                    }
                }
                else
                {
                    MessageBox.Show(this, PmgResources.Properties.Resources.UCTLSIZELIMIT_InvalidOrMissing, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
            }

            // Only enforced while left-organisation bouncing is checked; see
            // LeftCompanyCheckFileRef.
            if (!LeftCompanyCheckFileRef())
            {
                return false;
            }

            // Drops trailing colons from a header typed with one, such as "X-RCPT-TO:" becoming
            // "X-RCPT-TO" or "Received::" becoming "Received". When this changes the text,
            // cmbSpecialHeader_TextChanged runs and re-arms the domain warning.
            cmbSpecialHeader.Text = cmbSpecialHeader.Text.TrimEnd(new char[] { ':' });

            return true;
        }
        #endregion


        /// <summary>
        /// The one place that sets mfDirty. Save is enabled only while dirty, and the close button
        /// reads Cancel while there are unsaved changes and Close otherwise.
        /// </summary>
        private void SetDirtyState(bool fDirty)
        {
            mfDirty = fDirty;
            cmdSave.Enabled = fDirty;
            cmdCancel.Text = fDirty ? PmgResources.Properties.Resources.GEN_Cancel : PmgResources.Properties.Resources.GEN_Close;
        }

        /// <summary>
        /// Any change in the recipients control counts as an edit of this form, and is passed on to
        /// subscribers of RecipientsChanged.
        /// </summary>
        private void RecipientSettingsChanged(object sender, EventArgs e)
        {
            SetDirtyState(true);
            if (RecipientsChanged != null)
            {
                RecipientsChanged.Invoke(null, new EventArgs());
            }
        }


        // **********************************************************************************

        private bool UpdatePop3Account(bool fCloseForm)
        {

            // Validates first and changes nothing if validation fails. On success it copies every
            // control value into the account, updates the recipients and their delete flags, runs
            // the unroutable check, and, when fCloseForm is set, closes the dialog with OK.
            // Returns whether the save went through.
            if (!ValidatePop3AccountData())
            {
                return false;
            }

            if (moPop3Account == null)
            {
                moPop3Account = new oclPop3Account();
            }

            // Commas are removed from the host name, so "mail,host" is stored as "mailhost".
            moPop3Account.PPop3Server = txtPop3Server.Text.Replace(",", string.Empty);
            // Safe to parse here, because ValidatePop3AccountData has already accepted the port
            // text.
            moPop3Account.PintPop3Port = int.Parse(txtPort.Text);
            moPop3Account.PPop3UserName = txtUsername.Text;
            moPop3Account.PPop3Password = uctlPop3Password.txtPassword.Text;
            moPop3Account.PSslOption = uctlSslOption.PSelectedOption;

            /* ****************************************************************************** *\
            ** incoming begin
            \* ****************************************************************************** */
            if (chkSizeLimit.Checked)
            {
                moPop3Account.PintIncomingSizeLimit_kB = uctlSizelimit.PValue;
                // Remembers the limit in the shared configuration; DisplayProps uses it as the
                // starting value for the next new account.
                moLannetraConfig.PConfig.PintLastIncomingSizeLimit_kB = moPop3Account.PintIncomingSizeLimit_kB;
                // Bouncing oversized messages is stored only when the rules licence allows it,
                // whatever the checkbox shows.
                moPop3Account.PfTooBigSendBounceMsg = chkNotifySender4SizeLimit.Checked && moLannetraConfig.PLicensePmg.P_AllowRules;
            }
            else
            {
                moPop3Account.PintIncomingSizeLimit_kB = 0;
                moPop3Account.PfTooBigSendBounceMsg = false;
            }
            if (chkDaysBeforeDeleteMsg.Checked)
            {
                moPop3Account.PintDaysBeforeDeleteMsg = (int)numericDeleteAfterDays.Value;
            }
            else
            {
                moPop3Account.PintDaysBeforeDeleteMsg = 0;
            }
            moPop3Account.PfAppendLocalSmtpToAddrValid = chkAppendSmtpAddrFromRecips.Checked;

            moPop3Account.PfUseHumanPartForRouting = false;
            moPop3Account.PfUseMsgSubjectForRouting = false;
            // The "none" label is stored as an empty header name; any other combo text is passed
            // on as the routing header.
            moPop3Account.MGetRoutingInfoHeaderWithOccur(string.Equals(cmbSpecialHeader.Text, PmgResources.Properties.Resources.LABEL_NONE, StringComparison.InvariantCultureIgnoreCase) ? string.Empty : cmbSpecialHeader.Text);

            moPop3Account.PfEnvelopeHeaderExclusive = p_EnvelopeHeaderExclusive;

            moPop3Account.MGetEnvelopeHeaderMask(moLannetraConfig.PConfig);
            // The proposal is offered at most once per arming: the flag is cleared before asking,
            // and only a header edit or a new account sets it again. RecommendedAddrValid may
            // rewrite txtAddressValidation, which is why the address field is read only after
            // this.
            if (!string.IsNullOrEmpty(moPop3Account.PstrEnvelopeInfoHeader) && moPop3Account.PfEnvelopeHeaderKW && mfCheckWarnDomainAddrVal)
            {
                mfCheckWarnDomainAddrVal = false;
                RecommendedAddrValid(txtAddressValidation.Text);
            }

            // afterwards!
            // Commas become semicolons so both separators are accepted. Non-printing characters
            // are then dropped, and RemovePattern tidies the semicolons.
            moPop3Account.PstrAddress = txtAddressValidation.Text.Replace(',', ';');
            // Non-printing characters are removed after the comma conversion, and before the
            // semicolon clean-up.
            moPop3Account.PstrAddress = GenUtilC.oclUtilC.ReplaceNonPrinting(moPop3Account.PstrAddress, string.Empty);
            moPop3Account.PstrAddress = GenUtilC.oclUtilC.RemovePattern(moPop3Account.PstrAddress, ';', true, true, true);

            moPop3Account.PfUnknownInDomainSendBounceMsg = chkUnknownInDomainBounce.Checked;
            moPop3Account.PfUnknownInDomainSendBounceMsgOnly = !chkUnknownInDomainSendBounceAndDeliver.Checked;

            moPop3Account.PfLeftCompanyBounce = chkLeftCompanySendBounce.Checked;
            moPop3Account.PfLeftCompanyBounceOnly = !chkLeftCompanySendBounceAndDeliver.Checked;

            if (chkLeftCompanySendBounce.Checked)
            {
                // The stored name comes from the full path in the label's Tag. When it differs
                // from the label text, as after picking a new file, the file stamp is reset to
                // DateTime.MinValue; an unchanged file keeps its stamp.
                moPop3Account.PstrLeftCompanyListFile = PrepFilenameForProperty(lbLeftOrgFileName.Tag as string);
                if (!string.IsNullOrEmpty(lbLeftOrgFileName.Tag as string)
                    && !string.Equals(moPop3Account.PstrLeftCompanyListFile, lbLeftOrgFileName.Text, StringComparison.InvariantCultureIgnoreCase))
                {
                    moPop3Account.PdatLeftCompanyListFileStamp = DateTime.MinValue;
                }
            }
            else
            {
                // With bouncing off, both the file reference and its stamp are cleared.
                moPop3Account.PstrLeftCompanyListFile = string.Empty;
                moPop3Account.PdatLeftCompanyListFileStamp = DateTime.MinValue;
            }

            /* ****************************************************************************** *\
            !! incoming end
            \* ****************************************************************************** */

            /* ****************************************************************************** *\
            ** freetx begin
            \* ****************************************************************************** */
            moPop3Account.PstrComment = txtComment.Text;
            moPop3Account.PfTopSupported = chkRetrieveMsgHeadersFirst.Checked;
            moPop3Account.PfDisable = chkDisable.Checked;
            /* ****************************************************************************** *\
            !! freetx end
            \* ****************************************************************************** */

            muctlRecipients.MUpdateRecipients();

            // Recipient flags are rewritten only when the radio choice changed since loading and
            // is not the mixed option. For example, a mixed state changed to Delete sets
            // PDontDelete to false on every recipient of this account, while leaving the mixed
            // option keeps each recipient's own flag.
            if ((mDontDeleteBefore != DontDeleteCurrent()) && (DontDeleteCurrent() != CheckState.Indeterminate))
            {
                foreach (oclRecipient oRec in new oclRecipients(moLannetraConfig.PRecipients.PlistRecipients4Pop3Account(moPop3Account)).PList)
                {
                    oRec.PDontDelete = (DontDeleteCurrent() == CheckState.Checked);
                }
            }

            // A non-forced check after the save: the warning appears only if it has not been given
            // for this account before.
            M_Check4UnroutableDest(this, moPop3Account, moLannetraConfig.PRecipients, false, false);

            if (fCloseForm)
            {
                mfSaveClicked = true; DialogResult = DialogResult.OK;     // under Mono this closes the modal form at once, so FormClosing must see the save
            }

            return true;
        }



        #region private methods
        /* ****************************************************************************** *\
        ** freetx end
        \* ****************************************************************************** */

        public static void M_Check4UnroutableDest(Form fOwn, oclPop3Account oPop3Account, oclRecipients oRecipients, bool fInitital, bool fAlwaysDoIt)
        {
            // Decides whether to check: an initial call checks only if the initial check has not
            // run yet, a forced call always checks, and any other call checks only if no warning
            // has been given. Checking marks the initial check as done. The warning, naming the
            // account and its related recipient count, appears when the rule flag is set and the
            // unroutable count is zero, and is then remembered on the account.
            if (oPop3Account == null) return;

            bool fCheck;
            if (fInitital)
            {
                fCheck = !oPop3Account.PfUnroutableCheckInitial;
            }
            else if (fAlwaysDoIt)
            {
                fCheck = true;
            }
            else
            {
                fCheck = !oPop3Account.PfUnroutableWarningGiven;
            }

            if (fCheck)
            {
                oPop3Account.PfUnroutableCheckInitial = true;

                int nCountUnroutableDest;
                bool fCheckRule;
                int nCountAll = oPop3Account.MGetNumberOfRelatedRecipients(oRecipients, out nCountUnroutableDest, out fCheckRule);
                if (fCheckRule && (nCountUnroutableDest == 0))
                {
                    MessageBox.Show(fOwn,
                        string.Format(PmgResources.Properties.Resources.POP3ACCNT_UnroutWarn, oPop3Account.PstrLabel, nCountAll),
                        PmgResources.Properties.Resources.PROGRAM_Title,
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    oPop3Account.PfUnroutableWarningGiven = true;
                }
            }
        }

        /// <summary>
        /// UpdatePop3Account(true) already sets mfSaveClicked and DialogResult; setting the flag
        /// again before Close keeps FormClosing from offering a second save.
        /// </summary>
        private void cmdSave_click(object sender, EventArgs e)
        {
            if (UpdatePop3Account(true))
            {
                mfSaveClicked = true;
                Close();
            }
        }

        /// <summary>
        /// Maps the three cleanup radio buttons to a CheckState: Delete gives Unchecked, Don't
        /// delete gives Checked, and anything else gives Indeterminate.
        /// </summary>
        private CheckState DontDeleteCurrent()
        {
            if (radioDelete.Checked) return CheckState.Unchecked;

            if (radioDeleteDont.Checked) return CheckState.Checked;

            return CheckState.Indeterminate;
        }

        /// <summary>
        /// True when the "only this header" option is selected in the routing criteria group.
        /// </summary>
        private bool p_EnvelopeHeaderExclusive
        {
            get
            {
                return optSpecialHeaderOnly.Checked;
            }
            set
            {
                // exclusive if explizit set to wrong (no other choice available)
                optSpecialHeaderOnly.Checked = true;
            }
        }

        private bool RecommendedAddrValid(string strAddValidParm)
        {
            bool fAlreadyContains = false;

            // Only semicolons separate entries here; UpdatePop3Account calls this before turning
            // commas into semicolons.
            string[] aryDomainParts = strAddValidParm.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string strDomPart in aryDomainParts)
            {
                string strDomPartTrimmed = strDomPart.Trim();
                if (strDomPartTrimmed.StartsWith("@") && (strDomPartTrimmed.Length >= 2))
                {
                    fAlreadyContains = true;
                    break;
                }
            }

            if (!fAlreadyContains)
            {
                string strMbInit = string.Empty;
                oclRecipients oRecObj = new oclRecipients(moLannetraConfig.PRecipients.PlistRecipients4Pop3Account(moPop3Account));
                if (oRecObj.PList.Count > 0)
                {
                    // this is not perfect, cause there could be a better one but one recipient should be suff.
                    strMbInit = oclInetMail.GetDomainSuffix(oRecObj.PList[0].PSmtpAddress);
                }

                string strDomain;
                MessageBoxButtons oMbb;
                MessageBoxIcon oMbi;
                MessageBoxDefaultButton oMbTdb;
                // Without a recipient domain the message is informational, shown with a
                // placeholder domain and an OK button only, so the Yes test below fails and
                // nothing is appended. With a domain, the user answers Yes or No, and No is the
                // default.
                if (string.IsNullOrEmpty(strMbInit))
                {
                    strDomain = "domain";
                    oMbb = MessageBoxButtons.OK;
                    oMbi = MessageBoxIcon.Information;
                    oMbTdb = MessageBoxDefaultButton.Button1;
                }
                else
                {
                    strDomain = strMbInit;
                    oMbb = MessageBoxButtons.YesNo;
                    oMbi = MessageBoxIcon.Question;
                    oMbTdb = MessageBoxDefaultButton.Button2;
                }

                string strMsg = string.Format(
                    PmgResources.Properties.Resources.POP3ACCNT_AddrValidProposal,
                    strDomain,
                    oMbi == MessageBoxIcon.Question ? PmgResources.Properties.Resources.POP3ACCNT_AddrValidProposalQu : string.Empty
                    );

                if (DialogResult.Yes == MessageBox.Show(strMsg, this.Text, oMbb, oMbi, oMbTdb))
                {
                    // Keeps the existing entries and appends the domain, with "; " in between when
                    // the field was not empty. For example "a@b" becomes "a@b; @corp".
                    txtAddressValidation.Text = strAddValidParm + (string.IsNullOrEmpty(strAddValidParm) ? string.Empty : "; ") + '@' + strDomain;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Wired to both the text and the selection change of the header combo, so any header edit
        /// re-arms the domain proposal and marks the form dirty.
        /// </summary>
        private void cmbSpecialHeader_TextChanged(object sender, EventArgs e)
        {
            mfCheckWarnDomainAddrVal = true;
            SetDirtyState(true);
        }

        private void cmdLeftCompanySelectFile_Click(object sender, EventArgs e)
        {
            string strFileName;
            // Acts only when SelectFile returns true; an empty name resets the label to the "none
            // selected" text, and otherwise the label shows the file name while the Tag and the
            // edit button get the full path.
            if (SelectFile(
                moLannetraConfig.PConfig
                , PmgResources.Properties.Resources.POP3ACCNT_LeftCompanySelect_Title
                , out strFileName
                ))
            {
                if (string.IsNullOrEmpty(strFileName))
                {
                    lbLeftOrgFileName.Text = mstrFileNoneSelected;
                    lbLeftOrgFileName.Tag = string.Empty; // mfotoufpath
                    uctlEditList.PstrPathToFileToEdit = string.Empty; // mfotoufpath
                }
                else
                {
                    lbLeftOrgFileName.Text = System.IO.Path.GetFileName(strFileName);
                    lbLeftOrgFileName.Tag = strFileName; // mfotoufpath
                    uctlEditList.PstrPathToFileToEdit = strFileName; // mfotoufpath
                }
            }
        }

        /// <summary>
        /// The deliver option, the file picker and the list editor are usable only while bouncing
        /// is on; when it is turned off, the editor's path is cleared but the chosen file stays in
        /// the label's Tag.
        /// </summary>
        private void chkLeftCompanySendBounce_CheckedChanged(object sender, EventArgs e)
        {
            chkLeftCompanySendBounceAndDeliver.Enabled = chkLeftCompanySendBounce.Checked;
            cmdLeftCompanySelectFile.Enabled = chkLeftCompanySendBounce.Checked;
            if (chkLeftCompanySendBounce.Checked)
            {
                uctlEditList.PstrPathToFileToEdit = lbLeftOrgFileName.Tag as string; // mfotoufpath
            }
            else
            {
                uctlEditList.PstrPathToFileToEdit = string.Empty; // mfotoufpath
            }
            SetDirtyState(true);
        }

        /// <summary>
        /// Turns the stored list file name into the label's display text and its full path. UNC
        /// paths are kept as they are. Other names are combined with the folder of the
        /// configuration ini file, so "left.txt" next to "C:\cfg\x.ini" becomes "C:\cfg\left.txt".
        /// Path.Combine returns a rooted second argument unchanged, so an absolute local path also
        /// passes through as stored.
        /// </summary>
        private void FillLeftCompanyFileName(string strFileNameFromPop3AccountProperty)
        {
            if (string.IsNullOrEmpty(strFileNameFromPop3AccountProperty))
            {
                lbLeftOrgFileName.Text = mstrFileNoneSelected;
                lbLeftOrgFileName.Tag = string.Empty; // mfotoufpath
                uctlEditList.PstrPathToFileToEdit = string.Empty; // mfotoufpath
            }
            else
            {
                lbLeftOrgFileName.Text = strFileNameFromPop3AccountProperty;

                // mfotoufpath begin
                if (oclUtilC.IsUncPath(strFileNameFromPop3AccountProperty))
                {
                    lbLeftOrgFileName.Tag = strFileNameFromPop3AccountProperty;
                }
                else
                {
                    lbLeftOrgFileName.Tag = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(moLannetraConfig.PConfig.ConfigIniFile), strFileNameFromPop3AccountProperty);
                }
                // mfotoufpath end
                uctlEditList.PstrPathToFileToEdit = lbLeftOrgFileName.Tag as string; // mfotoufpath
            }
        }

        // returns true if OK
        private bool LeftCompanyCheckFileRef()
        {
            // Runs only while bouncing to the left-organisation list is checked. It warns and
            // returns false when no file is chosen or the file at the full path does not exist.
            if (chkLeftCompanySendBounce.Checked)
            {
                if (string.IsNullOrEmpty(lbLeftOrgFileName.Tag as string)) // mfotoufpath
                {
                    MessageBox.Show(
                        string.Format(PmgResources.Properties.Resources.POP3ACCNT_MissingFileRef, PmgResources.Properties.Resources.LEFT_ORG_LIST, string.Empty),
                        PmgResources.Properties.Resources.POP3ACCNT_LeftCompanySelect_Title,
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }
                if (!File.Exists(lbLeftOrgFileName.Tag as string)) // mfotoufpath
                {
                    MessageBox.Show(
                        string.Format(PmgResources.Properties.Resources.POP3ACCNT_MissingFileRef, PmgResources.Properties.Resources.LEFT_ORG_LIST, PmgResources.Properties.Resources.POP3ACCNT_MissingFile),
                        PmgResources.Properties.Resources.POP3ACCNT_LeftCompanySelect_Title,
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Combines the recipients' PDontDelete flags: no recipients or all false gives Unchecked,
        /// all true gives Checked, and a mix gives Indeterminate. For example [true, false] gives
        /// Indeterminate, and [true, true] gives Checked.
        /// </summary>
        private CheckState DontDelete(oclRecipients oRecipients4Pop3Account)
        {
            if (oRecipients4Pop3Account.PList.Count == 0) return CheckState.Unchecked;

            bool fFoundNotChecked = false;
            bool fFoundChecked = false;
            foreach (oclRecipient oRecip in oRecipients4Pop3Account.PList)
            {
                fFoundChecked |= oRecip.PDontDelete;
                fFoundNotChecked |= !oRecip.PDontDelete;
            }
            if (fFoundNotChecked && fFoundChecked)
            {
                return CheckState.Indeterminate;
            }
            return fFoundChecked ? CheckState.Checked : CheckState.Unchecked;
        }

        /* ****************************************************************************** *\
        !! routing end
        \* ****************************************************************************** */

        // **********************************************************************************
        #endregion

        #region testconnection

        private void cmdTryConnection_Click(object sender, EventArgs e)
        {
            // Tests the connection with the values currently typed in the form, which may not be
            // saved yet, not with the stored account.
            Lannetra.Config.Utility.frmTryConnection oTryConnection = new Lannetra.Config.Utility.frmTryConnection(this);
            oTryConnection.MCheckPop3Connection(
                txtPop3Server.Text,
                uctlSslOption.PSelectedOption,
                int.Parse(txtPort.Text),
                txtUsername.Text,
                uctlPop3Password.txtPassword.Text,
                moLannetraConfig.POptions,
                false);
        }

        #endregion

        /// <summary>
        /// Common handler wired by the designer to most inputs' change events.
        /// </summary>
        private void SetDirtySate_call(object sender, EventArgs e)
        {
            SetDirtyState(true);
        }

        /// <summary>
        /// Lets the caller save pending edits without closing the form. It returns true when
        /// nothing was dirty or the save succeeded, and false when the user cancels the prompt or
        /// validation fails, so the caller should stop its own action on false.
        /// </summary>
        public bool MCheckIfDirtyAndUpdate(string strCaption)
        {
            if (mfDirty)
            {
                if (MessageBox.Show(this, PmgResources.Properties.Resources.POP3ACCNT_WillBeUpdated, strCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button2) == DialogResult.OK)
                {
                    if (UpdatePop3Account(false))
                    {
                        SetDirtyState(false);
                        return true;
                    }
                    // could not allow invalid data
                    return false;
                }
                // not ok - stay with form : operation canceled
                return false;
            }
            else
            {
                return true;
            }
        }
        private void frmPropsPop3Account_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            // When the inherited check reports true, this handler stops and does nothing further.
            if (MCancelCloseAnyway(mfDirty, Text, e)) return;

            // An open message-routing test window makes the user confirm the close; choosing
            // Cancel keeps this form open.
            if (PfrmMessageRouting != null)
            {
                if (MessageBox.Show(this, string.Format(PmgResources.Properties.Resources.POP3ACCNT_OpenTryMessageRouting, PfrmMessageRouting.Text), Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) == DialogResult.Cancel)
                {
                    e.Cancel = true;
                    return;
                }
            }

            // A save is offered only for unsaved edits, only when no save has already happened,
            // and only when the user is closing. Because of short-circuit evaluation,
            // UpdatePop3Account runs only if MTrySaveBeforeClose returned true, and a failed save
            // cancels the close.
            if (mfDirty
                && !mfSaveClicked
                && (e.CloseReason == CloseReason.UserClosing)
                && MTrySaveBeforeClose(Text, PmgResources.Properties.Resources.POP3ACCNT_Update, e)
                && !UpdatePop3Account(true))
            {
                // cancel close operation 
                e.Cancel = true;
            }
        }



        /* ****************************************************************************** *\
        ** freetx begin
        \* ****************************************************************************** */

        private void chkUnknownInDomainBounce_CheckedChanged(object sender, EventArgs e)
        {
            // "Bounce and deliver" is meaningful only with bouncing enabled, so its checkbox
            // follows the bounce checkbox.
            chkUnknownInDomainSendBounceAndDeliver.Enabled = chkUnknownInDomainBounce.Checked;
            SetDirtyState(true);
        }

        private void uctlSslOption_Change_Port(object sender, EventArgs e)
        {
            // Puts the port suggested by the SSL control into the port box. That change raises
            // txtPort_TextChanged, which passes the number back to the control as its current
            // port.
            txtPort.Text = (((e as uctlSSL.oclEventArgsPortChange).NewPort).ToString());
        }

        /// <summary>
        /// Only text that parses as a number is passed to the SSL control, but any edit of the port
        /// box marks the form dirty.
        /// </summary>
        private void txtPort_TextChanged(object sender, EventArgs e)
        {
            int nPortNr;
            if (int.TryParse(txtPort.Text, out nPortNr))
            {
                uctlSslOption.PCurrentPort = nPortNr;
            }
            SetDirtyState(true);
        }

        private void cmdViewDeleteMessages_Click(object sender, EventArgs e)
        {
            // A temporary account holding only the connection fields, so the viewer works on the
            // typed, possibly unsaved values and never changes the stored account.
            oclPop3Account oTmp = new oclPop3Account()
            {
                PPop3Server = txtPop3Server.Text,
                PSslOption = uctlSslOption.PSelectedOption,
                PintPop3Port = int.Parse(txtPort.Text),
                PPop3UserName = txtUsername.Text,
                PPop3Password = uctlPop3Password.txtPassword.Text,
            };

            frmPop3ViewDelete dlg = new frmPop3ViewDelete(oTmp, moLannetraConfig.PConfig);
            dlg.ShowDialog(this);
        }

        /// <summary>
        /// Uses the owner's icon, so the form must be shown with an owner. The controls are filled
        /// only at this point, after the form is visible.
        /// </summary>
        private void frmPropsPop3Account_Shown(object sender, EventArgs e)
        {
            Icon = Owner.Icon;
            DisplayProps();
        }

        /// <summary>
        /// Shared paint handler for the group boxes; it redraws each one with a black frame and
        /// title on the form's background colour.
        /// </summary>
        private void groupMessageProps_Paint(object sender, PaintEventArgs e)
        {
            GroupBox oGb = (GroupBox)sender;
            oclUtilC.DrawGroupBox(BackColor, oGb, e.Graphics, System.Drawing.Color.Black, System.Drawing.Color.Black);
        }

        private void tabControlProps_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Entering the Recipients tab with no account object forces a save first; if that save
            // fails, the General tab is selected again.
            if (tabControlProps.SelectedTab == tabPageRecipients)
            {
                if ((moPop3Account == null) && !UpdatePop3Account(false))
                {
                    tabControlProps.SelectedTab = tabPageGeneral;
                    return;
                }

                // New recipients get a do-not-delete suggestion unless the cleanup choice is
                // Delete. The recipients display is refreshed each time the tab is entered.
                muctlRecipients.PSuggestDontDelete = DontDeleteCurrent() != CheckState.Unchecked;
                muctlRecipients.M_DisplayConfig();
            }
        }

        private void chkSizeLimit_CheckedChanged(object sender, EventArgs e)
        {
            uctlSizelimit.Enabled = chkSizeLimit.Checked;
            lbSizeLimitNotify.Enabled = chkSizeLimit.Checked;
            // The notify-sender box needs both an active size limit and the rules licence.
            chkNotifySender4SizeLimit.Enabled = chkSizeLimit.Checked && moLannetraConfig.PLicensePmg.P_AllowRules;
            SetDirtyState(true);
        }

        private void cmdCancel_Click_1(object sender, EventArgs e)
        {
            // Delegates to the inherited cancel logic. The button also carries
            // DialogResult.Cancel, and it is the form's CancelButton, so Esc triggers it too.
            cmdCancel_Click(sender, e);
        }

        private void cmdClearMessageIDs_Click(object sender, EventArgs e)
        {
            if (moPop3Account == null) return;

            // The first list object, created with false, is used only to test whether this account
            // is already queued; in that case an information message is shown and nothing more
            // happens.
            oclIncMsgIDs.CToDelete oToDelete = new oclIncMsgIDs.CToDelete(moLannetraConfig.PConfig, moLannetraConfig.PPop3Accounts, false);
            if (oToDelete.IsInList(moPop3Account))
            {
                MessageBox.Show(this, PmgResources.Properties.Resources.POP3ACCNT_ClearMsgIDsNone, Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            if (MessageBox.Show(this, PmgResources.Properties.Resources.POP3ACCNT_ClearMsgIDsConfirm, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                == DialogResult.Yes)
            {
                // The second object, created with true, receives the account, and M_ToXML writes
                // the request; a failure is reported together with the returned message.
                oclIncMsgIDs.CToDelete oToDelete2 = new oclIncMsgIDs.CToDelete(moLannetraConfig.PConfig, moLannetraConfig.PPop3Accounts, true);
                oToDelete2.AddToList(moPop3Account);
                string strMsg;
                if (!oToDelete2.M_ToXML(out strMsg))
                {
                    MessageBox.Show(this, string.Format("Could not post request ({0}).", strMsg), Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        private void frmPropsPop3Account_KeyDown(object sender, KeyEventArgs e)
        {
            // KeyPreview is on, so the form sees keys before its controls; Alt plus the key stored
            // in the tab control's Tag moves focus to the tabs.
            if (e.Alt && (e.KeyCode == (Keys)tabControlProps.Tag))
            {
                tabControlProps.Focus();
                e.Handled = true;
            }
        }

        private void chkDaysBeforeDeleteMsg_CheckedChanged(object sender, EventArgs e)
        {
            // The day count and its label can be used only while automatic deletion is checked.
            numericDeleteAfterDays.Enabled = chkDaysBeforeDeleteMsg.Checked;
            lbDays.Enabled = numericDeleteAfterDays.Enabled;
            SetDirtyState(true);
        }

        /// <summary>
        /// The message-routing test window opened from this form, or null if none has been opened;
        /// FormClosing asks for confirmation while it is set.
        /// </summary>
        public Lannetra.Config.Utility.frmTryMessageRouting PfrmMessageRouting { get; set; }

        private void cmdTryMessageRouting_Click(object sender, EventArgs e)
        {
            // Opens a single non-modal test window owned by this form. Later clicks restore it if
            // minimised and focus it, and any exception raised while doing so is ignored.
            if (PfrmMessageRouting == null)
            {
                PfrmMessageRouting = new Lannetra.Config.Utility.frmTryMessageRouting(moLannetraConfig, moPop3Account);
                PfrmMessageRouting.Show(this);
            }
            else
            {
                try
                {
                    if (PfrmMessageRouting.WindowState == FormWindowState.Minimized)
                    {
                        PfrmMessageRouting.WindowState = FormWindowState.Normal;
                    }
                    PfrmMessageRouting.Focus();
                }
                catch (Exception) { }
            }
        }



        private void uctlPop3Password_Text_Changed(object sender, EventArgs e)
        {
            // The reveal button, disabled for a loaded stored password, becomes available once the
            // field is emptied, so only newly typed text can be shown.
            if (string.IsNullOrEmpty(uctlPop3Password.txtPassword.Text)) uctlPop3Password.cmdShow.Enabled = true;
            SetDirtyState(true);
        }

        private void numericDeleteAfterDays_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Typing in the spinner marks the form dirty right away; ValueChanged fires only when
            // the typed value is committed.
            SetDirtyState(true);
        }

        // **********************************************************************************
        #region Designer

        protected override void Dispose(bool disposing)
        {
            // Disposes the designer's component container, which holds the tooltips, before the
            // base form cleans up.
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout and event wiring. Most inputs feed SetDirtySate_call, so the values
        /// DisplayProps sets are seen as edits until it resets the dirty state. The day spinner's
        /// minimum is 1, the size-limit control starts at -1 and does not allow an empty value, and
        /// KeyPreview is on so the form's KeyDown sees keys first.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPropsPop3Account));
            this.toolTips = new System.Windows.Forms.ToolTip(this.components);
            this.cmdCancel = new System.Windows.Forms.Button();
            this.cmdSave = new System.Windows.Forms.Button();
            this.lbPort = new System.Windows.Forms.Label();
            this.tabControlProps = new System.Windows.Forms.TabControl();
            this.tabPageGeneral = new System.Windows.Forms.TabPage();
            this.groupSizelimit = new System.Windows.Forms.GroupBox();
            this.lbSizeLimitNotify = new System.Windows.Forms.Label();
            this.chkNotifySender4SizeLimit = new System.Windows.Forms.CheckBox();
            this.uctlSizelimit = new Lannetra.Config.uctlSizelimit();
            this.chkSizeLimit = new System.Windows.Forms.CheckBox();
            this.groupCleanup = new System.Windows.Forms.GroupBox();
            this.radioDeleteMaybe = new System.Windows.Forms.RadioButton();
            this.radioDeleteDont = new System.Windows.Forms.RadioButton();
            this.radioDelete = new System.Windows.Forms.RadioButton();
            this.lbDontDelete = new System.Windows.Forms.Label();
            this.lbDays = new System.Windows.Forms.Label();
            this.cmdClearMessageIDs = new System.Windows.Forms.Button();
            this.cmdViewDeleteMessages = new System.Windows.Forms.Button();
            this.numericDeleteAfterDays = new System.Windows.Forms.NumericUpDown();
            this.chkDaysBeforeDeleteMsg = new System.Windows.Forms.CheckBox();
            this.tabPageMsgRouting = new System.Windows.Forms.TabPage();
            this.cmdTryMessageRouting = new System.Windows.Forms.Button();
            this.groupRoutingCriteria = new System.Windows.Forms.GroupBox();
            this.cmbSpecialHeader = new System.Windows.Forms.ComboBox();
            this.lbInThisHeader = new System.Windows.Forms.Label();
            this.optSpecialHeaderAlso = new System.Windows.Forms.RadioButton();
            this.optSpecialHeaderOnly = new System.Windows.Forms.RadioButton();
            this.groupAddrValid = new System.Windows.Forms.GroupBox();
            this.txtAddressValidation = new System.Windows.Forms.TextBox();
            this.chkAppendSmtpAddrFromRecips = new System.Windows.Forms.CheckBox();
            this.tabpageNotifications = new System.Windows.Forms.TabPage();
            this.lbNotAllowed = new System.Windows.Forms.Label();
            this.groupNotifications = new System.Windows.Forms.GroupBox();
            this.uctlEditList = new Lannetra.Config.Controls.uctlDragButton();
            this.lbLeftOrgFileName = new System.Windows.Forms.Label();
            this.chkLeftCompanySendBounceAndDeliver = new System.Windows.Forms.CheckBox();
            this.cmdLeftCompanySelectFile = new System.Windows.Forms.Button();
            this.chkLeftCompanySendBounce = new System.Windows.Forms.CheckBox();
            this.chkUnknownInDomainSendBounceAndDeliver = new System.Windows.Forms.CheckBox();
            this.chkUnknownInDomainBounce = new System.Windows.Forms.CheckBox();
            this.tabPageRecipients = new System.Windows.Forms.TabPage();
            this.tabPageMisc = new System.Windows.Forms.TabPage();
            this.lbComment = new System.Windows.Forms.Label();
            this.chkRetrieveMsgHeadersFirst = new System.Windows.Forms.CheckBox();
            this.txtComment = new System.Windows.Forms.TextBox();
            this.chkDisable = new System.Windows.Forms.CheckBox();
            this.txtPort = new System.Windows.Forms.TextBox();
            this.lbSmtpAddress = new System.Windows.Forms.Label();
            this.txtUsername = new System.Windows.Forms.TextBox();
            this.uctlSslOption = new Lannetra.Config.uctlSSL();
            this.lbPop3Account = new System.Windows.Forms.Label();
            this.lbPassword = new System.Windows.Forms.Label();
            this.txtPop3Server = new System.Windows.Forms.TextBox();
            this.cmdTryConnection = new System.Windows.Forms.Button();
            this.uctlPop3Password = new Lannetra.Config.uctlPassword();
            this.lbSwitchTab = new System.Windows.Forms.Label();
            this.tabControlProps.SuspendLayout();
            this.tabPageGeneral.SuspendLayout();
            this.groupSizelimit.SuspendLayout();
            this.groupCleanup.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericDeleteAfterDays)).BeginInit();
            this.tabPageMsgRouting.SuspendLayout();
            this.groupRoutingCriteria.SuspendLayout();
            this.groupAddrValid.SuspendLayout();
            this.tabpageNotifications.SuspendLayout();
            this.groupNotifications.SuspendLayout();
            this.tabPageMisc.SuspendLayout();
            this.SuspendLayout();
            // 
            // cmdCancel
            // 
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.CausesValidation = false;
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click_1);
            // 
            // cmdSave
            // 
            resources.ApplyResources(this.cmdSave, "cmdSave");
            this.cmdSave.Name = "cmdSave";
            this.cmdSave.UseVisualStyleBackColor = true;
            this.cmdSave.Click += new System.EventHandler(this.cmdSave_click);
            // 
            // lbPort
            // 
            resources.ApplyResources(this.lbPort, "lbPort");
            this.lbPort.Name = "lbPort";
            // 
            // tabControlProps
            // 
            resources.ApplyResources(this.tabControlProps, "tabControlProps");
            this.tabControlProps.Controls.Add(this.tabPageGeneral);
            this.tabControlProps.Controls.Add(this.tabPageMsgRouting);
            this.tabControlProps.Controls.Add(this.tabpageNotifications);
            this.tabControlProps.Controls.Add(this.tabPageRecipients);
            this.tabControlProps.Controls.Add(this.tabPageMisc);
            this.tabControlProps.Name = "tabControlProps";
            this.tabControlProps.SelectedIndex = 0;
            this.tabControlProps.SelectedIndexChanged += new System.EventHandler(this.tabControlProps_SelectedIndexChanged);
            // 
            // tabPageGeneral
            // 
            resources.ApplyResources(this.tabPageGeneral, "tabPageGeneral");
            this.tabPageGeneral.Controls.Add(this.groupSizelimit);
            this.tabPageGeneral.Controls.Add(this.groupCleanup);
            this.tabPageGeneral.Name = "tabPageGeneral";
            this.tabPageGeneral.UseVisualStyleBackColor = true;
            // 
            // groupSizelimit
            // 
            resources.ApplyResources(this.groupSizelimit, "groupSizelimit");
            this.groupSizelimit.BackColor = System.Drawing.Color.Transparent;
            this.groupSizelimit.Controls.Add(this.lbSizeLimitNotify);
            this.groupSizelimit.Controls.Add(this.chkNotifySender4SizeLimit);
            this.groupSizelimit.Controls.Add(this.uctlSizelimit);
            this.groupSizelimit.Controls.Add(this.chkSizeLimit);
            this.groupSizelimit.Name = "groupSizelimit";
            this.groupSizelimit.TabStop = false;
            this.groupSizelimit.Paint += new System.Windows.Forms.PaintEventHandler(this.groupMessageProps_Paint);
            // 
            // lbSizeLimitNotify
            // 
            resources.ApplyResources(this.lbSizeLimitNotify, "lbSizeLimitNotify");
            this.lbSizeLimitNotify.Name = "lbSizeLimitNotify";
            // 
            // chkNotifySender4SizeLimit
            // 
            resources.ApplyResources(this.chkNotifySender4SizeLimit, "chkNotifySender4SizeLimit");
            this.chkNotifySender4SizeLimit.Name = "chkNotifySender4SizeLimit";
            this.chkNotifySender4SizeLimit.UseVisualStyleBackColor = true;
            this.chkNotifySender4SizeLimit.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // uctlSizelimit
            // 
            resources.ApplyResources(this.uctlSizelimit, "uctlSizelimit");
            this.uctlSizelimit.Name = "uctlSizelimit";
            this.uctlSizelimit.PAllowEmpty = false;
            this.uctlSizelimit.PUnit = "kB";
            this.uctlSizelimit.PValue = -1;
            this.uctlSizelimit.Value_Changed += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkSizeLimit
            // 
            resources.ApplyResources(this.chkSizeLimit, "chkSizeLimit");
            this.chkSizeLimit.Name = "chkSizeLimit";
            this.chkSizeLimit.UseVisualStyleBackColor = true;
            this.chkSizeLimit.CheckedChanged += new System.EventHandler(this.chkSizeLimit_CheckedChanged);
            // 
            // groupCleanup
            // 
            resources.ApplyResources(this.groupCleanup, "groupCleanup");
            this.groupCleanup.BackColor = System.Drawing.Color.Transparent;
            this.groupCleanup.Controls.Add(this.radioDeleteMaybe);
            this.groupCleanup.Controls.Add(this.radioDeleteDont);
            this.groupCleanup.Controls.Add(this.radioDelete);
            this.groupCleanup.Controls.Add(this.lbDontDelete);
            this.groupCleanup.Controls.Add(this.lbDays);
            this.groupCleanup.Controls.Add(this.cmdClearMessageIDs);
            this.groupCleanup.Controls.Add(this.cmdViewDeleteMessages);
            this.groupCleanup.Controls.Add(this.numericDeleteAfterDays);
            this.groupCleanup.Controls.Add(this.chkDaysBeforeDeleteMsg);
            this.groupCleanup.Name = "groupCleanup";
            this.groupCleanup.TabStop = false;
            this.groupCleanup.Paint += new System.Windows.Forms.PaintEventHandler(this.groupMessageProps_Paint);
            // 
            // radioDeleteMaybe
            // 
            resources.ApplyResources(this.radioDeleteMaybe, "radioDeleteMaybe");
            this.radioDeleteMaybe.Name = "radioDeleteMaybe";
            this.radioDeleteMaybe.TabStop = true;
            this.radioDeleteMaybe.UseVisualStyleBackColor = true;
            this.radioDeleteMaybe.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // radioDeleteDont
            // 
            resources.ApplyResources(this.radioDeleteDont, "radioDeleteDont");
            this.radioDeleteDont.Name = "radioDeleteDont";
            this.radioDeleteDont.TabStop = true;
            this.radioDeleteDont.UseVisualStyleBackColor = true;
            this.radioDeleteDont.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // radioDelete
            // 
            resources.ApplyResources(this.radioDelete, "radioDelete");
            this.radioDelete.Name = "radioDelete";
            this.radioDelete.TabStop = true;
            this.radioDelete.UseVisualStyleBackColor = true;
            this.radioDelete.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // lbDontDelete
            // 
            resources.ApplyResources(this.lbDontDelete, "lbDontDelete");
            this.lbDontDelete.Name = "lbDontDelete";
            // 
            // lbDays
            // 
            resources.ApplyResources(this.lbDays, "lbDays");
            this.lbDays.Name = "lbDays";
            // 
            // cmdClearMessageIDs
            // 
            resources.ApplyResources(this.cmdClearMessageIDs, "cmdClearMessageIDs");
            this.cmdClearMessageIDs.Name = "cmdClearMessageIDs";
            this.cmdClearMessageIDs.UseVisualStyleBackColor = true;
            this.cmdClearMessageIDs.Click += new System.EventHandler(this.cmdClearMessageIDs_Click);
            // 
            // cmdViewDeleteMessages
            // 
            resources.ApplyResources(this.cmdViewDeleteMessages, "cmdViewDeleteMessages");
            this.cmdViewDeleteMessages.Name = "cmdViewDeleteMessages";
            this.cmdViewDeleteMessages.UseVisualStyleBackColor = true;
            this.cmdViewDeleteMessages.Click += new System.EventHandler(this.cmdViewDeleteMessages_Click);
            // 
            // numericDeleteAfterDays
            // 
            resources.ApplyResources(this.numericDeleteAfterDays, "numericDeleteAfterDays");
            this.numericDeleteAfterDays.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numericDeleteAfterDays.Name = "numericDeleteAfterDays";
            this.numericDeleteAfterDays.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numericDeleteAfterDays.ValueChanged += new System.EventHandler(this.SetDirtySate_call);
            this.numericDeleteAfterDays.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.numericDeleteAfterDays_KeyPress);
            // 
            // chkDaysBeforeDeleteMsg
            // 
            resources.ApplyResources(this.chkDaysBeforeDeleteMsg, "chkDaysBeforeDeleteMsg");
            this.chkDaysBeforeDeleteMsg.Name = "chkDaysBeforeDeleteMsg";
            this.chkDaysBeforeDeleteMsg.UseVisualStyleBackColor = true;
            this.chkDaysBeforeDeleteMsg.CheckedChanged += new System.EventHandler(this.chkDaysBeforeDeleteMsg_CheckedChanged);
            // 
            // tabPageMsgRouting
            // 
            resources.ApplyResources(this.tabPageMsgRouting, "tabPageMsgRouting");
            this.tabPageMsgRouting.Controls.Add(this.cmdTryMessageRouting);
            this.tabPageMsgRouting.Controls.Add(this.groupRoutingCriteria);
            this.tabPageMsgRouting.Controls.Add(this.groupAddrValid);
            this.tabPageMsgRouting.Name = "tabPageMsgRouting";
            this.tabPageMsgRouting.UseVisualStyleBackColor = true;
            // 
            // cmdTryMessageRouting
            // 
            resources.ApplyResources(this.cmdTryMessageRouting, "cmdTryMessageRouting");
            this.cmdTryMessageRouting.Name = "cmdTryMessageRouting";
            this.cmdTryMessageRouting.UseVisualStyleBackColor = true;
            this.cmdTryMessageRouting.Click += new System.EventHandler(this.cmdTryMessageRouting_Click);
            // 
            // groupRoutingCriteria
            // 
            resources.ApplyResources(this.groupRoutingCriteria, "groupRoutingCriteria");
            this.groupRoutingCriteria.BackColor = System.Drawing.Color.Transparent;
            this.groupRoutingCriteria.Controls.Add(this.cmbSpecialHeader);
            this.groupRoutingCriteria.Controls.Add(this.lbInThisHeader);
            this.groupRoutingCriteria.Controls.Add(this.optSpecialHeaderAlso);
            this.groupRoutingCriteria.Controls.Add(this.optSpecialHeaderOnly);
            this.groupRoutingCriteria.Name = "groupRoutingCriteria";
            this.groupRoutingCriteria.TabStop = false;
            this.groupRoutingCriteria.Paint += new System.Windows.Forms.PaintEventHandler(this.groupMessageProps_Paint);
            // 
            // cmbSpecialHeader
            // 
            this.cmbSpecialHeader.FormattingEnabled = true;
            resources.ApplyResources(this.cmbSpecialHeader, "cmbSpecialHeader");
            this.cmbSpecialHeader.Name = "cmbSpecialHeader";
            this.cmbSpecialHeader.SelectedIndexChanged += new System.EventHandler(this.cmbSpecialHeader_TextChanged);
            this.cmbSpecialHeader.TextChanged += new System.EventHandler(this.cmbSpecialHeader_TextChanged);
            // 
            // lbInThisHeader
            // 
            resources.ApplyResources(this.lbInThisHeader, "lbInThisHeader");
            this.lbInThisHeader.Name = "lbInThisHeader";
            // 
            // optSpecialHeaderAlso
            // 
            resources.ApplyResources(this.optSpecialHeaderAlso, "optSpecialHeaderAlso");
            this.optSpecialHeaderAlso.Name = "optSpecialHeaderAlso";
            this.optSpecialHeaderAlso.TabStop = true;
            this.optSpecialHeaderAlso.UseVisualStyleBackColor = true;
            this.optSpecialHeaderAlso.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // optSpecialHeaderOnly
            // 
            resources.ApplyResources(this.optSpecialHeaderOnly, "optSpecialHeaderOnly");
            this.optSpecialHeaderOnly.Name = "optSpecialHeaderOnly";
            this.optSpecialHeaderOnly.TabStop = true;
            this.optSpecialHeaderOnly.UseVisualStyleBackColor = true;
            this.optSpecialHeaderOnly.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // groupAddrValid
            // 
            resources.ApplyResources(this.groupAddrValid, "groupAddrValid");
            this.groupAddrValid.BackColor = System.Drawing.Color.Transparent;
            this.groupAddrValid.Controls.Add(this.txtAddressValidation);
            this.groupAddrValid.Controls.Add(this.chkAppendSmtpAddrFromRecips);
            this.groupAddrValid.Name = "groupAddrValid";
            this.groupAddrValid.TabStop = false;
            this.groupAddrValid.Paint += new System.Windows.Forms.PaintEventHandler(this.groupMessageProps_Paint);
            // 
            // txtAddressValidation
            // 
            resources.ApplyResources(this.txtAddressValidation, "txtAddressValidation");
            this.txtAddressValidation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtAddressValidation.Name = "txtAddressValidation";
            this.txtAddressValidation.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkAppendSmtpAddrFromRecips
            // 
            resources.ApplyResources(this.chkAppendSmtpAddrFromRecips, "chkAppendSmtpAddrFromRecips");
            this.chkAppendSmtpAddrFromRecips.Checked = true;
            this.chkAppendSmtpAddrFromRecips.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkAppendSmtpAddrFromRecips.Name = "chkAppendSmtpAddrFromRecips";
            this.chkAppendSmtpAddrFromRecips.UseVisualStyleBackColor = true;
            this.chkAppendSmtpAddrFromRecips.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // tabpageNotifications
            // 
            this.tabpageNotifications.Controls.Add(this.lbNotAllowed);
            this.tabpageNotifications.Controls.Add(this.groupNotifications);
            resources.ApplyResources(this.tabpageNotifications, "tabpageNotifications");
            this.tabpageNotifications.Name = "tabpageNotifications";
            this.tabpageNotifications.UseVisualStyleBackColor = true;
            // 
            // lbNotAllowed
            // 
            resources.ApplyResources(this.lbNotAllowed, "lbNotAllowed");
            this.lbNotAllowed.BackColor = System.Drawing.Color.Khaki;
            this.lbNotAllowed.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbNotAllowed.Name = "lbNotAllowed";
            // 
            // groupNotifications
            // 
            resources.ApplyResources(this.groupNotifications, "groupNotifications");
            this.groupNotifications.BackColor = System.Drawing.Color.Transparent;
            this.groupNotifications.Controls.Add(this.uctlEditList);
            this.groupNotifications.Controls.Add(this.lbLeftOrgFileName);
            this.groupNotifications.Controls.Add(this.chkLeftCompanySendBounceAndDeliver);
            this.groupNotifications.Controls.Add(this.cmdLeftCompanySelectFile);
            this.groupNotifications.Controls.Add(this.chkLeftCompanySendBounce);
            this.groupNotifications.Controls.Add(this.chkUnknownInDomainSendBounceAndDeliver);
            this.groupNotifications.Controls.Add(this.chkUnknownInDomainBounce);
            this.groupNotifications.Name = "groupNotifications";
            this.groupNotifications.TabStop = false;
            this.groupNotifications.Paint += new System.Windows.Forms.PaintEventHandler(this.groupMessageProps_Paint);
            // 
            // uctlEditList
            // 
            resources.ApplyResources(this.uctlEditList, "uctlEditList");
            this.uctlEditList.Name = "uctlEditList";
            this.uctlEditList.PfAlwaysUseTxtAssociation = false;
            this.uctlEditList.PstrPathToFileToEdit = null;
            this.uctlEditList.PstrToolTip = "Click, or drag the button to a text editor window.";
            // 
            // lbLeftOrgFileName
            // 
            resources.ApplyResources(this.lbLeftOrgFileName, "lbLeftOrgFileName");
            this.lbLeftOrgFileName.AutoEllipsis = true;
            this.lbLeftOrgFileName.Name = "lbLeftOrgFileName";
            // 
            // chkLeftCompanySendBounceAndDeliver
            // 
            resources.ApplyResources(this.chkLeftCompanySendBounceAndDeliver, "chkLeftCompanySendBounceAndDeliver");
            this.chkLeftCompanySendBounceAndDeliver.Name = "chkLeftCompanySendBounceAndDeliver";
            this.chkLeftCompanySendBounceAndDeliver.UseVisualStyleBackColor = true;
            this.chkLeftCompanySendBounceAndDeliver.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // cmdLeftCompanySelectFile
            // 
            resources.ApplyResources(this.cmdLeftCompanySelectFile, "cmdLeftCompanySelectFile");
            this.cmdLeftCompanySelectFile.Name = "cmdLeftCompanySelectFile";
            this.cmdLeftCompanySelectFile.UseVisualStyleBackColor = true;
            this.cmdLeftCompanySelectFile.Click += new System.EventHandler(this.cmdLeftCompanySelectFile_Click);
            // 
            // chkLeftCompanySendBounce
            // 
            resources.ApplyResources(this.chkLeftCompanySendBounce, "chkLeftCompanySendBounce");
            this.chkLeftCompanySendBounce.Name = "chkLeftCompanySendBounce";
            this.chkLeftCompanySendBounce.UseVisualStyleBackColor = true;
            this.chkLeftCompanySendBounce.CheckedChanged += new System.EventHandler(this.chkLeftCompanySendBounce_CheckedChanged);
            // 
            // chkUnknownInDomainSendBounceAndDeliver
            // 
            resources.ApplyResources(this.chkUnknownInDomainSendBounceAndDeliver, "chkUnknownInDomainSendBounceAndDeliver");
            this.chkUnknownInDomainSendBounceAndDeliver.Name = "chkUnknownInDomainSendBounceAndDeliver";
            this.chkUnknownInDomainSendBounceAndDeliver.UseVisualStyleBackColor = true;
            this.chkUnknownInDomainSendBounceAndDeliver.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkUnknownInDomainBounce
            // 
            resources.ApplyResources(this.chkUnknownInDomainBounce, "chkUnknownInDomainBounce");
            this.chkUnknownInDomainBounce.Name = "chkUnknownInDomainBounce";
            this.chkUnknownInDomainBounce.UseVisualStyleBackColor = true;
            this.chkUnknownInDomainBounce.CheckedChanged += new System.EventHandler(this.chkUnknownInDomainBounce_CheckedChanged);
            // 
            // tabPageRecipients
            // 
            resources.ApplyResources(this.tabPageRecipients, "tabPageRecipients");
            this.tabPageRecipients.Name = "tabPageRecipients";
            this.tabPageRecipients.UseVisualStyleBackColor = true;
            // 
            // tabPageMisc
            // 
            resources.ApplyResources(this.tabPageMisc, "tabPageMisc");
            this.tabPageMisc.Controls.Add(this.lbComment);
            this.tabPageMisc.Controls.Add(this.chkRetrieveMsgHeadersFirst);
            this.tabPageMisc.Controls.Add(this.txtComment);
            this.tabPageMisc.Controls.Add(this.chkDisable);
            this.tabPageMisc.Name = "tabPageMisc";
            this.tabPageMisc.UseVisualStyleBackColor = true;
            // 
            // lbComment
            // 
            resources.ApplyResources(this.lbComment, "lbComment");
            this.lbComment.Name = "lbComment";
            // 
            // chkRetrieveMsgHeadersFirst
            // 
            resources.ApplyResources(this.chkRetrieveMsgHeadersFirst, "chkRetrieveMsgHeadersFirst");
            this.chkRetrieveMsgHeadersFirst.Name = "chkRetrieveMsgHeadersFirst";
            this.chkRetrieveMsgHeadersFirst.UseVisualStyleBackColor = true;
            this.chkRetrieveMsgHeadersFirst.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // txtComment
            // 
            resources.ApplyResources(this.txtComment, "txtComment");
            this.txtComment.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtComment.Name = "txtComment";
            this.txtComment.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkDisable
            // 
            resources.ApplyResources(this.chkDisable, "chkDisable");
            this.chkDisable.Name = "chkDisable";
            this.chkDisable.UseVisualStyleBackColor = true;
            this.chkDisable.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // txtPort
            // 
            this.txtPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtPort, "txtPort");
            this.txtPort.Name = "txtPort";
            this.txtPort.TextChanged += new System.EventHandler(this.txtPort_TextChanged);
            // 
            // lbSmtpAddress
            // 
            resources.ApplyResources(this.lbSmtpAddress, "lbSmtpAddress");
            this.lbSmtpAddress.Name = "lbSmtpAddress";
            // 
            // txtUsername
            // 
            resources.ApplyResources(this.txtUsername, "txtUsername");
            this.txtUsername.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtUsername.Name = "txtUsername";
            this.txtUsername.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // uctlSslOption
            // 
            resources.ApplyResources(this.uctlSslOption, "uctlSslOption");
            this.uctlSslOption.BackColor = System.Drawing.Color.White;
            this.uctlSslOption.Name = "uctlSslOption";
            this.uctlSslOption.PCurrentPort = 0;
            this.uctlSslOption.PfNotSelected = false;
            this.uctlSslOption.PProtocol = TalneFen.oclConfig.oeMailProtocol.POP3;
            this.uctlSslOption.PSelectedOption = RenroLin.oclVBSmtpClient.SSLOption.NoSSL;
            this.uctlSslOption.SettingsChanged += new System.EventHandler(this.SetDirtySate_call);
            this.uctlSslOption.Change_Port += new System.EventHandler(this.uctlSslOption_Change_Port);
            // 
            // lbPop3Account
            // 
            resources.ApplyResources(this.lbPop3Account, "lbPop3Account");
            this.lbPop3Account.Name = "lbPop3Account";
            // 
            // lbPassword
            // 
            resources.ApplyResources(this.lbPassword, "lbPassword");
            this.lbPassword.Name = "lbPassword";
            // 
            // txtPop3Server
            // 
            resources.ApplyResources(this.txtPop3Server, "txtPop3Server");
            this.txtPop3Server.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
            this.txtPop3Server.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource;
            this.txtPop3Server.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtPop3Server.Name = "txtPop3Server";
            this.txtPop3Server.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // cmdTryConnection
            // 
            resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
            this.cmdTryConnection.Name = "cmdTryConnection";
            this.cmdTryConnection.UseVisualStyleBackColor = true;
            this.cmdTryConnection.Click += new System.EventHandler(this.cmdTryConnection_Click);
            // 
            // uctlPop3Password
            // 
            resources.ApplyResources(this.uctlPop3Password, "uctlPop3Password");
            this.uctlPop3Password.BackColor = System.Drawing.Color.White;
            this.uctlPop3Password.Name = "uctlPop3Password";
            this.uctlPop3Password.Text_Changed += new System.EventHandler(this.uctlPop3Password_Text_Changed);
            // 
            // lbSwitchTab
            // 
            resources.ApplyResources(this.lbSwitchTab, "lbSwitchTab");
            this.lbSwitchTab.BackColor = System.Drawing.Color.Transparent;
            this.lbSwitchTab.Name = "lbSwitchTab";
            // 
            // frmPropsPop3Account
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdCancel;
            this.Controls.Add(this.lbSwitchTab);
            this.Controls.Add(this.uctlSslOption);
            this.Controls.Add(this.cmdSave);
            this.Controls.Add(this.lbPort);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.tabControlProps);
            this.Controls.Add(this.txtPort);
            this.Controls.Add(this.lbSmtpAddress);
            this.Controls.Add(this.txtUsername);
            this.Controls.Add(this.lbPop3Account);
            this.Controls.Add(this.uctlPop3Password);
            this.Controls.Add(this.lbPassword);
            this.Controls.Add(this.txtPop3Server);
            this.Controls.Add(this.cmdTryConnection);
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmPropsPop3Account";
            this.ShowInTaskbar = false;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmPropsPop3Account_FormClosing);
            this.Shown += new System.EventHandler(this.frmPropsPop3Account_Shown);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmPropsPop3Account_KeyDown);
            this.tabControlProps.ResumeLayout(false);
            this.tabPageGeneral.ResumeLayout(false);
            this.groupSizelimit.ResumeLayout(false);
            this.groupSizelimit.PerformLayout();
            this.groupCleanup.ResumeLayout(false);
            this.groupCleanup.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericDeleteAfterDays)).EndInit();
            this.tabPageMsgRouting.ResumeLayout(false);
            this.groupRoutingCriteria.ResumeLayout(false);
            this.groupRoutingCriteria.PerformLayout();
            this.groupAddrValid.ResumeLayout(false);
            this.groupAddrValid.PerformLayout();
            this.tabpageNotifications.ResumeLayout(false);
            this.groupNotifications.ResumeLayout(false);
            this.groupNotifications.PerformLayout();
            this.tabPageMisc.ResumeLayout(false);
            this.tabPageMisc.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

    }

}
