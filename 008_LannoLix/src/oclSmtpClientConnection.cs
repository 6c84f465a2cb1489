/*
 * Serves one accepted TCP client as an SMTP/ESMTP receiver. MServe asks the ESMTPConnectionRequest
 * handler whether to go on, sends the greeting, then reads chunks of up to 4096 bytes, decodes
 * them as ASCII and passes each to M_ReceiveData until the peer closes, a read fails or processing
 * throws. Received text builds up in mstrBuf, and GetDataFromBuffer calls AnalyzeData, a state
 * machine over State that answers each command through DoReply and M_SendData. After DATA, header
 * lines are handled one at a time; after the blank line the body is copied in whole chunks while a
 * five-character tail finds the end marker even when it is split across reads. When saving to disk
 * is on, the message goes to a queue file that is dot-unstuffed, trimmed, sized and handed to the
 * EMessageReceived handler, and a one-shot timer restarted on every receive and send closes the
 * socket after 300 idle seconds.
 */
namespace LannoLix
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using System.Net.Sockets;
    using System.IO;
    using System.Net;

    using GenUtilC;
    using System.Timers;
    using TalneFen;
    using Microsoft.VisualBasic;

    /// <summary>
    /// Each instance holds the state of a single session. MServe blocks on network reads until the
    /// session ends, while the timeout handler runs on a timer thread and can change menumState and
    /// close the socket at the same time.
    /// </summary>
    internal class oclSmtpClientConnection
    {
        const string KEY_Size = "KEY_Size";

        const string PRODUCT_NAME = "BELBEDOR MailGate";
        const string MSG_Greeting = "220 BELBEDOR MailGate ESMTP server ready\r\n";
        const string MSG_Closing = "221 BELBEDOR MailGate ESMTP server closing transmission channel\r\n";
        const string MSG_OK = "250 ";
        const string MSG_OK252 = "252 ";
        const string MSG_OkReply = MSG_OK + "OK\r\n";
        const string MSG_Ok252Reply = MSG_OK252 + "Cannot VRFY user, but will accept message\r\n";
        const string MSG_HeloReply = MSG_OK + "BELBEDOR.MailGate\r\n";
        const string MSG_SendData = "354 Start mail input; end with <CRLF>.<CRLF>\r\n";
        const string MSG_SyntaxError = "500 Syntax error, command unrecognized\r\n";
        const string MSG_NotImplemented = "502 Command not implemented\r\n";
        const string MSG_BadSequence = "503 Bad sequence of commands\r\n";
        const string MSG_TooBig = "552 message exceeds fixed maximum message size\r\n";
        const string MSG_TooBigWithParm = "552 message size {0} exceeds maximum size ({1}).\r\n";
        const string MSG_Refused552 = "552 Relaying denied.\r\n";
        const string MSG_Forbidden552 = "552 Outgoing mail not allowed.\r\n";
        const string MSG_RefusedNoSmtpLogin = "552 Outgoing mail not allowed. No login credentials available for {0}\r\n";
        const string MSG_Unavailable = "421 Service not available\r\n";
        const string MSG_InsuffStorage = "452 Requested action not taken: insufficient system storage\r\n";
        const string MSG_Abort = "451 Requested action aborted: error in processing\r\n";
        const string MSG_Refused = "421 Service unavailable. Connection closed. Relaying denied.\r\n";
        const string CMD_Helo = "Helo ";
        const string CMD_EHelo = "EHLO ";
        const string CMD_MailFrom = "MAIL FROM:";
        const string CMD_RcptTo = "RCPT TO:";
        const string CMD_Data = "DATA";
        const string CMD_EndData = ".";
        const string CMD_EndData_CrLf = "\r\n.\r\n";
        const string CMD_Rset = "RSET";
        const string CMD_Quit = "QUIT";
        const string CMD_Vrfy = "VRFY";

        const string ERR_SOURCE = "ESMTP Server";

        /// <summary>
        /// Multiplied by 1000 when assigned, because System.Timers.Timer.Interval is in
        /// milliseconds.
        /// </summary>
        const double TIMEOUT_CloseTask = 300.0; // seconds

        TcpClient mtcpClient;
        oclSmtpClientConnectionParams mParms;
        int mintClientIndex;

        /// <summary>
        /// The handler decides whether a MAIL FROM is accepted. On refusal, enumReason selects the
        /// 552 reply text, and intMaxSize is used only for the TooBig reason.
        /// </summary>
        public delegate void MailFromReceived(oclSmtpClientConnection sender, string strOrig, int intSize, out bool fAccept, out oclSmtpServer.MsgRefusedReason enumReason, out int intMaxSize);
        /// <summary>
        /// With saving to disk on, a false fSuccessfullyQueued makes the server answer 451 and
        /// delete the queue file.
        /// </summary>
        public delegate void MessageReceived(oclSmtpClientConnection sender, oclQedSmtpMsg oSmtpMsg, out bool fSuccessfullyQueued);
        /// <summary>
        /// fHasBeenRefused is passed as the negation of the flag the connection-request handler
        /// returned.
        /// </summary>
        public delegate void SMTPConnectionClosedHandler(oclSmtpClientConnection sender, bool fHasBeenRefused, string strRefusedAddr);
        public delegate void SMTPConnectionOpenHandler(oclSmtpClientConnection sender, bool fEsmpt, string strSenderDomain);
        /// <summary>
        /// MServe treats a true out value as permission to proceed: greeting and dialog. False
        /// sends a 421 refusal and closes.
        /// </summary>
        public delegate void SMTPConnectionRequestHandler(oclSmtpClientConnection sender, EndPoint ipAddress, out bool fAccept);
        /// <summary>
        /// fDataSent is true for replies going to the client and false for raw data received from
        /// it.
        /// </summary>
        public delegate void SMTPDialog(oclSmtpClientConnection sender, bool fDataSent, string strData);
        public delegate void SMTPError(oclSmtpClientConnection sender, string strContext, int intNumber, string strDescr, int intSCode, string strSource);

        /// <summary>
        /// The current state decides which commands AnalyzeData accepts. Disconnected makes
        /// M_SendData close the socket right after the next reply is written.
        /// </summary>
        enum State
        {
            Disconnected,
            Connected,
            ChannelOpen,
            MailFromOK,
            RcptToOK,
            DataTransfer
        }

        State menumState;
        /// <summary>
        /// Holds received text that has not yet been parsed. Appending and tokenizing happen under
        /// lock(this).
        /// </summary>
        string mstrBuf = string.Empty;
        public event SMTPConnectionRequestHandler ESMTPConnectionRequest;
        public event SMTPConnectionOpenHandler ESMTPConnectionOpen;
        public event SMTPConnectionClosedHandler ESMTPConnectionClosed;
        public event SMTPError ESMTPError;
        public event MailFromReceived EMailFromReceived;
        public event MessageReceived EMessageReceived;
        public event SMTPDialog ESMTPDialog;

        bool mfAccept;
        /// <summary>
        /// True after the blank line that ends the message headers. In this mode AnalyzeData no
        /// longer splits lines and instead consumes the whole buffer each pass.
        /// </summary>
        bool mfFast;
        bool mfEsmtp;
        /// <summary>
        /// The last five characters seen in fast mode, padded with spaces. This lets the
        /// "\r\n.\r\n" end marker be found even when it is split across two network reads.
        /// </summary>
        string mstrPrevChunkMem;
        string mstrSenderDomain;

        /// <summary>
        /// Only the first Subject and the first priority header of a message are recorded. Both
        /// flags are cleared when a MAIL FROM is accepted.
        /// </summary>
        bool mfHadSubject;
        bool mfHadPriority;
        /// <summary>
        /// Created at an accepted MAIL FROM only when saving to disk; while it is null, recipients
        /// are not recorded.
        /// </summary>
        oclQedSmtpMsg moCurrentMsg;
        /// <summary>
        /// True only for the first line after the 354 reply, so that a RSET sent there is taken as
        /// a reset rather than as message data.
        /// </summary>
        bool mfFirstLine;

        System.Timers.Timer mtimerTimeout;
        /// <summary>
        /// Set when the end marker arrived split across chunks and was written to the file with the
        /// body; MsgFileClose then cuts the trailing ".\r\n" off the file.
        /// </summary>
        bool mfEomToBeRemoved;
        /// <summary>
        /// Null whenever no queue file is open, which turns MsgSaveToFile and MsgFileClose into
        /// no-ops.
        /// </summary>
        TextWriter mtextwrQedMsg;
        /// <summary>
        /// Length of the Received header plus its CRLF. MsgFileClose deletes any file no longer
        /// than this, since such a file holds no message text.
        /// </summary>
        int mintInitialLength;

        /// <summary>
        /// Last three characters of the previous chunk passed to RemoveSmtpTransparency, padded
        /// with spaces, so dot-stuffing split across chunks can still be undone.
        /// </summary>
        string mstrPrevBuf3;


        /// <summary>
        /// Only stores the arguments. Nothing is read or sent until MServe runs.
        /// </summary>
        public oclSmtpClientConnection(TcpClient tcpClient, int intClientIndex, bool fAccept, oclSmtpClientConnectionParams oParms)
        {
            mtcpClient = tcpClient;
            mintClientIndex = intClientIndex;
            mParms = oParms;
            mfAccept = fAccept;
        }

        public int PintClientIndex
        {
            get { return mintClientIndex; }
        }

        public TcpClient P_tcpClient
        {
            get { return mtcpClient; }
        }

        /// <summary>
        /// Stop followed by Start restarts the full interval. The same call starts a timer that has
        /// not run yet, which is how the greeting reply arms it. The null check covers calls made
        /// after MServe's cleanup has released the timer.
        /// </summary>
        void TimerReset(System.Timers.Timer timer)
        {
            if (timer != null)
            {
                timer.Stop();
                timer.Start();
            }
        }


        /// <summary>
        /// Runs the whole session on the calling thread and returns only after the socket is
        /// closed. ESMTPConnectionClosed is raised on every path, including after exceptions.
        /// </summary>
        public void MServe()
        {
            bool fCloseConnection = false;
            string strIpAddress = string.Empty;
            try
            {
                // One-shot timer: AutoReset false means it fires once per restart, and every send
                // and receive restarts it.
                mtimerTimeout = new System.Timers.Timer();
                mtimerTimeout.AutoReset = false;
                mtimerTimeout.Interval = TIMEOUT_CloseTask * 1000;
                mtimerTimeout.Elapsed += new ElapsedEventHandler(timerTimeout_Elapsed);
                menumState = State.Connected;

                // Computed before anything else can fail, so the closed event always gets the
                // address string.
                strIpAddress = GetIpAddress(mtcpClient.Client.RemoteEndPoint);

                if (ESMTPConnectionRequest != null)
                {
                    // Despite the variable name, a true out value here means the session goes
                    // ahead with the greeting.
                    ESMTPConnectionRequest(this, mtcpClient.Client.RemoteEndPoint, out fCloseConnection);
                }

                NetworkStream networkStream = mtcpClient.GetStream();

                if (fCloseConnection)
                {
                    // Sending the greeting also starts the idle timer, through M_SendData.
                    DoReply(MSG_Greeting);

                    byte[] readBuffer = new byte[4096];
                    int numberOfBytesRead;
                    string strData;
                    do
                    {
                        numberOfBytesRead = 0;
                        try
                        {
                            if (networkStream.CanRead)
                            {
                                // Blocks until data arrives. A graceful close by the peer returns
                                // 0, and a socket closed by QUIT handling or by the timeout makes
                                // the call throw or return 0, both of which end the loop.
                                numberOfBytesRead = networkStream.Read(readBuffer, 0, 4096);
                            }
                            else
                            {
                                numberOfBytesRead = 0; // indicate close condition
                            }
                        }
                        catch (Exception exc)
                        {
                            if (ESMTPError != null)
                            {
                                ESMTPError(this, "MServe.SocketError", mintClientIndex, exc.Message, 0, "Exception");
                            }
                            break;
                        }
                        if (numberOfBytesRead == 0) break;

                        // ASCIIEncoding turns bytes above 127 into '?', so each received byte
                        // becomes exactly one character. The queue file size checks rely on this.
                        strData = new System.Text.ASCIIEncoding().GetString(readBuffer, 0, numberOfBytesRead);

                        if (mParms.P_fLogSmtpDialog && ESMTPDialog != null)
                        {
                            ESMTPDialog(this, false, strData);
                        }
                        if (!string.IsNullOrEmpty(mParms.P_strTraceFile))
                        {
                            WriteTrace(false, strData);
                        }

                    } while (M_ReceiveData(strData));
                }
                else
                {
                    // The refusal is written before the socket is closed in the cleanup below.
                    DoReply(MSG_Refused);
                }
            }
            catch (Exception exc)
            {
                if (ESMTPError != null)
                {
                    ESMTPError(this, "MServe", mintClientIndex, exc.Message, 0, "Exception");
                }
            }
            if (ESMTPConnectionClosed != null)
            {
                ESMTPConnectionClosed(this, !fCloseConnection, strIpAddress);
            }
            try
            {
                // Exceptions are swallowed here because the socket or the timer may already have
                // been closed by the timeout handler.
                mtcpClient.Close();
                mtimerTimeout.Stop();
                mtimerTimeout.Close();
                mtimerTimeout = null;
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Runs on a thread-pool thread after 300 seconds without traffic. Closing the client
        /// breaks the blocked Read in MServe, which then ends the session normally and raises
        /// ESMTPConnectionClosed.
        /// </summary>
        void timerTimeout_Elapsed(object sender, ElapsedEventArgs e)
        {
            menumState = State.Disconnected;
            try
            {
                mtcpClient.Close();

                if (ESMTPError != null)
                {
                    ESMTPError(this, "MServe", mintClientIndex, "socket closed after timeout", 0, "timeout");
                }
            }
            catch (Exception exc)
            {
                if (ESMTPError != null)
                {
                    ESMTPError(this, "MServe", mintClientIndex, "exception trying to close socket after timeout: " + exc.Message, 0, "exception");
                }
            }
        }

        string GetIpAddress(EndPoint endPoint)
        {
            string retVal;

            try
            {
                IPEndPoint ipep = endPoint as IPEndPoint;
                if (endPoint == null)
                {
                    retVal = endPoint.AddressFamily.ToString();
                }
                else
                {
                    string ipaddress = ipep.Address.ToString();
                    int firstDot = ipaddress.IndexOf('.');
                    if (firstDot > 0)
                    {
                        int lastColon = ipaddress.LastIndexOf(':');
                        if (lastColon >= 0 && (firstDot > lastColon))
                        {
                            retVal = ipaddress.Substring(lastColon + 1);
                        }
                        else
                        {
                            retVal = ipaddress;
                        }
                    }
                    else
                    {
                        retVal = ipaddress;
                    }
                }
            }
            catch (Exception exc)
            {
                retVal = string.Format("GetIpAddress, ex: {0}", exc.Message);
            }

            return retVal;
        }

        /// <summary>
        /// Returns false only when parsing throws, which makes MServe's read loop stop. Protocol
        /// errors are answered to the client and still return true.
        /// </summary>
        public bool M_ReceiveData(string strData)
        {
            try
            {
                TimerReset(mtimerTimeout);

                lock (this)
                {
                    mstrBuf = mstrBuf + strData;
                }
                GetDataFromBuffer();
            }
            catch (Exception exc)
            {
                if (ESMTPError != null)
                {
                    ESMTPError(this, "M_ReceiveData", mintClientIndex, exc.Message, 0, "Exception");
                }
                return false;
            }
            return true;
        }

        /// <summary>
        /// Encodes the reply as ASCII and flushes it at once. If the state is already Disconnected,
        /// because of QUIT, an abort or a failed file open, the socket is closed right after this
        /// last reply.
        /// </summary>
        public void M_SendData(string strData)
        {
            TimerReset(mtimerTimeout);
            try
            {
                if (mtcpClient != null && mtcpClient.Connected)
                {
                    NetworkStream networkStream = mtcpClient.GetStream();
                    byte[] sendBytes = new System.Text.ASCIIEncoding().GetBytes(strData);
                    networkStream.Write(sendBytes, 0, sendBytes.Length);
                    networkStream.Flush();

                    if (menumState == State.Disconnected)
                    {
                        mtcpClient.Close();
                    }
                }
            }
            catch (Exception exc)
            {
                // A failed write marks the session as Disconnected and closes the socket, so the
                // next Read in MServe ends the loop.
                menumState = State.Disconnected;
                if (ESMTPError != null)
                {
                    ESMTPError(this, "M_SendData", mintClientIndex, exc.Message, 0, "Exception");
                }
                mtcpClient.Close();
            }
        }

        /// <summary>
        /// Handles every complete line currently in the buffer. If a pass leaves the buffer length
        /// unchanged, the loop stops instead of spinning, and the rest waits for more input.
        /// </summary>
        void GetDataFromBuffer()
        {
            if (HasCrLf())
            {
                while (HasCrLf())
                {
                    int intLength = mstrBuf.Length;
                    AnalyzeData();
                    if (intLength == mstrBuf.Length) break;
                }
            }
        }

        /// <summary>
        /// A bare LF also counts as a line end, so the second check alone would give the same
        /// result.
        /// </summary>
        bool HasCrLf()
        {
            if (!string.IsNullOrEmpty(mstrBuf))
            {
                if (mstrBuf.Contains("\r\n")) return true;
                if (mstrBuf.Contains('\n'.ToString())) return true;
            }
            return false;
        }

        /// <summary>
        /// Takes one unit of input from mstrBuf and acts on it according to menumState. In header
        /// and command mode this is one CRLF-terminated line; in fast body mode it is the whole
        /// buffer.
        /// </summary>
        void AnalyzeData()
        {
            string strLine = string.Empty;
            bool fSuccess;
            bool fAccept;

            string strBuf3 = string.Empty;

            // In fast mode the new tail combines the old tail and the whole buffer. For example,
            // old tail "ab\r\n." plus buffer "\r\n" gives the last five characters "\r\n.\r\n", so
            // the end marker is found even though it spans two reads.
            if (mfFast && menumState == State.DataTransfer)
            {
                strBuf3 = mstrPrevChunkMem;
                mstrPrevChunkMem = Strings.Right(new string(' ', CMD_EndData_CrLf.Length) + strBuf3 + mstrBuf, CMD_EndData_CrLf.Length);
            }
            else
            {
                lock (this)
                {
                    // Removes the first line and its CRLF from the buffer.
                    strLine = oclUtilC.Token(ref mstrBuf, "\r\n");
                }
            }

            switch (menumState)
            {
                case State.Connected:

                    // When the server is marked unavailable, any first command gets the 421 reply
                    // and the session is then closed.
                    if (mParms.P_fAvailable)
                    {
                        // The prefix includes a trailing space, so a bare HELO without an argument
                        // falls through to the 500 reply.
                        if (strLine.StartsWith(CMD_Helo, StringComparison.InvariantCultureIgnoreCase))
                        {
                            // Right with length minus prefix length keeps the text after the
                            // command, here the client's announced domain.
                            mstrSenderDomain = Strings.Right(strLine, strLine.Length - CMD_Helo.Length).Trim();
                            mfEsmtp = false;
                            menumState = State.ChannelOpen;
                            ESMTPConnectionOpen(this, false, mstrSenderDomain);
                            DoReply(MSG_HeloReply);
                        }
                        else if (strLine.StartsWith(CMD_EHelo, StringComparison.InvariantCultureIgnoreCase))
                        {
                            mstrSenderDomain = Strings.Right(strLine, strLine.Length - CMD_EHelo.Length).Trim();
                            // With ESMTP support off, EHLO gets 502 and the state stays Connected,
                            // so the client can still retry with HELO.
                            if (mParms.P_fSupportEsmtp)
                            {
                                mfEsmtp = true;
                                menumState = State.ChannelOpen;
                                ESMTPConnectionOpen(this, true, mstrSenderDomain);
                                DoReply(mParms.EHLO_Reply());
                            }
                            else
                            {
                                DoReply(MSG_NotImplemented);
                            }
                        }
                        else if (strLine.StartsWith(CMD_Quit, StringComparison.InvariantCultureIgnoreCase))
                        {
                            AnalyzeData_Do_Quit();
                        }
                        else
                        {
                            DoReply(MSG_SyntaxError);
                        }
                    }
                    else
                    {
                        AnalyzeData_Do_Quit();
                    }
                    break;

                case State.ChannelOpen:

                    if (strLine.StartsWith(CMD_Quit, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Quit();
                    }
                    else if (strLine.StartsWith(CMD_MailFrom, StringComparison.InvariantCultureIgnoreCase))
                    {
                        string strFrom;
                        int intSize;

                        // Splits out the sender address and the SIZE parameter so the handler can
                        // judge the sender and the announced size before any data is sent.
                        ParseMailFrom(strLine, out strFrom, out intSize);
                        fAccept = true;

                        oclSmtpServer.MsgRefusedReason enumRefuseReason;
                        int intMaxSize;
                        EMailFromReceived(this, strFrom, intSize, out fAccept, out enumRefuseReason, out intMaxSize);

                        if (fAccept)
                        {
                            // Accepting starts a new transaction: header flags and fast-mode state
                            // are cleared, so the next DATA begins in line-by-line header mode.
                            DoReply(MSG_OkReply);

                            menumState = State.MailFromOK;
                            mfHadSubject = false;
                            mfHadPriority = false;

                            mfFast = false;
                            mstrPrevChunkMem = string.Empty;
                            strBuf3 = string.Empty;

                            if (mParms.P_fSaveToDisk)
                            {
                                moCurrentMsg = new oclQedSmtpMsg(mParms.POutgoing);

                                // Stores the raw text after "MAIL FROM:", brackets and parameters
                                // included, not the address cleaned up by ParseMailFrom.
                                moCurrentMsg.P_MailFrom = Strings.Right(strLine, strLine.Length - CMD_MailFrom.Length).Trim();
                            }
                        }
                        else
                        {
                            string respMsg;
                            switch (enumRefuseReason)
                            {
                                case oclSmtpServer.MsgRefusedReason.TooBig:
                                    // Example: an announced size over the limit yields "552
                                    // message size <size> exceeds maximum size (<limit>)", both
                                    // values formatted by ShowSize.
                                    respMsg = string.Format(MSG_TooBigWithParm, oclUtilC.ShowSize(intSize), oclUtilC.ShowSize(intMaxSize));
                                    break;
                                case oclSmtpServer.MsgRefusedReason.Forbidden:
                                    respMsg = MSG_Forbidden552;
                                    break;
                                case oclSmtpServer.MsgRefusedReason.NoSmtpLogin:
                                    respMsg = string.Format(MSG_RefusedNoSmtpLogin, strFrom);
                                    break;
                                default:
                                    respMsg = MSG_Refused552;
                                    break;
                            }
                            DoReply(respMsg);
                        }
                    }
                    else if (strLine.StartsWith(CMD_Rset, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Rset();
                    }
                    else if (strLine.StartsWith(CMD_Vrfy, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Vrfy();
                    }
                    else
                    {
                        // RCPT TO and DATA are not accepted in this state and get 500, not 503.
                        DoReply(MSG_SyntaxError);
                    }
                    break;

                case State.MailFromOK:
                    if (strLine.StartsWith(CMD_Quit, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Quit();
                    }
                    else if (strLine.StartsWith(CMD_RcptTo, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_RcptTo(strLine);
                    }
                    else if (strLine.StartsWith(CMD_Rset, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Rset();
                    }
                    else if (strLine.StartsWith(CMD_Data, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // DATA without any accepted recipient is answered with 503 and the state
                        // does not change.
                        DoReply(MSG_BadSequence);
                    }
                    else
                    {
                        DoReply(MSG_SyntaxError);
                    }
                    break;

                case State.RcptToOK:

                    if (strLine.StartsWith(CMD_Quit, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Quit();
                    }
                    else if (strLine.StartsWith(CMD_RcptTo, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_RcptTo(strLine);
                    }
                    else if (strLine.StartsWith(CMD_Rset, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Rset();
                    }
                    else if (strLine.StartsWith(CMD_Data, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Without saving to disk, no file is opened and body data is simply
                        // discarded while the session still acknowledges it.
                        if (mParms.P_fSaveToDisk)
                        {
                            fSuccess = MsgFileOpen();
                        }
                        else
                        {
                            fSuccess = true;
                        }
                        // On failure MsgFileOpen has already sent 451 and set Disconnected, so the
                        // socket is closed after that reply.
                        if (fSuccess)
                        {
                            menumState = State.DataTransfer;
                            mfFirstLine = true;
                            DoReply(MSG_SendData);
                        }
                    }
                    else
                    {
                        DoReply(MSG_SyntaxError);
                    }
                    break;

                case State.DataTransfer:

                    bool fDoReset = false;

                    // A RSET arriving as the very first data line resets the session and deletes
                    // the queue file that was just opened.
                    if (mfFirstLine && strLine.StartsWith(CMD_Rset, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Rset();
                        fDoReset = true;
                        if (mParms.P_fSaveToDisk)
                        {
                            MsgFileClose(true);
                        }
                    }
                    mfFirstLine = false;

                    if (!fDoReset)
                    {
                        if (mfFast)
                        {
                            if (mParms.P_fSpecialTrace && mParms.P_fLogSmtpDialog)
                            {
                                ESMTPDialog(this, false, "\r\nanalyze fast" + new string('v', 30) + "\r\n" +
                                                            mstrBuf +
                                                            "/analyze fast" + new string('^', 30) + "\r\n");
                            }

                            // The marker is only looked for in the last five characters received,
                            // so it ends the message only when it ends the current data.
                            if (mstrPrevChunkMem.Contains(CMD_EndData_CrLf))
                            {
                                lock (this)
                                {
                                    int intLenPrev = mstrBuf.Length;
                                    // Token cuts the buffer at the marker. If the returned text is
                                    // as long as the whole buffer, nothing was removed: the marker
                                    // was not inside this chunk, and its first part is already in
                                    // the file.
                                    strLine = oclUtilC.Token(ref mstrBuf, CMD_EndData_CrLf);

                                    mfEomToBeRemoved = intLenPrev == strLine.Length;
                                    // Any text after the marker is dropped together with the rest
                                    // of the buffer.
                                    mstrBuf = string.Empty;
                                }
                                if (mParms.P_fSaveToDisk)
                                {
                                    if (mfEomToBeRemoved)
                                    {
                                        // When the marker arrived split, the chunk is saved as it
                                        // is, and MsgFileClose later trims the file.
                                        MsgSaveToFile(strLine);
                                    }
                                    else
                                    {
                                        // Otherwise the CRLF that starts the marker belongs to the
                                        // last body line and is restored here.
                                        MsgSaveToFile(strLine + "\r\n");
                                    }
                                }
                                AnalyzeData_Do_MsgEnd();
                                mfFast = false;
                            }
                            else
                            {
                                // With no marker in sight, the whole chunk is body data, written
                                // or discarded as one piece.
                                if (mParms.P_fSaveToDisk)
                                {
                                    string strT;
                                    lock (this)
                                    {
                                        strT = mstrBuf;
                                        mstrBuf = string.Empty;
                                    }
                                    MsgSaveToFile(strT);
                                }
                                else
                                {
                                    mstrBuf = string.Empty;
                                }
                            }
                        }
                        else
                        {
                            if (mParms.P_fSpecialTrace && mParms.P_fLogSmtpDialog)
                            {
                                ESMTPDialog(this, false, "analyze normal" + new string('v', 30) + "\r\n" +
                                                            strLine + "\r\n" +
                                                            "/analyze normal" + new string('^', 30) + "\r\n");
                            }
                            // A lone "." line while still in header mode ends a message that has
                            // no body.
                            if (strLine == CMD_EndData)
                            {
                                AnalyzeData_Do_MsgEnd();
                            }
                            else
                            {
                                AnalyzeData_Do_HeaderCheck(strLine);

                                if (mParms.P_fSaveToDisk)
                                {
                                    MsgSaveToFile(strLine + "\r\n");
                                }
                                // The empty line ends the headers. Setting the tail to "\r\n" lets
                                // a following ".\r\n" complete the marker "\r\n.\r\n" in fast
                                // mode.
                                if (string.IsNullOrEmpty(strLine))
                                {
                                    // all following is data
                                    mstrPrevChunkMem = "\r\n";
                                    mfFast = true;
                                }
                            }
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Replies 221 if the server is available and 421 otherwise. Because the state becomes
        /// Disconnected first, M_SendData closes the socket after this reply.
        /// </summary>
        void AnalyzeData_Do_Quit()
        {
            menumState = State.Disconnected;
            if (mParms.P_fAvailable)
            {
                DoReply(MSG_Closing);
            }
            else
            {
                DoReply(MSG_Unavailable);
            }
        }

        /// <summary>
        /// Each recipient is accepted with 250. It is recorded only when a message object exists,
        /// that is, when saving to disk.
        /// </summary>
        void AnalyzeData_Do_RcptTo(string strLine)
        {
            DoReply(MSG_OkReply);
            AddToRecipientToArr(strLine);
            menumState = State.RcptToOK;
        }

        /// <summary>
        /// Resets only the state. Any message object stays until the next accepted MAIL FROM
        /// replaces it.
        /// </summary>
        void AnalyzeData_Do_Rset()
        {
            DoReply(MSG_OkReply);
            menumState = State.ChannelOpen;
        }

        /// <summary>
        /// VRFY is never checked against real mailboxes; it always gets 252 and the state returns
        /// to ChannelOpen.
        /// </summary>
        void AnalyzeData_Do_Vrfy()
        {
            DoReply(MSG_Ok252Reply);
            menumState = State.ChannelOpen;
        }

        /// <summary>
        /// Ends a DATA transfer. The file is closed and trimmed, the handler is notified, and the
        /// reply tells the client whether the message was taken. In every case the session goes
        /// back to ChannelOpen for the next MAIL FROM.
        /// </summary>
        void AnalyzeData_Do_MsgEnd()
        {
            bool fOpError = false;
            if (mParms.P_fSpecialBadResponse)
            {
                // With P_fSpecialBadResponse set, the message is answered with a 451 temporary
                // failure and is not passed to the EMessageReceived handler.
                DoReply("451 try again later - pmg");
            }
            else
            {
                if (mParms.P_fSaveToDisk && fOpError)
                {
                    DoReply(MSG_InsuffStorage);
                }
                else
                {
                    // This must run before notifying, so that P_Size and the trimmed file are
                    // final when the handler sees the message.
                    MsgFileClose(false);
                    if (NotifyMsgReceived())
                    {
                        DoReply(MSG_OkReply);
                    }
                    else
                    {
                        DoReply("451 try again later");
                        // The client was told to retry, so the refused copy is removed from the
                        // queue folder.
                        try
                        {
                            File.Delete(moCurrentMsg.P_FileName);
                        }
                        catch (Exception) { }
                    }
                }
            }
            menumState = State.ChannelOpen;
        }

        /// <summary>
        /// Runs only on header lines in line mode, so body text never sets Subject or priority. The
        /// Subject value keeps its leading space.
        /// </summary>
        void AnalyzeData_Do_HeaderCheck(string strLine)
        {
            if (mParms.P_fSaveToDisk)
            {
                if (!mfHadSubject)
                {
                    if (strLine.StartsWith("Subject:", StringComparison.InvariantCultureIgnoreCase))
                    {
                        moCurrentMsg.P_MessageSubject = Strings.Right(strLine, strLine.Length - "Subject:".Length);
                        mfHadSubject = true;
                    }
                }
                if (!mfHadPriority)
                {

                    if (strLine.StartsWith(mParms.P_HeaderPriority, StringComparison.InvariantCultureIgnoreCase))
                    {
                        string strPriValue;
                        strPriValue = Strings.Right(strLine, strLine.Length - mParms.P_HeaderPriority.Length).Trim();
                        // Only the first space-separated word of the trimmed priority header value
                        // is stored. For example, "3 (Normal)" is stored as "3".
                        moCurrentMsg.P_PriorityHeaderValue = oclUtilC.Token(ref strPriValue, " ");
                        mfHadPriority = true;
                    }
                }
            }
        }

        /// <summary>
        /// Every reply goes through here so it is logged and traced before being sent. A send
        /// failure marks the session Disconnected and closes the socket.
        /// </summary>
        void DoReply(string strResp)
        {
            try
            {
                if (mParms.P_fLogSmtpDialog && ESMTPDialog != null)
                {
                    ESMTPDialog(this, true, strResp);
                }
                if (!string.IsNullOrEmpty(mParms.P_strTraceFile))
                {
                    WriteTrace(true, strResp);
                }
                M_SendData(strResp);
            }
            catch (Exception exc)
            {
                if (ESMTPError != null)
                {
                    ESMTPError(this, "Error sending data", 0, exc.Message, 0, ERR_SOURCE);
                }
                try
                {
                    menumState = State.Disconnected;
                    mtcpClient.Close();
                }
                catch (Exception) { }
            }
        }

        void ParseMailFrom(string strLine, out string strFrom, out int intSize)
        {
            oclUtilC.TokenEx(ref strLine, CMD_MailFrom, StringComparison.InvariantCultureIgnoreCase);
            strLine = strLine.Trim();
            strFrom = oclUtilC.Token(ref strLine, " ");
            strFrom = oclInetMail.RemoveBrackets(strFrom);

            // The leading space lets " SIZE=" match even when SIZE is the first parameter after
            // the address.
            string strPar = " " + strLine;
            string strParKey = oclUtilC.TokenEx(ref strPar, " SIZE=", StringComparison.InvariantCultureIgnoreCase);
            intSize = 0;
            if (!string.IsNullOrEmpty(strPar))
            {
                string strKeyValue = oclUtilC.Token(ref strPar, " ");
                if (!string.IsNullOrEmpty(strKeyValue))
                {
                    if (!Int32.TryParse(strKeyValue, out intSize))
                    {
                        intSize = 0;
                    }
                }
            }
        }

        /// <summary>
        /// Stores the raw text after "RCPT TO:", trimmed but with its angle brackets kept.
        /// </summary>
        void AddToRecipientToArr(string strLine)
        {
            if (moCurrentMsg != null)
            {
                string rcp;

                rcp = Strings.Right(strLine, strLine.Length - CMD_RcptTo.Length).Trim();
                moCurrentMsg.M_RcptToAdd(rcp);
            }
        }

        /// <summary>
        /// Builds the id for the Received header from the queue file name without extension, with
        /// "Pmg" removed, followed by P_strLicKeyID.
        /// </summary>
        string ShortID()
        {
            string result = Path.GetFileNameWithoutExtension(moCurrentMsg.P_FileName).Replace("Pmg", string.Empty) + mParms.P_strLicKeyID;
            return result;
        }

        /// <summary>
        /// Creates the queue file and writes a Received trace header as its first lines. Returns
        /// false after cleaning up, replying 451 and marking the session Disconnected if creating
        /// or writing fails.
        /// </summary>
        bool MsgFileOpen()
        {
            moCurrentMsg.P_FileName = oclSmtpClientConnectionParams.MFileNameForNewQedMsg(mParms.POutgoing.P_OutQFolder);

            string strProcess = string.Empty;
            string strSystemMsg = string.Empty;

            mfEomToBeRemoved = false;
            try
            {
                // FileMode.Create overwrites any file with that name, and FileShare.Read lets
                // other processes read while the body is still being written.
                FileStream fileStreamQedMsg = new FileStream(moCurrentMsg.P_FileName, FileMode.Create, FileAccess.Write, FileShare.Read);
                mtextwrQedMsg = new StreamWriter(fileStreamQedMsg);

                string strDebug = mParms.PDebug ? string.Format(" ([{0}])", GetIpAddress(mtcpClient.Client.RemoteEndPoint)) : string.Empty;

                string strInternalHeader = "Received: " +
                    string.Format("From {0}{1}\r\n\tby {2} with {3} ({4} v.{5}) id {6};\r\n\t{7}",
                        mstrSenderDomain,
                        strDebug,
                        oclInetMail.GetFQDN(),
                        mfEsmtp ? "ESMTP" : "SMTP",
                        PRODUCT_NAME,
                        oclUtilC.ConstructAppVersionNumber(),
                        ShortID(),
                        oclInetMail.DateRFC822(DateTime.Now));

                // The +2 counts the CRLF written after the header. Every character is ASCII, so
                // the character count equals the byte count in the file.
                mintInitialLength = strInternalHeader.Length + 2;

                // Three spaces mean "no previous chunk", so the first body chunk cannot match
                // "\r\n.." against leftover data from an earlier message.
                mstrPrevBuf3 = "   ";
                try
                {
                    mtextwrQedMsg.Write(strInternalHeader + "\r\n");
                }
                catch (Exception exc)
                {
                    strProcess = "Error writing to";
                    strSystemMsg = exc.Message;
                }
            }
            catch (Exception exc)
            {
                strProcess = "Error opening";
                strSystemMsg = exc.Message;
            }

            if (string.IsNullOrEmpty(strProcess))
            {
                return true;
            }
            else
            {
                // The temporary file is removed so no half-written message is left in the queue
                // folder.
                TxtWrCloseAndDeleteFile();

                menumState = State.Disconnected;
                DoReply(MSG_Abort);

                if (ESMTPError != null)
                {
                    ESMTPError(this, strProcess + " temporary file: " + moCurrentMsg.P_FileName, 0, strSystemMsg, 0, ERR_SOURCE);
                }
                return false;
            }
        }

        /// <summary>
        /// Exceptions are ignored so cleanup can run even when the writer or the file is already
        /// gone. The writer is always reset to null afterwards.
        /// </summary>
        void TxtWrCloseAndDeleteFile()
        {
            try
            {
                mtextwrQedMsg.Close();
                File.Delete(moCurrentMsg.P_FileName);
            }
            catch (Exception) { }
            mtextwrQedMsg = null;
        }

        /// <summary>
        /// Does nothing while no file is open. After a write error the file is closed and deleted,
        /// so every later call for this message returns at the null check.
        /// </summary>
        void MsgSaveToFile(string strBuf)
        {
            if (mtextwrQedMsg == null) return;

            try
            {
                mtextwrQedMsg.Write(RemoveSmtpTransparency(strBuf));
            }
            catch (Exception exc)
            {
                if (ESMTPError != null)
                {
                    ESMTPError(this, string.Format("Error saving data to file: {0}", Path.GetFileNameWithoutExtension(moCurrentMsg.P_FileName)), 0, exc.Message, 0, ERR_SOURCE);
                }
                DoReply(MSG_Abort);
                TxtWrCloseAndDeleteFile();
            }
        }

        /// <summary>
        /// Closes the writer and then either deletes the file or finalises it. fKillIt forces
        /// deletion, as the first-line RSET does.
        /// </summary>
        void MsgFileClose(bool fKillIt)
        {
            if (mtextwrQedMsg == null)
            {
                return;
            }
            try
            {
                mtextwrQedMsg.Close();
            }
            catch (Exception exc)
            {
                if (ESMTPError != null)
                {
                    ESMTPError(this, string.Format("Error closing file: {0}", Path.GetFileNameWithoutExtension(moCurrentMsg.P_FileName)), 0, exc.Message, 0, ERR_SOURCE);
                }
            }
            finally
            {
                mtextwrQedMsg = null;
            }

            try
            {
                if (moCurrentMsg != null)
                {
                    // A file no longer than the initial header holds no message data and is
                    // deleted too. For example, with a 150-character header, any file of 152 bytes
                    // or less is removed.
                    fKillIt |= new FileInfo(moCurrentMsg.P_FileName).Length <= mintInitialLength;
                    if (fKillIt)
                    {
                        // kill file
                        File.Delete(moCurrentMsg.P_FileName);
                    }
                    else
                    {
                        if (mfEomToBeRemoved)
                        {
                            FileStream fileStreamQedMsg = new FileStream(moCurrentMsg.P_FileName, FileMode.Open, FileAccess.ReadWrite);
                            // Cuts three bytes, the marker length 5 minus 2, so the final
                            // "\r\n.\r\n" becomes "\r\n". A file ending "ab\r\n.\r\n" is left
                            // ending "ab\r\n".
                            fileStreamQedMsg.SetLength(fileStreamQedMsg.Length - CMD_EndData_CrLf.Length + 2);
                            fileStreamQedMsg.Close();
                            mfEomToBeRemoved = false;
                        }

                        // The size is taken after trimming, so it matches what is stored in the
                        // queue folder.
                        moCurrentMsg.P_Size = new FileInfo(moCurrentMsg.P_FileName).Length;
                    }
                }
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Undoes SMTP dot-stuffing by turning "\r\n.." into "\r\n.". It combines the previous
        /// chunk's last three characters with this chunk's first three to catch a "\r\n.." that
        /// spans two chunks.
        /// </summary>
        private string RemoveSmtpTransparency(string strBuf)
        {
            if (strBuf.Length <= 2)
            {
                // Short chunks are written unchanged; the stored tail becomes their own characters
                // padded with spaces. For example, "ab" gives " ab".
                mstrPrevBuf3 = (new string(' ', 3) + strBuf).Substring(strBuf.Length);
                return strBuf;
            }
            else
            {
                string s3 = (strBuf + "   ").Substring(0, 3);
                // k is where "\r\n.." begins in the six joined characters. At 0 or 1 the doubled
                // dot starts this chunk, and at 2 it is this chunk's second character. A match at
                // 3 lies fully inside the chunk and is left to Replace.
                int k = (mstrPrevBuf3 + s3).IndexOf("\r\n..");

                mstrPrevBuf3 = (new string(' ', 3) + strBuf).Substring(strBuf.Length);

                // Example: tail "x\r\n" and chunk "..y" join to "x\r\n..y", so k is 1 and one
                // leading dot is dropped. Tail "xy\r" and chunk "\n..z" give k 2, so the chunk
                // becomes "\n.z".
                if (k == 0 || k == 1)
                {
                    strBuf = strBuf.Substring(1);
                }
                else if (k == 2)
                {
                    strBuf = strBuf.Remove(1, 1);
                }
                // Handles every stuffed dot lying fully inside the chunk. Replace works left to
                // right without overlap, so "\r\n..." becomes "\r\n..".
                return strBuf.Replace("\r\n..", "\r\n.");
            }
        }

        /// <summary>
        /// With saving to disk, the handler's answer decides the reply. Without it, the handler is
        /// still called with a null message and the result is always true.
        /// </summary>
        bool NotifyMsgReceived()
        {
            bool fSuccess;
            if (mParms.P_fSaveToDisk)
            {
                EMessageReceived(this, moCurrentMsg, out fSuccess);

                return fSuccess;
            }
            else
            {
                EMessageReceived(this, null, out fSuccess);
                return true;
            }
        }

        /// <summary>
        /// Opens, appends and closes the trace file on each call. A failure is reported through
        /// ESMTPError and the session continues.
        /// </summary>
        void WriteTrace(bool fDataSent, string strData)
        {
            try
            {
                StreamWriter sw = File.AppendText(mParms.P_strTraceFile);
                // Example prefix: "[3 14:05:09] >>" for a reply sent and "[3 14:05:09] <<" for
                // data received from client 3.
                sw.Write(string.Format("[{0} {1:HH:mm:ss}] {2}", PintClientIndex, DateTime.Now, fDataSent ? ">>" : "<<") + strData);
                sw.Close();
            }
            catch (Exception exc)
            {
                if (ESMTPError != null)
                {
                    ESMTPError(this, "write SMTP trace", PintClientIndex, exc.Message, 0, string.Empty);
                }
            }
        }
    }
}
