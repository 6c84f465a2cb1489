/*
 * Drives the remote control window (frmRemCtrl) against a real service socket server on a free
 * loopback port. Each test instance starts the server and runs the form on its own STA thread with
 * a message loop. It then waits until the session box reports the connection. Tests push messages
 * with Broadcast, read private controls by reflection through Field, and touch them only on the UI
 * thread through Ui. Until polls because delivery is asynchronous, and messages the form sends are
 * collected in mToServer.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using AsyncClientServerLib.Message;
using AsyncClientServerLib.Server;
using FastColoredTextBoxNS;
using PmgResources.Properties;
using Remote_Control;
using SocketServerLib.Server;
using Xunit;
using MsgType = AsyncClientServerLib.Message.oclServiceMessage.MsgType;

namespace Lannetra.Tests
{
    /// <summary>The remote control window against the service's socket server on a free loopback port.</summary>
    public class RemoteControlTests : IDisposable
    {
        private readonly oclPmgServiceSocketServer mServer = new oclPmgServiceSocketServer();
        /// <summary>
        /// Filled from the server's receive event on whatever thread raises it; tests take from it
        /// with a timeout.
        /// </summary>
        private readonly BlockingCollection<oclServiceMessage> mToServer = new BlockingCollection<oclServiceMessage>();
        private readonly Thread mUiThread;
        private frmRemCtrl mForm;

        public RemoteControlTests()
        {
            int intPort = ServiceTests.FreePort();
            mServer.ReceiveMessageEvent += (h, m) => mToServer.Add((oclServiceMessage)m);
            mServer.Init(new IPEndPoint(IPAddress.Loopback, intPort));
            mServer.StartUp();

            oclRemCtlParms parms = new oclRemCtlParms("127.0.0.1", false, false) { PPort = intPort, PShowPreferences = false };
            ManualResetEventSlim created = new ManualResetEventSlim();
            // The form runs on an STA thread with its own message loop; Application.Run returns
            // when Dispose closes the form.
            mUiThread = new Thread(() =>
            {
                mForm = new frmRemCtrl(parms);
                mForm.HandleCreated += (s, e) => created.Set();
                Application.Run(mForm);
            });
            mUiThread.SetApartmentState(ApartmentState.STA);
            mUiThread.Start();
            // Once the handle exists, Invoke and BeginInvoke on the form can be used.
            Assert.True(created.Wait(10000));
            // Every test starts from an established connection.
            Until(() => Shows("fctbSession", string.Format(Resources.CONNECT_Established, "127.0.0.1")));
        }

        public void Dispose()
        {
            // Ui needs a Func, hence the dummy true; the join is bounded at 10 seconds before the
            // server shuts down.
            Ui(() => { mForm.Close(); return true; });
            mUiThread.Join(10000);
            mServer.Shutdown();
            mServer.Dispose();
        }

        private T Ui<T>(Func<T> func)
        {
            // Invoke runs func on the UI thread, blocks until it returns and hands back its
            // result.
            return (T)mForm.Invoke(func);
        }

        private T Field<T>(string strName)
        {
            // Reads a private instance field of the form by name; for an unknown name GetField
            // returns null and the call throws.
            return (T)typeof(frmRemCtrl).GetField(strName, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(mForm);
        }

        private static void Until(Func<bool> cond)
        {
            // Up to 200 tries 50 ms apart, about 10 seconds; the check after the loop fails the
            // test if the condition still does not hold.
            for (int i = 0; i < 200 && !cond(); i++)
                Thread.Sleep(50);
            Assert.True(cond());
        }

        private bool Shows(string strBox, string strText)
        {
            // Escaped so the text matches literally, including characters such as the brackets in
            // "[10:00]".
            return Ui(() => Field<FastColoredTextBox>(strBox).Range.GetRanges(Regex.Escape(strText), RegexOptions.None).Any());
        }

        private string Text(string strLabel)
        {
            return Ui(() => Field<ToolStripItem>(strLabel).Text);
        }

        private bool Enabled(string strButton)
        {
            return Ui(() => Field<ToolStripItem>(strButton).Enabled);
        }

        private void Broadcast(oclServiceMessage msg)
        {
            // Sends to every client currently connected, which here is the form.
            foreach (oclClientInfo client in mServer.GetClientList())
                client.TcpSocketClientHandler.SendAsync(msg);
        }

        private static oclServiceMessage Log(MsgType type, int intTask, string strText, bool fAppend = false)
        {
            // Appends a line ending to the text; with fAppend the form joins the text to the
            // current line.
            return new oclServiceMessage(type, intTask, oclServiceMessage.MessageStyle.Normal, strText + Environment.NewLine, fAppend);
        }

        /// <summary>Clicks a toolbar button and answers the question box it opens.</summary>
        private void ClickAndAnswer(string strButton, DialogResult answer)
        {
            // BeginInvoke, because the click opens a modal box and Invoke would not return until
            // the box closed.
            mForm.BeginInvoke((Action)(() => Field<ToolStripButton>(strButton).PerformClick()));
            Form box = null;
            // The question box is the only open form other than the main window.
            Until(() => (box = Ui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != mForm))) != null);
            // Setting DialogResult on a modal form closes it with that answer.
            Ui(() => box.DialogResult = answer);
        }

        [Fact]
        public void ShowsLogLinesStatusAndCountdownFromTheService()
        {
            Broadcast(Log(MsgType.LogFileMessage, -1, "[10:00] Checking mailboxes"));
            // Joined to the previous line, as the check for "Checking mailboxes done" shows.
            Broadcast(Log(MsgType.LogFileMessage, -1, " done", true));
            // Task index 2 goes to the third inbound box and makes its tab visible.
            Broadcast(Log(MsgType.Normal, 2, "[10:00] Task three: 2 messages"));
            Broadcast(new oclServiceMessage("Idle." + Environment.NewLine));
            // A ConnState message fills the countdown label and sets the button states.
            Broadcast(new oclServiceMessage(oclServiceMessage.ConnState.Idle, "Next: 10:30"));

            Until(() => Text("statusstripCountDown") == "Next: 10:30");
            Assert.True(Shows("fctbSession", "[10:00] Checking mailboxes done"));
            Assert.True(Shows("fctbIn3", "Task three: 2 messages"));
            Assert.True(Ui(() => Field<TabControl>("tabLog").TabPages.Contains(Field<TabPage>("tabpageInbound3"))));
            Assert.Equal("Idle.", Text("statusstripMsg"));
            Assert.True(Enabled("toolcmdConnect"));
            Assert.False(Enabled("toolcmdDisconnect"));
        }

        [Fact]
        public void StartAndStopAskFirstThenSendTheRequests()
        {
            Broadcast(new oclServiceMessage(oclServiceMessage.ConnState.Idle, "Next: 10:30"));
            Until(() => Enabled("toolcmdConnect"));

            ClickAndAnswer("toolcmdConnect", DialogResult.No);
            // After "No" the box closes and nothing is sent, so the window is the only open form
            // again.
            Until(() => Ui(() => Application.OpenForms.Count) == 1);
            ClickAndAnswer("toolcmdConnect", DialogResult.Yes);
            oclServiceMessage msg;
            Assert.True(mToServer.TryTake(out msg, 10000));
            // Message properties are readable only after this call.
            msg.MSetMsgProperties();
            Assert.Equal(MsgType.RequestStart, msg.PMsgType);

            // Connecting enables Disconnect and disables Connect.
            Broadcast(new oclServiceMessage(oclServiceMessage.ConnState.Connecting, "Connection: 1"));
            Until(() => Enabled("toolcmdDisconnect") && !Enabled("toolcmdConnect"));
            ClickAndAnswer("toolcmdDisconnect", DialogResult.Yes);
            Assert.True(mToServer.TryTake(out msg, 10000));
            msg.MSetMsgProperties();
            Assert.Equal(MsgType.RequestStop, msg.PMsgType);
        }

        [Fact]
        public void SearchFindsAWordAndStepsToTheNextMatch()
        {
            Broadcast(Log(MsgType.LogFileMessage, -1, "[10:00] Mailbox one: 2 messages"));
            Broadcast(Log(MsgType.LogFileMessage, -1, "[10:01] idle"));
            Broadcast(Log(MsgType.LogFileMessage, -1, "[10:02] mailbox two: 0 messages"));
            Until(() => Shows("fctbSession", "mailbox two"));

            // Search text in capitals still finds "Mailbox", so the search ignores case.
            Ui(() => Field<ToolStripTextBox>("toolstriptxtSearch").Text = "MAILBOX");
            Ui(() => { Field<ToolStripButton>("toolcmdSearch").PerformClick(); return true; });
            FastColoredTextBox fctb = Ui(() => Field<FastColoredTextBox>("fctbSession"));
            int intFirst = Ui(() => fctb.Selection.Start.iLine);
            Assert.Equal("Mailbox", Ui(() => fctb.SelectedText));
            Assert.True(Enabled("toolcmdSearchNext"));

            Ui(() => { Field<ToolStripButton>("toolcmdSearchNext").PerformClick(); return true; });
            // The next match is two lines down, past the "idle" line.
            Assert.Equal(intFirst + 2, Ui(() => fctb.Selection.Start.iLine));
            Assert.Equal("mailbox", Ui(() => fctb.SelectedText));
        }

        [Fact]
        public void ShowsTheConnectionLostWhenTheServiceStops()
        {
            Broadcast(new oclServiceMessage(oclServiceMessage.ConnState.Idle, "Next: 10:30"));
            Until(() => Enabled("toolcmdConnect"));

            // Stopping the server cuts the form's link.
            mServer.Shutdown();
            Until(() => Shows("fctbSession", Resources.CONNECT_Lost));
            Assert.Equal(Resources.STATUS_NoLinkToService, Text("statusstripMsg"));
            // Without a link both buttons are disabled.
            Assert.False(Enabled("toolcmdConnect") || Enabled("toolcmdDisconnect"));
        }
    }
}
