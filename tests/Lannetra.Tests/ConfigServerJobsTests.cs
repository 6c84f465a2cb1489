using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Lannetra.Config;
using Lannetra.Config.Utility;
using TalneFen;
using Xunit;
using Res = PmgResources.Properties.Resources;

namespace Lannetra.Tests
{
    /// <summary>
    /// The configuration tool's jobs that reach another program, against servers on 127.0.0.1 (needs a display: xvfb-run).
    /// </summary>
    public class ConfigServerJobsTests : IDisposable
    {
        /// <summary>
        /// A new folder for each test instance, under the temp path.
        /// </summary>
        readonly string mstrFolder = Path.Combine(Path.GetTempPath(), "cfgsrv" + Guid.NewGuid().ToString("N"));
        readonly CPop3Server mPop3 = new CPop3Server("pw1");
        readonly CSmtpSink mSmtp = new CSmtpSink();
        oclPmgConfig mCfg;
        readonly oclPop3Account mAcct;

        public ConfigServerJobsTests()
        {
            Directory.CreateDirectory(mstrFolder);
            string strIni = Path.Combine(mstrFolder, "PMailGat.ini");
            // An empty ini exists before the configuration is loaded from the folder.
            File.WriteAllText(strIni, string.Empty);
            bool fOk; string strSrc; List<string> aErr;
            // The folder (trailing backslash) as this machine's configuration: the tool tries servers on 127.0.0.1.
            mCfg = new oclPmgConfig(mstrFolder + "\\", null, true, out fOk, out strSrc, out aErr, false);
            mCfg.PInternalMailServer.P_ServerType = oclInternalMailServer.SmtpServerType.OTHER;
            mCfg.PInternalMailServer.P_strSendIncomingTo = "127.0.0.1";
            // The internal mail server is the SMTP sink, on whatever port the sink took.
            mCfg.PInternalMailServer.P_intSendIncomingToPortForConfig = mSmtp.PPort;
            mAcct = new oclPop3Account { PPop3Server = "127.0.0.1", PintPop3Port = mPop3.PPort, PPop3UserName = "u1", PPop3Password = "pw1", PstrAddress = "@firm.test" };
            mCfg.PPop3Accounts.PList.Add(mAcct);
            // Two recipients on the same account, each routed by its own name.
            foreach (string strName in new[] { "anna", "bob" })
                mCfg.PRecipients.PList.Add(new oclRecipient(mCfg.PConfig) { PSmtpAddress = strName + "@firm.test", PPop3Account = mAcct, PRoutingInfo = strName });
        }

        public void Dispose()
        {
            mPop3.Dispose();
            mSmtp.Dispose();
            // A folder that cannot be deleted does not fail the test.
            try { Directory.Delete(mstrFolder, true); } catch (IOException) { }
        }

