/*
 * Opens a test SMTP connection to the configured internal mail server, sending no message, to
 * learn whether the server can be reached and what maximum message size the client reports. The
 * constructor copies the server settings and options from the configuration.
 * MCheckToInternalMailServer then builds a fresh client for each call, applies the SSL and trace
 * options, connects through oclRebexSync, reads the size and disconnects.
 */
using Lannetra.Config;
using TalneFen;

namespace Lannetra.Service
{
    internal class oclCheckSmtpConnection
    {
        private oclInternalMailServer moIntMailSrv;
        private oclOptions moOptions;

        public oclCheckSmtpConnection(Lannetra.Config.oclPmgConfig oPmgConfig)
        {
            moIntMailSrv = oPmgConfig.PInternalMailServer;
            moOptions = oPmgConfig.POptions;
        }

        public bool MCheckToInternalMailServer(out string strErrMsg, out int intMaxMsgSize)
        {
            // A new client and its oclRebexSync wrapper are made on every call, so no connection
            // state is kept between checks.
            RenroLin.oclVBSmtpClient SmtpClient = new RenroLin.oclVBSmtpClient();
            oclRebexSync objRebexSync = new oclRebexSync(SmtpClient);
            SmtpClient.PSslAllowAllSuites = moOptions.PAllowAllSslCipherSuites;
            SmtpClient.PSslAllowAllVersions = moOptions.PAllowAllSslVersions;

            string strTraceTag;
            string strTraceFilename;
            if (moOptions.PfInboundSmtpTrace &&
                !string.IsNullOrEmpty(moOptions.PstrInboundSmtpTraceFile))
            {
                // The configured trace file name is used as a format string with 1 as its
                // argument. Tracing appends to that file only when oclServiceHost.MCheckFileTrace
                // accepts the resulting name; otherwise tracing is turned off.
                strTraceFilename = string.Format(moOptions.PstrInboundSmtpTraceFile, 1);
                long lngNb;
                if (oclServiceHost.MCheckFileTrace(strTraceFilename, out lngNb))
                {
                    SmtpClient.PTraceOption = RenroLin.oclVBSmtpClient.TraceOption.TraceAppend;
                    SmtpClient.PTraceFile = strTraceFilename;
                }
                else
                {
                    SmtpClient.PTraceOption = RenroLin.oclVBSmtpClient.TraceOption.TraceNo;
                }
            }
            else
            {
                SmtpClient.PTraceOption = RenroLin.oclVBSmtpClient.TraceOption.TraceNo;
            }

            // Do not send data
            if (!objRebexSync.M_Connect(string.Empty,
                                        moIntMailSrv.P_strSendIncomingTo,       /* Internal mail server address */
                                        moIntMailSrv.P_intSendIncomingToPort,   /* Port */
                                        moIntMailSrv.P_enumUseSSL,              /* SSL type optionally */
                                        moIntMailSrv.P_strSmtpLogin,
                                        moIntMailSrv.P_strSmtpPwd,
                                        moIntMailSrv.P_enumSmtpAuth,
                                        60,                                     /* Timeout in seconds */
                                        out strTraceTag,
                                        out strErrMsg))
            {
                // On failure the size is reported as 0, and strErrMsg carries the text that
                // M_Connect returned.
                intMaxMsgSize = 0;
                return false;
            }
            else
            {
                // Read only after a successful connect. An error from the disconnect is ignored,
                // and the check still returns true.
                intMaxMsgSize = SmtpClient.PintMaxMessageSize;

                // Close connection
                string strRebexError;
                objRebexSync.M_Disconnect(out strRebexError);
                return true;
            }
        }
    }
}
