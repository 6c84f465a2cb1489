/*
 * Turns the event-driven SMTP client and POP3 account objects into blocking calls. Each public
 * method creates a fresh ManualResetEvent, starts the asynchronous operation, then waits until the
 * matching completion handler stores the outcome in shared fields and signals. Connect, send,
 * send-direct and disconnect use the SMTP client passed to one constructor, and MSendMessages uses
 * the POP3 account passed to the other; the field for the other object stays null. Sends also run
 * a timer watchdog that restarts on every progress event and, when it expires, records a timeout
 * and releases the wait. Result fields such as mstrErrMsg are shared between operations, so calls
 * on one instance must not overlap.
 */
using System;
using System.Collections.Generic;
using RenroLin;
using TalneFen;
using GenUtilB;
using System.Threading;
using System.Timers;

namespace Lannetra.Service {
    public class oclRebexSync {
        private oclVBSmtpClient moSmtpCli;
        private oclVBPop3AccountRebex moPop3Account;
        // watchdog to prevent locking
        private System.Timers.Timer mtimWatchDog = null;

        // for connect
        private ManualResetEvent mWaitforEventConnect;
        /// <summary>
        /// Written by moSmtpCli_EConnectDone and read by M_Connect only after the connect event is
        /// signalled.
        /// </summary>
        private bool mfConnected = false;
        /// <summary>
        /// Shared result text: connect, send, disconnect and the watchdog all write it, and the
        /// last writer before a method reads it wins.
        /// </summary>
        private string mstrErrMsg;
        private string mstrLoginMethod;

        // for send mail
        private ManualResetEvent mWaitforEventSend;
        /// <summary>
        /// Written both by moSmtpCli_ESendMsgDone and by the watchdog's elapsed handler, so a late
        /// watchdog tick can turn a success into a failure.
        /// </summary>
        private bool mfOKSend = false;
        // for watchdog
        private ManualResetEvent mreseteventForWatchDog;
        /// <summary>
        /// Copied into mstrErrMsg when the watchdog fires.
        /// </summary>
        private string mstrErrMsgForWatchDog;

        // for disconnect
        private ManualResetEvent mWaitforEventDisconnect;

        // for send messages
        private List<CSendResult> mSendResults = null; // gets the results of each message
        private ManualResetEvent mWaitforEventSendMessages;
        /// <summary>
        /// A new list is made per MSendMessages call and filled by
        /// moPop3Account_ESmtpRejectedRecipient while the call waits.
        /// </summary>
        private List<string> mlistRejectedRecipientErrMsg = null;
        /// <summary>
        /// Stays empty unless the final done event reports failure.
        /// </summary>
        private string mstrSendMsgsDoneErrMsg;

        #region CSendResult definitions
        /// <summary>
        /// Read-only record of one per-message completion reported by the POP3 account, built in
        /// moPop3Account_ESendMsgDone.
        /// </summary>
        public class CSendResult {
            public CSendResult(bool fOK, int intNbMsg, string strServerResponse) {
                POk = fOK;
                PNbMsg = intNbMsg;
                PServerResponse = strServerResponse;
            }

            public bool POk {
                get;
                private set;
            }
            public int PNbMsg {
                get;
                private set;
            }
            public string PServerResponse {
                get;
                private set;
            }
        }
        #endregion

        #region public events
        /// <summary>
        /// Raised once a send has been accepted, with the DSN value as the client left it through
        /// its ref parameter.
        /// </summary>
        public delegate void EventSendMailStarted(short shortDSN);
        public event EventSendMailStarted ESendMailStarted;

        /// <summary>
        /// All parameters are ref, so values a subscriber changes flow back through
        /// moSmtpCli_ERewriteMailHeaders to the SMTP client.
        /// </summary>
        public delegate void EventRewriteMailHeaders(
                        ref string strEnvelopeFrom, ref bool fEnvelopeFromModified,
                        ref string strFromHeaderAddr, ref string strFromHeaderDisplay, ref bool fFromHeaderModified,
                        ref string strReplaceInHdrs, ref string strNewValInHdrs);
        public event EventRewriteMailHeaders ERewriteMailHeaders;

