/*
 * Drives the configuration tool's Windows Forms UI against a configuration folder that the
 * constructor fills with an example configuration and saves. Each test starts the main window or
 * the wizard inside RunDriven, which runs it on its own STA thread while timer ticks carry out the
 * given steps in order. The steps click buttons and read controls, and the last one closes the
 * form. Assertions then check what the panes showed, or what was saved, by reading the folder
 * again with Read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Lannetra.Config;
using Lannetra.Config.Wizard;
using TalneFen;
using Xunit;

namespace Lannetra.Tests
{
    /// <summary>
    /// The configuration tool on a configuration folder made here (needs a display: xvfb-run).
    /// The folder is given as the ini file's full path, so the tool treats it like /i "file" and shows no licence prompt.
    /// </summary>
    public class ConfigToolTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test works on a fresh folder set up
        /// by the constructor and released by Dispose.
        /// </summary>
        private readonly oclConfigFolder mDir = new oclConfigFolder(string.Empty);

        public ConfigToolTests()
        {
            oclPmgConfig cfg = mDir.MToolExample();
            string strErr;
            // Saving must succeed before a test runs, and MSave's error text becomes the assertion
            // message.
            Assert.True(cfg.MSave(out strErr), strErr);
        }

        public void Dispose() { mDir.Dispose(); }

        /// <summary>
        /// Used both to feed the forms and, after they close, to check what a save wrote.
        /// </summary>
        private oclPmgConfig Read() { return mDir.MToolConfig(); }

        /// <summary>
        /// Runs start on its own UI thread; each timer tick runs the next step once the form of type T is open.
        /// </summary>
        private static void RunDriven<T>(Action start, params Action<T>[] steps) where T : Form
        {
            // Holds the first exception from a step or from start; it is captured on the UI thread
            // and rethrown on the test thread after Join.
            Exception ex = null;
            var thread = new Thread(() =>
            {
                int i = 0;
                // A Windows Forms timer ticks on this thread's message loop, so steps run on the
                // thread that owns the form, 150 ms apart.
                var timer = new System.Windows.Forms.Timer { Interval = 150 };
                timer.Tick += (s, e) =>
                {
                    // Until a visible form of type T exists the tick does nothing, so steps wait
                    // for the window to open; each tick runs at most one step.
                    T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible);
                    if (form == null) return;
                    // A failing step also closes the form so that start's message loop returns
                    // instead of hanging until the join timeout.
                    try { steps[i++](form); }
                    catch (Exception exStep) { ex = exStep; timer.Stop(); form.Close(); }
                    // The last step must close the form itself, or start never returns and the
                    // test fails after 90 s.
                    if (i == steps.Length) timer.Stop();
                };
                timer.Start();
                // start must run a message loop (Application.Run or a modal dialog) that returns
                // when the form closes; an exception from a step takes precedence over one from
                // start.
                try { start(); } catch (Exception exStart) { ex = ex ?? exStart; }
                timer.Dispose();
            });
            // Windows Forms needs a single-threaded apartment; as a background thread, a hung UI
            // does not keep the test process alive.
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
            Assert.True(thread.Join(90000), "the window did not close " + ex);
            if (ex != null) throw new Exception("UI step failed", ex);
        }

        /// <summary>
        /// Searches all descendants by name; Single throws when the name is missing or appears
        /// twice, so a renamed control fails loudly.
        /// </summary>
        private static TC Find<TC>(Control parent, string strName) where TC : Control
        {
            return (TC)parent.Controls.Find(strName, true).Single();
        }

        private static Control Pane(frmConfigMain frm)
        {
            // The right panel of splitMain holds just the pane currently shown, and its type tells
            // which pane a button opened.
            return Find<SplitContainer>(frm, "splitMain").Panel2.Controls.Cast<Control>().Single();
        }

        private static void SaveIfChangedAndClose(frmConfigMain frm)
        {
            Button cmdSave = Find<Button>(frm, "cmdSave");
            // Save is clicked only while enabled, and Close ends the message loop that RunDriven's
            // start is running.
            if (cmdSave.Enabled) cmdSave.PerformClick();
            frm.Close();
        }

        [Fact]
        public void StartOnConfigFolderOpensMainWindowWithDashboard()
        {
            // Calls the tool's Main with "/i" and the ini path, exactly as a command line would,
            // so startup goes through argument handling.
            MethodInfo main = typeof(frmConfigMain).Assembly.EntryPoint;
            Type paneShown = null;
            RunDriven<frmConfigMain>(() => main.Invoke(null, new object[] { new[] { "/i", mDir.PIni } }),
                frm => { paneShown = Pane(frm).GetType(); SaveIfChangedAndClose(frm); });
            Assert.Equal(typeof(uctlDashboard), paneShown);
        }

        [Fact]
        public void EachPaneButtonShowsItsPaneFilledFromTheConfiguration()
        {
            oclPmgConfig cfg = Read();
            var shown = new Dictionary<string, string>();
            Action<frmConfigMain> Show(string strButton, string strField, Func<Control, string> value)
            {
                // Each step clicks a pane button, then stores the named control's value under the
                // shown pane's type name for checking after the UI thread ends.
                return frm =>
                {
                    Find<Button>(frm, strButton).PerformClick();
                    Control pane = Pane(frm);
                    shown[pane.GetType().Name] = value(Find<Control>(pane, strField));
                };
            }
            Func<Control, string> text = c => c.Text;
            // Joins the first grid row's formatted cells with "|", for example
            // "pop.example.test|anna|..." for the first POP3 account.
            Func<Control, string> firstRow = c => string.Join("|", ((DataGridView)c).Rows[0].Cells.Cast<DataGridViewCell>().Select(x => x.FormattedValue));
            // Steps run one per tick in this order; the dashboard is shown again last, and then
            // the last step saves and closes.
            RunDriven<frmConfigMain>(() => Application.Run(new frmConfigMain(cfg, false)),
                Show("cmdMailSrv", "txtSendIncomingTo", text),
                Show("cmdPop3Accounts", "dgridPop3Accounts", firstRow),
                Show("cmdRecips", "dgridRecipients", firstRow),
                Show("cmdRules", "dgridRules", c => ((DataGridView)c).Rows.Count.ToString()),
                Show("cmdOutgoing", "chkTakeCare", c => ((CheckBox)c).Checked.ToString()),
                Show("cmdServiceOptions", "txtSenderBounceMsgs", text),
                Show("cmdAbout", "lbConfigFile", text),
                Show("cmdDashboard", "groupboxLicensee", text),
                SaveIfChangedAndClose);

            Assert.Equal("mail.example.test", shown["uctlIntMailSrv"]);
            Assert.Contains("pop.example.test|anna", shown["uctlPop3Accounts"]);
            Assert.Contains("anna@example.test|pop.example.test", shown["uctlRecipients"]);
            // The example configuration has no rules and leaves Take care unchecked.
            Assert.Equal("0", shown["uctlRules"]);
            Assert.Equal("False", shown["uctlOutgoing"]);
            Assert.Equal("postmaster@example.test", shown["uctlServiceOptions"]);
            Assert.Contains(mDir.PIni, shown["uctlAbout"]);
            Assert.StartsWith(PmgResources.Properties.Resources.GEN_Licensee, shown["uctlDashboard"]);
        }

        [Fact]
        public void WizardStepsForwardAndBackSkippingPagesOfOtherServerTypes()
        {
            oclPmgConfig cfg = Read();
            // The expected pages therefore go from the mail server page straight to the finished
            // page.
            cfg.PLicensePmg.P_AllowOutgoing = false;    // no outgoing page
            // ShowWizard is a private static method, reached by reflection and called with a bool
            // and the configuration.
            MethodInfo showWizard = typeof(frmConfigMain).Assembly.GetType("Lannetra.Config.ConfigProgram")
                .GetMethod("ShowWizard", BindingFlags.NonPublic | BindingFlags.Static);
            var pages = new List<string>();
            Action<WizardHost> Click(string strButton)
            {
                // Records the type of the page that contentPanel shows after the click.
                return wiz => { Find<Button>(wiz, strButton).PerformClick(); pages.Add(Find<Panel>(wiz, "contentPanel").Controls[0].GetType().Name); };
            }
            Action<WizardHost> ServerType(oclInternalMailServer.SmtpServerType type)
            {
                return wiz =>
                {
                    ComboBox cmb = Find<ComboBox>(wiz, "cmbServerType");
                    // Single fails unless exactly one combo item has the wanted PType.
                    cmb.SelectedItem = cmb.Items.Cast<oclInternalMailServer.CMailServerType>().Single(t => t.PType == type);
                };
            }
            // Trace: Next shows the server page, DominoR5 then Next shows the Domino page,
            // Previous returns, and OTHER then Next shows the generic page; then Next reaches
            // finished, two Previous return through generic to the server page, and two Next reach
            // finished again.
            RunDriven<WizardHost>(() => showWizard.Invoke(null, new object[] { false, cfg }),
                Click("btnNext"), ServerType(oclInternalMailServer.SmtpServerType.DominoR5), Click("btnNext"),
                Click("btnPrevious"), ServerType(oclInternalMailServer.SmtpServerType.OTHER), Click("btnNext"),
                Click("btnNext"), Click("btnPrevious"), Click("btnPrevious"), Click("btnNext"), Click("btnNext"),
                wiz => Find<Button>(wiz, "btnFinish").PerformClick());

            Assert.Equal(new[] { "uctl02MailServer", "uctl04MailServerDomino", "uctl02MailServer", "uctl04MailServerGeneric",
                "uctl07Finished", "uctl04MailServerGeneric", "uctl02MailServer", "uctl04MailServerGeneric", "uctl07Finished" }, pages);
            // Finish saved the last type chosen, as a fresh read shows.
            Assert.Equal(oclInternalMailServer.SmtpServerType.OTHER, Read().PInternalMailServer.P_ServerType);
        }
    }
}
