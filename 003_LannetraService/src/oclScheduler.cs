/*
 * Decides when the service starts a connection session and produces the status-bar text. The host
 * polls MCheckToConnect, which starts a session on a manual request or when the planned time is
 * first seen as passed. Otherwise it recomputes the next time and cause through NextConnection,
 * which weighs the periodic schedule, any still-pending time and an out-queue deadline from
 * NextConnectionForOutQ/SetMsgQCritical. It then applies an error-retry deadline driven by
 * PRetryCount, which MUpdateRetryCount maintains after each session. A separate seconds countdown
 * (mintCountDown, sized by how many connections mintEncours counts) is reset by MInitCountdown and
 * ticked by MDecrementAndCheck under _lockCountdown. The first-critical timestamps and PQStat are
 * shared with the outgoing-temp object.
 */
using System;
using System.Diagnostics;
using Lannetra.Config;
using Lannetra.Service.Tasks;
using AsyncClientServerLib.Message;
using GenUtilB;
using GenUtilC;

namespace Lannetra.Service {
	public class oclScheduler {
		private object _lockCountdown = new Object();
		private oclServiceHost moServiceHost;
		private oclPmgConfig moPmgConfig;
		private oclServiceData moServiceData;
		private oclOutgoingTemp moOutgoingTemp;
		private int mintEncours;
		/// <summary>
		/// mintEncours counts active connections and is clamped to 0..100; mintCountDown holds the
		/// remaining seconds.
		/// </summary>
		private int mintCountDown;
		/// <summary>
		/// Holds the previous poll's "time has passed" result, so a planned time fires only on the
		/// false-to-true edge; MInit sets it to true.
		/// </summary>
		private bool mfLastConnectNow;
		private DateTime? mtimConnect;
		private ConnectCause menuConnectCause = ConnectCause.Unchanged;
		private DateTime? mtimLastConnection;
		/// <summary>
		/// The error-retry deadline is fixed once set and cleared only by a connection or when
		/// PRetryCount drops to 0.
		/// </summary>
		private DateTime? mtimReconnectAfterError;


		public enum ConnectCause {
			Schedule,
			QCritical,
			ErrRetry,
			Unchanged
		}


		public oclScheduler(oclServiceHost oServiceHost, oclPmgConfig oPmgConfig) {
			moServiceHost = oServiceHost;
			moPmgConfig = oPmgConfig;
			moServiceData = oPmgConfig.PServiceData;
			moOutgoingTemp = moServiceData.POutgoingTemp;
			this.MInit();
		}


		#region Countdown
		public bool MClearEC() {
			// The return is true only if the counter was already zero, for example 0 gives true
			// and 3 gives false; in both cases the counter ends at zero.
			bool fDoTrigger = (mintEncours == 0);
			mintEncours = 0;
			return fDoTrigger;
		}


		/// <summary>
		/// Initiates the countdown for sending to and receiving from remote SMTP servers
		/// </summary>
		/// <param name="fIncrement">true to increment, false to decrement, null to leave the counter unchanged</param>
		public void MInitCountdown(bool? fIncrement) {
			lock (_lockCountdown) {
				if (fIncrement != null) {
					if ((bool)fIncrement) {
						mintEncours += 1;
					} else {
						mintEncours -= 1;
					}
				}
				const int maxEncours = 100;
				if (mintEncours > maxEncours) {
					// For example, an increment from 100 stays at 100 and a decrement from 0 stays
					// at 0.
					mintEncours = maxEncours;
				} else if (mintEncours < 0) {
					mintEncours = 0;
				}
				// With no active connections, the countdown restarts from the without-connection
				// bias; otherwise it restarts from the with-connection bias.
				if (mintEncours == 0) {
					mintCountDown = moPmgConfig.POptions.PTimerbiasWithoutConnection;
				} else {
					mintCountDown = moPmgConfig.POptions.PTimerbiasWithConnection;
				}
			}
		}