        /// <summary>Runs start on its own UI thread; each timer tick runs the next step until it returns true.</summary>
        static void Ui(Action start, params Func<bool>[] steps)
        {
            // First exception from start, a step or Later; it fails the assertion after the wait.
            Exception ex = null;
            int i = 0;
            // Set on a thread exception, a failed step, or when start returns; the test waits on
            // it rather than on the thread.
            var done = new ManualResetEventSlim();
            string strOpen = null;
            var thread = new Thread(() =>
            {
                // Exceptions caught by Later arrive here, ending the wait early rather than after
                // the timeout.
                Application.ThreadException += (s, e) => { ex = ex ?? e.Exception; done.Set(); };
                // Mono posts the WinForms synchronization context's callbacks (BackgroundWorker events) to one control made on
                // the first UI thread of the process; this thread takes it over, as the tool's only UI thread would have it.
                var marshal = new Control();
                marshal.CreateControl();
                typeof(WindowsFormsSynchronizationContext).GetField("invoke_control", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).SetValue(null, marshal);
                // A WinForms timer on this thread ticks through whichever message loop is running,
                // modal ones included.
                var timer = new System.Windows.Forms.Timer { Interval = 150 };
                timer.Tick += (s, e) =>
                {
                    // Open forms with + for visible and − for hidden, their titles and message box
                    // texts, kept for the failure message.
                    strOpen = string.Join(",", Application.OpenForms.Cast<Form>().Select(f => f.GetType().Name + (f.Visible ? "+" : "-") + f.Text + (f.GetType().Name == "MessageBoxForm" ? BoxText(f) : "")));
                    // A step that returns false is tried again on the next tick; true moves on.
                    try { if (steps[i]()) i++; }
                    catch (Exception exStep) { ex = exStep; i = steps.Length; done.Set(); }
                    // After the last step the timer stops; the last steps close the main window,
                    // which ends start.
                    if (i == steps.Length) timer.Stop();
                };
                timer.Start();
                try { start(); } catch (Exception exStart) { ex = ex ?? exStart; }
                timer.Dispose();
                // The normal end: the main window's loop has returned.
                done.Set();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
            // Waits 90 seconds at most and fails on any recorded exception, with the step reached
            // and the forms open.
            Assert.True(done.Wait(90000) && ex == null, "stopped at step " + i + " of " + steps.Length + ", open: " + strOpen + " " + ex);
        }

        /// <summary>
        /// The newest visible form of type T, or null while none shows.
        /// </summary>
        static T Open<T>() where T : Form { return Application.OpenForms.OfType<T>().LastOrDefault(f => f.Visible); }

        static TC Find<TC>(Control parent, string strName) where TC : Control { return (TC)parent.Controls.Find(strName, true).Single(); }

        /// <summary>A step: once a form of type T shows, does act on it.</summary>
        static Func<bool> On<T>(Action<T> act) where T : Form
        {
            // Returns false while no such form is visible, so the step waits.
            return () => { T frm = Open<T>(); if (frm == null) return false; act(frm); return true; };
        }

        /// <summary>A step: clicks the button after the tick, so the timer (which does not tick inside its own handler) runs on in a modal window the click opens.</summary>
        static Func<bool> Click<T>(string strButton) where T : Form { return On<T>(f => Later(f, Find<Button>(f, strButton).PerformClick)); }

        /// <summary>Runs act after the tick; its exception fails the test (Mono keeps exceptions of BeginInvoke to itself).</summary>
        static void Later(Form frm, Action act)
        {
            // Passing the exception to OnThreadException raises ThreadException, where Ui records
            // it.
            frm.BeginInvoke((Action)(() => { try { act(); } catch (Exception ex) { Application.OnThreadException(ex); } }));
        }

        /// <summary>A step: once the try-connection window has finished, adds its log to aLogs and closes it.</summary>
        static Func<bool> TryDone(List<string> aLogs)
        {
            return () =>
            {
                frmTryConnection frm = Open<frmTryConnection>();
                // The close button shows Res.GEN_Close once the attempt has finished; until then
                // the step waits.
                if (frm == null || Find<Button>(frm, "cmdClose").Text != Res.GEN_Close) return false;
                // Recorded as "True|log" or "False|log": whether the success label shows, then the
                // whole log.
                aLogs.Add(Find<Label>(frm, "lbGoodNews").Visible + "|" + Find<TextBox>(frm, "txtLog").Text);
                Find<Button>(frm, "cmdClose").PerformClick();
                return true;
            };
        }

        /// <summary>A step: answers the message box that shows, adding its text to aTexts.</summary>
        static Func<bool> Answer(DialogResult res, List<string> aTexts = null)
        {
            return () =>
            {
                // Mono's message box by type name, the newest visible one.
                Form box = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible && f.GetType().Name == "MessageBoxForm");
                if (box == null) return false;
                if (aTexts != null) aTexts.Add(BoxText(box));
                // Setting DialogResult on a modal form closes it with that result.
                box.DialogResult = res;
                return true;
            };
        }

        /// <summary>
        /// Mono's message box keeps its message in the private field msgbox_text.
        /// </summary>
        static string BoxText(Form box) { return (string)box.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(box); }

        /// <summary>Runs the main window on mCfg (past its no-licence notice) through the steps, then closes it without saving.</summary>
        void Main(params Func<bool>[] steps)
        {
            // An Answer(OK) goes first for the notice at start. The tail closes the main window
            // and answers No to the question that follows, so nothing is saved.
            Ui(() => Application.Run(new frmConfigMain(mCfg, false)), new[] { Answer(DialogResult.OK) }.Concat(steps).Concat(new[] { On<frmConfigMain>(Close), Answer(DialogResult.No) }).ToArray());
        }

        /// <summary>
        /// Closed through Later, because closing can open a modal question the next step answers.
        /// </summary>
        static void Close(Form frm) { Later(frm, frm.Close); }

        /// <summary>
        /// A step: sets the text of a named control in the form of type T.
        /// </summary>
        static Func<bool> Set<T>(string strControl, string strText) where T : Form { return On<T>(f => Find<Control>(f, strControl).Text = strText); }

        [Fact]
        public void TryConnectionLogsInAndReportsTheServersAnswer()
        {
            // The sink then requires a login with pw1.
            mSmtp.PPassword = "pw1";
            mCfg.PLicensePmg.P_AllowOutgoing = true;
            mCfg.POutgoing.P_TakeCareOf = true;
            mCfg.POutgoing.P_strSendTo = "127.0.0.1";
            mCfg.POutgoing.P_intSendToPort = mSmtp.PPort;
            mCfg.POutgoing.P_fAuthLogin = true;
            mCfg.POutgoing.P_strUsername = "u1";
            mCfg.POutgoing.P_strPassword = "pw1";
            // Selected in the relay dialog below; its wrong password gives the 535 refusal in log
            // 3.
            mCfg.POutgoing.P_SmtpRelays.PList.Add(new oclSmtpRelay { P_Domain = "firm2.test", P_Server = "127.0.0.1", P_Port = mSmtp.PPort, P_DoLogin = oclSmtpRelay.DoLogin.Single, P_Login = "u1", P_Pwd = "wrong" });
            // Two messages in the POP3 mailbox; log 4 must report a count of 2.
            mPop3.MAdd(ServiceJobsTests.Msg("anna@firm.test", "first", "hello"));
            mPop3.MAdd(ServiceJobsTests.Msg("bob@firm.test", "second", "hello"));
            var aLogs = new List<string>();
            Main(
                // Mail server pane: the server's greeting, then a port nobody listens on.
                Click<frmConfigMain>("cmdMailSrv"), Click<frmConfigMain>("cmdTryConnection"), TryDone(aLogs),
                Set<frmConfigMain>("txtSendIncomingToPortSpec", ServiceTests.FreePort().ToString()), Click<frmConfigMain>("cmdTryConnection"), TryDone(aLogs),
                // Outgoing pane: the smart host with its login; the relay dialog: a relay with a wrong password.
                Click<frmConfigMain>("cmdOutgoing"), Click<frmConfigMain>("cmdTryConnection"), TryDone(aLogs),
                Click<frmConfigMain>("cmdMoreSmtpRelays"), On<frmSmtpRelays>(f => Find<DataGridView>(f, "dgridSmtpRelays").Rows[0].Selected = true),
                Click<frmSmtpRelays>("cmdTryConnection"), TryDone(aLogs), On<frmSmtpRelays>(Close),
                // POP3 account dialog: logs in and counts the messages, then a wrong password.
                On<frmConfigMain>(f => Later(f, () => new frmPropsPop3Account(mCfg, mAcct).ShowDialog(f))),
                Click<frmPropsPop3Account>("cmdTryConnection"), TryDone(aLogs),
                On<frmPropsPop3Account>(f => Find<uctlPassword>(f, "uctlPop3Password").txtPassword.Text = "wrong"), Click<frmPropsPop3Account>("cmdTryConnection"), TryDone(aLogs),
                On<frmPropsPop3Account>(Close), Answer(DialogResult.No));

            // One log per attempt: mail server, free port, smart host, relay, POP3, POP3 with the
            // wrong password.
            Assert.Equal(6, aLogs.Count);
            Assert.Contains("True|", aLogs[0]);
            Assert.Contains("<< 220 localhost test SMTP server", aLogs[0]);
            Assert.StartsWith("False|", aLogs[1]);
            Assert.Contains("<< 235 2.7.0 authenticated", aLogs[2]);
            Assert.Contains("535 5.7.8 authentication failed", aLogs[3]);
            Assert.StartsWith("False|", aLogs[3]);
            Assert.Contains("+OK logged in", aLogs[4]);
            Assert.Contains(string.Format(Res.TRYCONN_POP3_MsgCount, 2), aLogs[4]);
            Assert.Contains("-ERR [AUTH] Invalid login", aLogs[5]);
            Assert.StartsWith("False|", aLogs[5]);
            // The password in no form: plain, or base64 in SMTP's and POP3's SASL PLAIN and LOGIN.
            foreach (string strSecret in new[] { "pw1", Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("\0u1\0pw1")), Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("pw1")) })
                Assert.All(aLogs, l => Assert.DoesNotContain(strSecret, l));
            // Each trace block adds one line: no CR before the line end that AddToLog adds.
            Assert.All(aLogs, l => Assert.DoesNotContain("\r\r\n", l));
        }

