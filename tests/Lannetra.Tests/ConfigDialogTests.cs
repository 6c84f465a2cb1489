/*
 * Each test opens the configuration tool's main window on a separate STA thread that runs its
 * message loop, while the test thread reaches the controls only through BeginInvoke and polling.
 * The constructor saves the example configuration plus a rule named Lotto to the test's folder.
 * Click and Post never wait, because the action may open a modal dialog; Dialog, Answer and Closed
 * then poll with Until until the expected form appears or goes away. Each test ends with
 * SaveAndClose, which saves through the main window, joins the UI thread and reads the folder
 * again, so the assertions see only what was written. An exception raised on the UI thread is kept
 * in mUiEx and fails the next Ui call or the final save.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Lannetra.Config;
using Lannetra.Config.Utility;
using TalneFen;
using Xunit;
using RS = PmgResources.Properties.Resources;

namespace Lannetra.Tests
{
    /// <summary>
    /// The configuration tool's dialogs, driven from its own buttons on a configuration folder made here; what they save
    /// is read back by a new oclPmgConfig after the main window's Save (needs a display: xvfb-run).
    /// </summary>
    public class ConfigDialogTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so each test gets its own folder, which
        /// Dispose releases.
        /// </summary>
        private readonly oclConfigFolder mDir = new oclConfigFolder(string.Empty);
        private frmConfigMain mMain;
        /// <summary>
        /// The thread that runs Application.Run for mMain; SaveAndClose joins it.
        /// </summary>
        private Thread mUi;
        /// <summary>
        /// First exception the UI thread raised, set by UiException and checked by Ui and
        /// SaveAndClose.
        /// </summary>
        private Exception mUiEx;

        public ConfigDialogTests()
        {
            oclPmgConfig cfg = mDir.MToolExample();
            // PThisPop3Account and PDest1 are the references the POP3 and recipient tests later
            // expect to become null once anna's account or anna's recipient is deleted.
            cfg.PRules.PList.Add(new oclRule(cfg.PConfig) { PstrDisplayname = "Lotto", PfEnabled = true, ParrKWforSubject = new[] { "lotto" },
                PThisPop3Account = cfg.PPop3Accounts.PList[0], PDest1 = cfg.PRecipients.PList[0] });
            string strErr;
            // The configuration must be on disk before each test, since Open reads it back through
            // Read; strErr becomes the failure message.
            Assert.True(cfg.MSave(out strErr), strErr);
        }

        public void Dispose() { mDir.Dispose(); }

        /// <summary>
        /// Builds a new configuration from the folder on each call, so nothing changed in memory
        /// reaches what SaveAndClose checks.
        /// </summary>
        private oclPmgConfig Read() { return mDir.MToolConfig(); }

        /// <summary>Opens the main window on its own UI thread with every licence flag set, the account limit given.</summary>
        private oclPmgConfig Open(int intLicences = 0, Action<oclPmgConfig> setup = null)
        {
            oclPmgConfig cfg = Read();
            setup?.Invoke(cfg);
            // Licence values are set only on the in-memory copy handed to the window; the POP3
            // test passes 3 and, after adding two accounts, expects New to be disabled.
            cfg.PLicensePmg.P_NombreLicences = intLicences;
            cfg.PLicensePmg.P_AllowRules = cfg.PLicensePmg.P_AllowOutgoing = cfg.PLicensePmg.P_AllowSSL = cfg.PLicensePmg.P_AllowVCheck = true;
            var shown = new ManualResetEventSlim();
            mUi = new Thread(() =>
            {
                // mMain is assigned on the UI thread; the wait on shown below guarantees it is set
                // before the test thread calls BeginInvoke on it.
                mMain = new frmConfigMain(cfg, false);
                mMain.Shown += (s, e) => shown.Set();
                // Exceptions escaping event handlers in this message loop go to UiException
                // instead of ending the thread, so the test thread can report them.
                Application.ThreadException += UiException;
                Application.Run(mMain);
                Application.ThreadException -= UiException;
            });
            // Windows Forms needs a single-threaded apartment for its forms and dialogs; as a
            // background thread it does not keep the test process alive if the window never
            // closes.
            mUi.SetApartmentState(ApartmentState.STA);
            mUi.IsBackground = true;
            mUi.Start();
            Assert.True(shown.Wait(30000), "the main window did not show");
            return cfg;
        }

        private void UiException(object sender, ThreadExceptionEventArgs e)
        {
            // Keeps the first exception only; later ones do not replace it.
            mUiEx = mUiEx ?? e.Exception;
        }

        /// <summary>Runs func on the UI thread; fails instead of hanging when a dialog holds the thread.</summary>
        private T Ui<T>(Func<T> func)
        {
            // EndInvoke is reached only after the wait has succeeded; called earlier it would
            // block with no limit.
            IAsyncResult ar = mMain.BeginInvoke(func);
            Assert.True(ar.AsyncWaitHandle.WaitOne(20000), "the UI thread is held (an unanswered dialog?)");
            // Checked after every call, so an exception from an earlier posted click fails the
            // test at the next UI step.
            Assert.True(mUiEx == null, mUiEx?.ToString());
            return (T)mMain.EndInvoke(ar);
        }

        private void Ui(Action action)
        {
            Ui(() => { action(); return true; });
        }

        private static void Until(Func<bool> cond, string strWhat)
        {
            // Polls up to 300 times at 50 ms, about 15 seconds, then evaluates cond once more so
            // the assertion reports the final state with strWhat as its message.
            for (int i = 0; i < 300 && !cond(); i++)
                Thread.Sleep(50);
            Assert.True(cond(), strWhat);
        }

        /// <summary>A control by its name, or by its field's name where the form made it without a name.</summary>
        private static TC Find<TC>(Control parent, string strName) where TC : Control
        {
            // Controls.Find searches all descendants; when it finds none or several with that
            // name, the private field of parent named strName is used instead, so parent must be
            // the control whose class declares that field.
            Control[] found = parent.Controls.Find(strName, true);
            return found.Length == 1 ? (TC)found[0] : Field<TC>(parent, strName);
        }

        private static T Field<T>(object o, string strName)
        {
            // GetField with these flags sees only fields declared on the object's own runtime
            // type, not private fields of its base classes; an unknown name gives null and
            // GetValue then throws NullReferenceException.
            return (T)o.GetType().GetField(strName, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
        }

        /// <summary>Runs action on the UI thread without waiting: it may open a modal dialog or a message box.</summary>
        private void Post(Action action)
        {
            // BeginInvoke returns at once; a modal dialog opened by action runs its own message
            // loop on the UI thread, so later Ui calls still get through.
            mMain.BeginInvoke(action);
        }

        /// <summary>Clicks a button without waiting: it may open a modal dialog or a message box.</summary>
        private void Click(Control parent, string strButton)
        {
            // Finding and checking the button are done with waits and only the click itself is
            // posted, so a missing, hidden or disabled button fails here instead of the click
            // being lost.
            Button cmd = Ui(() => Find<Button>(parent, strButton));
            Assert.True(Ui(() => cmd.Visible && cmd.Enabled), strButton + " is hidden or disabled");
            Post(cmd.PerformClick);
        }

        private Form Top(Func<Form, bool> match)
        {
            // The last matching form in OpenForms is taken as the newest; InvokeRequired leaves
            // out forms owned by other threads and Visible leaves out hidden ones.
            return Ui(() => Application.OpenForms.Cast<Form>().LastOrDefault(f => !f.InvokeRequired && f.Visible && match(f)));
        }

        /// <summary>Waits for the dialog of type T that the last click opened.</summary>
        private T Dialog<T>() where T : Form
        {
            T frm = null;
            // frm is set inside the condition, so the form found by the last successful poll is
            // the one returned.
            Until(() => (frm = Top(f => f is T) as T) != null, typeof(T).Name + " did not open; " + OpenForms());
            // Shown is raised through a message queued when the form is shown, so this empty call,
            // queued after it, returns only once those handlers have run.
            Ui(() => { });      // after the Shown handlers
            return frm;
        }

        /// <summary>Answers the message box that is open, returning its text.</summary>
        private string Answer(DialogResult answer)
        {
            Form box = null;
            // The message box is matched by its form class's name and its text is read from that
            // class's private field msgbox_text, which ties these helpers to the Windows Forms
            // implementation that provides that class.
            Until(() => (box = Top(f => f.GetType().Name == "MessageBoxForm")) != null, "no message box");
            string strText = Ui(() => Field<string>(box, "msgbox_text"));
            // Setting DialogResult on a modal form closes it and makes its ShowDialog return that
            // value.
            Ui(() => box.DialogResult = answer);
            Closed(box);
            return strText;
        }

        /// <summary>Waits until the dialog is closed and its ShowDialog has returned to the code that opened it.</summary>
        private void Closed(Form frm)
        {
            Until(() => Ui(() => !frm.Visible && !frm.Modal), frm.GetType().Name + " is still open; " + OpenForms());
        }

        private string OpenForms()
        {
            // Used only in failure messages: the type name and caption of every open form, joined
            // by |.
            return string.Join("|", Ui(() => Application.OpenForms.Cast<Form>().Select(f => f.GetType().Name + ":" + f.Text).ToArray()));
        }

        private Control Pane(string strButton)
        {
            // The navigation click runs synchronously through Ui, since it only swaps the pane;
            // the new pane is the first control in splitMain's second panel, read after the click.
            Ui(() => Find<Button>(mMain, strButton).PerformClick());
            return Ui(() => Find<SplitContainer>(mMain, "splitMain").Panel2.Controls[0]);
        }

        private void SelectRow(Control pane, string strGrid, Func<DataGridViewRow, bool> match)
        {
            Ui(() =>
            {
                var grid = Find<DataGridView>(pane, strGrid);
                grid.ClearSelection();
                // Single throws unless exactly one row matches; clearing the selection first
                // leaves that row as the only one that Edit or Delete can act on.
                grid.Rows.Cast<DataGridViewRow>().Single(match).Selected = true;
            });
        }

        private void SetText(Control parent, string strName, string strText)
        {
            Ui(() => Find<Control>(parent, strName).Text = strText);
        }

        private void Check(Control parent, string strName, bool fChecked)
        {
            Ui(() => Find<CheckBox>(parent, strName).Checked = fChecked);
        }

        /// <summary>The main window's Save, then closing it; returns the configuration as read anew.</summary>
        private oclPmgConfig SaveAndClose()
        {
            Click(mMain, "cmdSave");
            // Save is expected to turn disabled once the configuration is written; waiting for
            // that keeps Close from overtaking the save.
            Until(() => Ui(() => !Find<Button>(mMain, "cmdSave").Enabled), "Save stayed enabled");
            // Closing the main window ends Application.Run, so the UI thread can be joined below.
            mMain.BeginInvoke((Action)mMain.Close);
            Assert.True(mUi.Join(20000), "the main window did not close");
            // A last check for an exception raised on the UI thread after the final Ui call.
            Assert.True(mUiEx == null, mUiEx?.ToString());
            return Read();
        }

        [Fact]
        public void Pop3AccountsNewEditDeleteUpToTheLicensedCount()
        {
            // Three licences: together with anna's account, the two accounts added below use them
            // all, as checked after the loop.
            oclPmgConfig cfg = Open(3);
            Control pane = Pane("cmdPop3Accounts");
            foreach (string strUser in new[] { "bert", "carl" })
            {
                Click(pane, "cmdNew");
                var dlg = Dialog<frmPropsPop3Account>();
                SetText(dlg, "txtPop3Server", "pop2.example.test");
                if (strUser == "bert")
                {
                    Click(dlg, "cmdSave");          // no user name yet
                    // After the message box is answered, the account dialog stays open and the
                    // loop goes on filling it in.
                    Assert.Equal(RS.POP3ACCNT_MissingCredentials, Answer(DialogResult.OK));
                }
                SetText(dlg, "txtUsername", strUser);
                Ui(() => Find<uctlPassword>(dlg, "uctlPop3Password").txtPassword.Text = "pw-" + strUser);
                SetText(dlg, "txtPort", "1995");
                Ui(() => Find<RadioButton>(dlg, "radioDeleteDont").Checked = true);
                var tabs = Ui(() => Find<TabControl>(dlg, "tabControlProps"));
                Ui(() => tabs.SelectedTab = Find<TabPage>(dlg, "tabPageMsgRouting"));
                SetText(dlg, "txtAddressValidation", "@example.test");
                Ui(() => Find<ComboBox>(dlg, "cmbSpecialHeader").SelectedItem = "Delivered-To");
                Ui(() => tabs.SelectedTab = Find<TabPage>(dlg, "tabpageNotifications"));
                Check(dlg, "chkUnknownInDomainBounce", true);
                Ui(() => tabs.SelectedTab = Find<TabPage>(dlg, "tabPageRecipients"));
                // A recipient added on this tab belongs to the new account; at the end, bert and
                // carl are expected bound to their accounts, with the don't-delete flag set by
                // radioDeleteDont.
                Click(dlg, "cmdNew");
                var rec = Dialog<frmPropsRecipient>();
                SetText(rec, "txtSmtpAddress", strUser + "@example.test");
                Click(rec, "cmdSave");
                Closed(rec);
                Ui(() => tabs.SelectedTab = Find<TabPage>(dlg, "tabPageMisc"));
                SetText(dlg, "txtComment", "sales " + strUser);
                Click(dlg, "cmdSave");
                Closed(dlg);
            }
            Assert.False(Ui(() => Find<Button>(pane, "cmdNew").Enabled));     // 3 accounts, 3 licences

            SelectRow(pane, "dgridPop3Accounts", r => ((oclPop3Account)r.DataBoundItem).PPop3UserName == "bert");
            Click(pane, "cmdEdit");
            var edit = Dialog<frmPropsPop3Account>();
            var editTabs = Ui(() => Find<TabControl>(edit, "tabControlProps"));
            // Ui waits for each call, so the lambda reads i before the loop increments it; tabs 1
            // to 4 are shown in turn before their fields are read.
            for (int i = 1; i < 5; i++)
                Ui(() => editTabs.SelectedIndex = i);
            // Port, special header, address validation, bounce flag, number of recipient rows and
            // comment, as entered for bert.
            Assert.Equal("1995|Delivered-To|@example.test|True|1|sales bert", Ui(() => string.Join("|", Find<TextBox>(edit, "txtPort").Text, Find<ComboBox>(edit, "cmbSpecialHeader").Text,
                Find<TextBox>(edit, "txtAddressValidation").Text, Find<CheckBox>(edit, "chkUnknownInDomainBounce").Checked, Find<DataGridView>(edit, "dgridRecipients").Rows.Count, Find<TextBox>(edit, "txtComment").Text)));
            // Only the port changes; the saved entry at the end still has the key
            // pop2.example.test/bert, now with port 2995.
            SetText(edit, "txtPort", "2995");
            Click(edit, "cmdSave");
            Closed(edit);

            // anna's account is the one the Lotto rule from the constructor refers to.
            SelectRow(pane, "dgridPop3Accounts", r => ((oclPop3Account)r.DataBoundItem).PPop3UserName == "anna");
            Click(pane, "cmdDelete");
            Answer(DialogResult.OK);
            // With two accounts and three licences, New is enabled again, and the rule's POP3
            // account has been cleared in cfg, the object the window edits.
            Assert.True(Ui(() => Find<Button>(pane, "cmdNew").Enabled));
            Assert.Null(Ui(() => cfg.PRules.PList[0].PThisPop3Account));

            oclPmgConfig saved = SaveAndClose();
            // Each account as key server/user, port, password, comment, address validation, bounce
            // flag and envelope header.
            Assert.Equal(new[] { "pop2.example.test/bert|2995|pw-bert|sales bert|@example.test|True|Delivered-To", "pop2.example.test/carl|1995|pw-carl|sales carl|@example.test|True|Delivered-To" },
                saved.PPop3Accounts.PList.Select(a => string.Join("|", a.PstrKey, a.PintPop3Port, a.PPop3Password, a.PstrComment, a.PstrAddress, a.PfUnknownInDomainSendBounceMsg, a.PstrEnvelopeInfoHeader)));
            // anna's recipient survives the deletion of her account, left with no account and the
            // flag False; OrderBy makes the comparison independent of list order.
            Assert.Equal(new[] { "anna@example.test||False", "bert@example.test|pop2.example.test/bert|True", "carl@example.test|pop2.example.test/carl|True" },
                saved.PRecipients.PList.Select(r => r.PSmtpAddress + "|" + r.PPop3Account?.PstrKey + "|" + r.PDontDelete).OrderBy(s => s));
        }
    
        [Fact]
        public void RecipientsNewEditDeleteClearingEveryReference()
        {
            // Four more references to anna's recipient besides the Lotto rule's PDest1; all of
            // them are expected to be cleared when that recipient is deleted.
            oclPmgConfig cfg = Open(0, c =>
            {
                oclRecipient anna = c.PRecipients.PList[0];
                c.PRules.PSpamAssassin.PSpamFwdToRecip = c.PRules.PSpamAssassin.PHiSpamFwdToRecip = c.PRules.PVirusCheck.PFwdInfectedTo = anna;
                c.POutgoing.PArchiveToRecipient = anna;
            });
            Control pane = Pane("cmdRecips");
            foreach (string strUser in new[] { "bert", "carl" })
            {
                Click(pane, "cmdNew");
                var dlg = Dialog<frmPropsRecipient>();
                if (strUser == "bert")
                {
                    SetText(dlg, "txtSmtpAddress", "bert@");
                    Click(dlg, "cmdSave");
                    // bert@ has no domain part and is refused; the dialog stays open for the valid
                    // address set next.
                    Assert.Equal(RS.RECIP_SmtpAddrNonValid, Answer(DialogResult.OK));
                }
                SetText(dlg, "txtSmtpAddress", strUser + "@example.test");
                Ui(() => Find<ComboBox>(dlg, "cmbPop3Account").SelectedIndex = 1);       // after <none>: the only account
                Check(dlg, "chkAllMessages", false);
                SetText(dlg, "txtRoutingInfo", strUser);
                Check(dlg, "chkSessionLog", true);
                Click(dlg, "cmdSave");
                Closed(dlg);
            }
            SelectRow(pane, "dgridRecipients", r => ((oclRecipient)r.DataBoundItem).PSmtpAddress == "bert@example.test");
            Click(pane, "cmdEdit");
            var edit = Dialog<frmPropsRecipient>();
            // Saved as bert;sales, per the assertion after the save: the space after the semicolon
            // is not kept.
            SetText(edit, "txtRoutingInfo", "bert; sales");
            Click(edit, "cmdSave");
            Closed(edit);
            SelectRow(pane, "dgridRecipients", r => ((oclRecipient)r.DataBoundItem).PSmtpAddress == "anna@example.test");
            Click(pane, "cmdDelete");
            Answer(DialogResult.OK);
            // The five references to anna, the rule's PDest1 and the four set in the setup, read
            // on the UI thread from the object the window edits; all must be empty.
            Assert.Equal(",,,,", Ui(() => string.Join(",", new object[] { cfg.PRules.PList[0].PDest1, cfg.PRules.PSpamAssassin.PSpamFwdToRecip,
                cfg.PRules.PSpamAssassin.PHiSpamFwdToRecip, cfg.PRules.PVirusCheck.PFwdInfectedTo, cfg.POutgoing.PArchiveToRecipient })));

            oclPmgConfig saved = SaveAndClose();
            // Both new recipients are bound to the only account, pop.example.test/anna, chosen at
            // index 1 of cmbPop3Account.
            Assert.Equal(new[] { "bert@example.test|pop.example.test/anna|bert;sales|True", "carl@example.test|pop.example.test/anna|carl|True" },
                saved.PRecipients.PList.Select(r => string.Join("|", r.PSmtpAddress, r.PPop3Account?.PstrKey, r.PRoutingInfo, r.PSendLogMessage)).OrderBy(s => s));
            // The Lotto rule remains although its destination recipient was deleted.
            Assert.Equal("Lotto", saved.PRules.PList.Single().PstrDisplayname);
        }
    
        [Fact]
        public void RulesNewEditMoveDeleteAndTheSpamAndVirusSettings()
        {
            oclPmgConfig cfg = Open(0, c => c.PRules.MRefresh(true));       // as read with a licence that allows rules
            Control pane = Pane("cmdRules");
            Click(pane, "cmdNew");
            var dlg = Dialog<frmPropsRule>();
            // Intercept is chosen but no display name is given, so saving gives RULE_NoDisplayName
            // and leaves the dialog open.
            Ui(() => Find<RadioButton>(dlg, "radioFuncIntercept").Checked = true);
            Click(dlg, "cmdSave");
            Assert.Equal(RS.RULE_NoDisplayName, Answer(DialogResult.OK));
            SetText(dlg, "txtDisplayname", "Casino");
            SetText(dlg, "txtKwSubject", "casino; poker");
            // Per the assertion at the end, index 1 is anna, who becomes the Casino rule's PDest1.
            Ui(() => Find<ComboBox>(dlg, "cmbRecip1").SelectedIndex = 1);
            Post(() => Find<CheckBox>(dlg, "chkNotifySender").Checked = true);     // opens the notification template
            var tpl = Dialog<frmTextEdit>();
            SetText(tpl, "txtBody", "Not accepted.");
            // toolSave is a ToolStripButton, not a Control, so it is read from the form's field;
            // its click is posted like a button click.
            Post(Field<ToolStripButton>(tpl, "toolSave").PerformClick);
            Closed(tpl);
            Click(dlg, "cmdSave");
            Closed(dlg);
            Click(pane, "cmdNew");
            dlg = Dialog<frmPropsRule>();
            Ui(() => Find<RadioButton>(dlg, "radioFuncPassThrough").Checked = true);
            SetText(dlg, "txtDisplayname", "Exe");
            SetText(dlg, "txtAttachments", "*.exe");
            Click(dlg, "cmdSave");
            Closed(dlg);
            Func<string, Func<DataGridViewRow, bool>> named = strName => r => ((oclRule)r.DataBoundItem).PstrDisplayname == strName;
            SelectRow(pane, "dgridRules", named("Casino"));         // Exe (pass-through rules first), Lotto, Casino
            // Exe, Lotto, Casino becomes Exe, Casino, Lotto; deleting Exe below leaves
            // Casino|Lotto, as asserted.
            Click(pane, "cmdMoveUp");
            SelectRow(pane, "dgridRules", named("Lotto"));
            Click(pane, "cmdEdit");
            dlg = Dialog<frmPropsRule>();
            SetText(dlg, "txtKwSubject", "lotto; jackpot");
            Click(dlg, "cmdSave");
            Closed(dlg);
            SelectRow(pane, "dgridRules", named("Exe"));
            Click(pane, "cmdDelete");
            Answer(DialogResult.OK);
            Assert.Equal("Casino|Lotto", Ui(() => string.Join("|", Find<DataGridView>(pane, "dgridRules").Rows.Cast<DataGridViewRow>().Select(r => r.Cells["COLName"].FormattedValue))));

            Click(pane, "cmdSpamDetection");
            var spam = Dialog<frmAntiSpam>();
            Check(spam, "chkDetectExchangeContentFilterRejection", true);
            // 499 is refused with SPAM_ExchangeSmtpErrNOK formatted with an empty argument; 554 is
            // then accepted.
            SetText(spam, "txtRejectedAsspamSmtpErr", "499");
            SetText(spam, "txtRjectedAsSpamSmtpResponse", "5.7.1 spam");
            Click(spam, "cmdSave");
            Assert.Equal(string.Format(RS.SPAM_ExchangeSmtpErrNOK, string.Empty), Answer(DialogResult.OK));
            SetText(spam, "txtRejectedAsspamSmtpErr", "554");
            Ui(() => Find<RadioButton>(spam, "radioCheckAlways").Checked = Find<RadioButton>(spam, "radioFwdTo").Checked = true);
            Ui(() => Find<ComboBox>(spam, "cmbForwardSpamTo").SelectedIndex = 0);
            string strSaCmd = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sa.cmd");     // SpamAssassin is run through it
            // Appending nothing creates an empty file when none exists and leaves an existing one
            // unchanged; only a file made here is deleted afterwards.
            bool fMadeSaCmd = !File.Exists(strSaCmd);
            File.AppendAllText(strSaCmd, string.Empty);
            try
            {
                Click(spam, "cmdSave");
                Closed(spam);
            }
            finally
            {
                if (fMadeSaCmd) File.Delete(strSaCmd);
            }

            Click(pane, "cmdVirusCheck");
            var av = Dialog<frmAntiVirus>();
            string strScan = mDir.MPath("scan");
            // The third option, saved as Always per the assertion at the end.
            Ui(() => Field<RadioButton[]>(av, "marrDoIt")[2].Checked = true);
            SetText(av, "txtFolder", strScan);
            // The scan folder does not exist yet, so saving is refused with a message naming it;
            // the folder is then made and the save repeated.
            Click(av, "cmdSave");
            Assert.Contains(strScan, Answer(DialogResult.OK));
            Directory.CreateDirectory(strScan);
            // Saved as vir, without the dot, per the final assertion.
            SetText(av, "txtFileExt", ".vir");
            Ui(() => Find<ComboBox>(av, "cmbFwdTo").SelectedIndex = 1);
            Click(av, "cmdSave");
            Closed(av);

            oclPmgConfig saved = SaveAndClose();
            // Refreshed as in Open, so the rules are read as with a licence that allows rules.
            saved.PRules.MRefresh(true);
            // Casino keeps the template text typed in frmTextEdit as its bounce message; Lotto,
            // which never got one, has an empty string, and both are Intercept rules.
            Assert.Equal(new[] { "Casino|Intercept|casino;poker|anna@example.test|Not accepted.", "Lotto|Intercept|lotto;jackpot|anna@example.test|" },
                saved.PRules.PList.Select(r => string.Join("|", r.PstrDisplayname, r.PFunction, string.Join(";", r.ParrKWforSubject), r.PDest1?.PSmtpAddress, r.PstrBounceMsg)));
            oclRules.CSpamAssassin sa = saved.PRules.PSpamAssassin;
            Assert.Equal("554|5.7.1 spam|Always|To|anna@example.test", string.Join("|", saved.PRules.P_RejectedAsSpamSmtpErr, saved.PRules.P_RejectedAsSpamSmtpResponse,
                sa.PUseSpamAssassin, sa.PSpamFwd, sa.PSpamFwdToRecip?.PSmtpAddress));
            oclVirusCheck vc = saved.PRules.PVirusCheck;
            Assert.Equal("Always|" + strScan + "|vir|anna@example.test", string.Join("|", vc.PDoVCheck, vc.PstrVCheckInFolder, vc.PstrFileExt, vc.PFwdInfectedTo?.PSmtpAddress));
        }
    
        /// <summary>Clicks the edit button of a uctlDragButton, which opens its file in frmTextEdit, and saves the text given.</summary>
        private void EditFile(Control dragButton, string strText)
        {
            // cmdButton is searched only inside the given drag button, so several such buttons on
            // one form do not clash.
            Click(dragButton, "cmdButton");
            var ed = Dialog<frmTextEdit>();
            SetText(ed, "txtBody", strText);
            Post(Field<ToolStripButton>(ed, "toolSave").PerformClick);
            Closed(ed);
        }

        [Fact]
        public void OutgoingDialogsSaveRelaysRealNamesAndTemplatesAndShowLogins()
        {
            Open(0, c =>
            {
                c.POutgoing.P_TakeCareOf = true;
                c.POutgoing.P_strSendTo = "smtp.example.test";
                c.POutgoing.P_fAuthLogin = c.POutgoing.P_fDoIndividualLogin = true;     // with each sender's own login
                // bert has a recipient entry but no POP3 account, unlike anna; the logins check
                // below expects his credentials to be missing.
                c.PRecipients.PList.Add(new oclRecipient(c.PConfig) { PSmtpAddress = "bert@example.test", PRoutingInfo = "*" });
            });
            Control pane = Pane("cmdOutgoing");
            Click(pane, "cmdMoreSmtpRelays");
            var relays = Dialog<frmSmtpRelays>();
            foreach (string strDomain in new[] { "example.org", "example.net" })
            {
                Click(relays, "cmdAdd");
                SetText(relays, "txtDomain", strDomain);
                SetText(relays, "txtServer", "mx." + strDomain);
                // Port 0 is refused with SMTPRELAY_NeedSmtpPort; the entry is then completed with
                // port 2525 and a login and updated again.
                SetText(relays, "txtPort", "0");
                Click(relays, "cmdUpdate");
                Assert.Equal(RS.SMTPRELAY_NeedSmtpPort, Answer(DialogResult.OK));
                SetText(relays, "txtPort", "2525");
                Check(relays, "chkLogin", true);
                SetText(relays, "txtUsername", "relay");
                Ui(() => Find<uctlPassword>(relays, "uctlPassword").txtPassword.Text = "pw");
                Click(relays, "cmdUpdate");
            }
            Click(relays, "cmdClose");
            Closed(relays);

            Click(pane, "cmdCheckSmtpCedentialsAvailability");
            var logins = Dialog<frmCheckSmtpLogins>();
            // Each address with whether its SMTP credentials are OK: anna True, bert False.
            Assert.Equal(new[] { "anna@example.test|True", "bert@example.test|False" }, Ui(() => Find<DataGridView>(logins, "dgridSmtpAddresses").Rows.Cast<DataGridViewRow>()
                .Select(r => (oclSmtpAddress)r.DataBoundItem).Select(a => a.P_strSmtpAddress + "|" + (a.P_SmtpCredStatus == oclSmtpAddress.SmtpCred.OK)).ToArray()));
            SelectRow(logins, "dgridSmtpAddresses", r => ((oclSmtpAddress)r.DataBoundItem).P_strSmtpAddress == "bert@example.test");
            Click(logins, "cmdTryConnection");
            // Trying the connection for bert, who has no credentials, gives
            // SMTPLOGINS_NotAvailable.
            Assert.Equal(RS.SMTPLOGINS_NotAvailable, Answer(DialogResult.OK));
            Click(logins, "cmdClose");
            Closed(logins);

            var tabs = Ui(() => Find<TabControl>(pane, "tabOutgoing"));
            Ui(() => tabs.SelectedTab = Find<TabPage>(pane, "tabPageMessages"));
            Click(pane, "cmdConfigureNamesRewrite");
            var names = Dialog<frmOutgoingRewriteRealNames>();
            Check(names, "chkEnable", true);        // makes the list file
            EditFile(Find<Control>(names, "uctlDragEditList"), "anna@example.test Anna Smith\r\ncarl@example.test Carl");
            Click(names, "cmdCheck");
            Assert.Contains("carl@example.test", Answer(DialogResult.OK));      // not a recipient
            EditFile(Find<Control>(names, "uctlDragEditList"), "anna@example.test Anna Smith\nbert@example.test Bert Jones");     // typed: LF line ends
            Click(names, "cmdCheck");
            // With only anna and bert, both recipients, the check reports every name as found.
            Assert.Equal(string.Format(RS.REWRITEREALNAMES_AllOK, RS.REWRITEREALNAMES_ListName), Answer(DialogResult.OK));
            Click(names, "cmdOK");
            Closed(names);

            Ui(() => tabs.SelectedTab = Find<TabPage>(pane, "tabPageQueue"));
            var types = new[] { oclTemplate.TemplateType.SentSuccessful, oclTemplate.TemplateType.SentSuccUnsucc };
            for (int i = 0; i < types.Length; i++)
            {
                // Index i of cmbTemplateToEdit is expected to select types[i]; Ui waits, so i is
                // read before the loop moves on.
                Ui(() => Find<ComboBox>(pane, "cmbTemplateToEdit").SelectedIndex = i);
                EditFile(Find<Control>(pane, "uctlEditTemplate"), "Done " + i + "\r\nSent to %SuccessfulRecipients%.");
            }

            oclPmgConfig saved = SaveAndClose();
            // Relays sorted by domain, both with port 2525 and the login saved as Single with the
            // user and password entered.
            Assert.Equal(new[] { "example.net|mx.example.net|2525|Single|relay|pw", "example.org|mx.example.org|2525|Single|relay|pw" },
                saved.POutgoing.P_SmtpRelays.PList.Select(r => string.Join("|", r.P_Domain, r.P_Server, r.P_Port, r.P_DoLogin, r.P_Login, r.P_Pwd)).OrderBy(x => x));
            Assert.True(saved.POutgoing.P_fRewriteRealNames);
            var smtpAddresses = new oclSmtpAddresses(saved.PRecipients, saved.POutgoing, false);      // reads the list file
            Assert.Equal(new[] { "anna@example.test|Anna Smith", "bert@example.test|Bert Jones" },
                smtpAddresses.PList.Select(a => a.P_strSmtpAddress + "|" + a.P_strRewriteRealName).OrderBy(x => x));
            // The first line of each template comes back as its subject prefix, in brackets with a
            // trailing space, while the file keeps the whole text with its CRLF.
            Assert.Equal(new[] { "[Done 0] |Done 0\r\nSent to %SuccessfulRecipients%.", "[Done 1] |Done 1\r\nSent to %SuccessfulRecipients%." }, types
                .Select(t => new oclTemplate(saved.PConfig, t)).Select(t => t.PSubjectPrefix + "|" + File.ReadAllText(t.PFileName(oclConfig.oeLangID.UseTemplate))));
        }
    }
}