		/// <summary>
		/// Decrement the time counter in seconds.
		/// When the counter has run out, it is restarted only if the POP3 session must be disconnected;
		/// otherwise false is returned.
		/// </summary>
		public bool MDecrementAndCheck(oclPop3Downloads oPop3Downloads) {
			lock (_lockCountdown) {
				mintCountDown -= 1;
			}
			// At zero the countdown only continues if the POP3 downloads require a disconnect, and
			// then it restarts from the without-connection bias. A null downloads object, or no
			// disconnect, returns false and leaves the status text untouched.
			if (mintCountDown <= 0) {
				if ((oPop3Downloads != null)) {
					if (oPop3Downloads.MMustdoPop3Disconnect()) {
						mintCountDown = moPmgConfig.POptions.PTimerbiasWithoutConnection;
					} else {
						return false;
					}
				} else {
					return false;
				}
			}
			if (moServiceData != null) {
				moServiceData.PStatusbarCountdown = $"Connection: {mintCountDown}";
			}
			return true;
		}
		#endregion


		public bool PStopped { get; set; }


		/// <summary>
		/// This is the number of error retries left; 0 means no retry is pending.
		/// </summary>
		private int PRetryCount { get; set; }


		public bool MCheckToConnect(out bool fIsErrorRetry, out bool fManualTrigger) {
			fIsErrorRetry = false;
			fManualTrigger = false;
			// NextConnection works on these copies, and they are written back only when no session
			// starts; a started session clears mtimConnect instead.
			DateTime? timWasConnect = mtimConnect;
			ConnectCause enuWasConnect = this.menuConnectCause;
			bool fConnectNow = false;
			bool fDoConnect = false;
			string strConnection = string.Empty;
			// A manual request takes precedence over the schedule and is consumed by clearing the
			// flag.
			if (moServiceHost.PStartSessionRequested) {
				moServiceHost.PStartSessionRequested = false;
				fConnectNow = true;
				strConnection = string.Format(PmgResources.Properties.Resources.SCHED_ImmediateSession, moServiceHost.PStartSessionEndPoint);
				fManualTrigger = true;
				fDoConnect = true;
			} else if (!(mtimConnect.HasValue)) {
				fConnectNow = false;
			} else {
				fConnectNow = (DateTime.Now > mtimConnect);
				if (!(mfLastConnectNow) && fConnectNow) {
					switch (menuConnectCause) {
						case ConnectCause.Schedule:
							// When stopped, only the log text differs; fDoConnect is still set
							// below.
							strConnection = (PStopped) ? PmgResources.Properties.Resources.SCHED_CannotStart : PmgResources.Properties.Resources.SCHED_ScheduledSession;
							break;
						case ConnectCause.QCritical:
							strConnection = PmgResources.Properties.Resources.SCHED_CriticalOutQ;
							break;
						case ConnectCause.ErrRetry:
							strConnection = PmgResources.Properties.Resources.SCHED_ErrorRetry;
							fIsErrorRetry = true;
							break;
					}
					fDoConnect = true;
				}
			}

			// These stay 0 when there is no queue object, so NextConnection skips the out-queue
			// deadline; they are passed as queue length and frozen count.
			int intLow = 0;
			int intHigh = 0;
			if (moOutgoingTemp.PQueuedSmtpMsgs != null) {
				moOutgoingTemp.PQueuedSmtpMsgs.MGetOutQueueLength(out intLow, out intHigh);
			}
			// The out-queue deadline is considered only when the host's POutDeQIndependant is
			// false.
			NextConnection(ref timWasConnect, ref enuWasConnect, intLow, intHigh, !moServiceHost.POutDeQIndependant);
			if (fConnectNow) {
				strConnection += moOutgoingTemp.PQStat;
				
			}
			mfLastConnectNow = fConnectNow;
			if (fDoConnect) {
				oclProductSupport oclSupport = new oclProductSupport("BELBEDOR MailGate");
				oclSupport.M_AboutSupport();
				string strContractSupportID = oclSupport.P_ShowContractSupportID;
				string strSupport;
				// The support ID is shown only when longer than 10 characters, with its fixed
				// prefix removed.
				if ((!string.IsNullOrEmpty(strContractSupportID)) && (strContractSupportID.Length > 10)) {
					string strExpirationLabel = oclSupport.P_ExpirationLabel;
					if (!string.IsNullOrEmpty(strExpirationLabel)) {
						if (oclSupport.P_IsExpired) {
							strExpirationLabel = string.Format(PmgResources.Properties.Resources.SCHED_SuppContr_Since, strExpirationLabel);
						} else {
							strExpirationLabel = string.Format(PmgResources.Properties.Resources.SCHED_SuppContr_Valid, strExpirationLabel);
						}
						strExpirationLabel = " " + strExpirationLabel;
					}
					strSupport = PmgResources.Properties.Resources.SCHED_SuppContr + " " + strContractSupportID.Replace("PMG-", string.Empty) + strExpirationLabel;
				} else {
					strSupport = string.Empty;
				}

				// The app version and license fingerprint are appended, separated from the cause
				// by '|'.
				strConnection += string.Format(" ({0})|{1}", GenUtilC.oclUtilC.ConstructAppVersionNumber(), moPmgConfig.PLicensePmg.P_LicenseFingerPrintV2) + strSupport;
				moServiceHost.MAddToLog(this, oclServiceMessage.MsgType.Info, 0, strConnection);
				// Clearing both times makes the next poll recompute from the schedule; the retry
				// count itself is handled by MUpdateRetryCount.
				mtimReconnectAfterError = null;
				mtimConnect = null;
				mtimLastConnection = DateTime.Now;
			} else {
				mtimConnect = timWasConnect;
				menuConnectCause = enuWasConnect;

				// A MaxRetries value of 0 disables error retries entirely.
				if (moPmgConfig.POptions.PSchedule.P_MaxRetries == 0) {
					PRetryCount = 0;
				}
				//Calculate new retry
				if (PRetryCount == 0) {
					mtimReconnectAfterError = null;
				} else if (PRetryCount > 0 && mtimReconnectAfterError == null) {
					mtimReconnectAfterError = DateTime.Now + moPmgConfig.POptions.PSchedule.P_timRetryDelay;
				}
				//Compare with next connect
				if (mtimReconnectAfterError.HasValue) {
					if (mtimConnect != null) {
						// The earlier of the retry deadline and the planned time wins, and the
						// cause becomes ErrRetry.
						if (mtimReconnectAfterError < mtimConnect) {
							mtimConnect = mtimReconnectAfterError;
							menuConnectCause = ConnectCause.ErrRetry;
						}
					} else {
						mtimConnect = mtimReconnectAfterError;
						menuConnectCause = ConnectCause.ErrRetry;
					}
				}

				string strNextMsg = (mtimConnect == null) ? string.Empty : "Next: " + ((DateTime)mtimConnect).ToShortTimeString();

				if (moPmgConfig.POutgoing.P_TakeCareOf) {
					strNextMsg += ((string.IsNullOrEmpty(strNextMsg)) ? "Queues:" : string.Empty) + moOutgoingTemp.PQStat;
					
				}
				moServiceData.PStatusbarCountdown = (PStopped) ? "Scheduler stopped" : strNextMsg;
			}
			return fDoConnect;
		}


