/*
 * Runs the real service host end to end through OnStart against the test POP3 server and SMTP
 * sinks on loopback. mIntern plays the internal mail server, and a sink created in a test plays
 * the smart host for outgoing mail. StartHost writes the ini beside the program, starts the host
 * and connects a remote-link client whose messages fill mLog, which LogText filters by type. Tests
 * then trigger sessions with RunSession or feed the outgoing listener with SendSmtp, and poll the
 * sinks. Some tests set private host members by reflection, and Dispose stops everything and
 * deletes what the host wrote.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using AsyncClientServerLib.Client;
using AsyncClientServerLib.Message;
using Lannetra.Service;
using Xunit;

namespace Lannetra.Tests
{
    /// <summary>The service's jobs, from its own start (OnStart), against test servers on 127.0.0.1.</summary>
    public class ServiceJobsTests : IDisposable
    {
        /// <summary>
        /// The host reads its ini from this program folder and writes its logs and queues below it.
        /// </summary>
        internal readonly string mstrDir = GenUtilC.oclUtilC.AppPath();
        /// <summary>
        /// Its password matches the default account password in StartHost.
        /// </summary>
        internal readonly CPop3Server mPop3 = new CPop3Server("pw1");
        internal readonly CSmtpSink mIntern = new CSmtpSink();
        /// <summary>
        /// Filled on the remote client's receive thread, so it is read and written under its own
        /// lock.
        /// </summary>
        readonly List<oclServiceMessage> mLog = new List<oclServiceMessage>();
        internal oclServiceHost mHost;
        oclServiceSocketClient mRemote;

        internal static string Msg(string strTo, string strSubject, string strBody)
        {
            // A new Guid per call gives each message its own Message-ID; adding one returned
            // string twice therefore makes true duplicates.
            return "From: Sender <sender@outside.test>\r\nTo: " + strTo + "\r\nSubject: " + strSubject +
                   "\r\nMessage-ID: <" + Guid.NewGuid().ToString("N") + "@outside.test>\r\nDate: Mon, 14 Dec 2026 10:00:00 +0000\r\n\r\n" + strBody + "\r\n";
        }

        /// <summary>
        /// Starts the service on PMailGat.ini beside the program: one POP3 account for firm.test,
        /// anna (keeps her messages on the server) and bob, the internal mail server mIntern.
        /// </summary>
        internal void StartHost(string strAccountPassword = "pw1", string strExtraIni = "", string strOptions = "", string strAccountOptions = ",0,,0,0,1,<none>,<none>,,0,0", string strBobFlags = "0,0,0,0")
        {
            // strAccountOptions and strBobFlags are appended unchanged to the account line and to
            // bob's recipient line; the POP3 and internal SMTP ports come from the test servers.
            File.WriteAllText(Path.Combine(mstrDir, "PMailGat.ini"),
                "[Options]\r\nPOP3 Password not encrypted=1\r\nExchangeServer IP Name=127.0.0.1\r\nInternal mail server SMTP port override=" + mIntern.PPort + "\r\n" + strOptions +
                "[POP Accounts]\r\n1=127.0.0.1,u1," + strAccountPassword + ",0,@firm.test,1,0,0,<none>,1," + mPop3.PPort + strAccountOptions + "\r\n" +
                "[Recipients]\r\n1=anna@firm.test,127.0.0.1/u1,anna,1,0,0,1\r\n2=bob@firm.test,127.0.0.1/u1,bob," + strBobFlags + "\r\n" + strExtraIni);
            // The notification templates in the configuration folder, as the configuration tool sets them up.
            foreach (string strFile in Directory.GetFiles(Path.Combine(mstrDir, "Templates"), "*En.txt"))
                File.Copy(strFile, strFile.Substring(0, strFile.Length - 6) + ".txt", true);
            // "NoticeEn.txt" becomes "Notice.txt": the last six characters "En.txt" are cut and
            // ".txt" is added, and an existing copy is overwritten.
            mHost = new oclServiceHost();
            mHost.OnStart(new string[0]);
            mRemote = new oclServiceSocketClient();
            var connected = new ManualResetEventSlim();
            mRemote.ConnectionEvent += h => connected.Set();
            mRemote.ReceiveMessageEvent += (h, m) =>
            {
                var msg = (oclServiceMessage)m;
                // Filled before logging so that LogText can filter on PMsgType.
                msg.MSetMsgProperties();
                lock (mLog) mLog.Add(msg);
            };
            // Connects to the host's remote-link port and waits up to 5 seconds, so log lines from
            // the later session are caught.
            mRemote.Connect(new IPEndPoint(IPAddress.Loopback, 31754));
            Assert.True(connected.Wait(5000));
        }

        /// <summary>A download session now, as the console's "1"; returns when it has ended.</summary>
        void RunSession()
        {
            mHost.OnCustomCommand(1);
            // Waits up to MWaitFor's default of about 30 seconds; mPop3 only provides the polling.
            Assert.True(mPop3.MWaitFor(() => !mHost.PSessionInProgress), "session did not end");
        }

        internal string LogText(oclServiceMessage.MsgType type)
        {
            bool f;
            // The texts of one message type, one per line, in arrival order.
            lock (mLog) return string.Join("\n", mLog.Where(m => m.PMsgType == type).Select(m => m.PMsgText(out f)));
        }

        public void Dispose()
        {
            if (mRemote != null) mRemote.Close();
            if (mHost != null) mHost.OnStop();
            // File.Delete does nothing for a missing file, so every name can be tried.
            foreach (string strName in new[] { "PMailGat.ini", "LannetraMsgID.xml", "LannetraMsgID.old", "LannetraMsgID.new", "PmgRules.xml" })
                File.Delete(Path.Combine(mstrDir, strName));
            foreach (string strSub in new[] { "Log", "Outgoing", "Incoming" })
                if (Directory.Exists(Path.Combine(mstrDir, strSub))) Directory.Delete(Path.Combine(mstrDir, strSub), true);
            mPop3.Dispose();
            mIntern.Dispose();
        }

        [Fact]
        public void DownloadSessionDeliversEachMessageOnceToItsRecipient()
        {
            mPop3.MAdd(Msg("anna@firm.test", "first", "hello anna"));
            // The same message twice in the mailbox: bob, reached by his routing info and by his address, gets it once.
            string strTwice = Msg("Bob <bob@firm.test>", "second", "hello bob");
            mPop3.MAdd(strTwice);
            mPop3.MAdd(strTwice);
            // bob also gets the session log by mail.
            StartHost(strOptions: "Incoming message log=11111\r\nConnection log=1\r\nLogMsg to disk=1\r\n", strBobFlags: "0,1,0,0");
            RunSession();

            // Three mails: anna's message, bob's single copy, and the session log sent to bob.
            Assert.True(mIntern.MWaitFor(() => mIntern.MMsgs().Length == 3), "no session log mail");
            // Sorted by first recipient, then by sender, so anna's mail comes first and bob's two
            // mails follow; the test expects the session log at index 1.
            CSmtpMsg[] msgs = mIntern.MMsgs().OrderBy(m => m.Rcpts.FirstOrDefault()).ThenBy(m => m.From).ToArray();
            Assert.Contains("Routed to bob@firm.test", msgs[1].Data.ToString());
            // Keeps the two delivered messages and leaves out the log mail.
            msgs = new[] { msgs[0], msgs[2] };
            Assert.Equal(new[] { "anna@firm.test" }, msgs[0].Rcpts);
            Assert.Equal(new[] { "bob@firm.test" }, msgs[1].Rcpts);
            Assert.Equal("sender@outside.test", msgs[1].From);
            Assert.Contains("hello bob", msgs[1].Data.ToString());
            // Delivered mail carries the routing header.
            Assert.Contains("X-Pmg-Routed-To: anna@firm.test", msgs[0].Data.ToString());
            // anna keeps her messages on the server; the second session does not fetch it again.
            Assert.Equal(1, mPop3.PCount);
            RunSession();
            Assert.Equal(1, mPop3.PCount);
            // Still two delivered messages after the second session, so anna's kept message was
            // not fetched again.
            Assert.Equal(2, mIntern.MMsgs().Count(m => m.Data.ToString().Contains("hello")));
            // The session's log lines reach the remote control in the inbound task group.
            Assert.Contains("Routed to bob@firm.test", LogText(oclServiceMessage.MsgType.LOGINBOUND));
            // The incoming log, the connection log and the session log are written.
            string strLogDir = Path.Combine(mstrDir, "Log");
            // Exactly one incoming log file, and it names the second message's subject.
            Assert.Contains("second", File.ReadAllText(Directory.GetFiles(strLogDir, "Incoming*").Single()));
            Assert.Single(Directory.GetFiles(strLogDir, "Connect*"));
            Assert.Contains("Routed to bob@firm.test", string.Concat(Directory.GetFiles(strLogDir, "PmgLog*").Select(File.ReadAllText)));
        }

        /// <summary>
        /// Behind the licence check: the test gives the host's licence object the outgoing option
        /// and starts the outgoing queue as OpenHost does when the licence allows it.
        /// </summary>
        internal Lannetra.Config.oclPmgConfig AllowOutgoing()
        {
            var flags = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;
            // Reads the host's private configuration by field name.
            var cfg = (Lannetra.Config.oclPmgConfig)typeof(oclServiceHost).GetField("moPmgConfig", flags).GetValue(mHost);
            cfg.PLicensePmg.P_AllowOutgoing = true;
            cfg.POutgoing.P_fLic = true;
            // Starts the out-queue, then its dequeuing, in that order.
            typeof(oclServiceHost).GetMethod("StartOutQ", flags).Invoke(mHost, null);
            typeof(oclServiceHost).GetMethod("OutDeQStart", flags).Invoke(mHost, null);
            return cfg;
        }

        internal static void SendSmtp(int intPort, string strFrom, string[] arrTo, string strSubject)
        {
            using (var client = new System.Net.Sockets.TcpClient("127.0.0.1", intPort))
            {
                var reader = new StreamReader(client.GetStream());
                var writer = new StreamWriter(client.GetStream()) { AutoFlush = true, NewLine = "\r\n" };
                // Writes the line if given, then reads reply lines until one whose fourth
                // character is not '-', which is the last line of a multi-line reply such as the
                // EHLO answer.
                Func<string, string> cmd = strLine => { if (strLine != null) writer.WriteLine(strLine); string r; do r = reader.ReadLine(); while (r[3] == '-'); return r; };
                // With null it only reads the greeting.
                cmd(null);
                cmd("EHLO mailserver.firm.test");
                Assert.StartsWith("250", cmd("MAIL FROM:<" + strFrom + ">"));
                foreach (string strTo in arrTo) Assert.StartsWith("250", cmd("RCPT TO:<" + strTo + ">"));
                Assert.StartsWith("354", cmd("DATA"));
                // Headers, blank line and body go out in one WriteLine; the trailing "\r\n." plus
                // the CRLF that WriteLine adds form the end-of-data line.
                Assert.StartsWith("250", cmd("From: " + strFrom + "\r\nTo: " + string.Join(", ", arrTo) + "\r\nSubject: " + strSubject + "\r\n\r\nbody of " + strSubject + "\r\n."));
                cmd("QUIT");
            }
        }

        [Fact]
        public void OutgoingMailIsQueuedAndSentToTheSmartHost()
        {
            using (var smartHost = new CSmtpSink())
            {
                // Refusing one recipient makes the send partly fail, which should produce a
                // notice.
                smartHost.PRefused.Add("nobody@outside.test");
                StartHost(strExtraIni: OutgoingIni(smartHost.PPort));
                SendSmtp(AllowOutgoing().POutgoing.P_intListenOnPort, "anna@firm.test", new[] { "friend@outside.test", "nobody@outside.test" }, "to the world");
                string strQueue = Path.Combine(mstrDir, "Outgoing", "Pmg_OutQ.xml");
                // Waits up to 8 seconds for the queue file to hold the message.
                Assert.True(mIntern.MWaitFor(() => File.Exists(strQueue) && File.ReadAllText(strQueue).Contains("to the world"), 8), "not queued");
                Assert.True(smartHost.MWaitFor(() => smartHost.MMsgs().Length == 1, 40), "not sent: " + LogText(oclServiceMessage.MsgType.LOGOUT_SEND));
                CSmtpMsg sent = smartHost.MMsgs()[0];
                Assert.Equal("anna@firm.test", sent.From);
                // Only the accepted recipient reached the smart host.
                Assert.Equal(new[] { "friend@outside.test" }, sent.Rcpts);
                Assert.Contains("body of to the world", sent.Data.ToString());
                // The refused recipient is reported to the sender through the internal mail server,
                // and the message leaves the queue.
                Assert.True(mIntern.MWaitFor(() => mIntern.MMsgs().Length == 1, 40), "no notice: " + LogText(oclServiceMessage.MsgType.LOGOUT_QUEUE));
                CSmtpMsg notice = mIntern.MMsgs()[0];
                Assert.Equal(new[] { "anna@firm.test" }, notice.Rcpts);
                Assert.Contains("nobody@outside.test", notice.Data.ToString());
                // After sending and reporting, the message leaves the queue file.
                Assert.True(mIntern.MWaitFor(() => !File.ReadAllText(strQueue).Contains("to the world"), 30), "still queued: " + LogText(oclServiceMessage.MsgType.LOGOUT_QUEUE) + LogText(oclServiceMessage.MsgType.LOGINFO) + File.ReadAllText(strQueue));
            }
        }

        internal string OutgoingIni(int intSmartHostPort)
        {
            // A fresh listening port on every call, relaying for any client address, with the
            // smart host at the given port.
            return "[Outgoing mail]\r\nTake care of outgoing mail=1\r\nListen for outgoing mail on port=" + ServiceTests.FreePort() +
                "\r\nListen on IP address=127.0.0.1\r\nRelay from any IP address=1\r\nISP Mailserver IP Name=127.0.0.1\r\nISP Mailserver SocketNumber=" + intSmartHostPort + "\r\n";
        }

        [Fact]
        public void AdministratorDeletesAndFreezesQueuedMessages()
        {
            // No smart host listens: the messages stay in the queue.
            StartHost(strExtraIni: OutgoingIni(ServiceTests.FreePort()));
            Lannetra.Config.oclPmgConfig cfg = AllowOutgoing();
            SendSmtp(cfg.POutgoing.P_intListenOnPort, "anna@firm.test", new[] { "friend@outside.test" }, "delete me");
            SendSmtp(cfg.POutgoing.P_intListenOnPort, "bob@firm.test", new[] { "friend@outside.test" }, "freeze me");
            // The host's live queue list; its Count changes while the host works on it.
            var queue = cfg.PServiceData.POutgoingTemp.PQueuedSmtpMsgs.P_List;
            // Both messages are queued by the time SendSmtp returns.
            Assert.Equal(2, queue.Count);
            // What the configuration tool's out-queue window writes (PmgDelFromQ.xml).
            var toDo = new TalneFen.oclMsgsToDeleteFreeze(cfg.POutgoing);
            toDo.AddToList(new TalneFen.oclMsgToDelete { P_FileKey = queue.Single(m => m.P_MessageSubject.Trim() == "delete me").P_FileKey, P_Admin = "admin" });
            // Frozen until one day from now.
            toDo.AddToList(new TalneFen.oclMsgToFreeze(queue.Single(m => m.P_MessageSubject.Trim() == "freeze me").P_FileKey, DateTime.Now.AddDays(1)));
            string strErr;
            toDo.M_ToXML(out strErr);
            // A null strErr counts as no error.
            Assert.Equal(string.Empty, strErr ?? string.Empty);

            Assert.True(mIntern.MWaitFor(() => mIntern.MMsgs().Any(m => m.Rcpts.Contains("anna@firm.test")), 30), "no notice: " + LogText(oclServiceMessage.MsgType.LOGOUT_QUEUE));
            // The deleted message leaves and the frozen one stays, flagged P_IsFrozen.
            Assert.True(mIntern.MWaitFor(() => queue.Count == 1, 10), "not removed");
            Assert.True(queue[0].P_IsFrozen);
            Assert.Contains("delete me", mIntern.MMsgs().First(m => m.Rcpts.Contains("anna@firm.test")).Data.ToString());
        }

        [Fact]
        public void UnroutableAndTooBigMessagesAreHandledAsTheAccountSays()
        {
            using (var smartHost = new CSmtpSink())
            {
                mPop3.MAdd(Msg("stranger@firm.test", "lost", "who is it for"));
                // 3000 characters, over the 1 kB limit in the account options below.
                mPop3.MAdd(Msg("bob@firm.test", "huge", new string('x', 3000)));
                // Size limit 1 kB, unknown in domain: bounce and still deliver, too big: bounce.
                StartHost(strExtraIni: OutgoingIni(smartHost.PPort), strAccountOptions: ",0,,0,1,1,2,<none>,,0,1");
                AllowOutgoing();
                RunSession();

                CSmtpMsg[] msgs = mIntern.MMsgs().OrderBy(m => m.Rcpts.FirstOrDefault()).ToArray();
                // Exactly two internal deliveries: the marked unroutable message and the size
                // notice.
                Assert.Equal(2, msgs.Length);
                // The unroutable message goes to the recipient who takes unroutable mail, marked.
                Assert.Equal(new[] { "anna@firm.test" }, msgs[0].Rcpts);
                Assert.Contains("Subject: [Man.Distr] lost", msgs[0].Data.ToString());
                // The too-big message stays out; its recipient gets a notice instead.
                Assert.Equal(new[] { "bob@firm.test" }, msgs[1].Rcpts);
                // The notice names the subject "huge" but leaves out the body.
                Assert.DoesNotContain("xxxxxxxxxx", msgs[1].Data.ToString());
                Assert.Contains("huge", msgs[1].Data.ToString());
                // Both bounces go to the sender through the out-queue.
                Assert.True(smartHost.MWaitFor(() => smartHost.MMsgs().Length == 2, 40), "bounces not sent: " + LogText(oclServiceMessage.MsgType.LOGINBOUND));
                // Both bounces go to the original sender.
                Assert.All(smartHost.MMsgs(), m => Assert.Equal(new[] { "sender@outside.test" }, m.Rcpts));
            }
        }

        [Fact]
        public void SavedChangeIsReadAtTheNextTick()
        {
            StartHost();
            mPop3.MAdd(Msg("carl@firm.test", "for carl", "hello carl"));
            // What the configuration tool's save does: a new recipient, then the change tag.
            var ini = new GenUtilC.oclIniReader(Path.Combine(mstrDir, "PMailGat.ini"));
            ini.Write("Recipients", "3", "carl@firm.test,127.0.0.1/u1,carl,0,0,0,0");
            // The host picks up the change without a restart.
            new TalneFen.oclConfig(string.Empty, string.Empty, @"SOFTWARE\Belbedor\BELBEDOR MailGate", false).ParmsChanged();
            // The reload shows up as GEN_Config_Read with GEN_Config_Update filled in; the test
            // waits up to 15 seconds for it in LOGINFO.
            string strUpdated = string.Format(PmgResources.Properties.Resources.GEN_Config_Read, PmgResources.Properties.Resources.GEN_Config_Update);
            Assert.True(mIntern.MWaitFor(() => LogText(oclServiceMessage.MsgType.LOGINFO).Contains(strUpdated), 15), "no reload");
            RunSession();
            // carl's message goes only to carl, so the new recipient was read.
            Assert.Equal(new[] { "carl@firm.test" }, mIntern.MMsgs().Single().Rcpts);
        }

        [Fact]
        public void RemoteStartAndStopReachTheSession()
        {
            for (int i = 0; i < 4; i++) mPop3.MAdd(Msg("bob@firm.test", "msg " + i, "hello"));
            // Four messages at 1.5 seconds per RETR keep the session running at least 6 seconds,
            // long enough for the stop request to arrive mid-session.
            mPop3.PRetrDelayMs = 1500;
            StartHost();
            // Behind the licence check: the scheduler runs only with a valid licence key.
            var flags = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;
            ((oclScheduler)typeof(oclServiceHost).GetField("mScheduler", flags).GetValue(mHost)).PStopped = false;

            mRemote.Send(new oclServiceMessage(oclServiceMessage.MsgType.CONNECT_START));
            Assert.True(mIntern.MWaitFor(() => mIntern.MMsgs().Length >= 1, 20), "no session started");
            mRemote.Send(new oclServiceMessage(oclServiceMessage.MsgType.CONNECT_STOP));
            Assert.True(mIntern.MWaitFor(() => !mHost.PSessionInProgress, 20), "session not stopped");
            // Fewer than four delivered: the stop took effect before the mailbox was emptied.
            Assert.True(mIntern.MMsgs().Length < 4);
            // Only the text before the first placeholder of SESS_RequestStop is matched, because
            // the rest is filled in at run time.
            Assert.Contains(PmgResources.Properties.Resources.SESS_RequestStop.Split('{')[0], LogText(oclServiceMessage.MsgType.LOGINFO));
        }

        [Fact]
        public void ContentRuleInterceptsAndNotifies()
        {
            // Subject keyword "lotto": intercept, notice (with the headers) to anna, the message stays out.
            // A rule ahead of it that needs the whole message does not keep it from being checked on the headers.
            File.WriteAllText(Path.Combine(mstrDir, "PmgRules.xml"),
                "<Incoming_Msg_Rules_Root><Rule Name=\"Body\" Enabled=\"Y\" Function=\"0\" ErrFlag=\"N\"><KW_HTML>casino</KW_HTML>" +
                "<Forward_1>anna@firm.test,1</Forward_1><Forward_Recips>N,0</Forward_Recips></Rule><Rule Name=\"Lotto\" Enabled=\"Y\" Function=\"0\" ErrFlag=\"N\"><KW_MsgSubject>lotto</KW_MsgSubject>" +
                "<Forward_1>anna@firm.test,1</Forward_1><Forward_Recips>N,0</Forward_Recips></Rule></Incoming_Msg_Rules_Root>");
            mPop3.MAdd(Msg("bob@firm.test", "win the lotto", "send money"));
            mPop3.MAdd(Msg("bob@firm.test", "lunch", "at noon"));
            StartHost();
            RunSession();
            CSmtpMsg[] msgs = mIntern.MMsgs().OrderBy(m => m.Rcpts.FirstOrDefault()).ToArray();
            // Exactly two mails: the notice and the lunch message.
            Assert.Equal(2, msgs.Length);
            Assert.Equal(new[] { "anna@firm.test" }, msgs[0].Rcpts);
            Assert.Contains("win the lotto", msgs[0].Data.ToString());
            // The notice carries the headers but not the body.
            Assert.DoesNotContain("send money", msgs[0].Data.ToString());
            Assert.Equal(new[] { "bob@firm.test" }, msgs[1].Rcpts);
            Assert.Contains("at noon", msgs[1].Data.ToString());
        }

        [Fact]
        public void WrongPop3PasswordDeliversNothingAndLogsTheError()
        {
            mPop3.MAdd(Msg("anna@firm.test", "first", "hello anna"));
            // The POP3 server answers this password with "-ERR [AUTH] Invalid login".
            StartHost("wrong");
            RunSession();
            Assert.Empty(mIntern.MMsgs());
            // Nothing was deleted from the mailbox.
            Assert.Equal(1, mPop3.PCount);
            // The server's error text reaches the remote link as an inbound log line.
            Assert.Contains("Invalid login", LogText(oclServiceMessage.MsgType.LOGINBOUND));
        }
    }
}
