/*
 * Runs the configuration tool end to end on a scratch folder and checks afterwards what it wrote.
 * Each test calls Prepare when it needs a ready configuration. It then starts the tool's entry
 * point through RunMain inside Drive, on a separate STA thread. Drive offers the newest visible
 * window to a list of steps built with On and Answer, one step per timer tick. Answer also
 * collects each box's text in mlstBoxes. After the UI thread ends, the assertions read the ini
 * again through Read, so they see only what reached the disk.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Lannetra.Config;
using Lannetra.Config.Wizard;
using TalneFen;
using Xunit;

namespace Lannetra.Tests
{
    /// <summary>
    /// The configuration tool's jobs, driven through its own start, windows and handlers (xvfb-run); each test reads
    /// back with a new oclPmgConfig what the tool saved.
    /// </summary>
    public class ConfigJobsTests : IDisposable
    {
        /// <summary>
        /// Scratch configuration folder used by every test; its PIni and PDir are what the tests
        /// pass after /i, and Dispose releases it.
        /// </summary>
        private readonly oclConfigFolder mDir = new oclConfigFolder(string.Empty);
        /// <summary>
        /// Texts of every box answered by Answer, in the order answered; Drive puts them into its
        /// timeout message, and the command-line test checks the last one.
        /// </summary>
        private readonly List<string> mlstBoxes = new List<string>();

        public void Dispose() { mDir.Dispose(); }

        /// <summary>
        /// Reads the folder again through MToolConfig, so assertions see the saved state and not
        /// the tool's objects in memory.
        /// </summary>
        private oclPmgConfig Read() { return mDir.MToolConfig(); }

        /// <summary>A configured mail server, one account and one recipient; no schedule settings.</summary>
        private void Prepare()
        {
            // Start from the configuration as it is on disk, then add a mail server, an account
            // and a recipient that uses that account.
            oclPmgConfig cfg = Read();
            cfg.PInternalMailServer.P_ServerType = oclInternalMailServer.SmtpServerType.Exch2k13;
            cfg.PInternalMailServer.P_strSendIncomingTo = "mail.example.test";
            cfg.PInternalMailServer.P_IsLocal = false;
            var acct = new oclPop3Account { PPop3Server = "pop.example.test", PPop3UserName = "anna", PPop3Password = "pw" };
            cfg.PPop3Accounts.PList.Add(acct);
            cfg.PRecipients.PList.Add(new oclRecipient(cfg.PConfig) { PSmtpAddress = "anna@example.test", PPop3Account = acct, PRoutingInfo = "*" });
            string strErr;
            // MSave's error text becomes the assertion message when saving fails.
            Assert.True(cfg.MSave(out strErr), strErr);
            // Removed after saving, so the tool starts without a Schedule section; the panes test
            // then expects the pane to show 00:10 for the connect interval.
            new GenUtilC.oclIniReader(mDir.PIni).DeleteKey("Schedule", null);
        }

        private string ParmsChangedTag()
        {
            // Tests compare this value before and after a save to see that saving marked the
            // parameters as changed.
            return new GenUtilC.oclIniReader(mDir.PIni).ReadString("Options", "ParmsChanged", string.Empty);
        }

        private static void RunMain(params string[] args)
        {
            // Passes args as the single string[] parameter of the entry point, so the tool parses
            // its command line as it would at a shell. This returns only when the tool's Main
            // returns.
            try { typeof(frmConfigMain).Assembly.EntryPoint.Invoke(null, new object[] { args }); }
            finally { GC.Collect(); GC.WaitForPendingFinalizers(); }    // frees the single-instance mutex for the next start
        }

        /// <summary>
        /// Runs start on its own UI thread. Each timer tick offers the newest visible window to the next step; a step
        /// gives back what to do (posted, so it may open a modal box the next step answers) or null to wait.
        /// </summary>
        private void Drive(Action start, params Func<Form, Action>[] steps)
        {
            // First exception from start or from a posted step; later ones are dropped by the ??
            // so the first cause is reported.
            Exception ex = null;
            // Index of the next step; it is also read after the join, for the timeout and failure
            // messages.
            int i = 0;
            // Type names of the forms open at the last tick, for the timeout message.
            string strSeen = null;
            var thread = new Thread(() =>
            {
                // A WinForms timer created on this thread ticks through this thread's message
                // loop, including the modal loops that boxes and dialogs open.
                var timer = new System.Windows.Forms.Timer { Interval = 200 };
                timer.Tick += (s, e) =>
                {
                    // After a failed step, end the message loop so Join returns and the exception
                    // is rethrown.
                    if (ex != null) { Application.ExitThread(); return; }
                    // The last visible entry in OpenForms is taken as the newest window, for
                    // example a message box shown over the main window.
                    Form frm = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible);
                    strSeen = string.Join(",", Application.OpenForms.Cast<Form>().Select(f => f.GetType().Name));
                    // With no visible form, or with all steps used, nothing happens. Otherwise the
                    // step decides: an On<frmConfigMain> step returns null while a message box is
                    // on top, so it waits.
                    Action act = frm == null || i == steps.Length ? null : steps[i](frm);
                    if (act == null) return;
                    // Advanced before the action runs, so the next tick offers the next step even
                    // while this action is still blocked in a modal box.
                    i++;
                    // Posted so the tick handler returns first. An action that opens a modal box
                    // then leaves the timer free to tick inside that box's loop, where the next
                    // step answers it.
                    frm.BeginInvoke((Action)(() =>
                    {
                        try { act(); }
                        catch (Exception exStep) { ex = ex ?? exStep; Application.ExitThread(); }
                    }));
                };
                timer.Start();
                // start runs the tool's message loop and returns when the last window closes or
                // ExitThread is called.
                try { start(); } catch (Exception exStart) { ex = ex ?? exStart; }
                timer.Dispose();
            });
            // WinForms dialogs such as the file dialog need an STA thread.
            thread.SetApartmentState(ApartmentState.STA);
            // Background, so a UI thread that is still hung after the join times out does not keep
            // the test process alive.
            thread.IsBackground = true;
            thread.Start();
            // Waits 90 seconds at most. The message gives the step reached, the forms open and the
            // texts of the boxes answered.
            Assert.True(thread.Join(90000), "still open after step " + i + " " + strSeen + " " + string.Join("|", mlstBoxes) + ex);
            if (ex != null) throw new Exception("UI step " + i + " failed", ex);
            // Every step must have been used; a run where the tool exits before an expected window
            // fails here.
            Assert.Equal(steps.Length, i);
        }

        private static Func<Form, Action> On<T>(Action<T> act, Func<T, bool> when = null) where T : Form
        {
            // The step matches only a form of type T that also meets when. For example, the first
            // test waits for a main window that is not the first one.
            return f => f is T && (when == null || when((T)f)) ? () => act((T)f) : (Action)null;
        }

        private static IEnumerable<Control> All(Control c)
        {
            // Depth-first list of all descendants, each control followed by its own children.
            return c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));
        }

        /// <summary>Clicks the button of an open message box (or file dialog) and keeps its text.</summary>
        private Func<Form, Action> Answer(string strButton, string strFileName = null)
        {
            // Matches a message box, a plain Form, or the file dialog window by type name. Any
            // other window gives null, so the step keeps waiting.
            return f => !(f.GetType().Name == "MessageBoxForm" || f.GetType() == typeof(Form) || f.GetType().Name == "DialogForm") ? null : (Action)(() =>
            {
                // All control texts of the box joined, which includes its message.
                mlstBoxes.Add(string.Join(" ", All(f).Select(c => c.Text)));
                // In the file dialog, the file name goes into the editable combo box before the
                // button is clicked.
                if (strFileName != null) All(f).OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = strFileName;
                // Mnemonic ampersands are removed before comparing, so "&Yes" matches "Yes". First
                // throws when the button is not there, and Drive reports that as a failed step.
                All(f).OfType<Button>().First(b => b.Text.Replace("&", "") == strButton).PerformClick();
            });
        }

        private static TC Find<TC>(Control parent, string strName) where TC : Control
        {
            // Searches all descendants; Single throws when the name is missing or occurs more than
            // once.
            return (TC)parent.Controls.Find(strName, true).Single();
        }

        private static void Click(Control parent, string strName) { Find<Button>(parent, strName).PerformClick(); }

        private static void Text(Control parent, string strName, string strText) { Find<Control>(parent, strName).Text = strText; }

        private static void Check(Control parent, string strName)
        {
            Control c = Find<Control>(parent, strName);
            // Set through reflection, so one helper serves both CheckBox and RadioButton.
            c.GetType().GetProperty("Checked").SetValue(c, true);   // check box or radio button
        }

        private static Control Pane(Form frm)
        {
            // The single control in splitMain's right panel, which is the pane for the button last
            // clicked.
            return Find<SplitContainer>(frm, "splitMain").Panel2.Controls.Cast<Control>().Single();
        }

        [Fact]
        public void MainWindowCommitsOnSwitchSavesAsksOnCloseAndReopensInNewLanguage()
        {
            Prepare();
            // Tag read before the tool runs; a changed tag after cmdSave shows that the save
            // marked the parameters as changed.
            string strTagBefore = ParmsChangedTag(), strTagSaved = null, strSaved = null, strCulture = null;
            frmConfigMain frmFirst = null, frmSecond = null;
            Drive(() => RunMain("/i", mDir.PIni),
                On<frmConfigMain>(frm =>
                {
                    frmFirst = frm;
                    // The edit is made in the mail server pane and is not saved explicitly;
                    // switching to the dashboard commits it, so cmdSave writes mx1.
                    Click(frm, "cmdMailSrv");
                    Text(Pane(frm), "txtSendIncomingTo", "mx1.example.test");
                    Click(frm, "cmdDashboard");
                    Click(frm, "cmdSave");
                    // Read inside the step, right after the save and before the second edit, so
                    // they reflect only the first save.
                    strTagSaved = ParmsChangedTag();
                    strSaved = Read().PInternalMailServer.P_strSendIncomingTo;
                    Click(frm, "cmdMailSrv");
                    // This second edit is committed by switching to About but is never saved with
                    // cmdSave; the assertions show it written anyway after the language question
                    // is answered Yes.
                    Text(Pane(frm), "txtSendIncomingTo", "mx2.example.test");
                    Click(frm, "cmdAbout");
                    ComboBox cmb = Find<ComboBox>(Pane(frm), "cmbDisplayLanguage");
                    // Choosing German opens the box answered next. After Yes, a new main window
                    // opens in German.
                    cmb.SelectedItem = cmb.Items.Cast<Lannetra.Templates.oclTemplateSwitchLanguage>().Single(l => l.PLangID == oclConfig.oeLangID.German);
                }),
                Answer("Yes"),
                On<frmConfigMain>(frm =>
                {
                    frmSecond = frm;
                    strCulture = Thread.CurrentThread.CurrentUICulture.Name;
                    frm.Close();
                }, frm => frm != frmFirst));

            Assert.NotSame(frmFirst, frmSecond);
            Assert.Equal("de", strCulture);
            Assert.NotEqual(strTagBefore, strTagSaved);      // the service reloads
            Assert.Equal("mx1.example.test", strSaved);
            oclPmgConfig cfg = Read();
            Assert.Equal("mx2.example.test", cfg.PInternalMailServer.P_strSendIncomingTo);
            Assert.Equal(oclConfig.oeLangID.German, cfg.POptions.P_UI_Language);

            Type paneShown = null;      // started without a configuration (from setup): browse, then the shortcut is offered
            // Without a path after /i, the tool first offers the file dialog; the ini is typed in
            // and opened, and the next box is answered Yes.
            Drive(() => RunMain("/i"), Answer("Open", mDir.PIni), Answer("Yes"),
                On<frmConfigMain>(frm => { paneShown = Pane(frm).GetType(); frm.Close(); }));
            Assert.Equal(typeof(uctlDashboard), paneShown);
        }

        private static void Pick(ComboBox cmb, Func<object, bool> which) { cmb.SelectedItem = cmb.Items.Cast<object>().First(which); }

        [Fact]
        public void PanesSaveWhatTheyShowAndKeepTheUserOnAMistake()
        {
            Prepare();
            // Overwritten during the run with "changed"; the reset in the service-options pane
            // must restore it.
            string strTemplate = Path.Combine(mDir.PDir, "Templates", "IncomingTooBig.txt");
            // The folder is passed with a trailing backslash instead of the ini path.
            Drive(() => RunMain("/i", mDir.PDir + "\\"),
                Answer("OK"),           // no licence here; in a folder given with /i the licence options are all on
                On<frmConfigMain>(frm =>
                {
                    Click(frm, "cmdMailSrv");
                    Control pane = Pane(frm);
                    Text(pane, "txtSendIncomingTo", "mx.example.test");
                    Check(pane, "radioSendIncomingToPortSpec");
                    // An empty port while the pane uses a specific port: leaving the pane shows
                    // the box answered OK next, and the pane stays, which the next step checks.
                    Text(pane, "txtSendIncomingToPortSpec", "");
                    Check(pane, "chkSmtpAuth");
                    Text(pane, "txtSmtpUser", "gate");
                    Find<uctlPassword>(pane, "uctlSmtpPwd").txtPassword.Text = "pw1";
                    Click(frm, "cmdOutgoing");
                }),
                Answer("OK"),
                On<frmConfigMain>(frm =>
                {
                    Assert.IsType<uctlIntMailSrv>(Pane(frm));
                    Text(Pane(frm), "txtSendIncomingToPortSpec", "2526");
                    Click(frm, "cmdOutgoing");
                    Control pane = Pane(frm);
                    Check(pane, "chkTakeCare");
                    // Port 0 is likewise refused when the pane is left; the step after the box
                    // sets 2525.
                    Text(pane, "txtListenOnPort", "0");
                    Pick(Find<ComboBox>(pane, "cmbListenOnAddress"), o => (o as string) == "127.0.0.1");
                    Check(pane, "radioSendToRelay");
                    Text(pane, "txtIspSmtp", "relay.example.test");
                    Text(pane, "txtIspSmtpPort", "587");
                    ((ComboBox)Find<uctlSSL>(pane, "uctlUseSslTls").Controls[0]).SelectedIndex = 2;
                    Check(pane, "chkRequiresLogin");
                    Text(pane, "txtUsername", "out");
                    Find<uctlPassword>(pane, "uctlPassword").txtPassword.Text = "pw2";
                    Check(pane, "radioMaxSizeStatic");
                    // Read back as 5120000, that is 5000 × 1024.
                    Find<uctlSizelimit>(pane, "uctlMaxSizeStatic").PValue = 5000;
                    Check(pane, "radioOutQByPriority");
                    Check(pane, "chkUseUniqueTag");
                    Text(pane, "txtUniqueTag", "+gw");
                    Check(pane, "radioArchiveOnRemote");
                    Text(pane, "txtArchiveToSmtpRelay", "archive@example.test");
                    Find<NumericUpDown>(pane, "numericNotifyForLow").Value = 48;
                    Click(frm, "cmdServiceOptions");
                }),
                Answer("OK"),
                On<frmConfigMain>(frm =>
                {
                    Text(Pane(frm), "txtListenOnPort", "2525");
                    Click(frm, "cmdServiceOptions");
                    Control pane = Pane(frm);
                    Check(pane, "radioConnectEvery");
                    Assert.Equal("00:10", Find<DateTimePicker>(pane, "timepickEvery").Text);
                    // MinDate plus 20 minutes shows as 00:20 and is saved as 00:20:00.
                    Find<DateTimePicker>(pane, "timepickEvery").Value = Find<DateTimePicker>(pane, "timepickEvery").MinDate.AddMinutes(20);
                    // Not an address: leaving the pane later shows the box answered OK, and the
                    // value is corrected afterwards.
                    Text(pane, "txtSenderBounceMsgs", "no address");
                    Check(pane, "chkLogConn");
                    Check(pane, "radioLogMonthly");
                    File.WriteAllText(strTemplate, "changed");
                    // Choosing English asks to reset the standard templates; Yes restores the file
                    // that was just overwritten.
                    Pick(Find<ComboBox>(pane, "cmbResetStandardTemplates"), o => ((Lannetra.Templates.oclTemplateSwitchLanguage)o).PLangID == oclConfig.oeLangID.English);
                }),
                Answer("Yes"),
                On<frmConfigMain>(frm => Click(frm, "cmdAbout")),
                Answer("OK"),
                On<frmConfigMain>(frm =>
                {
                    Text(Pane(frm), "txtSenderBounceMsgs", "postmaster@example.test");
                    Click(frm, "cmdAbout");
                    Click(frm, "cmdSave");
                    frm.Close();
                }));

            oclPmgConfig cfgRead = Read();
            oclInternalMailServer srv = cfgRead.PInternalMailServer;
            // 2526 comes from the retry after the empty-port box, and gate/pw1 from the SMTP login
            // fields.
            Assert.Equal("mx.example.test:2526 gate/pw1", string.Format("{0}:{1} {2}/{3}", srv.P_strSendIncomingTo, srv.P_intSendIncomingToPortForConfig, srv.P_strSmtpLogin, srv.P_strSmtpPwd));
            oclOutgoing og = cfgRead.POutgoing;
            Assert.True(og.P_TakeCareOf);
            Assert.Equal("127.0.0.1:2525 relay.example.test:587 True out/pw2 5120000 ByPriorityKeepOrder +gw archive@example.test 48",
                string.Format("{0}:{1} {2}:{3} {4} {5}/{6} {7} {8} {9} {10} {11}", og.P_strListenOn, og.P_intListenOnPort, og.P_strSendTo, og.P_intSendToPort,
                og.P_enuUseSSL == RenroLin.oclVBSmtpClient.SSLOption.SSLExplicit, og.P_strUsername, og.P_strPassword, og.P_intManualSizeLimit, og.P_enumSendOrder, og.P_strUniqueAddressTag,
                og.P_strArchiveToSmtpRelay, og.P_intNotifyNotSentLow));
            oclOptions.CSchedule sched = cfgRead.POptions.PSchedule;
            Assert.Equal("True 00:20:00 OutQIndependent Immediately", string.Format("{0} {1} {2} {3}", sched.PfConnectEvery, sched.PtimConnectEvery, sched.P_enumSequence, sched.P_enumSendLowPriOption));
            Assert.Equal("postmaster@example.test", cfgRead.PPop3Accounts.PstrBounceMsgSender);
            Assert.True(cfgRead.POptions.PLogging.PLogSession);
            Assert.Equal(oclOptions.CLogging.LogPeriod.Monthly, cfgRead.POptions.PLogging.PLogPeriod);
            Assert.NotEqual("changed", File.ReadAllText(strTemplate));
        }
    
        /// <summary>
        /// The page now shown in the wizard: the first control in its content panel.
        /// </summary>
        private static Control Page(WizardHost wiz) { return Find<Panel>(wiz, "contentPanel").Controls[0]; }

        [Fact]
        public void WizardWritesEachPageThenDashboardOpensAndAboutRerunsIt()
        {
            frmConfigMain frmFirst = null;
            // Clicks Next on a page without changing it.
            Func<Form, Action> Next = On<WizardHost>(wiz => Click(wiz, "btnNext"));
            // A page step: server type OTHER, not local, and the given host.
            Func<Form, Action> Host(string strHost)
            {
                return On<WizardHost>(wiz =>
                {
                    Control page = Page(wiz);
                    Pick(Find<ComboBox>(page, "cmbServerType"), t => ((oclInternalMailServer.CMailServerType)t).PType == oclInternalMailServer.SmtpServerType.OTHER);
                    Check(page, "radioNotLocal");
                    Text(page, "txtSendIncomingTo", strHost);
                    Click(wiz, "btnNext");
                });
            }
            // /wizard opens the wizard before the main window, on the folder given with /i.
            Drive(() => RunMain("/i", mDir.PDir + "\\", "/wizard"),
                Next, Host("mx1.example.test"),
                On<WizardHost>(wiz =>
                {
                    Control page = Page(wiz);
                    Check(page, "radioTakeCare");
                    Check(page, "radioSmarthost");
                    Text(page, "txtSmtpRelay", "relay.example.test");
                    Text(page, "txtIspSmtpPort", "2525");
                    Click(wiz, "btnNext");
                }),
                Next,
                On<WizardHost>(wiz =>
                {
                    Text(Page(wiz), "txtPop3Server", "pop.example.test");
                    Text(Page(wiz), "txtUsername", "anna");
                    Click(wiz, "btnNext");
                }),
                Answer("OK"),           // no password
                On<WizardHost>(wiz =>
                {
                    Find<uctlPassword>(Page(wiz), "uctlPop3Password").txtPassword.Text = "pw";
                    Click(wiz, "btnNext");
                }),
                On<WizardHost>(wiz => { Text(Page(wiz), "txtSmtpAddress", "anna@example.test"); Click(wiz, "btnNext"); }),
                On<WizardHost>(wiz => Click(wiz, "btnFinish")),
                Answer("OK"),           // no licence
                On<frmConfigMain>(frm =>
                {
                    frmFirst = frm;
                    Assert.IsType<uctlDashboard>(Pane(frm));
                    Click(frm, "cmdAbout");
                    // Reruns the wizard from the About pane; the box answered No comes first.
                    Click(Pane(frm), "cmdStartWizard");
                }),
                Answer("No"),           // templates made at the start are not saved
                Next, Host("mx2.example.test"), Next, Next,
                On<WizardHost>(wiz => Click(wiz, "btnFinish")),
                Answer("OK"),
                On<frmConfigMain>(frm => { Assert.IsType<uctlDashboard>(Pane(frm)); frm.Close(); }, frm => frm != frmFirst));

            oclPmgConfig cfg = Read();
            Assert.Equal(oclInternalMailServer.SmtpServerType.OTHER, cfg.PInternalMailServer.P_ServerType);
            Assert.Equal("mx2.example.test", cfg.PInternalMailServer.P_strSendIncomingTo);
            // Single: the rerun keeps one account and does not add another.
            Assert.Equal("pop.example.test/anna pw", cfg.PPop3Accounts.PList.Single().PstrKey + " " + cfg.PPop3Accounts.PList[0].PPop3Password);
            // The recipient refers to the same account object, not to a copy.
            Assert.Same(cfg.PPop3Accounts.PList[0], cfg.PRecipients.PList.Single(r => r.PSmtpAddress == "anna@example.test").PPop3Account);
            Assert.True(cfg.POutgoing.P_TakeCareOf);
            Assert.Equal("relay.example.test:2525", cfg.POutgoing.P_strSendTo + ":" + cfg.POutgoing.P_intSendToPort);
            Assert.Equal(oclOptions.CSchedule.SessionSequence.OutQIndependent, cfg.POptions.PSchedule.P_enumSequence);
        }

        [Fact]
        public void CommandLineTouchSignalsTheServiceAndStopReportsTheServiceError()
        {
            Prepare();
            // A second configuration on the same ini, whose ParmsChangedGet shows whether the tool
            // signalled a change.
            var cfgService = new oclConfig(mDir.PIni, null, @"SOFTWARE\Belbedor\BELBEDOR MailGate", true);
            // /touch only signals the change; its box is answered and no window stays open.
            Drive(() => RunMain("/i", mDir.PIni, "/touch"), Answer("OK"));
            Assert.True(cfgService.ParmsChangedGet());
            // /stop needs no ini; its result box is the last one collected.
            Drive(() => RunMain("/stop"), Answer("OK"));
            Assert.Contains("Service could not be stopped: Error: could not", mlstBoxes.Last());   // no service control manager under Mono
        }
    }
}