		public void MInit() {
			mfLastConnectNow = true;
			mtimConnect = null;
			mtimReconnectAfterError = null;
			this.MResetOutQCountDown();
		}


		public void MResetOutQCountDown() {
			moOutgoingTemp.PMsgQCriticalLowPri = null;
			moOutgoingTemp.PMsgQCriticalNormalPri = null;
			moOutgoingTemp.PMsgQCriticalHighPri = null;
		}


		private void NextConnection(ref DateTime? timNext, ref ConnectCause enuConnectCause, int intQLength, int intFrozen, bool fModifyForOutQ) {
			//Define the absolute time or period for scheduling
			TalneFen.oclOptions.CSchedule objIncoSchedule = moPmgConfig.POptions.PSchedule;
			DateTime? timConnectEvery = null;
			// The periodic schedule applies only when enabled and, with a time window, only until
			// the window's end today.
			if (objIncoSchedule.PfConnectEvery && (!(objIncoSchedule.P_fBetweenPeriod) || (DateTime.Now <= DateTime.Today.Add(objIncoSchedule.P_timBetweenHigh.TimeOfDay)))) {
				//First determine the configured starting time
				DateTime timStart = (objIncoSchedule.PtimConnectEvery < new TimeSpan(0, 0, 30)) ? DateTime.Now : ((objIncoSchedule.P_fBetweenPeriod) ? DateTime.Today.Add(objIncoSchedule.P_timBetweenLow.TimeOfDay) : DateTime.Today);

				//Determine the actual time period. At least 30 seconds.
				TimeSpan timDefaultPeriod = new TimeSpan(0, 0, 30);
				// The grid starts at now for periods under 30 s, otherwise at the window start or
				// midnight. For example, every 15 min with no window at 10:07 gives 00:00, 00:15,
				// and so on, and the first point after now is 10:15.
				TimeSpan timActualPeriod = (objIncoSchedule.PtimConnectEvery < timDefaultPeriod) ? timDefaultPeriod : objIncoSchedule.PtimConnectEvery;

				DateTime timNow = timStart;
				// The loop runs up to the window end or the next midnight; if no grid point is
				// left, timConnectEvery stays null.
				while (timNow <= ((objIncoSchedule.P_fBetweenPeriod) ? DateTime.Today.Add(objIncoSchedule.P_timBetweenHigh.TimeOfDay) : DateTime.Today.AddDays(1))) {
					if (DateTime.Now < timNow) {
						timConnectEvery = timNow;
						break;
					} else {
						timNow = timNow.Add(timActualPeriod);
					}
				}
			}
			//Now timConnectEvery has the valid time to connect

			//Keep next scheduled or error retry connection if not expired
			if (timNext != null) {
				// An expired pending time is dropped and replaced by the periodic time with cause
				// Schedule, even if that periodic time is null.
				if (DateTime.Now > timNext) {
					timNext = null;
				}
			}

			//Take next periodic connection
			if (timNext == null) {
				timNext = timConnectEvery;
				enuConnectCause = ConnectCause.Schedule;
			}

			if (moPmgConfig.POutgoing.P_TakeCareOf) {
				int intTotalQlength = intQLength;
				// For example, a queue of 7 with 2 frozen gives " (OutQ:5/Fr:2)".
				moOutgoingTemp.PQStat = string.Format(" (OutQ:{0}{1})", intTotalQlength - intFrozen, ((intFrozen > 0) ? "/" + string.Format("Fr:{0}", intFrozen) : string.Empty));
				// A non-empty queue may pull the next connection earlier; the earlier time wins
				// and the cause becomes QCritical.
				if (intTotalQlength != 0 && fModifyForOutQ) {
					DateTime? timConnectAt = NextConnectionForOutQ(moOutgoingTemp);
					if (timConnectAt != null) {
						if (timNext != null) {
							if (timConnectAt < timNext) {
								timNext = timConnectAt;
								enuConnectCause = ConnectCause.QCritical;
							}
						} else {
							timNext = timConnectAt;
							enuConnectCause = ConnectCause.QCritical;
						}
					}
				}
			}
		}


