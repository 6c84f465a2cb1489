// Stand-in for the Rebex library (members used by RenroLin only): SMTP client on MailKit's SmtpClient.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using MailKit;
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;
using Rebex.Mail;
using KitSmtpResponse = MailKit.Net.Smtp.SmtpResponse;

namespace Rebex.Net
{
    public enum SmtpState
    {
        Disconnected = 0,
        Connecting = 1,
        Ready = 2,
        Sending = 3,
        Processing = 5,
        Disposed = 6,
    }

    /// <summary>Every flag lies inside 0x1F000F, the value callers use for "all".</summary>
    [Flags]
    public enum SmtpExtensions
    {
        Pipelining = 0x1,
        Size = 0x2,
        StartTls = 0x4,
        DeliverBy = 0x8,
        DeliveryStatusNotification = 0x10000,
        Chunking = 0x20000,
    }

    public enum SmtpAuthentication
    {
        Auto = 0,
        Plain = 1,
        DigestMD5 = 2,
        CramMD5 = 3,
        Login = 4,
        Ntlm = 7,
        GssApi = 9,
    }

    public enum SmtpExceptionStatus
    {
        ConnectFailure = 2,
        ProtocolError = 7,
        /// <summary>Also a session closed by Dispose.</summary>
        ConnectionClosed = 8,
        ServerProtocolViolation = 11,
        Timeout = 14,
        AsyncError = 21,
    }

    [Flags]
    public enum DeliveryStatusNotificationConditions
    {
        None = 0,
        Success = 1,
        Failure = 2,
        Delay = 4,
    }

    public enum DeliveryStatusNotificationOriginalMessageMethod
    {
        Default = 0,
        Full = 1,
        HeadersOnly = 2,
    }

    public class SmtpResponse
    {
        internal SmtpResponse(int intCode, string strDescription)
        {
            Code = intCode;
            Description = strDescription ?? string.Empty;
            string[] arrLines = Description.Replace("\r", string.Empty).Split('\n');
            Raw = string.Join("\r\n", arrLines.Select((s, i) => string.Format("{0}{1}{2}", intCode, i == arrLines.Length - 1 ? " " : "-", s)));
        }

        public int Code { get; private set; }
        public string Description { get; private set; }
        /// <summary>The whole reply, every line with its code, joined by CRLF.</summary>
        public string Raw { get; private set; }
    }

    public class SmtpException : Exception
    {
        internal SmtpException(SmtpExceptionStatus enuStatus, string strMessage, SmtpResponse oResponse, Exception exInner)
            : base(strMessage, exInner)
        {
            Status = enuStatus;
            Response = oResponse;
        }

        public SmtpExceptionStatus Status { get; private set; }
        /// <summary>Nothing unless the error was a server reply.</summary>
        public SmtpResponse Response { get; private set; }
    }

    public class SmtpSettings
    {
        public bool AllowNullSender { get; set; }
        public bool SendWithNoBuffer { get; set; }
        public bool SkipContentTransferEncodingCheck { get; set; }
        public ICertificateVerifier SslServerCertificateVerifier { get; set; }
        /// <summary>
        /// Not passed to CTlsGlue.Arm, unlike SslAllowedVersions, so here it limits no cipher
        /// suite, whereas in Rebex it sets which suites may be negotiated.
        /// </summary>
        public TlsCipherSuite SslAllowedSuites { get; set; }
        public TlsVersion SslAllowedVersions { get; set; }
    }

    public class SmtpCommandSentEventArgs : EventArgs
    {
        internal SmtpCommandSentEventArgs(string strCommand) { Command = strCommand; }
        public string Command { get; private set; }
    }

    public class SmtpResponseReadEventArgs : EventArgs
    {
        internal SmtpResponseReadEventArgs(string strResponse) { Response = strResponse; }
        public string Response { get; private set; }
    }

    public class SmtpTransferProgressEventArgs : EventArgs
    {
        internal SmtpTransferProgressEventArgs(long lngTotal, long lngSinceLast) { BytesTransferred = lngTotal; BytesSinceLastEvent = lngSinceLast; }
        public long BytesTransferred { get; private set; }
        public long BytesSinceLastEvent { get; private set; }
    }

    public class SmtpStateChangedEventArgs : EventArgs
    {
        internal SmtpStateChangedEventArgs(SmtpState enuOld, SmtpState enuNew) { OldState = enuOld; NewState = enuNew; }
        public SmtpState OldState { get; private set; }
        public SmtpState NewState { get; private set; }
    }

