/*
 * Shows and edits the outgoing-mail settings held in the shared configuration's oclOutgoing
 * object, spread over three tabs: connection, queue and messages. M_DisplayConfig copies the model
 * into the controls, EnableControls then enables or disables groups based on the take-care
 * checkbox, the license and the send-to choice, and the change handlers mark the page dirty
 * through SetDirtyState and raise SettingsChanged. M_Commit runs ValidateParms and writes the
 * controls back into the model only when something changed. mfLoadFinished gates dirty tracking,
 * so on the first display the control writes made while loading do not count as user edits.
 * Buttons open helper dialogs to test SMTP connections, check sender logins, and edit extra
 * relays, name rewriting, templates and the queue.
 */
#region

using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using GenUtilB;
using GenUtilC;
using TalneFen;
using RenroLin;
using Lannetra.Config.Controls;
using Lannetra.Config.Utility;
using PmgResources.Properties;
using Lannetra.Templates;
using Resources = PmgResources.Properties.Resources;

#endregion

namespace Lannetra.Config
{
    public class uctlOutgoing : uctlConfig
    {
        /// <summary>
        /// Model parts taken from the configuration passed to the constructor. M_DisplayConfig
        /// reads them, and M_Commit and several handlers write to them directly.
        /// </summary>
        private oclOutgoing moOutgoing;
        private oclInternalMailServer moInternalMailServer;
        private oclOptions moOptions;
        private oclConfig moConfig;

        /// <summary>
        /// Decides which features may be enabled: outgoing handling, SSL, several concurrent send
        /// tasks, and the sending-only mode behind p_AllowSendingOnly.
        /// </summary>
        private oclLicensePmg moLicenseLannetra;
        private oclRecipients moRecipients;

        /// <summary>
        /// Changed only through SetDirtyState once loading is done. While it is false, M_Commit
        /// skips validation and writing.
        /// </summary>
        private bool mfDirty;
        /// <summary>
        /// Set when the extra-relays dialog returns OK. M_Commit returns this flag even when
        /// nothing else is dirty or validation fails, so a relay edit is still reported to the
        /// caller.
        /// </summary>
        private bool mfSmtpRelaysDirty;

        /// <summary>
        /// Stays false until M_DisplayConfig has filled and enabled all controls. While it is
        /// false, SetDirtyState and chkTakeCare_CheckedChanged ignore the events that loading
        /// fires.
        /// </summary>
        private bool mfLoadFinished;
        /// <summary>
        /// Send-task count as shown right after loading. M_Commit compares the committed count with
        /// it to decide whether to show the restart notice.
        /// </summary>
        private int mintMaxSmtpSendTasksCurrent;
        private IContainer components;

        private Label lbEhloFQDN;
        private TextBox txtEhloFQDN;
        private GroupBox groupMessageSize;
        private Label lbLeaveEmpty;
        private uctlSizelimit uctlMaxSizeStatic;
        private RadioButton radioMaxSizeStatic;
        private Label lbOutgoingMaxSizeFromIsp;
        private RadioButton radioMaxSizeAuto;
        private Button cmdConfigureNamesRewrite;
        private GroupBox groupSortBeforeSending;
        private Button cmdOutQManage;
        private RadioButton radioOutQByPriorityThenSize;
        private RadioButton radioOutQByPriority;
        private RadioButton radioOutQBySize;
        private RadioButton radioOutQKeepOrder;
        private GroupBox groupMailSenders;
        private Label lbKnownSmtpAdresses;
        private CheckBox chkSessionLogForUnknown;
        private RadioButton radioSenderOnlyKnown;
        private RadioButton radioSenderAllowAny;
        private TextBox txtUniqueTag;
        private CheckBox chkUseUniqueTag;
        private GroupBox groupNotifyDelay;
        private CheckBox chkSubmissionNotification;
        private Label lbQedMsgDeletedAfterHours;
        private Label lbHoursHi;
        private NumericUpDown numericNotifyForHigh;
        private Label lbHoursNormal;
        private NumericUpDown numericNotifyForNormal;
        private Label lbHoursLo;
        private NumericUpDown numericNotifyForLow;
        private GroupBox groupArchive;
        private TextBox txtArchiveToSmtpRelay;
        private ComboBox cmbArchiveToRecipient;
        private RadioButton radioArchiveOnRemote;
        private RadioButton radioArchiveOnMailServer;
        private RadioButton radioArchiveNone;
        private uctlDragButton uctlEditTemplate;
        private Label lbTemplates;
        private ComboBox cmbTemplateToEdit;
        private GroupBox groupDisclaimer;
        private Label lbDisclaimerHelp;
        private uctlDragButton uctldragEditDisclaimerHtml;
        private uctlDragButton uctldragEditDisclaimerPlain;
        private CheckBox chkDisclaimer;
        private Label lbNotSentAfterHi;
        private Label lbNotSentAfterNormal;
        private Label lbNotSentAfterLo;
        private TabControl tabOutgoing;
        private TabPage tabPageConnection;
        private Label lbHelpSendToWhenNotEnabled;
        private GroupBox groupSendTo;
        private Button cmdTryConnection;
        private Button cmdMoreSmtpRelays;
        private Button cmdCheckSmtpCedentialsAvailability;
        private CheckBox chkUseSendersCredentials;
        private uctlPassword uctlPassword;
        private Label lbPassword;
        private TextBox txtUsername;
        private Label lbUsername;
        private CheckBox chkRequiresLogin;
        private TextBox txtIspSmtpPort;
        private Label lbSmtpRelayPort;
        private uctlSSL uctlUseSslTls;
        private TextBox txtIspSmtp;
        private Label lbSmtpRelayHost;
        private RadioButton radioSendToRelay;
        private CheckBox chkUseTlsWhenSupported;
        private RadioButton radioSendDirectly;
        private GroupBox groupAcceptConnections;
        private RadioButton radioListenToMailserverOnly;
        private RadioButton radioListenToAny;
        private GroupBox groupListenOn;
        private TextBox txtListenOnPort;
        private ComboBox cmbListenOnAddress;
        private CheckBox chkTakeCare;
        private TabPage tabPageMessages;
        private TabPage tabPageQueue;
        private Label lbNotAllowed;
        private Button cmdCheckListen;
        private ToolTip toolTip;
        private Label lbSwitchTab1;
        private Label lbSwitchTab2;
        private Label lbSwitchTab3;
        private Label lbSmtpSendTasks;
        private NumericUpDown numericSmtpSendTasks;

        /// <summary>
        /// Builds the designer controls first, because every later line touches them. It then
        /// caches the model parts, limits both port boxes to digits, caps send tasks at 12 and, if
        /// the license forbids outgoing handling, moves the warning label onto the connection tab
        /// in front of the other controls, in alert color.
        /// </summary>
        public uctlOutgoing(oclPmgConfig oLannetraConfig)
        {
            InitializeComponent();

            moOutgoing = oLannetraConfig.POutgoing;
            moInternalMailServer = oLannetraConfig.PInternalMailServer;
            moOptions = oLannetraConfig.POptions;
            moConfig = oLannetraConfig.PConfig;
            moInternalMailServer = oLannetraConfig.PInternalMailServer;
            moLicenseLannetra = oLannetraConfig.PLicensePmg;
            moRecipients = oLannetraConfig.PRecipients;

            oclUtilC.TextboxRestrictToNumbers(txtListenOnPort.Handle);
            oclUtilC.TextboxRestrictToNumbers(txtIspSmtpPort.Handle);

            uctlUseSslTls.PProtocol = oclConfig.oeMailProtocol.SMTP;
            numericSmtpSendTasks.Maximum = 12;

            if (!oLannetraConfig.PLicensePmg.P_AllowOutgoing) 
            {
                lbNotAllowed.Parent = tabPageConnection;
                lbNotAllowed.BringToFront ();
                lbNotAllowed.Visible = true;
                lbNotAllowed.Enabled = true;
                lbNotAllowed.BackColor = frmConfigMain.COLOR_Alert;
            }

            lbSwitchTab1.Text = Resources.GEN_SwitchTab;
            lbSwitchTab2.Text = Resources.GEN_SwitchTab;
            lbSwitchTab3.Text = Resources.GEN_SwitchTab;

            //---show the current machine name in the tooltip, when no other machine is specified to remote control---
            string cstrCurrentPCname = oLannetraConfig.PConfig.PConfigFolderFromCommandLine ? oLannetraConfig.PConfig.P_RemoteMachineName : Environment.MachineName;
            // The designer tooltip of the HELO box holds a format string. It is filled with the
            // chosen machine name and shown as cue text, and the tooltip is then cleared so the
            // same hint does not also pop up on hover.
            oclUtilB.SetCueText (txtEhloFQDN, string.Format (toolTip.GetToolTip (txtEhloFQDN), cstrCurrentPCname));
            toolTip.SetToolTip(txtEhloFQDN, String.Empty);

            lbHelpSendToWhenNotEnabled.Text = Resources.OUTGOING_NotEnabled;
            chkRequiresLogin.Text = Resources.GEN_RequiresLogin;
            lbUsername.Text = Resources.GEN_Username;
            lbPassword.Text = Resources.GEN_Password;
            chkUseSendersCredentials.Text = Resources.GEN_UseSendersCreds;
            cmdCheckSmtpCedentialsAvailability.Text = Resources.GEN_CheckLoginCredsAvail;
            cmdTryConnection.Text = Resources.GEN_TryConnection;

            // Captions for the drag buttons come from resources. The disclaimer buttons get empty
            // tooltips, while the template button gets a resource tooltip.
            uctlEditTemplate.PstrButtonText = Resources.GEN_EditTemplate;
            uctlEditTemplate.PstrToolTip = Resources.GEN_EditTemplateTooltip;

            uctldragEditDisclaimerPlain.PstrButtonText = Resources.OUTGOING_EditDisclaimerTxt;
            uctldragEditDisclaimerPlain.PstrToolTip = String.Empty;
            uctldragEditDisclaimerHtml.PstrButtonText = Resources.OUTGOING_EditDisclaimerHtml;
            uctldragEditDisclaimerHtml.PstrToolTip = String.Empty;
        }
        
        /// <summary>
        /// Relay port read from the text box as an int. Callers treat 0 or less as no usable port,
        /// and validation then rejects it.
        /// </summary>
        private int PIspSmtpPortCurrent
        {
            get{return oclUtilC.ZeroForInvalid (txtIspSmtpPort.Text);}
        }

        /// <summary>
        /// Listen port read the same way. ValidateParms rejects 0 or less, and cmdCheckListen_Click
        /// skips the test when it is 0.
        /// </summary>
        private int PListenOnPort
        {
            get{return oclUtilC.ZeroForInvalid (txtListenOnPort.Text);}
        }
        /// <summary>
        /// Maps the four queue-order radio buttons to the enum and back. The getter checks them in
        /// a fixed order and returns KeepOrder when none is checked; the setter checks KeepOrder
        /// for any value outside the four known ones.
        /// </summary>
        private oclOutgoing.SortOutgoingOption PSortBeforeSend
        {
            get
            {
                if (radioOutQKeepOrder.Checked)
                {
                    return oclOutgoing.SortOutgoingOption.KeepOrder;
                }
                if (radioOutQBySize.Checked)
                {
                    return oclOutgoing.SortOutgoingOption.BySize;
                }
                if (radioOutQByPriority.Checked)
                {
                    return oclOutgoing.SortOutgoingOption.ByPriorityKeepOrder;
                }
                if (radioOutQByPriorityThenSize.Checked)
                {
                    return oclOutgoing.SortOutgoingOption.ByPriorityThenSize;
                }
                return oclOutgoing.SortOutgoingOption.KeepOrder;
            }
            set
            {
                switch (value)
                {
                    case oclOutgoing.SortOutgoingOption.KeepOrder:
                        radioOutQKeepOrder.Checked = true;
                        break;
                    case oclOutgoing.SortOutgoingOption.BySize:
                        radioOutQBySize.Checked = true;
                        break;
                    case oclOutgoing.SortOutgoingOption.ByPriorityKeepOrder:
                        radioOutQByPriority.Checked = true;
                        break;
                    case oclOutgoing.SortOutgoingOption.ByPriorityThenSize:
                        radioOutQByPriorityThenSize.Checked = true;
                        break;
                    default:
                        radioOutQKeepOrder.Checked = true;
                        break;
                }
            }
        }

        /// <summary>
        /// Asks the license whether the sending-only mode applies, telling it whether an external
        /// address for sending log messages is configured (PSendLogMsgXtern not null or empty). The
        /// value is computed on every read, so EnableControls and the login handler always see the
        /// current logging setting.
        /// </summary>
        private bool p_AllowSendingOnly
        {
            get
            {
                return moLicenseLannetra.P_AllowSendingOnly (!string.IsNullOrEmpty(moOptions.PLogging.PSendLogMsgXtern));
            }
        }

        #region M_DisplayConfig, etc.

