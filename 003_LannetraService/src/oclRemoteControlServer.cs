/*
 * Runs a TCP server on port 31754 on every local interface for remote-control clients. Start and
 * stop requests from a client are raised as CommandReceived, and text, countdown and status
 * messages are pushed to every connected client. The constructor creates, wires and starts the
 * server, and MStop shuts it down and drops it.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.ServiceProcess;
using SocketServerLib.Server;
using SocketServerLib.TransferMode;
using SocketServerLib.SocketHandler;
using SocketServerLib.Message;
using AsyncClientServerLib.Message;
using AsyncClientServerLib.Server;

namespace Lannetra.Service {
    public class oclRemoteControlServer {
        /// <summary>
        /// The endpoint argument is only the client's IP address as text, without the port.
        /// </summary>
        public delegate void EventCommandReceived(object sender, string remoteEndpoint, oclServiceMessage.MsgType messType);
        public event EventCommandReceived CommandReceived;

        private oclPmgServiceSocketServer moRemCtlServer;

        /// <summary>
        /// Binds and starts as soon as the object is built, on a fixed port.
        /// </summary>
        public oclRemoteControlServer() {
        // Create the Async TCP server
            moRemCtlServer = new oclPmgServiceSocketServer();

            // Add handlers for the server
            moRemCtlServer.ConnectionEvent += new SocketConnectionDelegate(server_ConnectionEvent);
            moRemCtlServer.ReceiveMessageEvent += new ReceiveMessageDelegate(server_ReceiveMessageEvent);
            moRemCtlServer.CloseConnectionEvent += new SocketConnectionDelegate(server_CloseConnectionEvent);

            // Initialize the server
            moRemCtlServer.Init(new IPEndPoint(IPAddress.Any, 31754));

            // Start the server thread
            moRemCtlServer.StartUp();
        }

        void server_ConnectionEvent(oclAbstractTcpSocketClientHandler handler) {
        }

        #region on remote command received
        /// <summary>
        /// Casts every incoming message to oclServiceMessage, so any other type throws here.
        /// MSetMsgProperties runs before PMsgType is read, and message types other than start and
        /// stop are ignored.
        /// </summary>
        void server_ReceiveMessageEvent(oclAbstractTcpSocketClientHandler handler, oclAbstractMessage message) {
            oclServiceMessage messClient = (oclServiceMessage)message;
            messClient.MSetMsgProperties();

            switch (messClient.PMsgType) {
                case oclServiceMessage.MsgType.RequestStart:
                    if (CommandReceived != null) {
                        CommandReceived(this, EndpointToString(handler.PRemoteEndPoint),
                                        oclServiceMessage.MsgType.RequestStart);
                    }
                    break;
                case oclServiceMessage.MsgType.RequestStop:
                    if (CommandReceived != null) {
                        CommandReceived(this, EndpointToString(handler.PRemoteEndPoint),
                                        oclServiceMessage.MsgType.RequestStop);
                    }
                    break;
            }
        }

        /// <summary>
        /// An IPEndPoint gives just its address (the port is dropped). Any other endpoint type
        /// gives a placeholder text.
        /// </summary>
        private string EndpointToString(EndPoint remoteEndpoint) {
            if (remoteEndpoint is IPEndPoint) {
                return (remoteEndpoint as  IPEndPoint).Address.ToString();
            } else {
                return "<unknow address type>";
            }
        }
        #endregion

        void server_CloseConnectionEvent(oclAbstractTcpSocketClientHandler handler) {
        }



        /// <summary>
        /// Adds a trailing newline if it is missing and, unless appending to the previous text,
        /// prefixes local time: "Done" at 14:05 becomes "[14:05] Done" plus a newline. Every
        /// exception, including one from a null text, is swallowed.
        /// </summary>
        public void MSendTextToAll(oclServiceMessage.MsgType messType, 
                                        int inboundIndex, oclServiceMessage.MessageStyle messStyle, string messText, 
                                        bool fAppendToPrev) {
            try {
                if (!messText.EndsWith(Environment.NewLine)) {
                    messText += Environment.NewLine;
                }

                if (!fAppendToPrev) {
                    messText = string.Format("[{0:HH:mm}] {1}", DateTime.Now, messText);
                }
                oclServiceMessage mess = new oclServiceMessage(messType, inboundIndex, messStyle, messText, fAppendToPrev);

                SendToAll(mess);
            } catch (Exception) {
            }
        }

        #region SendMessageToConsole
        /// <summary>
        /// Unlike the text and status senders, this method has no try block, so exceptions reach
        /// the caller.
        /// </summary>
        public void MSendCountDownToAll(oclServiceMessage.ConnState connState, string messText) {
            if (!messText.EndsWith(Environment.NewLine)) {
                messText += Environment.NewLine;
            }
            oclServiceMessage mess = new oclServiceMessage(connState, messText);

            SendToAll(mess);
        }

        public void MSendStatusToAll(string messText) {
            try {
                if (!messText.EndsWith(Environment.NewLine)) {
                    messText += Environment.NewLine;
                }
                oclServiceMessage mess = new oclServiceMessage(messText);

                SendToAll(mess);
            } catch (Exception) {
            }
        }

        // Sending Text message to all
        private void SendToAll(oclServiceMessage mess) {
            // send text to all connecting clients

            oclClientInfo[] listClients = moRemCtlServer.GetClientList();
            if (listClients.Length == 0) {
                return;
            }

            // Each send has its own try block, so a failing client does not stop delivery to the
            // rest.
            foreach (oclClientInfo oClient in listClients) {
                try {
                    oClient.TcpSocketClientHandler.SendAsync(mess);
                } catch (Exception) {
                }
            }
        }
        #endregion

        /// <summary>
        /// The null check turns repeated calls into no-ops.
        /// </summary>
        public void MStop() {
            if (moRemCtlServer != null) {
                moRemCtlServer.Shutdown();
                moRemCtlServer.Dispose();
                moRemCtlServer = null;
            }
        }
    }
}
