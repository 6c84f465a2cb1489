/*
 * Opens the configuration tool's main window on a configuration with one account and one
 * recipient, clicks each navigation button, then opens and closes each dialog, recording which
 * panes and forms became visible. The UI runs on its own STA thread under Application.Run. A
 * WinForms timer runs one queued step every 100 ms on that thread, so each step sees the previous
 * step's effects already processed. The first exception from a step or from ThreadException is
 * kept and stops the run; the test checks it, a 90-second join and the exact list of names shown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using GenUtilB;
using Lannetra.Config;
using Lannetra.Config.Utility;
using TalneFen;
using Xunit;

namespace Lannetra.Tests
{
    /// <summary>
    /// Every dialog and pane of the configuration tool, built from its designer resources, shows on a configuration
    /// made here (needs a display: xvfb-run).
    /// </summary>
    public class ConfigFormsTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance per test and calls Dispose afterwards, so each run gets its
        /// own folder.
        /// </summary>
        private readonly oclConfigFolder mDir = new oclConfigFolder(string.Empty);

        public void Dispose() { mDir.Dispose(); }

        [Fact]
        public void EachDialogAndPaneShowsOnAConfiguration()
        {
            oclPmgConfig cfg = mDir.MToolConfig();
            // Both licence flags are set so the rules and outgoing panes do not show "not
            // allowed", which would change the recorded names.
            cfg.PLicensePmg.P_AllowRules = true;
            cfg.PLicensePmg.P_AllowOutgoing = true;
            cfg.POptions.PSchedule.M_SendOutSetDefaults();     // as the wizard leaves a new configuration
            var acct = new oclPop3Account { PPop3Server = "127.0.0.1", PintPop3Port = ServiceTests.FreePort(), PPop3UserName = "anna", PPop3Password = "pw" };
            cfg.PPop3Accounts.PList.Add(acct);
            cfg.PRecipients.PList.Add(new oclRecipient(cfg.PConfig) { PSmtpAddress = "anna@example.test", PPop3Account = acct, PRoutingInfo = "*" });

            var shown = new List<string>();
            Exception ex = null;
            var thread = new Thread(() =>
            {
                // Only the first exception is kept, so later failures do not hide the cause.
                Application.ThreadException += (s, e) => ex = ex ?? e.Exception;
                var main = new frmConfigMain(cfg, false);
                // The account dialog stays open because the message-routing dialog is shown with
                // it as owner; it is closed in the last step.
                Form acctOwner = null;
                // The order here is the order expected in the result list, and frmPropsPop3Account
                // must come before frmTryMessageRouting because it sets acctOwner.
                var dialogs = new List<Func<Form>>
                {
                    () => new frmAntiSpam(cfg), () => new frmAntiVirus(cfg),
                    () => { var f = new frmCheckSmtpLogins(cfg.POptions, new oclSmtpAddresses(cfg.PRecipients, null, true), string.Empty,
                                new uctlOutgoing.oclCurrentParms { P_strHelo = "localhost", P_strSendTo = "127.0.0.1", P_SmtpPort = 25 }); f.M_DisplayConfig(); return f; },
                    () => new frmOutQ(cfg.POutgoing, cfg.PConfig, false), () => new frmOutQFreeze(false, true),
                    () => new frmOutgoingRewriteRealNames(cfg.PRecipients, cfg.POutgoing, cfg.PConfig),
                    () => new frmPop3ViewDelete(acct, cfg.PConfig),
                    () => new frmPropsRecipient(cfg, cfg.PRecipients.PList[0], cfg.PPop3Accounts, false), () => new frmPropsRule(null, cfg),
                    () => new frmSmtpRelays(cfg.POutgoing.P_SmtpRelays, cfg.POptions, cfg.PRecipients, "localhost", cfg.PConfig),
                    () => new frmCheckPassword(acct.PstrLabel, "1234"),
                    () => new frmCheckSmtpAddresses(cfg.PRecipients, cfg.PInternalMailServer, cfg.POutgoing),
                    () => new frmNewLicenseKey(), () => new frmNewSupportID(new oclProductSupport("Test")),
                    () => new frmTextEdit(cfg.PConfig, "Template", "[x]", "text", 731), () => new frmTryConnection(main),
                    () => new frmTryContentCheck(cfg), () => new frmTextRead("Headers", "Subject: x"), () => new frmRtfRead(),
                    () => acctOwner = new frmPropsPop3Account(cfg, acct), () => new frmTryMessageRouting(cfg, acct),
                };
                var steps = new Queue<Action>();
                foreach (string strButton in new[] { "cmdMailSrv", "cmdPop3Accounts", "cmdRecips", "cmdRules", "cmdOutgoing", "cmdServiceOptions", "cmdAbout", "cmdDashboard" })
                {
                    steps.Enqueue(() =>
                    {
                        ((Button)main.Controls.Find(strButton, true).Single()).PerformClick();
                        // The first control in the split container's right panel is taken as the
                        // pane the click just put there.
                        Control pane = ((SplitContainer)main.Controls.Find("splitMain", true).Single()).Panel2.Controls[0];
                        // A visible lbNotAllowed label adds " (not allowed)" to the name, which
                        // then fails the final comparison.
                        shown.Add(pane.GetType().Name + (pane.Controls.Find("lbNotAllowed", true).Any(c => c.Visible) ? " (not allowed)" : ""));
                    });
                }
                // frm carries the form from its show step to its check step, which runs on the
                // next tick.
                Form frm = null;
                foreach (Func<Form> make in dialogs)
                {
                    // Showing and checking are two separate ticks, so a form that closes itself
                    // while loading is left out of the list.
                    steps.Enqueue(() => { frm = make(); frm.Show(frm is frmTryMessageRouting ? acctOwner : main); });
                    steps.Enqueue(() =>
                    {
                        if (frm.Visible) shown.Add(frm.GetType().Name);
                        // acctOwner is kept open here because the routing dialog needs it as
                        // owner.
                        if (frm != acctOwner) { frm.Close(); frm.Dispose(); }
                    });
                }
                steps.Enqueue(() =>
                {
                    acctOwner.Close();
                    var cmdSave = (Button)main.Controls.Find("cmdSave", true).Single();
                    // Saving is clicked only when the button is enabled.
                    if (cmdSave.Enabled) cmdSave.PerformClick();
                    // Closing the main window ends Application.Run, which lets the thread finish
                    // and Join return.
                    main.Close();
                });
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (s, e) =>
                {
                    // A failing step empties the queue and ends the UI thread's message loop, so
                    // no further steps run.
                    try { steps.Dequeue()(); }
                    catch (Exception exStep) { ex = ex ?? exStep; steps.Clear(); Application.ExitThread(); }
                    // The timer stops after the last step, so no tick ever dequeues from an empty
                    // queue.
                    if (steps.Count == 0) timer.Stop();
                };
                timer.Start();
                Application.Run(main);
            });
            // WinForms needs a single-threaded apartment on the thread that runs its message loop.
            thread.SetApartmentState(ApartmentState.STA);
            // As a background thread, a UI that hangs past the timeout does not keep the test
            // process alive.
            thread.IsBackground = true;
            thread.Start();
            // The timeout is 90 000 ms, and the failure message lists everything shown before the
            // hang.
            Assert.True(thread.Join(90000), "the main window did not close after " + string.Join(",", shown));
            Assert.True(ex == null, ex?.ToString());
            Assert.Equal(new[] { "uctlIntMailSrv", "uctlPop3Accounts", "uctlRecipients", "uctlRules", "uctlOutgoing", "uctlServiceOptions", "uctlAbout", "uctlDashboard",
                "frmAntiSpam", "frmAntiVirus", "frmCheckSmtpLogins", "frmOutQ", "frmOutQFreeze", "frmOutgoingRewriteRealNames", "frmPop3ViewDelete",
                "frmPropsRecipient", "frmPropsRule", "frmSmtpRelays", "frmCheckPassword", "frmCheckSmtpAddresses", "frmNewLicenseKey", "frmNewSupportID",
                "frmTextEdit", "frmTryConnection", "frmTryContentCheck", "frmTextRead", "frmRtfRead", "frmPropsPop3Account", "frmTryMessageRouting" }, shown);
        }
    }
}
