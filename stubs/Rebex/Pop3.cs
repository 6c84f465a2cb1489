// Stand-in for the Rebex library (members used by RenroLin only): POP3 client on MailKit's Pop3Client.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using MailKit;
using MailKit.Net.Pop3;
using MailKit.Security;

namespace Rebex.Net
{
    public enum Pop3State
    {
        Disconnected = 0,
        Connecting = 1,
        Ready = 2,
        Sending = 3,
        Reading = 4,
        Downloading = 5,
        Disposed = 6,
    }

    [Flags]
    public enum Pop3ListFields
    {
        Fast = 1,
        UniqueId = 2,
    }

    public enum Pop3Authentication
    {
        Auto = 0,
    }

    public enum Pop3ExceptionStatus
    {
        ConnectFailure = 2,
        ProtocolError = 7,
        ServerProtocolViolation = 11,
        Timeout = 14,
        AsyncError = 21,
    }

    public class Pop3Exception : Exception
    {
        internal Pop3Exception(Pop3ExceptionStatus enuStatus, string strMessage, Exception exInner)
            : base(strMessage, exInner)
        {
            Status = enuStatus;
        }

        public Pop3ExceptionStatus Status { get; private set; }
    }

    /// <summary>The connection was lost.</summary>
    public class NetworkSessionException : Exception
    {
        internal NetworkSessionException(string strMessage, Exception exInner)
            : base(strMessage, exInner)
        {
        }
    }

    /// <summary>
    /// Pop3 passes only the certificate verifier and the allowed TLS versions on; the three Ignore
    /// flags and SslAllowedSuites are only stored, while Rebex acts on each of them.
    /// </summary>
    public class Pop3Settings
    {
        public bool IgnoreInvalidEndings { get; set; }
        public bool IgnoreUnparsableHeaders { get; set; }
        public bool IgnoreUnparsableSignatures { get; set; }
        public ICertificateVerifier SslServerCertificateVerifier { get; set; }
        public TlsCipherSuite SslAllowedSuites { get; set; }
        public TlsVersion SslAllowedVersions { get; set; }
    }

    public class Pop3CommandSentEventArgs : EventArgs
    {
        internal Pop3CommandSentEventArgs(string strCommand) { Command = strCommand; }
        public string Command { get; private set; }
    }

    public class Pop3ResponseReadEventArgs : EventArgs
    {
        internal Pop3ResponseReadEventArgs(string strResponse) { Response = strResponse; }
        public string Response { get; private set; }
    }

    public class Pop3StateChangedEventArgs : EventArgs
    {
        internal Pop3StateChangedEventArgs(Pop3State enuOld, Pop3State enuNew) { OldState = enuOld; NewState = enuNew; }
        public Pop3State OldState { get; private set; }
        public Pop3State NewState { get; private set; }
    }

    public class Pop3TransferProgressEventArgs : EventArgs
    {
        internal Pop3TransferProgressEventArgs(long lngTotal, long lngSinceLast) { BytesTransferred = lngTotal; BytesSinceLastEvent = lngSinceLast; }
        public long BytesTransferred { get; private set; }
        public long BytesSinceLastEvent { get; private set; }
    }

    public class Pop3MessageInfo
    {
        internal Pop3MessageInfo(string strUniqueId, long lngLength) { UniqueId = strUniqueId; Length = lngLength; }
        /// <summary>Empty when the unique ids were not asked for.</summary>
        public string UniqueId { get; private set; }
        public long Length { get; private set; }
    }

    public class Pop3MessageCollection
    {
        private readonly List<Pop3MessageInfo> mlist;

        internal Pop3MessageCollection(List<Pop3MessageInfo> list) { mlist = list; }

        public int Count { get { return mlist.Count; } }

        /// <summary>0-based.</summary>
        public Pop3MessageInfo this[int index] { get { return mlist[index]; } }
    }

    public class ConnectionState
    {
        internal ConnectionState(bool fConnection) { Connection = fConnection; }
        public bool Connection { get; private set; }
    }

    /// <summary>POP3 client; message numbers are 1-based sequence numbers.</summary>
    public class Pop3 : IDisposable
    {
        private readonly Pop3Client moClient;
        private readonly CProtocolTap moTap;
        private readonly CTlsGlue moTls = new CTlsGlue();
        private Pop3State menuState = Pop3State.Disconnected;

        public Pop3()
        {
            moTap = new CProtocolTap(typeof(Pop3), false, () => LogWriter,
                c => CommandSent?.Invoke(this, new Pop3CommandSentEventArgs(c)),
                r => ResponseRead?.Invoke(this, new Pop3ResponseReadEventArgs(r)));
            moClient = new Pop3Client(moTap);
            Settings = new Pop3Settings();
        }

        public event EventHandler<Pop3CommandSentEventArgs> CommandSent;
        public event EventHandler<Pop3ResponseReadEventArgs> ResponseRead;
        public event EventHandler<Pop3StateChangedEventArgs> StateChanged;
        public event EventHandler<Pop3TransferProgressEventArgs> TransferProgress;

        /// <summary>
        /// Gives the version of the assembly that holds this stub, not a Rebex release number.
        /// </summary>
        public static Version Version { get { return typeof(Pop3).Assembly.GetName().Version; } }

        public Pop3Settings Settings { get; private set; }
        public ILogWriter LogWriter { get; set; }
        public Pop3State State { get { return menuState; } }
        public bool IsAuthenticated { get { return moClient.IsAuthenticated; } }
        public TlsSocket TlsSocket { get { return moClient.IsSecure ? moTls.Socket : null; } }

        /// <summary>Milliseconds.</summary>
        public int Timeout
        {
            get { return moClient.Timeout; }
            set { moClient.Timeout = value; }
        }