    public class SmtpRejectedRecipientEventArgs : EventArgs
    {
        internal SmtpRejectedRecipientEventArgs(string strRecipient, SmtpResponse oResponse) { Recipient = strRecipient; Response = oResponse; }
        /// <summary>Bare address, without angle brackets.</summary>
        public string Recipient { get; private set; }
        public SmtpResponse Response { get; private set; }
        /// <summary>True: skip this recipient and go on; False: abort the send.</summary>
        public bool Ignore { get; set; }
    }

    /// <summary>SMTP client. The message is relayed as it is, with the envelope given to Send.</summary>
    public class Smtp : IDisposable
    {
        private readonly CSmtpKit moClient;
        private readonly CProtocolTap moTap;
        private readonly CTlsGlue moTls = new CTlsGlue();
        private SmtpState menuState = SmtpState.Disconnected;
        private string mstrHost;
        private int mintPort;

        public Smtp()
        {
            moTap = new CProtocolTap(typeof(Smtp), true, () => LogWriter,
                c => CommandSent?.Invoke(this, new SmtpCommandSentEventArgs(c)),
                r => ResponseRead?.Invoke(this, new SmtpResponseReadEventArgs(r)));
            moClient = new CSmtpKit(this, moTap);
            Settings = new SmtpSettings();
            EnabledExtensions = (SmtpExtensions)0x1F000F;
        }

        public event EventHandler<SmtpCommandSentEventArgs> CommandSent;
        public event EventHandler<SmtpResponseReadEventArgs> ResponseRead;
        public event EventHandler<SmtpTransferProgressEventArgs> TransferProgress;
        public event EventHandler<SmtpStateChangedEventArgs> StateChanged;
        public event EventHandler<SmtpRejectedRecipientEventArgs> RejectedRecipient;

        /// <summary>
        /// Reads the version of the assembly this class is compiled into, so it reports this stub's
        /// own assembly version, whereas in Rebex it gives the version of the Rebex library.
        /// </summary>
        public static Version Version { get { return typeof(Smtp).Assembly.GetName().Version; } }

        public SmtpSettings Settings { get; set; }
        public ILogWriter LogWriter { get; set; }
        /// <summary>Client-side mask: extensions cleared here are not used even when the server offers them.</summary>
        public SmtpExtensions EnabledExtensions { get; set; }
        /// <summary>What the server's EHLO reply offered.</summary>
        public SmtpExtensions SupportedExtensions { get; private set; }
        public long MaxMailSize { get { return moClient.MaxSize; } }
        public DeliveryStatusNotificationOriginalMessageMethod DeliveryStatusNotificationOriginalMessageMethod { get; set; }
        public DeliveryStatusNotificationConditions DeliveryStatusNotificationConditions { get; set; }
        public SmtpState State { get { return menuState; } }
        public TlsSocket TlsSocket { get { return moClient.IsSecure ? moTls.Socket : null; } }

        /// <summary>The name sent in EHLO/HELO.</summary>
        public string ClientDomain
        {
            get { return moClient.LocalDomain; }
            set { moClient.LocalDomain = value; }
        }

        /// <summary>Milliseconds.</summary>
        public int Timeout
        {
            get { return moClient.Timeout; }
            set { moClient.Timeout = value; }
        }

        public void CheckConnectionState()
        {
            if (!moClient.IsConnected)
                throw new SmtpException(SmtpExceptionStatus.ConnectionClosed, "Not connected to the server.", null, null);
        }

        public void Connect(string serverName, int serverPort)
        {
            Connect(serverName, serverPort, SslMode.None);
        }

        /// <summary>Returns the server's greeting line.</summary>
        internal string Connect(string strServer, int intPort, SslMode enuMode)
        {
            mstrHost = strServer;
            mintPort = intPort;
            return Run(SmtpState.Connecting, () => Open(CTlsGlue.Map(enuMode)));
        }

        /// <summary>
        /// STARTTLS on the open session. MailKit cannot upgrade a session it opened plain, so the
        /// session is closed and opened again with STARTTLS on the same host and port.
        /// </summary>
        public void Secure()
        {
            Run(SmtpState.Connecting, () =>
            {
                // Unlike Rebex, whose Secure sends STARTTLS on the connection already open, this
                // sends QUIT, drops the connection and dials mstrHost and mintPort again: the
                // server sees a new session, StateChanged reports Connecting again, and the new
                // greeting that Open returns is discarded.
                moClient.Disconnect(true);
                return Open(SecureSocketOptions.StartTls);
            });
        }