        /// <summary>A step: waits until the form of type T meets fReady.</summary>
        static Func<bool> Until<T>(Func<T, bool> fReady) where T : Form { return () => { T frm = Open<T>(); return frm != null && fReady(frm); }; }

        /// <summary>
        /// The first item of the status strip, where the view/delete window shows errors.
        /// </summary>
        static string Status(frmPop3ViewDelete f) { return Find<StatusStrip>(f, "statusStrip").Items[0].Text; }

        [Fact]
        public void ViewDeleteListsShowsAndDeletesTheChosenMessages()
        {
            mPop3.MAdd(ServiceJobsTests.Msg("anna@firm.test", "first", "hello"));
            mPop3.MAdd(ServiceJobsTests.Msg("bob@firm.test", "second", "hello"));
            string strFailed = null, strHeaders = null;
            var aSubjects = new List<string>();
            // The message grid of the view/delete window.
            Func<frmPop3ViewDelete, DataGridView> grid = f => Find<DataGridView>(f, "dgridMessages");
            Main(
                On<frmConfigMain>(f => Later(f, () => new frmPropsPop3Account(mCfg, mAcct).ShowDialog(f))),
                Click<frmPropsPop3Account>("cmdViewDeleteMessages"), Until<frmPop3ViewDelete>(f => grid(f).Rows.Count == 2 && Find<Button>(f, "cmdGetAllMsgHeaders").Enabled),
                Click<frmPop3ViewDelete>("cmdGetAllMsgHeaders"), Until<frmPop3ViewDelete>(f => grid(f).Rows[1].Cells["COL_Subject"].FormattedValue.ToString() == "second"),
                On<frmPop3ViewDelete>(f => { aSubjects.AddRange(grid(f).Rows.Cast<DataGridViewRow>().Select(r => r.Cells["COL_Subject"].FormattedValue.ToString())); grid(f).Rows[1].Selected = true; }),
                Click<frmPop3ViewDelete>("cmdViewMsgHeaders"), On<frmTextRead>(f => { strHeaders = f.Controls[0].Text; f.Close(); }),
                // The first message flagged, "delete flagged" on, Close: deleted on the server.
                On<frmPop3ViewDelete>(f =>
                {
                    object msg = grid(f).Rows[0].DataBoundItem;
                    // Set through reflection on the bound row object.
                    msg.GetType().GetProperty("PDeleteIt").SetValue(msg, true);
                    Find<CheckBox>(f, "chkDeleteFlagged").Checked = true;
                }),
                Click<frmPop3ViewDelete>("cmdClose"), Until<frmPropsPop3Account>(f => Open<frmPop3ViewDelete>() == null),
                // A wrong password: the server's refusal in the status line.
                On<frmPropsPop3Account>(f => Find<uctlPassword>(f, "uctlPop3Password").txtPassword.Text = "wrong"),
                Click<frmPropsPop3Account>("cmdViewDeleteMessages"), Until<frmPop3ViewDelete>(f => Status(f).Contains("Invalid login")),
                On<frmPop3ViewDelete>(f => strFailed = Status(f)), Click<frmPop3ViewDelete>("cmdClose"),
                Until<frmPropsPop3Account>(f => Open<frmPop3ViewDelete>() == null), On<frmPropsPop3Account>(Close), Answer(DialogResult.No));

            Assert.Contains("[AUTH] Invalid login", strFailed);
            Assert.Equal(new[] { "first", "second" }, aSubjects);
            Assert.Contains("To: bob@firm.test", strHeaders);
            Assert.DoesNotContain("hello", strHeaders);
            // One message left on the server, removed by a single DELE of message 1.
            Assert.Equal(1, mPop3.PCount);
            Assert.Equal(new[] { "DELE 1" }, mPop3.PLines.Where(l => l.StartsWith("DELE")));
        }

