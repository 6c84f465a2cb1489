/*
 * Accepts TCP clients on a background thread and gives each one a handler from CreateHandler,
 * wired to the server's events and kept in a locked list. Init must set the endpoint before
 * StartUp. Shutdown clears mListener, which ends the accept loop, then empties the list and lets
 * each client finish writing its queued frames. A client that loses its link removes itself from
 * the list before CloseConnectionEvent fires.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using SocketServerLib.SocketHandler;

namespace SocketServerLib.Server
{
    /// <summary>One connected client, as listed by GetClientList.</summary>
    public class oclClientInfo
    {
        internal oclClientInfo(oclAbstractTcpSocketClientHandler handler)
        {
            TcpSocketClientHandler = handler;
        }

        public oclAbstractTcpSocketClientHandler TcpSocketClientHandler { get; private set; }
    }

    /// <summary>
    /// TCP server: an accept thread, one handler per client in a locked list. A client whose link
    /// is lost is removed from the list and CloseConnectionEvent is raised once for it.
    /// Events are raised on worker threads.
    /// </summary>
    public abstract class oclAbstractTcpSocketServer : IDisposable
    {
        public event SocketConnectionDelegate ConnectionEvent;
        public event SocketConnectionDelegate CloseConnectionEvent;
        public event ReceiveMessageDelegate ReceiveMessageEvent;

        private readonly List<oclClientInfo> mlistClients = new List<oclClientInfo>();
        private IPEndPoint mEndPoint;
        private TcpListener mListener;

        protected abstract oclAbstractTcpSocketClientHandler CreateHandler(Socket socket);

        public void Init(IPEndPoint endPoint)
        {
            mEndPoint = endPoint;
        }

        /// <summary>Starts listening; throws (e.g. port in use) without starting.</summary>
        public void StartUp()
        {
            TcpListener listener = new TcpListener(mEndPoint);
            listener.Start();
            // Stored only after Start succeeds, so a failed start leaves mListener unchanged.
            mListener = listener;
            Thread acceptor = new Thread(() => AcceptLoop(listener));
            acceptor.IsBackground = true;
            acceptor.Name = "Socket accept";
            acceptor.Start();
        }

        private void AcceptLoop(TcpListener listener)
        {
            while (true)
            {
                Socket socket;
                try
                {
                    socket = listener.AcceptSocket();
                }
                catch (Exception)
                {
                    // When Shutdown has run, mListener no longer matches and the loop ends; any
                    // other accept failure is retried.
                    if (mListener != listener)
                        return;     // Shutdown
                    continue;
                }
                oclAbstractTcpSocketClientHandler handler = CreateHandler(socket);
                oclClientInfo info = new oclClientInfo(handler);
                handler.mReceived = (h, m) => ReceiveMessageEvent?.Invoke(h, m);
                // Runs at most once per handler, because the handler reports its close only once;
                // the list entry is removed before the event is raised.
                handler.mClosed = h =>
                {
                    lock (mlistClients)
                        mlistClients.Remove(info);
                    CloseConnectionEvent?.Invoke(h);
                };
                lock (mlistClients)
                    mlistClients.Add(info);
                // Shutdown may have taken its snapshot before this Add, so calling it again (with
                // the listener already null) closes this client; neither ConnectionEvent nor the
                // reader starts for it.
                if (mListener != listener)
                {
                    Shutdown();
                    return;
                }
                // Raised before the reader starts, so subscribers see the connection before any of
                // its messages.
                ConnectionEvent?.Invoke(handler);
                handler.MStartReceive();
            }
        }

        /// <summary>A snapshot, never null.</summary>
        public oclClientInfo[] GetClientList()
        {
            lock (mlistClients)
                return mlistClients.ToArray();
        }

        /// <summary>Stops listening and closes every client once its queued frames are written.</summary>
        public void Shutdown()
        {
            TcpListener listener = mListener;
            // Cleared before Stop so the accept loop, woken by the failing AcceptSocket, sees the
            // change and exits.
            mListener = null;
            if (listener != null)
                listener.Stop();
            oclClientInfo[] clients;
            lock (mlistClients)
            {
                clients = mlistClients.ToArray();
                // Snapshot and clear happen under the lock; the closes below run after it is
                // released.
                mlistClients.Clear();
            }
            foreach (oclClientInfo client in clients)
                client.TcpSocketClientHandler.MCloseWhenSent();
        }

        public void Dispose()
        {
            Shutdown();
        }
    }
}