        internal void Login(string strUser, string strPassword, SmtpAuthentication enuAuth)
        {
            var oCred = new NetworkCredential(strUser, strPassword);
            Run(SmtpState.Processing, () =>
            {
                switch (enuAuth)
                {
                    case SmtpAuthentication.Plain: moClient.Authenticate(new SaslMechanismPlain(oCred)); break;
                    case SmtpAuthentication.Login: moClient.Authenticate(new SaslMechanismLogin(oCred)); break;
                    case SmtpAuthentication.CramMD5: moClient.Authenticate(new SaslMechanismCramMd5(oCred)); break;
                    case SmtpAuthentication.DigestMD5: moClient.Authenticate(new SaslMechanismDigestMd5(oCred)); break;
                    case SmtpAuthentication.Ntlm: moClient.Authenticate(new SaslMechanismNtlm(oCred)); break;
                    // Auto, GssApi and any value not listed above end here, where MailKit chooses
                    // a mechanism from those the server offers, so GssApi does not force GSSAPI as
                    // it does in Rebex.
                    default: moClient.Authenticate(oCred); break;
                }
                return 0;
            });
        }

        /// <param name="from">"&lt;addr&gt;", "addr", or "&lt;&gt;"/empty for the null sender</param>
        /// <param name="recipients">comma-separated "&lt;addr&gt;" items</param>
        public void Send(MailMessage mail, string from, string recipients)
        {
            var oSender = new MailboxAddress(string.Empty, Bare(from));
            List<MailboxAddress> listRcpts = (recipients ?? string.Empty).Split(',').Select(Bare)
                .Where(s => s.Length > 0).Select(s => new MailboxAddress(string.Empty, s)).ToList();
            var oProgress = new CProgressTap((t, d) => TransferProgress?.Invoke(this, new SmtpTransferProgressEventArgs(t, d)));
            Run(SmtpState.Sending, () =>
            {
                ApplyMask();
                moClient.DsnActive = (EnabledExtensions & SupportedExtensions & SmtpExtensions.DeliveryStatusNotification) != 0;
                moClient.EnvelopeId = mail.EnvelopeId;
                moClient.DeliveryStatusNotificationType = (DeliveryStatusNotificationType)(int)DeliveryStatusNotificationOriginalMessageMethod;
                try
                {
                    moClient.Send(FormatOptions.Default, mail.Kit, oSender, listRcpts, default, oProgress);
                }
                catch (CSmtpKit.NoRecipientAccepted)
                {
                    // every refused recipient was ignored: nothing to send
                    moClient.Rset();
                }
                return 0;
            });
        }

        /// <summary>QUIT; returns the server's reply.</summary>
        public string Disconnect()
        {
            return Run(SmtpState.Processing, () =>
            {
                moClient.Disconnect(true);
                return moTap.LastResponse;
            });
        }

        public void Dispose()
        {
            moClient.Dispose();
            SetState(SmtpState.Disposed);
        }

        private string Open(SecureSocketOptions enuOptions)
        {
            moTap.Reset();
            moTls.Arm(moClient, mstrHost, Settings.SslServerCertificateVerifier, Settings.SslAllowedVersions);
            moClient.Connect(mstrHost, mintPort, enuOptions);
            SupportedExtensions = FromKit(moClient.Capabilities);
            ApplyMask();
            return moTap.FirstResponse;
        }

        private static readonly KeyValuePair<SmtpExtensions, SmtpCapabilities>[] marrKitNames =
        {
            new KeyValuePair<SmtpExtensions, SmtpCapabilities>(SmtpExtensions.Pipelining, SmtpCapabilities.Pipelining),
            new KeyValuePair<SmtpExtensions, SmtpCapabilities>(SmtpExtensions.Size, SmtpCapabilities.Size),
            new KeyValuePair<SmtpExtensions, SmtpCapabilities>(SmtpExtensions.StartTls, SmtpCapabilities.StartTLS),
            new KeyValuePair<SmtpExtensions, SmtpCapabilities>(SmtpExtensions.DeliveryStatusNotification, SmtpCapabilities.Dsn),
            new KeyValuePair<SmtpExtensions, SmtpCapabilities>(SmtpExtensions.Chunking, SmtpCapabilities.Chunking),
        };

        private static SmtpExtensions FromKit(SmtpCapabilities enuKit)
        {
            return marrKitNames.Where(p => (enuKit & p.Value) != 0).Aggregate((SmtpExtensions)0, (a, p) => a | p.Key);
        }

