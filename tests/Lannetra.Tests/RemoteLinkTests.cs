/*
 * Tests the socket link between the service's server and its clients at the message level. It
 * covers how client requests and server broadcasts map to message types, the order of delivery,
 * and dropping a closed or misbehaving client. Each test instance starts the server on a free
 * loopback port. Semaphores count its connect and close events so tests can wait for them, and
 * messages it receives go into mToServer.
 */
using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using AsyncClientServerLib.Client;
using AsyncClientServerLib.Message;
using AsyncClientServerLib.Server;
using SocketServerLib.Server;
using Xunit;

namespace Lannetra.Tests
{
    public class RemoteLinkTests : IDisposable
    {
        private static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);
        private readonly oclPmgServiceSocketServer mServer = new oclPmgServiceSocketServer();
        private readonly IPEndPoint mEndPoint;
        private readonly BlockingCollection<oclServiceMessage> mToServer = new BlockingCollection<oclServiceMessage>();
        /// <summary>
        /// Released once per event; each Wait consumes one release, so every Wait matches one
        /// connect or close.
        /// </summary>
        private readonly SemaphoreSlim mServerConnects = new SemaphoreSlim(0);
        private readonly SemaphoreSlim mServerCloses = new SemaphoreSlim(0);

        public RemoteLinkTests()
        {
            mEndPoint = new IPEndPoint(IPAddress.Loopback, ServiceTests.FreePort());
            mServer.ConnectionEvent += h => mServerConnects.Release();
            mServer.CloseConnectionEvent += h => mServerCloses.Release();
            mServer.ReceiveMessageEvent += (h, m) => mToServer.Add((oclServiceMessage)m);
            mServer.Init(mEndPoint);
            mServer.StartUp();
        }

        public void Dispose()
        {
            mServer.Shutdown();
            mServer.Dispose();
        }

        /// <summary>
        /// Returns only after the server has seen the connection, so a following Broadcast reaches
        /// this client.
        /// </summary>
        private oclServiceSocketClient Connect(BlockingCollection<oclServiceMessage> received)
        {
            oclServiceSocketClient client = new oclServiceSocketClient();
            client.ReceiveMessageEvent += (h, m) => received.Add((oclServiceMessage)m);
            client.Connect(mEndPoint);
            Assert.True(mServerConnects.Wait(Wait));
            return client;
        }

        private static oclServiceMessage Next(BlockingCollection<oclServiceMessage> queue)
        {
            oclServiceMessage msg;
            Assert.True(queue.TryTake(out msg, Wait));
            // PMsgType and the other properties are filled by this call, so every received message
            // passes through it.
            msg.MSetMsgProperties();
            return msg;
        }

        private void Broadcast(oclServiceMessage msg)
        {
            foreach (oclClientInfo client in mServer.GetClientList())
                client.TcpSocketClientHandler.SendAsync(msg);
        }

        [Fact]
        public void StartAndStopRequestsArriveAsHostCommands()
        {
            oclServiceSocketClient client = new oclServiceSocketClient();
            // as the remote control and the configuration tool do: send from the connection event
            client.ConnectionEvent += h =>
            {
                client.Send(new oclServiceMessage(oclServiceMessage.MsgType.CONNECT_START));
                client.Send(new oclServiceMessage(oclServiceMessage.MsgType.CONNECT_STOP));
                client.Send(new oclServiceMessage(oclServiceMessage.MsgType.CONNECT_NOW));
            };
            client.Connect(mEndPoint);
            // CONNECT_START and CONNECT_NOW both arrive as RequestStart, CONNECT_STOP as
            // RequestStop, in the order sent.
            Assert.Equal(oclServiceMessage.MsgType.RequestStart, Next(mToServer).PMsgType);
            Assert.Equal(oclServiceMessage.MsgType.RequestStop, Next(mToServer).PMsgType);
            Assert.Equal(oclServiceMessage.MsgType.RequestStart, Next(mToServer).PMsgType);
            client.Close();
        }

        [Fact]
        public void BroadcastReachesClientsInOrderAndLostClientIsDropped()
        {
            BlockingCollection<oclServiceMessage> toA = new BlockingCollection<oclServiceMessage>();
            BlockingCollection<oclServiceMessage> toB = new BlockingCollection<oclServiceMessage>();
            oclServiceSocketClient a = Connect(toA);
            oclServiceSocketClient b = Connect(toB);
            int closesOfB = 0;
            // Counts close events raised on b's own side; it must stay 0 when b closes itself.
            b.CloseConnectionEvent += h => Interlocked.Increment(ref closesOfB);

            // A Normal message with task index 3 and Critical style arrives as LOGINBOUND with
            // style ERROR; the accented text checks that characters outside ASCII survive.
            Broadcast(new oclServiceMessage(oclServiceMessage.MsgType.Normal, 3,
                oclServiceMessage.MessageStyle.Critical, "Récupéré 2 messages" + Environment.NewLine, true));
            // A plain text message arrives as STATUS; a ConnState message arrives as STATUSBAR,
            // with Connecting reported as Connect.
            Broadcast(new oclServiceMessage("Idle." + Environment.NewLine));
            Broadcast(new oclServiceMessage(oclServiceMessage.ConnState.Connecting, "Next: 10:30"));

            bool fAppend;
            oclServiceMessage.ConnState state;
            // Each client gets all three messages in send order.
            foreach (BlockingCollection<oclServiceMessage> received in new[] { toA, toB })
            {
                oclServiceMessage log = Next(received);
                Assert.Equal(oclServiceMessage.MsgType.LOGINBOUND, log.PMsgType);
                Assert.Equal(3, log.PTaskIndex);
                Assert.Equal(oclServiceMessage.MessageStyle.ERROR, log.PMsgStyle);
                // The line ending sent with the text is not part of the returned text.
                Assert.Equal("Récupéré 2 messages", log.PMsgText(out fAppend));
                Assert.True(fAppend);
                oclServiceMessage status = Next(received);
                Assert.Equal(oclServiceMessage.MsgType.STATUS, status.PMsgType);
                Assert.Equal("Idle.", status.PMsgText(out fAppend));
                oclServiceMessage countDown = Next(received);
                Assert.Equal(oclServiceMessage.MsgType.STATUSBAR, countDown.PMsgType);
                Assert.Equal("Next: 10:30", countDown.PMsgText(out state));
                Assert.Equal(oclServiceMessage.ConnState.Connect, state);
            }

            b.Close();
            // The server sees exactly one close and drops b from its client list.
            Assert.True(mServerCloses.Wait(Wait));
            Assert.Single(mServer.GetClientList());
            Broadcast(new oclServiceMessage("after"));
            Assert.Equal("after", Next(toA).PMsgText(out fAppend));
            // No second close event follows for b.
            Assert.False(mServerCloses.Wait(200));
            Assert.Equal(0, closesOfB);
            // Nothing reached b after it closed.
            Assert.Empty(toB);
            a.Close();
        }

        [Fact]
        public void ClientSendingBadFrameIsDropped()
        {
            using (TcpClient raw = new TcpClient())
            {
                raw.Connect(mEndPoint);
                Assert.True(mServerConnects.Wait(Wait));
                // Four raw bytes instead of a framed message; the server closes the connection and
                // removes the client.
                raw.GetStream().Write(new byte[] { 0xFF, 0xFF, 0xFF, 0x7F }, 0, 4);
                Assert.True(mServerCloses.Wait(Wait));
                Assert.Empty(mServer.GetClientList());
            }
        }
    }
}
