/*
 * Accepts SMTP TCP connections and serves each one on its own thread through an
 * oclSmtpClientConnection, re-raising that connection's events as server events tagged with the
 * client's slot index. MServerStart binds the listener, preferring an IPv6 dual-stack socket, and
 * starts an asynchronous accept loop. Each AcceptClient call re-arms the accept, registers the new
 * connection in the shared client list and starts HandleClientComm. HandleClientComm wires the
 * relay handlers, runs MServe, and removes the connection from the list when MServe returns. The
 * client list, slot indexes and capacity check are all read and changed under lock(this).
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;

using TalneFen;

namespace LannoLix
{
    public class oclSmtpServer
    {
        /// <summary>
        /// The relay sets fAccept to true before raising this event, so connections are accepted
        /// when nothing is subscribed.
        /// </summary>
        public delegate void SMTPConnectionRequestHandler(oclSmtpServer sender,
            int intClientIndex, EndPoint remoteEndpoint, out bool fAccept);

        public delegate void SMTPConnectionOpenHandler(oclSmtpServer sender,
            int intClientIndex, bool fEsmpt, string strSenderDomain);

        public delegate void SMTPConnectionClosedHandler(oclSmtpServer sender,
            int intClientIndex, bool fHasBeenRefused, string strRefusedAddr);

        public delegate void SMTPError(oclSmtpServer sender, int intClientIndex,
            string strContext, int intNumber, string strDescr, int intSCode, string strSource);

        public enum MsgRefusedReason {Undefined, Forbidden, TooBig, NoSmtpLogin};

        /// <summary>
        /// The relay fills the three out values with accept, Undefined and 0 when nothing is
        /// subscribed.
        /// </summary>
        public delegate void MailFromReceived(oclSmtpServer sender, int intClientIndex, string strOrig,
            int intSize, out bool fAccept, out oclSmtpServer.MsgRefusedReason enumReason, out int intMaxSize);

        /// <summary>
        /// The relay sets fSuccessfullyQueued to false first, so with no subscriber every message
        /// counts as not queued.
        /// </summary>
        public delegate void MessageReceived(oclSmtpServer sender, int intClientIndex, oclQedSmtpMsg oSmtpMsg,
            out bool fSuccessfullyQueued);

        public delegate void SMTPDialog(oclSmtpServer sender, int intClientIndex, bool fDataSent, string strData);

        public event SMTPConnectionRequestHandler ESMTPConnectionRequest;
        public event SMTPConnectionOpenHandler ESMTPConnectionOpen;
        public event SMTPConnectionClosedHandler ESMTPConnectionClosed;
        public event SMTPError ESMTPError;
        public event MailFromReceived EMailFromReceived;
        public event MessageReceived EMessageReceived;
        public event SMTPDialog ESMTPDialog;

        /// <summary>
        /// Holds the address actually bound, which can differ from the one passed in: Any becomes
        /// IPv6Any, and falls back to Any if IPv6 is unavailable.
        /// </summary>
        public IPAddress PListeningOnAddr { get; private set; }
        public int PListingOnPort { get; private set; }
        public string PTraceFile { get; set; }

        
        /// <summary>
        /// Slots run from 1 to MAXCLIENTS. With two clients connected, a third one gets index 3 and
        /// a false capacity flag.
        /// </summary>
        private const int MAXCLIENTS = 2;

        private System.Net.Sockets.TcpListener tcpListener;
        /// <summary>
        /// Shared by the accept callback thread, every client thread, MServerStop and SendData, so
        /// each access goes through lock(this).
        /// </summary>
        private List<oclSmtpClientConnection> mtcpClients;
        /// <summary>
        /// The same parameters object is handed to every connection that is created.
        /// </summary>
        private oclSmtpClientConnectionParams mSmtpClientParms;


        public oclSmtpServer(oclSmtpClientConnectionParams oSmtpClientParms)
        {
            mtcpClients = new List<oclSmtpClientConnection>();
            mSmtpClientParms = oSmtpClientParms;
        }

        public void MServerStart(IPAddress ipAddress, int intPort)
        {
            //if we would use IPAddress.Any, without ability to switch between IPv4 and IPv4
            //the OS would selects the first available address, which is most often IPv4;
            //Mono selects IPv6 first. Here we try IPv6 first, on OS that supports IPv6 dual-stack sockets
            //we'll get both IPv4 and IPv6 connections, on other OS we will get either IPv4 or IPv6
            if (ipAddress == System.Net.IPAddress.Any)
                ipAddress = IPAddress.IPv6Any;

            // Creating a listener on IPv6Any throws SocketException on hosts without IPv6. Only
            // that case is retried with IPv4 Any, and any other address rethrows.
            try
            {
                tcpListener = new System.Net.Sockets.TcpListener(ipAddress, intPort);
            }
            catch (SocketException)
            {
                if (ipAddress == System.Net.IPAddress.IPv6Any)
                {
                    //server doesn't support IPv6 - try with IPv4
                    ipAddress = IPAddress.Any;
                    tcpListener = new System.Net.Sockets.TcpListener(ipAddress, intPort);
                }
                else
                    throw;
            }

            // The IPv6Only option must be changed before Start, because Start binds the socket and
            // the option is fixed after binding.
            if (ipAddress == System.Net.IPAddress.IPv6Any)
            {
                //if we would use IPAddress.Any, without ability to switch between IPv4 and IPv4
                //the OS would selects the first available address, which is most often IPv4;
                //Mono selects IPv6 first. Here we try IPv6 first, on OS that supports it
                //we'll get both IPv4 and IPv6 connections, on other OS we will get either IPv4 or IPv6
                tcpListener.Server.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IPv6,
                    System.Net.Sockets.SocketOptionName.IPv6Only, false);
            }

            tcpListener.Start();
            // The accept loop is armed before the properties below are assigned, so a very early
            // callback can run while they still hold their old values.
            tcpListener.BeginAcceptTcpClient(new AsyncCallback(this.AcceptClient), null);

            PListeningOnAddr = ipAddress;
            PListingOnPort = intPort;
        }

        /// <summary>
        /// Runs on a thread-pool thread. After MServerStop the pending accept still completes; the
        /// early returns here leave the loop without re-arming it, which ends accepting.
        /// </summary>
        private void AcceptClient(IAsyncResult ar)
        {
            if (tcpListener.Server == null || !tcpListener.Server.IsBound) return;

            System.Net.Sockets.TcpClient tcpClient = null;

            try
            {
                tcpClient = tcpListener.EndAcceptTcpClient(ar); 

            }
            catch (SocketException)
            {
                return; 
            }
            catch (ObjectDisposedException)
            {
                return;
            }

            if (tcpClient == null) return;

            // The next accept is re-armed before the new client is set up, so another connection
            // can be accepted while this one is being registered.
            tcpListener.BeginAcceptTcpClient(new AsyncCallback(this.AcceptClient), null);


            //start a thread to handle current client
            Thread tClient = new Thread(new ParameterizedThreadStart(HandleClientComm));

            oclSmtpClientConnection oSmtpClient;

            // Index choice, capacity check and Add happen inside one lock, so two simultaneous
            // accepts cannot take the same slot. Example: with only client 1 listed, the index is
            // 2 and the flag is true, because 1 < 2.
            lock (this)
            {
                // The connection is created and tracked even when no capacity remains; only the
                // flag passed to it differs.
                oSmtpClient = new oclSmtpClientConnection(tcpClient, mGetClientIndex(),
                    mCanAccept(), mSmtpClientParms);
                mtcpClients.Add(oSmtpClient);
            }

            tClient.Start(oSmtpClient);
        }

        /// <summary>
        /// Every exception is swallowed, so calling this before MServerStart, when tcpListener is
        /// still null, does not throw.
        /// </summary>
        public void MServerStop(bool fDisconnectClients)
        {
            try
            {
                tcpListener.Stop();

                // Close all client
                if (fDisconnectClients)
                {
                    // The list is locked here, so a client thread that finishes during this
                    // loop cannot change the collection while it is being enumerated.
                    lock (this)
                    {
                        // Client threads that finish meanwhile wait on the same lock to remove
                        // themselves, so they block until this loop ends.
                        foreach (oclSmtpClientConnection oSmtpClient in mtcpClients)
                        {
                            if (oSmtpClient.P_tcpClient != null)
                            {
                                try
                                {
                                    oSmtpClient.P_tcpClient.Close();
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                }
            }
            catch (SocketException)
            {
            }
            catch (Exception) 
            {
            }

        }

        /// <summary>
        /// Sending data to connected clients; applies to all connected clients
        /// </summary>
        public void SendData(String strData)
        {
            if (mtcpClients == null)
                return;

            List<oclSmtpClientConnection> lstClients;
            lock (this)
            {
                // A copy of the list is taken under the lock, and the writes happen outside it, so
                // a slow socket does not block accepts or removals.
                lstClients = new List<oclSmtpClientConnection>(mtcpClients);
            }
            foreach (oclSmtpClientConnection oSmtpClient in lstClients)
            {
                if(oSmtpClient != null )
                {
                    try
                    {
                        // A CRLF is appended to each message. A failure on one client is ignored
                        // so the remaining clients still receive the data.
                        SendData(oSmtpClient.P_tcpClient, strData + "\r\n");
                    }
                    catch (Exception) { }
                }
            }
        }

        /// <summary>
        /// Runs on the dedicated client thread. The handlers are attached before MServe so the
        /// connection's first events are already relayed.
        /// </summary>
        private void HandleClientComm(object client)
        {
            oclSmtpClientConnection oSmtpClient = (oclSmtpClientConnection)client;

            oSmtpClient.ESMTPConnectionRequest +=
                new oclSmtpClientConnection.SMTPConnectionRequestHandler(smtpClient_ESMTPConnectionRequest);
            oSmtpClient.ESMTPConnectionOpen +=
                new oclSmtpClientConnection.SMTPConnectionOpenHandler(smtpClient_SMTPConnectionOpen);
            oSmtpClient.ESMTPConnectionClosed +=
                new oclSmtpClientConnection.SMTPConnectionClosedHandler(smtpClient_ESMTPConnectionClosed);
            oSmtpClient.ESMTPError +=
                new oclSmtpClientConnection.SMTPError(smtpClient_ESMTPError);

            oSmtpClient.EMailFromReceived +=
                new oclSmtpClientConnection.MailFromReceived(smtpClient_EMailFromReceived);
            oSmtpClient.EMessageReceived +=
                new oclSmtpClientConnection.MessageReceived(smtpClient_EMessageReceived);

            oSmtpClient.ESMTPDialog += new oclSmtpClientConnection.SMTPDialog(smtpClient_ESMTPDialog);

            oSmtpClient.MServe();

            //client done, remove it
            lock (this)
            {
                // Removing the entry frees its slot index for reuse by mGetClientIndex and lowers
                // the count that mCanAccept checks.
                mtcpClients.Remove(oSmtpClient);
            }
        }

        private void smtpClient_ESMTPConnectionRequest(oclSmtpClientConnection sender,
            EndPoint remoteIpAddress, out bool fAccept)
        {
            fAccept = true;
            if (ESMTPConnectionRequest != null)
                ESMTPConnectionRequest(this, sender.PintClientIndex, remoteIpAddress, out fAccept);
        }

        void smtpClient_ESMTPDialog(oclSmtpClientConnection sender, bool fDataSent, string strData)
        {
            if (ESMTPDialog != null)
                ESMTPDialog(this, sender.PintClientIndex, fDataSent, strData);
        }

        void smtpClient_EMessageReceived(oclSmtpClientConnection sender, oclQedSmtpMsg oSmtpMsg,
            out bool fSuccessfullyQueued)
        {
            fSuccessfullyQueued = false;
            if (EMessageReceived != null)
                EMessageReceived(this, sender.PintClientIndex, oSmtpMsg, out fSuccessfullyQueued);
        }

        void smtpClient_EMailFromReceived(oclSmtpClientConnection sender, string strOrig,
          int intSize, out bool fAccept, out MsgRefusedReason enumReason, out int intMaxSize)
        {
            // With no subscriber the message is accepted with no size limit reported.
            if (EMailFromReceived == null)
            {
                fAccept = true; enumReason = MsgRefusedReason.Undefined; intMaxSize = 0;
                return;
            }

            EMailFromReceived(this, sender.PintClientIndex, strOrig, intSize, out fAccept, out enumReason, out intMaxSize);

        }

        void smtpClient_ESMTPError(oclSmtpClientConnection sender, string strContext,
            int intNumber, string strDescr, int intSCode, string strSource)
        {
            if (ESMTPError != null)
                ESMTPError(this, sender.PintClientIndex, strContext, intNumber, strDescr, intSCode, strSource);
        }

        void smtpClient_ESMTPConnectionClosed(oclSmtpClientConnection sender, bool fHasBeenRefused,
            string strRefusedAddr)
        {
            if (ESMTPConnectionClosed != null)
                ESMTPConnectionClosed(this, sender.PintClientIndex, fHasBeenRefused, strRefusedAddr);
        }

        void smtpClient_SMTPConnectionOpen(oclSmtpClientConnection sender,
            bool fEsmpt, string strSenderDomain)
        {
            if (ESMTPConnectionOpen != null)
                ESMTPConnectionOpen(this, sender.PintClientIndex, fEsmpt, strSenderDomain);
        }

        private void SendData(System.Net.Sockets.TcpClient tcpClient, String strData)
        {
            // GetStream throws on a closed client, and the public SendData catches that for each
            // client separately.
            NetworkStream networkStream = tcpClient.GetStream();

            // ASCIIEncoding replaces each non-ASCII character with '?'.
            System.Text.ASCIIEncoding asciiEncoder = new System.Text.ASCIIEncoding();
            byte[] byteBuffer = asciiEncoder.GetBytes(strData);

            networkStream.Write(byteBuffer, 0, byteBuffer.Length);
            networkStream.Flush();
        }

        private bool mCanAccept()
        {
            // Counts every tracked connection, including ones accepted over capacity, so a slot
            // frees only when a client thread ends.
            return (mtcpClients.Count < MAXCLIENTS);
        }
        /// <summary>
        /// Returns the lowest slot from 1 to MAXCLIENTS that no listed client holds. Example: if
        /// only index 2 is listed, it returns 1; if 1 and 2 are both taken, it returns 3. It scans
        /// mtcpClients, so it is called inside lock(this).
        /// </summary>
        private int mGetClientIndex()
        {
            for (int i=1; i<=MAXCLIENTS; i++)
            {
                bool fFoundIt = false;
                foreach (oclSmtpClientConnection oClient in mtcpClients)
                {
                    if (oClient.PintClientIndex == i)
                    {
                        fFoundIt = true;
                        break;
                    }
                }
                if (!fFoundIt)
                    return i;
            }

            return MAXCLIENTS + 1;

        }
    }

    public delegate void DataReceivedHandler(Object sender, String strData);
}