		private DateTime? NextConnectionForOutQ(oclOutgoingTemp oOutgoingTemp) {
			DateTime? timConnectAt;
			// After a transient error, the delay comes from the notify-not-sent hours options;
			// otherwise it comes from the per-priority delay. The highest priority received picks
			// the branch.
			if (oOutgoingTemp.PTransientErrorOccurred) {

				if (oOutgoingTemp.PPriorityHighReceived) {
					DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalHighPri;
					SetMsgQCritical(moPmgConfig.POptions.PSchedule.P_enumSendHighPriOption, new TimeSpan(moPmgConfig.POutgoing.P_intNotifyNotSentHigh, 0, 0), ref timMsgQCritical, out timConnectAt);
					// Writing the timestamp back keeps the first-critical time across polls until
					// MResetOutQCountDown clears it.
					oOutgoingTemp.PMsgQCriticalHighPri = (DateTime?)timMsgQCritical;
				} else if (moServiceData.POutgoingTemp.PPriorityNormalReceived) {
					DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalNormalPri;
					SetMsgQCritical(moPmgConfig.POptions.PSchedule.P_enumSendNormalPriOption, new TimeSpan(moPmgConfig.POutgoing.P_intNotifyNotSentNormal, 0, 0), ref timMsgQCritical, out timConnectAt);
					oOutgoingTemp.PMsgQCriticalNormalPri = (DateTime?)timMsgQCritical;
				} else {
					DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalLowPri;
					SetMsgQCritical(moPmgConfig.POptions.PSchedule.P_enumSendLowPriOption, new TimeSpan(moPmgConfig.POutgoing.P_intNotifyNotSentLow, 0, 0), ref timMsgQCritical, out timConnectAt);
					oOutgoingTemp.PMsgQCriticalLowPri = (DateTime?)timMsgQCritical;
				}

			} else if (oOutgoingTemp.PPriorityHighReceived) {
				DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalHighPri;
				SetMsgQCritical(moPmgConfig.POptions.PSchedule.P_enumSendHighPriOption, moPmgConfig.POptions.PSchedule.P_timDelayHighPri, ref timMsgQCritical, out timConnectAt);
				oOutgoingTemp.PMsgQCriticalHighPri = (DateTime?)timMsgQCritical;
			} else if (oOutgoingTemp.PPriorityNormalReceived) {
				DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalNormalPri;
				SetMsgQCritical(moPmgConfig.POptions.PSchedule.P_enumSendNormalPriOption, moPmgConfig.POptions.PSchedule.P_timDelayNormalPri, ref timMsgQCritical, out timConnectAt);
				oOutgoingTemp.PMsgQCriticalNormalPri = (DateTime?)timMsgQCritical;
			} else {
				DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalLowPri;
				SetMsgQCritical(moPmgConfig.POptions.PSchedule.P_enumSendLowPriOption, moPmgConfig.POptions.PSchedule.P_timDelayLowPri, ref timMsgQCritical, out timConnectAt);
				oOutgoingTemp.PMsgQCriticalLowPri = (DateTime?)timMsgQCritical;
			}
			return timConnectAt;
		}


