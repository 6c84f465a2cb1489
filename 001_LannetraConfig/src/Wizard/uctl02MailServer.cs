/*
 * Mail server page of the wizard. Load copies the internal mail server settings from the shared
 * CWizConfig into the controls, Save writes them back, and PageValid checks them in a fixed order,
 * keeping the reason for the first failure in ValidationMessage. Host and port are never read
 * straight from their textboxes. CurrentSendto and CurrentSendToPort resolve the local/remote and
 * default/specific radio choices, and Save, PageValid and the Try Connection button all use them.
 * The uctlSSL control supplies the default port and raises events that keep the port textbox and
 * the default-port label in step.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using GenUtilC;
using RenroLin;
using TalneFen;
using Lannetra.Config.Utility;

namespace Lannetra.Config.Wizard
{
    public class uctl02MailServer : UserControl, IWizardPage
    {
        #region member variables&methods
        /// <summary>
        /// Stored by Load and written by Save, so Save must not run before Load.
        /// </summary>
        private WizardHost.CWizConfig moWizConfig;
        /// <summary>
        /// Set only when a check fails; a later successful check leaves the old text, and it is
        /// null before any failure.
        /// </summary>
        private string mstrValidationMessage;
        private IContainer components;
        private Label lbStep;
        private Label lbServerType;
        private ComboBox cmbServerType;
        private GroupBox groupboxOnSameMachine;
        private RadioButton radioNotLocal;
        private RadioButton radioIsLocal;
        private Label lbHostName;
        private TextBox txtSendIncomingTo;
        private Label lbPassword;
        private uctlPassword uctlSmtpPwd;
        private Label lbUsername;
        private TextBox txtSmtpUser;
        private CheckBox chkSmtpAuth;
        private uctlSSL uctlSSL;
        private Button cmdTryConnection;
        private GroupBox groupboxConnectToPort;
        private TextBox txtSendIncomingToPortSpec;
        private RadioButton radioSendIncomingToPortSpec;
        private RadioButton radioSendIncomingToPortDefault;
        private CheckBox chkMoreParms;
        private Panel panelMoreParms;
        #endregion

        #region constructor
        public uctl02MailServer()
        {
            InitializeComponent();
            // Limits the specific-port textbox to numeric input through its window handle.
            oclUtilC.TextboxRestrictToNumbers(this.txtSendIncomingToPortSpec.Handle);
            // The designer caption of the default-port radio is kept in Tag as a format string, so
            // each reformat inserts the current default port without losing the placeholder.
            radioSendIncomingToPortDefault.Tag = radioSendIncomingToPortDefault.Text;

            // I don't want to design all three controls as "uctlPassword":(
            lbUsername.Text = PmgResources.Properties.Resources.GEN_Username;
            lbPassword.Text = PmgResources.Properties.Resources.GEN_Password;
            cmdTryConnection.Text = PmgResources.Properties.Resources.GEN_TryConnection;
        }
        #endregion

        #region properties
        public System.Windows.Forms.UserControl Content
        {
            get
            {
                return this;
            }
        }

        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            moWizConfig = oWizConfig;
            // The list of server types depends on whether this is the initial configuration.
            this.cmbServerType.DataSource = oclInternalMailServer.CMailServerType.PList(oWizConfig.PIsInitialConfiguration);
            this.cmbServerType.DisplayMember = "PName";
            // Cleared first so that if no type matches the stored P_ServerType, nothing is
            // selected and PageValid asks the user to choose.
            cmbServerType.SelectedItem = null;
            // set the selected mailserver type
            foreach (oclInternalMailServer.CMailServerType oServerType in ((List<oclInternalMailServer.CMailServerType>)this.cmbServerType.DataSource))
            {
                if (oServerType.PType == oWizConfig.PInternalMailServer.P_ServerType)
                {
                    this.cmbServerType.SelectedItem = oServerType;
                    break;
                }
            }

            this.txtSendIncomingTo.Text = oWizConfig.PInternalMailServer.P_strSendIncomingTo;
            // On initial configuration neither radio is set from the config, leaving the designer
            // state where both are unchecked.
            if (!moWizConfig.PIsInitialConfiguration)
            {
                this.radioIsLocal.Checked = oWizConfig.PInternalMailServer.P_IsLocal;
                // Clearing radioIsLocal does not check its sibling, so the not-local radio is
                // checked explicitly.
                if (!(oWizConfig.PInternalMailServer.P_IsLocal))
                    this.radioNotLocal.Checked = true;
            }

            // A stored port of 0 means "use the default": for example 0 checks the default radio,
            // while 2525 checks the specific radio and puts "2525" in the textbox.
            this.radioSendIncomingToPortDefault.Checked = (oWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig == 0);
            this.radioSendIncomingToPortSpec.Checked = (oWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig != 0);
            if (this.radioSendIncomingToPortSpec.Checked)
                this.txtSendIncomingToPortSpec.Text = oWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig.ToString();
            
            // Without the SSL licence the option is forced to NoSSL and the control is locked.
            if (moWizConfig.PLicensePmg.P_AllowSSL)
            {
                this.uctlSSL.PSelectedOption = oWizConfig.PInternalMailServer.P_enumUseSSL;
            }
            else
            {
                this.uctlSSL.PSelectedOption = oclVBSmtpClient.SSLOption.NoSSL;
                this.uctlSSL.Enabled = false;
            }
            // Runs after the SSL option is set, so the default port and the label below reflect
            // that option.
            this.uctlSSL.PCurrentPort = CurrentSendToPort();
            this.radioSendIncomingToPortDefault.Text = String.Format((string)radioSendIncomingToPortDefault.Tag,uctlSSL.PDefaultPortForSelectedOption);


            this.chkSmtpAuth.Checked = oclConfig.SmtpAuthToBool(oWizConfig.PInternalMailServer.P_enumSmtpAuth);
            this.txtSmtpUser.Text = oWizConfig.PInternalMailServer.P_strSmtpLogin;
            this.uctlSmtpPwd.txtPassword.Text = oWizConfig.PInternalMailServer.P_strSmtpPwd;
            // The designer starts this checked, so loading false raises CheckedChanged and
            // collapses the extra panel.
            this.chkMoreParms.Checked = oWizConfig.PIntMailSrv_MoreParms;

        }

        public void Save()
        {
            // An empty selection is stored as Undefined.
            moWizConfig.PInternalMailServer.P_ServerType = (this.pSelectedMailserverType == null) ? oclInternalMailServer.SmtpServerType.Undefined : this.pSelectedMailserverType.PType;
            moWizConfig.PInternalMailServer.P_strSendIncomingTo = CurrentSendto();
            moWizConfig.PInternalMailServer.P_IsLocal = this.radioIsLocal.Checked;
            moWizConfig.PInternalMailServer.P_enumUseSSL = this.uctlSSL.PSelectedOption;
            // Mirrors Load: the default choice is stored as 0, not as the resolved port number.
            moWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig = (this.radioSendIncomingToPortDefault.Checked) ? 0 : CurrentSendToPort();
            
            moWizConfig.PInternalMailServer.P_enumSmtpAuth = oclConfig.BoolToSmtpAuth(this.chkSmtpAuth.Checked);
            moWizConfig.PInternalMailServer.P_strSmtpLogin = this.txtSmtpUser.Text;
            moWizConfig.PInternalMailServer.P_strSmtpPwd = this.uctlSmtpPwd.txtPassword.Text;
            moWizConfig.PIntMailSrv_MoreParms = this.chkMoreParms.Checked;
        }
        public void Cancel()
        {
        }
        public bool IsBusy
        {
            get
            {
                return false;
            }
        }
        public bool PageValid
        {
            get
            {
                // Checks run in the order type, host, port, SMTP authentication; the first failure
                // sets the message and stops.
                if (this.pSelectedMailserverType == null)
                {
                    this.mstrValidationMessage = PmgResources.Properties.Resources.YMS_SelectServerType;
                    return false;
                }

                if (String.IsNullOrEmpty(this.CurrentSendto()))
                {
                    this.mstrValidationMessage = PmgResources.Properties.Resources.YMS_NeedServerName;
                    return false;
                }

                // CurrentSendToPort returns 0 when neither port radio is checked, as on a fresh
                // page.
                if (this.CurrentSendToPort() <= 0)
                {
                    this.mstrValidationMessage = PmgResources.Properties.Resources.YMS_NeedServerPort;
                    return false;
                }


                if (!CheckSmtpAuth())
                    return false;
                
                return true;
            }
        }
        public string ValidationMessage
        {
            get
            {
                return this.mstrValidationMessage;
            }
        }
        public int Step
        {
            get;
            set;
        }

        public string StepLabel
        {
            get
            {
                return this.lbStep.Text;
            }
        }

        public List<oclInternalMailServer.SmtpServerType> RelevantForServerType
        {
            get;
            set;
        }
        #endregion


        #region subroutines

        /// <summary>
        /// The local radio overrides the textbox with the loopback address; the typed host is kept
        /// but ignored.
        /// </summary>
        private string CurrentSendto()
        {
            if (this.radioIsLocal.Checked)
                return "127.0.0.1";
            return this.txtSendIncomingTo.Text;
        }
        
        /// <summary>
        /// Resolves the port from the radio choice: the SSL control's default, the typed value, or
        /// 0 when neither radio is checked.
        /// </summary>
        private int CurrentSendToPort()
        {
            if (this.radioSendIncomingToPortDefault.Checked)
            {
                return uctlSSL.PDefaultPortForSelectedOption;
            }
            else if (this.radioSendIncomingToPortSpec.Checked)
            {
                return GenUtilC.oclUtilC.ZeroForInvalid(this.txtSendIncomingToPortSpec.Text);
            }
            return 0;
        }

        /// <summary>
        /// Complete when authentication is off, or when both user and password are non-empty; for
        /// example user "x" with an empty password gives false.
        /// </summary>
        private Boolean SmtpAuthOptionsComplete()
        {
            if (this.chkSmtpAuth.Checked)
            {
                if (!(String.IsNullOrEmpty(this.txtSmtpUser.Text) || (String.IsNullOrEmpty(this.uctlSmtpPwd.txtPassword.Text))))
                    return true;
            }
            else
                return true;

            return false;

        }

        /// <summary>
        /// Sets the message on failure so PageValid and the Try Connection button report the same
        /// text.
        /// </summary>
        private Boolean CheckSmtpAuth()
        {
            if (SmtpAuthOptionsComplete())
                return true;
            this.mstrValidationMessage = PmgResources.Properties.Resources.YMS_InvalidLoginPwd;
            return false;
        }

        private void chkMoreParms_CheckedChanged(object sender, EventArgs e)
        {
            
            // Expanded, the button moves 10 pixels below the panel; collapsed, it moves up to the
            // panel's top so no gap is left.
            this.cmdTryConnection.Location = new Point(cmdTryConnection.Location.X,
                (chkMoreParms.Checked) ?
                    (panelMoreParms.Location.Y + panelMoreParms.Size.Height + 10) :
                        panelMoreParms.Location.Y);
            panelMoreParms.Visible = chkMoreParms.Checked;
            
        }

        private oclInternalMailServer.CMailServerType pSelectedMailserverType
        {
            get
            {
                if (this.cmbServerType.SelectedItem == null)
                    return null;
                return (oclInternalMailServer.CMailServerType)this.cmbServerType.SelectedItem;
            }
        }

        #endregion

        #region event handlers

        /// <summary>
        /// With server type OTHER the host box stays editable even when local is chosen; for other
        /// types it is disabled while local is checked.
        /// </summary>
        private void radioIsLocal_CheckedChanged(object sender, EventArgs e)
        {
            if (this.pSelectedMailserverType != null)
            {
                switch (this.pSelectedMailserverType.PType)
                {
                    case oclInternalMailServer.SmtpServerType.OTHER:
                        this.txtSendIncomingTo.Enabled = true;
                        break;
                    default:
                        this.txtSendIncomingTo.Enabled = !this.radioIsLocal.Checked;
                        break;
                }
            }
        }

        private void radioSendIncomingToPortSpec_CheckedChanged(object sender, EventArgs e)
        {
            this.txtSendIncomingToPortSpec.Enabled = this.radioSendIncomingToPortSpec.Checked;
        }

        /// <summary>
        /// Assumes uctlSSL raises Change_Port with oclEventArgsPortChange; the new port goes into
        /// the specific-port textbox.
        /// </summary>
        private void uctlSSL_Change_Port(object sender, EventArgs e)
        {
            uctlSSL.oclEventArgsPortChange oEvArgsPortChange = (uctlSSL.oclEventArgsPortChange)e;
            this.txtSendIncomingToPortSpec.Text = oEvArgsPortChange.NewPort.ToString();
        }

        private void uctlSSL_SettingsChanged(object sender, EventArgs e)
        {
            // Reformats the caption from the Tag format string so it shows the default port of the
            // newly selected SSL option.
            this.radioSendIncomingToPortDefault.Text = String.Format((string)radioSendIncomingToPortDefault.Tag, uctlSSL.PDefaultPortForSelectedOption);
        }

        private void chkSmtpAuth_CheckedChanged(object sender, EventArgs e)
        {
            this.txtSmtpUser.Enabled = this.chkSmtpAuth.Checked;
            this.uctlSmtpPwd.Enabled = this.chkSmtpAuth.Checked;
        }

        private void cmdTryConnection_Click(object sender, EventArgs e)
        {
            // Does nothing without a host and a non-zero port; only an incomplete login gets an
            // error box.
            if (!String.IsNullOrEmpty(CurrentSendto()) && (CurrentSendToPort() != 0))
            {
                if (CheckSmtpAuth())
                {
                    var fTryConnection = new Utility.frmTryConnection(this.FindForm());
                    
                    var oOptions =new oclOptions();
                    
                    // The test connection allows every SSL cipher suite and version.
                    oOptions.PAllowAllSslCipherSuites = true;
                    oOptions.PAllowAllSslVersions = true;

                    fTryConnection.MCheckStmpConnection(String.Empty, CurrentSendto(), CurrentSendToPort(),
                                                                uctlSSL.PSelectedOption,
                                                                chkSmtpAuth.Checked,
                                                                txtSmtpUser.Text,
                                                                uctlSmtpPwd.txtPassword.Text,
                                                                oOptions,
                                                                false, String.Empty);
                    return;
                }
                else
                     MessageBox.Show(this.FindForm(),mstrValidationMessage,this.FindForm().Text,MessageBoxButtons.OK,MessageBoxIcon.Error);

            }
        }

        /// <summary>
        /// Shared by both group boxes to draw their frames in black on the page background.
        /// </summary>
        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            GroupBox box = (GroupBox)sender;
            oclUtilC.DrawGroupBox(this.BackColor,box  , e.Graphics, Color.Black, Color.Black);
        }

        private void radioNotLocal_CheckedChanged(object sender, EventArgs e)
        {
            // Whenever not-local is checked, the host box is enabled.
            txtSendIncomingTo.Enabled = this.radioNotLocal.Checked;
        }
        #endregion

        #region dispose
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region component designer code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl02MailServer));
            this.lbStep = new System.Windows.Forms.Label();
            this.lbServerType = new System.Windows.Forms.Label();
            this.cmbServerType = new System.Windows.Forms.ComboBox();
            this.groupboxOnSameMachine = new System.Windows.Forms.GroupBox();
            this.radioNotLocal = new System.Windows.Forms.RadioButton();
            this.radioIsLocal = new System.Windows.Forms.RadioButton();
            this.lbHostName = new System.Windows.Forms.Label();
            this.txtSendIncomingTo = new System.Windows.Forms.TextBox();
            this.lbPassword = new System.Windows.Forms.Label();
            this.uctlSmtpPwd = new Lannetra.Config.uctlPassword();
            this.lbUsername = new System.Windows.Forms.Label();
            this.txtSmtpUser = new System.Windows.Forms.TextBox();
            this.chkSmtpAuth = new System.Windows.Forms.CheckBox();
            this.cmdTryConnection = new System.Windows.Forms.Button();
            this.groupboxConnectToPort = new System.Windows.Forms.GroupBox();
            this.txtSendIncomingToPortSpec = new System.Windows.Forms.TextBox();
            this.radioSendIncomingToPortSpec = new System.Windows.Forms.RadioButton();
            this.radioSendIncomingToPortDefault = new System.Windows.Forms.RadioButton();
            this.uctlSSL = new Lannetra.Config.uctlSSL();
            this.chkMoreParms = new System.Windows.Forms.CheckBox();
            this.panelMoreParms = new System.Windows.Forms.Panel();
            this.groupboxOnSameMachine.SuspendLayout();
            this.groupboxConnectToPort.SuspendLayout();
            this.panelMoreParms.SuspendLayout();
            this.SuspendLayout();
            // 
            // lbStep
            // 
            resources.ApplyResources(this.lbStep, "lbStep");
            this.lbStep.Name = "lbStep";
            // 
            // lbServerType
            // 
            this.lbServerType.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbServerType, "lbServerType");
            this.lbServerType.Name = "lbServerType";
            // 
            // cmbServerType
            // 
            this.cmbServerType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            resources.ApplyResources(this.cmbServerType, "cmbServerType");
            this.cmbServerType.FormattingEnabled = true;
            this.cmbServerType.Name = "cmbServerType";
            // 
            // groupboxOnSameMachine
            // 
            this.groupboxOnSameMachine.Controls.Add(this.radioNotLocal);
            this.groupboxOnSameMachine.Controls.Add(this.radioIsLocal);
            this.groupboxOnSameMachine.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            resources.ApplyResources(this.groupboxOnSameMachine, "groupboxOnSameMachine");
            this.groupboxOnSameMachine.Name = "groupboxOnSameMachine";
            this.groupboxOnSameMachine.TabStop = false;
            this.groupboxOnSameMachine.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // radioNotLocal
            // 
            resources.ApplyResources(this.radioNotLocal, "radioNotLocal");
            this.radioNotLocal.Name = "radioNotLocal";
            this.radioNotLocal.TabStop = true;
            this.radioNotLocal.UseVisualStyleBackColor = true;
            this.radioNotLocal.CheckedChanged += new System.EventHandler(this.radioNotLocal_CheckedChanged);
            // 
            // radioIsLocal
            // 
            resources.ApplyResources(this.radioIsLocal, "radioIsLocal");
            this.radioIsLocal.Name = "radioIsLocal";
            this.radioIsLocal.TabStop = true;
            this.radioIsLocal.UseVisualStyleBackColor = true;
            this.radioIsLocal.CheckedChanged += new System.EventHandler(this.radioIsLocal_CheckedChanged);
            // 
            // lbHostName
            // 
            resources.ApplyResources(this.lbHostName, "lbHostName");
            this.lbHostName.Name = "lbHostName";
            // 
            // txtSendIncomingTo
            // 
            resources.ApplyResources(this.txtSendIncomingTo, "txtSendIncomingTo");
            this.txtSendIncomingTo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtSendIncomingTo.Name = "txtSendIncomingTo";
            // 
            // lbPassword
            // 
            resources.ApplyResources(this.lbPassword, "lbPassword");
            this.lbPassword.BackColor = System.Drawing.Color.Transparent;
            this.lbPassword.Name = "lbPassword";
            // 
            // uctlSmtpPwd
            // 
            resources.ApplyResources(this.uctlSmtpPwd, "uctlSmtpPwd");
            this.uctlSmtpPwd.BackColor = System.Drawing.Color.White;
            this.uctlSmtpPwd.Name = "uctlSmtpPwd";
            // 
            // lbUsername
            // 
            this.lbUsername.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbUsername, "lbUsername");
            this.lbUsername.Name = "lbUsername";
            // 
            // txtSmtpUser
            // 
            resources.ApplyResources(this.txtSmtpUser, "txtSmtpUser");
            this.txtSmtpUser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtSmtpUser.Name = "txtSmtpUser";
            // 
            // chkSmtpAuth
            // 
            resources.ApplyResources(this.chkSmtpAuth, "chkSmtpAuth");
            this.chkSmtpAuth.Name = "chkSmtpAuth";
            this.chkSmtpAuth.UseVisualStyleBackColor = true;
            this.chkSmtpAuth.CheckedChanged += new System.EventHandler(this.chkSmtpAuth_CheckedChanged);
            // 
            // cmdTryConnection
            // 
            resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
            this.cmdTryConnection.BackColor = System.Drawing.Color.Transparent;
            this.cmdTryConnection.Name = "cmdTryConnection";
            this.cmdTryConnection.UseVisualStyleBackColor = false;
            this.cmdTryConnection.Click += new System.EventHandler(this.cmdTryConnection_Click);
            // 
            // groupboxConnectToPort
            // 
            this.groupboxConnectToPort.Controls.Add(this.txtSendIncomingToPortSpec);
            this.groupboxConnectToPort.Controls.Add(this.radioSendIncomingToPortSpec);
            this.groupboxConnectToPort.Controls.Add(this.radioSendIncomingToPortDefault);
            this.groupboxConnectToPort.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            resources.ApplyResources(this.groupboxConnectToPort, "groupboxConnectToPort");
            this.groupboxConnectToPort.Name = "groupboxConnectToPort";
            this.groupboxConnectToPort.TabStop = false;
            this.groupboxConnectToPort.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // txtSendIncomingToPortSpec
            // 
            this.txtSendIncomingToPortSpec.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtSendIncomingToPortSpec, "txtSendIncomingToPortSpec");
            this.txtSendIncomingToPortSpec.Name = "txtSendIncomingToPortSpec";
            // 
            // radioSendIncomingToPortSpec
            // 
            resources.ApplyResources(this.radioSendIncomingToPortSpec, "radioSendIncomingToPortSpec");
            this.radioSendIncomingToPortSpec.Name = "radioSendIncomingToPortSpec";
            this.radioSendIncomingToPortSpec.TabStop = true;
            this.radioSendIncomingToPortSpec.UseVisualStyleBackColor = true;
            this.radioSendIncomingToPortSpec.CheckedChanged += new System.EventHandler(this.radioSendIncomingToPortSpec_CheckedChanged);
            // 
            // radioSendIncomingToPortDefault
            // 
            resources.ApplyResources(this.radioSendIncomingToPortDefault, "radioSendIncomingToPortDefault");
            this.radioSendIncomingToPortDefault.Name = "radioSendIncomingToPortDefault";
            this.radioSendIncomingToPortDefault.TabStop = true;
            this.radioSendIncomingToPortDefault.UseVisualStyleBackColor = true;
            // 
            // uctlSSL
            // 
            resources.ApplyResources(this.uctlSSL, "uctlSSL");
            this.uctlSSL.BackColor = System.Drawing.Color.White;
            this.uctlSSL.Name = "uctlSSL";
            this.uctlSSL.PCurrentPort = 0;
            this.uctlSSL.PfNotSelected = false;
            this.uctlSSL.PProtocol = TalneFen.oclConfig.oeMailProtocol.SMTP;
            this.uctlSSL.PSelectedOption = RenroLin.oclVBSmtpClient.SSLOption.NoSSL;
            this.uctlSSL.SettingsChanged += new System.EventHandler(this.uctlSSL_SettingsChanged);
            this.uctlSSL.Change_Port += new System.EventHandler(this.uctlSSL_Change_Port);
            // 
            // chkMoreParms
            // 
            this.chkMoreParms.Checked = true;
            this.chkMoreParms.CheckState = System.Windows.Forms.CheckState.Checked;
            resources.ApplyResources(this.chkMoreParms, "chkMoreParms");
            this.chkMoreParms.Name = "chkMoreParms";
            this.chkMoreParms.UseVisualStyleBackColor = true;
            this.chkMoreParms.CheckedChanged += new System.EventHandler(this.chkMoreParms_CheckedChanged);
            // 
            // panelMoreParms
            // 
            resources.ApplyResources(this.panelMoreParms, "panelMoreParms");
            this.panelMoreParms.Controls.Add(this.lbPassword);
            this.panelMoreParms.Controls.Add(this.groupboxConnectToPort);
            this.panelMoreParms.Controls.Add(this.uctlSSL);
            this.panelMoreParms.Controls.Add(this.chkSmtpAuth);
            this.panelMoreParms.Controls.Add(this.uctlSmtpPwd);
            this.panelMoreParms.Controls.Add(this.txtSmtpUser);
            this.panelMoreParms.Controls.Add(this.lbUsername);
            this.panelMoreParms.Name = "panelMoreParms";
            // 
            // uctl02MailServer
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            resources.ApplyResources(this, "$this");
            this.BackColor = System.Drawing.Color.White;
            this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Controls.Add(this.panelMoreParms);
            this.Controls.Add(this.chkMoreParms);
            this.Controls.Add(this.lbHostName);
            this.Controls.Add(this.cmdTryConnection);
            this.Controls.Add(this.txtSendIncomingTo);
            this.Controls.Add(this.groupboxOnSameMachine);
            this.Controls.Add(this.lbServerType);
            this.Controls.Add(this.cmbServerType);
            this.Controls.Add(this.lbStep);
            this.Name = "uctl02MailServer";
            this.groupboxOnSameMachine.ResumeLayout(false);
            this.groupboxConnectToPort.ResumeLayout(false);
            this.groupboxConnectToPort.PerformLayout();
            this.panelMoreParms.ResumeLayout(false);
            this.panelMoreParms.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
        #endregion
    }
}
