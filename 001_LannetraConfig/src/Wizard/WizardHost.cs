/*
 * Runs a multi-step configuration wizard inside a form. Pages come from WizardPageCollection, and
 * each time its location-changed event fires, LoadNextPage puts the page's control into
 * contentPanel, saves the page being left and loads the new one from a shared CWizConfig.
 * LoadWizard must run first: it positions the collection on the first page, sets the progress
 * range and, when no CWizConfig was supplied, seeds one from the live oclPmgConfig. Pages edit
 * only that CWizConfig. Finish validates the page, copies the wizard values back into oclPmgConfig
 * and saves it; on an initial configuration it also installs the Windows service and starts it
 * from a one-second timer. A second timer lets a caller close the form with DialogResult.Retry,
 * which skips the close confirmation.
 */
using System;
using System.Windows.Forms;
using System.ServiceProcess;
using System.IO;
using TalneFen;
using GenUtilC;
using GenUtilB;
using PmgResources.Properties;


namespace Lannetra.Config.Wizard
{
    public partial class WizardHost : Form
    {
        public const string WEBPAGE_OutgoingAdvantages = "getstarted.asp#Outgoing";
        public const string WEBPAGE_DominoR5Config = "dominor5.asp";
        public const string WEBPAGE_Exch2007Config = "msexchange2007.asp";
        public const string WEBPAGE_Exch2010Config = "msexchange2010.asp";
        public const string WEBPAGE_Exch2013Config = "msexchange2013.asp";
        public const string WEBPAGE_GettingStarted = "getstarted.asp";
        public const string WEBPAGE_FAQ = "faq.asp";

        public delegate void WizardCompletedEventHandler();

        /// <summary>
        /// Live configuration, read in LoadWizard and written and saved on Finish.
        /// </summary>
        private oclPmgConfig moPmgConfig;
        /// <summary>
        /// Working copy edited by the pages; it stays null until LoadWizard builds it, unless the
        /// constructor received one.
        /// </summary>
        private CWizConfig moWizConfig;

        private bool navigationEnabled=true;
        
        //..............................>  Public Properties
        public WizardPageCollection WizardPages{ get; set; }

        /// <summary>
        /// Shows or hides the Finish button only; its enabled state is still set by
        /// UpdateNavigation.
        /// </summary>
        public bool ShowLastButton
        {
            get
            { return btnFinish.Visible; }
            set
            { btnFinish.Visible = value; }
        }

        /// <summary>
        /// Sets all three buttons at once; UpdateNavigation sets the same buttons from the page
        /// collection without reading navigationEnabled, so a later page change can enable them
        /// again.
        /// </summary>
        public bool NavigationEnabled
        {
            get
            {
                return navigationEnabled;
            }
            set
            {
                btnPrevious.Enabled = value;
                btnNext.Enabled = value;
                btnFinish.Enabled = value;
                navigationEnabled = value;
            }
        }

        /// <summary>
        /// Finish saves the configuration only when at least one handler is attached, because
        /// NotifyWizardCompleted checks this event first.
        /// </summary>
        public event WizardCompletedEventHandler WizardCompleted;

        public WizardHost(oclPmgConfig oPmgConfig, CWizConfig oWizConfig)
        {
            InitializeComponent();

            WizardPages = new WizardPageCollection();
            // Subscribing here, before any navigation call, means every page move ends up in
            // LoadNextPage.
            WizardPages.WizardPageLocationChanged += WizardPages_WizardPageLocationChanged;

            moPmgConfig = oPmgConfig;
            moWizConfig = oWizConfig; //null's OK

            oPmgConfig.PConfig.SetHelpProvider(helpProvider, this, 10);
        }

        /// <summary>
        /// Set only by M_CloseByTimer, for the caller to read after the form closes with
        /// DialogResult.Retry.
        /// </summary>
        public oclConfig.oeLangID PUI_Lang
        { get; private set; }

        /// <summary>
        /// Also set only by M_CloseByTimer; it exposes the working copy built or received by this
        /// form.
        /// </summary>
        public CWizConfig PWizConfig {
            get;
            private set;
        }
        private void WizardPages_WizardPageLocationChanged(WizardPageLocationChangedEventArgs e)
        {
            // Always saves the page being left, so edits are kept on both forward and backward
            // moves.
            LoadNextPage(e.PageIndex, e.PreviousPageIndex, true);
        }