        /// <summary>MailKit allows switching capabilities off only.</summary>
        private void ApplyMask()
        {
            foreach (var p in marrKitNames)
                if ((EnabledExtensions & p.Key) == 0 && (moClient.Capabilities & p.Value) != 0)
                    moClient.Capabilities &= ~p.Value;
        }

        private static string Bare(string strAddr)
        {
            return (strAddr ?? string.Empty).Trim().Trim('<', '>').Trim();
        }

        private T Run<T>(SmtpState enuDuring, Func<T> work)
        {
            SetState(enuDuring);
            try
            {
                T result = work();
                SetState(moClient.IsConnected ? SmtpState.Ready : SmtpState.Disconnected);
                return result;
            }
            catch (Exception ex)
            {
                SetState(moClient.IsConnected ? SmtpState.Ready : SmtpState.Disconnected);
                throw Map(ex, enuDuring == SmtpState.Connecting);
            }
        }

        private void SetState(SmtpState enuNew)
        {
            SmtpState enuOld = menuState;
            if (enuOld == enuNew || enuOld == SmtpState.Disposed)
                return;
            menuState = enuNew;
            StateChanged?.Invoke(this, new SmtpStateChangedEventArgs(enuOld, enuNew));
        }

        private Exception Map(Exception ex, bool fConnecting)
        {
            if (ex is SmtpException)
                return ex;
            if (ex is SmtpCommandException exCmd)
                return new SmtpException(SmtpExceptionStatus.ProtocolError, ex.Message, new SmtpResponse((int)exCmd.StatusCode, ex.Message), ex);
            if (ex is AuthenticationException)
                return new SmtpException(SmtpExceptionStatus.ProtocolError, moTap.LastResponse ?? ex.Message, null, ex);
            if (ex is SmtpProtocolException)
                return new SmtpException(SmtpExceptionStatus.ServerProtocolViolation, ex.Message, null, ex);
            if (ex is TimeoutException || ex is OperationCanceledException || (ex.InnerException as SocketException)?.SocketErrorCode == SocketError.TimedOut)
                return new SmtpException(SmtpExceptionStatus.Timeout, ex.Message, null, ex);
            if (fConnecting && ex is SocketException)
                return new SmtpException(SmtpExceptionStatus.ConnectFailure, ex.Message, null, ex);
            if (ex is IOException || ex is ObjectDisposedException || ex is ServiceNotConnectedException || ex is SocketException)
                return new SmtpException(SmtpExceptionStatus.ConnectionClosed, ex.Message, null, ex);
            return ex;
        }

        internal void OnRejected(MailboxAddress oMailbox, KitSmtpResponse oResponse)
        {
            var e = new SmtpRejectedRecipientEventArgs(oMailbox.Address, new SmtpResponse((int)oResponse.StatusCode, oResponse.Response));
            RejectedRecipient?.Invoke(this, e);
            if (!e.Ignore)
                throw new SmtpException(SmtpExceptionStatus.ProtocolError, oResponse.Response, e.Response, null);
        }

        /// <summary>MailKit client with the hooks Rebex's behaviour needs.</summary>
        private sealed class CSmtpKit : SmtpClient
        {
            internal sealed class NoRecipientAccepted : Exception
            {
            }

            private readonly Smtp moOwner;

            internal CSmtpKit(Smtp oOwner, IProtocolLogger oLogger)
                : base(oLogger)
            {
                moOwner = oOwner;
            }

            internal bool DsnActive;

            internal void Rset()
            {
                SendCommand("RSET");
            }

            internal string EnvelopeId;

            protected override void OnRecipientNotAccepted(MimeMessage message, MailboxAddress mailbox, KitSmtpResponse response)
            {
                moOwner.OnRejected(mailbox, response);
            }

            protected override void OnNoRecipientsAccepted(MimeMessage message)
            {
                throw new NoRecipientAccepted();
            }

            /// <summary>Relay: the message goes out as it is, never re-encoded.</summary>
            protected override void Prepare(FormatOptions options, MimeMessage message, EncodingConstraint constraint, int maxLineLength)
            {
            }

            protected override DeliveryStatusNotification? GetDeliveryStatusNotifications(MimeMessage message, MailboxAddress mailbox)
            {
                var enuConditions = moOwner.DeliveryStatusNotificationConditions;
                if (!DsnActive || enuConditions == 0)
                    return null;
                return (DeliveryStatusNotification)(int)enuConditions;
            }

            protected override string GetEnvelopeId(MimeMessage message)
            {
                return DsnActive && !string.IsNullOrEmpty(EnvelopeId) ? EnvelopeId : null;
            }
        }
    }
}