        public ConnectionState GetConnectionState()
        {
            return new ConnectionState(moClient.IsConnected);
        }

        internal void Connect(string strHost, int intPort, SslMode enuMode)
        {
            moTap.Reset();
            moTls.Arm(moClient, strHost, Settings.SslServerCertificateVerifier, Settings.SslAllowedVersions);
            Run(Pop3State.Connecting, () => { moClient.Connect(strHost, intPort, CTlsGlue.Map(enuMode)); return 0; });
        }

        internal void Login(string strUser, string strPassword, Pop3Authentication enuAuth)
        {
            // The authentication argument is ignored, and MailKit picks the mechanism from what
            // the server offers.
            Run(Pop3State.Sending, () => { moClient.Authenticate(strUser, strPassword); return 0; });
        }

        internal Pop3MessageCollection GetMessageList(Pop3ListFields enuFields)
        {
            return Run(Pop3State.Reading, () =>
            {
                IList<int> listSizes = moClient.GetMessageSizes();
                IList<string> listUids = null;
                // The Fast flag is never checked; sizes are always fetched with LIST, and UIDL is
                // added only when UniqueId is set.
                if ((enuFields & Pop3ListFields.UniqueId) != 0)
                {
                    try
                    {
                        listUids = moClient.GetMessageUids();
                    }
                    catch (Exception ex) when (ex is NotSupportedException || ex is Pop3CommandException)
                    {
                        throw new Pop3Exception(Pop3ExceptionStatus.ServerProtocolViolation, ex.Message, ex);
                    }
                }
                var list = new List<Pop3MessageInfo>();
                for (int i = 0; i < listSizes.Count; i++)
                    list.Add(new Pop3MessageInfo(listUids == null ? string.Empty : listUids[i], listSizes[i]));
                return new Pop3MessageCollection(list);
            });
        }

        /// <summary>Writes the raw header block (TOP n 0) at the stream's position.</summary>
        public long GetMessageHeaders(int sequenceNumber, Stream output)
        {
            return Run(Pop3State.Reading, () => Copy(moClient.GetStream(sequenceNumber - 1, true), output));
        }

        /// <summary>Writes the raw message at the stream's position.</summary>
        internal long GetMessage(int intSequenceNumber, Stream output)
        {
            var oProgress = new CProgressTap((t, d) => TransferProgress?.Invoke(this, new Pop3TransferProgressEventArgs(t, d)));
            return Run(Pop3State.Downloading, () => Copy(moClient.GetStream(intSequenceNumber - 1, false, default, oProgress), output));
        }

        public void Delete(int sequenceNumber)
        {
            Run(Pop3State.Sending, () => { moClient.DeleteMessage(sequenceNumber - 1); return 0; });
        }

        /// <summary>QUIT (commits the deletions); returns the server's last line.</summary>
        internal string Disconnect(bool fRollback)
        {
            return Run(Pop3State.Sending, () =>
            {
                if (fRollback)
                    moClient.Reset();
                moClient.Disconnect(true);
                return moTap.LastResponse;
            });
        }

        public void Dispose()
        {
            moClient.Dispose();
            SetState(Pop3State.Disposed);
        }

        private static long Copy(Stream input, Stream output)
        {
            using (input)
            {
                long lngStart = output.Position;
                input.CopyTo(output);
                return output.Position - lngStart;
            }
        }

        private T Run<T>(Pop3State enuDuring, Func<T> work)
        {
            SetState(enuDuring);
            try
            {
                T result = work();
                SetState(moClient.IsConnected ? Pop3State.Ready : Pop3State.Disconnected);
                return result;
            }
            catch (Exception ex)
            {
                SetState(moClient.IsConnected ? Pop3State.Ready : Pop3State.Disconnected);
                throw Map(ex);
            }
        }

        private void SetState(Pop3State enuNew)
        {
            Pop3State enuOld = menuState;
            if (enuOld == enuNew || enuOld == Pop3State.Disposed)
                return;
            menuState = enuNew;
            StateChanged?.Invoke(this, new Pop3StateChangedEventArgs(enuOld, enuNew));
        }

        /// <summary>The server's last -ERR text (what Rebex reports), else the given text.</summary>
        private string ServerText(string strDefault)
        {
            string strLast = moTap.LastResponse;
            return strLast != null && strLast.StartsWith("-ERR") ? strLast.Substring(4).Trim() : strDefault;
        }

        private Exception Map(Exception ex)
        {
            if (ex is Pop3Exception || ex is NetworkSessionException)
                return ex;
            if (ex is Pop3CommandException exCmd)
                return new Pop3Exception(Pop3ExceptionStatus.ProtocolError, string.IsNullOrEmpty(exCmd.StatusText) ? ex.Message : exCmd.StatusText, ex);
            if (ex is AuthenticationException)
                return new Pop3Exception(Pop3ExceptionStatus.ProtocolError, ServerText(ex.Message), ex);
            if (ex is Pop3ProtocolException)
                return new Pop3Exception(Pop3ExceptionStatus.ServerProtocolViolation, ex.Message, ex);
            if (ex is TimeoutException || ex is OperationCanceledException || (ex.InnerException as SocketException)?.SocketErrorCode == SocketError.TimedOut)
                return new Pop3Exception(Pop3ExceptionStatus.Timeout, ex.Message, ex);
            if (ex is SocketException)
                return new Pop3Exception(Pop3ExceptionStatus.ConnectFailure, ex.Message, ex);
            if (ex is IOException || ex is ServiceNotConnectedException)
                return new NetworkSessionException(ex.Message, ex);
            return ex;
        }
    }
}