        public delegate void EventSendDirectDomainDone(string strDomain, string strSmtpServer4Domain, bool fSuccess);
        public event EventSendDirectDomainDone ESendDirectDomainDone;

        public delegate void EventDebugMsg(string strDebugText, bool fAlways, bool fSetErrFlag);
        public event EventDebugMsg EDebugMsg;

        public delegate void EventProgress(int intBytesSent);
        public event EventProgress EProgress;
        #endregion


        /// <summary>
        /// Subscribes to the seven SMTP client events, so only the SMTP-client methods can be used
        /// on this instance.
        /// </summary>
        public oclRebexSync(oclVBSmtpClient oSmtpCli) {
            moSmtpCli = oSmtpCli;

            moSmtpCli.EConnectDone += new oclVBSmtpClient.EConnectDoneEventHandler(moSmtpCli_EConnectDone);
            moSmtpCli.EDisconnectDone += new oclVBSmtpClient.EDisconnectDoneEventHandler(moSmtpCli_EDisconnectDone);
            moSmtpCli.ESendMsgDone += new oclVBSmtpClient.ESendMsgDoneEventHandler(moSmtpCli_ESendMsgDone);
            moSmtpCli.ERewriteMailHeaders += new oclVBSmtpClient.ERewriteMailHeadersEventHandler(moSmtpCli_ERewriteMailHeaders);
            moSmtpCli.ESendDirectDomainDone += new oclVBSmtpClient.ESendDirectDomainDoneEventHandler(moSmtpCli_ESendDirectDomainDone);
            moSmtpCli.EProgress += new oclVBSmtpClient.EProgressEventHandler(moSmtpCli_EProgress);
            moSmtpCli.EDebugMsg += new oclVBSmtpClient.EDebugMsgEventHandler(moSmtpCli_EDebugMsg);
        }

        /// <summary>
        /// Subscribes to the three POP3 account events used by MSendMessages.
        /// </summary>
        public oclRebexSync(oclVBPop3AccountRebex oPop3Account) {
            moPop3Account = oPop3Account;

            moPop3Account.ESmtpRejectedRecipient += new oclVBPop3AccountRebex.ESmtpRejectedRecipientEventHandler(moPop3Account_ESmtpRejectedRecipient);
            moPop3Account.ESendMsgDone += new oclVBPop3AccountRebex.ESendMsgDoneEventHandler(moPop3Account_ESendMsgDone);
            moPop3Account.ESendMsgsDone += new oclVBPop3AccountRebex.ESendMsgsDoneEventHandler(moPop3Account_ESendMsgsDone);
        }

        #region oclVBSmtpClient.M_Connect
        /// <summary>
        /// Returns true only when the client accepts the request, the done event arrives in time,
        /// and it reports a connection. With intTimeout 30 the wait is (30 + 1) * 1000 = 31000 ms.
        /// </summary>
        public bool M_Connect(
                string strHelo, string strServer, int intPort, oclVBSmtpClient.SSLOption enuUseSSL, 
                string strLogin, string strPwd, oclVBSmtpClient.LannetraSmtpAuthentication enuSmtpAuth,
                int intTimeout,
                out string strLoginMethod, out string strErrMsg) {

            strErrMsg = String.Empty;
            mstrLoginMethod = String.Empty;
            strLoginMethod = String.Empty;
            mfConnected = false;

            // A new unsignalled event for each call, so a signal from an earlier operation cannot
            // satisfy this wait.
            mWaitforEventConnect = new ManualResetEvent(false);

            if (moSmtpCli.M_Connect(strHelo, strServer, intPort, enuUseSSL, strLogin, strPwd, enuSmtpAuth, intTimeout, ref strErrMsg)) {
                if (!mWaitforEventConnect.WaitOne((intTimeout + 1) * 1000)) {
                    strErrMsg ="Timeout connecting to SMTP server (MRE)";
                    return false;
               }
                if (!mfConnected) {
                    strErrMsg =mstrErrMsg;
                    return false;
                } 
                strLoginMethod = mstrLoginMethod;
                return true;
            } else {
                // Only a request the client refuses at once gets the " (sync)" suffix, which
                // separates it from failures reported by the done event.
                strErrMsg = strErrMsg + " (sync)";
                return false;
            }
        }

