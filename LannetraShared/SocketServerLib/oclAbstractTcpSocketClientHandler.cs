using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using SocketServerLib.Message;
using SocketServerLib.TransferMode;

namespace SocketServerLib.SocketHandler
{
    public delegate void SocketConnectionDelegate(oclAbstractTcpSocketClientHandler handler);
    public delegate void ReceiveMessageDelegate(oclAbstractTcpSocketClientHandler handler, oclAbstractMessage message);

    /// <summary>
    /// One TCP connection. One reader thread raises the received messages in arrival order.
    /// Sends go to a FIFO queue written by one writer at a time, so SendAsync never blocks and
    /// frames never interleave. A failed write, a full queue, EOF or a bad frame close the
    /// connection, and the close is reported once.
    /// </summary>
    public abstract class oclAbstractTcpSocketClientHandler : IDisposable
    {
        private const int MAX_QUEUED_FRAMES = 5000;
        private const int SEND_TIMEOUT_MS = 30000;

        private readonly Socket mSocket;
        private readonly NetworkStream mStream;
        private readonly Queue<byte[]> mqueueSend = new Queue<byte[]>();
        private readonly object mlockSend = new object();
        private bool mfWriterRunning;
        private bool mfCloseWhenSent;
        private int mintClosed;

        // set by the owning server or client before MStartReceive
        internal ReceiveMessageDelegate mReceived;
        internal SocketConnectionDelegate mClosed;

        protected oclAbstractTcpSocketClientHandler(Socket socket)
        {
            mSocket = socket;
            mSocket.NoDelay = true;
            mSocket.SendTimeout = SEND_TIMEOUT_MS;
            mStream = new NetworkStream(socket, false);
            PRemoteEndPoint = socket.RemoteEndPoint as IPEndPoint;
        }

        public IPEndPoint PRemoteEndPoint { get; private set; }

        /// <summary>An empty message of the concrete type, filled by the reader from each frame.</summary>
        protected abstract oclAbstractMessage CreateMessage();

        public void SendAsync(oclAbstractMessage message)
        {
            byte[] frame = oclFrameTransfer.MFrame(message.MToBytes());
            lock (mlockSend)
            {
                if (mintClosed != 0 || mfCloseWhenSent)
                    return;
                if (mqueueSend.Count < MAX_QUEUED_FRAMES)
                {
                    mqueueSend.Enqueue(frame);
                    if (mfWriterRunning)
                        return;
                    mfWriterRunning = true;
                    ThreadPool.QueueUserWorkItem(WriteQueue);
                    return;
                }
            }
            MClose(true);   // the peer reads nothing: drop it
        }

        private void WriteQueue(object state)
        {
            try
            {
                while (true)
                {
                    byte[] frame;
                    lock (mlockSend)
                    {
                        if (mqueueSend.Count == 0)
                        {
                            mfWriterRunning = false;
                            if (!mfCloseWhenSent)
                                return;
                            break;
                        }
                        frame = mqueueSend.Dequeue();
                    }
                    mStream.Write(frame, 0, frame.Length);
                }
                MClose(false);
            }
            catch (Exception)
            {
                MClose(true);
            }
        }

        internal void MStartReceive()
        {
            Thread reader = new Thread(ReadLoop);
            reader.IsBackground = true;
            reader.Name = "Socket reader";
            reader.Start();
        }

        private void ReadLoop()
        {
            try
            {
                byte[] payload;
                while ((payload = oclFrameTransfer.MReadFrame(mStream)) != null)
                {
                    oclAbstractMessage message = CreateMessage();
                    message.MFromBytes(payload);
                    if (Volatile.Read(ref mintClosed) != 0)
                        return;
                    if (mReceived != null)
                        mReceived(this, message);
                }
            }
            catch (Exception)
            {
            }
            MClose(true);
        }

        /// <summary>Closes at once; fRaise reports the close (a lost link), an own close does not.</summary>
        internal void MClose(bool fRaise)
        {
            if (Interlocked.Exchange(ref mintClosed, 1) != 0)
                return;
            try
            {
                mSocket.Shutdown(SocketShutdown.Both);
            }
            catch (Exception)
            {
            }
            mSocket.Close();
            if (fRaise && mClosed != null)
                mClosed(this);
        }

        /// <summary>Closes once the frames already queued are written; nothing is reported.</summary>
        internal void MCloseWhenSent()
        {
            lock (mlockSend)
            {
                mfCloseWhenSent = true;
                if (mfWriterRunning)
                    return;
            }
            MClose(false);
        }

        public void Dispose()
        {
            MClose(false);
        }
    }
}
