using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using SocketServerLib.Message;
using SocketServerLib.SocketHandler;

namespace SocketServerLib.Client
{
    /// <summary>
    /// TCP client. Connect returns once connected and throws when the connection cannot be made (the
    /// remote control and the configuration tool report that error): ConnectionEvent follows on a
    /// worker thread once Send works, CloseConnectionEvent when the link is lost. After Close no
    /// event is raised; Close does not wait for the reader thread.
    /// </summary>
    public abstract class oclAbstractTcpSocketClient : IDisposable
    {
        public event SocketConnectionDelegate ConnectionEvent;
        public event SocketConnectionDelegate CloseConnectionEvent;
        public event ReceiveMessageDelegate ReceiveMessageEvent;

        private readonly object mlock = new object();
        private Socket mSocket;
        private oclAbstractTcpSocketClientHandler mHandler;
        private volatile bool mfClosed;

        public IPEndPoint PRemoteEndPoint { get; private set; }

        protected abstract oclAbstractTcpSocketClientHandler CreateHandler(Socket socket);

        public void Connect(IPEndPoint endPoint)
        {
            if (endPoint == null)
                throw new ArgumentNullException(nameof(endPoint));
            Socket socket;
            lock (mlock)
            {
                if (mSocket != null || mfClosed)
                    throw new InvalidOperationException("Connect can be called once per client.");
                PRemoteEndPoint = endPoint;
                socket = mSocket = new Socket(endPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            }
            socket.Connect(endPoint);
            ThreadPool.QueueUserWorkItem(ConnectDone, socket);
        }

        private void ConnectDone(object state)
        {
            Socket socket = (Socket)state;
            oclAbstractTcpSocketClientHandler handler;
            try
            {
                lock (mlock)
                {
                    if (mfClosed)
                    {
                        socket.Close();
                        return;
                    }
                    handler = CreateHandler(socket);
                    handler.mReceived = (h, m) => { if (!mfClosed) ReceiveMessageEvent?.Invoke(h, m); };
                    handler.mClosed = h => { if (!mfClosed) CloseConnectionEvent?.Invoke(h); };
                    mHandler = handler;
                }
            }
            catch (Exception)
            {
                socket.Close();
                if (!mfClosed)
                    CloseConnectionEvent?.Invoke(null);
                return;
            }
            ConnectionEvent?.Invoke(handler);
            handler.MStartReceive();
        }

        /// <summary>Queues the message; dropped silently when not connected or the link is down.</summary>
        public void Send(oclAbstractMessage message)
        {
            oclAbstractTcpSocketClientHandler handler = mHandler;
            if (handler != null)
                handler.SendAsync(message);
        }

        /// <summary>Messages already sent are still written, then the socket closes.</summary>
        public void Close()
        {
            oclAbstractTcpSocketClientHandler handler;
            lock (mlock)
            {
                mfClosed = true;
                handler = mHandler;
            }
            if (handler != null)
                handler.MCloseWhenSent();
            else if (mSocket != null)
                mSocket.Close();
        }

        public void Dispose()
        {
            Close();
        }
    }
}