        /// <summary>
        /// Results are stored before Set so the waiting thread sees them once it wakes.
        /// </summary>
        private void moSmtpCli_EConnectDone(bool fConnected, string strLoginMethod, string strMsg) {
            mfConnected = fConnected;
            mstrErrMsg = strMsg;
            mstrLoginMethod = strLoginMethod;
            mWaitforEventConnect.Set();
        }
        #endregion

        #region oclVBSmtpClient.M_Send
        // x This procedure sends a mail from a file
        // x from:  mail from address
        // x rcptTo: mail to address
        public bool M_Send(string strMsgFileName, string strFrom, string[] arrRcptTo, int intTimeout_sec, ref short intDsn, out string strErrMsg, out bool fSendResult) {

            // The return value only says whether the send was started; fSendResult says whether it
            // succeeded. A timeout returns true with fSendResult false.
            strErrMsg = String.Empty;
            mstrErrMsg = String.Empty;

            mWaitforEventSend = new ManualResetEvent(false);

            // Send message
            if (moSmtpCli.M_Send(strMsgFileName, strFrom, ref arrRcptTo, intTimeout_sec, ref intDsn, ref strErrMsg)) {
                // The watchdog fires after intTimeout_sec + 1 seconds without progress, while the
                // wait below uses intTimeout_sec minutes. With 30 that is 31 s against 1,800,000
                // ms, so the watchdog normally ends a stalled send and the long wait only bounds a
                // send that keeps reporting progress.
                WatchDogStart(intTimeout_sec, mWaitforEventSend, "Timeout sending message (WDog)");

                // SEND STARTED event
                if (ESendMailStarted != null) {
                    ESendMailStarted(intDsn);
                }

                if (!mWaitforEventSend.WaitOne((intTimeout_sec) * 60000)) {
                    WatchDogStop();
                    strErrMsg = "Timeout sending message (MRE)";
                    fSendResult = false;
                    return true;
                }
                WatchDogStop();

                // The error text is copied only on failure, from the done handler or the watchdog.
                if (!mfOKSend) {
                    strErrMsg =mstrErrMsg;
                }
                fSendResult = mfOKSend;
                return true;
            } else {
                // When the client refuses the send, strErrMsg keeps the client's own text, with no
                // suffix added.
                fSendResult = false;
                return false;
            }
        }
        #endregion

        #region oclVBSmtpClient.M_SendDirect
        // x same as sendmail but search for the smtp adress of the domain in 
        // x record MX of recipient and send directly to the Smtp server
        public bool M_SendDirect(string strHelo, string strMsgFileName, string strFrom, string[] arrRcptTo,
                                        oclVBSmtpClient.SSLOption enuSSL, int intTimeout_sec, 
                                        ref short intDsn, out string strErrMsg, out bool fSendResult) {
            // Follows the same protocol as M_Send. The client resolves the recipient domain's
            // server itself and reports each domain through ESendDirectDomainDone.
            strErrMsg = String.Empty;
            mstrErrMsg = String.Empty;

            mWaitforEventSend = new ManualResetEvent(false);

            if (moSmtpCli.M_SendDirect(
                                strHelo, strMsgFileName, strFrom, ref arrRcptTo, enuSSL,
                                intTimeout_sec, ref intDsn, ref strErrMsg)) {
                // start watchdog just in case
                WatchDogStart(intTimeout_sec, mWaitforEventSend, "Timeout sending message (WDog)");

                // SEND STARTED event
                if (ESendMailStarted != null) {
                    ESendMailStarted(intDsn);
                }

                // The 60 floor only affects the wait below, because the watchdog was already
                // started with the original value. With 10, the watchdog fires after 11 s and the
                // wait is 3,600,000 ms.
                if (intTimeout_sec < 60) {
                    intTimeout_sec = 60;
                }
                if (!mWaitforEventSend.WaitOne(intTimeout_sec * 60000)) {
                    WatchDogStop();
                    strErrMsg = "Timeout sending message (MRE)";
                    fSendResult = false;
                    return true;
                }
                WatchDogStop();

                if (!mfOKSend) {
                    strErrMsg = mstrErrMsg;
                }
                fSendResult = mfOKSend;
                return true;
            } else {
                fSendResult = false;
                return false;
            }
        }