        [Fact]
        public void RecipientTestMessageGoesThroughTheMailServer()
        {
            // The sink refuses this address, so the third test message fails.
            mSmtp.PRefused.Add("carl@firm.test");
            var aLogs = new List<string>();
            Func<bool>[] Send(string strAddress)
            {
                // A step sequence: set the address, send, answer Yes to the box, then collect the
                // log; the logs come in the order anna, bob, carl.
                return new[] { Set<frmPropsRecipient>("txtSmtpAddress", strAddress), Click<frmPropsRecipient>("cmdSendTestMessage"), Answer(DialogResult.Yes), TryDone(aLogs) };
            }
            Main(new[] {
                On<frmConfigMain>(f => Later(f, () => new frmPropsRecipient(mCfg, mCfg.PRecipients.PList[0], mCfg.PPop3Accounts, false).ShowDialog(f))) }
                .Concat(Send("anna@firm.test")).Concat(Send("bob@firm.test")).Concat(Send("carl@firm.test")).Concat(new[] {
                On<frmPropsRecipient>(Close), Answer(DialogResult.No) }).ToArray());

            // Only the two accepted addresses reach the sink, each message with one recipient.
            Assert.Equal(new[] { "anna@firm.test", "bob@firm.test" }, mSmtp.MMsgs().Select(m => m.Rcpts.Single()));
            Assert.All(mSmtp.MMsgs(), m => Assert.Contains("Subject: " + Res.TRYCONN_TestMessage_Subject, m.Data.ToString()));
            Assert.Contains(Res.TRYCONN_TestMessage_Sent, aLogs[1]);
            Assert.Contains("550 5.1.1 no such user", aLogs[2]);
            Assert.DoesNotContain(Res.TRYCONN_TestMessage_Sent, aLogs[2]);
        }

        /// <summary>The result box's text, once it is seen to be readable: across most of its dialog, inside it.</summary>
        static string Result(Form frm)
        {
            TextBox txt = Find<TextBox>(frm, "txtResult");
            // Checks that the box is visible, wider than half the dialog's client area and inside
            // it.
            Assert.True(txt.Visible && txt.Width > frm.ClientSize.Width / 2 && frm.ClientRectangle.Contains(txt.Bounds), txt.Bounds.ToString());     // Mono makes a negative width 1
            return txt.Text;
        }

