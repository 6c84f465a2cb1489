/*
 * Wizard page that edits the outgoing-mail part of the shared WizardHost.CWizConfig. It covers
 * whether outgoing mail is handled at all, whether it goes by direct DNS or through an SMTP relay,
 * and the relay's port, SSL option and login. Load copies POutgoing into the controls and Save
 * copies them back. PageValid checks the choices in a fixed order and leaves the reason in
 * mstrValidationMessage, which both ValidationMessage and the Try connection button read.
 * radioSmarthost_CheckedChanged reads moWizConfig, so Load must have run before that radio
 * changes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using TalneFen;
using RenroLin;
using Lannetra.Config.Utility;
using PmgResources.Properties;
using GenUtilB;
using GenUtilC;

namespace Lannetra.Config.Wizard
{
    public class uctl03Outgoing : UserControl, IWizardPage
    {

    #region Interface to WizardHost
        public UserControl Content
        {
            get
            {
                return this;
            }
        }
    #endregion

    #region IWizardPage members

        /// <summary>
        /// Shared configuration given to Load; Save writes into it and
        /// radioSmarthost_CheckedChanged reads its license from it.
        /// </summary>
        private WizardHost.CWizConfig moWizConfig;
        /// <summary>
        /// Set only by PageValid when a check fails; it keeps the last failure text and is not
        /// cleared when the page later passes.
        /// </summary>
        private string mstrValidationMessage;
        /// <summary>
        /// Holds the explanation link label's text for WizardHost.ControlTextSaveAndRestore across
        /// Load calls.
        /// </summary>
        string m_lblinkExplationtext = string.Empty;

        public uctl03Outgoing()
        {
            InitializeComponent();
            // Limits the port box to digits through its window handle; the box can still be empty,
            // which PIspSmtpPortCurrent and PageValid must cope with.
            oclUtilC.TextboxRestrictToNumbers(txtIspSmtpPort.Handle);
            lbUsername.Text = Resources.GEN_Username;
            lbPassword.Text = Resources.GEN_Password;
            cmdTryConnection.Text = Resources.GEN_TryConnection;
        }

        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            // Assigned first because setting radioSmarthost.Checked below fires
            // radioSmarthost_CheckedChanged, which reads moWizConfig.PLicensePmg.
            moWizConfig = oWizConfig;

            WizardHost.ControlTextSaveAndRestore(lblinkExplanation, ref m_lblinkExplationtext);
            oclUtilC.LinkLabelAddLink(lblinkExplanation, oclConfig.URL_Pmg + Resources.GEN_LangFolderURL + "/getstarted.asp#Outgoing");

            // The relay box's Tag, set in InitializeComponent, is shown as cue text while the box
            // is empty.
            if (!string.IsNullOrEmpty((string)txtSmtpRelay.Tag))
                GenUtilB.oclUtilB.SetCueText(txtSmtpRelay, (string)txtSmtpRelay.Tag);

            // On an initial configuration with P_TakeCareOf false neither radio is checked, so
            // PageValid fails with WIZ_OUTGOING_TakeCare until the user picks one.
            if (moWizConfig.POutgoing.P_TakeCareOf)
                radioTakeCare.Checked = true;
            else if (!moWizConfig.PIsInitialConfiguration)  // if settings have already been configured, let them select "don't take care" instead of 'take care ourselves'
                radioDontTakeCare.Checked = true;

            // On an initial configuration neither send method is checked here either, so once take
            // care is chosen PageValid asks with WIZ_OUTGOING_SendHow.
            if (moWizConfig.PIsInitialConfiguration)
                txtSmtpRelay.Text = String.Empty;
            else if (moWizConfig.POutgoing.P_SendDirect)
            {
                radioDirectDNS.Checked = true;
                txtSmtpRelay.Text = String.Empty; // having them enabled but empty is confusing
            }
            else
            {
                radioSmarthost.Checked = true;
                txtSmtpRelay.Text = moWizConfig.POutgoing.P_strSendTo;
            }
            // A stored port of 0 counts as unset and is shown as 25; a stored 587 is shown as
            // "587".
            txtIspSmtpPort.Text = (moWizConfig.POutgoing.P_intSendToPort == 0 ? 25 : moWizConfig.POutgoing.P_intSendToPort).ToString();
            uctlUseSslTls.PSelectedOption = moWizConfig.POutgoing.P_enuUseSSL;
            chkRequiresLogin.Checked = moWizConfig.POutgoing.P_fAuthLogin;
            txtUsername.Text = moWizConfig.POutgoing.P_strUsername;
            uctlPassword.txtPassword.Text = moWizConfig.POutgoing.P_strPassword;
        }

        public void Save()
        {
            // Only one of the two send settings is written: direct DNS sets P_SendDirect to true,
            // any other state stores the relay host text.
            moWizConfig.POutgoing.P_TakeCareOf = radioTakeCare.Checked;
            if (radioDirectDNS.Checked)
                moWizConfig.POutgoing.P_SendDirect = true;
            else
                moWizConfig.POutgoing.P_strSendTo = txtSmtpRelay.Text;
            // Stores whatever PIspSmtpPortCurrent returns; a 0 stored here is shown as 25 by the
            // next Load.
            moWizConfig.POutgoing.P_intSendToPort = PIspSmtpPortCurrent;
            moWizConfig.POutgoing.P_enuUseSSL = uctlUseSslTls.PSelectedOption;
            moWizConfig.POutgoing.P_fAuthLogin = this.chkRequiresLogin.Checked;
            moWizConfig.POutgoing.P_strUsername = this.txtUsername.Text;
            moWizConfig.POutgoing.P_strPassword = this.uctlPassword.txtPassword.Text;
        }

        public void Cancel()
        {
        }

        public bool IsBusy
        {
            get { return false; }
        }

        public int Step
        { get; set; }

        public string StepLabel
        {
            get { return lbStep.Text; }
        }

        public List<oclInternalMailServer.SmtpServerType> RelevantForServerType
        { get; set; }

        /// <summary>
        /// Checks run in order and stop at the first failure, storing its message. First a
        /// take-care choice is required; then, only when take care is chosen, a send method. A
        /// relay additionally needs a host, a port above 0 and, if login is required, both username
        /// and password. Choosing not to take care, or direct DNS, passes with no further checks.
        /// Example: relay host filled in and port box empty gives port 0 and
        /// OUTGOING_NeedSmtpRelayTcpPort.
        /// </summary>
        public bool PageValid
        {
            get
                {
                if (!radioTakeCare.Checked && !radioDontTakeCare.Checked)
                    {
                    mstrValidationMessage = Resources.WIZ_OUTGOING_TakeCare;
                    return false;
                    }
                if (radioTakeCare.Checked)
                    {
                    if (!radioSmarthost.Checked && !radioDirectDNS.Checked)
                        {
                        mstrValidationMessage = Resources.WIZ_OUTGOING_SendHow;
                        return false;
                        }
                    if (radioSmarthost.Checked)
                        {
                        if (String.IsNullOrEmpty(txtSmtpRelay.Text))
                            {
                            mstrValidationMessage = Resources.OUTGOING_NeedSmtpRelay;
                            return false;
                            }
                        if (PIspSmtpPortCurrent <= 0)
                            {
                            mstrValidationMessage = Resources.OUTGOING_NeedSmtpRelayTcpPort;
                            return false;
                            }
                        if (chkRequiresLogin.Checked)
                            {
                            if (String.IsNullOrEmpty(txtUsername.Text) || String.IsNullOrEmpty(uctlPassword.txtPassword.Text))
                                {
                                mstrValidationMessage = Resources.OUTGOING_NeedAuthCredentials;
                                return false;
                                }
                            }
                        }
                    }
                return true;
                }
        }

        /// <summary>
        /// Returns the message from the last failing PageValid call, so it is only meaningful right
        /// after PageValid returned false.
        /// </summary>
        public string ValidationMessage
        {
            get { return mstrValidationMessage; }
        }

        #endregion

        /// <summary>
        /// Port from the relay port box, converted by oclUtilC.ZeroForInvalid; callers treat 0 or
        /// less as no port.
        /// </summary>
        private int PIspSmtpPortCurrent
        {
            get
            {
                return oclUtilC.ZeroForInvalid(txtIspSmtpPort.Text);
            }
        }

        private void radioTakeCare_CheckedChanged(object sender, EventArgs e)
        {
            // Hides the whole send-method group when outgoing mail is not handled, so none of its
            // fields can be edited.
            groupboxSendOutgoing.Visible = radioTakeCare.Checked;
        }

        private void radioSmarthost_CheckedChanged(object sender, EventArgs e)
        {
            Boolean f = radioSmarthost.Checked;
            txtSmtpRelay.Enabled = f;
            lbSmtpRelayPort.Enabled = f;
            txtIspSmtpPort.Enabled = f;
            // The SSL choice also needs the license to allow SSL; this reads moWizConfig, so the
            // handler must not run before Load.
            uctlUseSslTls.Enabled = f && moWizConfig.PLicensePmg.P_AllowSSL;
            // Changing this checkbox's Enabled fires EnabledChanged, which runs
            // chkRequiresLogin_CheckedChanged and updates the credential fields too.
            chkRequiresLogin.Enabled = f;
            lbMoreConfig.Enabled = f;
            cmdTryConnection.Enabled = f;
        }

        private void cmdTryConnection_Click(object sender, EventArgs e)
        {
            // The same PageValid checks gate the test, so an incomplete relay setup shows the
            // warning instead of attempting a connection.
            if (PageValid)
                {
                frmTryConnection f = new frmTryConnection(FindForm());
                oclOptions oOptions = new oclOptions();
                // The test connection is set to allow all SSL cipher suites and all SSL versions.
                oOptions.PAllowAllSslCipherSuites = true;
                oOptions.PAllowAllSslVersions = true;
                f.MCheckStmpConnection(String.Empty, txtSmtpRelay.Text, PIspSmtpPortCurrent, uctlUseSslTls.PSelectedOption, chkRequiresLogin.Checked, txtUsername.Text, uctlPassword.txtPassword.Text, oOptions, false, String.Empty);
            }
            else
                MessageBox.Show(FindForm(), mstrValidationMessage, FindForm().Text + " - " + lbStep.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        private void lblinkExplanation_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            oclUtilC.LinkLabelOpenLink(e);
        }

        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            // Shared Paint handler of both group boxes; sender is cast to GroupBox, so it may only
            // be wired to group boxes.
            GroupBox gb = (GroupBox)sender;
            GenUtilC.oclUtilC.DrawGroupBox(BackColor, gb, e.Graphics, Color.Black, Color.Black);
        }

        private void chkRequiresLogin_CheckedChanged(object sender, EventArgs e)
        {
            // Wired to both CheckedChanged and EnabledChanged, so credentials are enabled only
            // when login is checked and the checkbox itself is enabled; a checked box under direct
            // DNS leaves them disabled.
            Boolean f = chkRequiresLogin.Checked && chkRequiresLogin.Enabled;
            lbUsername.Enabled = f;
            txtUsername.Enabled = f;
            lbPassword.Enabled = f;
            uctlPassword.Enabled = f;
        }

    #region Component Designer generated code

        private System.ComponentModel.IContainer components;
        private Label lbStep;
        private LinkLabel lblinkExplanation;
        private GroupBox groupboxTakeCare;
        private RadioButton radioDontTakeCare;
        private RadioButton radioTakeCare;
        private GroupBox groupboxSendOutgoing;
        private RadioButton radioDirectDNS;
        private RadioButton radioSmarthost;
        private Button cmdTryConnection;
        private TextBox txtSmtpRelay;
        private uctlPassword uctlPassword;
        private Label lbPassword;
        private TextBox txtUsername;
        private Label lbUsername;
        private CheckBox chkRequiresLogin;
        private uctlSSL uctlUseSslTls;
        private Label lbMoreConfig;
        private TextBox txtIspSmtpPort;
        private Label lbSmtpRelayPort;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// txtSmtpRelay.Tag set here is the cue text Load applies, and chkRequiresLogin gets one
        /// handler for two events.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl03Outgoing));
            this.lbStep = new Label();
            this.lblinkExplanation = new LinkLabel();
            this.groupboxTakeCare = new GroupBox();
            this.radioDontTakeCare = new RadioButton();
            this.radioTakeCare = new RadioButton();
            this.groupboxSendOutgoing = new GroupBox();
            this.txtIspSmtpPort = new TextBox();
            this.lbSmtpRelayPort = new Label();
            this.lbMoreConfig = new Label();
            this.uctlPassword = new uctlPassword();
            this.lbPassword = new Label();
            this.txtUsername = new TextBox();
            this.lbUsername = new Label();
            this.chkRequiresLogin = new CheckBox();
            this.uctlUseSslTls = new uctlSSL();
            this.cmdTryConnection = new Button();
            this.txtSmtpRelay = new TextBox();
            this.radioDirectDNS = new RadioButton();
            this.radioSmarthost = new RadioButton();
            this.groupboxTakeCare.SuspendLayout();
            this.groupboxSendOutgoing.SuspendLayout();
            this.SuspendLayout();
            // 
            // lbStep
            // 
            resources.ApplyResources(this.lbStep, "lbStep");
            this.lbStep.Name = "lbStep";
            // 
            // lblinkExplanation
            // 
            resources.ApplyResources(this.lblinkExplanation, "lblinkExplanation");
            this.lblinkExplanation.Name = "lblinkExplanation";
            this.lblinkExplanation.TabStop = true;
            this.lblinkExplanation.UseCompatibleTextRendering = true;
            this.lblinkExplanation.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lblinkExplanation_LinkClicked);
            // 
            // groupboxTakeCare
            // 
            resources.ApplyResources(this.groupboxTakeCare, "groupboxTakeCare");
            this.groupboxTakeCare.Controls.Add(this.radioDontTakeCare);
            this.groupboxTakeCare.Controls.Add(this.radioTakeCare);
            this.groupboxTakeCare.FlatStyle = FlatStyle.Flat;
            this.groupboxTakeCare.Name = "groupboxTakeCare";
            this.groupboxTakeCare.TabStop = false;
            this.groupboxTakeCare.Paint += new PaintEventHandler(this.groupbox_Paint);
            // 
            // radioDontTakeCare
            // 
            resources.ApplyResources(this.radioDontTakeCare, "radioDontTakeCare");
            this.radioDontTakeCare.Name = "radioDontTakeCare";
            this.radioDontTakeCare.TabStop = true;
            this.radioDontTakeCare.UseVisualStyleBackColor = true;
            // 
            // radioTakeCare
            // 
            resources.ApplyResources(this.radioTakeCare, "radioTakeCare");
            this.radioTakeCare.Name = "radioTakeCare";
            this.radioTakeCare.TabStop = true;
            this.radioTakeCare.UseVisualStyleBackColor = true;
            this.radioTakeCare.CheckedChanged += new EventHandler(this.radioTakeCare_CheckedChanged);
            // 
            // groupboxSendOutgoing
            // 
            resources.ApplyResources(this.groupboxSendOutgoing, "groupboxSendOutgoing");
            this.groupboxSendOutgoing.Controls.Add(this.txtIspSmtpPort);
            this.groupboxSendOutgoing.Controls.Add(this.lbSmtpRelayPort);
            this.groupboxSendOutgoing.Controls.Add(this.lbMoreConfig);
            this.groupboxSendOutgoing.Controls.Add(this.uctlPassword);
            this.groupboxSendOutgoing.Controls.Add(this.lbPassword);
            this.groupboxSendOutgoing.Controls.Add(this.txtUsername);
            this.groupboxSendOutgoing.Controls.Add(this.lbUsername);
            this.groupboxSendOutgoing.Controls.Add(this.chkRequiresLogin);
            this.groupboxSendOutgoing.Controls.Add(this.uctlUseSslTls);
            this.groupboxSendOutgoing.Controls.Add(this.cmdTryConnection);
            this.groupboxSendOutgoing.Controls.Add(this.txtSmtpRelay);
            this.groupboxSendOutgoing.Controls.Add(this.radioDirectDNS);
            this.groupboxSendOutgoing.Controls.Add(this.radioSmarthost);
            this.groupboxSendOutgoing.FlatStyle = FlatStyle.Flat;
            this.groupboxSendOutgoing.Name = "groupboxSendOutgoing";
            this.groupboxSendOutgoing.TabStop = false;
            this.groupboxSendOutgoing.Paint += new PaintEventHandler(this.groupbox_Paint);
            // 
            // txtIspSmtpPort
            // 
            this.txtIspSmtpPort.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtIspSmtpPort, "txtIspSmtpPort");
            this.txtIspSmtpPort.Name = "txtIspSmtpPort";
            // 
            // lbSmtpRelayPort
            // 
            resources.ApplyResources(this.lbSmtpRelayPort, "lbSmtpRelayPort");
            this.lbSmtpRelayPort.BackColor = Color.Transparent;
            this.lbSmtpRelayPort.Name = "lbSmtpRelayPort";
            // 
            // lbMoreConfig
            // 
            resources.ApplyResources(this.lbMoreConfig, "lbMoreConfig");
            this.lbMoreConfig.Name = "lbMoreConfig";
            // 
            // uctlPassword
            // 
            resources.ApplyResources(this.uctlPassword, "uctlPassword");
            this.uctlPassword.BackColor = Color.White;
            this.uctlPassword.Name = "uctlPassword";
            // 
            // lbPassword
            // 
            resources.ApplyResources(this.lbPassword, "lbPassword");
            this.lbPassword.Name = "lbPassword";
            // 
            // txtUsername
            // 
            resources.ApplyResources(this.txtUsername, "txtUsername");
            this.txtUsername.BorderStyle = BorderStyle.FixedSingle;
            this.txtUsername.Name = "txtUsername";
            // 
            // lbUsername
            // 
            resources.ApplyResources(this.lbUsername, "lbUsername");
            this.lbUsername.Name = "lbUsername";
            // 
            // chkRequiresLogin
            // 
            resources.ApplyResources(this.chkRequiresLogin, "chkRequiresLogin");
            this.chkRequiresLogin.Name = "chkRequiresLogin";
            this.chkRequiresLogin.UseVisualStyleBackColor = true;
            this.chkRequiresLogin.CheckedChanged += new EventHandler(this.chkRequiresLogin_CheckedChanged);
            this.chkRequiresLogin.EnabledChanged += new EventHandler(this.chkRequiresLogin_CheckedChanged);
            // 
            // uctlUseSslTls
            // 
            this.uctlUseSslTls.BackColor = Color.White;
            resources.ApplyResources(this.uctlUseSslTls, "uctlUseSslTls");
            this.uctlUseSslTls.Name = "uctlUseSslTls";
            this.uctlUseSslTls.PCurrentPort = 0;
            this.uctlUseSslTls.PfNotSelected = false;
            this.uctlUseSslTls.PProtocol = default(oclConfig.oeMailProtocol);
            this.uctlUseSslTls.PSelectedOption = default(oclVBSmtpClient.SSLOption);
            // 
            // cmdTryConnection
            // 
            resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
            this.cmdTryConnection.Name = "cmdTryConnection";
            this.cmdTryConnection.UseVisualStyleBackColor = true;
            this.cmdTryConnection.Click += new EventHandler(this.cmdTryConnection_Click);
            // 
            // txtSmtpRelay
            // 
            resources.ApplyResources(this.txtSmtpRelay, "txtSmtpRelay");
            this.txtSmtpRelay.BorderStyle = BorderStyle.FixedSingle;
            this.txtSmtpRelay.Name = "txtSmtpRelay";
            this.txtSmtpRelay.Tag = "SMTP relay server hostname or IP address";
            // 
            // radioDirectDNS
            // 
            resources.ApplyResources(this.radioDirectDNS, "radioDirectDNS");
            this.radioDirectDNS.Name = "radioDirectDNS";
            this.radioDirectDNS.TabStop = true;
            this.radioDirectDNS.UseVisualStyleBackColor = true;
            // 
            // radioSmarthost
            // 
            resources.ApplyResources(this.radioSmarthost, "radioSmarthost");
            this.radioSmarthost.Name = "radioSmarthost";
            this.radioSmarthost.TabStop = true;
            this.radioSmarthost.UseVisualStyleBackColor = true;
            this.radioSmarthost.CheckedChanged += new EventHandler(this.radioSmarthost_CheckedChanged);
            // 
            // uctl03Outgoing
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.White;
            this.Controls.Add(this.groupboxSendOutgoing);
            this.Controls.Add(this.groupboxTakeCare);
            this.Controls.Add(this.lblinkExplanation);
            this.Controls.Add(this.lbStep);
            this.Name = "uctl03Outgoing";
            this.groupboxTakeCare.ResumeLayout(false);
            this.groupboxSendOutgoing.ResumeLayout(false);
            this.groupboxSendOutgoing.PerformLayout();
            this.ResumeLayout(false);
        }

    #endregion
    }
}
