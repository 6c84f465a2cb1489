/*
 * Runs a configuration dashboard page that shows the license holder and expiry, support contract
 * details and the state of a Windows service, with controls to start, stop, install or uninstall
 * that service and to open the outgoing queue and remote control. M_DisplayConfig fills the labels
 * and, when working on local configuration, starts a timer whose first tick comes after about 100
 * ms and whose later ticks come at the designer interval. Each refresh goes through
 * PmgServiceStatus, which resets three state flags and passes them to the static
 * GetPmgServiceStatus. Those flags then set the button text and status image, decide which action
 * a service click takes, and decide what ServiceButtons enables. Click handlers disable the
 * controls and the timer, act on the service, refresh the status and then re-enable everything.
 * When the configuration folder came from the command line, the service and support sections are
 * hidden.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.ServiceProcess;
using System.Diagnostics;
using TalneFen;
using GenUtilB;
using GenUtilC;
using System.Drawing;
using System.IO;
using System.Threading;
using PmgResources.Properties;


namespace Lannetra.Config
{
    public class uctlDashboard : uctlConfig
    {
        #region Private Declarations

        /// <summary>
        /// Supplies the configuration and license objects that every display, refresh and action in
        /// this page reads.
        /// </summary>
        private oclPmgConfig moPmgConfig;

        /// <summary>
        /// Service state flags from the last refresh. They are only correct after PmgServiceStatus
        /// has run, and the click handlers and ServiceButtons act on them as they stand rather than
        /// querying the service again.
        /// </summary>
        private bool mfIsRunning;
        private bool mfIsStopped;
        private bool mfIsInstalled;
        /// <summary>
        /// Set by SetDirty and read by M_Commit, which commits only when this is true.
        /// </summary>
        private bool mfDirty;

        private GroupBox groupboxServiceStatus;
        private System.Windows.Forms.Button cmdOutQueue;
        private System.Windows.Forms.Button cmdRemoteControl;
        private GroupBox groupboxLicensee;
        private Label lbExpires;
        private Label lbLicensee;
        private Label lbServiceStatus;
        private Button cmdServiceControl;
        private LinkLabel linklabelUninstall;
        private System.Windows.Forms.Timer timerServiceStatus;
        private Label lbSvStatusImage;
        private ImageList imagelistServiceStatus;
        private System.ComponentModel.IContainer components;
        private GroupBox groupboxSupport;
        private Label lbSupportContractExpires;
        private TextBox txtSupportContractID;
        private Label lbSupportContractID;
        private LinkLabel linkCheckforUpgrade;
        private ToolTip toolTip;
        private Label lbWarnConfigFileSize;
        private Label lbInfoNotAvailable;

        #endregion Private Declarations


        #region Event handling

        /// <summary>EventHandler wrapper.</summary>
        public event System.EventHandler SettingsChanged;

        #endregion Event handling


        /// <summary>
        /// Needs a ready configuration object, because M_DisplayConfig and every handler
        /// dereference it without a null check.
        /// </summary>
        public uctlDashboard(oclPmgConfig oPmgConfig)
            : base()
        {
            //Required for designer support.
            InitializeComponent();

            //instantiate declarations.
            moPmgConfig = oPmgConfig;
            // Keeps the designer-supplied text of the expiry label in its Tag before
            // M_DisplayConfig replaces the text.
            lbExpires.Tag = lbExpires.Text;
        }		



        #region Overridables

        /// <summary>
        /// M_DisplayConfig()
		/// </summary>
		public override void M_DisplayConfig()
		{
            // Set the group box title.
            groupboxLicensee.Text = Resources.GEN_Licensee + (
                moPmgConfig.PConfig.PConfigFolderFromCommandLine ? " " + string.Format(Resources.GEN_OnMachine, moPmgConfig.PConfig.P_RemoteMachineName) : string.Empty);

            // Initialize fields.
            lbExpires.Text = Resources.GEN_ExpiresOn;
            groupboxSupport.Text = Resources.GEN_SupportContract;
            lbSupportContractID.Text = Resources.GEN_ContractID;
            // The support box and the "information not available" label are opposites, so exactly
            // one of them shows for any configuration source.
            groupboxSupport.Visible = !moPmgConfig.PConfig.PConfigFolderFromCommandLine;
            lbInfoNotAvailable.Visible = moPmgConfig.PConfig.PConfigFolderFromCommandLine;
            linkCheckforUpgrade.Text = Resources.GEN_CheckForUpgrade;

            lbLicensee.Text = moPmgConfig.PLicensePmg.P_Proprio;

            // A DateTime.MinValue expiration means the license has no expiry date, and the label
            // is hidden in that case.
            lbExpires.Visible = moPmgConfig.PLicensePmg.P_datExpiration != System.DateTime.MinValue;
            lbExpires.Text = string.Format(Resources.GEN_ExpiresOn,
                moPmgConfig.PLicensePmg.P_datExpiration == DateTime.MinValue ? oclLicense.CONST_Never : moPmgConfig.PLicensePmg.P_datExpiration.ToShortDateString());

            //support expiration
            MShowsupportInfo(moPmgConfig.PLicensePmg, txtSupportContractID, lbSupportContractExpires, toolTip, linkCheckforUpgrade);

            // When the configuration folder came from the command line, the service box stays
            // hidden and the timer is not started.
            if (moPmgConfig.PConfig.PConfigFolderFromCommandLine)
            {
                groupboxServiceStatus.Visible = false;
            }
            else
            {
                timerServiceStatus.Enabled = true;
                // Stores the designer interval (10000 ms) in Tag so that timerServiceStatus_Tick
                // can restore it. The temporary 100 ms interval makes the first status check
                // appear almost at once instead of after 10 seconds.
                timerServiceStatus.Tag = timerServiceStatus.Interval;
                timerServiceStatus.Interval = 100;
                timerServiceStatus.Start();
            }

            // Runs once per display and may reveal the size warning label.
            CheckConfigFileSize();

            //focus is on first button
            cmdRemoteControl.Focus();
		}



        /// <summary>
        /// M_Commit()
        /// </summary>
        /// <param name="fStayInForm"></param>
        /// <returns></returns>
        public override bool M_Commit(out bool fStayInForm)
        {
            // Set before the early return so that the out parameter is assigned on every path.
            fStayInForm = false; //by default, close form

            //nothing to commit if nothing changed.
            if (!mfDirty) return false;

            // Any page that reaches this line returns true, because ValidateParms returns true
            // with fStayInForm false in every case.
            if (!ValidateParms(out fStayInForm)) return false;

            return true;
        }

        #endregion Overridables


        #region Service methods & handlers

        /// <summary>
        /// Determine Service status and update UI accordingly.
        /// </summary>
        private void PmgServiceStatus()
        {
            // GetPmgServiceStatus only ever sets the running and stopped flags to true, so they
            // must be cleared here first or a running-to-stopped change would leave both set.
            mfIsRunning = false;
            mfIsStopped = false;
            mfIsInstalled = true;

            string strServiceStatus;
            GetPmgServiceStatus(ref mfIsInstalled, ref mfIsRunning, ref mfIsStopped, out strServiceStatus, moPmgConfig.PLicensePmg);
            lbServiceStatus.Text = strServiceStatus;

            // Make the group box visible.
            groupboxServiceStatus.Visible = true;
            // The uninstall link is shown only when the service is installed; ServiceButtons
            // separately enables it only when the service is stopped.
            linklabelUninstall.Visible = mfIsInstalled;

            // Hide the image until the status is known.
            lbSvStatusImage.Visible = false;

            // For paused or pending states, neither flag is set, so the image stays hidden and the
            // button keeps the text it had after the previous refresh.
            if (mfIsInstalled)
            {
                if (mfIsRunning)
                {
                    cmdServiceControl.Text = Resources.DASH_ServcieStop;
                    lbSvStatusImage.ImageKey = "running";
                    lbSvStatusImage.Visible = true;
                }
                if (mfIsStopped)
                {
                    cmdServiceControl.Text = Resources.DASH_ServiceStart;
                    lbSvStatusImage.ImageKey = "stopped";
                    lbSvStatusImage.Visible = true;
                }
            }
            else
            {
                // PMG is not installed...
                cmdServiceControl.Text = Resources.DASH_ServiceInstall;
            }
        }


        /// <summary>
        /// Determine Service status and adjust UI handles accordingly.
        /// </summary>
        internal static void GetPmgServiceStatus(ref bool fIsInstalled, ref bool fIsRunning, ref bool fIsStopped, out string strServiceStatus, 
            GenUtilB.oclLicensePmg oLicensePmg)
        {
            // The controller is created before the existence check, but it is bound to a service
            // name only if the registry key for the service is found.
            ServiceController scController = new ServiceController();

            // A null or false result from the key lookup is treated as not installed (else
            // branch).
            bool? fKeyFound = oclServiceInstaller.ServiceKeyFound("BELBEDOR.MailGate");

            // Overwrites whatever the caller passed in, so the installed flag starts true on every
            // call and is cleared only by the not-installed paths.
            fIsInstalled = true;
            if (fKeyFound.HasValue && fKeyFound.Value)
            {
                try
                {
                    scController.ServiceName = "BELBEDOR.MailGate";
                    // Reading Status throws InvalidOperationException when the service cannot be
                    // found, which the first catch maps to "not installed" even though the key
                    // lookup succeeded.
                    switch (scController.Status)
                    {
                        case ServiceControllerStatus.ContinuePending:
                            strServiceStatus = ServiceControllerStatus.ContinuePending.ToString();
                            break;

                        case ServiceControllerStatus.PausePending:
                            strServiceStatus = ServiceControllerStatus.PausePending.ToString();
                            break;

                        case ServiceControllerStatus.Paused:
                            strServiceStatus = ServiceControllerStatus.Paused.ToString();
                            break;

                        case ServiceControllerStatus.Running:
                            strServiceStatus = ServiceControllerStatus.Running.ToString();
                            fIsRunning = true;
                            break;

                        case ServiceControllerStatus.StartPending:
                            strServiceStatus = ServiceControllerStatus.StartPending.ToString();
                            break;

                        case ServiceControllerStatus.StopPending:
                            strServiceStatus = ServiceControllerStatus.StopPending.ToString();
                            break;

                        case ServiceControllerStatus.Stopped:
                            strServiceStatus = ServiceControllerStatus.Stopped.ToString();
                            fIsStopped = true;
                            break;

                        default:
                            strServiceStatus = "Unknown";
                            break;
                    }

                    scController.Close();

                    // Replaces the plain "Stopped" text with the license error message when the
                    // license is not OK, so that the user sees why a start would be refused.
                    if (fIsInstalled & fIsStopped && !oLicensePmg.P_LicenseOK)
                    {
                        strServiceStatus = string.Format(Resources.DASH_ServiceCannotStart, oLicensePmg.P_strErrMsg);
                    }
                }
                catch (System.InvalidOperationException)
                {
                    // Service is NOT installed.
                    strServiceStatus = Resources.DASH_ServiceNotInstalled;
                    fIsInstalled = false;
                }
                catch (Exception e)
                {
                    // Other failures leave the installed flag true and the running and stopped
                    // flags untouched, so PmgServiceStatus shows neither image and keeps the
                    // previous button text.
                    strServiceStatus = "Unexpected error when trying to read service status: " + e.Message;
                }
            }
            else
            {
                // Service is NOT installed.
                strServiceStatus = Resources.DASH_ServiceNotInstalled;
                fIsInstalled = false;
            }
        }



        /// <summary>
        /// Asks the support object for its data, then works out a visibility flag that is true only
        /// when the license does not expire and the support key is valid and not expired. Every
        /// other combination sets the flag to false.
        /// </summary>
        private void ShowsupportInfo()
        {
            oclProductSupport oSupport = new oclProductSupport("BELBEDOR MailGate");
            oSupport.M_AboutSupport();

            bool fIsVisible = true;
            if (!moPmgConfig.PLicensePmg.P_Expires)
            {
                // License does not expire
                if (oSupport.P_IsValid)
                {
                    if (oSupport.P_IsExpired)
                    {
                        fIsVisible = false;
                    }
                }
                else
                {
                    // No key specified.
                    fIsVisible = false;
                }
            }
            else
            {
                fIsVisible = false;
            }
        }



        /// <summary>
        /// Shows a warning when the configuration file grows past 50,000 bytes, for example 60,000
        /// bytes passes the test. The label's own designer text serves as the format string, and
        /// oclUtilC.ShowSize supplies the formatted size.
        /// </summary>
        private void CheckConfigFileSize()
        {
            const long msgThreshold = 50000L;

            long fileSize = moPmgConfig.PConfig.ConfigIniFileSize;
            if (fileSize > msgThreshold)
            {
                lbWarnConfigFileSize.Text = string.Format(lbWarnConfigFileSize.Text, oclUtilC.ShowSize(fileSize));
                lbWarnConfigFileSize.Visible = true;
            }
        }

        #endregion Service methods & handlers

        #region Form methods & handlers

        /// <summary>
        /// Returns true and sets fStayInForm to false for every input, so a dirty page always
        /// commits.
        /// </summary>
        private bool ValidateParms(out bool fStayInForm)
        {
            // by default, form should close and methods not kept from closing.
            fStayInForm = false;

            return true;
        }



        /// <summary>
        /// Shows an OK/Cancel warning that belongs to the parent form. On OK it focuses the given
        /// control (a null control is skipped) and returns true; on Cancel it returns false and
        /// leaves the focus alone.
        /// </summary>
        private bool DiagResultCancel(string strDialogText, Control ctrl)
        {
            DialogResult eDlgResult;

            eDlgResult = MessageBox.Show(this.FindForm(),
                strDialogText,
                Resources.YMS_DialogTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);

            // Always focus on the last control that the user was editing...
            if (eDlgResult == DialogResult.OK)
            {
                if (ctrl != null)
                {
                    ctrl.Focus();
                }

                return true;
            }

            return false;
        }



        /// <param name="fDirty"></param>
        private void SetDirty(bool fDirty)
        {
            // Stores the flag before raising the event, so listeners that call M_Commit see the
            // page as dirty. Clearing the flag raises no event.
            mfDirty = fDirty;

            if (fDirty && SettingsChanged != null)
            {
                SettingsChanged(null, new System.EventArgs());
            }
        }



        /// <summary>
        /// Event-handler wrapper that lets any control's change event mark the page dirty.
        /// </summary>
        private void Setdirty_call(object sender, EventArgs e)
        {
            SetDirty(true);
        }

        #endregion form methods & handlers


        #region UI handlers

        /// <summary>
        /// Shared Paint handler for the three group boxes. It redraws each box with the page
        /// background and black border and text colors.
        /// </summary>
        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            GroupBox groupboxTmp = (GroupBox)sender;
            oclUtilC.DrawGroupBox(this.BackColor, groupboxTmp, e.Graphics, Color.Black, Color.Black);
        }



        /// <summary>
        /// Opens the outgoing queue form modally over the parent form, passing the outgoing data
        /// and configuration, with false as the third argument.
        /// </summary>
        private void cmdOutQueue_Click(object sender, EventArgs e)
        {
            frmOutQ frmTmp = new frmOutQ(moPmgConfig.POutgoing, moPmgConfig.PConfig, false);
            frmTmp.ShowDialog(this.FindForm());
        }

        #endregion UI handlers


        #region Service object handlers

        /// <summary>
        /// UI wrapper around the static overload. It shows any error text in a message box titled
        /// with the parent form's caption.
        /// </summary>
        private void ControlPmgService(bool fStartStopBar)
        {
            string strErrMsg;
            
            if (!ControlPmgService(fStartStopBar, out strErrMsg))
            {
                // If an exception was raised, report the problem...
                MessageBox.Show(this.FindForm(),
                    strErrMsg, this.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }



        /// <summary>
        /// Starts the service only from Stopped and stops it only from Running; any other state is
        /// left alone and still returns true with an empty message. WaitForStatus throws if the
        /// target state is not reached within 30 seconds, and the inner catch reports that throw.
        /// </summary>
        public static bool ControlPmgService(bool fStartStopBar, out string strErrMsg)
        {
            // 30 second timeout on stop/start call.
            TimeSpan tsTimeout = new TimeSpan(0, 0, 30);

            const string msConst_Service = "service";
            const string msConst_FailedToStart = "Error: could not {0} the {1} {2} ({3}).";

            // The outer catch handles failures while creating the controller or setting its name,
            // which happen before the inner try and its finally.
            try
            {
                // Open the service object.
                ServiceController scController = new ServiceController();
                scController.ServiceName = "BELBEDOR.MailGate";

                try
                {
                    // The CHourGlass object is disposed when the block ends, including when an
                    // exception is thrown inside it.
                    using (new CHourGlass(true))
                    {
                        // Attempt to [re]start or stop the PMG Service...
                        if (fStartStopBar)
                        {
                            if (scController.Status == ServiceControllerStatus.Stopped)
                            {
                                scController.Start();
                                scController.WaitForStatus(ServiceControllerStatus.Running, tsTimeout);
                            }
                        }
                        else
                        {
                            if (scController.Status == ServiceControllerStatus.Running)
                            {
                                scController.Stop();
                                scController.WaitForStatus(ServiceControllerStatus.Stopped, tsTimeout);
                            }
                        }
                    }

                    strErrMsg = string.Empty;
                    return true;
                }
                catch (Exception e)
                {
                    // If an exception was raised, report the problem...
                    strErrMsg = string.Format(msConst_FailedToStart,
                        fStartStopBar ? "start" : "stop",
                        "BELBEDOR MailGate", msConst_Service, e.Message);

                    return false;
                }
                finally
                {
                    // Release the PmgService object.
                    scController.Close();
                }
            }
            catch (Exception ex)
            {
                strErrMsg = string.Format("Error: could not get service handle ({0}).", ex.Message);
                return false;
            }
        }



        /// <summary>
        /// Uses the flags from the last refresh. Installed and stopped means start, installed and
        /// running means stop, and not installed means install. A paused or pending service
        /// therefore gets only a status refresh.
        /// </summary>
        private void cmdServiceControl_Click(object sender, EventArgs e)
        {
            // handle sudden mouse clicks while page is "busy".
            ServiceButtons(false);

            // Controls are disabled first, which also stops the timer, so a tick cannot refresh
            // the flags while the action runs.
            if (mfIsInstalled)
            {
                if (mfIsStopped)
                {
                    // Attempt to [re]start the PMG Service...
                    ControlPmgService(true);
                }
                if (mfIsRunning)
                {
                    ControlPmgService(false);
                }

                PmgServiceStatus();
            }
            else
            {
                // Install the PMG Service program...
                try
                {
                    using (new CHourGlass(true))
                    {
                        // Registers the executable found in the application folder under the fixed
                        // service name, with its display name, description and dependency list.
                        oclServiceInstaller.InstallService(
                            System.IO.Path.Combine(moPmgConfig.PConfig.AppPath(), "PMailGat.exe"),
                            "BELBEDOR.MailGate",
                            "BELBEDOR MailGate",
                            "Worker process for BELBEDOR MailGate: POP3/SMTP Gateway for Microsoft Exchange, Lotus Domino.",
                            oclConfig.PMG_ServiceDependencies());
                    }

                    // If the install throws, this refresh is skipped and the flags keep their old
                    // values until the next timer tick.
                    PmgServiceStatus();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }

            // allow button clicks
            ServiceButtons(true);
        }



        /// <summary>
        /// Uninstalls the service, then refreshes so that the flags, button text and link
        /// visibility show the change. Any error is shown in a plain message box.
        /// </summary>
        private void linklabelUninstall_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // handle sudden mouse clicks while page is "busy".
            ServiceButtons(false);

            try
            {
                using (new CHourGlass(true))
                {
                    oclServiceInstaller.UnInstallService("BELBEDOR.MailGate");
                }

                PmgServiceStatus();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

            // allow button clicks
            ServiceButtons(true);
        }



        /// <summary>
        /// The service button stays usable when the license is OK, when the service is running (so
        /// stopping is still possible), or when it is not installed (so installing is possible).
        /// For example, with a bad license and a stopped service the button is disabled while
        /// uninstall stays enabled. Passing false also stops the timer.
        /// </summary>
        private void ServiceButtons(bool fEnable)
        {
            cmdServiceControl.Enabled = fEnable && (moPmgConfig.PLicensePmg.P_LicenseOK || mfIsRunning || !mfIsInstalled);
            linklabelUninstall.Enabled = fEnable && mfIsStopped;
            timerServiceStatus.Enabled = fEnable;
        }



        /// <summary>
        /// Restores the 10,000 ms interval saved by M_DisplayConfig, so only the first tick uses
        /// the 100 ms interval. Disabling first keeps clicks and overlapping ticks out during the
        /// refresh.
        /// </summary>
        private void timerServiceStatus_Tick(object sender, EventArgs e)
        {
            ServiceButtons(false);
            timerServiceStatus.Interval = (int)timerServiceStatus.Tag;
            PmgServiceStatus();
            ServiceButtons(true);
        }


        #endregion Service object handlers


        #region Remote Control handlers

        /// <summary>
        /// Passes the local command-task argument only for local configuration; for a command-line
        /// configuration folder, no argument is passed.
        /// </summary>
        private void cmdRemoteControl_Click(object sender, EventArgs e)
        {
            frmConfigMain.StartRemoteControl(moPmgConfig.PConfig.RemoteControlPath(), 
                moPmgConfig.PConfig.PConfigFolderFromCommandLine ? string.Empty : " /CommTask localhost", 
                ProcessWindowStyle.Normal, this.FindForm());
        }


        /// <summary>
        /// Hands the clicked link to oclUtilC.LinkLabelOpenLink to open.
        /// </summary>
        private void linkCheckforUpgrade_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            oclUtilC.LinkLabelOpenLink(e);
        }

        /// <summary>
        /// Opens the configuration help file at a fixed topic number when the size warning is
        /// clicked.
        /// </summary>
        private void lbWarnConfigFileSize_Click(object sender, EventArgs e)
        {
            frmConfigMain.ShowHelpByTopic(this, moPmgConfig.PConfig.HelpFile(), 730);
        }


        #endregion Remote Control handlers


        #region Component Designer generated code


        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // Disposes the designer container, which also holds the image list, the timer and the
            // tooltip, before the base class runs its own cleanup.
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
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlDashboard));
            this.groupboxLicensee = new System.Windows.Forms.GroupBox();
            this.lbLicensee = new System.Windows.Forms.Label();
            this.lbExpires = new System.Windows.Forms.Label();
            this.groupboxServiceStatus = new System.Windows.Forms.GroupBox();
            this.lbSvStatusImage = new System.Windows.Forms.Label();
            this.imagelistServiceStatus = new System.Windows.Forms.ImageList(this.components);
            this.linklabelUninstall = new System.Windows.Forms.LinkLabel();
            this.cmdServiceControl = new System.Windows.Forms.Button();
            this.lbServiceStatus = new System.Windows.Forms.Label();
            this.cmdRemoteControl = new System.Windows.Forms.Button();
            this.cmdOutQueue = new System.Windows.Forms.Button();
            this.timerServiceStatus = new System.Windows.Forms.Timer(this.components);
            this.groupboxSupport = new System.Windows.Forms.GroupBox();
            this.lbSupportContractExpires = new System.Windows.Forms.Label();
            this.txtSupportContractID = new System.Windows.Forms.TextBox();
            this.lbSupportContractID = new System.Windows.Forms.Label();
            this.linkCheckforUpgrade = new System.Windows.Forms.LinkLabel();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.lbWarnConfigFileSize = new System.Windows.Forms.Label();
            this.lbInfoNotAvailable = new System.Windows.Forms.Label();
            this.groupboxLicensee.SuspendLayout();
            this.groupboxServiceStatus.SuspendLayout();
            this.groupboxSupport.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupboxLicensee
            // 
            resources.ApplyResources(this.groupboxLicensee, "groupboxLicensee");
            this.groupboxLicensee.Controls.Add(this.lbLicensee);
            this.groupboxLicensee.Controls.Add(this.lbExpires);
            this.groupboxLicensee.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxLicensee.Name = "groupboxLicensee";
            this.groupboxLicensee.TabStop = false;
            this.groupboxLicensee.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbLicensee
            // 
            resources.ApplyResources(this.lbLicensee, "lbLicensee");
            this.lbLicensee.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbLicensee.Name = "lbLicensee";
            // 
            // lbExpires
            // 
            resources.ApplyResources(this.lbExpires, "lbExpires");
            this.lbExpires.Name = "lbExpires";
            // 
            // groupboxServiceStatus
            // 
            resources.ApplyResources(this.groupboxServiceStatus, "groupboxServiceStatus");
            this.groupboxServiceStatus.Controls.Add(this.lbSvStatusImage);
            this.groupboxServiceStatus.Controls.Add(this.linklabelUninstall);
            this.groupboxServiceStatus.Controls.Add(this.cmdServiceControl);
            this.groupboxServiceStatus.Controls.Add(this.lbServiceStatus);
            this.groupboxServiceStatus.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxServiceStatus.Name = "groupboxServiceStatus";
            this.groupboxServiceStatus.TabStop = false;
            this.groupboxServiceStatus.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbSvStatusImage
            // 
            resources.ApplyResources(this.lbSvStatusImage, "lbSvStatusImage");
            this.lbSvStatusImage.ImageList = this.imagelistServiceStatus;
            this.lbSvStatusImage.Name = "lbSvStatusImage";
            // 
            // imagelistServiceStatus
            // 
            this.imagelistServiceStatus.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imagelistServiceStatus.ImageStream")));
            this.imagelistServiceStatus.TransparentColor = System.Drawing.Color.Transparent;
            this.imagelistServiceStatus.Images.SetKeyName(0, "stopped");
            this.imagelistServiceStatus.Images.SetKeyName(1, "running");
            // 
            // linklabelUninstall
            // 
            resources.ApplyResources(this.linklabelUninstall, "linklabelUninstall");
            this.linklabelUninstall.Name = "linklabelUninstall";
            this.linklabelUninstall.TabStop = true;
            this.linklabelUninstall.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linklabelUninstall_LinkClicked);
            // 
            // cmdServiceControl
            // 
            resources.ApplyResources(this.cmdServiceControl, "cmdServiceControl");
            this.cmdServiceControl.Name = "cmdServiceControl";
            this.cmdServiceControl.UseVisualStyleBackColor = true;
            this.cmdServiceControl.Click += new System.EventHandler(this.cmdServiceControl_Click);
            // 
            // lbServiceStatus
            // 
            resources.ApplyResources(this.lbServiceStatus, "lbServiceStatus");
            this.lbServiceStatus.Name = "lbServiceStatus";
            // 
            // cmdRemoteControl
            // 
            resources.ApplyResources(this.cmdRemoteControl, "cmdRemoteControl");
            this.cmdRemoteControl.Name = "cmdRemoteControl";
            this.cmdRemoteControl.UseVisualStyleBackColor = true;
            this.cmdRemoteControl.Click += new System.EventHandler(this.cmdRemoteControl_Click);
            // 
            // cmdOutQueue
            // 
            resources.ApplyResources(this.cmdOutQueue, "cmdOutQueue");
            this.cmdOutQueue.Name = "cmdOutQueue";
            this.cmdOutQueue.UseVisualStyleBackColor = true;
            this.cmdOutQueue.Click += new System.EventHandler(this.cmdOutQueue_Click);
            // 
            // timerServiceStatus
            // 
            this.timerServiceStatus.Interval = 10000;
            this.timerServiceStatus.Tick += new System.EventHandler(this.timerServiceStatus_Tick);
            // 
            // groupboxSupport
            // 
            resources.ApplyResources(this.groupboxSupport, "groupboxSupport");
            this.groupboxSupport.Controls.Add(this.lbSupportContractExpires);
            this.groupboxSupport.Controls.Add(this.txtSupportContractID);
            this.groupboxSupport.Controls.Add(this.lbSupportContractID);
            this.groupboxSupport.Controls.Add(this.linkCheckforUpgrade);
            this.groupboxSupport.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxSupport.Name = "groupboxSupport";
            this.groupboxSupport.TabStop = false;
            this.groupboxSupport.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbSupportContractExpires
            // 
            resources.ApplyResources(this.lbSupportContractExpires, "lbSupportContractExpires");
            this.lbSupportContractExpires.Name = "lbSupportContractExpires";
            // 
            // txtSupportContractID
            // 
            this.txtSupportContractID.BackColor = System.Drawing.Color.White;
            this.txtSupportContractID.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.txtSupportContractID, "txtSupportContractID");
            this.txtSupportContractID.Name = "txtSupportContractID";
            this.txtSupportContractID.ReadOnly = true;
            // 
            // lbSupportContractID
            // 
            resources.ApplyResources(this.lbSupportContractID, "lbSupportContractID");
            this.lbSupportContractID.Name = "lbSupportContractID";
            // 
            // linkCheckforUpgrade
            // 
            resources.ApplyResources(this.linkCheckforUpgrade, "linkCheckforUpgrade");
            this.linkCheckforUpgrade.Name = "linkCheckforUpgrade";
            this.linkCheckforUpgrade.TabStop = true;
            this.linkCheckforUpgrade.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkCheckforUpgrade_LinkClicked);
            // 
            // lbWarnConfigFileSize
            // 
            resources.ApplyResources(this.lbWarnConfigFileSize, "lbWarnConfigFileSize");
            this.lbWarnConfigFileSize.BackColor = System.Drawing.SystemColors.Info;
            this.lbWarnConfigFileSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbWarnConfigFileSize.Name = "lbWarnConfigFileSize";
            this.lbWarnConfigFileSize.Click += new System.EventHandler(this.lbWarnConfigFileSize_Click);
            // 
            // lbInfoNotAvailable
            // 
            resources.ApplyResources(this.lbInfoNotAvailable, "lbInfoNotAvailable");
            this.lbInfoNotAvailable.BackColor = System.Drawing.SystemColors.Info;
            this.lbInfoNotAvailable.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbInfoNotAvailable.Name = "lbInfoNotAvailable";
            // 
            // uctlDashboard
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lbInfoNotAvailable);
            this.Controls.Add(this.lbWarnConfigFileSize);
            this.Controls.Add(this.groupboxSupport);
            this.Controls.Add(this.groupboxLicensee);
            this.Controls.Add(this.groupboxServiceStatus);
            this.Controls.Add(this.cmdRemoteControl);
            this.Controls.Add(this.cmdOutQueue);
            this.Name = "uctlDashboard";
            this.groupboxLicensee.ResumeLayout(false);
            this.groupboxServiceStatus.ResumeLayout(false);
            this.groupboxServiceStatus.PerformLayout();
            this.groupboxSupport.ResumeLayout(false);
            this.groupboxSupport.PerformLayout();
            this.ResumeLayout(false);

        }
		#endregion
        

    }//end of class
}//end of namespace