        private void NotifyWizardCompleted()
        {
            if (WizardCompleted != null)
            {
                bool fCloseWizard;
                // The out flag is false when the service start was handed to timStartService; the
                // form then stays open until that timer's tick closes it. Subscribers are notified
                // only after the configuration has been saved.
                OnWizardCompleted(out fCloseWizard);
                WizardCompleted();
                if (fCloseWizard) this.Close();
            }
        }
        private void OnWizardCompleted(out bool fCloseWizard)
        {   // Called when user clicked the last (Finish) button.
            // The last page is saved explicitly because no page move follows Finish, so
            // LoadNextPage would never save it.
            WizardPages.LastPage.Save();
            SaveWizDataToConfig(out fCloseWizard);
            WizardPages.Reset();
            this.DialogResult = DialogResult.OK;
        }

        public void UpdateNavigation()
        {
            btnNext.Enabled = true;
            btnNext.Visible = true;

            // Finish is enabled exactly when Next is not, so it is offered only on the page from
            // which no further move is possible.
            bool moveNextEnabled = WizardPages.CanMoveNext;
            bool movePreviousEnabled = WizardPages.CanMovePrevious;

            btnPrevious.Enabled = movePreviousEnabled;
            btnNext.Enabled = moveNextEnabled;
            btnFinish.Enabled = !moveNextEnabled;
            // Step must lie within the FirstStep..LastStep range set in LoadWizard, since
            // ProgressBar rejects a Value outside Minimum..Maximum; with no current page the bar
            // drops to Minimum.
            progressBar.Value = (WizardPages.CurrentPage == null ? progressBar.Minimum : WizardPages.CurrentPage.Step); // just a UI change
        }
        
