/*
 * Runs one background send worker that takes queued SMTP messages one at a time and delivers each
 * either straight to the recipients' domain servers or through a relay server. The constructor
 * queues SendMsgs on the thread pool. That loop asks the EGetNextMessage subscriber for work and
 * passes each message to SendMsg, which picks a route with CheckHowToSend and keeps one relay
 * connection open across messages while the server and login stay the same. Results come back
 * through SendMailMsgDone, which stores per-recipient results on the message and then either
 * finishes it with a notification choice or freezes it for a later retry. moMsgToSend holds the
 * message in flight so the sync event handlers, subscribed only around each send, can read and
 * change it; logging, status, queue persistence and error flags all go through the shared
 * oclOutDeQs owner.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using AsyncClientServerLib.Message;
using langUt = GenUtilC;
using TalneFen;
using RenroLin;
using PmgResources.Properties;
using Lannetra.Config;


namespace Lannetra.Service.Tasks
{
	/// <summary>
	/// One instance per task number; it has no public methods, and after construction the only
	/// outside contact is EGetNextMessage and PIsBusy.
	/// </summary>
	public class oclOutDeQ
	{
		/// <summary>
		/// Caps how many recipient lines and bad-recipient error lines are written to the session
		/// log for one message.
		/// </summary>
		private const int SESSIONLOG_MaxRecips = 20;
		
		/// <summary>
		/// Captured on the thread that builds the object; the pool thread and each event handler
		/// put it back so resource strings come out in the same UI culture.
		/// </summary>
		private System.Globalization.CultureInfo mcurrCult = System.Threading.Thread.CurrentThread.CurrentUICulture;
		
		private int mintTaskNumber;
		private oclOutDeQs mOutDeQs;
		private oclOutgoing moOutgoing;
		private oclOptions moOptions;
		private oclSmtpAddresses moSmtpAddresses;
		private bool mfLicenseAllowsSSL;
		/// <summary>
		/// The message now being sent, set at the start of SendMsg; the event handlers read and
		/// change it, since their signatures carry no message.
		/// </summary>
		private oclQedSmtpMsg moMsgToSend;
		/// <summary>
		/// Decided in SmtpClientPrep: true only if tracing is configured, a file path is set and
		/// the trace file check passes.
		/// </summary>
		private bool mfSmtpTrace2;
		/// <summary>
		/// Time of the last progress status write, used to throttle EProgress output to at most one
		/// status line per second.
		/// </summary>
		private DateTime mLastProgress = DateTime.MinValue;
		
		public oclOutDeQ(oclOutDeQs oOutDeQs, oclPmgConfig oPmgConfig, int intTaskNumber)
		{
			mintTaskNumber = intTaskNumber;
			mOutDeQs = oOutDeQs;
			moOutgoing = oPmgConfig.POutgoing;
			moOptions = oPmgConfig.POptions;
			mfLicenseAllowsSSL = oPmgConfig.PLicensePmg.P_AllowSSL;
			moSmtpAddresses = oPmgConfig.PSmtpAddresses;
			PIsBusy = false;
			
			// The loop starts at once; if nobody has subscribed to EGetNextMessage yet it takes
			// the idle path, so the first message may wait up to one 10-second sleep.
			ThreadPool.QueueUserWorkItem(SendMsgs);
		}
		
        /// <summary>
        /// The subscriber hands back the next message for the given task number through the out
        /// parameter; null means there is nothing to send right now.
        /// </summary>
        public delegate void EventGetNextMessage(int intTaskNumber, out oclQedSmtpMsg oQedSmtpMsg);
		
		public event EventGetNextMessage EGetNextMessage;
		/// <summary>
		/// True while a message is being processed; set back to false each time the queue returns
		/// nothing.
		/// </summary>
		public bool PIsBusy { get; private set; }
		
		private void SendMsgs(object threadContext)
		{
			Thread.CurrentThread.CurrentUICulture = mcurrCult;
			
            // One client and one sync wrapper serve this task for its whole life, so trace and
            // option settings from SmtpClientPrep apply to every send.
            oclVBSmtpClient oSmtpClient = new oclVBSmtpClient();
            SmtpClientPrep(oSmtpClient);
			
			oclRebexSync oRebexSync = new oclRebexSync(oSmtpClient);
			// An empty strLastSmtpServer means no relay connection is open; the pair is updated by
			// SendMsg through ref parameters.
			string strLastSmtpServer = string.Empty;
			string strLastLogin = string.Empty;
			while (true) {
				oclQedSmtpMsg oMsg = null;
				if (EGetNextMessage != null) {
					EGetNextMessage(mintTaskNumber, out oMsg);
				}
				// Idle path: an open relay connection is closed before sleeping so it is not held
				// while the queue is empty.
				if (oMsg == null) {
					if (! string.IsNullOrEmpty(strLastSmtpServer)) {
						SmtpDisconnect(oRebexSync);
						strLastSmtpServer = string.Empty;
					}
					PIsBusy = false;
					bool fInitFalse;
					// The owner decides whether this worker should end; fInitFalse true is the
					// only way out of the loop and ends the pool work item.
					mOutDeQs.MCheckAllIdle(out fInitFalse);
					if (fInitFalse) break;
					Thread.Sleep(10000);
				} else {
					PIsBusy = true;
					SendMsg(oMsg, oSmtpClient, oRebexSync, ref strLastSmtpServer, ref strLastLogin);
				}
			}
		}
		
		/// <summary>
		/// Every path through here, including exceptions, ends by clearing P_BeingSent and calling
		/// MInitCountdown(false), so the message can be handed out again and the countdown is
		/// closed.
		/// </summary>
		private void SendMsg(oclQedSmtpMsg oQedMsg, oclVBSmtpClient oSmtpClient, oclRebexSync oRebexSync
			, ref string strLastSmtpServer, ref string strLastLogin)
		{
            string strSmtpServer;
            int intToPort;
			string strLogin;
			string strPwd;
			bool fAuth;
			oclVBSmtpClient.SSLOption enuSSLOption;
			
			// Stored so the sync event handlers can reach the message; it is not cleared after the
			// send.
			moMsgToSend = oQedMsg;
			
			try {
				// MInitCountdown is bracketed: true here, false in finally, and null from the
				// progress handler during transfer.
				mOutDeQs.MInitCountdown(true);
				
				HowToSend enuHowToSend = CheckHowToSend(oQedMsg
				    , out strSmtpServer, out intToPort, out strLogin, out strPwd
				    , out fAuth, out enuSSLOption);
				switch (enuHowToSend) {
						
					case HowToSend.Direct:
						// Direct sending opens its own connections, so any open relay connection
						// is dropped and forgotten first.
						if (! string.IsNullOrEmpty(strLastSmtpServer)) {
							SmtpDisconnect(oRebexSync);
							strLastSmtpServer = string.Empty;
						}
						SendMsgDirect(oQedMsg, oSmtpClient, oRebexSync, enuSSLOption);
						break;
						
					case HowToSend.ViaRelay:
						// A relay connection is reused only when both server and login match the
						// last one; for example the same server with a different login forces a
						// disconnect and a fresh login.
						if (! string.IsNullOrEmpty(strLastSmtpServer)) {
							if (! string.Equals(strLastSmtpServer, strSmtpServer) || ! string.Equals(strLastLogin, strLogin)) {
								SmtpDisconnect(oRebexSync);
								strLastSmtpServer = string.Empty;
							}
						}
						// Passed in true when a matching connection is already open, so
						// SendMsgViaRelay skips connecting; it comes back false whenever the
						// connection was lost or never made.
						bool fConnectionEstablished = ! string.IsNullOrEmpty(strLastSmtpServer);
						SendMsgViaRelay(oQedMsg, oSmtpClient, oRebexSync, ref fConnectionEstablished
						                , strSmtpServer, intToPort, strLogin, strPwd, fAuth, enuSSLOption);
						// Only a connection still alive after the send is remembered; otherwise
						// both values are cleared so the next relay message reconnects.
						if (fConnectionEstablished) {
							strLastSmtpServer = strSmtpServer;
							strLastLogin = strLogin;
						} else {
							strLastSmtpServer = string.Empty;
							strLastLogin = string.Empty;
						}
						break;
						
					// No route could supply a login, so the message is finished with an error
					// notification instead of being frozen for retry.
					case HowToSend.ErrorMissingCredentials:
						oQedMsg.P_Done = true;
						oQedMsg.P_ErrorInfo = "No SMTP login credentials available for sender";
						oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.Error;
						break;
				} // switch (enuHowToSend)
				
				// The queue is written after every routed outcome; the exception path below does
				// not write it.
				mOutDeQs.MWriteOutQXML(true);
				return;
				
			} catch (Exception ex) {
				AddToLog(Resources.GEN_Error + string.Format("SendMsg, unexpected error, ex: {0}" , langUt.oclUtilC.RemoveAllCrLf(ex.Message)), false, oclServiceMessage.MessageStyle.Error);
				
				mOutDeQs.PGenErrorOccurred = true;
				mOutDeQs.PSmtpErrorOccurred = true;
				
			} finally {
				mOutDeQs.MInitCountdown(false);
				oQedMsg.P_BeingSent = false;
			}
		}
		
		private void SendMsgViaRelay(oclQedSmtpMsg oQedMsg, oclVBSmtpClient oSmtpClient, oclRebexSync oRebexSync
		                             , ref bool fConnectionEstablished, string strSmtpServer, int intToPort, string strLogin, string strPwd, bool fAuth, oclVBSmtpClient.SSLOption enuSSLOption)
		{
			// strStep names the last stage reached and is put into the exception text in the
			// catch.
			string strStep = "before.conn";
			try {
				oQedMsg.P_fSendDirect = false;
				// Handlers are subscribed for this send only; the finally removes them, so they do
				// not pile up across messages.
				PrepRebexSyncEvents(oRebexSync, false, true);
				string strSyncMsg;
				if (! fConnectionEstablished) {
					// The login part of the connecting line is added only when a login name is
					// present.
					string strLoginLog = string.IsNullOrEmpty(strLogin) ? string.Empty : string.Format(Resources.OUTDEQ_Connect_Login, strLogin);
					
					string strConnecting = string.Format(Resources.OUTDEQ_Connecting, strSmtpServer, oclServiceData.MSslOptionForLog(enuSSLOption), strLoginLog);
					
					string strErrMsg;
					if (oRebexSync.M_Connect(moOutgoing.P_strHelo
					                         , strSmtpServer, intToPort, enuSSLOption, strLogin, strPwd, oclConfig.BoolToSmtpAuth(fAuth, moOutgoing.P_fUseCramMd5IfAvail), mOutDeQs.PConnectionTimeout
					                         , out strSyncMsg
					                         , out strErrMsg)) {
						strStep = "after.conn";
						// M_Connect can report success while the client is no longer connected;
						// that case is logged as a lost connection and fConnectionEstablished
						// stays false.
						if (oSmtpClient.P_IsConnected) {
							fConnectionEstablished = true;
							SmtpConnectDone(strConnecting, oSmtpClient, fAuth, strSyncMsg);
						} else {
							AddToLog(strConnecting, false, oclServiceMessage.MessageStyle.Error);
							AddToLog(Resources.GEN_Error + "Lost connection to SMTP relay server.", false, oclServiceMessage.MessageStyle.Error);
						}
						if (oclOptions.SSLCipher_ShowInSessionLog
						    && moOptions.PfDebug
						    && ! string.IsNullOrEmpty(oSmtpClient.PSmtpSSLConnectionInfo)) {
							AddToLog(Resources.GEN_Debug + string.Format("SSL Cipher: {0}", oSmtpClient.PSmtpSSLConnectionInfo), false, oclServiceMessage.MessageStyle.Debug);
						}
					} else {
						AddToLog(strConnecting, false, oclServiceMessage.MessageStyle.Error);
						AddToLog(Resources.GEN_Error + string.Format(Resources.OUTDEQ_ErrorConnectingToRelay, strErrMsg), false, oclServiceMessage.MessageStyle.Error);
						oQedMsg.P_LastTransientError = strErrMsg;
						
						// After a failed connect the wrapper is disconnected so the next attempt
						// starts from a closed state.
						SmtpDisconnect(oRebexSync);
					}
				} // if (fConnectionEstablished == false)
				
				// Without a connection the message is frozen with the fixed relay delay, and the
				// worker pauses 1 second with individual logins or 5 seconds otherwise before
				// taking the next message.
				if (! fConnectionEstablished) {
					TempErrorFreezeMsg(oQedMsg, false);
					
					if (moOutgoing.P_fDoIndividualLogin)
						Thread.Sleep(1000);
					else
						Thread.Sleep(5000);
					return;
				} // if (fConnectionEstablished == false)

				strStep = "before.prep";
				string[] arrRcptTo;
				// False means no recipients were pending; that method has already marked the
				// message done.
				if (! PrepArrRcptToCheckAndDisplay(oQedMsg, out arrRcptTo))
					return;
				strStep = "after.prep";
				
				// Chunking follows the setting only while the retry multiplier is 1 or 2; once
				// direct freezes have doubled it to 4 or more it is turned off.
				oSmtpClient.PfEnableChunking = (oQedMsg.P_intTempErrRetryFreezeMult <= 2 ? moOutgoing.P_fEnableChunking : false);
				
				string strMailFrom = strSendMailNextMsgAvoidEmptyReturnPath(oQedMsg);

				// DSN is passed by ref so the wrapper can change it; the value actually used
				// reaches the message through ESendMailStarted.
				short shortDSN = (short) moOutgoing.P_SmtpCliDSNDefault;
				// The out flag from M_Send is handed to SendMailMsgDone as the send result, and
				// when false the connection is dropped so the next message reconnects.
				if (oRebexSync.M_Send(oQedMsg.P_FileName, strMailFrom, arrRcptTo
				                      , moOutgoing.P_TimeoutAtTransferComplete
				                      , ref shortDSN
				                      , out strSyncMsg, out fConnectionEstablished)) {
					strStep = "after.send";
					SendMailMsgDone(oQedMsg, oSmtpClient, false, fConnectionEstablished, strSyncMsg);
					strStep = "after.send.done";
					if (! fConnectionEstablished) {
						SmtpDisconnect(oRebexSync);
						fConnectionEstablished = false;
					}
				} else {								
					AddToLog(Resources.GEN_Error + string.Format("sync {0}. Going to next message.", strSyncMsg), false, oclServiceMessage.MessageStyle.Error);
					mOutDeQs.PSmtpErrorOccurred = true;
				} // if (oRebexSync.M_Send(...))
				return;
				
			} catch (Exception ex) {
				AddToLog(Resources.GEN_Error + string.Format("Unexpected error in SendMsg({0}): {1}. Going to next message.", strStep, langUt.oclUtilC.RemoveAllCrLf(ex.Message)), false, oclServiceMessage.MessageStyle.Error);
				
				mOutDeQs.PGenErrorOccurred = true;
				mOutDeQs.PSmtpErrorOccurred = true;
				TempErrorFreezeMsg(oQedMsg, false);
				
			} finally {
				PrepRebexSyncEvents(oRebexSync, false, false);
			}
		}
		
		/// <summary>
		/// strLoginMethod is the sync message from M_Connect. When authentication was requested but
		/// P_AuthMethodUsed is 0 the connection is logged as done and followed by an authentication
		/// warning.
		/// </summary>
		private void SmtpConnectDone(string strConnectingTo
		                             , oclVBSmtpClient oSmtpClient, bool fAuth, string strLoginMethod)
		{
			if (fAuth) {
				if ((int) oSmtpClient.P_AuthMethodUsed > 0) {
					AddToLog(strConnectingTo + string.Format(Resources.OUTDEQ_Connect_AuthSuccessful, strLoginMethod), false, oclServiceMessage.MessageStyle.Success);
					SmtpConnect_SuppInfo(oSmtpClient);
				} else {
					AddToLog(strConnectingTo + Resources.GEN_Done, false, oclServiceMessage.MessageStyle.Success);
					SmtpConnect_SuppInfo(oSmtpClient);
					AddToLog(Resources.GEN_Warning + Resources.OUTDEQ_Connect_AuthFailed, false, oclServiceMessage.MessageStyle.Warning);
				}
			} else {
				AddToLog(strConnectingTo + Resources.GEN_Done, false, oclServiceMessage.MessageStyle.Success);
				SmtpConnect_SuppInfo(oSmtpClient);
			}
			// Writes the server's advertised maximum size into the shared outgoing settings, so
			// later readers of P_IspSizeLimit see the value from the most recent relay connect.
			moOutgoing.P_IspSizeLimit = oSmtpClient.PintMaxMessageSize;
			if (moOptions.PfDebug) {
				AddToLog(Resources.GEN_Debug + string.Format("ESMTP response: {0}", oSmtpClient.P_strEsmtpResponse.Replace(Environment.NewLine, " / ")), false, oclServiceMessage.MessageStyle.Debug);
			}
		}
		
		private void SmtpConnect_SuppInfo(oclVBSmtpClient oSmtpClient)
		{
			// Appends to the previous log line. Each part is empty when the server gave no size or
			// no DSN support, so with neither the text is "(, )".
			AddToLog(string.Format("({0}, {1})"
			                       , (oSmtpClient.PintMaxMessageSize > 0 ? string.Format("Max size: {0}"
			                                                                                    , langUt.oclUtilC.ShowSize(oSmtpClient.PintMaxMessageSize)) : string.Empty)
			                       , (oSmtpClient.PESMTP_DSN ? "DSN" : string.Empty)), true, oclServiceMessage.MessageStyle.Success);
		}									
		
		/// <summary>
		///     Envelope Reverse-Path redefinido, si el original está vacío (postmaster@), se sustituye la dirección en el header From suplantándola.
		/// </summary>
		/// <remarks></remarks>
		private string strSendMailNextMsgAvoidEmptyReturnPath(oclQedSmtpMsg oQedMsg)
		{
			string strMailFrom = oQedMsg.P_MailFrom;
			
			if (! moOutgoing.P_fAvoidEmptyReturnPath)
				return strMailFrom;
			
			string strWork = oQedMsg.P_MailFrom;
			// Only the first space-separated token is compared with "<>"; what Token leaves in
			// strWork is put back after the new address.
			strMailFrom = langUt.oclUtilC.Token(ref strWork, " ");
			if (string.Equals(strMailFrom, "<>")) {
				string strFrom4NoAnswer = oQedMsg.P_FromInMsg;
				strFrom4NoAnswer = GenUtilC.oclInetMail.PutSmtpAddressInBrackets(strFrom4NoAnswer);
				AddToLog(string.Format(Resources.OUTDEQ_EmptyMailFromChanged, strFrom4NoAnswer), false, oclServiceMessage.MessageStyle.Success);
				// The replacement is the From header address run through PutSmtpAddressInBrackets,
				// followed by a space and the remaining text when there is any.
				return strFrom4NoAnswer + (string.IsNullOrEmpty(strWork) ? string.Empty : " " + strWork);
			} else {
				return oQedMsg.P_MailFrom;
			}
		}
		
		/// <summary>
		/// Direct mode: the enuSSLOption argument is not used here; the TLS choice comes from
		/// SetSSLOption, and the domain-done handler is subscribed as well as the common ones.
		/// </summary>
		private void SendMsgDirect(oclQedSmtpMsg oQedMsg, oclVBSmtpClient oSmtpClient, oclRebexSync oRebexSync, oclVBSmtpClient.SSLOption enuSSLOption)
		{
			try {
				oQedMsg.P_fSendDirect = true;
				PrepRebexSyncEvents(oRebexSync, true, true);

				string[] arrRcptTo;
				if (! PrepArrRcptToCheckAndDisplay(oQedMsg, out arrRcptTo))
					return;
					
				// Same chunking rule as the relay path: it is used only while the retry multiplier
				// is at most 2.
				oSmtpClient.PfEnableChunking = (oQedMsg.P_intTempErrRetryFreezeMult <= 2 ? moOutgoing.P_fEnableChunking : false);
				
				oclVBSmtpClient.SSLOption strUsarTLC = SetSSLOption(oQedMsg);
			
				string strSyncMsg;
				short shortDSN = (short) moOutgoing.P_SmtpCliDSNDefault;
				// As on the relay path, the out connection flag becomes the send result passed to
				// SendMailMsgDone.
				if (oRebexSync.M_SendDirect(moOutgoing.P_strHelo
				                            , oQedMsg.P_FileName
				                            , oQedMsg.P_MailFrom, arrRcptTo, strUsarTLC
				                            , moOutgoing.P_TimeoutAtTransferComplete
				                            , ref shortDSN
				                            , out strSyncMsg, out bool fConnectionEstablished)) {
					SendMailMsgDone(oQedMsg, oSmtpClient, true, fConnectionEstablished, strSyncMsg);
				} else {
					AddToLog(Resources.GEN_Error + string.Format("/send direct sync {0}. Going to next message.", strSyncMsg), false, oclServiceMessage.MessageStyle.Error);
					mOutDeQs.PSmtpErrorOccurred = true;
				} // if (oRebexSync.M_Send(...))
				return;
				
			} catch (Exception ex) {
				AddToLog(Resources.GEN_Error + "Unexpected error" + string.Format(" in SendMsgDirect: {0}. Going to next message.", langUt.oclUtilC.RemoveAllCrLf(ex.Message)), false, oclServiceMessage.MessageStyle.Error);
				mOutDeQs.PSmtpErrorOccurred = true;
				mOutDeQs.PGenErrorOccurred = true;
				
				// Exceptions freeze the message with the fixed delay, so this path does not double
				// the retry multiplier.
				TempErrorFreezeMsg(oQedMsg, false);
			} finally {
				PrepRebexSyncEvents(oRebexSync, true, false);
			}
			return;
		}
		
		/// <summary>
		/// Turns the client's recipient outcome into message state. A true send result finishes the
		/// message. A false one goes to the direct or relay failure handler. Exceptions are
		/// rethrown with the step reached and end in the caller's catch.
		/// </summary>
		private void SendMailMsgDone(oclQedSmtpMsg oQedMsg, oclVBSmtpClient oSmtpClient, bool fSendDirect, bool fSendResult, string strErrMsg)
		{
			string strStep = "init";
			try {
				bool fGoodRecips = oSmtpClient.PHasValidRecips;
				bool fBadRecipsInSmtpClient = oSmtpClient.PHasInvalidRecips;
				string strGoodRecips = oSmtpClient.PstrValidRecipients;
				// Any accepted recipient resets the retry multiplier to 1, which also brings back
				// TLS and chunking on the next attempt.
				if (fGoodRecips) oQedMsg.P_intTempErrRetryFreezeMult = 1;
				
				strStep = "report.bad";
				bool fRcptSuccessful1stTime;
				// fRcptSuccessful1stTime is true only when this attempt gave the message its first
				// successful recipient, so counting and archiving happen once per message.
				SendMailDoneReportBadRecipients(oQedMsg, oSmtpClient, true, fGoodRecips, fBadRecipsInSmtpClient, strErrMsg, out fRcptSuccessful1stTime);
				strStep = "report.bad.after";
				
				// Bit 1 of the DSN options is the only bit tested here.
				bool fNotify = (moMsgToSend.P_intDsnOptions & 1) == 1;
			
				// A short notification is wanted when some recipient was accepted and either
				// submission notices are on or bit 1 was requested but the server has no DSN
				// support. Without one, a successful send notifies on rejected recipients and a
				// failed one on stored permanent errors.
				fNotify = (fGoodRecips && (moOutgoing.P_fNotifySubmission || (fNotify && !oSmtpClient.PESMTP_DSN)));
				if (! fNotify) {
					fNotify = (fSendResult ? fBadRecipsInSmtpClient : moMsgToSend.P_SmtpResultsCurrent_HasPermanentErrors);
					if (fNotify && moOutgoing.P_fSessionlog4AllSmtpErrors)
						mOutDeQs.PSmtpErrorOccurred = true;
				}

				if (fSendResult) {
					strStep = "result.true";
					if (fGoodRecips) {
						AddToLog(string.Format(Resources.OUTDEQ_MessageSent, oQedMsg.P_SizeToString), false, oclServiceMessage.MessageStyle.Success);
						mOutDeQs.MLogOutbound(mintTaskNumber, oclQedSmtpMsg.MCleanAddr(oQedMsg.P_MailFrom), strGoodRecips, oQedMsg.P_CompleteSubject, oQedMsg.P_Size);
						if (fRcptSuccessful1stTime)
							mOutDeQs.MIncrementSentMsgCount(oQedMsg.P_Size);
					}
				
					oQedMsg.P_Done = true;
					oQedMsg.P_SendNotification = fNotify ? oclQedSmtpMsg.Notification.Short : oclQedSmtpMsg.Notification.None;
					// Archiving is requested only on the first successful delivery and only when
					// an archive recipient is configured.
					oQedMsg.P_SendToArchive = fRcptSuccessful1stTime && moOutgoing.PArchiveToRecipient != null;
				} else {
					strStep = "result.false";
					if (fSendDirect) {
						SendMailMsgDoneNOKDirect(oQedMsg, fNotify, fGoodRecips, strGoodRecips, fRcptSuccessful1stTime);
					} else {
						SendMailMsgDoneNOKViaRelay(oQedMsg, oSmtpClient, strErrMsg);
					}
				}
			} catch (Exception ex) {
				throw new Exception(string.Format("SendMailMsgDone({0}, ex: {1}", strStep , langUt.oclUtilC.RemoveAllCrLf(ex.Message)));
			}
		}
		
		/// <summary>
		/// A failed direct send still logs and counts recipients that were accepted, then always
		/// freezes the message with the doubling delay; P_Done is not set here.
		/// </summary>
		private void SendMailMsgDoneNOKDirect(oclQedSmtpMsg oQedMsg, bool fNotify, bool fExGood, string strGoodRecips, bool fRcptSuccessful1stTime)
		{
			oQedMsg.P_SendNotification = fNotify ? oclQedSmtpMsg.Notification.Short : oclQedSmtpMsg.Notification.None;
		
			oQedMsg.P_SendToArchive = fRcptSuccessful1stTime && moOutgoing.PArchiveToRecipient != null;
		
			if (fExGood) {
				AddToLog(string.Format("[{0}] Message sent ({1}).", oQedMsg.P_FileKeyShort, oQedMsg.P_SizeToString), false, oclServiceMessage.MessageStyle.Success);
				mOutDeQs.MLogOutbound(mintTaskNumber, oclQedSmtpMsg.MCleanAddr(oQedMsg.P_MailFrom), strGoodRecips, oQedMsg.P_CompleteSubject, oQedMsg.P_Size);
				if (fRcptSuccessful1stTime)
					mOutDeQs.MIncrementSentMsgCount(oQedMsg.P_Size);
			}
			TempErrorFreezeMsg(oQedMsg, true);
		}
		
		private void SendMailMsgDoneNOKViaRelay(oclQedSmtpMsg oQedMsg, oclVBSmtpClient oSmtpClient, string strErrMsg)
		{
			bool fPErmanentError;
			// The reply code is read from the server's last response, not from strErrMsg.
			int intReplyCode4xx = GenUtilC.oclInetMail.GetReplyCode(oSmtpClient.P_strServerResponse, out fPErmanentError);
			string strErrDesc;
			switch (intReplyCode4xx) {
				// Only 552 builds a description: the size-limit text, plus the server's maximum
				// when it is known, and two line breaks.
				case 552:			// 552 Message size exceeds fixed maximum message size [SIZE parameter]
					strErrDesc = Resources.OUTDEQ_Err_SizeLimit;
					if (oSmtpClient.PintMaxMessageSize > 0) {
						strErrDesc += string.Format("of {0}", langUt.oclUtilC.ShowSize(oSmtpClient.PintMaxMessageSize));
					}
					strErrDesc += (".\r\n\r\n");
					break;
				case 421:
				case 451:
				case 452:
					strErrDesc = string.Empty;
					break;
				case 500:
				case 501:
					strErrDesc = string.Empty;
					break;
				default:
					strErrDesc = string.Empty;
					break;
			} // Select Case intReplyCode4xx
			
			// fNotifyNow is the opposite of the permanent flag from GetReplyCode; when true the
			// message is finished with an error notification, otherwise it is frozen.
			bool fNotifyNow = fPErmanentError == false;
			
			AddToLog(Resources.GEN_Error + string.Format(Resources.OUTDEQ_Relay_MsgNotSent, strErrMsg
			                                                                      , fNotifyNow ? Resources.OUTDEQ_Relay_SenderNotified : string.Empty), false, oclServiceMessage.MessageStyle.Error);
			oQedMsg.P_LastTransientError = oSmtpClient.P_strServerResponse;

			if (fNotifyNow) {
				oQedMsg.P_Done = true;
				oQedMsg.P_ErrorInfo = strErrDesc;
				oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.Error;
			} else
				TempErrorFreezeMsg(oQedMsg, false);
		}
		

		
		/// <summary>
		/// Direct mode multiplies the base minutes (5 when the setting is 0 or less) by the retry
		/// multiplier and then doubles it up to 16: with base 5 the waits go 5, 10, 20, 40, 80,
		/// then stay at 80. Relay mode waits the base minutes, with at least 1, and leaves the
		/// multiplier alone.
		/// </summary>
		private void TempErrorFreezeMsg(oclQedSmtpMsg oQedMsg, bool fSendDirect)
		{
			int intTotMins = moOutgoing.P_lngTempErrorFreeze_minutes;
			if (fSendDirect) {
				if (intTotMins <= 0) intTotMins = 5;
				oQedMsg.P_FreezeUntil = DateTime.Now + (new TimeSpan(0, intTotMins * oQedMsg.P_intTempErrRetryFreezeMult, 0));
				if (oQedMsg.P_intTempErrRetryFreezeMult < 16) oQedMsg.P_intTempErrRetryFreezeMult *= 2;
			} else {
				if (intTotMins <= 1) intTotMins = 1;
				oQedMsg.P_FreezeUntil = DateTime.Now + (new TimeSpan(0, intTotMins, 0));
			}
			// The new freeze time is persisted immediately.
			mOutDeQs.MWriteOutQXML(false);
		}
		

		/// <summary>
		/// Logs the envelope sender, works out which recipients are still pending, and logs them
		/// with the subject. It returns false and finishes the message with an error when none are
		/// pending. Exceptions are rethrown with the step reached.
		/// </summary>
		private bool PrepArrRcptToCheckAndDisplay(oclQedSmtpMsg oQedMsg, out string[] arrRcptTo)
		{
			string strStep = "init";
			try {
		    	AddToLog(string.Format(Resources.OUTDEQ_MailFrom, oQedMsg.P_FileKeyShort, oQedMsg.P_MailFrom, oQedMsg.P_SizeToString, oQedMsg.P_DateQueued), false, oclServiceMessage.MessageStyle.Success);
		    	bool fArrOutEmpty;
		    	arrRcptTo = ExtractRcptsToDo(oQedMsg, out fArrOutEmpty);
		    	
		    	if (fArrOutEmpty) {
		    		strStep = "arr.empty";
		    		if (moOptions.PfDebug) {
						AddToLog(Resources.GEN_Debug + Resources.GEN_Error + "Found message to send with no pending Recipients to send it to. The message status has been set to 'Done'.", false, oclServiceMessage.MessageStyle.Debug);
						mOutDeQs.PGenErrorOccurred = true;
					}

					oQedMsg.P_Done = true;
					oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.Error;
					// P_ErrorInfo is set to empty when null so the explanation can be appended to
					// any earlier error text.
					if (oQedMsg.P_ErrorInfo == null) oQedMsg.P_ErrorInfo = string.Empty;
					oQedMsg.P_ErrorInfo += " - Inconsistent message status: Found message with no pending Recipients to send it to. You may need to resend the message.";
		    		return false;
		    	}
		    	
		    	strStep = "arr.notempty";
		    	int intRcptToLogged = 0;
		    	foreach (string strRcptTo in arrRcptTo) {
		    		intRcptToLogged ++;
		    		// Recipients are logged one per line up to about SESSIONLOG_MaxRecips; after
		    		// that one summary line with a count is written and the loop stops.
		    		if (intRcptToLogged <= SESSIONLOG_MaxRecips || intRcptToLogged == arrRcptTo.Length - 1) {
		    			AddToLog(string.Format(Resources.OUT_RcptTo, oclQedSmtpMsg.MCleanAddr(strRcptTo)), false, oclServiceMessage.MessageStyle.Success);
					} else {
		    			AddToLog(string.Format(Resources.OUT_RcptTo_More, arrRcptTo.Length - intRcptToLogged), false, oclServiceMessage.MessageStyle.Success);
		    			break;
		    		}
		    	}
		    	AddToLog(string.Format(Resources.OUT_Subject, oQedMsg.P_CompleteSubject), false, oclServiceMessage.MessageStyle.Success);
		    	return true;
		    } catch (Exception ex) {
		    	throw new Exception(string.Format("PrepArrRcptToCheckAndDisplay({0}), ex: {1}", strStep, langUt.oclUtilC.RemoveAllCrLf(ex.Message)));
			}
		}
		
		/// <summary>
		/// TLS is used for direct sends only when the setting, apart from certificate validation,
		/// maps to Ssl, the license allows SSL, and the retry multiplier is still 1 or 2. Every
		/// other case returns Off, and a license refusal also sets the SMTP error flag.
		/// </summary>
		private oclVBSmtpClient.SSLOption SetSSLOption(oclQedSmtpMsg oQedMsg)
		{
			if (oclConfig.SslOptionWithoutCertifValidation(moOutgoing.P_enuUseSSL) == oclVBSmtpClient.SSLOption.Ssl) {
				if (mfLicenseAllowsSSL) {
					if (oQedMsg.P_intTempErrRetryFreezeMult <= 2) {
						return oclVBSmtpClient.SSLOption.Ssl;
					} else {
						if (moOptions.PfDebug) {
							AddToLog(Resources.GEN_Debug + "Disabled TLS after 2nd retry", false, oclServiceMessage.MessageStyle.Debug);
						}
						return oclVBSmtpClient.SSLOption.Off;
					}
				} else {
					AddToLog(Resources.GEN_Error + Resources.GEN_Debug + Resources.OUTDEQ_SslNotAllowed, false, oclServiceMessage.MessageStyle.Debug);
					mOutDeQs.PSmtpErrorOccurred = true;
					return oclVBSmtpClient.SSLOption.Off;
				}
			} else {
				return oclVBSmtpClient.SSLOption.Off;
			}
		}
		
		/// <summary>
		/// Copies the client's per-recipient results onto the message and merges them into the full
		/// result list. It also reports whether this attempt produced the message's first success.
		/// When some recipients were rejected, their errors are logged, with a permanent reply
		/// shown as a warning and a temporary one as an error.
		/// </summary>
		private bool SendMailDoneReportBadRecipients(oclQedSmtpMsg oQedMsg, oclVBSmtpClient oSmtpClient
		                                             , bool fSendDirectMode, bool fExGood, bool fExBad, string strErrMsg, out bool fRcptSuccessful1stTime)
		{
			string strStep = "init";
			try {
				// Read before UpdateRcptToResults so the before and after success states can be
				// compared.
				bool fSmtpResultHasAtLeast1Successful = oQedMsg.P_SmptResultHasAtLeast1Successful;
				
				strStep = "notify";
				moMsgToSend.P_RcptToResult2Notify = new List<string>(oSmtpClient.ParrRctpToResults);
				strStep = "updateresults";

				UpdateRcptToResults(oQedMsg);
				fRcptSuccessful1stTime = ! fSmtpResultHasAtLeast1Successful && oQedMsg.P_SmtpResult2NotifyHasAtLeast1Successful;

				bool fDisableSmtpErrExplain = false;
				
				strStep = "log";
				if (fExBad) {
					string strSome = fExGood ? Resources.GEN_Some : Resources.GEN_All;
					AddToLog(Resources.GEN_Error + string.Format(Resources.OUTDEQ_Err_Protocol, strSome, (string.IsNullOrEmpty(strErrMsg) ? string.Empty : " (" + strErrMsg + ")")), false, oclServiceMessage.MessageStyle.Error);
					
					int intLogged = 0;
					for (int intBadOne = 0; intBadOne < oQedMsg.P_RcptTo2Notify.Count; intBadOne++) {
						// Error lines continue while intLogged is at most SESSIONLOG_MaxRecips, so
						// up to 21 are written before the hidden-messages line ends the loop.
						if (intLogged <= SESSIONLOG_MaxRecips) {
							bool fReplyCodePermanent;
							if (! oclQedSmtpMsg.MSmtpResultOK(oQedMsg.P_RcptToResult2Notify[intBadOne], out fReplyCodePermanent)) {
								AddToLog(string.Format(Resources.OUTDEQ_Err_ServerResponse, oQedMsg.P_RcptTo2Notify[intBadOne], langUt.oclUtilC.RemoveAllCrLf(oQedMsg.P_RcptToResult2Notify[intBadOne])), false, fReplyCodePermanent ? oclServiceMessage.MessageStyle.Warning : oclServiceMessage.MessageStyle.Error);
								// On relay sends a 554 reply sets the SMTP error flag once; after
								// it is set the check is skipped for later recipients.
								if (!fSendDirectMode && ! mOutDeQs.PSmtpErrorOccurred) {
									if (SmtpErrorIsAccessDenied(oQedMsg.P_RcptToResult2Notify[intBadOne])) {
										mOutDeQs.PSmtpErrorOccurred = true;
									}
								}
								fDisableSmtpErrExplain = true;
								intLogged ++;
							}
						} else {
							AddToLog("More SMTP error messages for other Recipients have been hidden", false, oclServiceMessage.MessageStyle.Error);
							break;
						}
					}
				}
				return fDisableSmtpErrExplain;
			} catch (Exception ex) {
				throw new Exception(string.Format("ReportBadRecips ({0}), ex: {1}", strStep, langUt.oclUtilC.RemoveAllCrLf(ex.Message)));
			}
		}

		/// <summary>
		/// Only reply code 554 counts as access denied; the permanent flag is not used.
		/// </summary>
		private bool SmtpErrorIsAccessDenied(string strErrMsg)
		{
			bool fPermanentError;
			int intReplyCode = GenUtilC.oclInetMail.GetReplyCode(strErrMsg, out fPermanentError);
			return intReplyCode == 554;
		}
		
		/// <summary>
		/// Runs under a lock on the message. It resizes P_RcptToResult to match P_RcptTo when
		/// needed, filling it with nulls, then walks P_RcptTo in order and matches it against
		/// P_RcptTo2Notify as an ordered subsequence. Example: recipients [a, b, c] with pending
		/// [b, c] and results ["", "550 x"] give b "250" and c "550 x", and a is unchanged.
		/// </summary>
		private void UpdateRcptToResults(oclQedSmtpMsg oQedMsg)
		{
			lock (oQedMsg) {
				if (oQedMsg.P_RcptToResult == null || oQedMsg.P_RcptToResult.Count != oQedMsg.P_RcptTo.Count) {
					oQedMsg.P_RcptToResult = new List<string>(new string[oQedMsg.P_RcptTo.Count]);
				}
				int intBadOne = 0;
				for (int intRcptToNumber = 0; intRcptToNumber <= oQedMsg.P_RcptTo.Count - 1; intRcptToNumber++) {
					if (string.Equals(oQedMsg.P_RcptTo[intRcptToNumber], oQedMsg.P_RcptTo2Notify[intBadOne], StringComparison.InvariantCulture)) {
						// An empty client result counts as accepted and is stored as "250" in both
						// lists.
						if (string.IsNullOrEmpty(oQedMsg.P_RcptToResult2Notify[intBadOne])) {
							oQedMsg.P_RcptToResult[intRcptToNumber] = 250.ToString();
							oQedMsg.P_RcptToResult2Notify[intBadOne] = oQedMsg.P_RcptToResult[intRcptToNumber];
						} else {
							oQedMsg.P_RcptToResult[intRcptToNumber] = oQedMsg.P_RcptToResult2Notify[intBadOne];
						}
						
						// The pending index stops at its last entry, so later recipients are still
						// compared with that last pending address.
						if (intBadOne < oQedMsg.P_RcptToResult2Notify.Count - 1) intBadOne++;
					} // if RcptToResult matches RcptTo
				} // For intRcptToNumber
			} // SyncLock
		}
		
		/// <summary>
		/// Subscribes the shared handlers, plus the domain-done handler in direct mode, or removes
		/// them. Each removal is wrapped on its own so one failure does not leave the others
		/// attached.
		/// </summary>
		private void PrepRebexSyncEvents(oclRebexSync oRebexSync, bool fSendDirect, bool fSubscribe)
		{
			if (fSubscribe) {
				oRebexSync.ESendMailStarted += moRebexSync_ESendMailStarted;
				oRebexSync.EDebugMsg += moRebexSync_EDebugMsg;
				oRebexSync.EProgress += moRebexSync_EProgress;
				oRebexSync.ERewriteMailHeaders += moRebexSync_ERewriteMailHeaders;
				
				if (fSendDirect) {
					oRebexSync.ESendDirectDomainDone += moRebexSync_ESendDirectDomainDone;
				}
			} else {
				try {oRebexSync.ESendMailStarted -= moRebexSync_ESendMailStarted;} catch (Exception) {}
				try {oRebexSync.EDebugMsg -= moRebexSync_EDebugMsg;} catch (Exception) {}
				try {oRebexSync.EProgress -= moRebexSync_EProgress;} catch (Exception) {}
				try {oRebexSync.ERewriteMailHeaders -= moRebexSync_ERewriteMailHeaders;} catch (Exception) {}
				
				if (fSendDirect) {
					try {oRebexSync.ESendDirectDomainDone -= moRebexSync_ESendDirectDomainDone;} catch (Exception) {}
				}
			}
		}
		
		/// <summary>
		/// Stores the DSN options the wrapper actually used on the message in flight and persists
		/// the queue; SendMailMsgDone later tests bit 1 of this value.
		/// </summary>
		private void moRebexSync_ESendMailStarted(short shortDSN)
		{
			moMsgToSend.P_intDsnOptions = shortDSN;
			mOutDeQs.MWriteOutQXML(false);
		}
		
		/// <summary>
		/// Logs the outcome for each destination domain of a direct send, and only while a message
		/// is set. Any exception is swallowed so the send is not interrupted.
		/// </summary>
		private void moRebexSync_ESendDirectDomainDone(string strDomain, string strSmtpServer4Domain, bool fSuccess)
		{
			try {
				Thread.CurrentThread.CurrentUICulture = mcurrCult;
				if (moMsgToSend != null) {
					AddToLog(string.Format(Resources.OUTDEQ_DomainDone, strDomain, strSmtpServer4Domain, fSuccess ? Resources.GEN_Success : Resources.GEN_Failed), false, fSuccess ? oclServiceMessage.MessageStyle.Success : oclServiceMessage.MessageStyle.Error);
				}
			} catch (Exception) {}
		}

		/// <summary>
		/// Called by the wrapper so the envelope sender and From header can be changed in place
		/// through ref parameters. Its stages are unique-tag removal on the envelope, out-of-office
		/// anonymizing, unique-tag removal on the From header, and real-name rewrite. Each stage
		/// has its own try, so a failure logs, sets the SMTP error flag and lets the later stages
		/// run.
		/// </summary>
		private void moRebexSync_ERewriteMailHeaders(ref string strEnvelopeFrom, ref bool fEnvelopeFromModified, ref string strFromHeaderAddr, ref string strFromHeaderDisplayName, ref bool fFromHeaderModified, ref string strReplaceInHdrs, ref string strNewValInHdrs)
		{
			Thread.CurrentThread.CurrentUICulture = mcurrCult;
			
			// Envelope MAIL FROM:
			try {
				string strAddrOut = GenUtilC.oclInetMail.RemoveBrackets(strEnvelopeFrom);
				string strAddrOrig = strAddrOut;
				// An empty result means CheckMakeUniqueTag made no change; otherwise the bare
				// address is replaced inside the original envelope string, brackets and all,
				// without regard to case.
				string strMakeUniqueTagRes = GenUtilC.oclInetMail.CheckMakeUniqueTag(moOutgoing.P_strUniqueAddressTag, ref strAddrOut) ? strAddrOut : string.Empty;
				if (! string.IsNullOrEmpty(strMakeUniqueTagRes)) {
					strEnvelopeFrom = GenUtilC.oclUtilC.ReplaceCaseInsensitive(strEnvelopeFrom, strAddrOrig, strMakeUniqueTagRes);
					fEnvelopeFromModified = true;
				}
			} catch (Exception ex) {
				AddToLog(Resources.GEN_Error + ": Make-unique-tag check in Envelope MAIL FROM: " + langUt.oclUtilC.RemoveAllCrLf(ex.Message), false, oclServiceMessage.MessageStyle.Error);
				mOutDeQs.PSmtpErrorOccurred = true;
			}
                
			if (moOutgoing.P_OofMakeAnonymous) {
				try {
					// The subject is checked against the configured out-of-office prefixes. On a
					// match the envelope, the message's own P_MailFrom and, when present, the From
					// header address are all anonymized.
					if (CheckIfOofReply(moMsgToSend.P_MessageSubject)) {
						strEnvelopeFrom = "<>";
						fEnvelopeFromModified = true;
						if (! string.IsNullOrEmpty(strFromHeaderAddr)) {
							MakeFromAnonymous(ref strFromHeaderAddr);
							fFromHeaderModified = true;
						}
						moMsgToSend.P_MailFrom = "<>";
						AddToLog(Resources.OUTDEQ_OofAddressRemoved, false, oclServiceMessage.MessageStyle.Success);
					}
				} catch (Exception ex) {
					AddToLog(Resources.GEN_Error + ": Out-Of-Office reply check: " + langUt.oclUtilC.RemoveAllCrLf(ex.Message), false, oclServiceMessage.MessageStyle.Error);
					mOutDeQs.PSmtpErrorOccurred = true;
				}
			}

			// Header FROM:
			string strFromHeaderAddr_UniqueTag = strFromHeaderAddr;
			// Keeps the From address before and after the unique-tag check; the second stays empty
			// when nothing changed.
			string strFromHeaderAddr_UniqueTag2 = string.Empty;
			try {
				if (GenUtilC.oclInetMail.CheckMakeUniqueTag(moOutgoing.P_strUniqueAddressTag, ref strFromHeaderAddr)) {
					strFromHeaderAddr_UniqueTag2 = strFromHeaderAddr;
					fFromHeaderModified = true;
					if (moOptions.PfDebug) {
						AddToLog(Resources.GEN_Debug + string.Format("Replaced Make-Unique-Tag (FROM: header): {0} => {1}", strFromHeaderAddr_UniqueTag, strFromHeaderAddr_UniqueTag2), false, oclServiceMessage.MessageStyle.Debug);
					}
				}
			} catch (Exception ex) {
				AddToLog(Resources.GEN_Error + ": Check Make-Unique-Tag in From: header: " + langUt.oclUtilC.RemoveAllCrLf(ex.Message), false, oclServiceMessage.MessageStyle.Error);
				mOutDeQs.PSmtpErrorOccurred = true;
			}

			try {
				if (moOutgoing.P_fRewriteRealNames && moSmtpAddresses != null && moSmtpAddresses.PList.Count > 0) {
					// Real-name rewrite runs only when enabled and when the address list has
					// entries; both address forms are given so a lookup can fall back.
					if (RewriteRealName(strFromHeaderAddr_UniqueTag, ref strFromHeaderDisplayName, strFromHeaderAddr_UniqueTag2)) {
						fFromHeaderModified = true;
						
						if (moOptions.PfDebug) {
							AddToLog(Resources.GEN_Debug + string.Format("Rewrite real name in FROM: header: {0}", strFromHeaderDisplayName), false, oclServiceMessage.MessageStyle.Debug);
						}
					}
				}
			} catch (Exception ex) {
				AddToLog(Resources.GEN_Error + ": Rewrite real name in FROM: header: " + langUt.oclUtilC.RemoveAllCrLf(ex.Message), false, oclServiceMessage.MessageStyle.Error);
				mOutDeQs.PSmtpErrorOccurred = true;
			}
			// When the tag was removed, the old and new From addresses are returned through the
			// last two ref parameters.
			if (! string.IsNullOrEmpty(strFromHeaderAddr_UniqueTag2)) {
				strReplaceInHdrs = strFromHeaderAddr_UniqueTag;
				strNewValInHdrs = strFromHeaderAddr_UniqueTag2;
			}
		}
		
		/// <summary>
		/// Each progress call passes null to MInitCountdown, while the status line is written at
		/// most once a second.
		/// </summary>
		private void moRebexSync_EProgress(int intBytesSent)
		{
			try {
				Thread.CurrentThread.CurrentUICulture = mcurrCult;
				
				mOutDeQs.MInitCountdown(null);
				if (DateTime.Now - mLastProgress >= new TimeSpan(0, 0, 1)) {
					WriteStatus(Resources.OUTDEQ_Status + @" " + langUt.oclUtilC.ShowSize(intBytesSent));
					mLastProgress = DateTime.Now;
				}
			} catch (Exception) {}
		}
		
		/// <summary>
		/// Messages always show when fAlways is set, labelled as error or warning by fSetErrFlag;
		/// otherwise they show only in debug mode. The SMTP error flag is set only when both
		/// fAlways and fSetErrFlag are true.
		/// </summary>
		private void moRebexSync_EDebugMsg(string strDebugText, bool fAlways, bool fSetErrFlag)
		{
			try {
				Thread.CurrentThread.CurrentUICulture = mcurrCult;
				
				if (moOptions.PfDebug | fAlways) {
					string strDebugLabel;
					oclServiceMessage.MessageStyle messDebugStyle;
					if (fAlways) {
						strDebugLabel = fSetErrFlag ? Resources.GEN_Error : Resources.GEN_Warning;
						messDebugStyle = fSetErrFlag ? oclServiceMessage.MessageStyle.Error : oclServiceMessage.MessageStyle.Warning;
					} else {
						strDebugLabel = Resources.GEN_Debug;
						messDebugStyle = oclServiceMessage.MessageStyle.Debug;
					}
					AddToLog(strDebugLabel + strDebugText, false, messDebugStyle);
					if (fAlways & fSetErrFlag) {
						mOutDeQs.PSmtpErrorOccurred = true;
					}
				}
			} catch (Exception) {}
		}
		
		/// <summary>
		/// With an empty MAIL FROM the relay is chosen by the From header address, and null is
		/// returned when that is empty too; otherwise the envelope sender chooses it.
		/// </summary>
		public static oclSmtpRelay MGetRelayEvenForEmptyReturnPath(oclOutgoing oOutgoing, oclQedSmtpMsg oQedMsg)
		{
			string strMailFrom;
			if (oQedMsg.MHasMailFromEmpty(out strMailFrom)) {
				string strFromHeaderEvenForEmpty = oQedMsg.P_FromInMsg;
				if (string.IsNullOrEmpty(strFromHeaderEvenForEmpty)) return null;
				return oOutgoing.P_SmtpRelays.M_GetRelay(strFromHeaderEvenForEmpty);
			} else {
				return oOutgoing.P_SmtpRelays.M_GetRelay(oQedMsg.P_MailFrom);
			}
		}

		private enum HowToSend
		{
			Direct,
			ViaRelay,
			ErrorMissingCredentials
		}
		
		/// <summary>
		/// Order of choice: the alternate server when there are too many recipients, then a relay
		/// matched to the sender, then direct sending if enabled, and last the default relay.
		/// ErrorMissingCredentials comes back only when a sender-credential login is needed and no
		/// account is found.
		/// </summary>
		private HowToSend CheckHowToSend(oclQedSmtpMsg oQedMsg, out string strSmtpServer, out int intToPort, out string strLogin, out string strPwd, out bool fAuth, out oclVBSmtpClient.SSLOption enuSSL)
		{
			if (SwitchToAlt(oQedMsg)) {
				strSmtpServer = moOutgoing.P_strSendTo2;
				intToPort = moOutgoing.P_intSendToPort;
				strLogin = moOutgoing.P_strUsername2;
				strPwd = moOutgoing.P_strPassword2;
				fAuth = moOutgoing.P_fAuthLogin2;
				enuSSL = moOutgoing.P_enuUseSSL2;
				return HowToSend.ViaRelay;
			} else if (moOutgoing.P_SmtpRelays != null && moOutgoing.P_SmtpRelays.PList != null && moOutgoing.P_SmtpRelays.PList.Count > 0) {
				oclSmtpRelay sr = MGetRelayEvenForEmptyReturnPath(moOutgoing, oQedMsg);
				if (sr != null) {
					strSmtpServer = sr.P_Server;
					intToPort = sr.P_Port;
					enuSSL = sr.P_enumSslOption;

					// Single uses the relay's own login. WithSendersCreds needs an account found
					// for the sender within the relay's domain. Any other value connects without
					// authentication.
					switch (sr.P_DoLogin) {
						case oclSmtpRelay.DoLogin.Single:
							strLogin = sr.P_Login;
							strPwd = sr.P_Pwd;
							fAuth = true;
							break;
						case oclSmtpRelay.DoLogin.WithSendersCreds:
							oclPop3Account oLogin = SmtpConnectGetPop3Account(oQedMsg, sr.P_Domain);
							if (oLogin == null) {
								strLogin = string.Empty;
								strPwd = string.Empty;
								fAuth = false;
								return HowToSend.ErrorMissingCredentials;
							} else {
								strLogin = oLogin.PPop3UserName;
								strPwd = oLogin.PPop3Password;
								fAuth = true;
							}
							break;
						default:
							strLogin = string.Empty;
							strPwd = string.Empty;
							fAuth = false;
							break;
					}
					return HowToSend.ViaRelay;
				}
			}
			
			if (moOutgoing.P_SendDirect) {
				strSmtpServer = string.Empty;
				strLogin = string.Empty;
				strPwd = string.Empty;
				enuSSL = moOutgoing.P_enuUseSSL;
				// Direct sends always start from the default plain SMTP port, whatever the SSL
				// option is.
				intToPort = oclConfig.DefaultPort(oclVBSmtpClient.SSLOption.Off, oclConfig.oeMailProtocol.SMTP);
				fAuth = false;
				return HowToSend.Direct;
			} else {
				strSmtpServer = moOutgoing.P_strSendTo;
				enuSSL = moOutgoing.P_enuUseSSL;
				intToPort = moOutgoing.P_intSendToPort;
				fAuth = moOutgoing.P_fAuthLogin;
				
				if (fAuth) {
					// With individual logins, the sender's account is required; when none is found
					// control drops through to the missing-credentials return at the end.
					if (moOutgoing.P_fDoIndividualLogin) {
						oclPop3Account oLogin = SmtpConnectGetPop3Account(oQedMsg, string.Empty);
						if (oLogin != null) {
							strLogin = oLogin.PPop3UserName;
							strPwd = oLogin.PPop3Password;
							return HowToSend.ViaRelay;
						}
					} else {
						strLogin = moOutgoing.P_strUsername;
						strPwd = moOutgoing.P_strPassword;
						return HowToSend.ViaRelay;
					}
				} else {
					strLogin = string.Empty;
					strPwd = string.Empty;
					return HowToSend.ViaRelay;
				}
			}
				
			strLogin = string.Empty;
			strPwd = string.Empty;
			return HowToSend.ErrorMissingCredentials;
		}
		
		private bool SwitchToAlt(oclQedSmtpMsg oQedMsg)
		{
			// A threshold of 0 turns the switch off; otherwise it needs strictly more recipients,
			// for example 51 with a threshold of 50.
			if (moOutgoing.P_lngSwitchToAltForRecips == 0) return false;
			if (oQedMsg.P_RcptTo == null) return false;
			return oQedMsg.P_RcptTo.Count > moOutgoing.P_lngSwitchToAltForRecips;
		}

		/// <summary>
		/// Finds the login account in three steps: the account of the envelope sender, then that of
		/// the From header address, then the first principal address whose credentials are OK. When
		/// strDomainSelection is set, that last step only accepts addresses ending in "@" plus that
		/// domain, in any case. It returns null when every step fails.
		/// </summary>
		private oclPop3Account SmtpConnectGetPop3Account(oclQedSmtpMsg oQedMsg, string strDomainSelection)
		{
			
			oclPop3Account oLogin = null;
			
			string strMailFrom;
			if (! oQedMsg.MHasMailFromEmpty(out strMailFrom)) {
				oclSmtpAddress oEnvFrom = moSmtpAddresses.FindItem(strMailFrom);
				if (oEnvFrom != null) oLogin = oEnvFrom.P_SmtpLoginPop3Account;
			}
			
			if (oLogin == null) {
				string strHeaderFrom = oQedMsg.P_FromInMsg;
				oclSmtpAddress oHeaderFrom = moSmtpAddresses.FindItem(strHeaderFrom);
				if (oHeaderFrom != null) oLogin = oHeaderFrom.P_SmtpLoginPop3Account;
			}
			
			if (oLogin == null) {
				foreach (oclSmtpAddress oAddress in moSmtpAddresses.PList) {
					if (oAddress.P_fIsPrincipalSmtpAddress && oAddress.P_SmtpCredStatus == oclSmtpAddress.SmtpCred.OK) {
						if (string.IsNullOrEmpty(strDomainSelection) == false) {
							if (oAddress.P_strSmtpAddress.EndsWith("@" + strDomainSelection, StringComparison.InvariantCultureIgnoreCase) == false) {
								continue;
							}
						}
						oLogin = oAddress.P_SmtpLoginPop3Account;
						break;
					}
					
				}
			}
			
			return oLogin;
		}
		
		/// <summary>
		/// Errors reported by M_Disconnect are logged only in debug mode; exceptions are always
		/// logged and set both error flags.
		/// </summary>
		private bool SmtpDisconnect(oclRebexSync oRebexSync)
		{
			try {
				string strErrMsg;
				if (oRebexSync.M_Disconnect(out strErrMsg)) {
					if (moOptions.PfDebug) {
						AddToLog(Resources.GEN_Debug + "Disconnected from SMTP server.", false, oclServiceMessage.MessageStyle.Debug);
					}
					return true;
				} else {
					if (moOptions.PfDebug) {
						AddToLog(Resources.GEN_Debug + Resources.GEN_Error + string.Format("Error disconecting from SMTP server: {0}", langUt.oclUtilC.RemoveAllCrLf(strErrMsg)), false, oclServiceMessage.MessageStyle.Debug);
					}
					return false;
				}
			} catch (Exception ex) {
				AddToLog(Resources.GEN_Error + string.Format("Unexpected error disconecting from SMTP server, ex: {0}", langUt.oclUtilC.RemoveAllCrLf(ex.Message)), false, oclServiceMessage.MessageStyle.Error);
				mOutDeQs.PGenErrorOccurred = true;
				mOutDeQs.PSmtpErrorOccurred = true;
				return false;
			}
		}
		
		/// <summary>
		/// With no stored results every recipient is pending and P_RcptTo2Notify points at the same
		/// list as P_RcptTo. Otherwise results are read by index alongside P_RcptTo, and a
		/// recipient is pending when its result is empty or GetReplyCode flags it as permanent.
		/// </summary>
		private static string[] ExtractRcptsToDo(oclQedSmtpMsg oQedMsg, out bool fArrOutEmpty)
		{
			if (oQedMsg.P_RcptToResult == null || oQedMsg.P_RcptToResult.Count == 0) {
				fArrOutEmpty = false;
				oQedMsg.P_RcptTo2Notify = oQedMsg.P_RcptTo;
				return oQedMsg.P_RcptTo.ToArray();
			}
			
			List<string> olstOut = new List<string>();
			for (int i = 0; i <= oQedMsg.P_RcptToResult.Count - 1; i++) {
				GenUtilC.oclInetMail.GetReplyCode(oQedMsg.P_RcptToResult[i], out bool fPermErr);
				if (fPermErr || string.IsNullOrEmpty(oQedMsg.P_RcptToResult[i])) {
					olstOut.Add(oQedMsg.P_RcptTo[i]);
				}
			}
			
			if (olstOut.Count > 0) {
				fArrOutEmpty = false;
				oQedMsg.P_RcptTo2Notify = olstOut;
				return olstOut.ToArray();
			} else {
				// No pending recipients: the out flag is set, P_RcptTo2Notify is cleared and null
				// is returned, which PrepArrRcptToCheckAndDisplay handles before the array is
				// used.
				fArrOutEmpty = true;
				oQedMsg.P_RcptTo2Notify = null;
			}
			return null;
		}

		
		#region "    HOW TO SEND"


		/// <summary>
		/// Returns true on the first configured prefix that matches the start of the subject by
		/// wildcard; an empty prefix list or an exception gives false.
		/// </summary>
		private bool CheckIfOofReply(string strMsgSubject)
		{
			try {
				if (moOutgoing.P_OofPrefix != null && moOutgoing.P_OofPrefix.Length > 0) {
					foreach (string strPrefix in moOutgoing.P_OofPrefix) {
						if (langUt.oclUtilC.StringStartswithWCard(strPrefix, strMsgSubject)) return true;
					}
				}
				return false;
			} catch (Exception ex) {
				AddToLog(Resources.GEN_Error + ": OOF Prefix check: " + langUt.oclUtilC.RemoveAllCrLf(ex.Message), false, oclServiceMessage.MessageStyle.Error);
				return false;
			}
		}
		
		/// <summary>
		/// Keeps only what Token leaves after "@" and builds "postmaster@" plus that; when nothing
		/// is left the address becomes "&lt;&gt;".
		/// </summary>
		private void MakeFromAnonymous(ref string strAddr)
		{
			string strTmp = strAddr;
			langUt.oclUtilC.Token(ref strTmp, "@");
			if (string.IsNullOrEmpty(strTmp)) {
				strAddr = "<>";
			} else {
				strAddr = "postmaster@" + strTmp;
			}
		}
		

		/// <summary>
		/// strSmtpAddrWithoutTag holds the From address after the unique-tag check, and is empty
		/// when nothing changed. The original address is tried first, and the second form is used
		/// when the first is not found or has no rewrite flag. A display name is set only when the
		/// found entry has that flag.
		/// </summary>
		private bool RewriteRealName(string strSmtpAddr, ref string strSmtpAddrDisplayName, string strSmtpAddrWithoutTag)
		{
			oclSmtpAddress oSmtpAddrFrom;
			if (string.IsNullOrEmpty(strSmtpAddrWithoutTag)) {
				oSmtpAddrFrom = moSmtpAddresses.FindItem(strSmtpAddr);
			} else {
				oSmtpAddrFrom = moSmtpAddresses.FindItem(strSmtpAddr);
				if (oSmtpAddrFrom == null) {
					oSmtpAddrFrom = moSmtpAddresses.FindItem(strSmtpAddrWithoutTag);
				} else if (! oSmtpAddrFrom.P_fRewriteRealName) {
					oSmtpAddrFrom = moSmtpAddresses.FindItem(strSmtpAddrWithoutTag);
				}
			}
			
			if (oSmtpAddrFrom != null && oSmtpAddrFrom.P_fRewriteRealName) {
				strSmtpAddrDisplayName = oSmtpAddrFrom.P_strRewriteRealName;
				return true;
			}
			return false;
		}
		
		
		
		#endregion
		
		/// <summary>
		/// Copies outgoing and SSL options onto the client once, at the start of the worker. Trace
		/// output is turned on only when the trace file passes MCheckFileTrace; otherwise it is
		/// switched off and the file size is logged.
		/// </summary>
		private void SmtpClientPrep(oclVBSmtpClient oSmtpClient)
		{
			oSmtpClient.PstrMakeUniqueTag = moOutgoing.P_strUniqueAddressTag;
			oSmtpClient.PfMakeUniqueTagCheckInSenderDomainOnly = moOutgoing.P_fUniqueAddressTag_InSenderDomainOnly;
			oSmtpClient.PfRewriteFromDisplayname = moOutgoing.P_fRewriteRealNames;
			oSmtpClient.PfEnableChunking = moOutgoing.P_fEnableChunking;
			oSmtpClient.PSslAllowAllSuites = moOptions.PAllowAllSslCipherSuites;
			oSmtpClient.PSslAllowAllVersions = moOptions.PAllowAllSslVersions;
			
			mfSmtpTrace2 = moOutgoing.P_SmtpTrace2;
			if (mfSmtpTrace2 && ! string.IsNullOrEmpty(moOutgoing.P_SmtpTraceFile2)) {
				string strTraceFile = moOutgoing.P_SmtpTraceFile2;
				long lngFileLength;
				mfSmtpTrace2 = oclServiceHost.MCheckFileTrace(strTraceFile, out lngFileLength);
				if (mfSmtpTrace2) {
					oSmtpClient.PTraceOption = oclVBSmtpClient.TraceOption.TraceFile;
					oSmtpClient.PTraceFile = strTraceFile;
				} else {
					oSmtpClient.PTraceOption = oclVBSmtpClient.TraceOption.Off;
					AddToLog(string.Format("SMTP outgoing trace option has been disabled [{0}]. Excessive trace file size: {1}", mintTaskNumber,  langUt.oclUtilC.ShowSize(lngFileLength)), false, oclServiceMessage.MessageStyle.Error);
				}
			} else {
				oSmtpClient.PTraceOption = oclVBSmtpClient.TraceOption.Off;
			}
		}
		
		private void SmtpClientSmtpTraceOption(oclVBSmtpClient oSmtpClient)
		{	
		}

		#region "    Logging"


		/// <summary>
		/// Every log line goes through the owner tagged with this worker's task number; fAddToPrev
		/// appends to the previous line instead of starting a new one.
		/// </summary>
		private void AddToLog(string strText, bool fAddToPrev, oclServiceMessage.MessageStyle messStyle)
		{
			mOutDeQs.MAddToLog(mintTaskNumber, strText, fAddToPrev, messStyle);
		}
		
		/// <summary>
		/// Status text goes straight to the owner without the task number.
		/// </summary>
		private void WriteStatus(string strMsg)
		{
			mOutDeQs.MWriteStatus(strMsg);
		}
		

		#endregion
		

	}
}