        #region watchdog
        /// <summary>
        /// Creates a new timer on each call and points the elapsed handler at the given event and
        /// message. System.Timers.Timer repeats by default, so it keeps firing each interval until
        /// stopped.
        /// </summary>
        private void WatchDogStart(int intTimeout_sec, ManualResetEvent reseteventForWatchDog, string strErrMsgForWatchDog) {
            mreseteventForWatchDog = reseteventForWatchDog;
            mstrErrMsgForWatchDog = strErrMsgForWatchDog;

            mtimWatchDog = new System.Timers.Timer();
            mtimWatchDog.Elapsed += new System.Timers.ElapsedEventHandler(mtimWatchDog_Elapsed);
            mtimWatchDog.Interval = (((intTimeout_sec) + 1) * 1000);
            mtimWatchDog.Start();
        }

        /// <summary>
        /// Removing a newly built delegate works because delegate equality compares target and
        /// method. The timer field is not cleared.
        /// </summary>
        private void WatchDogStop() {
            if (mtimWatchDog == null) return;
            mtimWatchDog.Elapsed -= new System.Timers.ElapsedEventHandler(mtimWatchDog_Elapsed);
            mtimWatchDog.Stop();
        }

        /// <summary>
        /// Stopping and starting again restarts the full interval, which gives moSmtpCli_EProgress
        /// its reset.
        /// </summary>
        private void WatchDogReset() {
            if (mtimWatchDog == null) return;
            mtimWatchDog.Stop();
            mtimWatchDog.Start();
        }

        /// <summary>
        /// Runs on a thread-pool thread. It marks the send as failed and signals the same event the
        /// send method is waiting on.
        /// </summary>
        private void mtimWatchDog_Elapsed(object sender, ElapsedEventArgs e) {
            mstrErrMsg = mstrErrMsgForWatchDog;
            mfOKSend = false;
            mreseteventForWatchDog.Set();
        }
        #endregion
        #endregion

        #region oclVBSmtpClient additional events
        void moSmtpCli_ESendDirectDomainDone(string strDomain, string strSmtpServer4Domain, bool fSuccess) {
            if (ESendDirectDomainDone != null) {
                ESendDirectDomainDone(strDomain, strSmtpServer4Domain, fSuccess);
            }
        }

        void moSmtpCli_ERewriteMailHeaders(ref string strEnvelopeFrom, ref bool fEnvelopeFromModified, ref string strFromHeaderAddr, ref string strFromHeaderDisplayName, ref bool fFromHeaderModified, ref string strReplaceInHdrs, ref string strNewValInHdrs) {
            if (ERewriteMailHeaders != null) {
                ERewriteMailHeaders(ref strEnvelopeFrom, ref fEnvelopeFromModified, ref strFromHeaderAddr, ref strFromHeaderDisplayName, ref fFromHeaderModified, ref strReplaceInHdrs, ref strNewValInHdrs);
            }
        }

        /// <summary>
        /// Stores the outcome before Set so M_Send or M_SendDirect reads it after waking.
        /// </summary>
        void moSmtpCli_ESendMsgDone(bool fOK, string strMsg) {
            mstrErrMsg = strMsg;
            mfOKSend = fOK;

            mWaitforEventSend.Set();
        }

        void moSmtpCli_EDebugMsg(string strDebugText, bool fAlways, bool fSetErrFlag) {
            if (EDebugMsg != null) {
                EDebugMsg(strDebugText, fAlways, fSetErrFlag);
            }
        }

        /// <summary>
        /// The watchdog limit therefore applies to the gap between progress reports, not to the
        /// whole send.
        /// </summary>
        void moSmtpCli_EProgress(int lngBytesSent) {
            // progress means progress is made... so reset watchdog
            WatchDogReset();

            if (EProgress != null) {
                EProgress(lngBytesSent);
            }
        }
        #endregion