        private bool CheckPageIsValid()
        {            
            // Returns true when there is no current page or the page reports itself valid.
            // Otherwise it shows the page's message, titled with the form text and the page's step
            // label, and returns false so the caller stops.
            if (WizardPages.CurrentPage != null && !WizardPages.CurrentPage.PageValid)
            {
                MessageBox.Show(this, WizardPages.CurrentPage.ValidationMessage, string.Format("{0} - {1}", this.Text, WizardPages.CurrentPage.StepLabel),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            else
                return true;
        }
            
        public void LoadWizard(bool fIsInitialConfig)
        {
            WizardPages.MovePageFirst();
            progressBar.Minimum = WizardPages.FirstStep;
            progressBar.Maximum = WizardPages.LastStep;
            // catch 'double call to LoadWizard' problem:
            if (moWizConfig == null) {
                // Each mail-server and outgoing setting the wizard can change is copied from the
                // live configuration, so pages start from the current values; a CWizConfig handed
                // to the constructor is kept as it is.
                this.moWizConfig = new CWizConfig(fIsInitialConfig, moPmgConfig.PConfig, moPmgConfig.PLicensePmg);
                moWizConfig.PInternalMailServer.P_ServerType = moPmgConfig.PInternalMailServer.P_ServerType; // remember out options!
                moWizConfig.PInternalMailServer.P_IsLocal = moPmgConfig.PInternalMailServer.P_IsLocal;
                moWizConfig.PInternalMailServer.P_strSendIncomingTo = moPmgConfig.PInternalMailServer.P_strSendIncomingTo;
                moWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig = moPmgConfig.PInternalMailServer.P_intSendIncomingToPortForConfig;
                moWizConfig.PInternalMailServer.P_enumUseSSL = moPmgConfig.PInternalMailServer.P_enumUseSSL;
                moWizConfig.PInternalMailServer.P_enumSmtpAuth = moPmgConfig.PInternalMailServer.P_enumSmtpAuth;
                moWizConfig.PInternalMailServer.P_strSmtpLogin = moPmgConfig.PInternalMailServer.P_strSmtpLogin;
                moWizConfig.PInternalMailServer.P_strSmtpPwd = moPmgConfig.PInternalMailServer.P_strSmtpPwd;
                moWizConfig.PIntMailSrv_MoreParms = false;
                moWizConfig.POutgoing.P_fLic = moPmgConfig.POutgoing.P_fLic;
                moWizConfig.POutgoing.P_TakeCareOf = moPmgConfig.POutgoing.P_TakeCareOf;
                moWizConfig.POutgoing.P_SendDirect = moPmgConfig.POutgoing.P_SendDirect;
                moWizConfig.POutgoing.P_strSendTo = moPmgConfig.POutgoing.P_strSendTo;
                moWizConfig.POutgoing.P_intSendToPort = moPmgConfig.POutgoing.P_intSendToPort;
                moWizConfig.POutgoing.P_fAuthLogin = moPmgConfig.POutgoing.P_fAuthLogin;
                moWizConfig.POutgoing.P_strUsername = moPmgConfig.POutgoing.P_strUsername;
                moWizConfig.POutgoing.P_strPassword = moPmgConfig.POutgoing.P_strPassword;        // encrypted ...
                moWizConfig.POutgoing.P_enuUseSSL = moPmgConfig.POutgoing.P_enuUseSSL;
                // Records whether outgoing handling was on before the wizard started;
                // CheckAndSetOutgoingListenPort reads it to decide whether to overwrite the listen
                // port.
                moWizConfig.POutgoingTakeCareOfInitialState = moPmgConfig.POutgoing.P_TakeCareOf;
                // The listen port is carried over only when outgoing mail is already handled,
                // otherwise it is 0; CheckAndSetOutgoingListenPort fills in a default when the
                // user switches that option on.
                moWizConfig.POutgoing.P_intListenOnPort = moPmgConfig.POutgoing.P_TakeCareOf
                    ? moPmgConfig.POutgoing.P_intListenOnPort : 0;
            }
        }

        private void SaveWizDataToConfig(out bool fCloseWizard)
        {
            // (Called at last wizard step when user clicked the last (Finish) button)
            fCloseWizard = true;
            // Replaces the page area with the status panel, so the progress text written by
            // UpdatePmgServiceOperation is visible during saving and service installation.
            lbPmgServiceOperations.Text = string.Empty;
            contentPanel.Controls.Clear();
            contentPanel.Controls.Add(this.panelPmgService);
            UpdatePmgServiceOperation("Saving configuration settings... done.", true);

            // Values flow back in the reverse direction of LoadWizard; the outgoing block below is
            // copied only when the wizard leaves outgoing handling switched on.
            moPmgConfig.PInternalMailServer.P_ServerType = moWizConfig.PInternalMailServer.P_ServerType;
            moPmgConfig.PInternalMailServer.P_IsLocal = moWizConfig.PInternalMailServer.P_IsLocal;
            moPmgConfig.PInternalMailServer.P_strSendIncomingTo = moWizConfig.PInternalMailServer.P_strSendIncomingTo;
            moPmgConfig.PInternalMailServer.P_intSendIncomingToPortForConfig = moWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig;
            moPmgConfig.PInternalMailServer.P_enumUseSSL = moWizConfig.PInternalMailServer.P_enumUseSSL;
            moPmgConfig.PInternalMailServer.P_enumSmtpAuth = moWizConfig.PInternalMailServer.P_enumSmtpAuth;
            moPmgConfig.PInternalMailServer.P_strSmtpLogin = moWizConfig.PInternalMailServer.P_strSmtpLogin;
            moPmgConfig.PInternalMailServer.P_strSmtpPwd = moWizConfig.PInternalMailServer.P_strSmtpPwd;

            moPmgConfig.POutgoing.P_TakeCareOf = moWizConfig.POutgoing.P_TakeCareOf;
            if (moWizConfig.POutgoing.P_TakeCareOf)
            {
                moPmgConfig.POutgoing.P_intListenOnPort = moWizConfig.POutgoing.P_intListenOnPort;
                if (moWizConfig.POutgoing.P_SendDirect)
                {   // special case for Outbound SMTP Mode 'via DNS', which we are not supporting in
                    // the wizard & yet may be selected in the config form UI afterwards ..
                    // thus we're going to make sure that we're still in 'unlimited' size limit mode
                    // for this outbound mode 'via DNS'.
                    moPmgConfig.POutgoing.P_SendDirect = true;
                    // Example: on an initial configuration the manual limit is always set to
                    // 20480000; on later runs it is set only when the automatic limit was on with
                    // a manual value of 0, so an existing non-zero manual limit is kept. In both
                    // cases the automatic limit ends up off.
                    if (this.moWizConfig.PIsInitialConfiguration || (
                        moPmgConfig.POutgoing.P_fUseAutomaticSizeLimit && moPmgConfig.POutgoing.P_intManualSizeLimit == 0))
                    {
                        moPmgConfig.POutgoing.P_intManualSizeLimit = 20480000;
                    }
                    moPmgConfig.POutgoing.P_fUseAutomaticSizeLimit = false;
                }
                else
                {
                    // Relay mode: the relay host is taken from the wizard, and the automatic limit
                    // is switched on for a first configuration or when the stored configuration is
                    // in direct-send mode.
                    moPmgConfig.POutgoing.P_strSendTo = moWizConfig.POutgoing.P_strSendTo;
                    if (this.moWizConfig.PIsInitialConfiguration || moPmgConfig.POutgoing.P_SendDirect)
                    { moPmgConfig.POutgoing.P_fUseAutomaticSizeLimit = true; }
                }
                moPmgConfig.POutgoing.P_intSendToPort = moWizConfig.POutgoing.P_intSendToPort;
                moPmgConfig.POutgoing.P_fAuthLogin = moWizConfig.POutgoing.P_fAuthLogin;
                moPmgConfig.POutgoing.P_strUsername = moWizConfig.POutgoing.P_strUsername;
                moPmgConfig.POutgoing.P_strPassword = moWizConfig.POutgoing.P_strPassword;        // encrypted already
                moPmgConfig.POutgoing.P_enuUseSSL = moWizConfig.POutgoing.P_enuUseSSL;
                // The priority header name and values come from the internal mail server defaults,
                // not from any outgoing setting.
                moPmgConfig.POutgoing.P_strHeaderPriority = moWizConfig.PInternalMailServer.P_DefaultPriHeaderName;
                moPmgConfig.POutgoing.P_strHeaderValHighPri = moWizConfig.PInternalMailServer.P_DefaultPriHiValue;
                moPmgConfig.POutgoing.P_strHeaderValLowPri = moWizConfig.PInternalMailServer.P_DefaultPriLoValue;
                if (moWizConfig.PInternalMailServer.P_IsLocal)
                {   // set L/O to loopback adapter
                    moPmgConfig.POutgoing.P_strListenOn = "127.0.0.1";
                }
                else
                {   // set L/O to all adapters
                    moPmgConfig.POutgoing.P_strListenOn = String.Empty;
                }
            }

            // Incoming:
            // no modifications ...

            // Options:
            moPmgConfig.POptions.PSchedule.P_enumSequence = oclOptions.CSchedule.SessionSequence.OutQIndependent;
            // The schedule sequence is forced to OutQIndependent and its send-out defaults are
            // applied on every Finish, not only the first.
            moPmgConfig.POptions.PSchedule.M_SendOutSetDefaults();

            // Add entries in collections:
            if (moWizConfig.PFirstPop3Account != null) moPmgConfig.PPop3Accounts.PList.Add(moWizConfig.PFirstPop3Account);
            // The recipient is linked to the first POP3 account, which may be null if none was
            // entered, and gets routing "*" and the wizard's don't-delete flag before it is
            // appended.
            if (moWizConfig.PFirstRecipient != null)
            {
                moWizConfig.PFirstRecipient.PPop3Account = moWizConfig.PFirstPop3Account;
                moWizConfig.PFirstRecipient.PRoutingInfo = '*'.ToString();
                moWizConfig.PFirstRecipient.PSendLogMessage = true;
                moWizConfig.PFirstRecipient.PDontDelete = moWizConfig.PFirstPop3AccountDontDelete;
                moPmgConfig.PRecipients.PList.Add(moWizConfig.PFirstRecipient);
            }

            // Save
            string strReason;
            // A failed save is reported with its reason but does not stop the flow; service
            // installation still follows on an initial configuration.
            if (!moPmgConfig.MSave(out strReason))
            {
                MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.CONFIG_ErrOnSave, strReason),
                                this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);    //always show errors
            }

            // All done? Go for service installation ...
            if (moWizConfig.PIsInitialConfiguration)
            {
                // InstallPmgService may clear fCloseWizard when it hands the service start to the
                // timer.
                InstallPmgService(out fCloseWizard);
            }
        }
        private void InstallPmgService(out bool fCloseWizard)
        {
            bool fIsInstalled = false, fIsRunning = false, fCanPauseAndContinue = false;
            string memErrorMsg;
            bool fStartService = false;
            fCloseWizard = true;
            // This first status query decides whether installation is attempted at all. A service
            // that is already installed is neither reinstalled nor started here, and fCloseWizard
            // stays true.
            uctlDashboard.GetPmgServiceStatus(ref fIsInstalled, ref fIsRunning, ref fCanPauseAndContinue,
                                              out memErrorMsg, moPmgConfig.PLicensePmg);
            if (!fIsInstalled)
            {
                try
                {
                    UpdatePmgServiceOperation("Installing BELBEDOR MailGate windows service... ", false);
                    // Registers the executable from the application folder as a Windows service
                    // with the dependencies reported by oclConfig. The status is then queried
                    // again, because only that result shows whether installation took effect.
                    oclServiceInstaller.InstallService(Path.Combine(moPmgConfig.PConfig.AppPath(), "PMailGat.exe"), "BELBEDOR.MailGate",
                        "BELBEDOR MailGate", "Worker process for BELBEDOR MailGate: POP3/SMTP Gateway for Microsoft Exchange, Lotus Domino.",
                        oclConfig.PMG_ServiceDependencies());
                    UpdatePmgServiceOperation("done", true);
                    uctlDashboard.GetPmgServiceStatus(ref fIsInstalled, ref fIsRunning, ref fCanPauseAndContinue,
                                                      out memErrorMsg, moPmgConfig.PLicensePmg);
                    // Three outcomes: installed with a valid license starts the service by timer,
                    // installed without one reports the license error, and not installed reports
                    // the status error text.
                    if (fIsInstalled && moPmgConfig.PLicensePmg.P_LicenseOK)
                        fStartService = true;
                    else
                        if (fIsInstalled)
                            MessageBox.Show(this, "Cannot start service. No valid license key: " +
                                            moPmgConfig.PLicensePmg.P_strErrMsg, this.Text, MessageBoxButtons.OK,
                                            MessageBoxIcon.Error);
                    else
                            MessageBox.Show(this, "Service installation failed: " + memErrorMsg, this.Text,
                                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                catch (Exception ex)
                {
                    // An exception from installation is shown as plain message text, and the
                    // wizard still closes because fStartService stays false.
                    MessageBox.Show(ex.Message);
                }
            }
            if (fStartService)
            {
                // The start runs on a later timer tick, after the current handler returns, so the
                // status panel gets painted first; that tick closes the form on success.
                fCloseWizard = false; // controlled by timer
                timStartService.Enabled = true;
                timStartService.Start();
            }
        }

        private void UpdatePmgServiceOperation(string strTextToAdd, bool fAddNewLine)
        {
            // Appends rather than replaces, which builds a running log; DoEvents lets the label
            // repaint while the UI thread is busy saving or installing.
            lbPmgServiceOperations.Text += strTextToAdd + (fAddNewLine ? System.Environment.NewLine : string.Empty);
            Application.DoEvents();
        }

        public void LoadNextPage(int pageIndex, int previousPageIndex, bool savePreviousPage)
        {
            // An index of -1 means no page is selected, and the call is then ignored.
            if (pageIndex != -1)
            {   // catch return value -1 for par. pageIndex (calls from init code)
                // Clearing only removes the controls from the panel; the page objects keep their
                // Content, so a page can be shown again later.
                contentPanel.Controls.Clear();

                // Load current page
                contentPanel.Controls.Add(WizardPages[pageIndex].Content);
                WizardPages[pageIndex].Content.Dock = DockStyle.Fill;
                // The previous page saves after the new page's control is in place but before the
                // new page loads, so the new page reads values that already include the edits just
                // made.
                if (savePreviousPage && previousPageIndex != -1)
                {
                    WizardPages[previousPageIndex].Save();
                }
                WizardPages[pageIndex].Load(moWizConfig);

                // Navigation is refreshed last, once CurrentPage reflects the new page.
                UpdateNavigation();
            }
        }

        #region Wizard Navigation Buttons

        private void btnPrevious_Click(object sender, EventArgs e)
        {
            // The server type is passed because the collection's page order depends on it. No
            // validation runs on a backward move; LoadNextPage saves the page being left.
            WizardPages.MovePagePrevious(moWizConfig.PInternalMailServer.P_ServerType);
        }

        private void btnNext_Click(object sender, EventArgs e)
        {
            // An invalid page blocks the move entirely, so nothing is saved.
            if (!CheckPageIsValid()) return;

            if (WizardPages.CanMoveNext)
            {
                WizardPages.CurrentPage.Save(); // the server type chosen on this page picks the next one
                WizardPages.MovePageNext(moWizConfig.PInternalMailServer.P_ServerType);
            }    

        }

        private bool mfFinishClicked = false;
        private void btnFinish_Click(object sender, EventArgs e)
        {
            // Marks that Finish was pressed; WizardHost_FormClosing reads this flag and skips its
            // confirmation.
            mfFinishClicked = true;
            if (!CheckPageIsValid()) return;

            this.NotifyWizardCompleted();
        }

        #endregion

        private void WizardHost_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Confirmation is asked only for closes that came neither from Finish nor from
            // timerClose, which sets Retry. Cancel is the default button, and choosing it keeps
            // the form open.
            if (!mfFinishClicked && this.DialogResult != DialogResult.Retry)
                // user tries to close the window with title bar buttons:
                if (MessageBox.Show(Resources.WIZ_CloseWindow, this.Text, 
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) 
                    == DialogResult.Cancel)
                    e.Cancel = true;
        }

        /// <summary>
        /// With an empty backup the control's text is stored; otherwise the stored text is written
        /// back. Example: a first call with backup null stores the label text, and a later call
        /// after the text changed restores it.
        /// </summary>
        public static void ControlTextSaveAndRestore(Control ctl, ref string backup)
        {
            if (string.IsNullOrEmpty(backup))
                backup = ctl.Text;
            else
                ctl.Text = backup;
        }

        /// <summary>
        /// Returns false only when it had to move the listen port to 2500 and show a warning. It
        /// returns true in every other case, including when outgoing mail is not handled.
        /// </summary>
        public bool CheckAndSetOutgoingListenPort() {
            if (moWizConfig.POutgoing.P_TakeCareOf) {
                // Also set default listening port:
                if (!moWizConfig.POutgoingTakeCareOfInitialState)
                    moWizConfig.POutgoing.P_intListenOnPort = moWizConfig.PInternalMailServer.P_IsLocal ? 2500 : 25;
                // Protect against convenient configuration mistake (taking care of outgoing
                // msgs, with exchange on the same host, and selected listening port == sendto port)
                if (moWizConfig.POutgoing.P_TakeCareOf && moWizConfig.PInternalMailServer.P_IsLocal &&
                    moWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig ==
                    moWizConfig.POutgoing.P_intListenOnPort) {
                    // Example: with a local server whose incoming port is 25, and a listen port
                    // carried over as 25, the two clash, so the listen port becomes 2500 and the
                    // user is shown the new value.
                    moWizConfig.POutgoing.P_intListenOnPort = 2500; // switch to alternative port
                    MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.WIZ_PortConflict,
                        moWizConfig.POutgoing.P_intListenOnPort), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                } else {
                    return true;
                }
            } else {
                return true;    // don't care about the outgoing part
            }
        }

