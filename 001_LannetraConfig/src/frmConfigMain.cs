/*
 * Hosts a left column of navigation buttons and a right pane that shows one settings control at a
 * time, all editing the shared oclPmgConfig object passed to the constructor. Each button handler
 * first calls SwitchTask, which commits the pane currently shown and records dirty flags; only if
 * that commit is not aborted does the handler build the new control, place it with ShowRightPane,
 * hook its change events and recolor its button. A change event from any pane enables the Save
 * button, and Save commits the shown pane through the JustCommit task before writing the
 * configuration. Closing with unsaved changes offers to save along the same commit-then-save path.
 * On first display the form lays out the buttons, may offer a desktop shortcut, creates default
 * templates, reports license problems and opens the dashboard.
 */
namespace Lannetra.Config
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data;
    using System.Diagnostics;
    using System.Drawing;
    using System.Windows.Forms;

    using TalneFen;
    using GenUtilB;
    using GenUtilC;
    using Lannetra.Config.Utility;

    /// <summary>
    /// Main configuration window.
    /// </summary>
    public class frmConfigMain : System.Windows.Forms.Form
    {
        /// <summary>
        /// Starts at the enum default None, so the first SwitchTask has no pane to commit.
        /// </summary>
        CurrentTask mCurrentTask;
        /// <summary>
        /// Names the pane shown on the right. JustCommit is never stored in mCurrentTask; it only
        /// asks SwitchTask to commit the shown pane without leaving it.
        /// </summary>
        enum CurrentTask
        {
            None,
            JustCommit,
            Dashboard,
            Mailserver,
            Pop3Accounts,
            Recipients,
            ServiceOptions,
            Rules,
            Outgoing,
            About
        }

        /// <summary>
        /// Shared configuration that every pane control receives and edits in memory; MSave writes
        /// it out.
        /// </summary>
        oclPmgConfig moLannetraConfig = null;
        /// <summary>
        /// The dirty flags are only ever ORed with commit results in this form, so once a pane
        /// reports a change the flag stays true.
        /// </summary>
        bool mfDirtyRecipients = false;
        bool mfDirtyPop3Accounts = false;
        bool mfDirtyRules    = false;
        bool mfDirtyConfig   = false;
        /// <summary>
        /// Set from the constructor argument; read once in the Shown handler to decide whether to
        /// offer a desktop shortcut.
        /// </summary>
        bool mfMakeShortCut = false;

        // Commonly used colors.
        public static Color COLOR_Alert
        {
            get { return Color.Khaki; }
        }

        /// <summary>
        /// These two values equal the colors the designer gives each navigation button, so
        /// ButtonColor(cmd, false) restores the button's initial look.
        /// </summary>
        private Color buttonHover = Color.FromArgb(127, 193, 222);	// Light blue
        private Color buttonNormal = Color.FromArgb(113, 177, 209);	// Darker blue
        private Color buttonSelectedBack = Color.FromArgb(255, 255, 255); // White
        /// <summary>
        /// Save is green while there are unsaved changes and white once it is disabled.
        /// </summary>
        private Color buttonEnabledBack = Color.FromArgb(139, 197, 63); // green
        private Color buttonDisabledBack = Color.FromArgb(255, 255, 255); // white

        /// <summary>
        /// Running product of every autoscale factor passed to ScaleControl, used in the Shown
        /// handler to scale the splitter position.
        /// </summary>
        private SizeF mScale = new SizeF(1,1);

        public frmConfigMain(oclPmgConfig oLannetraConfig, bool fCanMakeShortCut)
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            DialogResult = DialogResult.OK;

            this.moLannetraConfig = oLannetraConfig;
            // Copies the license's outgoing permission into the outgoing settings before any pane
            // reads them.
            oLannetraConfig.POutgoing.P_fLic = oLannetraConfig.PLicensePmg.P_AllowOutgoing;

            this.helpProvider.HelpNamespace = moLannetraConfig.PConfig.HelpFile();
            // Sets the default help topic for the whole form; each pane handler later replaces it
            // with its own topic.
            this.SetHelptopicID(this, (int)HELPTOPIC.CONFIG_Start);

            mfMakeShortCut = fCanMakeShortCut;
        }

        public Utility.frmTryContentCheck PfrmTryContentCheck { get; set; }

        #region Show UI
        /// <summary>
        /// Replaces the right pane with rightControl. Fixed-height panes keep their designed height
        /// and set the panel's scroll minimum to intAutoScrollHeight so a smaller window scrolls;
        /// other panes take the full panel size with no scroll minimum.
        /// </summary>
        private void ShowRightPane(uctlConfig rightControl, bool fKeepControlHeight, int intAutoScrollHeight)
        {
            splitMain.Panel2.Controls.Clear();
            if (fKeepControlHeight)
            {
                rightControl.Size = new Size(splitMain.Panel2.ClientSize.Width, rightControl.Size.Height);
            }
            else
            {
                rightControl.Size = new Size(splitMain.Panel2.ClientSize.Width, splitMain.Panel2.ClientSize.Height);
            }
            splitMain.Panel2.Controls.Add((Control)rightControl);
            rightControl.Dock = DockStyle.Fill;
            if (fKeepControlHeight)
            {
                // Example: a pane designed 600 high in a panel 450 high gets a scroll range of
                // 600, so its lower part stays reachable.
                splitMain.Panel2.AutoScrollMinSize = new Size(0, intAutoScrollHeight);
            }
            else
            {
                splitMain.Panel2.AutoScrollMinSize = new Size(0, 0);
            }

            // Loads the configuration values into the control only after it sits in the panel with
            // its final size.
            rightControl.M_DisplayConfig();
            rightControl.Focus(); // --> so control doesn't get destructed while still being active
        }
        private void cmdDashboard_Click(object sender, System.EventArgs e)
        {
            // SwitchTask returns false when this pane is already shown or the previous pane
            // aborted its commit; the old pane then stays and nothing is rebuilt.
            if (!SwitchTask(CurrentTask.Dashboard)) { return; }
            uctlDashboard oControl = new uctlDashboard(moLannetraConfig);
            ShowRightPane(oControl, true, oControl.Size.Height);
            oControl.SettingsChanged += new System.EventHandler(SettingsChanged);
            ButtonColor(cmdDashboard, true);
            SetHelptopicID(this, (int)HELPTOPIC.CONFIG_Start);
        }

        private void cmdMailServer_Click(object sender, System.EventArgs e)
        {
            if (!SwitchTask(CurrentTask.Mailserver)) { return; }
            uctlIntMailSrv oControl = new uctlIntMailSrv(moLannetraConfig.PInternalMailServer, moLannetraConfig);
            ShowRightPane(oControl, true, oControl.Size.Height);
            oControl.SettingsChanged += new System.EventHandler(SettingsChanged);
            ButtonColor(cmdMailSrv, true);
            SetHelptopicID(this, (int)HELPTOPIC.CONFIG_Start);
        }

        private void cmdPop3Accounts_Click(object sender, System.EventArgs e)
        {
            if (!SwitchTask(CurrentTask.Pop3Accounts)) { return; }
            uctlPop3Accounts oControl = new uctlPop3Accounts(moLannetraConfig);
            oControl.SettingsChanged += new System.EventHandler(SettingsChanged);
            // The POP3 pane also raises RecipientsChanged, which marks recipients dirty besides
            // enabling Save.
            oControl.RecipientsChanged += new System.EventHandler(RecipientsChanged);
            ShowRightPane(oControl, false, 0);
            ButtonColor(cmdPop3Accounts, true);
            SetHelptopicID(this, (int)HELPTOPIC.CONFIG_POP3);
        }

        private void cmdRecips_Click(object sender, System.EventArgs e)
        {
            if (!SwitchTask(CurrentTask.Recipients)) { return; }
            uctlRecipients oControl = new uctlRecipients(moLannetraConfig, moLannetraConfig.PRecipients, moLannetraConfig.PPop3Accounts, false, false);
            oControl.SettingsChanged += new System.EventHandler(SettingsChanged);
            ShowRightPane(oControl, false, 0);
            ButtonColor(cmdRecips, true);
            SetHelptopicID(this, (int)HELPTOPIC.INTSERV_PEOPLE_LIST);
        }

        private void cmdRules_Click(object sender, System.EventArgs e)
        {
            if (!SwitchTask(CurrentTask.Rules)) { return; }
            uctlRules oControl = new uctlRules(moLannetraConfig);
            oControl.SettingsChanged += new System.EventHandler(SettingsChanged);
            ShowRightPane(oControl, false, 0);
            ButtonColor(cmdRules, true);
            SetHelptopicID(this, (int)HELPTOPIC.INTSERV_RULE_LIST);
        }

        private void cmdOutgoing_Click(object sender, System.EventArgs e)
        {
            // A second click on Outgoing only moves focus to the pane's tab; SwitchTask then
            // returns false, so the pane is not rebuilt.
            if (this.mCurrentTask == CurrentTask.Outgoing)
            {
                GetRightControl().M_SetFocusToTab();
            }

            if (!SwitchTask(CurrentTask.Outgoing)) { return; }
            uctlOutgoing oControl = new uctlOutgoing(moLannetraConfig);
            ShowRightPane(oControl, true, oControl.Size.Height);
            oControl.SettingsChanged += new System.EventHandler(SettingsChanged);
            ButtonColor(cmdOutgoing, true);
            SetHelptopicID(this, (int)HELPTOPIC.CONFIG_SERVICE_OUTGOING);
            oControl.Focus();
        }

        private void cmdServiceOptions_Click(object sender, System.EventArgs e)
        {
            if (this.mCurrentTask == CurrentTask.ServiceOptions)
            {
                GetRightControl().M_SetFocusToTab();
            }

            if (!SwitchTask(CurrentTask.ServiceOptions)) { return; }
            uctlServiceOptions oControl = new uctlServiceOptions(moLannetraConfig);
            ShowRightPane(oControl, true, oControl.Size.Height);
            oControl.SettingsChanged += new System.EventHandler(SettingsChanged);
            ButtonColor(cmdServiceOptions, true);
            SetHelptopicID(this, (int)HELPTOPIC.SERVICE_GENERAL);
            oControl.Focus();
        }

        private void cmdAbout_Click(object sender, System.EventArgs e)
        {
            if (!SwitchTask(CurrentTask.About)) { return; }
            uctlAbout oControl = new uctlAbout(moLannetraConfig);
            ShowRightPane(oControl, true, oControl.Size.Height);
            // The About pane's change event goes to LicenseChanged rather than SettingsChanged, so
            // it shows license errors instead of enabling Save.
            oControl.SettingsChanged += new System.EventHandler(LicenseChanged);
            ButtonColor(cmdAbout, true);
            SetHelptopicID(this, (int)HELPTOPIC.CONFIG_Start);
        }

        /// <summary>
        /// Commits the shown pane and, unless aborted, records newTask as current. M_Commit returns
        /// whether the pane changed data, which is ORed into the matching dirty flag. Example: with
        /// Rules shown and newTask Outgoing, the rules pane commits, mfDirtyRules picks up its
        /// result, mCurrentTask becomes Outgoing and cmdRules returns to normal color; the caller
        /// then colors cmdOutgoing.
        /// </summary>
        private bool SwitchTask(CurrentTask newTask)
        {
            // None is excluded so that SwitchTask(None) still commits the shown pane and clears
            // the current task when the form closes.
            if (mCurrentTask == newTask && mCurrentTask != CurrentTask.None) { return false; }
            bool fIsSameTaskAfterCommit;
            bool fAborted = false;
            Button oButtonToBeUnselected = null;
            switch (mCurrentTask)
            {
                case CurrentTask.Dashboard:
                    mfDirtyConfig |= GetRightControl().M_Commit(out fAborted);
                    oButtonToBeUnselected = cmdDashboard;
                    break;

                case CurrentTask.Mailserver:
                    // The mail server pane is cast to call its own M_Commit rather than the
                    // uctlConfig overload used by the other panes.
                    mfDirtyConfig |= ((uctlIntMailSrv)GetRightControl()).M_Commit(out fAborted);
                    oButtonToBeUnselected = cmdMailSrv;
                    break;

                case CurrentTask.Pop3Accounts:
                    bool fDirtyPop3OrRecips;
                    // Here the out value reports new recipients, not an abort, so this pane cannot
                    // cancel the switch.
                    mfDirtyPop3Accounts |= GetRightControl().M_Commit(out fDirtyPop3OrRecips);
                    mfDirtyRecipients |= fDirtyPop3OrRecips; // --> there might be new recips for checked Pop3 accounts
                    oButtonToBeUnselected = cmdPop3Accounts;
                    break;

                case CurrentTask.Recipients:
                    // Recipients and Rules use the overload without an abort flag, so leaving them
                    // always proceeds.
                    mfDirtyRecipients |= GetRightControl().M_Commit();
                    oButtonToBeUnselected = cmdRecips;
                    break;

                case CurrentTask.Rules:
                    mfDirtyRules |= GetRightControl().M_Commit();
                    oButtonToBeUnselected = cmdRules;
                    break;

                case CurrentTask.ServiceOptions:
                    mfDirtyConfig |= GetRightControl().M_Commit(out fAborted);
                    oButtonToBeUnselected = cmdServiceOptions;
                    break;

                case CurrentTask.Outgoing:
                    mfDirtyConfig |= GetRightControl().M_Commit(out fIsSameTaskAfterCommit, out fAborted);
                    oButtonToBeUnselected = cmdOutgoing;
                    break;

                case CurrentTask.About:
                    mfDirtyConfig |= GetRightControl().M_Commit(out fAborted);
                    oButtonToBeUnselected = cmdAbout;
                    break;

                case CurrentTask.None:
                    // no Commit
                    break;

                case CurrentTask.JustCommit:
                    // commit done at 2nd call below
                    break;
            }

            // On abort the task and button colors stay as they were, and callers leave the current
            // pane in place.
            if (fAborted) { return false; }

            // --> UI has been successfully committed
            if (newTask != CurrentTask.JustCommit)
            {
                // For JustCommit the current pane and its selected button stay, so the same pane
                // is committed again on the next switch.
                mCurrentTask = newTask;
                if (oButtonToBeUnselected != null)
                {
                    ButtonColor(oButtonToBeUnselected, false);
                }
            }
            return true;
        }

        private void ButtonColor(Button cmd, Boolean fselected)
        {
            // A selected button uses white for both normal and hover, so hovering does not change
            // it.
            cmd.BackColor = (fselected ? buttonSelectedBack : buttonNormal);
            cmd.FlatAppearance.MouseOverBackColor = (fselected ? buttonSelectedBack : buttonHover);
        }

        private uctlConfig GetRightControl()
        {
            // Returns null for an empty panel; SwitchTask only uses the result for a non-None
            // task, which is set only after a pane has been shown.
            if (splitMain.Panel2.Controls.Count == 0) { return null; }
            return splitMain.Panel2.Controls[0] as uctlConfig;
        }
        #endregion

        private void frmConfigMain_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            // If cmdSave not enabled, then no changes to save.
            if (! cmdSave.Enabled) { return; }

            DialogResult drSaveChanges = MessageBox.Show(this,
                PmgResources.Properties.Resources.CONFIG_SettingsChanged,
                this.Text, MessageBoxButtons.YesNoCancel,
                MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);

            if (drSaveChanges == DialogResult.Cancel)
            {
                e.Cancel = true;
                return;
            }
            if (drSaveChanges == DialogResult.Yes)
            {
                // Commits the shown pane into moLannetraConfig first; with the task then None, the
                // JustCommit inside cmdSave_Click has nothing left to commit.
                if (! SwitchTask(CurrentTask.None)) { e.Cancel = true; return; } // commit the last control

                cmdSave_Click(null, null);
                // A failed MSave leaves Save enabled, which is how a failed save is detected here.
                if (cmdSave.Enabled) { e.Cancel = true; } // save failed, keep the window open
            }
        }

        private void SettingsChanged(object sender, System.EventArgs e)
        {
            cmdSave.Enabled = true;
            cmdSave.BackColor = buttonEnabledBack;
        }

        private void RecipientsChanged(object sender, System.EventArgs e)
        {
            // --> some datagrid rows may have been reordered, so make sure that
            //     the user list is regenerated and DispatchSendInf->IniKey data
            //     sent
            mfDirtyRecipients = true;
            SettingsChanged(null, null);
        }

        private void LicenseChanged(object sender, System.EventArgs e)
        {
            GetLicenseInfo();
        }

        /// <summary>
        /// True when the license allows rules or an external log send target is set; an empty or
        /// null target counts as unset.
        /// </summary>
        public bool P_NeedAllowSendingOnly
        {
            get
            {
                return this.moLannetraConfig.PLicensePmg.P_AllowRules
                    || !string.IsNullOrEmpty(this.moLannetraConfig.POptions.PLogging.PSendLogMsgXtern);
            }
        }

        private void cmdSave_Click(object sender, System.EventArgs e)
        {
            // Commits the shown pane so MSave writes its latest values; an aborted commit skips
            // the save and leaves Save enabled.
            if (!SwitchTask(CurrentTask.JustCommit)) { return; }
            string strErr = string.Empty;
            // On failure strErr carries the reason, which is placed into the error message shown
            // to the user.
            if (moLannetraConfig.MSave(out strErr))
            {
                cmdSaveDisable();
            }
            else
            {
                MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.CONFIG_ErrOnSave, strErr),
                    this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void cmdSaveDisable()
        {
            cmdSave.Enabled = false;
            cmdSave.BackColor = buttonDisabledBack;
        }
        #region OnClick Methods

        /// <summary>
        /// Creates the default incoming and outgoing templates in the configured template language
        /// without overwriting existing ones, then records that outgoing templates are up to date.
        /// Save is enabled only when the outgoing step reports a configuration change.
        /// </summary>
        private void TemplatesCheckCreateDefaults()
        {
            List<string> oLstNotesToUser = new List<string>();
            oclTemplate.MIncomingTemplatesCreateAllDefaults(this.moLannetraConfig.PConfig, 
                this.moLannetraConfig.POptions.PenumTemplateLangID, false /*fForceOverwrite*/, this, oLstNotesToUser);
            
            bool fIsDirty;
            oclTemplate.MoutgoingTemplatesCreateAllDefaults(this.moLannetraConfig.PConfig, this.moLannetraConfig.POptions, 
                this.moLannetraConfig.POutgoing, this.moLannetraConfig.POptions.PenumTemplateLangID, false /*fForceOverwrite*/, this, oLstNotesToUser, out fIsDirty);
            
            this.moLannetraConfig.POptions.M_ToFile_OutgoingTemplatesUpToDate(true);
            if (fIsDirty)
            {
                SettingsChanged(null, null);
            }
        }

        private void GetLicenseInfo()
        {
            // License problems are reported only when the configuration folder did not come from
            // the command line and license initialisation failed.
            if (!moLannetraConfig.PConfig.PConfigFolderFromCommandLine)
            {
                if (!moLannetraConfig.PLicensePmg.PInitResult)
                {
                    MessageBox.Show(this, moLannetraConfig.PLicensePmg.P_strErrMsg, this.Text,
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }


        #endregion

        #region OnSize
        /// <summary>
        /// WinForms calls this during autoscaling; multiplying keeps the total factor, e.g. 1.25
        /// then 1.0 stays 1.25.
        /// </summary>
        protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
        {
            mScale = new SizeF(mScale.Width * factor.Width, mScale.Height * factor.Height);
            base.ScaleControl(factor, specified);
        }
        #endregion
        private void frmConfigMain_Shown(object sender, EventArgs e)
        {
            // Example: a designed distance of 180 at a width scale of 1.5 becomes 270.
            splitMain.SplitterDistance = (int)Math.Round(splitMain.SplitterDistance * mScale.Width);
            // Stacks the navigation buttons 9 pixels below Save and 6 pixels apart, using their
            // heights after scaling.
            cmdDashboard.Top = cmdSave.Top + cmdSave.Height + 9;
            VPos(cmdDashboard, cmdMailSrv);
            VPos(cmdMailSrv, cmdPop3Accounts);
            VPos(cmdPop3Accounts, cmdRecips);
            VPos(cmdRecips, cmdServiceOptions);
            VPos(cmdServiceOptions, cmdRules);
            VPos(cmdRules, cmdOutgoing);
            VPos(cmdOutgoing, cmdAbout);

            // Maybe create desktop shortcut.
            if (mfMakeShortCut)
            {
                if (MessageBox.Show(this, PmgResources.Properties.Resources.CONFIG_CreateShortcut,
                    this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                    == DialogResult.Yes)
                {
                    // The shortcut starts the running executable with /i and the quoted path of
                    // the current ini file, and carries the form's title as its name.
                    CShellLink.MakeShortCut(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), oclUtilC.ExeFullPath(),
                        "/i \"" + this.moLannetraConfig.PConfig.ConfigIniFile + "\"", this.Text);
                }
            }
            TemplatesCheckCreateDefaults();

            GetLicenseInfo();

            // Shown last, from task None, so the dashboard opens with nothing to commit and its
            // button selected.
            cmdDashboard_Click(null, null);
        }

        private void VPos(Button btu, Button btl)
        {
            // Example: an upper button at top 40 with height 30 puts the lower one at 76.
            btl.Top = btu.Top + btu.Height + 6;
        }

        /// <summary>
        /// Set the help navigator mode and keyword.
        /// </summary>
        /// <param name="control">The control with which to associate the help settings.</param>
        internal void SetHelptopicID(Control control, int topic)
        {
            // Help opens by topic ID, passed to the HelpProvider as a keyword string.
            this.helpProvider.SetHelpNavigator(control, HelpNavigator.TopicId);
            this.helpProvider.SetHelpKeyword(control, topic.ToString());
        }

        /// <summary>
        /// Directly show the help file at the specific topic.
        /// </summary>
        /// <param name="parent">Handle of the parent form/control.</param>
        /// <param name="topic">Specifies the topic ID to show.</param>
        internal static void ShowHelpByTopic(Control parent, string helpFile, int topic)
        {
            // Any failure to open the help file is reported in a message box and not passed to the
            // caller.
            try
            {
                Help.ShowHelp(parent, helpFile, HelpNavigator.TopicId, topic.ToString());
            }
            catch (Exception ex)
            {
                MessageBox.Show(string.Format("Cannot open help file: {0}", ex.Message), PmgResources.Properties.Resources.PROGRAM_Title,
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        internal static void StartRemoteControl(string strRemotControlPath, string strCmdLine, 
            ProcessWindowStyle winStyle, Form frmOwner)
        {
            try
            {
                // Launches the given program with its arguments and window style; start errors are
                // shown in a message box owned by frmOwner with its title.
                Process.Start(new ProcessStartInfo()
                {
                    FileName = strRemotControlPath, 
                    Arguments = strCmdLine,
                    WindowStyle = winStyle
                });
            }
            catch (Exception exc)
            {
                MessageBox.Show(frmOwner, String.Format("Error: cannot start Remote Control Program: {0}", exc.Message), frmOwner.Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
        #region Form-Generated Code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout: the navigation buttons start with the normal and hover colors also held
        /// in buttonNormal and buttonHover, and Panel1 is fixed, so resizing the form only changes
        /// the right pane.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmConfigMain));
            this.splitMain = new System.Windows.Forms.SplitContainer();
            this.cmdAbout = new System.Windows.Forms.Button();
            this.cmdDashboard = new System.Windows.Forms.Button();
            this.cmdServiceOptions = new System.Windows.Forms.Button();
            this.cmdSave = new System.Windows.Forms.Button();
            this.cmdOutgoing = new System.Windows.Forms.Button();
            this.cmdRules = new System.Windows.Forms.Button();
            this.cmdPop3Accounts = new System.Windows.Forms.Button();
            this.cmdRecips = new System.Windows.Forms.Button();
            this.cmdMailSrv = new System.Windows.Forms.Button();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            ((System.ComponentModel.ISupportInitialize)(this.splitMain)).BeginInit();
            this.splitMain.Panel1.SuspendLayout();
            this.splitMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitMain
            // 
            resources.ApplyResources(this.splitMain, "splitMain");
            this.splitMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.helpProvider.SetHelpKeyword(this.splitMain, resources.GetString("splitMain.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.splitMain, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("splitMain.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.splitMain, resources.GetString("splitMain.HelpString"));
            this.splitMain.Name = "splitMain";
            // 
            // splitMain.Panel1
            // 
            resources.ApplyResources(this.splitMain.Panel1, "splitMain.Panel1");
            this.splitMain.Panel1.BackColor = System.Drawing.Color.White;
            this.splitMain.Panel1.Controls.Add(this.cmdAbout);
            this.splitMain.Panel1.Controls.Add(this.cmdDashboard);
            this.splitMain.Panel1.Controls.Add(this.cmdServiceOptions);
            this.splitMain.Panel1.Controls.Add(this.cmdSave);
            this.splitMain.Panel1.Controls.Add(this.cmdOutgoing);
            this.splitMain.Panel1.Controls.Add(this.cmdRules);
            this.splitMain.Panel1.Controls.Add(this.cmdPop3Accounts);
            this.splitMain.Panel1.Controls.Add(this.cmdRecips);
            this.splitMain.Panel1.Controls.Add(this.cmdMailSrv);
            this.helpProvider.SetHelpKeyword(this.splitMain.Panel1, resources.GetString("splitMain.Panel1.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.splitMain.Panel1, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("splitMain.Panel1.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.splitMain.Panel1, resources.GetString("splitMain.Panel1.HelpString"));
            this.helpProvider.SetShowHelp(this.splitMain.Panel1, ((bool)(resources.GetObject("splitMain.Panel1.ShowHelp"))));
            // 
            // splitMain.Panel2
            // 
            resources.ApplyResources(this.splitMain.Panel2, "splitMain.Panel2");
            this.splitMain.Panel2.BackColor = System.Drawing.Color.White;
            this.helpProvider.SetHelpKeyword(this.splitMain.Panel2, resources.GetString("splitMain.Panel2.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.splitMain.Panel2, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("splitMain.Panel2.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.splitMain.Panel2, resources.GetString("splitMain.Panel2.HelpString"));
            this.helpProvider.SetShowHelp(this.splitMain.Panel2, ((bool)(resources.GetObject("splitMain.Panel2.ShowHelp"))));
            this.helpProvider.SetShowHelp(this.splitMain, ((bool)(resources.GetObject("splitMain.ShowHelp"))));
            // 
            // cmdAbout
            // 
            resources.ApplyResources(this.cmdAbout, "cmdAbout");
            this.cmdAbout.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdAbout.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpKeyword(this.cmdAbout, resources.GetString("cmdAbout.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdAbout, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdAbout.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdAbout, resources.GetString("cmdAbout.HelpString"));
            this.cmdAbout.Name = "cmdAbout";
            this.helpProvider.SetShowHelp(this.cmdAbout, ((bool)(resources.GetObject("cmdAbout.ShowHelp"))));
            this.cmdAbout.UseVisualStyleBackColor = false;
            this.cmdAbout.Click += new System.EventHandler(this.cmdAbout_Click);
            // 
            // cmdDashboard
            // 
            resources.ApplyResources(this.cmdDashboard, "cmdDashboard");
            this.cmdDashboard.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdDashboard.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpKeyword(this.cmdDashboard, resources.GetString("cmdDashboard.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdDashboard, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdDashboard.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdDashboard, resources.GetString("cmdDashboard.HelpString"));
            this.cmdDashboard.Name = "cmdDashboard";
            this.helpProvider.SetShowHelp(this.cmdDashboard, ((bool)(resources.GetObject("cmdDashboard.ShowHelp"))));
            this.cmdDashboard.UseVisualStyleBackColor = false;
            this.cmdDashboard.Click += new System.EventHandler(this.cmdDashboard_Click);
            // 
            // cmdServiceOptions
            // 
            resources.ApplyResources(this.cmdServiceOptions, "cmdServiceOptions");
            this.cmdServiceOptions.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdServiceOptions.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpKeyword(this.cmdServiceOptions, resources.GetString("cmdServiceOptions.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdServiceOptions, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdServiceOptions.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdServiceOptions, resources.GetString("cmdServiceOptions.HelpString"));
            this.cmdServiceOptions.Name = "cmdServiceOptions";
            this.helpProvider.SetShowHelp(this.cmdServiceOptions, ((bool)(resources.GetObject("cmdServiceOptions.ShowHelp"))));
            this.cmdServiceOptions.UseVisualStyleBackColor = false;
            this.cmdServiceOptions.Click += new System.EventHandler(this.cmdServiceOptions_Click);
            // 
            // cmdSave
            // 
            resources.ApplyResources(this.cmdSave, "cmdSave");
            this.helpProvider.SetHelpKeyword(this.cmdSave, resources.GetString("cmdSave.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdSave, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdSave.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdSave, resources.GetString("cmdSave.HelpString"));
            this.cmdSave.Name = "cmdSave";
            this.helpProvider.SetShowHelp(this.cmdSave, ((bool)(resources.GetObject("cmdSave.ShowHelp"))));
            this.cmdSave.UseVisualStyleBackColor = true;
            this.cmdSave.Click += new System.EventHandler(this.cmdSave_Click);
            // 
            // cmdOutgoing
            // 
            resources.ApplyResources(this.cmdOutgoing, "cmdOutgoing");
            this.cmdOutgoing.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdOutgoing.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpKeyword(this.cmdOutgoing, resources.GetString("cmdOutgoing.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdOutgoing, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdOutgoing.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdOutgoing, resources.GetString("cmdOutgoing.HelpString"));
            this.cmdOutgoing.Name = "cmdOutgoing";
            this.helpProvider.SetShowHelp(this.cmdOutgoing, ((bool)(resources.GetObject("cmdOutgoing.ShowHelp"))));
            this.cmdOutgoing.UseVisualStyleBackColor = false;
            this.cmdOutgoing.Click += new System.EventHandler(this.cmdOutgoing_Click);
            // 
            // cmdRules
            // 
            resources.ApplyResources(this.cmdRules, "cmdRules");
            this.cmdRules.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdRules.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpKeyword(this.cmdRules, resources.GetString("cmdRules.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdRules, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdRules.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdRules, resources.GetString("cmdRules.HelpString"));
            this.cmdRules.Name = "cmdRules";
            this.helpProvider.SetShowHelp(this.cmdRules, ((bool)(resources.GetObject("cmdRules.ShowHelp"))));
            this.cmdRules.UseVisualStyleBackColor = false;
            this.cmdRules.Click += new System.EventHandler(this.cmdRules_Click);
            // 
            // cmdPop3Accounts
            // 
            resources.ApplyResources(this.cmdPop3Accounts, "cmdPop3Accounts");
            this.cmdPop3Accounts.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdPop3Accounts.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpKeyword(this.cmdPop3Accounts, resources.GetString("cmdPop3Accounts.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdPop3Accounts, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdPop3Accounts.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdPop3Accounts, resources.GetString("cmdPop3Accounts.HelpString"));
            this.cmdPop3Accounts.Name = "cmdPop3Accounts";
            this.helpProvider.SetShowHelp(this.cmdPop3Accounts, ((bool)(resources.GetObject("cmdPop3Accounts.ShowHelp"))));
            this.cmdPop3Accounts.UseVisualStyleBackColor = false;
            this.cmdPop3Accounts.Click += new System.EventHandler(this.cmdPop3Accounts_Click);
            // 
            // cmdRecips
            // 
            resources.ApplyResources(this.cmdRecips, "cmdRecips");
            this.cmdRecips.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdRecips.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpKeyword(this.cmdRecips, resources.GetString("cmdRecips.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdRecips, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdRecips.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdRecips, resources.GetString("cmdRecips.HelpString"));
            this.cmdRecips.Name = "cmdRecips";
            this.helpProvider.SetShowHelp(this.cmdRecips, ((bool)(resources.GetObject("cmdRecips.ShowHelp"))));
            this.cmdRecips.UseVisualStyleBackColor = false;
            this.cmdRecips.Click += new System.EventHandler(this.cmdRecips_Click);
            // 
            // cmdMailSrv
            // 
            resources.ApplyResources(this.cmdMailSrv, "cmdMailSrv");
            this.cmdMailSrv.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdMailSrv.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpKeyword(this.cmdMailSrv, resources.GetString("cmdMailSrv.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdMailSrv, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdMailSrv.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdMailSrv, resources.GetString("cmdMailSrv.HelpString"));
            this.cmdMailSrv.Name = "cmdMailSrv";
            this.helpProvider.SetShowHelp(this.cmdMailSrv, ((bool)(resources.GetObject("cmdMailSrv.ShowHelp"))));
            this.cmdMailSrv.UseVisualStyleBackColor = false;
            this.cmdMailSrv.Click += new System.EventHandler(this.cmdMailServer_Click);
            // 
            // helpProvider
            // 
            resources.ApplyResources(this.helpProvider, "helpProvider");
            // 
            // frmConfigMain
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.splitMain);
            this.HelpButton = true;
            this.helpProvider.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
            this.helpProvider.SetHelpString(this, resources.GetString("$this.HelpString"));
            this.Name = "frmConfigMain";
            this.helpProvider.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmConfigMain_FormClosing);
            this.Shown += new System.EventHandler(this.frmConfigMain_Shown);
            this.splitMain.Panel1.ResumeLayout(false);
            this.splitMain.Panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitMain)).EndInit();
            this.splitMain.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion
        /// <summary>
        /// Designer-created controls: Panel1 of splitMain holds the buttons and Panel2 holds the
        /// single active pane control.
        /// </summary>
        private System.Windows.Forms.SplitContainer splitMain;
        private System.Windows.Forms.Button cmdMailSrv;
        private System.Windows.Forms.Button cmdRecips;
        private System.Windows.Forms.Button cmdPop3Accounts;
        private System.Windows.Forms.Button cmdRules;
        private System.Windows.Forms.Button cmdOutgoing;
        private System.Windows.Forms.Button cmdSave;
        private Button cmdServiceOptions;
        private Button cmdAbout;
        private Button cmdDashboard;
        private System.Windows.Forms.HelpProvider helpProvider;
        private System.ComponentModel.IContainer components;
    }
}
