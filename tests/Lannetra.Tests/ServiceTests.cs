/*
 * Exercises the service host and its two harnesses. The first test writes PMailGat.ini beside the
 * program with outgoing mail enabled on a free port, then starts the host. It checks that the
 * licence record was written back and that nothing listens without a licence. It then connects a
 * remote-control client to port 31754 and waits for a STATUSBAR message, and checks that the port
 * closes after OnStop. The other tests drive a recording IWindowsService through the console
 * harness with scripted input, and through a subclass of the service harness, and compare the
 * exact order of the calls.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using AsyncClientServerLib.Client;
using AsyncClientServerLib.Message;
using Lannetra.Service;
using Lannetra.Service.Framework;
using Xunit;

namespace Lannetra.Tests
{
    public class ServiceTests
    {
        /// <summary>
        /// Binding to port 0 lets the operating system choose an unused loopback port, which is
        /// read back and released so the caller can bind to it; SmtpServerTests uses it too.
        /// </summary>
        internal static int FreePort()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        static bool Listening(int port)
        {
            try { using (new TcpClient("127.0.0.1", port)) return true; }
            catch (SocketException) { return false; }
        }

        [Fact]
        public void HostReadsConfigurationServesRemoteControlAndStops()
        {
            // The service reads PMailGat.ini beside the program (no ConfigPath in the registry).
            string strIni = Path.Combine(GenUtilC.oclUtilC.AppPath(), "PMailGat.ini");
            int portOut = FreePort();
            // The freshly chosen port makes the later Listening check mean "the host did not open
            // it" rather than "something else already holds it".
            File.WriteAllText(strIni, "[Outgoing mail]\r\nTake care of outgoing mail=1\r\nListen for outgoing mail on port=" + portOut + "\r\n");
            var host = new oclServiceHost();
            var received = new List<oclServiceMessage>();
            var statusBar = new ManualResetEventSlim();
            try
            {
                host.OnStart(new string[0]);
                // Reading the configuration writes the licence record of this machine.
                Assert.Contains("LocalMachine=", File.ReadAllText(strIni));
                // Outgoing mail needs the licence's outgoing option: without a licence nothing listens.
                Assert.False(Listening(portOut));

                var client = new oclServiceSocketClient();
                // Messages are added to the list under the same lock that the assertions take
                // below, and the event is set only for STATUSBAR, so the wait below can end before
                // other message types are checked.
                client.ReceiveMessageEvent += (h, m) =>
                {
                    var msg = (oclServiceMessage)m;
                    msg.MSetMsgProperties();
                    lock (received) received.Add(msg);
                    if (msg.PMsgType == oclServiceMessage.MsgType.STATUSBAR) statusBar.Set();
                };
                client.Connect(new IPEndPoint(IPAddress.Loopback, 31754));
                // The STATUS message must already be in the list by the time the first STATUSBAR
                // arrives, or the assertion below fails.
                Assert.True(statusBar.Wait(TimeSpan.FromSeconds(15)), "no countdown within a tick");
                lock (received)
                {
                    Assert.Contains(received, m => m.PMsgType == oclServiceMessage.MsgType.STATUS);
                    oclServiceMessage.ConnState state;
                    // The connection state comes back through PMsgText's out parameter, not its
                    // return value.
                    received.Find(m => m.PMsgType == oclServiceMessage.MsgType.STATUSBAR).PMsgText(out state);
                    Assert.Equal(oclServiceMessage.ConnState.Idle, state);
                }
                client.Close();
            }
            finally
            {
                // OnStop and the ini deletion run even after a failed assertion, so the next test
                // that reads configuration beside the program does not see this file.
                host.OnStop();
                File.Delete(strIni);
            }
            Assert.False(Listening(31754));
        }

        /// <summary>
        /// The attribute supplies the service name "Recorder" that
        /// ServiceHarnessHandsEachCallToTheHost reads back, plus the control capabilities.
        /// </summary>
        [oclWindowsService("Recorder", CanStop = true, CanPauseAndContinue = true, CanShutdown = true)]
        class CRecordingService : IWindowsService
        {
            /// <summary>
            /// Each callback appends its name, so a test can compare the whole call order at once.
            /// </summary>
            public readonly List<string> Calls = new List<string>();
            public void OnStart(string[] args) { Calls.Add("start"); }
            public void OnStop() { Calls.Add("stop"); }
            public void OnPause() { Calls.Add("pause"); }
            public void OnContinue() { Calls.Add("continue"); }
            public void OnShutdown() { Calls.Add("shutdown"); }
            public void OnCustomCommand(int command) { Calls.Add("custom" + command); }
            public void Dispose() { Calls.Add("dispose"); }
        }

        [Fact]
        public void ConsoleHarnessRunsTheCommandsItOffers()
        {
            var service = new CRecordingService();
            TextReader oldIn = Console.In;
            TextWriter oldOut = Console.Out;
            var output = new StringWriter();
            try
            {
                // Scripted input: "p" pauses, "C" continues, "1" and "2" become custom commands,
                // "hello" is rejected, and "Q" leads to stop followed by shutdown.
                Console.SetIn(new StringReader("p\nC\n1\n2\nhello\nQ\n"));
                Console.SetOut(output);
                oclConsoleHarness.Run(new string[0], service);
            }
            finally
            {
                Console.SetIn(oldIn);
                Console.SetOut(oldOut);
            }
            // Start comes first, before any input is read, and Dispose does not appear in this
            // sequence.
            Assert.Equal(new[] { "start", "pause", "continue", "custom1", "custom2", "stop", "shutdown" }, service.Calls);
            Assert.Contains("Did not understand", output.ToString());
        }

        /// <summary>
        /// The subclass exists only to reach the harness's service-control methods from a test.
        /// </summary>
        class CHarness : oclWindowsServiceHarness
        {
            public CHarness(IWindowsService service) : base(service) { }
            public void Run()
            {
                OnStart(new string[0]); OnPause(); OnContinue();
                // The expected list records this as custom1: 129 − 128 = 1.
                OnCustomCommand(129);   // the service control manager's 128 + n
                OnStop(); OnShutdown(); Dispose();
            }
        }

        [Fact]
        public void ServiceHarnessHandsEachCallToTheHost()
        {
            var service = new CRecordingService();
            var harness = new CHarness(service);
            Assert.Equal("Recorder", harness.ServiceName);
            harness.Run();
            // Unlike the console harness, this harness forwards Dispose to the service.
            Assert.Equal(new[] { "start", "pause", "continue", "custom1", "stop", "shutdown", "dispose" }, service.Calls);
        }
    }
}