        public static string ThisMachineIpAddr(string thisMach) {
            // Returns the name unchanged when no addresses are found. Otherwise it appends the
            // addresses in parentheses, separated by the GEN_Or resource text with a space on each
            // side, e.g. name (addr1 X addr2).
            string[] ipAddrs = oclUtilC.IpAddressesForLocalMachine(true,false);
            return (ipAddrs != null && ipAddrs.Length > 0) ? 
                thisMach + string.Format(" ({0})", string.Join(" " + Resources.GEN_Or + " ", ipAddrs) ) :
                thisMach;
        }

        // for the case of wizard/license-checker based user support:
        // keeps the UI language and the wizard settings for the caller, then closes by timer
        public void M_CloseByTimer(oclConfig.oeLangID UI_Lang) {
            // Keeps these values for the caller before closing; the close itself waits for
            // timerClose, so it happens outside the current call.
            PUI_Lang = UI_Lang;
            PWizConfig = moWizConfig;
            timerClose.Enabled = true;
            timerClose.Start();
        }
        private void timerClose_Tick(object sender, EventArgs e) {
            // The timer is stopped first so the tick runs only once; Retry makes
            // WizardHost_FormClosing skip the confirmation.
            timerClose.Enabled = false;
            DialogResult = DialogResult.Retry;
            this.Close();
        }

