// Stand-in for the Rebex library (members used by RenroLin only): TLS and certificate types.
using System;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using MailKit;
using Rebex.Security.Certificates;

namespace Rebex.Net
{
    public enum SslMode
    {
        None = 0,
        Implicit = 1,
        Explicit = 2,
    }

    [Flags]
    public enum TlsCipherSuite
    {
        All = 0x7FFFFFFF,
    }

    [Flags]
    public enum TlsVersion
    {
        Any = 0x3F,
    }

    public enum TlsCertificateAcceptance
    {
        Accept = 0,
        Expired = 1,
        Revoked = 2,
        UnknownAuthority = 3,
        Bad = 4,
        Other = 5,
    }

    public interface ICertificateVerifier
    {
        TlsCertificateAcceptance Verify(TlsSocket socket, string commonName, CertificateChain certificateChain);
    }

    public class TlsParameters
    {
    }

    /// <summary>The negotiated TLS session of a connection.</summary>
    public class TlsSocket
    {
        private readonly MailService moService;

        internal TlsSocket(MailService oService, CertificateChain oChain)
        {
            moService = oService;
            ServerCertificate = oChain;
        }

        public CertificateChain ServerCertificate { get; private set; }

        public TlsCipher Cipher
        {
            get { return moService.IsSecure ? new TlsCipher(moService) : null; }
        }
    }

    public class TlsCipher
    {
        private readonly string mstrText;

        internal TlsCipher(MailService oService)
        {
            mstrText = string.Format("{0}, {1} ({2} bit), {3}, {4}", oService.SslProtocol, oService.SslCipherAlgorithm,
                oService.SslCipherStrength, oService.SslHashAlgorithm, oService.SslKeyExchangeAlgorithm);
        }

        public override string ToString()
        {
            return mstrText;
        }
    }
}

namespace Rebex.Security.Certificates
{
    public enum ValidationOptions
    {
        None = 0,
    }

    [Flags]
    public enum ValidationStatus
    {
        TimeNotValid = 0x1,
        Revoked = 0x2,
        UnknownCa = 0x4,
        RootNotTrusted = 0x8,
        IncompleteChain = 0x10,
        Malformed = 0x20,
        CnNotMatch = 0x40,
        UnknownError = 0x80,
    }

    public class ValidationResult
    {
        internal ValidationResult(ValidationStatus enuStatus, int intNativeErrorCode)
        {
            Status = enuStatus;
            NativeErrorCode = intNativeErrorCode;
        }

        public bool Valid
        {
            get { return Status == 0; }
        }

        public ValidationStatus Status { get; private set; }
        public int NativeErrorCode { get; private set; }
    }

    public class Certificate
    {
        private readonly X509Certificate2 moCert;

        internal Certificate(X509Certificate2 oCert)
        {
            moCert = oCert;
        }

        public string GetCommonName()
        {
            return moCert.GetNameInfo(X509NameType.SimpleName, false);
        }
    }

    /// <summary>The server's certificate chain with the result of the TLS layer's own check.</summary>
    public class CertificateChain
    {
        private readonly X509Certificate2 moLeaf;
        private readonly X509Chain moChain;
        private readonly SslPolicyErrors menuErrors;

        internal CertificateChain(X509Certificate oLeaf, X509Chain oChain, SslPolicyErrors enuErrors)
        {
            moLeaf = oLeaf == null ? null : new X509Certificate2(oLeaf);
            moChain = oChain;
            menuErrors = enuErrors;
        }

        public Certificate this[int index]
        {
            get
            {
                if (moChain != null && moChain.ChainElements.Count > index)
                    return new Certificate(moChain.ChainElements[index].Certificate);
                if (index == 0 && moLeaf != null)
                    return new Certificate(moLeaf);
                throw new ArgumentOutOfRangeException("index");
            }
        }

        public ValidationResult Validate(string serverName, ValidationOptions options)
        {
            // serverName and options are not read: the result is built only from the
            // SslPolicyErrors and chain that the TLS handshake reported, so the name checked is
            // the host the connection was opened to, whereas Rebex validates the chain against the
            // name passed in.
            ValidationStatus enuStatus = 0;
            int intNative = 0;
            if ((menuErrors & SslPolicyErrors.RemoteCertificateNameMismatch) != 0)
                enuStatus |= ValidationStatus.CnNotMatch;
            if ((menuErrors & SslPolicyErrors.RemoteCertificateNotAvailable) != 0)
                enuStatus |= ValidationStatus.UnknownError;
            if ((menuErrors & SslPolicyErrors.RemoteCertificateChainErrors) != 0 && moChain != null)
            {
                foreach (X509ChainStatus oStatus in moChain.ChainStatus)
                {
                    switch (oStatus.Status)
                    {
                        case X509ChainStatusFlags.NotTimeValid: enuStatus |= ValidationStatus.TimeNotValid; break;
                        case X509ChainStatusFlags.Revoked: enuStatus |= ValidationStatus.Revoked; break;
                        case X509ChainStatusFlags.UntrustedRoot: enuStatus |= ValidationStatus.RootNotTrusted; break;
                        case X509ChainStatusFlags.PartialChain: enuStatus |= ValidationStatus.IncompleteChain; break;
                        case X509ChainStatusFlags.NoError: break;
                        default:
                            enuStatus |= ValidationStatus.UnknownError;
                            intNative |= (int)oStatus.Status;
                            break;
                    }
                }
            }
            return new ValidationResult(enuStatus, intNative);
        }
    }
}