        /// <summary>
        /// Copies every outgoing setting from the model into the controls. The order matters:
        /// controls are filled first, the dirty flag is reset, EnableControls sets enabled states,
        /// and only then is mfLoadFinished raised, so on the first display the handlers fired by
        /// these writes do not mark the page dirty.
        /// </summary>
        public override void M_DisplayConfig()
        {
            chkTakeCare.Checked = moOutgoing.P_TakeCareOf;
            // Without an outgoing license the take-care box is disabled. EnableControls then
            // treats outgoing handling as off, even if the model has it on.
            chkTakeCare.Enabled = moLicenseLannetra.P_AllowOutgoing;
            // Fills the listen-address list and selects the stored address. An empty stored value
            // selects the "any address" entry.
            DisplayListenOn(moOutgoing.P_strListenOn);
            txtListenOnPort.Text = moOutgoing.P_intListenOnPort.ToString ();
            radioListenToAny.Checked = moOutgoing.P_fRelayFromAnyIP;
            radioListenToMailserverOnly.Checked = !moOutgoing.P_fRelayFromAnyIP;

            // In direct mode the relay host box is cleared. The relay port box below is still
            // filled from the model in both modes.
            if (moOutgoing.P_SendDirect)
            {
                radioSendDirectly.Checked = true;
                txtIspSmtp.Text = string.Empty;
            }
            else
            {
                radioSendToRelay.Checked = true;
                txtIspSmtp.Text = moOutgoing.P_strSendTo;
            }
            txtIspSmtpPort.Text = moOutgoing.P_intSendToPort.ToString ();
            txtEhloFQDN.Text = moOutgoing.P_strHelo;
            chkRequiresLogin.Checked = moOutgoing.P_fAuthLogin;
            chkUseSendersCredentials.Checked = moOutgoing.P_fDoIndividualLogin;
            txtUsername.Text = moOutgoing.P_strUsername;
            uctlPassword.txtPassword.Text = moOutgoing.P_strPassword;
            CmdMoreSmtpRelaysSetCaption ();
            // The SSL control is told the current relay port, as the port-text handler also does
            // on each edit.
            uctlUseSslTls.PCurrentPort = PIspSmtpPortCurrent;
            if (moLicenseLannetra.P_AllowSSL)
            {
                uctlUseSslTls.PSelectedOption = moOutgoing.P_enuUseSSL;
                // The TLS checkbox for direct sending is ticked only when the stored option, with
                // any certificate-validation variant stripped, equals SSLExplicit. Without an SSL
                // license both SSL settings are forced off in the display.
                chkUseTlsWhenSupported.Checked = (oclConfig.SslOptionWithoutCertifValidation(moOutgoing.P_enuUseSSL) == oclVBSmtpClient.SSLOption.SSLExplicit);
            }
            else
            {
                uctlUseSslTls.PSelectedOption = oclVBSmtpClient.SSLOption.NoSSL;
                chkUseTlsWhenSupported.Checked = false;
            }

            chkSubmissionNotification.Checked = moOutgoing.P_fNotifySubmission;

            if (moOutgoing.P_fUseAutomaticSizeLimit)
            {
                uctlMaxSizeStatic.PValue = 0;
                radioMaxSizeAuto.Checked = true;
                // An ISP limit of 0 is shown as the "no limit" text; any other value is formatted
                // by ShowSize.
                lbOutgoingMaxSizeFromIsp.Text = moOutgoing.P_IspSizeLimit == 0 ? Resources.OUTGOING_SizeNoLimit : oclUtilC.ShowSize (moOutgoing.P_IspSizeLimit);
            }
            else
            {
                radioMaxSizeStatic.Checked = true;
                // The static size box works in units of 1024 bytes. For example, a stored limit of
                // 5242880 is shown as 5120, and M_Commit multiplies it back by 1024.
                uctlMaxSizeStatic.PValue = moOutgoing.P_intManualSizeLimit == 0 ? 0 : moOutgoing.P_intManualSizeLimit / 1024; //no real kB on display for outgoing
            }

            // Without a multitask license, a stored count above 1 triggers a warning and is reset
            // to 1 in the model right away, not only on commit.
            if (!moLicenseLannetra.P_AllowMultitask && moOutgoing.P_MaxOutDeQTasks > 1)
            {
                MessageBox.Show(this.FindForm (), string.Format (Resources.SRVOPT_TooManyConcurrentTasks, moOutgoing.P_MaxOutDeQTasks), lbSmtpSendTasks.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                moOutgoing.P_MaxOutDeQTasks = 1;
            }
            // The count is clamped to the control's maximum. For example, a stored 20 is shown as
            // 12.
            numericSmtpSendTasks.Value = Math.Min (moOutgoing.P_MaxOutDeQTasks, numericSmtpSendTasks.Maximum);
            mintMaxSmtpSendTasksCurrent = (int)numericSmtpSendTasks.Value;

            PSortBeforeSend = moOutgoing.P_enumSendOrder;

            // The two sender radio buttons are exclusive, so exactly one of them reflects
            // P_AllowIdentifiedOnly.
            if (moOutgoing.P_AllowIdentifiedOnly)
            {
                radioSenderOnlyKnown.Checked = true;
            }
            else
            {
                radioSenderAllowAny.Checked = true;
            }

            chkSessionLogForUnknown.Checked = moOutgoing.P_Warn4NotIdentified;
            CmdRewriteRealNamesSetCaption();

            // The unique-tag checkbox is derived from the tag itself: a non-empty tag means the
            // option is on.
            chkUseUniqueTag.Checked = !String.IsNullOrEmpty(moOutgoing.P_strUniqueAddressTag);
            txtUniqueTag.Text = moOutgoing.P_strUniqueAddressTag;

            numericNotifyForLow.Value = moOutgoing.P_intNotifyNotSentLow;
            numericNotifyForNormal.Value = moOutgoing.P_intNotifyNotSentNormal;
            numericNotifyForHigh.Value = moOutgoing.P_intNotifyNotSentHigh;
            // Refreshes the label showing when queued messages are returned, using the
            // normal-priority delay just loaded.
            DisplayMsgReturnedAfter(moOutgoing.P_intNotifyNotSentNormal);

            // Archive mode is derived from two model fields. Neither set gives none; only a
            // recipient gives the mail-server option; an external address gives the remote option,
            // which takes precedence even if a recipient is also set.
            if (String.IsNullOrEmpty(moOutgoing.P_strArchiveToSmtpRelay) &&
                moOutgoing.PArchiveToRecipient == null)
            {
                radioArchiveNone.Checked = true;
            }
            else if (String.IsNullOrEmpty(moOutgoing.P_strArchiveToSmtpRelay))
            {
                //--- no external smtp address but recipient ---
                radioArchiveOnMailServer.Checked = true;
            }
            else
            {
                txtArchiveToSmtpRelay.Text = moOutgoing.P_strArchiveToSmtpRelay;
                // Checking an archive radio fires ArchiveOptions_CheckdChanged, which shows the
                // matching input. For the mail-server option it also fills the recipient list the
                // first time.
                radioArchiveOnRemote.Checked = true;
            }

            chkDisclaimer.Checked = moOutgoing.P_fAddDisclaimer;
            // Each disclaimer drag button gets the file path of its template (plain text or HTML)
            // for the UseTemplate language.
            var ocltemp = new oclTemplate(moConfig, oclTemplate.TemplateType.DisclaimerText);
            uctldragEditDisclaimerPlain.PstrPathToFileToEdit = ocltemp.PFileName(oclConfig.oeLangID.UseTemplate);

            ocltemp = new oclTemplate(moConfig, oclTemplate.TemplateType.DisclaimerHtml);
            uctldragEditDisclaimerHtml.PstrPathToFileToEdit = ocltemp.PFileName(oclConfig.oeLangID.UseTemplate);

            FillTemplatesList();

            // On the first call this is ignored because mfLoadFinished is still false. On later
            // calls it clears the dirty flag that the writes above set through the change
            // handlers.
            SetDirtyState(false);
            EnableControls();
            mfLoadFinished = true;

            // Checks the IP and port settings of the internal mail server against the outgoing
            // ones and notifies the user through the owning form.
            uctlConfig.MCheckAndNotifyIpPortParms(this.FindForm (), moInternalMailServer, moOutgoing);
            SetHelptopicID(txtUniqueTag, 758);
            SetHelptopicID(chkDisclaimer, 736);
            SetHelptopicID(cmbTemplateToEdit, 737);
        }

        public override void M_SetFocusToTab()
        {
            tabOutgoing.Focus();
        }

        #endregion

        #region EnableControls, FillTemplatesList(), ...
        /// <summary>
        /// Sets every control's enabled state from the current checkbox and radio state. Outgoing
        /// handling counts as on only when the take-care box is both checked and enabled. The
        /// sending-only mode of the license keeps the send-to choice, the HELO box and the
        /// connection test usable even when outgoing handling is off.
        /// </summary>
        private void EnableControls()
        {
            bool fTakeCare = chkTakeCare.Checked && chkTakeCare.Enabled;
            bool fSendToRelay = radioSendToRelay.Checked;
            bool fSendDirectly = radioSendDirectly.Checked;

            // The help text about the send-to settings appears only when outgoing handling is
            // unchecked but the sending-only mode applies.
            lbHelpSendToWhenNotEnabled.Visible = !chkTakeCare.Checked && p_AllowSendingOnly;
            groupListenOn.Enabled = fTakeCare;
            groupAcceptConnections.Enabled = fTakeCare;

            radioSendDirectly.Enabled = fTakeCare || p_AllowSendingOnly;
            chkUseTlsWhenSupported.Enabled = fSendDirectly && moLicenseLannetra.P_AllowSSL && (fTakeCare || p_AllowSendingOnly);
            radioSendToRelay.Enabled = radioSendDirectly.Enabled;
            // Relay host, port and login controls need the relay option plus either outgoing
            // handling or the sending-only mode. The SSL control additionally needs the SSL
            // license.
            lbSmtpRelayHost.Enabled = fSendToRelay && (fTakeCare || p_AllowSendingOnly);
            txtIspSmtp.Enabled = lbSmtpRelayHost.Enabled;
            lbSmtpRelayPort.Enabled = lbSmtpRelayHost.Enabled;
            txtIspSmtpPort.Enabled = lbSmtpRelayHost.Enabled;
            uctlUseSslTls.Enabled = fSendToRelay && moLicenseLannetra.P_AllowSSL && (fTakeCare || p_AllowSendingOnly);
            chkRequiresLogin.Enabled = lbSmtpRelayHost.Enabled ;

            cmdMoreSmtpRelays.Enabled = fTakeCare;
            cmdTryConnection.Enabled = fTakeCare || p_AllowSendingOnly;

            lbEhloFQDN.Enabled = fTakeCare || p_AllowSendingOnly;
            txtEhloFQDN.Enabled = fTakeCare || p_AllowSendingOnly;

            groupMessageSize.Enabled = fTakeCare;
            groupSortBeforeSending.Enabled = fTakeCare;
            // The send-task count stays editable only with a multitask license.
            numericSmtpSendTasks.Enabled = fTakeCare && moLicenseLannetra.P_AllowMultitask;
            groupMailSenders.Enabled = fTakeCare;
            groupNotifyDelay.Enabled = fTakeCare;

            // The edit-template button also needs a template picked in the list.
            uctlEditTemplate.Enabled = fTakeCare & cmbTemplateToEdit.SelectedItem != null;
            groupArchive.Enabled = fTakeCare;
            groupDisclaimer.Enabled = fTakeCare;
            // Re-runs the login and disclaimer handlers so their dependent controls follow the new
            // states. Their own SetDirtyState(true) calls do nothing while mfLoadFinished is
            // false.
            chkRequiresLogin_CheckedChanged(null, null);
            chkDisclaimer_CheckedChanged(null, null);
        }

        /// <summary>
        /// Wraps a template type and its display text in a list item that holds the template for
        /// the configuration, and appends it to the template list.
        /// </summary>
        private void FillTemplatesListAdd(oclTemplate.TemplateType typTemp, string strDisplayName)
        {
            var oTempListItem = new oclTemplateListItem(moConfig, typTemp, strDisplayName);
            cmbTemplateToEdit.Items.Add(oTempListItem);
        }

        /// <summary>
        /// Clears the list first, so showing the page again does not duplicate entries. Items are
        /// shown by their PDisplayName property, and nothing is selected afterwards, so the
        /// edit-template button stays disabled until the user picks one.
        /// </summary>
        private void FillTemplatesList()
        {
            cmbTemplateToEdit.Items.Clear();
            cmbTemplateToEdit.DisplayMember = "PDisplayName";
            FillTemplatesListAdd(oclTemplate.TemplateType.SentSuccessful, Resources.TEMPLATE_OG_SentSuccessful);
            FillTemplatesListAdd (oclTemplate.TemplateType.SentSuccUnsucc, Resources.TEMPLATE_OG_SentSuccUnsucc);
            FillTemplatesListAdd(oclTemplate.TemplateType.SentUnsuccessful, Resources.TEMPLATE_OG_SentUnsuccessful);
            FillTemplatesListAdd(oclTemplate.TemplateType.NotSentSmtpError, Resources.TEMPLATE_OG_NotSentSmtpError);
            FillTemplatesListAdd(oclTemplate.TemplateType.NotSentGeneric, Resources.TEMPLATE_OG_NotSentGeneric);
            FillTemplatesListAdd(oclTemplate.TemplateType.NotSentTooBig, Resources.TEMPLATE_OG_NotSentTooBig);
            FillTemplatesListAdd (oclTemplate.TemplateType.DeletedByAdmin, Resources.TEMPLATE_OG_DeletedByAdmin);
            FillTemplatesListAdd (oclTemplate.TemplateType.StillQueued, Resources.TEMPLATE_OG_StillQueued);
        }
        #endregion

        #region Commit this one & kids

        /// <summary>
        /// Shows a warning dialog with OK, or OK and Cancel, and returns true only when OK is
        /// chosen; in that case it also moves focus to the given control, if any. Callers store the
        /// result as fStayInForm, so OK keeps the user in the form to correct the field.
        /// </summary>
        private bool DiagResultCancel(string strDialogText, Control ctrl, bool fShowCancel)
        {
            bool fCancel = false;
            DialogResult drDlg = MessageBox.Show(this.FindForm(), 
                strDialogText, 
                Resources.OUTGOING_DialogTitle, 
                (fShowCancel ? MessageBoxButtons.OKCancel : MessageBoxButtons.OK), 
                MessageBoxIcon.Exclamation, 
                MessageBoxDefaultButton.Button1);

            if (drDlg == DialogResult.OK)
            {
                fCancel = true;
                if (ctrl != null) ctrl.Focus();
            }

            return fCancel;
        }

        /// <summary>
        /// Checks the relay host, then the port, then the credentials, and reports only the first
        /// failure, together with the control to focus. Username and password are required only
        /// when login is required and the sender's own credentials are not used.
        /// </summary>
        private bool ValidateSmtpRelayParms(out string strMsg, out Control ctrlSetFocusTo)
        {
            if (String.IsNullOrEmpty(txtIspSmtp.Text))
            {
                strMsg = Resources.OUTGOING_NeedSmtpRelay;
                ctrlSetFocusTo = txtIspSmtp;
                return false;
            }

            if (PIspSmtpPortCurrent <= 0)
            {
                strMsg = Resources.OUTGOING_NeedSmtpRelayTcpPort;
                ctrlSetFocusTo = txtIspSmtpPort;
                return false;
            }

            if (chkRequiresLogin.Checked && !chkUseSendersCredentials.Checked)
            {
                if (String.IsNullOrEmpty(txtUsername.Text) ||
                    String.IsNullOrEmpty(uctlPassword.txtPassword.Text))
                {
                    strMsg = Resources.OUTGOING_NeedAuthCredentials;
                    ctrlSetFocusTo = txtUsername;
                    return false;
                }
            }

            strMsg = string.Empty;
            ctrlSetFocusTo = null;
            return true;
        }

        /// <summary>
        /// Returns false at the first invalid setting, after showing its message through
        /// DiagResultCancel. Relay fields are checked when the relay option is chosen and either
        /// outgoing handling is on or the main form needs the sending-only mode. Listen port and
        /// size are checked only with outgoing handling on. Tag and archive settings are checked in
        /// all cases.
        /// </summary>
        private bool ValidateParms(out bool fStayInForm)
        {
            fStayInForm = false;

            string strMsg;
            Control ctrl;

            // The cast assumes this page is hosted in frmConfigMain.
            if ((chkTakeCare.Checked || ((frmConfigMain)this.FindForm()).P_NeedAllowSendingOnly) && 
                radioSendToRelay.Checked && !ValidateSmtpRelayParms(out strMsg, out ctrl))
            {
                fStayInForm = DiagResultCancel(strMsg, ctrl, true);
                return false;
            }

            if (chkTakeCare.Checked)
            {
                if (PListenOnPort <= 0) 
                {
                    fStayInForm = DiagResultCancel(Resources.OUTGOING_NeedListenTcpPort, txtListenOnPort, true);
                    return false;
                }
                string strResult = String.Empty;

                // The static size is checked by the size control against the bounds 100 and
                // 1000000 with factor 1024. On failure its message text is inserted into the size
                // warning.
                if (radioMaxSizeStatic.Checked && !uctlMaxSizeStatic.MCheckSizeLimits(100, 1000000, 1024, out strResult))
                {
                    fStayInForm = DiagResultCancel (string.Format (Resources.OUTGOING_MaxMsgSize, strResult),
                        uctlMaxSizeStatic, true);
                    return false;
                }
            }

            // An empty tag while the option is ticked is reported with "__" as the proposed value.
            // The box is then filled with "__", so the next commit passes this check.
            if (chkUseUniqueTag.Checked && String.IsNullOrEmpty (txtUniqueTag.Text))
            {
                fStayInForm = DiagResultCancel (string.Format (Resources.OUTGOING_UniqueTagNeedValue, "__"),
                    txtUniqueTag, true);
                txtUniqueTag.Text = "__";
                return false;
            }

            if (radioArchiveOnMailServer.Checked)
            {
                // The mail-server archive option needs a selected list entry that actually carries
                // a recipient.
                if (cmbArchiveToRecipient.SelectedItem == null ||
                    ((frmProp.CListRecip)cmbArchiveToRecipient.SelectedItem).PRecipient == null)
                {
                    fStayInForm = DiagResultCancel (Resources.OUTGOING_ArchiveNeedRecipient,
                        cmbArchiveToRecipient, true);
                    return false;
                }
            }
            if (radioArchiveOnRemote.Checked)
            {
                if (String.IsNullOrEmpty (txtArchiveToSmtpRelay.Text))
                {
                    fStayInForm = DiagResultCancel (Resources.OUTGOING_ArchiveNeedExtSmtpAddr,
                        txtArchiveToSmtpRelay, true);
                    return false;
                }

                bool fDummy;
                // The external archive target must pass the SMTP address check. The second result
                // of that check is not used here.
                if (!oclInetMail.ValidSmtpAddr (txtArchiveToSmtpRelay.Text, out fDummy))
                {
                    fStayInForm = DiagResultCancel (Resources.OUTGOING_ArchiveNeedExtSmtpAddr,
                        txtArchiveToSmtpRelay, true);
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Writes the page back into the model. When nothing changed, or validation fails, it
        /// returns only whether the extra relays were edited; otherwise it returns true.
        /// fInnerListDirty is always returned false.
        /// </summary>
        public override bool M_Commit(out bool fInnerListDirty, out bool fStayInForm)
        {
            fStayInForm = false;
            fInnerListDirty = false;

            if (!mfDirty)
            {
                return mfSmtpRelaysDirty ;
            }

            if (!ValidateParms (out fStayInForm)) {
                return mfSmtpRelaysDirty ;
            }

            moOutgoing.P_TakeCareOf = chkTakeCare.Checked;
            moOutgoing.P_intListenOnPort = PListenOnPort;
            moOutgoing.P_strListenOn = GetListenOnAddress();
            moOutgoing.P_strHelo = txtEhloFQDN.Text;
            moOutgoing.P_fRelayFromAnyIP = radioListenToAny.Checked;
            // The relay option stores the host and the SSL control's choice. The direct option
            // sets the direct flag and stores SSLExplicit or NoSSL from the TLS checkbox.
            if (radioSendToRelay.Checked)
            {
                moOutgoing.P_strSendTo = txtIspSmtp.Text;
                moOutgoing.P_enuUseSSL = uctlUseSslTls.PSelectedOption;
            }
            else
            {
                moOutgoing.P_SendDirect = true;
                moOutgoing.P_enuUseSSL = chkUseTlsWhenSupported.Checked
                                            ? oclVBSmtpClient.SSLOption.SSLExplicit
                                            : oclVBSmtpClient.SSLOption.NoSSL;

            }
            // Login settings and the relay port are stored in both modes, even though they are
            // only editable in relay mode.
            moOutgoing.P_fAuthLogin = chkRequiresLogin.Checked;
            moOutgoing.P_fDoIndividualLogin = chkUseSendersCredentials.Checked;
            moOutgoing.P_strUsername = txtUsername.Text;
            moOutgoing.P_strPassword = uctlPassword.txtPassword.Text;
            moOutgoing.P_intSendToPort = PIspSmtpPortCurrent;
            // Clearing the checkbox stores an empty tag, which M_DisplayConfig reads back as the
            // option being off.
            moOutgoing.P_strUniqueAddressTag = chkUseUniqueTag.Checked ? txtUniqueTag.Text : String.Empty;

            moOutgoing.P_fUseAutomaticSizeLimit = radioMaxSizeAuto.Checked;
            // The manual limit is overwritten only in static mode, so the previous manual value is
            // kept while automatic mode is chosen.
            if (radioMaxSizeStatic.Checked)
            {
                moOutgoing.P_intManualSizeLimit = uctlMaxSizeStatic.PValue * 1024;
            }

            moOutgoing.P_AllowIdentifiedOnly = radioSenderOnlyKnown.Checked;
            moOutgoing.P_Warn4NotIdentified = chkSessionLogForUnknown.Checked;
            moOutgoing.P_MaxOutDeQTasks = (int)numericSmtpSendTasks.Value;
            // A changed send-task count shows a notice that the service must be restarted. The
            // label text is used as the title, with its mnemonic ampersand removed.
            if (mintMaxSmtpSendTasksCurrent != moOutgoing.P_MaxOutDeQTasks)
            {
                MessageBox.Show(this.FindForm(), Resources.GEN_RestartServiceAfterSaving, lbSmtpSendTasks.Text.Replace("&", string.Empty), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }

            moOutgoing.P_intNotifyNotSentLow = (int)numericNotifyForLow.Value;
            moOutgoing.P_intNotifyNotSentNormal = (int)numericNotifyForNormal.Value;
            moOutgoing.P_intNotifyNotSentHigh = (int)numericNotifyForHigh.Value;

            // Uses the same radio-to-enum mapping as the PSortBeforeSend getter, with KeepOrder as
            // the fallback.
            if (radioOutQByPriority.Checked)
            {

                moOutgoing.P_enumSendOrder = oclOutgoing.SortOutgoingOption.ByPriorityKeepOrder;
            }
            else if (radioOutQByPriorityThenSize.Checked)
            {
                moOutgoing.P_enumSendOrder = oclOutgoing.SortOutgoingOption.ByPriorityThenSize;
            }
            else if (radioOutQBySize.Checked)
            {
                moOutgoing.P_enumSendOrder = oclOutgoing.SortOutgoingOption.BySize;
            }
            else
            {
                moOutgoing.P_enumSendOrder = oclOutgoing.SortOutgoingOption.KeepOrder;
            }

            moOutgoing.P_fNotifySubmission = chkSubmissionNotification.Checked;

            moOutgoing.P_fAddDisclaimer = chkDisclaimer.Checked;

            // Both archive targets are reset first, so switching modes never leaves the old target
            // behind.
            moOutgoing.P_strArchiveToSmtpRelay = String.Empty;
            moOutgoing.PArchiveToRecipient = null;
            if (radioArchiveOnMailServer.Checked)
            {
                // This cast relies on ValidateParms having already confirmed that a recipient is
                // selected.
                moOutgoing.PArchiveToRecipient = ((frmProp.CListRecip)cmbArchiveToRecipient.SelectedItem).PRecipient;
            }else if (radioArchiveOnRemote.Checked)
            {
                moOutgoing.P_strArchiveToSmtpRelay = txtArchiveToSmtpRelay.Text;
            }

            fStayInForm = false;
            uctlConfig.MCheckAndNotifyIpPortParms(this.FindForm (), moInternalMailServer, moOutgoing);
            return true;
        }
        #endregion

        #region listen on address

        /// <summary>
        /// Adds the "any address" entry first, at index 0, followed by each address returned for
        /// the local machine. A stored address not found among them leaves nothing selected, and
        /// GetListenOnAddress then returns null.
        /// </summary>
        private void DisplayListenOn(string strSelectedVal)
        {
            string[] astrIps = oclUtilC.IpAddressesForLocalMachine(true, true);
            int intIndex = cmbListenOnAddress.Items.Add(Resources.OUTGOING_AnyAvailableIpAddr);
            if (String.IsNullOrEmpty(strSelectedVal))
            {
                cmbListenOnAddress.SelectedIndex = intIndex;
            }
            foreach (string cstrIp in astrIps)
            {
                intIndex = cmbListenOnAddress.Items.Add(cstrIp);
                if (String.Equals(cstrIp, strSelectedVal)) 
                {
                    cmbListenOnAddress.SelectedIndex = intIndex;
                }
            }
        }

        /// <summary>
        /// Index 0 is the "any address" entry and maps to an empty string. Any other selection
        /// returns the address text.
        /// </summary>
        private string GetListenOnAddress()
        {
            return cmbListenOnAddress.SelectedIndex == 0 ? string.Empty : (string) cmbListenOnAddress.SelectedItem;
        }
        #endregion

        #region display of message undeliverable after ...

        /// <summary>
        /// The label's original designer text is kept in its Tag and used as the format string each
        /// time, so the units text survives repeated formatting. When the model uses the default
        /// return time, the new normal-priority delay is first written into the model and the
        /// default value is shown; otherwise the configured return time is shown.
        /// </summary>
        private void DisplayMsgReturnedAfter(int intNormalNotifyDelay)
        {
            if (lbQedMsgDeletedAfterHours.Tag == null) 
            {
                lbQedMsgDeletedAfterHours.Tag = lbQedMsgDeletedAfterHours.Text; //--- to present units in the right language---
            }
            if (moOutgoing.P_fReturnNotSentAfterIsDefault)
            {
                moOutgoing.P_intNotifyNotSentNormal = intNormalNotifyDelay;
                lbQedMsgDeletedAfterHours.Text = String.Format ((string) lbQedMsgDeletedAfterHours.Tag,
                                                                moOutgoing.P_lngReturnNotSentAfterDefault);
            }
            else
            {
                lbQedMsgDeletedAfterHours.Text = String.Format ((string) lbQedMsgDeletedAfterHours.Tag,
                                                                moOutgoing.P_intReturnNotSentAfter);
            }
        }
        #endregion

        #region current connection parameters

        /// <summary>
        /// Snapshot of the HELO name, relay host, port and SSL option as currently entered, handed
        /// to the login-check dialog.
        /// </summary>
        public class oclCurrentParms
        {
            public string P_strHelo { get; set; }

            public string P_strSendTo { get; set; }

            public int P_SmtpPort { get; set; }

            public oclVBSmtpClient.SSLOption P_SslOption { get; set; }
        }

        /// <summary>
        /// Reads the values straight from the controls, so unsaved edits are included.
        /// </summary>
        private oclCurrentParms SetCurrentParms()
        {
            return new oclCurrentParms()
                   {
                       P_strHelo = txtEhloFQDN.Text,
                       P_strSendTo = txtIspSmtp.Text,
                       P_SmtpPort = PIspSmtpPortCurrent,
                       P_SslOption = uctlUseSslTls.PSelectedOption
                   }
                ;
        }
          
        #endregion



        /// <summary>
        /// The first call stores the designer caption in the button's Tag. Later calls rebuild the
        /// text from that base, so the "activated" suffix is never appended twice.
        /// </summary>
        private void CmdRewriteRealNamesSetCaption()
        {
            if (cmdConfigureNamesRewrite.Tag == null)
            {
                cmdConfigureNamesRewrite.Tag = cmdConfigureNamesRewrite.Text;
            }
            if (moOutgoing.P_fRewriteRealNames)
            {
                cmdConfigureNamesRewrite.Text = ((string) cmdConfigureNamesRewrite.Tag) + Resources.GEN_Activated;
            }
            else
            {
                cmdConfigureNamesRewrite.Text = ((string) cmdConfigureNamesRewrite.Tag);
            }
        }

        /// <summary>
        /// Fills the button caption format with the number of extra relays, or with the "none" text
        /// when the list is empty. For example, three relays insert "3".
        /// </summary>
        private void CmdMoreSmtpRelaysSetCaption()
        {
            cmdMoreSmtpRelays.Text = string.Format(Resources.OUTGOING_MoreSmtpRelays, 
                                                             moOutgoing.P_SmtpRelays.PList.Count == 0 ? Resources.OUTGOING_MoreSmtpRelaysNone :
                                                             moOutgoing.P_SmtpRelays.PList.Count.ToString());
        }

        #region settings changed

        /// <summary>
        /// Raised whenever the page becomes dirty after loading, and when extra relays are changed.
        /// </summary>
        public event EventHandler SettingsChanged;

        private void CallSettingsChanged()
        {
            if (SettingsChanged != null)
            {
                // The event is raised with a null sender.
                SettingsChanged(null, new EventArgs());
            }
        }

        /// <summary>
        /// Does nothing until loading has finished. After that, becoming dirty raises
        /// SettingsChanged every time, even if the page was already dirty.
        /// </summary>
        private void SetDirtyState(bool fDirty)
        {
            if (mfLoadFinished)
            {
                if (fDirty)
                {
                    CallSettingsChanged();
                }
                mfDirty = fDirty;
            }
        }

        /// <summary>
        /// Shared handler wired in InitializeComponent to the change events of most plain inputs.
        /// </summary>
        private void SetDirtySate_call(object sender, EventArgs e)
        {
            SetDirtyState(true);
        }
        #endregion


        #region new disclaimer handling (with templates)

        /// <summary>
        /// Asks both disclaimer templates (plain and HTML) to create their English default without
        /// overwriting, using the owning form. The &amp;= combination runs both attempts even if
        /// the first fails, and the result is true only if both succeed.
        /// </summary>
        private bool DisclaimerCheckFolder()
        {
            bool fOk = true;
            oclTemplate oTemp = new oclTemplate(moConfig, oclTemplate.TemplateType.DisclaimerText);
            fOk &= oTemp.MCreateDefault(oclConfig.oeLangID.English, false, this.FindForm ());
            oTemp = new oclTemplate(moConfig, oclTemplate.TemplateType.DisclaimerHtml);
            fOk &= oTemp.MCreateDefault(oclConfig.oeLangID.English, false, this.FindForm());
            return fOk;
        }
        #endregion
        #region Events

        #region change an SMTP rely
        /// <summary>
        /// Opens the relay-list dialog on the model's relay list, passing the HELO text currently
        /// entered. OK marks the relays dirty, updates the count in the caption and raises
        /// SettingsChanged without touching mfDirty.
        /// </summary>
        private void cmdMoreSmtpRelays_Click(object sender, EventArgs e)
        {
            var frmSMTPrEL = new frmSmtpRelays (moOutgoing.P_SmtpRelays, moOptions, moRecipients, txtEhloFQDN.Text, moConfig);

            if (frmSMTPrEL.ShowDialog(this.FindForm ()) == DialogResult.OK)
            {
                mfSmtpRelaysDirty = true;
                CmdMoreSmtpRelaysSetCaption();
                CallSettingsChanged();
            }
        }
        #endregion

        #region changes in ssl / port
        /// <summary>
        /// Same steps as the handler wired to the port box in InitializeComponent, in the opposite
        /// order.
        /// </summary>
        private void txtIspSmtpPort_TextChanged(object sender, EventArgs e)
        {
            SetDirtyState(true);
            uctlUseSslTls.PCurrentPort = PIspSmtpPortCurrent;
        }

        /// <summary>
        /// The SSL control proposes a port when its option changes. Writing it into the text box
        /// also fires the port-text handler, which passes the port back to the SSL control.
        /// </summary>
        private void uctlUseSslTls_Change_Port(object sender, EventArgs e)
        {
            var eChanged = (uctlSSL.oclEventArgsPortChange)e;
            txtIspSmtpPort.Text = eChanged.NewPort.ToString();
            SetDirtyState(true);
        }
        #endregion


        /// <summary>
        /// Tests an SMTP connection in one of three ways. Holding Shift tests the secondary relay
        /// from the model, using the port typed here. The direct option asks for a domain and tests
        /// its first resolved mail server. Otherwise the relay fields are validated and tested.
        /// </summary>
        private void cmdTryConnection_Click(object sender, EventArgs e)
        {
            var ofrmTryConnection = new frmTryConnection (this.FindForm ());

            if (oclUtilC.ShiftKeyPressed()) {
                // Secondary relay values come from the model, not from the controls, so they
                // reflect the last committed state.
                if (String.IsNullOrEmpty(moOutgoing.P_strSendTo2)) {
                    MessageBox.Show("No secondary SMTP relay configured.", Resources.OUTGOING_DialogTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                } else {
                    ofrmTryConnection.MCheckStmpConnection(txtEhloFQDN.Text, 
                                                           moOutgoing.P_strSendTo2, 
                                                           PIspSmtpPortCurrent,
                                                           moOutgoing.P_enuUseSSL2,
                                                           moOutgoing.P_fAuthLogin2,
                                                           moOutgoing.P_strUsername2,
                                                           moOutgoing.P_strPassword2,
                                                           moOptions, false, String.Empty);
                }
            } else if (radioSendDirectly.Checked)
            {
                // Nothing happens when the domain prompt is left empty.
                string strDomain = oclUtilB.VbInputbox(Resources.TRYCONN_Smtp, Resources.TRYCONN_EnterDomain);
                if (!string.IsNullOrEmpty(strDomain))
                {
                    var initialSmtp = new oclVBSmtpClient();
                    string[] astrServices = null;
                    string strDnsMsg = string.Empty;
                    if (initialSmtp.M_ResolveDomain(strDomain, ref astrServices, ref strDnsMsg) &&
                        astrServices.Length > 0)
                    {
                        // Direct sending is tested on port 25 against the first resolved host,
                        // with explicit TLS only when the TLS checkbox is ticked.
                        ofrmTryConnection.MCheckStmpConnection (txtEhloFQDN.Text, 
                            astrServices[0], 
                            25, 
                            chkUseTlsWhenSupported.Checked? oclVBSmtpClient.SSLOption.SSLExplicit : oclVBSmtpClient.SSLOption.NoSSL,
                            false, string.Empty, string.Empty,
                            moOptions, false, string.Empty);
                    }
                    else
                    {
                        // Shows the resolver message if one was returned, otherwise the text
                        // saying that no SMTP servers were found.
                        MessageBox.Show (string.IsNullOrEmpty(strDnsMsg) ? Resources.TRYCONN_NoSmtpServers :
                            string.Format (Resources.TRYCONN_DomainResolutionFailed, strDnsMsg), 
                            Resources.TRYCONN_Smtp, 
                            MessageBoxButtons.OK, 
                            MessageBoxIcon.Exclamation);
                    }
                }
            }
            else
            {
                string strMsg;
                Control ctrl;
                if (!ValidateSmtpRelayParms(out strMsg, out ctrl))
                {
                    // Called with no Cancel button, so the result is not used; it only shows the
                    // message and focuses the field.
                    DiagResultCancel(strMsg, ctrl, false);
                }
                else if (chkRequiresLogin.Checked && chkUseSendersCredentials.Checked)
                {
                    // When each sender logs in with their own credentials, no single login can be
                    // tested, so the availability check dialog is opened instead.
                    cmdCheckSmtpCedentialsAvailability_Click(null, null);
                }
                else
                {
                    ofrmTryConnection.MCheckStmpConnection(txtEhloFQDN.Text, txtIspSmtp.Text, PIspSmtpPortCurrent, uctlUseSslTls.PSelectedOption, 
                        chkRequiresLogin.Checked, txtUsername.Text, uctlPassword.txtPassword.Text, moOptions, false, string.Empty);
                }
            }
        }

        /// <summary>
        /// Builds the address list from the recipients and opens the dialog that checks login
        /// availability, passing the current connection values. It is shown modally and uses the
        /// owning form's icon.
        /// </summary>
        private void cmdCheckSmtpCedentialsAvailability_Click(object sender, EventArgs e)
        {
            var oclSmtpAdresses = new oclSmtpAddresses (moRecipients, null, true);

            var ofrmCheckLogins = new frmCheckSmtpLogins (moOptions, oclSmtpAdresses, string.Empty, SetCurrentParms())
                                  {
                                      Icon = this.FindForm().Icon
                                  };

            ofrmCheckLogins.M_DisplayConfig();
            ofrmCheckLogins.ShowDialog(this);
        }
        /// <summary>
        /// Ignored during loading; M_DisplayConfig calls EnableControls itself.
        /// </summary>
        private void chkTakeCare_CheckedChanged(object sender, EventArgs e)
        {
            if (mfLoadFinished)
            {
                EnableControls();
                SetDirtyState(true);
            }
        }

        /// <summary>
        /// Wired to both send-to radio buttons, so it runs once for the button being cleared and
        /// once for the one being checked. Moving away from the stored mode adjusts the size limit:
        /// stored direct to relay selects the automatic limit, and stored relay to direct selects a
        /// static limit of 30000 units, i.e. 30720000 bytes on commit.
        /// </summary>
        private void optSendTo_CheckedChanged(object sender, EventArgs e)
        {
            EnableControls();
            SetDirtyState(true);
            if (moOutgoing.P_SendDirect)
            {
                if (radioSendToRelay.Checked)
                {
                    radioMaxSizeAuto.Checked = true;
                }
            }
            else if (radioSendDirectly.Checked)
            {
                radioMaxSizeStatic.Checked = true;
                uctlMaxSizeStatic.PValue = 30000;
            }
        }

        /// <summary>
        /// Keeps the login controls consistent. Unchecking "requires login" also clears the
        /// sender-credentials box, with its handler suppressed by the flag for that write.
        /// </summary>
        private void chkRequiresLogin_CheckedChanged(object sender, EventArgs e)
        {
            SetDirtyState(true);

            if (!chkRequiresLogin.Checked && chkUseSendersCredentials.Checked)
            {
                mfUseSendersCredentialsAllowClickEvent = false;
                chkUseSendersCredentials.Checked = false;
                mfUseSendersCredentialsAllowClickEvent = true;
            }

            // The login fields can be active only in relay mode, with login required, and with
            // either outgoing handling or the sending-only mode.
            bool fActiveIfChecked = chkRequiresLogin.Checked && (chkTakeCare.Checked || p_AllowSendingOnly) && radioSendToRelay.Checked;

            if (!chkTakeCare.Checked)
            {
                // This write is not suppressed, so the sender-credentials handler runs and calls
                // back into this method. On that pass the box is already clear, so the chain ends.
                chkUseSendersCredentials.Checked = false;
            }

            // Username and password are editable only when login applies and the sender's own
            // credentials are not used. The availability-check button is enabled in the opposite
            // case.
            bool fActive = fActiveIfChecked && !chkUseSendersCredentials.Checked;
            lbUsername.Enabled = fActive;
            txtUsername.Enabled = fActive;
            lbPassword.Enabled = fActive;
            uctlPassword.Enabled = fActive;

            chkUseSendersCredentials.Enabled = fActiveIfChecked && chkTakeCare.Checked;
            cmdCheckSmtpCedentialsAvailability.Enabled = fActiveIfChecked && !fActive;
            // While sender credentials are in use, the sender radio buttons are locked, because
            // their handler forces the known-senders option.
            if (chkUseSendersCredentials.Enabled && chkUseSendersCredentials.Checked)
            {
                radioSenderAllowAny.Enabled = false;
                radioSenderOnlyKnown.Enabled = false;
            }
            else
            {
                radioSenderAllowAny.Enabled = chkTakeCare.Checked;
                radioSenderOnlyKnown.Enabled = chkTakeCare.Checked;
            }
        }

        /// <summary>
        /// Cleared around the programmatic uncheck in chkRequiresLogin_CheckedChanged, so the
        /// handler below skips that change.
        /// </summary>
        private bool mfUseSendersCredentialsAllowClickEvent = true;
        /// <summary>
        /// Refreshes the login controls. When the box is ticked after loading, it immediately opens
        /// the availability check. Ticking it forces the known-senders option; clearing it returns
        /// to "allow any" unless the model already restricts senders.
        /// </summary>
        private void chkUseSendersCredentials_CheckedChanged(object sender, EventArgs e)
        {
            if (!mfUseSendersCredentialsAllowClickEvent) return;
            SetDirtyState(true);
            chkRequiresLogin_CheckedChanged(null, null);

            if (chkUseSendersCredentials.Checked && mfLoadFinished)
            {
                cmdCheckSmtpCedentialsAvailability_Click(null, null);
            }

            if (chkUseSendersCredentials.Checked)
            {
                 radioSenderOnlyKnown.Checked = true;
            }
            else
            {
                if (!moOutgoing.P_AllowIdentifiedOnly)
                {
                    radioSenderAllowAny.Checked = true;
                }
            }
        }


        /// <summary>
        /// Wired to both size radio buttons. A static limit still at the designer value of -1,
        /// which means empty, is set to 30000.
        /// </summary>
        private void MaxMsgSize_CheckedChanged(object sender, EventArgs e)
        {
            SetDirtyState(true);
            lbOutgoingMaxSizeFromIsp.Enabled = radioMaxSizeAuto.Checked;

            uctlMaxSizeStatic.Enabled = radioMaxSizeStatic.Checked;
            if (radioMaxSizeStatic.Checked && uctlMaxSizeStatic.PValue == -1)
            {
                uctlMaxSizeStatic.PValue = 30000;
            }
        }

        #region new disclaimer handling (with templates)

        /// <summary>
        /// Disclaimer editing needs both the disclaimer box and outgoing handling. Ticking the box
        /// creates the default template files, and the box is cleared again if that fails; that
        /// second run of this handler does not try again, because the box is then unchecked.
        /// </summary>
        private void chkDisclaimer_CheckedChanged(object sender, EventArgs e)
        {
            SetDirtyState(true);
            bool fStateForDisclaimer = chkDisclaimer.Checked & chkTakeCare.Checked;
            uctldragEditDisclaimerPlain.Enabled = fStateForDisclaimer;
            uctldragEditDisclaimerHtml.Enabled = fStateForDisclaimer;
            lbDisclaimerHelp.Enabled = fStateForDisclaimer;
            if (chkDisclaimer.Checked)
            {
                if (!DisclaimerCheckFolder())
                {
                    chkDisclaimer.Checked = false;
                }
            }
        }
        #endregion
        
        #region Clicks

        /// <summary>
        /// Opens the name-rewrite dialog on the model. OK marks the page dirty and updates the
        /// button's "activated" suffix from the model.
        /// </summary>
        private void cmdConfigureNamesRewrite_Click(object sender, EventArgs e)
        {
            var frmOutQ = new frmOutgoingRewriteRealNames(moRecipients, moOutgoing, moConfig)
                          {
                              Icon = this.ParentForm.Icon
                          };
            
            if (frmOutQ.ShowDialog(this.ParentForm) == DialogResult.OK)
            {
                SetDirtyState(true);
                CmdRewriteRealNamesSetCaption();
            }
        }

        /// <summary>
        /// Opens the outgoing queue viewer modally. Nothing here changes the page state.
        /// </summary>
        private void cmdOutQManage_Click(object sender, EventArgs e)
        {
            var frmOutQ = new frmOutQ (moOutgoing, moConfig, false);

            frmOutQ.ShowDialog(this.FindForm ());
        }

        #endregion

        #region template stuff

        /// <summary>
        /// Points the edit button at the file of the chosen template for the UseTemplate language.
        /// </summary>
        private void cmbTemplateToEdit_SelectedIndexChanged(object sender, EventArgs e)
        {
            uctlEditTemplate.PstrPathToFileToEdit = ((oclTemplateListItem)cmbTemplateToEdit.SelectedItem).PTemplate.PFileName(oclConfig.oeLangID.UseTemplate);
        }
        #endregion

        #region Archive & send to to other addr

        /// <summary>
        /// Fills the recipient list, then sets its text to the stored recipient's address. On this
        /// drop-down-list combo that selects the matching entry, if there is one.
        /// </summary>
        private void FillArchiveToRecipientsList()
        {
            frmProp.FillRecipientCombo(cmbArchiveToRecipient, moRecipients, true);
            cmbArchiveToRecipient.Text = moOutgoing.PArchiveToRecipient == null ? Resources.LABEL_NONE : moOutgoing.PArchiveToRecipient.PSmtpAddress;
        }

        /// <summary>
        /// Wired to all three archive radio buttons. Only the input for the chosen mode is visible,
        /// and the recipient list is filled only the first time it is needed.
        /// </summary>
        private void ArchiveOptions_CheckdChanged(object sender, EventArgs e)
        {
            SetDirtyState(true);
            cmbArchiveToRecipient.Visible = radioArchiveOnMailServer.Checked;
            txtArchiveToSmtpRelay.Visible = radioArchiveOnRemote.Checked;
            if (radioArchiveOnMailServer.Checked && cmbArchiveToRecipient.Items.Count == 0)
            {
                FillArchiveToRecipientsList();
            }
        }
        #endregion

        #region send notifications

        /// <summary>
        /// A new normal-priority delay also refreshes the returned-after label, which may write the
        /// delay into the model.
        /// </summary>
        private void numericNotifyForNormal_ValueChanged(object sender, EventArgs e)
        {
            SetDirtyState(true);
            DisplayMsgReturnedAfter((int)numericNotifyForNormal.Value);
        }
        #endregion
        #endregion

        #region paint stuff

        /// <summary>
        /// Shared paint handler that draws each group box frame in black on the page background.
        /// </summary>
        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            var grp = (GroupBox)sender;
            oclUtilC.DrawGroupBox(this.BackColor, grp, e.Graphics, Color.Black, Color.Black);
        }

        private void tabOutgoing_DrawItem(object sender, DrawItemEventArgs e)
        {
            oclUtilC.TabControl_DrawItem(tabOutgoing, e);
        }

        private void tabOutgoing_Resize(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Moves the tab control into a new panel with the same location and size, adds that panel
        /// to this control and docks the tabs to fill it.
        /// </summary>
        private void uctlOutgoing_Load(object sender, EventArgs e)
        {
            var pnlTabbedGroup = new Panel
                                 {
                                     Location = tabOutgoing.Location, 
                                     Size = tabOutgoing.Size, 
                                     BackColor = Color.Magenta
                                 };
            pnlTabbedGroup.Controls.Add (tabOutgoing);
            this.Controls.Add(pnlTabbedGroup);
            tabOutgoing.Dock = DockStyle.Fill;
        }
        #endregion

        /// <summary>
        /// Wired to the relay port box. Every edit passes the parsed port to the SSL control, with
        /// 0 for text that is not a number.
        /// </summary>
        private void txtIspSmtpPort_TextChanged_1(object sender, EventArgs e)
        {
            uctlUseSslTls.PCurrentPort = PIspSmtpPortCurrent;
            SetDirtyState (true);
        }

        /// <summary>
        /// Tests the local listener with a plain SMTP connection, showing the listen-check
        /// instructions in the dialog.
        /// </summary>
        private void cmdCheckListen_Click(object sender, EventArgs e)
        {
            string strIP = GetListenOnAddress();
            // The "any address" choice is tested through the loopback address.
            if (string.IsNullOrEmpty(strIP)) strIP = "127.0.0.1";
            int intPort = PListenOnPort;
            if (intPort != 0)
            {
                var frmTryConnection = new frmTryConnection (this.FindForm ());
                frmTryConnection.MCheckStmpConnection(String.Empty, 
                                                      strIP, 
                                                      intPort, 
                                                      oclVBSmtpClient.SSLOption.NoSSL, false, string.Empty, string.Empty, moOptions, false, Resources.OUTGOING_CheckListenInstructions);
            }
        }

        /// <summary>
        /// The tag box is editable only while the option is ticked. The tag text itself is kept
        /// when the box is cleared.
        /// </summary>
        private void chkUseUniqueTag_CheckedChanged(object sender, EventArgs e)
        {
            txtUniqueTag.Enabled = chkUseUniqueTag.Checked;
            SetDirtyState(true);
        }


        #region Windows-Forms-Designer

        #region Vom Windows Form-Designer generierter Code

        /// <summary>
        /// Disposes the components container, which holds the tooltip, before the base disposal.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        /// <summary>
        /// Designer setup. It sets the initial values the rest of the class relies on: static size
        /// -1 in kB, automatic size selected, send tasks limited to 1 through 12, and the SSL
        /// control set to SMTP with NoSSL. It also connects each control's change event either to
        /// SetDirtySate_call or to its specific handler.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof (uctlOutgoing));
            lbEhloFQDN = new Label();
            txtEhloFQDN = new TextBox();
            groupMessageSize = new GroupBox();
            lbLeaveEmpty = new Label();
            uctlMaxSizeStatic = new uctlSizelimit();
            radioMaxSizeStatic = new RadioButton();
            lbOutgoingMaxSizeFromIsp = new Label();
            radioMaxSizeAuto = new RadioButton();
            cmdConfigureNamesRewrite = new Button();
            groupSortBeforeSending = new GroupBox();
            radioOutQByPriorityThenSize = new RadioButton();
            radioOutQByPriority = new RadioButton();
            radioOutQBySize = new RadioButton();
            radioOutQKeepOrder = new RadioButton();
            cmdOutQManage = new Button();
            groupMailSenders = new GroupBox();
            lbKnownSmtpAdresses = new Label();
            radioSenderOnlyKnown = new RadioButton();
            radioSenderAllowAny = new RadioButton();
            txtUniqueTag = new TextBox();
            chkUseUniqueTag = new CheckBox();
            chkSessionLogForUnknown = new CheckBox();
            groupNotifyDelay = new GroupBox();
            lbNotSentAfterHi = new Label();
            lbNotSentAfterNormal = new Label();
            lbNotSentAfterLo = new Label();
            uctlEditTemplate = new uctlDragButton();
            lbTemplates = new Label();
            cmbTemplateToEdit = new ComboBox();
            chkSubmissionNotification = new CheckBox();
            lbQedMsgDeletedAfterHours = new Label();
            lbHoursHi = new Label();
            numericNotifyForHigh = new NumericUpDown();
            lbHoursNormal = new Label();
            numericNotifyForNormal = new NumericUpDown();
            lbHoursLo = new Label();
            numericNotifyForLow = new NumericUpDown();
            groupArchive = new GroupBox();
            txtArchiveToSmtpRelay = new TextBox();
            cmbArchiveToRecipient = new ComboBox();
            radioArchiveOnRemote = new RadioButton();
            radioArchiveOnMailServer = new RadioButton();
            radioArchiveNone = new RadioButton();
            groupDisclaimer = new GroupBox();
            lbDisclaimerHelp = new Label();
            uctldragEditDisclaimerHtml = new uctlDragButton();
            uctldragEditDisclaimerPlain = new uctlDragButton();
            chkDisclaimer = new CheckBox();
            tabOutgoing = new TabControl();
            tabPageConnection = new TabPage();
            lbSwitchTab1 = new Label();
            cmdTryConnection = new Button();
            cmdMoreSmtpRelays = new Button();
            lbNotAllowed = new Label();
            lbHelpSendToWhenNotEnabled = new Label();
            groupSendTo = new GroupBox();
            cmdCheckSmtpCedentialsAvailability = new Button();
            chkUseSendersCredentials = new CheckBox();
            uctlPassword = new uctlPassword();
            lbPassword = new Label();
            txtUsername = new TextBox();
            lbUsername = new Label();
            chkRequiresLogin = new CheckBox();
            txtIspSmtpPort = new TextBox();
            lbSmtpRelayPort = new Label();
            uctlUseSslTls = new uctlSSL();
            txtIspSmtp = new TextBox();
            lbSmtpRelayHost = new Label();
            radioSendToRelay = new RadioButton();
            chkUseTlsWhenSupported = new CheckBox();
            radioSendDirectly = new RadioButton();
            groupAcceptConnections = new GroupBox();
            radioListenToMailserverOnly = new RadioButton();
            radioListenToAny = new RadioButton();
            groupListenOn = new GroupBox();
            cmdCheckListen = new Button();
            txtListenOnPort = new TextBox();
            cmbListenOnAddress = new ComboBox();
            chkTakeCare = new CheckBox();
            tabPageQueue = new TabPage();
            lbSmtpSendTasks = new Label();
            numericSmtpSendTasks = new NumericUpDown();
            lbSwitchTab2 = new Label();
            tabPageMessages = new TabPage();
            lbSwitchTab3 = new Label();
            toolTip = new ToolTip(components);
            groupMessageSize.SuspendLayout();
            groupSortBeforeSending.SuspendLayout();
            groupMailSenders.SuspendLayout();
            groupNotifyDelay.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(numericNotifyForHigh)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(numericNotifyForNormal)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(numericNotifyForLow)).BeginInit();
            groupArchive.SuspendLayout();
            groupDisclaimer.SuspendLayout();
            tabOutgoing.SuspendLayout();
            tabPageConnection.SuspendLayout();
            groupSendTo.SuspendLayout();
            groupAcceptConnections.SuspendLayout();
            groupListenOn.SuspendLayout();
            tabPageQueue.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(numericSmtpSendTasks)).BeginInit();
            tabPageMessages.SuspendLayout();
            SuspendLayout();
            // 
            // lbEhloFQDN
            // 
            resources.ApplyResources(lbEhloFQDN, "lbEhloFQDN");
            lbEhloFQDN.Name = "lbEhloFQDN";
            // 
            // txtEhloFQDN
            // 
            txtEhloFQDN.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(txtEhloFQDN, "txtEhloFQDN");
            txtEhloFQDN.Name = "txtEhloFQDN";
            toolTip.SetToolTip(txtEhloFQDN, resources.GetString("txtEhloFQDN.ToolTip"));
            txtEhloFQDN.TextChanged += SetDirtySate_call;
            // 
            // groupMessageSize
            // 
            resources.ApplyResources(groupMessageSize, "groupMessageSize");
            groupMessageSize.BackColor = Color.Transparent;
            groupMessageSize.Controls.Add(lbLeaveEmpty);
            groupMessageSize.Controls.Add(uctlMaxSizeStatic);
            groupMessageSize.Controls.Add(radioMaxSizeStatic);
            groupMessageSize.Controls.Add(lbOutgoingMaxSizeFromIsp);
            groupMessageSize.Controls.Add(radioMaxSizeAuto);
            groupMessageSize.Name = "groupMessageSize";
            groupMessageSize.TabStop = false;
            groupMessageSize.Paint += groupbox_Paint;
            // 
            // lbLeaveEmpty
            // 
            resources.ApplyResources(lbLeaveEmpty, "lbLeaveEmpty");
            lbLeaveEmpty.Name = "lbLeaveEmpty";
            // 
            // uctlMaxSizeStatic
            // 
            resources.ApplyResources(uctlMaxSizeStatic, "uctlMaxSizeStatic");
            uctlMaxSizeStatic.Name = "uctlMaxSizeStatic";
            uctlMaxSizeStatic.PAllowEmpty = true;
            uctlMaxSizeStatic.PUnit = "kB";
            uctlMaxSizeStatic.PValue = -1;
            uctlMaxSizeStatic.Value_Changed += SetDirtySate_call;
            // 
            // radioMaxSizeStatic
            // 
            resources.ApplyResources(radioMaxSizeStatic, "radioMaxSizeStatic");
            radioMaxSizeStatic.Name = "radioMaxSizeStatic";
            radioMaxSizeStatic.UseVisualStyleBackColor = true;
            radioMaxSizeStatic.CheckedChanged += MaxMsgSize_CheckedChanged;
            // 
            // lbOutgoingMaxSizeFromIsp
            // 
            resources.ApplyResources(lbOutgoingMaxSizeFromIsp, "lbOutgoingMaxSizeFromIsp");
            lbOutgoingMaxSizeFromIsp.Name = "lbOutgoingMaxSizeFromIsp";
            // 
            // radioMaxSizeAuto
            // 
            resources.ApplyResources(radioMaxSizeAuto, "radioMaxSizeAuto");
            radioMaxSizeAuto.Checked = true;
            radioMaxSizeAuto.Name = "radioMaxSizeAuto";
            radioMaxSizeAuto.TabStop = true;
            radioMaxSizeAuto.UseVisualStyleBackColor = true;
            radioMaxSizeAuto.CheckedChanged += MaxMsgSize_CheckedChanged;
            // 
            // cmdConfigureNamesRewrite
            // 
            resources.ApplyResources(cmdConfigureNamesRewrite, "cmdConfigureNamesRewrite");
            cmdConfigureNamesRewrite.Name = "cmdConfigureNamesRewrite";
            cmdConfigureNamesRewrite.UseVisualStyleBackColor = true;
            cmdConfigureNamesRewrite.Click += new EventHandler(cmdConfigureNamesRewrite_Click);
            // 
            // groupSortBeforeSending
            // 
            resources.ApplyResources(groupSortBeforeSending, "groupSortBeforeSending");
            groupSortBeforeSending.BackColor = Color.Transparent;
            groupSortBeforeSending.Controls.Add(radioOutQByPriorityThenSize);
            groupSortBeforeSending.Controls.Add(radioOutQByPriority);
            groupSortBeforeSending.Controls.Add(radioOutQBySize);
            groupSortBeforeSending.Controls.Add(radioOutQKeepOrder);
            groupSortBeforeSending.FlatStyle = FlatStyle.Flat;
            groupSortBeforeSending.Name = "groupSortBeforeSending";
            groupSortBeforeSending.TabStop = false;
            groupSortBeforeSending.Paint += groupbox_Paint;
            // 
            // radioOutQByPriorityThenSize
            // 
            resources.ApplyResources(radioOutQByPriorityThenSize, "radioOutQByPriorityThenSize");
            radioOutQByPriorityThenSize.Name = "radioOutQByPriorityThenSize";
            radioOutQByPriorityThenSize.TabStop = true;
            radioOutQByPriorityThenSize.UseVisualStyleBackColor = true;
            radioOutQByPriorityThenSize.CheckedChanged += SetDirtySate_call;
            // 
            // radioOutQByPriority
            // 
            resources.ApplyResources(radioOutQByPriority, "radioOutQByPriority");
            radioOutQByPriority.Name = "radioOutQByPriority";
            radioOutQByPriority.TabStop = true;
            radioOutQByPriority.UseVisualStyleBackColor = true;
            radioOutQByPriority.CheckedChanged += SetDirtySate_call;
            // 
            // radioOutQBySize
            // 
            resources.ApplyResources(radioOutQBySize, "radioOutQBySize");
            radioOutQBySize.Name = "radioOutQBySize";
            radioOutQBySize.TabStop = true;
            radioOutQBySize.UseVisualStyleBackColor = true;
            radioOutQBySize.CheckedChanged += SetDirtySate_call;
            // 
            // radioOutQKeepOrder
            // 
            resources.ApplyResources(radioOutQKeepOrder, "radioOutQKeepOrder");
            radioOutQKeepOrder.Name = "radioOutQKeepOrder";
            radioOutQKeepOrder.TabStop = true;
            radioOutQKeepOrder.UseVisualStyleBackColor = true;
            radioOutQKeepOrder.CheckedChanged += SetDirtySate_call;
            // 
            // cmdOutQManage
            // 
            resources.ApplyResources(cmdOutQManage, "cmdOutQManage");
            cmdOutQManage.Name = "cmdOutQManage";
            cmdOutQManage.UseVisualStyleBackColor = true;
            cmdOutQManage.Click += new EventHandler(cmdOutQManage_Click);
            // 
            // groupMailSenders
            // 
            resources.ApplyResources(groupMailSenders, "groupMailSenders");
            groupMailSenders.BackColor = Color.Transparent;
            groupMailSenders.Controls.Add(lbKnownSmtpAdresses);
            groupMailSenders.Controls.Add(radioSenderOnlyKnown);
            groupMailSenders.Controls.Add(radioSenderAllowAny);
            groupMailSenders.Controls.Add(txtUniqueTag);
            groupMailSenders.Controls.Add(chkUseUniqueTag);
            groupMailSenders.Controls.Add(cmdConfigureNamesRewrite);
            groupMailSenders.Controls.Add(chkSessionLogForUnknown);
            groupMailSenders.Name = "groupMailSenders";
            groupMailSenders.TabStop = false;
            groupMailSenders.Paint += groupbox_Paint;
            // 
            // lbKnownSmtpAdresses
            // 
            resources.ApplyResources(lbKnownSmtpAdresses, "lbKnownSmtpAdresses");
            lbKnownSmtpAdresses.Name = "lbKnownSmtpAdresses";
            // 
            // radioSenderOnlyKnown
            // 
            resources.ApplyResources(radioSenderOnlyKnown, "radioSenderOnlyKnown");
            radioSenderOnlyKnown.Name = "radioSenderOnlyKnown";
            radioSenderOnlyKnown.TabStop = true;
            radioSenderOnlyKnown.UseVisualStyleBackColor = true;
            radioSenderOnlyKnown.CheckedChanged += SetDirtySate_call;
            // 
            // radioSenderAllowAny
            // 
            resources.ApplyResources(radioSenderAllowAny, "radioSenderAllowAny");
            radioSenderAllowAny.Name = "radioSenderAllowAny";
            radioSenderAllowAny.TabStop = true;
            radioSenderAllowAny.UseVisualStyleBackColor = true;
            radioSenderAllowAny.CheckedChanged += SetDirtySate_call;
            // 
            // txtUniqueTag
            // 
            txtUniqueTag.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(txtUniqueTag, "txtUniqueTag");
            txtUniqueTag.Name = "txtUniqueTag";
            // 
            // chkUseUniqueTag
            // 
            resources.ApplyResources(chkUseUniqueTag, "chkUseUniqueTag");
            chkUseUniqueTag.Name = "chkUseUniqueTag";
            chkUseUniqueTag.UseVisualStyleBackColor = true;
            chkUseUniqueTag.CheckedChanged += chkUseUniqueTag_CheckedChanged;
            // 
            // chkSessionLogForUnknown
            // 
            resources.ApplyResources(chkSessionLogForUnknown, "chkSessionLogForUnknown");
            chkSessionLogForUnknown.Name = "chkSessionLogForUnknown";
            chkSessionLogForUnknown.UseVisualStyleBackColor = true;
            chkSessionLogForUnknown.CheckedChanged += SetDirtySate_call;
            // 
            // groupNotifyDelay
            // 
            resources.ApplyResources(groupNotifyDelay, "groupNotifyDelay");
            groupNotifyDelay.BackColor = Color.Transparent;
            groupNotifyDelay.Controls.Add(lbNotSentAfterHi);
            groupNotifyDelay.Controls.Add(lbNotSentAfterNormal);
            groupNotifyDelay.Controls.Add(lbNotSentAfterLo);

            groupNotifyDelay.Controls.Add(uctlEditTemplate);
            groupNotifyDelay.Controls.Add(lbTemplates);
            groupNotifyDelay.Controls.Add(cmbTemplateToEdit);
            groupNotifyDelay.Controls.Add(chkSubmissionNotification);
            groupNotifyDelay.Controls.Add(lbQedMsgDeletedAfterHours);
            groupNotifyDelay.Controls.Add(lbHoursHi);
            groupNotifyDelay.Controls.Add(numericNotifyForHigh);
            groupNotifyDelay.Controls.Add(lbHoursNormal);
            groupNotifyDelay.Controls.Add(numericNotifyForNormal);
            groupNotifyDelay.Controls.Add(lbHoursLo);
            groupNotifyDelay.Controls.Add(numericNotifyForLow);
            groupNotifyDelay.FlatStyle = FlatStyle.Flat;
            groupNotifyDelay.Name = "groupNotifyDelay";
            groupNotifyDelay.TabStop = false;
            groupNotifyDelay.Paint += groupbox_Paint;
            // 
            // lbNotSentAfterHi
            // 
            resources.ApplyResources(lbNotSentAfterHi, "lbNotSentAfterHi");
            lbNotSentAfterHi.Name = "lbNotSentAfterHi";
            // 
            // lbNotSentAfterNormal
            // 
            resources.ApplyResources(lbNotSentAfterNormal, "lbNotSentAfterNormal");
            lbNotSentAfterNormal.Name = "lbNotSentAfterNormal";
            // 
            // lbNotSentAfterLo
            // 
            resources.ApplyResources(lbNotSentAfterLo, "lbNotSentAfterLo");
            lbNotSentAfterLo.Name = "lbNotSentAfterLo";
            // 
            // uctlEditTemplate
            // 
            resources.ApplyResources(uctlEditTemplate, "uctlEditTemplate");
            uctlEditTemplate.Name = "uctlEditTemplate";
            uctlEditTemplate.PfAlwaysUseTxtAssociation = false;
            uctlEditTemplate.PstrPathToFileToEdit = null;
            uctlEditTemplate.PstrToolTip = "";
            // 
            // lbTemplates
            // 
            resources.ApplyResources(lbTemplates, "lbTemplates");
            lbTemplates.Name = "lbTemplates";
            // 
            // cmbTemplateToEdit
            // 
            resources.ApplyResources(cmbTemplateToEdit, "cmbTemplateToEdit");
            cmbTemplateToEdit.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbTemplateToEdit.FormattingEnabled = true;
            cmbTemplateToEdit.Name = "cmbTemplateToEdit";
            cmbTemplateToEdit.SelectedIndexChanged += cmbTemplateToEdit_SelectedIndexChanged;
            // 
            // chkSubmissionNotification
            // 
            resources.ApplyResources(chkSubmissionNotification, "chkSubmissionNotification");
            chkSubmissionNotification.Name = "chkSubmissionNotification";
            chkSubmissionNotification.UseVisualStyleBackColor = true;
            chkSubmissionNotification.CheckedChanged += SetDirtySate_call;
            // 
            // lbQedMsgDeletedAfterHours
            // 
            resources.ApplyResources(lbQedMsgDeletedAfterHours, "lbQedMsgDeletedAfterHours");
            lbQedMsgDeletedAfterHours.Name = "lbQedMsgDeletedAfterHours";
            // 
            // lbHoursHi
            // 
            resources.ApplyResources(lbHoursHi, "lbHoursHi");
            lbHoursHi.Name = "lbHoursHi";
            // 
            // numericNotifyForHigh
            // 
            numericNotifyForHigh.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(numericNotifyForHigh, "numericNotifyForHigh");
            numericNotifyForHigh.Name = "numericNotifyForHigh";
            numericNotifyForHigh.ValueChanged += SetDirtySate_call;
            // 
            // lbHoursNormal
            // 
            resources.ApplyResources(lbHoursNormal, "lbHoursNormal");
            lbHoursNormal.Name = "lbHoursNormal";
            // 
            // numericNotifyForNormal
            // 
            numericNotifyForNormal.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(numericNotifyForNormal, "numericNotifyForNormal");
            numericNotifyForNormal.Name = "numericNotifyForNormal";
            numericNotifyForNormal.ValueChanged += numericNotifyForNormal_ValueChanged;
            // 
            // lbHoursLo
            // 
            resources.ApplyResources(lbHoursLo, "lbHoursLo");
            lbHoursLo.Name = "lbHoursLo";
            // 
            // numericNotifyForLow
            // 
            numericNotifyForLow.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(numericNotifyForLow, "numericNotifyForLow");
            numericNotifyForLow.Name = "numericNotifyForLow";
            numericNotifyForLow.ValueChanged += SetDirtySate_call;
            // 
            // groupArchive
            // 
            resources.ApplyResources(groupArchive, "groupArchive");
            groupArchive.BackColor = Color.Transparent;
            groupArchive.Controls.Add(txtArchiveToSmtpRelay);
            groupArchive.Controls.Add(cmbArchiveToRecipient);
            groupArchive.Controls.Add(radioArchiveOnRemote);
            groupArchive.Controls.Add(radioArchiveOnMailServer);
            groupArchive.Controls.Add(radioArchiveNone);

            groupArchive.Name = "groupArchive";
            groupArchive.TabStop = false;
            groupArchive.Paint += groupbox_Paint;
            // 
            // txtArchiveToSmtpRelay
            // 
            resources.ApplyResources(txtArchiveToSmtpRelay, "txtArchiveToSmtpRelay");
            txtArchiveToSmtpRelay.Name = "txtArchiveToSmtpRelay";
            txtArchiveToSmtpRelay.TextChanged += SetDirtySate_call;
            // 
            // cmbArchiveToRecipient
            // 
            resources.ApplyResources(cmbArchiveToRecipient, "cmbArchiveToRecipient");
            cmbArchiveToRecipient.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbArchiveToRecipient.FormattingEnabled = true;
            cmbArchiveToRecipient.Name = "cmbArchiveToRecipient";
            cmbArchiveToRecipient.SelectedIndexChanged += SetDirtySate_call;
            // 
            // radioArchiveOnRemote
            // 
            resources.ApplyResources(radioArchiveOnRemote, "radioArchiveOnRemote");
            radioArchiveOnRemote.Name = "radioArchiveOnRemote";
            radioArchiveOnRemote.TabStop = true;
            radioArchiveOnRemote.UseVisualStyleBackColor = true;
            radioArchiveOnRemote.CheckedChanged += ArchiveOptions_CheckdChanged;
            // 
            // radioArchiveOnMailServer
            // 
            resources.ApplyResources(radioArchiveOnMailServer, "radioArchiveOnMailServer");
            radioArchiveOnMailServer.Name = "radioArchiveOnMailServer";
            radioArchiveOnMailServer.TabStop = true;
            radioArchiveOnMailServer.UseVisualStyleBackColor = true;
            radioArchiveOnMailServer.CheckedChanged += ArchiveOptions_CheckdChanged;
            // 
            // radioArchiveNone
            // 
            resources.ApplyResources(radioArchiveNone, "radioArchiveNone");
            radioArchiveNone.Name = "radioArchiveNone";
            radioArchiveNone.TabStop = true;
            radioArchiveNone.UseVisualStyleBackColor = true;
            radioArchiveNone.CheckedChanged += ArchiveOptions_CheckdChanged;

            // 
            // groupDisclaimer
            // 
            resources.ApplyResources(groupDisclaimer, "groupDisclaimer");
            groupDisclaimer.BackColor = Color.Transparent;
            groupDisclaimer.Controls.Add(lbDisclaimerHelp);
            groupDisclaimer.Controls.Add(uctldragEditDisclaimerHtml);
            groupDisclaimer.Controls.Add(uctldragEditDisclaimerPlain);
            groupDisclaimer.Controls.Add(chkDisclaimer);
            groupDisclaimer.Name = "groupDisclaimer";
            groupDisclaimer.TabStop = false;
            groupDisclaimer.Paint += groupbox_Paint;
            // 
            // lbDisclaimerHelp
            // 
            resources.ApplyResources(lbDisclaimerHelp, "lbDisclaimerHelp");
            lbDisclaimerHelp.Name = "lbDisclaimerHelp";
            // 
            // uctldragEditDisclaimerHtml
            // 
            resources.ApplyResources(uctldragEditDisclaimerHtml, "uctldragEditDisclaimerHtml");
            uctldragEditDisclaimerHtml.Name = "uctldragEditDisclaimerHtml";
            uctldragEditDisclaimerHtml.PfAlwaysUseTxtAssociation = true;
            uctldragEditDisclaimerHtml.PstrPathToFileToEdit = null;
            uctldragEditDisclaimerHtml.PstrToolTip = "";
            // 
            // uctldragEditDisclaimerPlain
            // 
            resources.ApplyResources(uctldragEditDisclaimerPlain, "uctldragEditDisclaimerPlain");
            uctldragEditDisclaimerPlain.Name = "uctldragEditDisclaimerPlain";
            uctldragEditDisclaimerPlain.PfAlwaysUseTxtAssociation = false;
            uctldragEditDisclaimerPlain.PstrPathToFileToEdit = null;
            uctldragEditDisclaimerPlain.PstrToolTip = "";
            // 
            // chkDisclaimer
            // 
            resources.ApplyResources(chkDisclaimer, "chkDisclaimer");
            chkDisclaimer.Name = "chkDisclaimer";
            chkDisclaimer.UseVisualStyleBackColor = true;
            chkDisclaimer.CheckedChanged += chkDisclaimer_CheckedChanged;
            // 
            // tabOutgoing
            // 
            tabOutgoing.Controls.Add(tabPageConnection);
            tabOutgoing.Controls.Add(tabPageQueue);
            tabOutgoing.Controls.Add(tabPageMessages);
            resources.ApplyResources(tabOutgoing, "tabOutgoing");
            tabOutgoing.Name = "tabOutgoing";
            tabOutgoing.SelectedIndex = 0;
            tabOutgoing.DrawItem += tabOutgoing_DrawItem;
            tabOutgoing.Resize += tabOutgoing_Resize;
            // 
            // tabPageConnection
            // 
            tabPageConnection.BackColor = Color.White;
            tabPageConnection.Controls.Add(lbSwitchTab1);
            tabPageConnection.Controls.Add(cmdTryConnection);
            tabPageConnection.Controls.Add(cmdMoreSmtpRelays);
            tabPageConnection.Controls.Add(lbNotAllowed);
            tabPageConnection.Controls.Add(lbHelpSendToWhenNotEnabled);
            tabPageConnection.Controls.Add(groupSendTo);
            tabPageConnection.Controls.Add(groupAcceptConnections);
            tabPageConnection.Controls.Add(groupListenOn);
            tabPageConnection.Controls.Add(chkTakeCare);
            tabPageConnection.Controls.Add(lbEhloFQDN);
            tabPageConnection.Controls.Add(txtEhloFQDN);
            resources.ApplyResources(tabPageConnection, "tabPageConnection");
            tabPageConnection.Name = "tabPageConnection";
            // 
            // lbSwitchTab1
            // 
            lbSwitchTab1.BackColor = Color.Transparent;
            resources.ApplyResources(lbSwitchTab1, "lbSwitchTab1");
            lbSwitchTab1.Name = "lbSwitchTab1";
            // 
            // cmdTryConnection
            // 
            resources.ApplyResources(cmdTryConnection, "cmdTryConnection");
            cmdTryConnection.Name = "cmdTryConnection";
            cmdTryConnection.UseVisualStyleBackColor = true;
            cmdTryConnection.Click += cmdTryConnection_Click;
            // 
            // cmdMoreSmtpRelays
            // 
            resources.ApplyResources(cmdMoreSmtpRelays, "cmdMoreSmtpRelays");
            cmdMoreSmtpRelays.Name = "cmdMoreSmtpRelays";
            cmdMoreSmtpRelays.UseVisualStyleBackColor = true;
            cmdMoreSmtpRelays.Click += cmdMoreSmtpRelays_Click;
            // 
            // lbNotAllowed
            // 
            resources.ApplyResources(lbNotAllowed, "lbNotAllowed");
            lbNotAllowed.BackColor = Color.Khaki;
            lbNotAllowed.BorderStyle = BorderStyle.FixedSingle;
            lbNotAllowed.Name = "lbNotAllowed";
            // 
            // lbHelpSendToWhenNotEnabled
            // 
            resources.ApplyResources(lbHelpSendToWhenNotEnabled, "lbHelpSendToWhenNotEnabled");
            lbHelpSendToWhenNotEnabled.Name = "lbHelpSendToWhenNotEnabled";
            // 
            // groupSendTo
            // 
            resources.ApplyResources(groupSendTo, "groupSendTo");
            groupSendTo.BackColor = Color.Transparent;
            groupSendTo.Controls.Add(cmdCheckSmtpCedentialsAvailability);
            groupSendTo.Controls.Add(chkUseSendersCredentials);
            groupSendTo.Controls.Add(uctlPassword);
            groupSendTo.Controls.Add(lbPassword);
            groupSendTo.Controls.Add(txtUsername);
            groupSendTo.Controls.Add(lbUsername);
            groupSendTo.Controls.Add(chkRequiresLogin);
            groupSendTo.Controls.Add(txtIspSmtpPort);
            groupSendTo.Controls.Add(lbSmtpRelayPort);
            groupSendTo.Controls.Add(uctlUseSslTls);
            groupSendTo.Controls.Add(txtIspSmtp);
            groupSendTo.Controls.Add(lbSmtpRelayHost);
            groupSendTo.Controls.Add(radioSendToRelay);
            groupSendTo.Controls.Add(chkUseTlsWhenSupported);
            groupSendTo.Controls.Add(radioSendDirectly);
            groupSendTo.FlatStyle = FlatStyle.Flat;
            groupSendTo.Name = "groupSendTo";
            groupSendTo.TabStop = false;
            groupSendTo.Paint += groupbox_Paint;
            // 
            // cmdCheckSmtpCedentialsAvailability
            // 
            resources.ApplyResources(cmdCheckSmtpCedentialsAvailability, "cmdCheckSmtpCedentialsAvailability");
            cmdCheckSmtpCedentialsAvailability.Name = "cmdCheckSmtpCedentialsAvailability";
            cmdCheckSmtpCedentialsAvailability.UseVisualStyleBackColor = true;
            cmdCheckSmtpCedentialsAvailability.Click += cmdCheckSmtpCedentialsAvailability_Click;
            // 
            // chkUseSendersCredentials
            // 
            resources.ApplyResources(chkUseSendersCredentials, "chkUseSendersCredentials");
            chkUseSendersCredentials.Name = "chkUseSendersCredentials";
            chkUseSendersCredentials.UseVisualStyleBackColor = true;
            chkUseSendersCredentials.CheckedChanged += chkUseSendersCredentials_CheckedChanged;
            // 
            // uctlPassword
            // 
            resources.ApplyResources(uctlPassword, "uctlPassword");
            uctlPassword.BackColor = Color.White;
            uctlPassword.Name = "uctlPassword";
            uctlPassword.Text_Changed += SetDirtySate_call;
            // 
            // lbPassword
            // 
            resources.ApplyResources(lbPassword, "lbPassword");
            lbPassword.Name = "lbPassword";
            // 
            // txtUsername
            // 
            txtUsername.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(txtUsername, "txtUsername");
            txtUsername.Name = "txtUsername";
            txtUsername.TextChanged += SetDirtySate_call;
            // 
            // lbUsername
            // 
            resources.ApplyResources(lbUsername, "lbUsername");
            lbUsername.Name = "lbUsername";
            // 
            // chkRequiresLogin
            // 
            resources.ApplyResources(chkRequiresLogin, "chkRequiresLogin");
            chkRequiresLogin.Name = "chkRequiresLogin";
            chkRequiresLogin.UseVisualStyleBackColor = true;
            chkRequiresLogin.CheckedChanged += chkRequiresLogin_CheckedChanged;
            // 
            // txtIspSmtpPort
            // 
            txtIspSmtpPort.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(txtIspSmtpPort, "txtIspSmtpPort");
            txtIspSmtpPort.Name = "txtIspSmtpPort";
            txtIspSmtpPort.TextChanged += txtIspSmtpPort_TextChanged_1;
            // 
            // lbSmtpRelayPort
            // 
            resources.ApplyResources(lbSmtpRelayPort, "lbSmtpRelayPort");
            lbSmtpRelayPort.BackColor = Color.Transparent;
            lbSmtpRelayPort.Name = "lbSmtpRelayPort";
            // 
            // uctlUseSslTls
            // 
            uctlUseSslTls.BackColor = Color.White;
            resources.ApplyResources(uctlUseSslTls, "uctlUseSslTls");
            uctlUseSslTls.Name = "uctlUseSslTls";
            uctlUseSslTls.PCurrentPort = 0;
            uctlUseSslTls.PfNotSelected = false;
            uctlUseSslTls.PProtocol = oclConfig.oeMailProtocol.SMTP;
            uctlUseSslTls.PSelectedOption = oclVBSmtpClient.SSLOption.NoSSL;
            uctlUseSslTls.SettingsChanged += SetDirtySate_call;
            uctlUseSslTls.Change_Port += uctlUseSslTls_Change_Port;
            // 
            // txtIspSmtp
            // 
            txtIspSmtp.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(txtIspSmtp, "txtIspSmtp");
            txtIspSmtp.Name = "txtIspSmtp";
            txtIspSmtp.TextChanged += SetDirtySate_call;
            // 
            // lbSmtpRelayHost
            // 
            resources.ApplyResources(lbSmtpRelayHost, "lbSmtpRelayHost");
            lbSmtpRelayHost.BackColor = Color.Transparent;
            lbSmtpRelayHost.Name = "lbSmtpRelayHost";
            // 
            // radioSendToRelay
            // 
            resources.ApplyResources(radioSendToRelay, "radioSendToRelay");
            radioSendToRelay.BackColor = Color.Transparent;
            radioSendToRelay.Name = "radioSendToRelay";
            radioSendToRelay.TabStop = true;
            radioSendToRelay.UseVisualStyleBackColor = false;
            radioSendToRelay.CheckedChanged += optSendTo_CheckedChanged;
            // 
            // chkUseTlsWhenSupported
            // 
            resources.ApplyResources(chkUseTlsWhenSupported, "chkUseTlsWhenSupported");
            chkUseTlsWhenSupported.BackColor = Color.Transparent;
            chkUseTlsWhenSupported.Name = "chkUseTlsWhenSupported";
            chkUseTlsWhenSupported.UseVisualStyleBackColor = false;
            chkUseTlsWhenSupported.CheckedChanged += SetDirtySate_call;
            // 
            // radioSendDirectly
            // 
            resources.ApplyResources(radioSendDirectly, "radioSendDirectly");
            radioSendDirectly.BackColor = Color.Transparent;
            radioSendDirectly.Name = "radioSendDirectly";
            radioSendDirectly.TabStop = true;
            radioSendDirectly.UseVisualStyleBackColor = false;
            radioSendDirectly.CheckedChanged += optSendTo_CheckedChanged;
            // 
            // groupAcceptConnections
            // 
            resources.ApplyResources(groupAcceptConnections, "groupAcceptConnections");
            groupAcceptConnections.BackColor = Color.Transparent;
            groupAcceptConnections.Controls.Add(radioListenToMailserverOnly);
            groupAcceptConnections.Controls.Add(radioListenToAny);
            groupAcceptConnections.Name = "groupAcceptConnections";
            groupAcceptConnections.TabStop = false;
            groupAcceptConnections.Paint += groupbox_Paint;
            // 
            // radioListenToMailserverOnly
            // 
            resources.ApplyResources(radioListenToMailserverOnly, "radioListenToMailserverOnly");
            radioListenToMailserverOnly.BackColor = Color.Transparent;
            radioListenToMailserverOnly.Name = "radioListenToMailserverOnly";
            radioListenToMailserverOnly.TabStop = true;
            radioListenToMailserverOnly.UseVisualStyleBackColor = false;
            radioListenToMailserverOnly.CheckedChanged += SetDirtySate_call;
            // 
            // radioListenToAny
            // 
            resources.ApplyResources(radioListenToAny, "radioListenToAny");
            radioListenToAny.BackColor = Color.Transparent;
            radioListenToAny.Name = "radioListenToAny";
            radioListenToAny.TabStop = true;
            radioListenToAny.UseVisualStyleBackColor = false;
            radioListenToAny.CheckedChanged += SetDirtySate_call;
            // 
            // groupListenOn
            // 
            resources.ApplyResources(groupListenOn, "groupListenOn");
            groupListenOn.BackColor = Color.Transparent;
            groupListenOn.Controls.Add(cmdCheckListen);
            groupListenOn.Controls.Add(txtListenOnPort);
            groupListenOn.Controls.Add(cmbListenOnAddress);
            groupListenOn.FlatStyle = FlatStyle.Flat;
            groupListenOn.Name = "groupListenOn";
            groupListenOn.TabStop = false;
            groupListenOn.Paint += groupbox_Paint;
            // 
            // cmdCheckListen
            // 
            resources.ApplyResources(cmdCheckListen, "cmdCheckListen");
            cmdCheckListen.Name = "cmdCheckListen";
            toolTip.SetToolTip(cmdCheckListen, resources.GetString("cmdCheckListen.ToolTip"));
            cmdCheckListen.UseVisualStyleBackColor = true;
            cmdCheckListen.Click += cmdCheckListen_Click;
            // 
            // txtListenOnPort
            // 
            txtListenOnPort.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(txtListenOnPort, "txtListenOnPort");
            txtListenOnPort.Name = "txtListenOnPort";
            txtListenOnPort.TextChanged += SetDirtySate_call;
            // 
            // cmbListenOnAddress
            // 
            cmbListenOnAddress.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbListenOnAddress.FormattingEnabled = true;
            resources.ApplyResources(cmbListenOnAddress, "cmbListenOnAddress");
            cmbListenOnAddress.Name = "cmbListenOnAddress";
            cmbListenOnAddress.SelectedIndexChanged += SetDirtySate_call;
            // 
            // chkTakeCare
            // 
            resources.ApplyResources(chkTakeCare, "chkTakeCare");
            chkTakeCare.Name = "chkTakeCare";
            chkTakeCare.UseVisualStyleBackColor = true;
            chkTakeCare.CheckedChanged += chkTakeCare_CheckedChanged;
            // 
            // tabPageQueue
            // 
            tabPageQueue.BackColor = Color.White;
            tabPageQueue.Controls.Add(lbSmtpSendTasks);
            tabPageQueue.Controls.Add(numericSmtpSendTasks);
            tabPageQueue.Controls.Add(lbSwitchTab2);
            tabPageQueue.Controls.Add(cmdOutQManage);
            tabPageQueue.Controls.Add(groupSortBeforeSending);
            tabPageQueue.Controls.Add(groupNotifyDelay);
            resources.ApplyResources(tabPageQueue, "tabPageQueue");
            tabPageQueue.Name = "tabPageQueue";
            // 
            // lbSmtpSendTasks
            // 
            resources.ApplyResources(lbSmtpSendTasks, "lbSmtpSendTasks");
            lbSmtpSendTasks.Name = "lbSmtpSendTasks";
            // 
            // numericSmtpSendTasks
            // 
            numericSmtpSendTasks.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(numericSmtpSendTasks, "numericSmtpSendTasks");
            numericSmtpSendTasks.Maximum = new decimal(new int[] {12, 0, 0, 0});
            numericSmtpSendTasks.Minimum = new decimal(new int[] {1, 0, 0, 0});
            numericSmtpSendTasks.Name = "numericSmtpSendTasks";
            numericSmtpSendTasks.Value = new decimal(new int[] {1, 0, 0, 0});
            numericSmtpSendTasks.ValueChanged += SetDirtySate_call;
            // 
            // lbSwitchTab2
            // 
            lbSwitchTab2.BackColor = Color.Transparent;
            resources.ApplyResources(lbSwitchTab2, "lbSwitchTab2");
            lbSwitchTab2.Name = "lbSwitchTab2";
            // 
            // tabPageMessages
            // 
            tabPageMessages.BackColor = Color.White;
            tabPageMessages.Controls.Add(lbSwitchTab3);
            tabPageMessages.Controls.Add(groupMessageSize);
            tabPageMessages.Controls.Add(groupDisclaimer);
            tabPageMessages.Controls.Add(groupMailSenders);
            tabPageMessages.Controls.Add(groupArchive);
            resources.ApplyResources(tabPageMessages, "tabPageMessages");
            tabPageMessages.Name = "tabPageMessages";
            // 
            // lbSwitchTab3
            // 
            lbSwitchTab3.BackColor = Color.Transparent;
            resources.ApplyResources(lbSwitchTab3, "lbSwitchTab3");
            lbSwitchTab3.Name = "lbSwitchTab3";
            // 
            // $this
            // 
            resources.ApplyResources(this, "$this");
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.White;
            Controls.Add(tabOutgoing);
            MinimumSize = new Size(568, 490);
            Name = "uctlOutgoing";
            groupMessageSize.ResumeLayout(false);
            groupMessageSize.PerformLayout();
            groupSortBeforeSending.ResumeLayout(false);
            groupSortBeforeSending.PerformLayout();
            groupMailSenders.ResumeLayout(false);
            groupMailSenders.PerformLayout();
            groupNotifyDelay.ResumeLayout(false);
            groupNotifyDelay.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(numericNotifyForHigh)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(numericNotifyForNormal)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(numericNotifyForLow)).EndInit();
            groupArchive.ResumeLayout(false);
            groupArchive.PerformLayout();
            groupDisclaimer.ResumeLayout(false);
            groupDisclaimer.PerformLayout();
            tabOutgoing.ResumeLayout(false);
            tabPageConnection.ResumeLayout(false);
            tabPageConnection.PerformLayout();
            groupSendTo.ResumeLayout(false);
            groupSendTo.PerformLayout();
            groupAcceptConnections.ResumeLayout(false);
            groupAcceptConnections.PerformLayout();
            groupListenOn.ResumeLayout(false);
            groupListenOn.PerformLayout();
            tabPageQueue.ResumeLayout(false);
            tabPageQueue.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(numericSmtpSendTasks)).EndInit();
            tabPageMessages.ResumeLayout(false);
            ResumeLayout(false);
        }
        #endregion

        #endregion

    }

}