        private void timStartService_Tick(object sender, EventArgs e) {
            // Disabled on entry so the start is attempted in this one tick only.
            timStartService.Enabled = false;
            UpdatePmgServiceOperation("Start BELBEDOR MailGate service... ", false);
            string strError;
            // After a failed first start a second attempt follows straight away, and "done (2)" in
            // the log marks success on that retry. If both attempts fail, the error text is logged
            // and the form stays open.
            if (uctlDashboard.ControlPmgService(true, out strError))
            {
                UpdatePmgServiceOperation("done", true);
                this.Close();
            }
            else {
                if (uctlDashboard.ControlPmgService(true, out strError))
                {
                    UpdatePmgServiceOperation("done (2)", true);
                    this.Close();
                }
                else {
                    UpdatePmgServiceOperation("failed", true);
                    UpdatePmgServiceOperation(strError, true);
                    MessageBox.Show(this, Resources.WIZ_StartServiceFailed, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// Wizard-side working copy of the settings: pages read and write it, and only
        /// SaveWizDataToConfig moves its values into the live configuration.
        /// </summary>
        public class CWizConfig
        {
            public oclConfig PConfig;
            public bool PIntMailSrv_MoreParms;

            /// <summary>
            /// The mail server and outgoing settings start as new objects; LoadWizard fills them
            /// from the live configuration afterwards.
            /// </summary>
            public CWizConfig(bool fIsIntialConfig, oclConfig oConfig, oclLicensePmg oLicensePmg)
            {
                PLicensePmg = oLicensePmg;
                PInternalMailServer = new oclInternalMailServer();
                POutgoing = new oclOutgoing();
                PSmtpAddressAutoComplete = null; // <-- to be overridden by monitors page
                PIsInitialConfiguration = fIsIntialConfig;
                PConfig = oConfig;
                PFirstPop3Account = null;
                PFirstPop3AccountDontDelete = false;
                PFirstRecipient = null;
            }

            public oclLicensePmg PLicensePmg { get; set; }
            public bool PIsInitialConfiguration { get; set; }
            public oclInternalMailServer PInternalMailServer { get; set; }

            public oclOutgoing POutgoing { get; set; }
            public bool POutgoingTakeCareOfInitialState { get; set; }

            public int PIncomingPort  // also I/O arg for std. intr. server access (e.g. PingIntSMTP(...))
            {
                get
                {
                    // 0 stands for the protocol default. With no explicit port, the value comes
                    // from oclConfig.DefaultPort for SMTP under the current SSL setting; otherwise
                    // the configured port is returned unchanged.
                    return PInternalMailServer.P_intSendIncomingToPortForConfig == 0
                        // note: implicit incoming proto is SMTP (still)!
                        ? oclConfig.DefaultPort(this.PInternalMailServer.P_enumUseSSL, oclConfig.oeMailProtocol.SMTP)
                        : PInternalMailServer.P_intSendIncomingToPortForConfig;
                }
            }

            public oclPop3Account PFirstPop3Account { get; set; }
            public bool PFirstPop3AccountDontDelete { get; set; }
            /// <summary>
            /// Appended to the recipients list on Finish only when it is not null.
            /// </summary>
            public oclRecipient PFirstRecipient { get; set; }
            public bool? PSmtpAddressAutoComplete { get; set; } // NULL: subject to setting in the monitors page (already 2nd page, at least for Ex.)
        }
    }
}