		private void SetMsgQCritical(TalneFen.oclOptions.CSchedule.SendOutQ enuSendOption, TimeSpan timDelay, ref DateTime? timMsgQCritical, out DateTime? timConnectAt) {
			timConnectAt = null;
			TimeSpan? timSpan = null;
			// CollectFor waits the given delay, Immediately waits 10 s, and Never yields no
			// connect time.
			switch (enuSendOption) {
				case TalneFen.oclOptions.CSchedule.SendOutQ.CollectFor:
					timSpan = timDelay;
					break;
				case TalneFen.oclOptions.CSchedule.SendOutQ.Immediately:
					timSpan = new TimeSpan(0, 0, 10);
					break;
				case TalneFen.oclOptions.CSchedule.SendOutQ.Never:
					break;
			}

			//Set timMsgQCritical to the time when out queue was first in critical status
			if (timMsgQCritical == null) {
				timMsgQCritical = DateTime.Now;
			}

			if (timSpan != null) {
				DateTime timCalc;
				// For example, first critical at 10:00 with a 30-minute collect delay gives a
				// connection at 10:30.
				timCalc = ((DateTime)timMsgQCritical).Add((TimeSpan)timSpan);
				if (timConnectAt != null) {
					if (timCalc < timConnectAt) {
						timConnectAt = timCalc;
					}
				} else {
					timConnectAt = timCalc;
				}
			}
		}


		public void MUpdateRetryCount(bool fShouldReconnect, bool fForceNoError, string strMsgCounts, out string strMsgForLog) {
			TalneFen.oclOptions.CSchedule objSchedOptions = moPmgConfig.POptions.PSchedule;

			// The first error sets the count to MaxRetries, and later errors decrement it. With a
			// maximum of 3, errors give 3, 2, 1, 0, and the next error restarts at 3.
			if (fShouldReconnect && !(fForceNoError)) {
				//Decrement counter if already started
				if (PRetryCount <= 0) {
					PRetryCount = objSchedOptions.P_MaxRetries;
				} else {
					PRetryCount -= 1;
				}
				if (PRetryCount > 0) {
					strMsgForLog = string.Format("Error occurred. Connection will be retried {0} more time(s)", PRetryCount);
				} else if (objSchedOptions.P_MaxRetries == 0) {
					strMsgForLog = "Error occurred.";
				} else {
					strMsgForLog = "Error occurred. Error retries completed.";
				}

				//Write to eventlog depending on option
				if (moPmgConfig.POptions.PLogging.PfEventlogEndConnErr) {
					string strMessage = "Error occurred in POP3 download session. " + strMsgCounts;
					oclServiceHost.WriteToEventLog(EventLogEntryType.Warning, 2010, strMessage);
				}
			} else {
				// A successful or forced-no-error session clears pending retries, so
				// MCheckToConnect drops the retry deadline.
				PRetryCount = 0;
				strMsgForLog = string.Empty;

				//Write to eventlog depending on option
				if (moPmgConfig.POptions.PLogging.PfEventlogEndConnOK) {
					string strMessage = "POP3 download session terminated without errors. " + strMsgCounts;
					oclServiceHost.WriteToEventLog(EventLogEntryType.Information, 2010, strMessage);
				}
			}
		}
	}
}