        #region oclVBSmtpClient.M_Disconnect
        /// <summary>
        /// Waits a fixed 61000 ms, whatever timeout was used to connect. On success strErrMsg
        /// carries the server response stored by the done handler.
        /// </summary>
        public bool M_Disconnect(out string strErrMsg) {
            strErrMsg = String.Empty;
            mWaitforEventDisconnect = new ManualResetEvent(false);

            if (moSmtpCli.M_Disconnect(ref strErrMsg)) {
                if (!mWaitforEventDisconnect.WaitOne(61000)) {
                    strErrMsg = "Timeout disconnecting from SMTP server (MRE)";
                    return false;
                } else {
                    strErrMsg = mstrErrMsg;
                    return true;
                }
            } else {
                strErrMsg = mstrErrMsg;
                return false;
            }
        }

        /// <summary>
        /// Only the response text is kept; fOK is not stored.
        /// </summary>
        private void moSmtpCli_EDisconnectDone(bool fOK, string strServerResponse) {
            mstrErrMsg = strServerResponse;
            mWaitforEventDisconnect.Set();
        }
        #endregion

        #region oclPop3AccountRebex.SendMessages()
        /// <summary>
        /// Sends the POP3 account's message collection through the internal mail server's SMTP
        /// settings. Per-message results and rejected recipients pile up in shared lists while it
        /// waits (intTimeoutSecs + 1) * 1000 ms for the final done event. A timeout returns false
        /// with whatever was collected so far; a refused start returns null lists.
        /// </summary>
        public bool MSendMessages(oclInternalMailServer oInternalMailsrv, int intTimeoutSecs, 
            out string strErrMsgSync, out List<string> listRejectedRecipientErrMsg, 
            out List<CSendResult> oSendResults, out string strSendMsgsDoneErrMsg) {

            // The same list instances are handed to the caller, so they are not copied.
            mSendResults = new List<CSendResult>();
            strErrMsgSync = String.Empty;
            mlistRejectedRecipientErrMsg = new List<string>();
            mstrSendMsgsDoneErrMsg = String.Empty;

            mWaitforEventSendMessages = new ManualResetEvent(false);

            if (moPop3Account.M_SendMsgColl(oInternalMailsrv.P_strSendIncomingTo, oInternalMailsrv.P_intSendIncomingToPort, 
                    oInternalMailsrv.P_enumUseSSL, oInternalMailsrv.P_strSmtpLogin, oInternalMailsrv.P_strSmtpPwd, 
                    oInternalMailsrv.P_enumSmtpAuth, 
                    intTimeoutSecs,
                    ref strErrMsgSync)) {

                if (!mWaitforEventSendMessages.WaitOne((intTimeoutSecs + 1) * 1000)) {
                    listRejectedRecipientErrMsg = mlistRejectedRecipientErrMsg;
                    oSendResults = mSendResults;
                    strSendMsgsDoneErrMsg = String.Empty;
                    strErrMsgSync = "Timeout sending messages to SMTP server (MRE)";
                    return false;
                } else {
                    listRejectedRecipientErrMsg = mlistRejectedRecipientErrMsg;
                    oSendResults = mSendResults;
                    strSendMsgsDoneErrMsg = mstrSendMsgsDoneErrMsg;
                    return true;
                }
            } else {
                oSendResults = null;
                listRejectedRecipientErrMsg = null;
                strSendMsgsDoneErrMsg = String.Empty;
                return false;
            }
        }

        /// <summary>
        /// Each rejection adds one line, for example "- Problem when sending notification.
        /// Recipient x rejected: 550 ...".
        /// </summary>
        void moPop3Account_ESmtpRejectedRecipient(string strRecip, string strResp) {
            mlistRejectedRecipientErrMsg.Add(String.Format("- Problem when sending notification. Recipient {0} rejected: {1}",
                        strRecip, strResp));
        }

        void moPop3Account_ESendMsgDone(bool fOK, int intNb, string strServerResponse) {
            mSendResults.Add(new CSendResult(fOK, intNb, strServerResponse));
        }

        /// <summary>
        /// The final event ends the wait; an error text is built only when fOK is false, e.g.
        /// "(total sent: 3): ...".
        /// </summary>
        void moPop3Account_ESendMsgsDone(bool fOK, int intTotalSent, string strErrMsg) {
            if (!fOK) {
                mstrSendMsgsDoneErrMsg = string.Format("- Problem when sending notification. (total sent: {0}): {1}",
                            intTotalSent, strErrMsg);
            }
            mWaitforEventSendMessages.Set();
        }
    }
        #endregion
}
