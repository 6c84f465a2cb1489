// Stand-in for the Rebex library (members used by RenroLin only): glue shared by Pop3 and Smtp
// (protocol logging, progress, TLS certificate checks).
using System;
using System.Collections.Generic;
using System.Net.Security;
using System.Security.Authentication;
using System.Text;
using MailKit;
using MailKit.Security;
using Rebex.Net;
using Rebex.Security.Certificates;

namespace Rebex
{
    /// <summary>
    /// MailKit protocol logger that hands raw data to the client's ILogWriter (area "Info") and
    /// raises one command/response event per protocol line (message data is not reported as lines);
    /// the client's secrets are masked before either.
    /// </summary>
    internal sealed class CProtocolTap : IProtocolLogger
    {
        private readonly Type mtypeOwner;
        private readonly bool mfSmtp;
        private readonly Func<ILogWriter> mGetWriter;
        private readonly Action<string> mOnCommand;
        private readonly Action<string> mOnResponse;
        private readonly StringBuilder msbClient = new StringBuilder();
        private readonly StringBuilder msbServer = new StringBuilder();
        private string mstrLastCommand = string.Empty;
        private bool mfInData;

        internal CProtocolTap(Type typeOwner, bool fSmtp, Func<ILogWriter> getWriter, Action<string> onCommand, Action<string> onResponse)
        {
            mtypeOwner = typeOwner;
            mfSmtp = fSmtp;
            mGetWriter = getWriter;
            mOnCommand = onCommand;
            mOnResponse = onResponse;
        }

        internal string FirstResponse { get; private set; }
        internal string LastResponse { get; private set; }

        internal void Reset()
        {
            FirstResponse = null;
            mfInData = false;
            msbClient.Clear();
            msbServer.Clear();
        }

        public IAuthenticationSecretDetector AuthenticationSecretDetector { get; set; }

        public void LogConnect(Uri uri)
        {
            Writer(w => w.Write(LogLevel.Verbose, mtypeOwner, 0, "Info", "Connecting to " + uri));
        }

        public void LogClient(byte[] buffer, int offset, int count)
        {
            buffer = Masked(buffer, offset, count);
            Writer(w => w.Write(LogLevel.Verbose, mtypeOwner, 0, "Info", "Sent", buffer, offset, count));
            foreach (string strLine in Lines(msbClient, buffer, offset, count))
            {
                if (mfSmtp && mfInData)
                {
                    mfInData = strLine != ".";
                    continue;
                }
                mstrLastCommand = strLine;
                mOnCommand(strLine);
            }
        }

        public void LogServer(byte[] buffer, int offset, int count)
        {
            Writer(w => w.Write(LogLevel.Verbose, mtypeOwner, 0, "Info", "Received", buffer, offset, count));
            foreach (string strLine in Lines(msbServer, buffer, offset, count))
            {
                if (!mfSmtp && mfInData)
                {
                    mfInData = strLine != ".";
                    continue;
                }
                if (FirstResponse == null)
                    FirstResponse = strLine;
                LastResponse = strLine;
                mOnResponse(strLine);
                // SMTP: the client's message data follows a 354 reply; POP3: a multi-line answer follows +OK.
                mfInData = mfSmtp ? strLine.StartsWith("354") : strLine.StartsWith("+OK") && IsMultiLinePop3(mstrLastCommand);
            }
        }

        public void Dispose()
        {
        }

        /// <summary>The client's data with each secret MailKit's detector marks (login, password) replaced by '*'.</summary>
        private byte[] Masked(byte[] buffer, int offset, int count)
        {
            IList<AuthenticationSecret> listSecrets = AuthenticationSecretDetector?.DetectSecrets(buffer, offset, count);
            if (listSecrets == null || listSecrets.Count == 0)
                return buffer;
            byte[] arrMasked = (byte[])buffer.Clone();
            foreach (AuthenticationSecret oSecret in listSecrets)
                for (int i = oSecret.StartIndex; i < oSecret.StartIndex + oSecret.Length; i++)
                    arrMasked[i] = (byte)'*';
            return arrMasked;
        }

        private static bool IsMultiLinePop3(string strCommand)
        {
            string[] arrParts = strCommand.Split(' ');
            switch (arrParts[0].ToUpperInvariant())
            {
                case "CAPA": case "RETR": case "TOP": return true;
                case "LIST": case "UIDL": return arrParts.Length == 1;
                default: return false;
            }
        }

        private static string[] Lines(StringBuilder sbPending, byte[] buffer, int offset, int count)
        {
            sbPending.Append(Encoding.GetEncoding(28591).GetString(buffer, offset, count));
            string strAll = sbPending.ToString();
            int intEnd = strAll.LastIndexOf('\n');
            if (intEnd < 0)
                return new string[0];
            sbPending.Remove(0, intEnd + 1);
            return strAll.Substring(0, intEnd).Replace("\r", string.Empty).Split('\n');
        }

        private void Writer(Action<ILogWriter> write)
        {
            ILogWriter oWriter = mGetWriter();
            if (oWriter == null)
                return;
            try
            {
                write(oWriter);
            }
            catch (Exception)
            {
                // a trace that fails to write must not break the session
            }
        }
    }

    /// <summary>MailKit progress that raises cumulative bytes and bytes since the last report.</summary>
    internal sealed class CProgressTap : ITransferProgress
    {
        private readonly Action<long, long> mRaise;
        private long mlngLast;

        internal CProgressTap(Action<long, long> raise)
        {
            mRaise = raise;
        }

        public void Report(long bytesTransferred, long totalSize)
        {
            Report(bytesTransferred);
        }

        public void Report(long bytesTransferred)
        {
            mRaise(bytesTransferred, bytesTransferred - mlngLast);
            mlngLast = bytesTransferred;
        }
    }

    /// <summary>TLS settings and certificate check of one MailKit service.</summary>
    internal sealed class CTlsGlue
    {
        internal TlsSocket Socket;

        internal static SecureSocketOptions Map(SslMode mode)
        {
            return mode == SslMode.Implicit ? SecureSocketOptions.SslOnConnect
                : mode == SslMode.Explicit ? SecureSocketOptions.StartTls : SecureSocketOptions.None;
        }

        /// <summary>Without a verifier the certificate must be valid; with one, its answer decides.</summary>
        internal void Arm(MailService oService, string strHost, ICertificateVerifier oVerifier, TlsVersion enuVersions)
        {
            Socket = null;
            if ((enuVersions & TlsVersion.Any) == TlsVersion.Any)
                oService.SslProtocols = SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12;
            oService.ServerCertificateValidationCallback = (sender, certificate, chain, errors) =>
            {
                var oChain = new CertificateChain(certificate, chain, errors);
                Socket = new TlsSocket(oService, oChain);
                if (oVerifier == null)
                    return errors == SslPolicyErrors.None;
                return oVerifier.Verify(Socket, strHost, oChain) == TlsCertificateAcceptance.Accept;
            };
        }
    }
}