        /// <summary>Mono's open-file dialog window while it shows, else null.</summary>
        static Form FileDialogShown() { return Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible && f.GetType().Name == "DialogForm"); }

        /// <summary>A step: once Mono's open-file dialog shows, picks the file in it.</summary>
        static Func<bool> PickFile(string strFile)
        {
            return () =>
            {
                Form frm = FileDialogShown();
                if (frm == null) return false;
                // Mono's file dialog window holds its FileDialog in the private field owner; the
                // combo box and open button are private fields of that FileDialog.
                Func<string, object> field = strName => typeof(FileDialog).GetField(strName, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                    .GetValue(frm.GetType().GetField("owner", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(frm));
                ((ComboBox)field("fileNameComboBox")).Text = strFile;
                // Clicked after the tick, so the dialog closes outside the timer handler.
                Later(frm, ((Button)field("openSaveButton")).PerformClick);
                return true;
            };
        }

        [Fact]
        public void TryContentCheckAndRoutingShowWhatTheServiceWouldDo()
        {
            // Rules are allowed, so the rules pane is used.
            mCfg.PLicensePmg.P_AllowRules = true;
            // Intercepts on "lotto" in the subject and sends to the first recipient.
            mCfg.PRules.PList.Add(new oclRule(mCfg.PConfig) { PstrDisplayname = "Lotto", PfEnabled = true, PFunction = oclRule.RuleFunction.Intercept, ParrKWforSubject = new[] { "lotto" }, PDest1 = mCfg.PRecipients.PList[0] });
            // Passes on "news" in the subject.
            mCfg.PRules.PList.Add(new oclRule(mCfg.PConfig) { PstrDisplayname = "News", PfEnabled = true, PFunction = oclRule.RuleFunction.PassThrough, ParrKWforSubject = new[] { "news" } });
            // Only a message read from a file carries this header: the fields have none.
            mCfg.PRules.PList.Add(new oclRule(mCfg.PConfig) { PstrDisplayname = "Flag", PfEnabled = true, PFunction = oclRule.RuleFunction.Intercept, PstrHeaderName = "X-Flag",
                PHeaderType = oclRule.HeaderType.vbstring, PHeaderSearch = oclRule.HeaderSearch.Exact, PstrHeaderValue1 = "yes", PDest1 = mCfg.PRecipients.PList[0] });
            string strMsgFile = Path.Combine(mstrFolder, "flagged.eml");
            // Only this file carries X-Flag: yes, so only the check on it trips the Flag rule.
            File.WriteAllText(strMsgFile, "From: x@outside.test\r\nTo: anna@firm.test\r\nSubject: Lunch\r\nX-Flag: yes\r\n\r\nHi\r\n");
            // Unknown addresses of the account's domain get a notice back to the sender, which
            // gives result 5.
            mAcct.PfUnknownInDomainSendBounceMsg = mAcct.PfUnknownInDomainSendBounceMsgOnly = true;
            var aResults = new List<string>();
            Func<bool>[] Try<T>(string strField, string strText) where T : Form
            {
                // A step sequence: type into the field, click Try, keep the result text.
                return new[] { Set<T>(strField, strText), Click<T>("cmdTry"), On<T>(f => aResults.Add(Result(f))) };
            }
            Main(new[] { Click<frmConfigMain>("cmdRules"), Click<frmConfigMain>("cmdTryContentCheck") }
                .Concat(Try<frmTryContentCheck>("txtSubject", "Win the lotto")).Concat(Try<frmTryContentCheck>("txtSubject", "Our news")).Concat(Try<frmTryContentCheck>("txtSubject", "Lunch"))
                .Concat(new[] { Click<frmTryContentCheck>("cmdReadMsgFromFile"), PickFile(strMsgFile),
                    Until<frmTryContentCheck>(f => FileDialogShown() == null),
                    On<frmTryContentCheck>(f => aResults.Add(Find<CheckBox>(f, "chkMsgFromFile").Checked + "|" + Result(f))), On<frmTryContentCheck>(Close),
                    On<frmConfigMain>(f => Later(f, () => new frmPropsPop3Account(mCfg, mAcct).ShowDialog(f))),
                    On<frmPropsPop3Account>(f => Find<TabControl>(f, "tabControlProps").SelectedTab = Find<TabPage>(f, "tabPageMsgRouting")), Click<frmPropsPop3Account>("cmdTryMessageRouting") })
                .Concat(Try<frmTryMessageRouting>("txtMessageHeaders", "From: x@outside.test\nTo: anna@firm.test\nCc: Bob <bob@firm.test>\nSubject: hello"))
                .Concat(Try<frmTryMessageRouting>("txtMessageHeaders", "From: x@outside.test\r\nTo: stranger@firm.test\r\nSubject: hello"))
                .Concat(new[] { On<frmTryMessageRouting>(Close), On<frmPropsPop3Account>(Close) }).ToArray());

            // Results 0 to 2 come from the three typed subjects.
            Assert.StartsWith(Res.TRYCCHECK_Intercepted, aResults[0]);
            Assert.StartsWith(Res.TRYCCHECK_PassThrough, aResults[1]);
            Assert.StartsWith(Res.TRYCCHECK_NotIntercepted, aResults[2]);
            // The message read from the file is checked as read, and stays the one checked.
            Assert.StartsWith("True|" + Res.TRYCCHECK_Intercepted, aResults[3]);
            // Typed headers have the line ends of Mono's text box (LF).
            Assert.Equal(string.Format(Res.TRYMSGROUT_RoutedTo, "anna@firm.test, bob@firm.test", "II") + "\r\n", aResults[4]);
            // A stranger in the domain: the notice names the sender and the unknown address.
            Assert.Equal(string.Format(Res.TRYMSGROUT_NotifBackToSenderUnknown, "x@outside.test", "stranger@firm.test") + "\r\n", aResults[5]);
        }

        /// <summary>The tool on the service's configuration folder (beside the test assembly).</summary>
        static oclPmgConfig ToolOn(ServiceJobsTests svc)
        {
            bool fOk; string strSrc; List<string> aErr;
            // The folder is passed with a trailing backslash, as the constructor does for
            // mstrFolder.
            return new oclPmgConfig(svc.mstrDir + "\\", null, true, out fOk, out strSrc, out aErr, false);
        }

        /// <summary>A step: selects the out-queue row of the message with that subject.</summary>
        static Func<bool> Select(string strSubject)
        {
            return On<frmOutQ>(f =>
            {
                DataGridView grid = Find<DataGridView>(f, "datagridOutQ");
                // Cleared first, so exactly the row named is selected.
                grid.ClearSelection();
                // Subjects are trimmed before comparing; Single throws when the subject is missing
                // or listed twice.
                grid.Rows.Cast<DataGridViewRow>().Single(r => r.Cells["COL_Subject"].FormattedValue.ToString().Trim() == strSubject).Selected = true;
            });
        }

        /// <summary>A step: refreshes the out-queue window until its grid meets fDone.</summary>
        static Func<bool> Refreshed(Func<DataGridView, bool> fDone)
        {
            return Until<frmOutQ>(f =>
            {
                if (fDone(Find<DataGridView>(f, "datagridOutQ"))) return true;
                // Refreshes and returns false, so the check runs again on the next tick.
                Find<Button>(f, "cmdRefresh").PerformClick();
                return false;
            });
        }

        [Fact]
        public void OutQueueWindowDeletesFreezesAndUnfreezesAsTheServiceReadsIt()
        {
            using (var svc = new ServiceJobsTests())
            {
                // No smart host listens: the messages stay in the queue.
                svc.StartHost(strExtraIni: svc.OutgoingIni(ServiceTests.FreePort()));
                // The service's own configuration; its queue list is what the service itself
                // holds.
                oclPmgConfig cfgSvc = svc.AllowOutgoing();
                foreach (string strSubject in new[] { "delete me", "freeze me", "gone" })
                    ServiceJobsTests.SendSmtp(cfgSvc.POutgoing.P_intListenOnPort, "anna@firm.test", new[] { "friend@outside.test" }, strSubject);
                var queue = cfgSvc.PServiceData.POutgoingTemp.PQueuedSmtpMsgs.P_List;
                // Locked because the service changes the list from its own threads; null once the
                // message has left the queue.
                Func<string, oclQedSmtpMsg> Queued = strSubject => { lock (queue) return queue.SingleOrDefault(m => m.P_MessageSubject.Trim() == strSubject); };
                // Main now opens the tool on the service's folder.
                mCfg = ToolOn(svc);
                var aTexts = new List<string>();
                string strGoneKey = null;
                // Confirms the freeze dialog with its accept button, both to freeze and to
                // release.
                Func<bool> freeze = On<frmOutQFreeze>(f => ((Button)f.AcceptButton).PerformClick());
                // The window is refreshed until it shows what the service has written in its queue.
                Main(Click<frmConfigMain>("cmdOutQueue"), Refreshed(g => g.Rows.Count == 3),
                    Select("delete me"), Click<frmOutQ>("cmdDelete"), Answer(DialogResult.Yes), Until<frmOutQ>(f => Queued("delete me") == null),
                    Select("freeze me"), Click<frmOutQ>("cmdFreeze"), freeze, Until<frmOutQ>(f => Queued("freeze me").P_IsFrozen),
                    Refreshed(g => g.Rows.Cast<DataGridViewRow>().Any(r => ((oclQedSmtpMsg)r.DataBoundItem).P_IsFrozen)), Select("freeze me"), Click<frmOutQ>("cmdFreeze"), freeze,
                    // Released: the service tries it at once (no smart host here) and sets its own retry time instead of the freeze date.
                    Until<frmOutQ>(f => Queued("freeze me").P_FreezeUntil < DateTime.Now.AddHours(1)),
                    // Another administrator has removed "gone" meanwhile: the window says it is no longer queued.
                    On<frmOutQ>(f =>
                    {
                        var toDo = new oclMsgsToDeleteFreeze(mCfg.POutgoing);
                        // A delete request as another administrator, written through M_ToXML; the
                        // next step waits until the service's Pmg_OutQ.xml no longer lists the
                        // key.
                        toDo.AddToList(new oclMsgToDelete { P_FileKey = strGoneKey = Queued("gone").P_FileKey, P_Admin = "other" });
                        string strErr;
                        toDo.M_ToXML(out strErr);
                    }),
                    Until<frmOutQ>(f => !File.ReadAllText(Path.Combine(svc.mstrDir, "Outgoing", "Pmg_OutQ.xml")).Contains(strGoneKey)), Select("gone"), Click<frmOutQ>("cmdDelete"), Answer(DialogResult.Yes), Answer(DialogResult.OK, aTexts),
                    On<frmOutQ>(Close));
                // Of the three messages, only the released one is still queued.
                Assert.Equal(new[] { "freeze me" }, queue.Select(m => m.P_MessageSubject.Trim()));
                Assert.Equal(string.Format(Res.OUTQ_NoLongerInQueue, strGoneKey), aTexts.Single());
            }
        }

        /// <summary>Process ids of running remote controls started with these arguments.</summary>
        static int[] RemoteControls()
        {
            // Scans numeric /proc entries, reading each command line with its NUL separators
            // turned into spaces.
            return Directory.GetDirectories("/proc").Select(d => Path.GetFileName(d)).Where(d => d.All(char.IsDigit)).Where(d =>
            {
                try { return File.ReadAllText("/proc/" + d + "/cmdline").Replace('\0', ' ').Contains("PMGateRm.exe /CommTask localhost"); }
                catch (IOException) { return false; }
            }).Select(int.Parse).ToArray();
        }

        [Fact]
        public void DashboardAndServiceOptionsReachTheService()
        {
            // No service control manager here: status, start, stop and install say so; no service listens for the session request.
            string strStart, strStop;
            // Static calls with no window; each output text is checked at the end.
            uctlDashboard.ControlPmgService(true, out strStart);
            uctlDashboard.ControlPmgService(false, out strStop);
            var aTexts = new List<string>();
            // The status label is empty until the check has run.
            Main(Until<frmConfigMain>(f => Find<Label>(f, "lbServiceStatus").Text != ""), On<frmConfigMain>(f => aTexts.Add(Find<Label>(f, "lbServiceStatus").Text)),
                Click<frmConfigMain>("cmdServiceControl"), Answer(DialogResult.OK, aTexts),
                Click<frmConfigMain>("cmdServiceOptions"), Click<frmConfigMain>("cmdStartDownloadSession"), Answer(DialogResult.OK, aTexts));
            // The running service: the request starts a download session; the remote control starts.
            using (var svc = new ServiceJobsTests())
            {
                svc.mPop3.MAdd(ServiceJobsTests.Msg("anna@firm.test", "first", "hello"));
                svc.mPop3.MAdd(ServiceJobsTests.Msg("bob@firm.test", "second", "hello"));
                svc.StartHost();
                // Behind the licence check: the scheduler runs only with a valid licence key.
                ((Lannetra.Service.oclScheduler)typeof(Lannetra.Service.oclServiceHost).GetField("mScheduler", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(svc.mHost)).PStopped = false;
                mCfg = ToolOn(svc);
                // Starts the remote control, then asks the running service for a download session.
                Main(Click<frmConfigMain>("cmdRemoteControl"), Click<frmConfigMain>("cmdServiceOptions"), Click<frmConfigMain>("cmdStartDownloadSession"), Answer(DialogResult.OK, aTexts));
                // Both messages reaching the internal server show that the session ran.
                Assert.True(svc.mIntern.MWaitFor(() => svc.mIntern.MMsgs().Length == 2), "no session");
                int[] aRc = RemoteControls();
                // The processes found are killed before the count is asserted, so they do not
                // outlive a failed check.
                foreach (int intPid in aRc) System.Diagnostics.Process.GetProcessById(intPid).Kill();
                Assert.Single(aRc);
            }
            // Mono's ServiceController is not implemented on Linux.
            string strNoHandle = string.Format("Error: could not get service handle ({0}).", new NotImplementedException().Message);
            Assert.Equal(new[] { strNoHandle, strNoHandle }, new[] { strStart, strStop });
            // In order: the dashboard status, the service control box, the refused session
            // request, and the request sent to the running service.
            Assert.Equal(new[] { Res.DASH_ServiceNotInstalled, "The Windows service control manager is not available on this system; the service cannot be installed here.",
                string.Format(Res.SRVOPT_Service_CouldNotBeEstablished, "Connection refused"), Res.SRVOPT_StartSessionSent }, aTexts);
        }

        /// <summary>Debian's slapd in a scratch folder on a free port, with the people of firm.test (anonymous read, empty suffix as a directory server has).</summary>
        sealed class CSlapd : IDisposable
        {
            readonly System.Diagnostics.Process mProcess;
            /// <summary>
            /// A free port taken at construction and passed to slapd.
            /// </summary>
            public readonly int PPort = ServiceTests.FreePort();

            public CSlapd(string strFolder, params string[] aPeople)
            {
                Directory.CreateDirectory(Path.Combine(strFolder, "db"));
                string strConf = Path.Combine(strFolder, "slapd.conf"), strLdif = Path.Combine(strFolder, "people.ldif");
                // Loads three schemas and the mdb backend, with an empty suffix and the database
                // in the scratch folder.
                File.WriteAllText(strConf, string.Concat(new[] { "core", "cosine", "inetorgperson" }.Select(s => "include /etc/ldap/schema/" + s + ".schema\n")) +
                    "modulepath /usr/lib/ldap\nmoduleload back_mdb\ndatabase mdb\nsuffix \"\"\ndirectory " + Path.Combine(strFolder, "db") + "\n");
                File.WriteAllText(strLdif, "dn: o=firm\nobjectClass: organization\no: firm\n" + string.Concat(aPeople.Select(s =>
                    "\ndn: cn=" + s + ",o=firm\nobjectClass: inetOrgPerson\ncn: " + s + "\nsn: " + s + "\nmail: " + s + "@firm.test\n")));
                // slapadd loads the people while the server is not yet running.
                System.Diagnostics.Process.Start("/usr/sbin/slapadd", "-f " + strConf + " -l " + strLdif).WaitForExit();
                mProcess = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("/usr/sbin/slapd", "-d 0 -f " + strConf + " -h ldap://127.0.0.1:" + PPort + "/") { UseShellExecute = false, RedirectStandardError = true });
                // Tries 50 times, 100 ms apart (about 5 s), until a TCP connection succeeds.
                for (int i = 0; i < 50; i++)
                {
                    try { new System.Net.Sockets.TcpClient("127.0.0.1", PPort).Close(); return; }
                    catch (System.Net.Sockets.SocketException) { Thread.Sleep(100); }
                }
            }

            /// <summary>
            /// Kills slapd and waits until it has exited.
            /// </summary>
            public void Dispose() { mProcess.Kill(); mProcess.WaitForExit(); }
        }

        [Fact]
        public void DirectoryChecksReadThePeopleFromTheDirectoryServer()
        {
            using (var slapd = new CSlapd(Path.Combine(mstrFolder, "ldap"), "anna", "bob"))
            {
                // With this server type, the directory checks query the LDAP server set below.
                mCfg.PInternalMailServer.P_ServerType = oclInternalMailServer.SmtpServerType.DominoR5;
                mCfg.PInternalMailServer.P_strLdapSrvIpAddr = "127.0.0.1";
                mCfg.PInternalMailServer.P_intLdapSrvPort = slapd.PPort;
                // A recipient not in the directory, reported as not found.
                mCfg.PRecipients.PList.Add(new oclRecipient(mCfg.PConfig) { PSmtpAddress = "carl@firm.test", PPop3Account = mAcct, PRoutingInfo = "carl" });
                var aTexts = new List<string>();
                string[] aChecked = null, aSuggested = null;
                Func<frmCheckSmtpAddresses, Label> notFound = f => Find<Label>(f, "lbAddressesNotFound"), ldapError = f => Find<Label>(f, "lbLdapError");
                // First the directory check on the right port, then on a free port for the connect
                // error, then the right port again.
                Main(Click<frmConfigMain>("cmdMailSrv"), Click<frmConfigMain>("cmdDirecoryCheck"), Answer(DialogResult.OK, aTexts),
                    Set<frmConfigMain>("txtDirectoryPort", ServiceTests.FreePort().ToString()), Click<frmConfigMain>("cmdDirecoryCheck"), Answer(DialogResult.OK, aTexts),
                    Set<frmConfigMain>("txtDirectoryPort", slapd.PPort.ToString()),
                    Click<frmConfigMain>("cmdRecips"), Click<frmConfigMain>("cmdCheckSmtpAddresses"), Until<frmCheckSmtpAddresses>(f => notFound(f).Visible),
                    On<frmCheckSmtpAddresses>(f =>
                    {
                        // Each address with its status, followed by the not-found summary.
                        aChecked = Find<ListView>(f, "lstvwSmtpAddresses").Items.Cast<ListViewItem>().Select(i => i.Text + " " + i.SubItems[1].Text).Concat(new[] { notFound(f).Text }).ToArray();
                        f.Close();
                    }),
                    // Address auto-complete in the recipient dialog.
                    On<frmConfigMain>(f => Later(f, () => new frmPropsRecipient(mCfg, mCfg.PRecipients.PList[0], mCfg.PPop3Accounts, false).ShowDialog(f))),
                    On<frmPropsRecipient>(f =>
                    {
                        Find<RadioButton>(f, "radioSuggestExisting").Checked = true;
                        // The suggestions are the directory's addresses, set up once
                        // radioSuggestExisting is checked.
                        aSuggested = Find<TextBox>(f, "txtSmtpAddress").AutoCompleteCustomSource.Cast<string>().ToArray();
                        f.Close();
                    }),
                    // Active Directory (Exchange): this machine is in no domain.
                    On<frmConfigMain>(f => mCfg.PInternalMailServer.P_ServerType = oclInternalMailServer.SmtpServerType.Exch2k13),
                    Click<frmConfigMain>("cmdCheckSmtpAddresses"), Until<frmCheckSmtpAddresses>(f => ldapError(f).Visible), On<frmCheckSmtpAddresses>(f => { aTexts.Add(ldapError(f).Text); f.Close(); }));

                Assert.Equal(string.Format(Res.YMS_SmtpAddressesRetrieved, 2), aTexts[0]);
                Assert.Equal(string.Format(Res.YMS_SmtpAddressesRetrieved, 0) + "\nLDAP connect and search, LDAP query exception: Connect Error", aTexts[1]);
                Assert.Equal(new[] { "anna@firm.test ok", "bob@firm.test ok", "carl@firm.test " + Res.CHKSMTPADDR_NotFound, "1 address(es) were not found in the directory." }, aChecked);
                Assert.Equal(new[] { "anna@firm.test", "bob@firm.test" }, aSuggested);
                Assert.Equal("The directory could not be read:\nThis machine is not member of an Active Directory domain.", aTexts[2]);
            }
        }
    }
}
