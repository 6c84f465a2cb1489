/*
 * Runs a Windows service worker that drives scheduled POP3 download sessions and an outgoing SMTP
 * queue, all coordinated from a 10-second timer that never overlaps itself. While no session runs,
 * each tick reloads changed configuration and asks oclScheduler whether to connect. While a
 * session runs, each tick asks the scheduler whether it should continue or end. Downloads run in
 * oclPop3Downloads, which calls back when its tasks finish. Outgoing dequeuing runs in oclOutDeQs,
 * which reports busy and idle through MOutDeQSetBusy and MOutDeQAllIdle, either for the whole
 * service lifetime or only inside sessions. Two ManualResetEvents record which of these tasks are
 * running so CloseHost can stop them and wait, and MAddToLog fans log text out to remote-control
 * clients and the session log buffers that SessionEnd sends.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Threading;
using System.Diagnostics;
using Microsoft.Win32;
using System.ServiceProcess;
using Lannetra.Service.Framework;
using System.Globalization;
using System.IO;


namespace Lannetra.Service
{
	/// <summary>
	/// Service registration: automatic start, with stop, pause/continue and shutdown supported. The
	/// event log source named here is the same one hard-coded in WriteToEventLog and in the
	/// registry path checked by DeleteOldEventSource.
	/// </summary>
	[oclWindowsService("BELBEDOR.MailGate",
	   DisplayName = "BELBEDOR MailGate",
	   Description = "Worker process for BELBEDOR MailGate: POP3/SMTP Gateway for Microsoft Exchange, Lotus Domino.", 
	   EventLogSource = "BELBEDOR.MailGate", 
	   StartMode = ServiceStartMode.Automatic, 
	   CanStop = true, 
	   CanPauseAndContinue = true, 
	   CanShutdown = true)]
	public class oclServiceHost : IWindowsService, IDisposable
	{
		#region Internal config parms (not configurable via GUI)

		/// <summary>
		/// Event log IDs: the 1000 range tags startup, configuration and license entries, and the
		/// 2000 range tags end-of-connection entries.
		/// </summary>
		public const Int32 EVENTLOGID_StartConn = 1000;
		public const Int32 EVENTLOG_STARTCONN_PROB = 1010;
		public const Int32 EVENTLOGID_FATAL_ERROR = 1020;
		public const Int32 EVENTLOG_LICENSEPROBLEM = 1030;
		public const Int32 EVENTLOG_LICENSE_EXPIRES = 1040;
		public const Int32 EVENTLOG_LICENSE_EXPIRED = 1050;
		public const Int32 EVENTLOG_CONFIG_PROBLEM = 1060;
		public const Int32 EVENTLOG_GENERAL_PROBLEM = 1070;
		public const Int32 EVENTLOG_ENDCONN_ERR_RETRY = 2001;
		public const Int32 EVENTLOG_ENDCONN_ERR_NORETRY = 2002;
		public const Int32 EVENTLOG_ENDCONN_ERR_RETRY0 = 2003;
		public const Int32 EVENTLOG_ENDCONN_OK = 2010;
		public const String ALERT_LABEL = "*** ";
	
		#endregion

		#region private members

		/// <summary>
		/// Created by ReadParms(false) at the start of OpenHost. Almost every other method
		/// dereferences it, so nothing else may run before that first read.
		/// </summary>
		Lannetra.Config.oclPmgConfig moPmgConfig;

		/// <summary>
		/// One event per long-running task, indexed by the two TASKLOCK constants. Signaled means
		/// idle and reset means running. CloseHost probes the events to see what to stop, then
		/// waits for both to be signaled.
		/// </summary>
		ManualResetEvent[] mCurrentTaskLocks;
		readonly int TASKLOCK_Pop3Download = 0;
		readonly int TASKLOCK_OutDeQ = 1;

		/// <summary>
		/// Created in StartRemoteControlServer. MWriteStatus, MSendCountDown and the timer's catch
		/// block use it without a null check, so it must exist before the timer starts.
		/// </summary>
		oclRemoteControlServer mRemCtlServer;
		/// <summary>
		/// Set in SessionStart and used by SessionEndReporting to compute the session duration in
		/// minutes for the connect log.
		/// </summary>
		DateTime mdatSessionStart;
		oclScheduler mScheduler;
		/// <summary>
		/// Non-repeating timer. The Elapsed handler re-enables it in its finally block, so two
		/// ticks never run at once.
		/// </summary>
		System.Timers.Timer timerTick;
		/// <summary>
		/// Tick length in seconds, so the interval is 10 * 1000 = 10000 ms. SetConnectionTimeout
		/// also uses it as the unit for the connection timeout.
		/// </summary>
		const Int32 TIMER_Interval_sec = 10;

		Tasks.oclPop3Downloads moPop3Downloads;
		/// <summary>
		/// True from a successful download MStart until the tasks-finished handler runs. It blocks
		/// a retry download from starting mid-session and stops MOutDeQAllIdle from ending a
		/// session while downloads are still active.
		/// </summary>
		bool mfPop3DownloadCurrent;
		oclOutQ mOutQ;
		oclOutQMaint mOutQMaint;
		Tasks.oclOutDeQs mOutDeQs;
		/// <summary>
		/// True until the first SendSessionLog call. That first session log is always written to
		/// file, is tagged "/1st", and is flagged as an error when debug is on.
		/// </summary>
		bool mfFirstTime = true;
		/// <summary>
		/// Session log sinks for internal recipients, external recipients and file.
		/// ConfigSessLogMsgIntExt rebuilds them after every configuration read, and MAddToLog feeds
		/// them.
		/// </summary>
		oclLogMsg mLogMsgIntern;
		oclLogMsg mLogMsgXtern;
		oclLogMsg mLogMsgToFile;

		/// <summary>
		/// Captured on the constructing thread. Timer ticks run on thread-pool threads, so each
		/// tick reapplies this culture before it formats resource strings.
		/// </summary>
		CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;

		/// <summary>
		/// While true, NotifyInvalidUpgrade also writes to the event log. The first notification
		/// clears it, and later ones go to the console only.
		/// </summary>
		bool mfNotifyInvalidUpgradeInReg = true;
		/// <summary>
		/// Starts at yesterday so the first license-expiry message of a day reaches the event log.
		/// Later messages on the same day compare equal to today and go to the console only.
		/// </summary>
		DateTime mdatLastLicenseExpiresWarningInReg = DateTime.Today.Subtract(new TimeSpan(1, 0, 0, 0));
		string mstrMsgCounts = string.Empty;

		#endregion

		#region Construction, destruction

		/// <summary>
		/// Both events start signaled, meaning idle, so CloseHost on a host that never ran a task
		/// does not block.
		/// </summary>
		public oclServiceHost()
		{
			mCurrentTaskLocks = new ManualResetEvent[2];
			mCurrentTaskLocks[TASKLOCK_Pop3Download] = new ManualResetEvent(true);
			mCurrentTaskLocks[TASKLOCK_OutDeQ] = new ManualResetEvent(true);
		}

		public void Dispose()
		{ }

		#endregion

		#region IWindowsService

		public void OnStart(string[] args)
		{ OpenHost(); }

		public void OnStop()
		{ CloseHost(); }

		/// <summary>
		/// Pausing only disables the timer. Downloads or dequeuing already running carry on, and
		/// OnContinue re-arms the timer.
		/// </summary>
		public void OnPause()
		{ timerTick.Enabled = false; }

		public void OnContinue()
		{ timerTick.Enabled = true; }

		public void OnShutdown()
		{ }

		/// <summary>
		/// Command 1 starts a POP3 download at once, outside the scheduler, as a non-retry. Command
		/// 2 re-reads configuration as a refresh. Any other value is ignored.
		/// </summary>
		public void OnCustomCommand(int command)
		{
			switch (command)
			{
				case 1:
					StartPop3Downloads(false);
					break;
				case 2:
					ReadParms(true);
					break;
			}
		}

		#endregion

		#region misc

		/// <summary>
		/// Order matters. Configuration comes first because everything reads moPmgConfig. The
		/// scheduler must exist before ConfigNotifications, which sets its stopped flag. If the
		/// outgoing queue folder cannot be created, the host closes again and the timer is never
		/// started.
		/// </summary>
		void OpenHost()
		{
			ReadParms(false);
			StartRemoteControlServer();
			StartScheduler();
			if (!StartOutQ())
			{
				CloseHost();
				return;
			}
			// When dequeuing is independent of sessions it runs from startup. Otherwise
			// StartPop3Downloads starts it for each session.
			if (POutDeQIndependant)
				OutDeQStart(); 
			StartTimer();
			ConfigNotifications();

		}
		/// <summary>
		/// Looks up this service's Application event log source key and deletes it when its message
		/// file ends in pmgatmsg.dll. If the key is absent the method returns at once. A missing
		/// EVENTMESSAGEFILE value makes ToString throw, and the catch absorbs that, as it does any
		/// other registry error.
		/// </summary>
		static void DeleteOldEventSource()
		{
			try
			{
				RegistryKey myKey = Registry.LocalMachine.OpenSubKey(
					   "SYSTEM\\CurrentControlSet\\Services\\EventLog\\Application\\BELBEDOR.MailGate",
						false);
				if (myKey == null)
					return;
				string ress = myKey.GetValue("EVENTMESSAGEFILE").ToString();
				if ((String.IsNullOrEmpty(ress)))
					return;
				if (ress.EndsWith("pmgatmsg.dll", StringComparison.InvariantCultureIgnoreCase))
				{
					// Remove subkey
					myKey = null;
					// The parent Application key is reopened writable because DeleteSubKey needs
					// write access there. Passing false means a subkey that is already gone does
					// not throw.
					myKey = Registry.LocalMachine.OpenSubKey(
							   "SYSTEM\\CurrentControlSet\\Services\\EventLog\\Application",
								true);
					if (myKey != null)
						myKey.DeleteSubKey("BELBEDOR.MailGate", false);
				}
			}
			catch (Exception)
			{ }
		}

		/// <summary>
		/// WaitOne(0) tests an event without blocking. A non-signaled lock means its task is
		/// running, so that task is asked to stop. The remote-control server is stopped last so the
		/// "stop requested" text and earlier messages still reach its clients.
		/// </summary>
		void CloseHost()
		{
			if (mCurrentTaskLocks != null)
			{
				if (!mCurrentTaskLocks[TASKLOCK_Pop3Download].WaitOne(0))
				{
					if (moPop3Downloads != null)
						moPop3Downloads.MStopAll();
				}
				if (!mCurrentTaskLocks[TASKLOCK_OutDeQ].WaitOne(0))
				{
					if (mOutDeQs != null)
						mOutDeQs.MStopAll();
				}
			}
			if (mRemCtlServer != null)
				mRemCtlServer.MSendTextToAll(AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Debug, "stop requested", false);

			// Waits at most 30000 ms for both tasks to signal idle. The result is not checked, so
			// shutdown continues after the timeout even if a task is still running.
			if (mCurrentTaskLocks != null)
				WaitHandle.WaitAll(mCurrentTaskLocks, 30000);
			OutDeQStop();
			if (timerTick != null)
			{
				timerTick.Stop();
				timerTick.Close();
			}
			if (mOutQ != null)
				mOutQ.MStopServer();
			if (mOutQMaint != null)
				mOutQMaint.MWriteOutQXMLNow();
			if (mRemCtlServer != null)
				mRemCtlServer.MStop();
		}

		/// <summary>
		/// With fRefreshOnly false a new configuration object is built. With true the existing one
		/// is refreshed, which requires moPmgConfig to exist already. The license fingerprint is
		/// saved before the refresh so a license change can be detected afterwards.
		/// </summary>
		void ReadParms(Boolean fRefreshOnly)
		{
			List<string> astrParseErrs;

			bool fReadConfigOK;
			String strRefreshMode = String.Empty; // either "initailization" or "configuration refresh"
			String strFingerPrint = String.Empty;
			String strLogMsg = String.Empty;

			// First save current value of FingerPrint
			if (fRefreshOnly)
			{
				if (moPmgConfig.PLicensePmg != null)
					strFingerPrint = moPmgConfig.PLicensePmg.P_LicenseFingerPrintV2;
			}

			// Next re-read config info
			if (fRefreshOnly)
				fReadConfigOK = moPmgConfig.MRefreshConfig(out astrParseErrs);
			else
				moPmgConfig = new Lannetra.Config.oclPmgConfig(String.Empty,
														 String.Empty,
														 false,
														 out fReadConfigOK,
														 out strLogMsg,
														 out astrParseErrs,
														 true);

			// Session log recipients come from the configuration, so the sinks are rebuilt only
			// once the new values are loaded.
			ConfigSessLogMsgIntExt();// must do it after re-reading config file

			// Parse messages from a successful read go to the console only (fOnlyConsole is true).
			// When running as a service they are therefore not written to the event log.
			if (fReadConfigOK && (astrParseErrs != null))
			{
				WriteToConsoleOrEventlog(String.Format("{0} raised the following messages:", fRefreshOnly ? "Updating configuration data" : "Initialization"),
					true,
					(fReadConfigOK ? EventLogEntryType.Warning : EventLogEntryType.Error),
					EVENTLOGID_StartConn);
				foreach (String strMsg in astrParseErrs)
					WriteToConsoleOrEventlog(strMsg, true, (fReadConfigOK ? EventLogEntryType.Warning : EventLogEntryType.Error), EVENTLOGID_StartConn);
			}
			if (fReadConfigOK)
			{
				strRefreshMode = string.Format(PmgResources.Properties.Resources.GEN_Config_Read,
							fRefreshOnly
							? PmgResources.Properties.Resources.GEN_Config_Update
							: PmgResources.Properties.Resources.GEN_Config_Init);

				WriteToConsoleOrEventlog("BELBEDOR MailGate " + string.Format(PmgResources.Properties.Resources.GEN_Version, GenUtilC.oclUtilC.ConstructAppVersionNumber()) + " " + strRefreshMode,
					true,
					EventLogEntryType.Information,
					EVENTLOGID_StartConn);
				if (!fRefreshOnly)
				{
					MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, strLogMsg, false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
					WriteToConsoleOrEventlog(strLogMsg, true, EventLogEntryType.Information, EVENTLOGID_StartConn);
				}

				// License values are pushed into the machine configuration at every startup, and
				// on a refresh only when the V2 fingerprint changed. For example, a refresh with
				// an unchanged fingerprint skips this block. At startup with no license object,
				// the defaults below are pushed: zero licences, every feature off and no
				// expiration date.
				if ((!fRefreshOnly) || ((moPmgConfig.PLicensePmg != null) && !string.Equals(strFingerPrint, moPmgConfig.PLicensePmg.P_LicenseFingerPrintV2, StringComparison.InvariantCulture)))
				{
					int iNbLicences = 0;
					bool fAllowOutgoing = false;
					bool fAllowRules = false;
					bool fAllowSSL = false;
					bool fAllowVCheck = false;
					bool fAllowMultitask = false;
					string strProprio = string.Empty;
					DateTime? datExpiration = null;
					string strFingerPrintV2 = string.Empty;

					if (moPmgConfig.PLicensePmg != null)
					{
						strProprio = moPmgConfig.PLicensePmg.P_Proprio;
						// DateTime.MinValue means no expiration date, so it is passed on as null.
						if (moPmgConfig.PLicensePmg.P_datExpiration != DateTime.MinValue)
							datExpiration = moPmgConfig.PLicensePmg.P_datExpiration;
						iNbLicences = moPmgConfig.PLicensePmg.P_NombreLicences;
						fAllowOutgoing = moPmgConfig.PLicensePmg.P_AllowOutgoing;
						fAllowRules = moPmgConfig.PLicensePmg.P_AllowRules;
						fAllowSSL = moPmgConfig.PLicensePmg.P_AllowSSL;
						fAllowVCheck = moPmgConfig.PLicensePmg.P_AllowVCheck;
						fAllowMultitask = moPmgConfig.PLicensePmg.P_AllowMultitask;
						strFingerPrintV2 = moPmgConfig.PLicensePmg.P_LicenseFingerPrintV2;
					}
					moPmgConfig.PConfig.Set_Localmachine(datExpiration,
									strProprio,
									iNbLicences,
									fAllowOutgoing,
									fAllowRules,
									fAllowSSL, fAllowVCheck, fAllowMultitask,
									strFingerPrintV2);
				}
				// The connection timeout is recomputed on both startup and refresh, because it
				// derives from the timer bias setting.
				SetConnectionTimeout();
				// Only a refresh has to propagate new settings to components that are already
				// running. That covers the scheduler, the outgoing listener's address and port,
				// queue parameters, the dequeue mode, dequeue logging and the configuration
				// notices.
				if (fRefreshOnly)
				{
					MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, strRefreshMode, false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
					if (mScheduler != null)
						mScheduler.MInit();
					QOutgoingCheckForPortChange();
					if (mOutQ != null)
						mOutQ.MUpdateParms();
					if (POutDeQIndependant)
						OutDeQStart();
					else
						OutDeQStop();
					if (mOutDeQs != null)
						mOutDeQs.MConfigLogging();
					ConfigNotifications();
				}
			}
			else
			{
				// A failed read is written to the event log (fOnlyConsole is false), unlike the
				// warnings on the success path.
				if (!fReadConfigOK)
					WriteToConsoleOrEventlog("Fatal error.", false, EventLogEntryType.Error, EVENTLOGID_FATAL_ERROR);

				WriteToConsoleOrEventlog(
				string.Format("{0} raised the following messages:", (fRefreshOnly ? "Updating" : "Initialization")),
				false,
				fReadConfigOK ? EventLogEntryType.Warning : EventLogEntryType.Error,
				EVENTLOG_CONFIG_PROBLEM);
				
				if (astrParseErrs != null)
				{
					foreach (String strMsg in astrParseErrs)
						WriteToConsoleOrEventlog(strMsg, false, EventLogEntryType.Error, EVENTLOG_CONFIG_PROBLEM);
				}
				Program.WaitOnConsoleOrStopService();
				return;
			}
		}

		/// <summary>
		/// Writes the active header-removal, out-of-office and freeze/drop lists into the log. It
		/// then sets the scheduler's stopped flag from license key validity, which the timer checks
		/// before it starts a session. mScheduler must already exist.
		/// </summary>
		void ConfigNotifications()
		{
			if ((moPmgConfig.PPop3Accounts.PlistDeleteHeaders != null) && (moPmgConfig.PPop3Accounts.PlistDeleteHeaders.Count > 0))
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessageIncoming, 0,
						string.Format("The following message headers will be removed: {0}", string.Join(", ", moPmgConfig.PPop3Accounts.PlistDeleteHeaders.ToArray())), false,
						AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (moPmgConfig.POutgoing.P_OofMakeAnonymous)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessageOutgoing, 0,
						"Sender's address will be removed from Out-of-office replies. " + 
						string.Format("Out-of-office prefixes: {0}", string.Join(", ", moPmgConfig.POutgoing.P_OofPrefix)), false,
						AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (moPmgConfig.POutgoing.ParrNeverFreezeFrom != null)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessageOutgoing, 0,
						string.Format("Never freeze messages from: {0}", string.Join(", ", moPmgConfig.POutgoing.ParrNeverFreezeFrom)), false,
						AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (moPmgConfig.POutgoing.ParrNeverFreezeTo != null)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessageOutgoing, 0,
						string.Format("Never freeze messages to: {0}", string.Join(", ", moPmgConfig.POutgoing.ParrNeverFreezeTo)), false,
						AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (moPmgConfig.POutgoing.ParrSilentDropSubjectPrefix != null)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessageOutgoing, 0,
						string.Format("Silently drop messages with subject prefix: {0}", string.Join(", ", moPmgConfig.POutgoing.ParrSilentDropSubjectPrefix)), false,
						AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);

			mScheduler.PStopped = !moPmgConfig.PLicensePmg.M_LicKeyValid();
			if (mScheduler.PStopped)
				NotifyInvalidUpgrade();
		}
		/// <summary>
		/// Derives the timeout in seconds from the timer bias. For example, bias 10 gives (10-6)*10
		/// = 40. Bias 7 gives 10, which is below 20, so (7/2)*10 = 30 with integer division. Bias 0
		/// gives -60, then 0, and is raised to the floor of 3.
		/// </summary>
		void SetConnectionTimeout()
		{
			int iTimerbias = moPmgConfig.POptions.PTimerbiasWithConnection;
			double dbl = (iTimerbias - 6) * TIMER_Interval_sec;
			if (dbl < 20.0)
				dbl = ((iTimerbias / 2) * TIMER_Interval_sec);
			if (dbl < 3.0)
				dbl = 3.0;
			PConnectionTimeout = Convert.ToInt32(dbl);
		}

		#endregion

		#region remote control

		/// <summary>
		/// Clears any pending start request, creates the server and routes its client commands to
		/// RemCtlCommandReceived.
		/// </summary>
		void StartRemoteControlServer()
		{
			PStartSessionRequested = false;
			mRemCtlServer = new oclRemoteControlServer();
			mRemCtlServer.CommandReceived += new oclRemoteControlServer.EventCommandReceived(RemCtlCommandReceived);
		}
		public bool PStartSessionRequested
		{ get; set; }
		public String PStartSessionEndPoint
		{ get; private set; }
		public bool PStopSessionRequested
		{ get; set; }
		/// <summary>
		/// A start request only records the flag and the endpoint, and nothing connects here. A
		/// stop request stops the POP3 tasks at once, and stops dequeuers only when they are tied
		/// to sessions. Independent dequeuing keeps running. Other message types are ignored.
		/// </summary>
		void RemCtlCommandReceived(object sender, String remoteEndpoint, AsyncClientServerLib.Message.oclServiceMessage.MsgType messType)
		{
			if (messType == AsyncClientServerLib.Message.oclServiceMessage.MsgType.RequestStart)
			{
				WriteToConsoleOrEventlog(String.Format(PmgResources.Properties.Resources.SESS_RequestStart, remoteEndpoint), true, EventLogEntryType.Information, EVENTLOGID_StartConn);
				mRemCtlServer.MSendTextToAll(AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal, string.Format(PmgResources.Properties.Resources.SESS_RequestStart, remoteEndpoint), false);
				PStartSessionRequested = true;
				PStartSessionEndPoint = remoteEndpoint;
			}
			else if (messType == AsyncClientServerLib.Message.oclServiceMessage.MsgType.RequestStop)
			{
				WriteToConsoleOrEventlog(String.Format(PmgResources.Properties.Resources.SESS_RequestStop, remoteEndpoint), true, EventLogEntryType.Information, EVENTLOGID_StartConn);
				mRemCtlServer.MSendTextToAll(AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal, string.Format(PmgResources.Properties.Resources.SESS_RequestStop, remoteEndpoint), false);
				PStopSessionRequested = true;
				if (moPop3Downloads != null)
					moPop3Downloads.MStopAll();   
				if (!POutDeQIndependant)
				{
					if (mOutDeQs != null)
						mOutDeQs.MStopAll();
				}
			}
		}

		#endregion

		/// <summary>
		/// Error flags set during a session. SendSessionLog combines them into the error flag and
		/// tag, and SessionEnd clears them only after the log is sent.
		/// </summary>
		public bool PPop3ErrorOccurred
		{ get; set; }
		public bool PContentCheckPositive
		{ get; set; }
		public bool PVcheckPositive
		{ get; set; }
		public bool PGenErrorOccurred
		{ get; set; }
		public bool PSmtpErrorOccurred
		{ get; set; }
		public bool PSmtpQErrorOccurred
		{ get; set; }
		/// <summary>
		/// Per-session counters, zeroed in SessionStart and summarised in SessionEndReporting.
		/// </summary>
		public int PMsgCount
		{ get; set; }
		public Int64 PMsgSize
		{ get; set; }
		public int PNotRoutedCount
		{ get; set; }
		public int PSpamCount
		{ get; set; }
		public Int32 PVCheckCount
		{ get; set; }
		public Int32 PMsgTooBigCount
		{ get; set; }
		public Int64 PSizeTooBig
		{ get; set; }
		/// <summary>
		/// Null means no sent count was reported. Once it holds a value, SessionEndReporting resets
		/// it to 0 rather than back to null.
		/// </summary>
		public Int32? PMsgCountSentInSession
		{ get; set; }
		public long? PMsgSizeSentInSession
		{ get; set; }
		public bool PShouldReconnect
		{ get; set; }

		public void MInitCountdown(bool? fIncrement)
		{ mScheduler.MInitCountdown(fIncrement); }

		public Int32 PConnectionTimeout
		{ get; private set; }

		/// <summary>
		/// Set only by SessionStart and cleared only by SessionEnd. Each returns early when already
		/// in that state, so repeated calls do nothing.
		/// </summary>
		public bool PSessionInProgress
		{ get; private set; }
		/// <summary>
		/// Read from configuration on every access, so a refresh that changes the sequence mode
		/// takes effect at once. True means outgoing dequeuing is not bound to download sessions.
		/// </summary>
		public bool POutDeQIndependant
		{ get { return moPmgConfig.POptions.PSchedule.P_enumSequence == TalneFen.oclOptions.CSchedule.SessionSequence.OutQIndependent; } }

		#region Scheduler and timer

		void StartScheduler()
		{
			mScheduler = new oclScheduler(this, moPmgConfig);
		}

		/// <summary>
		/// With AutoReset false, each Enabled = true yields exactly one Elapsed event.
		/// </summary>
		void StartTimer()
		{
			timerTick = new System.Timers.Timer();
			timerTick.Interval = (TIMER_Interval_sec * 1000);
			timerTick.AutoReset = false;
			timerTick.Elapsed += new System.Timers.ElapsedEventHandler(timerTick_Elapsed);
			timerTick.Enabled = true;
		}
		AsyncClientServerLib.Message.oclServiceMessage.ConnState PConnState
		{ get; set; }

		/// <summary>
		/// One scheduling step. The timer is disabled for the whole step and re-armed in finally,
		/// so a slow step delays the next tick instead of overlapping with it.
		/// </summary>
		void timerTick_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
		{
			bool fStartPop3OK;
			bool fAntiSpam;

			timerTick.Enabled = false;
			try
			{
				Thread.CurrentThread.CurrentUICulture = mcurrCult;
				// Idle when no session is running, Connected during a session, and Disconnecting
				// once a stop was requested. The connect branch below may override it to
				// Connecting.
				PConnState = (PSessionInProgress
							? (PStopSessionRequested
							? AsyncClientServerLib.Message.oclServiceMessage.ConnState.Disconnecting
							: AsyncClientServerLib.Message.oclServiceMessage.ConnState.Connected)
							: AsyncClientServerLib.Message.oclServiceMessage.ConnState.Idle);

				if (mOutQMaint != null)
					mOutQMaint.MCheckQueueMaint();

				// For sessions already in progress
				if (PSessionInProgress)
				{
					PStartSessionRequested = false;
					// True means the session continues. Within it, a retry download can start only
					// when none is current and the scheduler is not stopped.
					if (mScheduler.MDecrementAndCheck(moPop3Downloads))
					{
						// fStartPop3
						if ((!mfPop3DownloadCurrent) &&
							(!mScheduler.PStopped) &&
							mScheduler.MCheckToConnect(out fStartPop3OK, out fAntiSpam))
							StartPop3Downloads(fStartPop3OK);
					}
					else
					{   // session termination
						// When no download object exists, the session ends directly. Otherwise the
						// finished handler is called here to detach events and release the task
						// lock, and SessionEnd then returns early if that handler already ended
						// the session.
						if (moPop3Downloads == null)
							SessionEnd();   // Licence issue, so never initialized
						else
						{  //  Required to catch unexpected stops
							moPop3Dwonloads_Pop3TasksFinished(this);
							SessionEnd();
						}
					}
				}
				else  // check if we have to launch a new session
				{
					// Configuration changes are applied only between sessions, so running tasks
					// never see settings change underneath them.
					if (moPmgConfig.PConfig.ParmsChangedGet())
						ReadParms(true);
					// Clear list of message IDs of messages that have been posted to incoming
					//   before the Incoming Report Delay has passed
					ClearIncomingMessageIDs();

					if (mScheduler.MCheckToConnect(out fStartPop3OK, out fAntiSpam))
					{
						// An invalid license is reported on every connect decision. A download
						// still starts when the scheduler marks it as anti-spam, even while
						// stopped.
						if (mScheduler.PStopped)
							NotifyInvalidUpgrade();

						if ((!mScheduler.PStopped) | fAntiSpam)
						{
							StartPop3Downloads(fStartPop3OK);
							PConnState = AsyncClientServerLib.Message.oclServiceMessage.ConnState.Connecting;
							// We must decrement straight after each launch of a download session
							//   so that an extended error-free session will not trigger a restart and a 
							//   new unwanted download session straight afterwards.
							mScheduler.MDecrementAndCheck(moPop3Downloads);
						}
					}
				}
				// Countdown and status go to clients on every tick, whichever branch ran.
				MSendCountDown(PConnState);
				MWriteStatus(string.Empty);
			}
			catch (Exception exc)
			{
				// Any exception in the step marks the general, POP3 and SMTP error flags, so the
				// next session log is flagged. It is also reported to clients and the event log.
				mRemCtlServer.MSendTextToAll(AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage,
											0, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Error,
											string.Format("Exception in ServiceHost.timerTick_Elapsed: {0}", GenUtilC.oclUtilC.RemoveAllCrLf(exc.Message)), false);
				PGenErrorOccurred = true;
				PPop3ErrorOccurred = true;
				PSmtpErrorOccurred = true;
				WriteToConsoleOrEventlog(string.Format("Exception dans timerTick_Elapsed: {0}", exc.Message), false, EventLogEntryType.Error, EVENTLOGID_FATAL_ERROR);
			}
			finally
			{ timerTick.Enabled = true; }
		}

		/// <summary>
		/// A null result means nothing was due and nothing is logged. True means IDs were cleared,
		/// which is logged only in debug. False means clearing failed, which is logged with the
		/// reason.
		/// </summary>
		void ClearIncomingMessageIDs()
		{
			string strMsg;
			bool? fChange = moPmgConfig.PServiceData.MDoPop3AccountMsgIDsToDelete(moPmgConfig.PConfig, moPmgConfig.PPop3Accounts, out strMsg);

			if (fChange.HasValue)
			{
				if (fChange.Value)
				{
					if (moPmgConfig.POptions.PfDebug)
						MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, "Cleared Incoming Message IDs for POP3 Account(s)", false,
							  AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Debug);
				}
				else
					MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
							PmgResources.Properties.Resources.GEN_Error + string.Format("Clearing list of Incoming Message IDs for POP3 Account(s): {0}", strMsg), false,
							AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Debug);
			}
		}
		/// <summary>
		/// Marks dequeuing as running so CloseHost waits for it to finish.
		/// </summary>
		public void MOutDeQSetBusy()
		{ mCurrentTaskLocks[TASKLOCK_OutDeQ].Reset(); }
		/// <summary>
		/// Marks dequeuing idle. When dequeuing is session-bound, a session is running and
		/// downloads are already done, this call is the one that ends the session. Otherwise the
		/// download finished handler ends it.
		/// </summary>
		public void MOutDeQAllIdle()
		{
			mCurrentTaskLocks[TASKLOCK_OutDeQ].Set();
			if ((!POutDeQIndependant) && (PSessionInProgress) && (!mfPop3DownloadCurrent))
			{	// only if download is also over (pitfall i.e one task > #pop2Threads)
				OutDeQStop();
				SessionEnd();
			}
		}

		#endregion

		#region session control

		/// <summary>
		/// The start time is taken after the notifications, and counters are zeroed so this
		/// session's summary does not include earlier sessions.
		/// </summary>
		void SessionStart()
		{
			if (PSessionInProgress)
				return;

			PSessionInProgress = true;
			SessionStartNotifications();
			mdatSessionStart = DateTime.Now;
			// Reinitialize counters
			PMsgCount = 0;
			PMsgSize = 0;
			PNotRoutedCount = 0;
			PSpamCount = 0;
			PVCheckCount = 0;
			PMsgTooBigCount = 0;
			PSizeTooBig = 0;
		}

		/// <summary>
		/// Reports active traces and flags trace files at or above the 1,024,000,000-byte limit. It
		/// also warns about license expiry, which sets the general and POP3 error flags so the
		/// session log is flagged.
		/// </summary>
		void SessionStartNotifications()
		{
			Int64 iCurrSize;

			if (moPmgConfig.POptions.PfPop3Trace)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, "POP3 protocol trace activated", false,
						  AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (moPmgConfig.POptions.PfInboundSmtpTrace)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, "SMTP trace for incoming mail activated", false,
						  AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (moPmgConfig.POutgoing.P_SmtpTrace1)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, "SMTP trace for outgoing queue activated", false,
						  AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.ImportantInfo);
			if (!MCheckFileTrace(moPmgConfig.POutgoing.P_SmtpTraceFile1, out iCurrSize))
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, -1,
				string.Format("SMTP server trace option has been disabled. Excessive trace file size: {0}",
				GenUtilC.oclUtilC.ShowSize(iCurrSize)), false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Error);
			if (moPmgConfig.POutgoing.P_SmtpTrace2)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, "SMTP trace for sending outgoing mail activated", false,
						  AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.ImportantInfo);
			if (!MCheckFileTrace(moPmgConfig.POutgoing.P_SmtpTraceFile2, out iCurrSize))
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, -1,
				string.Format("SMTP client trace option has been disabled. Excessive trace file size: {0}", GenUtilC.oclUtilC.ShowSize(iCurrSize)),
						  false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Error);
			if (moPmgConfig.POptions.PfInboundSmtpNotifyTrace)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, "SMTP trace for outgoing queue notifications activated", false,
						  AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.ImportantInfo);
			if (mOutQMaint != null)
			{
				if (!MCheckFileTrace(mOutQMaint.PTraceFile, out iCurrSize))
					MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, -1,
					String.Format("SMTP trace for outgoing queue notrifications ({0}) has been disabled. Excessive trace file size: {1}",
									Path.GetFileName(mOutQMaint.PTraceFile),
									GenUtilC.oclUtilC.ShowSize(iCurrSize)), false,
							AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Error);
			}
			if (moPmgConfig.PLicensePmg.P_Expires)
			{
				// For example, an expiry 10.5 days away gives 10.5, which is inside the 14-day
				// window, so a warning is issued. A negative value means the license has already
				// expired.
				double dblDaysToExpiration = (moPmgConfig.PLicensePmg.P_datExpiration - DateTime.Now).TotalDays;
				if (dblDaysToExpiration >= 0)
				{
					if (dblDaysToExpiration <= 14) // License key will expire ({0} days left)
					{
						string strMsg = String.Format(PmgResources.Properties.Resources.SESS_LicWillExpire, dblDaysToExpiration);
						MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, strMsg, false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Warning);
						// The event log receives this only for the first expiry message of the
						// day. The date is updated right after, so later messages that day are
						// console only.
						WriteToConsoleOrEventlog(strMsg,
								mdatLastLicenseExpiresWarningInReg == DateTime.Today,
								EventLogEntryType.Warning,
								EVENTLOG_LICENSE_EXPIRES);
						mdatLastLicenseExpiresWarningInReg = DateTime.Today;
						PGenErrorOccurred = true;
						PPop3ErrorOccurred = true;
					}
				}
				else
				{	// License key has expired. Upgrade it or dump it.
					string strMsg = PmgResources.Properties.Resources.SESS_LicExpired;
					MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, strMsg, false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Error);
					WriteToConsoleOrEventlog(strMsg,
							mdatLastLicenseExpiresWarningInReg == DateTime.Today,
							EventLogEntryType.Error,
							EVENTLOG_LICENSE_EXPIRES);
					mdatLastLicenseExpiresWarningInReg = DateTime.Today;
					PGenErrorOccurred = true;
					PPop3ErrorOccurred = true;
				}
			}
			if (moPmgConfig.POptions.PLogging.PfEventlogStartConn)
				WriteToEventLog(EventLogEntryType.Information, EVENTLOG_ENDCONN_OK, "POP3 Download session started.");
		}

		// This notification may be posted many times regardless of what 
		//   mfNotifyInvalidUpgradeInReg is set to
		void NotifyInvalidUpgrade()
		{
			// Each of the three lines goes to the clients and session logs with task number -1,
			// and to the event log only until the first call clears mfNotifyInvalidUpgradeInReg.
			List<string> alstrLogMsgAndInfo = new List<string>();
			alstrLogMsgAndInfo.Add(PmgResources.Properties.Resources.LIC_InvalidUpgrade1);
			alstrLogMsgAndInfo.Add(PmgResources.Properties.Resources.LIC_InvalidUpgrade2);
			alstrLogMsgAndInfo.Add(string.Format(PmgResources.Properties.Resources.LIC_InvalidUpgrade3, TalneFen.oclConfig.URL_Pmg));
			foreach (string strLogMsg in alstrLogMsgAndInfo)
			{
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, -1, PmgResources.Properties.Resources.GEN_Error + "- " + strLogMsg, false,
					  AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Error);
				WriteToConsoleOrEventlog(strLogMsg,
						!mfNotifyInvalidUpgradeInReg,
						EventLogEntryType.Error,
						EVENTLOG_LICENSEPROBLEM);
			}
			mfNotifyInvalidUpgradeInReg = false;
		}

		/// <summary>
		/// The in-progress flag is cleared first so re-entrant calls from the timer, finished
		/// handler or idle callback return early. Error flags are cleared only at the end because
		/// SendSessionLog reads them.
		/// </summary>
		void SessionEnd()
		{
			if (!PSessionInProgress)
				return;
			PSessionInProgress = false;
			// Priority-received flags are reset only when no SMTP messages remain queued, so
			// queued messages keep their priority markers.
			if (moPmgConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs.P_List.Count == 0)
			{
				// Reset PriorityReceived flags, not needed if qor msgs still queued
				moPmgConfig.PServiceData.POutgoingTemp.PPriorityHighReceived = false;
				moPmgConfig.PServiceData.POutgoingTemp.PPriorityNormalReceived = false;
				moPmgConfig.PServiceData.POutgoingTemp.PPriorityLowReceived = false;
			}
			string strMsgCounts;
			SessionEndReporting(out strMsgCounts);

			string strSortieAntiSpam;
			// The scheduler's retry accounting gets the reconnect request and the message count
			// summary. It may return anti-spam text, which is logged as a warning.
			mScheduler.MUpdateRetryCount(PShouldReconnect, false, strMsgCounts, out strSortieAntiSpam);
			if (!String.IsNullOrEmpty(strSortieAntiSpam))
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0, strSortieAntiSpam, false,
					  AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Warning);
			mScheduler.MInit();
			bool fSessionLogErrFlagSet;
			string strErrTag;
			SendSessionLog(out fSessionLogErrFlagSet, out strErrTag);
			// The "Terminated" line passes false for the session log flag because the session logs
			// were already sent by SendSessionLog.
			if (fSessionLogErrFlagSet)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
						// "Terminated! (<errflags>)
						string.Format((POutDeQIndependant ? PmgResources.Properties.Resources.SESS_Terminated_RecvOnly : PmgResources.Properties.Resources.SESS_TerminatedRecvSend) + ": {0}", strErrTag), false,
					  AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal, false);
			PSmtpQErrorOccurred = false; // Reset after log was sent
			PSmtpErrorOccurred = false; // Reset after log was sent
			PGenErrorOccurred = false; // Reset after log was sent
			PPop3ErrorOccurred = false;
			PVcheckPositive = false;
			PContentCheckPositive = false;
			mstrMsgCounts = string.Empty;
		}

		/// <summary>
		/// Only nonzero counts get a summary line. The sent line needs both a value and a count
		/// above zero. The connect log file is written only when session logging is enabled, and a
		/// failure there is logged rather than thrown.
		/// </summary>
		void SessionEndReporting(out string strMsgCounts)
		{
			// Write summary in processing log
			MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
					string.Format(PmgResources.Properties.Resources.SESS_Received, PMsgCount, GenUtilC.oclUtilC.ShowSize(PMsgSize)),
					false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (PNotRoutedCount > 0)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
						string.Format(PmgResources.Properties.Resources.SESS_NotRouted, PNotRoutedCount),
						false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (PVCheckCount > 0)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
						string.Format(PmgResources.Properties.Resources.SESS_VCheck, PVCheckCount),
						false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (PSpamCount > 0)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
						string.Format(PmgResources.Properties.Resources.SESS_Spam, PSpamCount),
						false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (PMsgTooBigCount > 0)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
						string.Format(PmgResources.Properties.Resources.SESS_TooBig, PMsgTooBigCount, GenUtilC.oclUtilC.ShowSize(PSizeTooBig)),
						false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			if (PMsgCountSentInSession.HasValue)
			{
				if (PMsgCountSentInSession.Value > 0)
					MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
						string.Format(PmgResources.Properties.Resources.SESS_Sent, PMsgCountSentInSession.Value, GenUtilC.oclUtilC.ShowSize(PMsgSizeSentInSession.Value)),
						false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal);
			}
			// Write session log to file
			if (moPmgConfig.POptions.PLogging.PLogSession)
			{
				try
				{
					oclLogFile ofichierlog = new oclLogFile(moPmgConfig.PConfig, null, TalneFen.oclOptions.CLogging.LogType.Connect, moPmgConfig.POptions.PLogging.PLogPeriod);
					ofichierlog.MLogConnect(mdatSessionStart,
							(DateTime.Now - mdatSessionStart).TotalMinutes,
							PMsgCount,
							PMsgSize,
							PMsgCountSentInSession.GetValueOrDefault(0),
							PMsgSizeSentInSession.GetValueOrDefault(0));
				}
				catch (Exception exc)
				{
					MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 1,
							PmgResources.Properties.Resources.GEN_Error + string.Format("Error writing log for download session: {0}", GenUtilC.oclUtilC.RemoveAllCrLf(exc.Message)),
							false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Error);
				}
			}
			// Give back to the caller info for session log notification
			strMsgCounts = String.Format(PmgResources.Properties.Resources.SESS_MsgCounts, PMsgCount, PNotRoutedCount, PMsgTooBigCount, PMsgSizeSentInSession.GetValueOrDefault(0));
			// Sent counters go back to 0 for the next session but keep a value, so later sessions
			// still take the sent-count path.
			if (PMsgCountSentInSession.HasValue)
			{
				PMsgCountSentInSession = 0;
				PMsgSizeSentInSession = 0;
			}
		}

		#region pop3 downloads management

		/// <summary>
		/// When a dequeuer exists and is not busy, the scheduler's MClearEC runs. If it returns
		/// false in debug mode, the general error flag is set. Short-circuit evaluation means
		/// MClearEC is not called when the dequeuer is absent or busy.
		/// </summary>
		void StartPop3Downloads(bool fIsErrorRetry)
		{
			if ((mOutDeQs != null) && (!mOutDeQs.PIsBusy) && (!mScheduler.MClearEC()) && (moPmgConfig.POptions.PfDebug))
			{
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
				 PmgResources.Properties.Resources.GEN_Debug + "Cleared current session status", false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Debug);
				PGenErrorOccurred = true;
			}
			mScheduler.MInitCountdown(null);  // prior to saving mSessionErrorCount for report

			// Send pre-session's xtern log, if any
			if ((mLogMsgXtern != null) && SessionLogToExternalRecipsDelayed())
				mLogMsgXtern.MSend();

			// Initialize POP3 downloads
			moPop3Downloads = new Tasks.oclPop3Downloads(this, moPmgConfig, fIsErrorRetry);
			// Events are attached before MStart so the finished callback cannot fire unobserved.
			PrepPop3Downloads(true);
			// Start POP3 downloads
			if (moPop3Downloads.MStart())
			{
				// On success the POP3 lock is reset (running), the session starts, and
				// session-bound dequeuing starts with it.
				mfPop3DownloadCurrent = true;
				mCurrentTaskLocks[TASKLOCK_Pop3Download].Reset();
				SessionStart();
				if (!POutDeQIndependant)
					OutDeQStart();
			}
			else	// thread count was set to 0 (explicitly or implicitly) => do nothing
			{
				// MStart returned false, so the events are detached and the object dropped. No
				// session is started.
				PrepPop3Downloads(false);
				moPop3Downloads = null;
			}
		}

		/// <summary>
		/// Clears the stop request, detaches and drops the download object, and ends the session
		/// unless session-bound dequeuing is still busy. In that case MOutDeQAllIdle ends it later.
		/// The POP3 lock is set last so CloseHost's wait returns only after this cleanup.
		/// </summary>
		void moPop3Dwonloads_Pop3TasksFinished(object sender)
		{
			if (moPmgConfig.POptions.PfDebug)
				MAddToLog(this, AsyncClientServerLib.Message.oclServiceMessage.MsgType.LogFileMessage, 0,
				  PmgResources.Properties.Resources.GEN_Debug + "called POP3 Tasks finished", false, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Debug);

			PStopSessionRequested = false;
			MWriteStatus("Idle.");
			PrepPop3Downloads(false);
			moPop3Downloads = null;
			mfPop3DownloadCurrent = false;
			if (POutDeQIndependant)
				SessionEnd();
			else
			{
				if (mOutDeQs == null)
					SessionEnd();
				else
				{
					if (mOutDeQs.PIsBusy)
						mScheduler.MInit();
					else
					{
						OutDeQStop();
						SessionEnd();
					}
				}
			}
			mCurrentTaskLocks[TASKLOCK_Pop3Download].Set();
		}

		/// <summary>
		/// Attach and detach must be paired on the same moPop3Downloads instance, which must be
		/// non-null.
		/// </summary>
		void PrepPop3Downloads(bool fAddEvents)
		{
			if (fAddEvents)
			{
				moPop3Downloads.EWriteLog += moPop3Dwonloads_WriteLog;
				moPop3Downloads.EWriteStatus += moPop3Downloads_WriteStatus;
				moPop3Downloads.EPop3TasksFinished += moPop3Dwonloads_Pop3TasksFinished;
			}
			else
			{
				moPop3Downloads.EWriteLog -= moPop3Dwonloads_WriteLog;
				moPop3Downloads.EWriteStatus -= moPop3Downloads_WriteStatus;
				moPop3Downloads.EPop3TasksFinished -= moPop3Dwonloads_Pop3TasksFinished;
			}
		}

		#endregion

		#region Session logging

		void SendSessionLog(out bool fSessionLogErrorFlagSet, out string strErrTag)
		{
			if (mLogMsgIntern != null)
				mLogMsgIntern.MAllInboundEndWithDone();

			// For example, with debug off and only the general error flag set, the log is not
			// flagged. A POP3 error, content hit, SMTP error or queue error flags it on its own. A
			// virus hit flags it only when the virus rule asks for that.
			fSessionLogErrorFlagSet = PGenErrorOccurred && moPmgConfig.POptions.PfDebug
								   || PPop3ErrorOccurred
								   || PContentCheckPositive
								   || (PVcheckPositive && moPmgConfig.PRules.PVirusCheck.PfSetErrFlag)
								   || PSmtpErrorOccurred || PSmtpQErrorOccurred
								   || (moPmgConfig.POptions.PfDebug && mfFirstTime);
			// For example, a POP3 error plus a virus hit gives " (P//V)". With debug on, a first
			// session that also has a general error gives " (P//V/E/1st)".
			strErrTag = String.Format(" ({0}/{1}/{2}",
					PPop3ErrorOccurred ? "P" : string.Empty,
					(PSmtpErrorOccurred || PSmtpQErrorOccurred) ? "S" : string.Empty,
					(PContentCheckPositive ? "C" : string.Empty) + (PVcheckPositive ? "V" : string.Empty));
			// The file tag always carries the general-error and first-session parts, whatever the
			// debug setting.
			string strErrTagFile = strErrTag + "/" + (PGenErrorOccurred ? "E" : string.Empty) + (mfFirstTime ? "/1st" : string.Empty);
			if (moPmgConfig.POptions.PfDebug)
				strErrTag = strErrTag + "/" + (PGenErrorOccurred ? "E" : string.Empty) + (mfFirstTime ? "/1st" : string.Empty);
			strErrTag = strErrTag + ")";
			if (mLogMsgIntern != null)
			{
				// The first argument is true when the log is flagged or when configuration does
				// not limit session logs to errors.
				mLogMsgIntern.MPrep(fSessionLogErrorFlagSet || !moPmgConfig.POptions.PLogging.PSendLogMsgOnlyIfError, strErrTag);
				mLogMsgIntern.MSend(); // Always send at this step to clear buffer
			}
			if (mLogMsgXtern != null)
			{
				mLogMsgXtern.MPrep(fSessionLogErrorFlagSet || !moPmgConfig.POptions.PLogging.PSendLogMsgOnlyIfError, strErrTag);
				// A delayed external log stays buffered until the next StartPop3Downloads sends
				// it.
				if (!SessionLogToExternalRecipsDelayed())
					mLogMsgXtern.MSend();
			}
			if (mLogMsgToFile != null)
			{
				// The file log is prepared as wanted when the log is flagged, on the first
				// session, or when disk logging is configured.
				mLogMsgToFile.MPrep(fSessionLogErrorFlagSet || mfFirstTime || moPmgConfig.POptions.PLogging.PSessionLogToDisk, strErrTagFile);
				mLogMsgToFile.MSend(); // Always send at this step to clear buffer
			}
			mfFirstTime = false;
		}

		/// <summary>
		/// External logs are delayed only when this service handles the outgoing queue and
		/// dequeuing is tied to sessions.
		/// </summary>
		bool SessionLogToExternalRecipsDelayed()
		{ return (moPmgConfig.POutgoing.P_TakeCareOf) && (!POutDeQIndependant); }

		public void MCheckAndFlagRemoveFrozen(ref bool fNeedWrOutQXml)
		{
			if (mOutQMaint != null)
				mOutQMaint.MCheckAndFlagRemoveFrozen(ref fNeedWrOutQXml);
		}

		/// <summary>
		/// An existing sink is reused with its recipients updated rather than recreated. An empty
		/// recipient list drops the sink, so MAddToLog and SendSessionLog skip it. The file sink is
		/// created once and kept.
		/// </summary>
		void ConfigSessLogMsgIntExt()
		{
			List<string> lstRecips = moPmgConfig.PRecipients.MGetRecips4SessionLog();
			if ((lstRecips != null) && (lstRecips.Count > 0))
			{
				string strRecips = string.Join(",", lstRecips.ToArray());
				if (mLogMsgIntern == null)
					mLogMsgIntern = new oclLogMsg(this, moPmgConfig, strRecips, oclLogMsg.LogType.InternalRecips);
				else
					mLogMsgIntern.PRecips = strRecips;
			}
			else
				mLogMsgIntern = null;

			string strXternRecips = moPmgConfig.POptions.PLogging.PSendLogMsgXtern;
			if (!String.IsNullOrEmpty(strXternRecips))
			{
				if (mLogMsgXtern == null)
					mLogMsgXtern = new oclLogMsg(this, moPmgConfig, strXternRecips, oclLogMsg.LogType.ExternaRecips);
				else
					mLogMsgXtern.PRecips = strXternRecips;
			}
			else
				mLogMsgXtern = null;

			if (mLogMsgToFile == null)
				mLogMsgToFile = new oclLogMsg(this, moPmgConfig, string.Empty, oclLogMsg.LogType.ToFile);
		}

		void moPop3Dwonloads_WriteLog(object sender, AsyncClientServerLib.Message.oclServiceMessage.MsgType messType, Int32 intTaskNumber, string strMsg, bool fAppendToPrev, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle messStyle)
		{
			MAddToLog(sender, messType, intTaskNumber, strMsg, fAppendToPrev, messStyle);
		}

		/// <summary>
		/// Text always goes to remote-control clients when the server exists. It goes to the
		/// session log sinks only when fAlsoToSessionLogMessage is true.
		/// </summary>
		public void MAddToLog(object sender, AsyncClientServerLib.Message.oclServiceMessage.MsgType messType, Int32 intTaskNumber, string strMsg, bool fAppendToPrev, AsyncClientServerLib.Message.oclServiceMessage.MessageStyle messStyle, bool fAlsoToSessionLogMessage)
		{
			if (mRemCtlServer != null)
				mRemCtlServer.MSendTextToAll(messType, intTaskNumber, messStyle, strMsg, fAppendToPrev);
			if (fAlsoToSessionLogMessage)
			{
				if (mLogMsgIntern != null)
					mLogMsgIntern.MAdd(messType, intTaskNumber, strMsg, fAppendToPrev);
				if (mLogMsgXtern != null)
					mLogMsgXtern.MAdd(messType, intTaskNumber, strMsg, fAppendToPrev);
				if (mLogMsgToFile != null)
					mLogMsgToFile.MAdd(messType, intTaskNumber, strMsg, fAppendToPrev);
			}
		}

		/// <summary>
		/// Defaults to also writing into the session log sinks.
		/// </summary>
		public void MAddToLog(object sender, AsyncClientServerLib.Message.oclServiceMessage.MsgType messType, Int32 intTaskNumber, string strMsg, bool fAppendToPrev = false,
			AsyncClientServerLib.Message.oclServiceMessage.MessageStyle messStyle = AsyncClientServerLib.Message.oclServiceMessage.MessageStyle.Normal)
		{
			MAddToLog(sender, messType, intTaskNumber, strMsg, fAppendToPrev, messStyle, true);
		}

		void moPop3Downloads_WriteStatus(object sender, String strMsg)
		{ MWriteStatus(strMsg); }

		/// <summary>
		/// While the scheduler is stopped, every status text is replaced with "Scheduler stopped".
		/// </summary>
		public void MWriteStatus(String strMsg)
		{
			if (mScheduler.PStopped)
				mRemCtlServer.MSendStatusToAll("Scheduler stopped");
			else
				mRemCtlServer.MSendStatusToAll(strMsg);
		}

		public void MSendCountDown()
		{
			mRemCtlServer.MSendCountDownToAll(PConnState, moPmgConfig.PServiceData.PStatusbarCountdown);

		}

		/// <summary>
		/// Stores the state first so later parameterless MSendCountDown calls send the same state.
		/// </summary>
		public void MSendCountDown(AsyncClientServerLib.Message.oclServiceMessage.ConnState connState)
		{
			PConnState = connState;
			MSendCountDown();
		}

		/// <summary>
		/// In interactive mode messages go only to the console (red for errors, yellow for
		/// warnings, cyan otherwise) and never to the event log. As a service, messages with
		/// fOnlyConsole set are not written anywhere.
		/// </summary>
		public static void WriteToConsoleOrEventlog(string strMessage, bool fOnlyConsole, EventLogEntryType eventlogType, int eventlogID)
		{
			if (Environment.UserInteractive)
			{
				ConsoleColor color = ConsoleColor.Cyan;
				if (eventlogType == EventLogEntryType.Error)
					color = ConsoleColor.Red;
				else if (eventlogType == EventLogEntryType.Warning)
					color = ConsoleColor.Yellow;
				oclConsoleHarness.WriteToConsole(color, strMessage);
				return;
			}
			if (!fOnlyConsole)
				WriteToEventLog(eventlogType, eventlogID, strMessage);
		}

		/// <summary>
		/// A new EventLog is opened for each entry. Any failure is swallowed, so logging never
		/// throws into the caller.
		/// </summary>
		public static void WriteToEventLog(EventLogEntryType eventlogType, int eventlogID, string strMessage)
		{
			try
			{
				EventLog eventLog = new EventLog("Application");
				eventLog.Source = "BELBEDOR.MailGate";
				eventLog.WriteEntry(strMessage, eventlogType, eventlogID);
			}
			catch (Exception)
			{ }
		}

		/// <summary>
		/// Returns false at or above 1,024,000,000 bytes. For example, a 1,500,000,000-byte file
		/// returns false with that size. A missing file returns true with size 0. An exception
		/// returns false with 1,024,000,001 so callers report it as over the limit.
		/// </summary>
		public static bool MCheckFileTrace(string strTraceFileName, out long lngCurrSize)
		{
			try
			{
				if (File.Exists(strTraceFileName))
				{
					lngCurrSize = new FileInfo(strTraceFileName).Length;
					return lngCurrSize < 1024000000L;
				}
				lngCurrSize = 0;
				return true;
			}
			catch (Exception)
			{
				lngCurrSize = 1024000001L;
				return false;
			}
		}

		#endregion

		#region Outgoing queue

		public void M_PutMsgIntoQoutQ(string strTag, RenroLin.oclVBPop3AccountRebex oPop3Connection, Int32 iMsg)
		{
			if (mOutQMaint != null)
				mOutQMaint.M_PutIntoQutQ(strTag, oPop3Connection, iMsg);
		}

		/// <summary>
		/// The folder check and queue maintenance apply whether this service handles the outgoing
		/// queue or only sends. A folder failure returns false, which makes OpenHost close the
		/// host. A listener that fails to construct is dropped without failing startup.
		/// </summary>
		bool StartOutQ()
		{
			if ((moPmgConfig.POutgoing.P_TakeCareOf) || (moPmgConfig.POutgoing.PAllowSendingOnly))
			{
				try
				{
					moPmgConfig.POutgoing.MCheckDir();
				}
				catch (Exception exc)
				{
					WriteToConsoleOrEventlog(
						string.Format("Cannot create folder for outgoing queue ({0}): {1}",
							moPmgConfig.POutgoing.P_OutQFolder, GenUtilC.oclUtilC.RemoveAllCrLf(exc.Message)),
							true,
							EventLogEntryType.Error,
							EVENTLOGID_StartConn);
					return false;
				}
				mOutQMaint = new oclOutQMaint(this, moPmgConfig);
			}
			if (moPmgConfig.POutgoing.P_TakeCareOf)
			{
				bool fOkay;
				mOutQ = new oclOutQ(this, moPmgConfig, out fOkay);
				if (!fOkay)
					mOutQ = null;
			}
			return true;
		}

		/// <summary>
		/// On refresh, the listener is restarted when its address or port changed, and stopped when
		/// outgoing handling was turned off. Restarting goes through StartOutQ, which also creates
		/// a new queue maintenance object.
		/// </summary>
		void QOutgoingCheckForPortChange()
		{
			if (moPmgConfig.POutgoing.P_TakeCareOf)
			{
				if ((mOutQ != null) && (mOutQ.MIpAddressOrPortChanged()))
				{
					mOutQ.MStopServer();
					mOutQ = null;
				}
				if (mOutQ == null)
					StartOutQ();
			}
			else
			{
				if (mOutQ != null)
				{
					mOutQ.MStopServer();
					mOutQ = null;
				}
			}
		}

		public void MWriteOutQXML(bool fAtOnce)
		{
			if (mOutQMaint != null)
			{
				mOutQMaint.MWriteOutQXML(fAtOnce);
			}
		}

		/// <summary>
		/// Creates and starts dequeuers only when none exist, so repeated calls are harmless. When
		/// outgoing handling is off, any existing dequeuers are stopped instead.
		/// </summary>
		void OutDeQStart()
		{
			if ((moPmgConfig.POutgoing.P_TakeCareOf) || (moPmgConfig.POutgoing.PAllowSendingOnly))
			{
				if (mOutDeQs == null)
				{
					mOutDeQs = new Tasks.oclOutDeQs(this, moPmgConfig);
					mOutDeQs.MStart();
				}
			}
			else
			{
				if (mOutDeQs != null)
					OutDeQStop();
			}
		}

		/// <summary>
		/// Clearing the reference after MStop lets the next OutDeQStart create a fresh instance.
		/// </summary>
		void OutDeQStop()
		{
			if (mOutDeQs != null)
			{
				mOutDeQs.MStop();
				mOutDeQs = null;
			}
		}

		#endregion

		#endregion
	}
}
