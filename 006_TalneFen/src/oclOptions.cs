using System;
using System.Net.Mail;
using System.IO;
using GenUtilC;

namespace TalneFen
{
	/// <summary>
	/// Options for this app.
	/// </summary>
	public class oclOptions
	{
		public const string SECTION_Options = "Options";

		public const int INCMSG_MaxAddresses = 2000;

		private const string BRACKET_Open = "[";
		private const string BRACKET_Close = "]";
		private const string INIPARM_RAS_CONNECTION = "DialUp Connection";
		private const string INIPARM_RAS_USERNAME = "DialUp Username";
		private const string INIPARM_RAS_PASSWORD = "DialUp Password";
		private const string INIPARM_USE_RAS = "Use DialUp Connection";
		private const string INIPARM_RAS_RETRIES = "DialUp Retries";
		private const string INIPARM_RasAlwaysHangUp = "Always hang up dial-up connection";
		private const string INIPARM_Debug = "Debug";
		private const string INIPARM_POP3Trace = "POP3 Trace";
		private const string INIPARM_InboundSMTPTrace = "Inbound SMTP Trace";
		private const string INIPARM_AllowAllSslCipherSuites = "Allow all SSL Cipher Suites";
		private const string INIPARM_AllowAllSslVersions = "Allow all SSL Versions";
		private const string INIPARM_TIMERBIAS_WITHCONNECTION = "Timerbias with connection";
		private const string INIPARM_TIMERBIAS_WITHOUTCONNECTION = "Timerbias without connection";
		private const string INIPARM_TIMEREVENT_STARTPOPTRANSFERT = "Timerevent start POP transfert";
		private const string INIPARM_OutgoingTemplatesUpToDate = "Templates up to date";
		private const string INIPARM_TemplateLangID = "Template oeLangID";

		/// <summary>
		/// Static, so one setting is shared by every options instance.
		/// </summary>
		public static bool SSLCipher_ShowInSessionLog = false;

		private const string POP3TraceFileRoot = "PmgPOP3Trace{0}.txt";
		private const string INBOUNDSMTPTraceFileRoot = "PmgInboundSmtpTrace{0}.txt";
		private const string INBOUNDSMTPNotifyTraceFile = "PmgSmtpNotifyTrace.txt";

		/// <summary>
		/// If strOutgoingTemplatesUpToDate != "true", PythSvc.MakeBelbedorOutgoingTemplates needs to be run after an update installation.
		/// </summary>
		public bool P_OutgoingTemplatesUpToDate { get; set; }

		/// <summary>
		/// Language ID selected by user for localized outgoing messages, such as Session Start message, Accidental Belbedor Receipt, etc..
		/// </summary>
		public oclConfig.oeLangID PenumTemplateLangID { get; set; }

		/// <summary>
		/// Raw schedule.
		/// </summary>
		public CSchedule PSchedule { get; set; }

		/// <summary>
		/// Logging schedule.
		/// </summary>
		public CLogging PLogging { get; set; }

		/// <summary>
		/// fDebug
		/// </summary>
		public bool PfDebug { get; private set; }
		/// <summary>
		/// fDebugCrash
		/// </summary>
		public bool PfDebugCrash { get; private set; }
		/// <summary>
		/// fDebugStartupLog
		/// </summary>
		public bool PfDebugStartupLog { get; private set; }

		/// <summary>
		/// True if dumping POP3 traffic.
		/// </summary>
		public bool PfPop3Trace { get; set; }

		/// <summary>
		/// File to dump to if dumping.
		/// </summary>
		public string PstrPop3TraceFile
		{
			// Needs the constructor that takes a config whenever the flag is set, because the
			// default constructor leaves moConfig null. The returned path still holds the {0}
			// placeholder of the file root.
			get { return PfPop3Trace ? Path.Combine(moConfig.PConfigFolder, POP3TraceFileRoot) : string.Empty; }
		}

		/// <summary>
		/// True if dumping inbound SMTP traffic.
		/// </summary>
		public bool PfInboundSmtpTrace { get; set; }

		/// <summary>
		/// File to dump inbound SMTP to if dumping.
		/// </summary>
		public string PstrInboundSmtpTraceFile
		{
			// Same as the POP3 trace path: needs moConfig when the flag is set, and the {0}
			// placeholder is left in.
			get { return PfInboundSmtpTrace ? Path.Combine(moConfig.PConfigFolder, INBOUNDSMTPTraceFileRoot) : string.Empty; }
		}

		/// <summary>
		/// True if dumping inbound Notify SMTP traffic.
		/// </summary>
		public bool PfInboundSmtpNotifyTrace { get; set; }

		/// <summary>
		/// File to dump inbound Notify SMTP to if dumping.
		/// </summary>
		public string PstrInBoundSmtpNotifyTraceFile
		{
			get { return PfInboundSmtpNotifyTrace ? Path.Combine(moConfig.PConfigFolder, INBOUNDSMTPNotifyTraceFile) : string.Empty; }
		}

		private oclConfig.oeLangID mUI_Language;
		private const string INIPARM_UI_LangID = "UI Language";

		/// <summary>
		/// User's language setting for user interface.
		/// </summary>
		public oclConfig.oeLangID P_UI_Language
		{
			get { return mUI_Language; }
			set
			{
				mUI_Language = value;
				// Unlike the other options, the setter writes to the INI file at once rather than
				// waiting for M_ToFile. It needs moConfig to be set.
				new oclIniReader(moConfig.ConfigIniFile).Write(SECTION_Options, INIPARM_UI_LangID, oclConfig.LangIdToString(value));
			}
		}

		/// <summary>
		/// This method is used to get the UI language in the case it is not yet part of
		/// an active oclOptions instance, which is specifically the time just after ConfigInfo is
		/// created by a successful Start Belbedor Config Wizard.
		/// </summary>
		/// <param name="oConfig">pythSvc Config instance.</param>
		/// <returns>Language ID from INI file</returns>
		public static oclConfig.oeLangID MGet_UI_Language(oclConfig oConfig)
		{
			// Static, so it can read the language before any options instance exists. A missing
			// entry passes an empty string to StringToLangId.
			return oclConfig.StringToLangId(new oclIniReader(oConfig.ConfigIniFile).ReadString(SECTION_Options, INIPARM_UI_LangID, string.Empty));
		}

		/// <summary>
		/// Timer bias with connection.
		/// </summary>
		public int PTimerbiasWithConnection { get; private set; }
		/// <summary>
		/// Timer bias without connection.
		/// </summary>
		public int PTimerbiasWithoutConnection { get; private set; }
		/// <summary>
		/// Timer event for starting the POP transfer.
		/// </summary>
		public int PTimereventStartPopTransfert { get; private set; }

		private oclConfig moConfig;

		// Use this when re-reading config file for the GUI only, i.e. create a new options object
		// rather than re-reading this one from file, which when running as a service, could be doing
		// something at the same time.
		/// <summary>
		/// Don't use this ctor when running as a service. This ctor does not support validation of the options.
		/// </summary>
		public oclOptions()
		{
			moConfig = null;
			PSchedule = null;
			PLogging = null;
		}

		/// <summary>
		/// Ctor
		/// </summary>
		/// <param name="oConfig"></param>
		public oclOptions(oclConfig oConfig)
		{
			moConfig = oConfig;
			// CSchedule and CLogging read their own sections in their constructors, so all three
			// parts come from the file in one pass.
			PSchedule = new CSchedule(oConfig);
			PLogging = new CLogging(oConfig);
			m_FromFile();
		}

		public const string MAILFROM_Application = "Belbedor@MailGate";

		public bool PAllowAllSslCipherSuites = false;
		public bool PAllowAllSslVersions = false;

		/// <summary>
		/// The instance has a copy of options. If we were running as a service, that copy needs
		/// be updated whenever someone changes options. That's what this method is for.
		/// </summary>
		public void MRefresh()
		{
			m_FromFile();
			PSchedule.MRefresh();
			PLogging.MRefresh();
		}

		/// <summary>
		/// The instance has a copy of options. This function updates them from the INI file.
		/// </summary>
		private void m_FromFile()
		{
			var oIni = new oclIniReader(moConfig.ConfigIniFile);
			int intDebugMode;
			intDebugMode = oIni.ReadInteger(SECTION_Options, INIPARM_Debug, 0);
			// Debug is read as decimal digits. The units digit set to 1 turns on PfDebug. The tens
			// digit set to 1 turns on PfDebugCrash, and set to 2 turns on PfDebugStartupLog, so
			// those two never both hold. For example 21 gives debug plus startup log, 11 gives
			// debug plus crash, and 10 gives crash only. A negative value leaves all three false
			// because its remainders are negative.
			PfDebug = intDebugMode % 10 == 1;
			intDebugMode /= 10;
			PfDebugCrash = intDebugMode % 10 == 1;
			PfDebugStartupLog = intDebugMode % 10 == 2;

			// Default for old installations.
			PAllowAllSslCipherSuites = oIni.ReadCreateBoolean(SECTION_Options, INIPARM_AllowAllSslCipherSuites, false);
			PAllowAllSslVersions = oIni.ReadCreateBoolean(SECTION_Options, INIPARM_AllowAllSslVersions, false);
			int intSmtpTrace;
			intSmtpTrace = oIni.ReadInteger(SECTION_Options, INIPARM_InboundSMTPTrace, 0);
			// Inbound SMTP Trace is a bit mask. 1 traces inbound SMTP, 2 traces Notify SMTP, and 3
			// traces both.
			PfInboundSmtpTrace = (intSmtpTrace & 1) == 1;
			PfInboundSmtpNotifyTrace = (intSmtpTrace & 2) == 2;

			P_OutgoingTemplatesUpToDate = oIni.ReadBoolean(SECTION_Options, INIPARM_OutgoingTemplatesUpToDate, false);
			PenumTemplateLangID = oclConfig.StringToLangId(oIni.ReadString(SECTION_Options, INIPARM_TemplateLangID, oclConfig.LangIdToString(oclConfig.oeLangID.English)));

			mUI_Language = oclConfig.StringToLangId(oIni.ReadString(SECTION_Options, INIPARM_UI_LangID, string.Empty));

			// Timer values are only read when running as a service. Otherwise they stay 0.
			if( moConfig.PfRunningAsService )
			{
				// The order of these clamps matters. Each value is first limited to 1..100 with
				// its own default. Then without-connection is raised to at least 2. Then
				// with-connection is forced above without-connection. Last, the POP start event is
				// capped at without-connection. For example with=5, without=5, start=10 ends as
				// with=6, without=5, start=5.
				PTimerbiasWithConnection = oIni.ReadCreateInteger(SECTION_Options, INIPARM_TIMERBIAS_WITHCONNECTION, 18);
				if( PTimerbiasWithConnection > 100 || PTimerbiasWithConnection < 1 ) PTimerbiasWithConnection = 18;
				PTimerbiasWithoutConnection = oIni.ReadCreateInteger(SECTION_Options, INIPARM_TIMERBIAS_WITHOUTCONNECTION, 5);
				if( PTimerbiasWithoutConnection > 100 || PTimerbiasWithoutConnection < 1 ) PTimerbiasWithoutConnection = 5;
				// After the range check this can only raise 1 to 2.
				if( PTimerbiasWithoutConnection < 2 ) PTimerbiasWithoutConnection = 2;
				PTimereventStartPopTransfert = oIni.ReadCreateInteger(SECTION_Options, INIPARM_TIMEREVENT_STARTPOPTRANSFERT, 4);
				// Only the upper bound is checked here. The lower bound of 1 is applied below,
				// after the cap against without-connection.
				if( PTimereventStartPopTransfert > 100 ) PTimereventStartPopTransfert = 4;
				if( PTimerbiasWithConnection <= PTimerbiasWithoutConnection ) PTimerbiasWithConnection = PTimerbiasWithoutConnection + 1;
				if( PTimereventStartPopTransfert > PTimerbiasWithoutConnection ) PTimereventStartPopTransfert = PTimerbiasWithoutConnection;
				else if( PTimereventStartPopTransfert < 1 ) PTimereventStartPopTransfert = 1;
			}
		}

		/// <summary>
		/// Save all options to file.
		/// </summary>
		public bool M_ToFile()
		{
			bool fSave = true;
			// Only the template language is written here. The UI language is saved by its setter,
			// and schedule and logging by their own M_ToFile.
			if( moConfig == null ) throw new Exception("Options class not initialized. Use other constructor.");

			var oIni = new oclIniReader(moConfig.ConfigIniFile);

			fSave &= oIni.Write(SECTION_Options, INIPARM_TemplateLangID, oclConfig.LangIdToString(PenumTemplateLangID));

			return fSave;
		}

		/// <summary>
		/// M_ToFile_OutgoingTemplatesUpToDate
		/// </summary>
		public void M_ToFile_OutgoingTemplatesUpToDate(bool fUpToDate)
		{
			if( moConfig == null ) throw new Exception("Options class not initialized. Use other constructor.");

			var oIni = new oclIniReader(moConfig.ConfigIniFile);

			// XOR means the entry is written only when the stored value differs from the requested
			// one, which avoids needless file writes.
			if( oIni.ReadBoolean(SECTION_Options, INIPARM_OutgoingTemplatesUpToDate, false) ^ fUpToDate )
				oIni.Write(SECTION_Options, INIPARM_OutgoingTemplatesUpToDate, fUpToDate);

			P_OutgoingTemplatesUpToDate = true;	// we asked them to run when it isn't so, but now they have, so OutgoingTemplates are now up to date.
		}

		#region Schedule Options

		/// <summary>
		/// Schedule class
		/// </summary>
		public class CSchedule
		{
			private const string INISECTION_SCHEDULE = "Schedule";
			private const string INIPARM_CONNECT_EVERY = "Connect every";
			private const string INIPARM_CONNECT_BETWEEN = "Connect between";
			private const string INIPARM_SendHighPri = "Send High priority messages";
			private const string INIPARM_SendNormalPri = "Send Normal priority messages";
			private const string INIPARM_SendLowPri = "Send Low priority messages";
			private const string INIPARM_MAXRETRIES = "Retries after connection error";
			private const string INIPARM_RETRYDELAY = "Retry after";
			private const string INIPARM_Sequence = "Sequence of operations";
			private const string INIPARM_StayInOutQ = "Stay in OutQ";
			private const string INIPARM_FreezeBigOg = "Send big outgoing msgs";

			/// <summary>
			/// The integer values are stored in the INI file, so reordering these members changes
			/// the meaning of saved settings.
			/// </summary>
			public enum SessionSequence
			{
				OutgoingFirst,
				IncomingFirst,
				Both,
				OutQIndependent
			};

			private oclConfig moConfig;
			/// <summary>
			/// Ctor
			/// </summary>
			public CSchedule(oclConfig oConfig)
			{
				moConfig = oConfig;
				MRefresh();
			}

			/// <summary>
			/// INI refresh
			/// </summary>
			public void MRefresh()
			{
				m_FromFile();
			}

			/// <summary>
			/// fConnectEvery
			/// </summary>
			public bool PfConnectEvery { get; set; }
			/// <summary>
			/// timConnectEvery
			/// </summary>
			public TimeSpan PtimConnectEvery { get; set; }

			/// <summary>
			/// A public instance field, used as the delay for any priority entry that is missing or
			/// unparsable.
			/// </summary>
			public TimeSpan OUTQ_TIMDELAY_Default = new TimeSpan(0, 30, 0);

			/// <summary>
			/// fConnectAt
			/// </summary>
			public bool PfConnectAt { get; set; }
			/// <summary>
			/// P_timConnectAt
			/// </summary>
			public DateTime P_timConnectAt = DateTime.MinValue;

			/// <summary>
			/// fBetween
			/// </summary>
			public bool P_fBetweenPeriod { get; set; }
			/// <summary>
			/// timBetweenLow
			/// </summary>
			public DateTime P_timBetweenLow { get; set; }
			/// <summary>
			/// timBetweenHigh
			/// </summary>
			public DateTime P_timBetweenHigh { get; set; }
			/// <summary>
			/// MaxRetries
			/// </summary>
			public int P_MaxRetries { get; set; }
			/// <summary>
			/// fRetryAfter
			/// </summary>
			public TimeSpan P_timRetryDelay { get; set; }
			/// <summary>
			/// enum
			/// </summary>
			public SessionSequence P_enumSequence { get; set; }

			/// <summary>
			/// Outbound queue options penumSendHighPri
			/// </summary>
			public SendOutQ P_enumSendHighPriOption { get; set; }
			/// <summary>
			/// Outbound queue options penumSendNormalPri
			/// </summary>
			public SendOutQ P_enumSendNormalPriOption { get; set; }
			/// <summary>
			/// Outbound queue options penumSendLowPri
			/// </summary>
			public SendOutQ P_enumSendLowPriOption { get; set; }

			/// <summary>
			/// Timing for enumSendHighPri
			/// </summary>
			public TimeSpan P_timDelayHighPri { get; set; }
			/// <summary>
			/// Timing for enumSendNormalPri
			/// </summary>
			public TimeSpan P_timDelayNormalPri { get; set; }
			/// <summary>
			/// Timing for enumSendLowPri
			/// </summary>
			public TimeSpan P_timDelayLowPri { get; set; }

			/// <summary>
			/// Read from INI file
			/// </summary>
			private void m_FromFile()
			{
				var oIni = new oclIniReader(moConfig.ConfigIniFile);
				string strConnectEvery, strNow;
				string[] astrConnectEvery, astrConnectBetween;
				TimeSpan timConnectEvery, timWrk;
				TimeSpan timDelay;
				SendOutQ enumSendQ;

				strConnectEvery = oIni.ReadString(INISECTION_SCHEDULE, INIPARM_CONNECT_EVERY, string.Empty);

				// Ten minutes is the interval used when the entry is empty, or when its second
				// part is missing or does not parse.
				timConnectEvery = new TimeSpan(0, 10, 0);
				if( string.IsNullOrEmpty(strConnectEvery) )
				{
					PfConnectEvery = false;
					PtimConnectEvery = timConnectEvery;
				}
				else
				{
					astrConnectEvery = strConnectEvery.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
					if( astrConnectEvery.Length > 0 )
					{
						strNow = astrConnectEvery[0].Trim();
						// Only the exact text "1" enables connect-every. If the entry splits into
						// nothing, such as ",,", the flag keeps its value from the previous
						// refresh.
						PfConnectEvery = string.Equals(strNow, "1");
					}
					PtimConnectEvery = timConnectEvery;
					if( astrConnectEvery.Length > 1 && TimeSpan.TryParse(astrConnectEvery[1], out timWrk) )
					{
						PtimConnectEvery = timWrk;
					}
				}

				// The entry has the form "flag,low,high". A time-only text parses as that time on
				// the current date.
				astrConnectBetween = oIni.ReadString(INISECTION_SCHEDULE, INIPARM_CONNECT_BETWEEN, string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);

				P_fBetweenPeriod = false;
				P_timBetweenLow = DateTime.MaxValue;
				P_timBetweenHigh = DateTime.MaxValue;
				DateTime timWrkDt;

				if( astrConnectBetween != null && astrConnectBetween.Length > 0 )
				{
					P_fBetweenPeriod = oclConfig.StringToBool(astrConnectBetween[0]);
					if( astrConnectBetween.Length > 1 && DateTime.TryParse(astrConnectBetween[1], out timWrkDt) )
					{
						P_timBetweenLow = timWrkDt;
					}
					if( astrConnectBetween.Length > 2 && DateTime.TryParse(astrConnectBetween[2], out timWrkDt) )
					{
						P_timBetweenHigh = timWrkDt;
					}
				}

				// If either bound is missing or unparsable, the period is disabled and both bounds
				// are reset to MinValue.
				if( P_timBetweenLow == DateTime.MaxValue || P_timBetweenHigh == DateTime.MaxValue )
				{ P_fBetweenPeriod = false; P_timBetweenLow = DateTime.MinValue; P_timBetweenHigh = DateTime.MinValue; }
				// Low must be strictly earlier than high. Otherwise the period is disabled, but
				// the parsed times are kept.
				if( P_fBetweenPeriod && P_timBetweenLow >= P_timBetweenHigh )
				{ P_fBetweenPeriod = false; }

				PfConnectAt = false;

				P_MaxRetries = oIni.ReadInteger(INISECTION_SCHEDULE, INIPARM_MAXRETRIES, 0);
				strNow = oIni.ReadString(INISECTION_SCHEDULE, INIPARM_RETRYDELAY, string.Empty);
				P_timRetryDelay = TimeSpan.MaxValue;
				if( !string.IsNullOrEmpty(strNow) && TimeSpan.TryParse(strNow, out timWrk) )
				{
					P_timRetryDelay = timWrk;
				}
				// The retry delay must lie between 1 minute and 23 hours. Outside that range, or
				// if it is missing, retries are turned off and the delay becomes 5 minutes. For
				// example "00:00:30" gives MaxRetries 0 and a delay of 00:05:00.
				if( P_timRetryDelay == TimeSpan.MaxValue || P_timRetryDelay < new TimeSpan(0, 1, 0) || P_timRetryDelay > new TimeSpan(23, 0, 0) )
				{ P_MaxRetries = 0; P_timRetryDelay = new TimeSpan(0, 5, 0); }

				GetTimingParms(oIni.ReadString(INISECTION_SCHEDULE, INIPARM_SendHighPri, string.Empty), out enumSendQ, out timDelay, OUTQ_TIMDELAY_Default);
				P_enumSendHighPriOption = enumSendQ;
				P_timDelayHighPri = timDelay;
				GetTimingParms(oIni.ReadString(INISECTION_SCHEDULE, INIPARM_SendNormalPri, string.Empty), out enumSendQ, out timDelay, OUTQ_TIMDELAY_Default);
				P_enumSendNormalPriOption = enumSendQ;
				P_timDelayNormalPri = timDelay;
				GetTimingParms(oIni.ReadString(INISECTION_SCHEDULE, INIPARM_SendLowPri, string.Empty), out enumSendQ, out timDelay, OUTQ_TIMDELAY_Default);
				P_enumSendLowPriOption = enumSendQ;
				P_timDelayLowPri = timDelay;

				// The default is OutQIndependent (3). Values 0 and 1 are folded into Both, and any
				// unknown integer becomes OutQIndependent.
				P_enumSequence = (SessionSequence)oIni.ReadInteger(INISECTION_SCHEDULE, INIPARM_Sequence, (int)SessionSequence.OutQIndependent);
				switch( P_enumSequence )
				{
					case SessionSequence.OutgoingFirst:
					case SessionSequence.IncomingFirst:
						P_enumSequence = SessionSequence.Both;
						break;
					case SessionSequence.Both: break;
					case SessionSequence.OutQIndependent: break;
					default:
						P_enumSequence = SessionSequence.OutQIndependent;
						break;
				}
				// Without send entries the sequence's own defaults apply (CollectFor is not offered with OutQIndependent).
				if( string.IsNullOrEmpty(oIni.ReadString(INISECTION_SCHEDULE, INIPARM_SendHighPri, string.Empty)) )
					M_SendOutSetDefaults();
			}

			/// <summary>
			/// Write options to INI file.
			/// </summary>
			public bool M_ToFile()
			{
				var oIni = new oclIniReader(moConfig.ConfigIniFile);
				bool fSave = true;
				string strConnectEvery, strConnectBetween, strVal;

				fSave &= oIni.Write(INISECTION_SCHEDULE, INIPARM_Sequence, (int)P_enumSequence);
				strConnectEvery = oclConfig.BoolToString(PfConnectEvery) + "," + oclConfig.TimeSpanToString(PtimConnectEvery);
				fSave &= oIni.Write(INISECTION_SCHEDULE, INIPARM_CONNECT_EVERY, strConnectEvery);
				// Only the time of day of each bound is saved. The date part read back from the
				// file is not kept.
				strConnectBetween = oclConfig.BoolToString(P_fBetweenPeriod) + "," + oclConfig.TimeSpanToString(P_timBetweenLow.TimeOfDay) + ","
				                    + oclConfig.TimeSpanToString(P_timBetweenHigh.TimeOfDay);
				fSave &= oIni.Write(INISECTION_SCHEDULE, INIPARM_CONNECT_BETWEEN, strConnectBetween);
				fSave &= oIni.Write(INISECTION_SCHEDULE, INIPARM_MAXRETRIES, P_MaxRetries);
				fSave &= oIni.Write(INISECTION_SCHEDULE, INIPARM_RETRYDELAY, oclConfig.TimeSpanToString(P_timRetryDelay));

				strVal = ((int)P_enumSendHighPriOption) + "," + oclConfig.TimeSpanToString(P_timDelayHighPri);
				fSave &= oIni.Write(INISECTION_SCHEDULE, INIPARM_SendHighPri, strVal);
				strVal = ((int)P_enumSendNormalPriOption) + "," + oclConfig.TimeSpanToString(P_timDelayNormalPri);
				fSave &= oIni.Write(INISECTION_SCHEDULE, INIPARM_SendNormalPri, strVal);
				strVal = ((int)P_enumSendLowPriOption) + "," + oclConfig.TimeSpanToString(P_timDelayLowPri);
				fSave &= oIni.Write(INISECTION_SCHEDULE, INIPARM_SendLowPri, strVal);

				return fSave;
			}

			/// <summary>
			/// Format of each entry is a pair, enumSendPri and timDelayPri, separated by commas, where
			/// enumSendPri is an int corresponding to the value in the enum SendOutQ above,
			/// delimited by commas, and timDelayPri is a TimeSpan, including the days value
			/// if not 0, formatted as d.HH:MM:SS (or as HH:MM:SS, depreciated format)
			/// </summary>
			/// <param name="strParm">raw entry string</param>
			/// <param name="enumSendPri">Out</param>
			/// <param name="timDelayPri">Out</param>
			/// <param name="defaultTS"></param>
			private static void GetTimingParms(string strParm, out SendOutQ enumSendPri, out TimeSpan timDelayPri, TimeSpan defaultTS)
			{
				enumSendPri = SendOutQ.CollectFor;
				timDelayPri = defaultTS;

				// strParm must not be null; the callers pass ReadString results with an empty
				// default. At least two parts are needed, so a lone "2" keeps the defaults
				// CollectFor and OUTQ_TIMDELAY_Default.
				string[] astrParms = strParm.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
				int intWrk;
				if( astrParms != null && astrParms.Length > 1 && int.TryParse(astrParms[0], out intWrk) )
				{
					enumSendPri = (SendOutQ)intWrk;
					// An unknown integer falls back to CollectFor, but the delay part is still
					// parsed.
					switch( enumSendPri )
					{
						case SendOutQ.WhenConnected: break;
						case SendOutQ.CollectFor: break;
						case SendOutQ.Immediately: break;
						case SendOutQ.Never: break;
						default:
							enumSendPri = SendOutQ.CollectFor;
							break;
					}
					TimeSpan timWrk;
					if( astrParms.Length > 1 && TimeSpan.TryParse(astrParms[1], out timWrk) )
					{
						timDelayPri = timWrk;
					}
				}
			}

			/// <summary>
			/// The integer values are written to the INI file, so their order must not change.
			/// </summary>
			public enum SendOutQ
			{
				WhenConnected,
				CollectFor,
				Immediately,
				Never
			};

			/// <summary>
			/// Set sendout defaults.
			/// </summary>
			public void M_SendOutSetDefaults()
			{
				// In OutQIndependent mode every priority is sent at once after 5 minutes.
				// Otherwise high is sent at once, normal is collected for 30 minutes, and low
				// waits for a connection with a 3-hour delay.
				if( P_enumSequence == SessionSequence.OutQIndependent )
				{
					P_enumSendHighPriOption = SendOutQ.Immediately;
					P_timDelayHighPri = new TimeSpan(0, 5, 0);
					P_enumSendNormalPriOption = SendOutQ.Immediately;
					P_timDelayNormalPri = new TimeSpan(0, 5, 0);
					P_enumSendLowPriOption = SendOutQ.Immediately;
					P_timDelayLowPri = new TimeSpan(0, 5, 0);
				}
				else
				{
					P_enumSendHighPriOption = SendOutQ.Immediately;
					P_timDelayHighPri = new TimeSpan(0, 5, 0);
					P_enumSendNormalPriOption = SendOutQ.CollectFor;
					P_timDelayNormalPri = new TimeSpan(0, 30, 0);
					P_enumSendLowPriOption = SendOutQ.WhenConnected;
					P_timDelayLowPri = new TimeSpan(3, 0, 0);
				}
			}
		}
		#endregion

		#region Logging Options

		/// <summary>
		/// Logging class
		/// </summary>
		public class CLogging
		{
			public const string SUBFOLDER_Log = "Log";

			private const string INIPARM_EVENTREPORTING = "Windows Eventlog";
			private const string INIPARM_LOG_PERIOD = "Message log period";
			private const string INIPARM_LOG_OUTGOING = "Outgoing message log";
			private const string INIPARM_LOG_INCOMING = "Incoming message log";
			private const string INIPARM_LOG_CONNECTION = "Connection log";
			private const string INIPARM_LOG_OnlyIfError = "Send Logmessage only if error";
			private const string INIPARM_ERRTHRESHOLD_Pop3Connect = "ErrorThreshold_Pop3_Connection";
			private const string INIPARM_LOG_SendToRemote = "Send Logmessage to Remote";
			private const string INIPARM_LOG_FromAddr = "Logmessage From Address";
			private const string INIPARM_SessionLogToDisk = "LogMsg to disk";

			public const int IDXLOG_DoIt = 0;
			public const int IDXLOG_From = 1;
			public const int IDXLOG_To = 2;
			public const int IDXLOG_Subject = 3;
			public const int IDXLOG_OrigIP = 4;

			public enum LogType
			{
				Incoming = 10,
				Outgoing = 11,
				Connect = 12
			}

			public enum LogPeriod
			{
				Daily,
				Monthly
			};

			private oclConfig moConfig;

			/// <summary>
			/// Ctor
			/// </summary>
			public CLogging(oclConfig oConfig)
			{
				moConfig = oConfig;
				MRefresh();
			}

			public void MRefresh()
			{
				m_FromFile();
			}

			/// <summary>
			/// bool for logging of start connection into eventlog.
			/// </summary>
			public bool PfEventlogStartConn { get; set; }

			/// <summary>
			/// bool for logging of ended/error-free connection into eventlog.
			/// </summary>
			public bool PfEventlogEndConnOK { get; set; }

			/// <summary>
			/// bool for logging of ended connection/connection with error(s) into eventlog.
			/// </summary>
			public bool PfEventlogEndConnErr { get; set; }

			/// <summary>
			/// LogPeriodstring
			/// </summary>
			public LogPeriod PLogPeriod { get; set; }

			/// <summary>
			/// xLogPath
			/// </summary>
			public string PSendLogMsgXtern { get; set; }

			/// <summary>
			/// Send a message only if last connection call resulted in an error.
			/// </summary>
			public bool PSendLogMsgOnlyIfError { get; set; }

			public int PintConnectErrorThreshold { get; set; }

			/// <summary>
			/// Send message From: address.
			/// </summary>
			public string PstrSendLogMsgFromAddr { get; set; }

			public string PLogMsgFromAddr
			{
				get
				{
					// An empty setting falls back to MAILFROM_Application.
					if( string.IsNullOrEmpty(PstrSendLogMsgFromAddr) ) return MAILFROM_Application;
					{
						string name, host;
						string str = PstrSendLogMsgFromAddr;
						// A local copy is parsed, so PstrSendLogMsgFromAddr itself is not changed
						// by the ref call.
						if( oclInetMail.ParseRFC822Address(ref str, out name, out host) )
						{
							// An address with no host keeps its name and gets the host
							// BELBEDOR.MailGate.
							if( string.IsNullOrEmpty(host) )
							{
								return oclInetMail.MakeRfc822Address(name, "BELBEDOR.MailGate");
							}
							return PstrSendLogMsgFromAddr;
						}
						// An address that fails to parse is replaced by the bare text
						// "BELBEDOR.MailGate".
						return "BELBEDOR.MailGate";
					}
				}
			}

			/// <summary>
			/// Save session log to disk.
			/// </summary>
			public bool PSessionLogToDisk { get; set; }

			/// <summary>
			/// aLogIncoming
			/// </summary>
			public bool[] PLogIncoming { get; set; }
			/// <summary>
			/// aLogOutgoing
			/// </summary>
			public bool[] PLogOutgoing { get; set; }
			/// <summary>
			/// fLogSession
			/// </summary>
			public bool PLogSession { get; set; }

			/// <summary>
			/// Read from INI file
			/// </summary>
			private void m_FromFile()
			{
				var oIni = new oclIniReader(moConfig.ConfigIniFile);
				string strFlags;

				// Three one-character flags for start, end OK and end with error. Short strings
				// are padded with '0' and extra characters are ignored. For example "1" becomes
				// "100" and logs only the start of a connection.
				strFlags = oIni.ReadString(SECTION_Options, INIPARM_EVENTREPORTING, "000");
				strFlags = strFlags.PadRight(3, '0');
				PfEventlogStartConn = oclConfig.StringToBool(strFlags[0].ToString());
				PfEventlogEndConnOK = oclConfig.StringToBool(strFlags[1].ToString());
				PfEventlogEndConnErr = oclConfig.StringToBool(strFlags[2].ToString());

				// The default is 1 (Monthly), and any unknown value becomes Monthly.
				PLogPeriod = (LogPeriod)oIni.ReadInteger(SECTION_Options, INIPARM_LOG_PERIOD, 1);
				switch( PLogPeriod )
				{
					case LogPeriod.Daily: break;
					case LogPeriod.Monthly: break;
					default:
						PLogPeriod = LogPeriod.Monthly;
						break;
				}

				// The arrays are created only once, so a refresh overwrites the same array in
				// place. The lengths are fixed at 5 incoming and 4 outgoing flags, and shorter
				// strings are padded with '0'.
				if( PLogIncoming == null ) PLogIncoming = new bool[5];
				strFlags = oIni.ReadString(SECTION_Options, INIPARM_LOG_INCOMING, "00000");
				strFlags = strFlags.PadRight(PLogIncoming.Length, '0');
				for( int inti = 0; inti < PLogIncoming.Length; inti++ )
				{ PLogIncoming[inti] = oclConfig.StringToBool(strFlags[inti].ToString()); }

				if( PLogOutgoing == null ) PLogOutgoing = new bool[4];
				strFlags = oIni.ReadString(SECTION_Options, INIPARM_LOG_OUTGOING, "0000");
				strFlags = strFlags.PadRight(PLogOutgoing.Length, '0');
				for( int inti = 0; inti < PLogOutgoing.Length; inti++ )
				{ PLogOutgoing[inti] = oclConfig.StringToBool(strFlags[inti].ToString()); }

				PLogSession = oIni.ReadBoolean(SECTION_Options, INIPARM_LOG_CONNECTION, false);
				PSendLogMsgXtern = oIni.ReadString(SECTION_Options, INIPARM_LOG_SendToRemote, string.Empty);
				PSendLogMsgOnlyIfError = oIni.ReadBoolean(SECTION_Options, INIPARM_LOG_OnlyIfError, false);
				PintConnectErrorThreshold = oIni.ReadInteger(SECTION_Options, INIPARM_ERRTHRESHOLD_Pop3Connect, 1);
				PstrSendLogMsgFromAddr = oIni.ReadString(SECTION_Options, INIPARM_LOG_FromAddr, string.Empty);
				PSessionLogToDisk = oIni.ReadBoolean(SECTION_Options, INIPARM_SessionLogToDisk, false);
			}

			public bool M_ToFile()
			{
				var oIni = new oclIniReader(moConfig.ConfigIniFile);
				bool fSave = true;
				string strFlags;
				// The three flags are written as one string in the same order they are read back.
				fSave &= oIni.Write(SECTION_Options, INIPARM_EVENTREPORTING, oclConfig.BoolToString(PfEventlogStartConn) + oclConfig.BoolToString(PfEventlogEndConnOK)
				                                                             + oclConfig.BoolToString(PfEventlogEndConnErr));
				fSave &= oIni.Write(SECTION_Options, INIPARM_LOG_PERIOD, (int)PLogPeriod);

				strFlags = string.Empty;
				// Needs PLogIncoming and PLogOutgoing to be set. They always are after the
				// constructor, which reads the file.
				for( int inti = 0; inti < PLogIncoming.Length; inti++ )
				{ strFlags += oclConfig.BoolToString(PLogIncoming[inti]); }
				fSave &= oIni.Write(SECTION_Options, INIPARM_LOG_INCOMING, strFlags);
				strFlags = string.Empty;
				for( int inti = 0; inti < PLogOutgoing.Length; inti++ )
				{ strFlags += oclConfig.BoolToString(PLogOutgoing[inti]); }
				fSave &= oIni.Write(SECTION_Options, INIPARM_LOG_OUTGOING, strFlags);
				fSave &= oIni.Write(SECTION_Options, INIPARM_LOG_CONNECTION, PLogSession);
				fSave &= oIni.Write(SECTION_Options, INIPARM_LOG_SendToRemote, PSendLogMsgXtern);
				fSave &= oIni.Write(SECTION_Options, INIPARM_LOG_OnlyIfError, PSendLogMsgOnlyIfError);
				fSave &= oIni.Write(SECTION_Options, INIPARM_ERRTHRESHOLD_Pop3Connect, PintConnectErrorThreshold);
				fSave &= oIni.Write(SECTION_Options, INIPARM_LOG_FromAddr, PstrSendLogMsgFromAddr);
				fSave &= oIni.Write(SECTION_Options, INIPARM_SessionLogToDisk, PSessionLogToDisk);
				return fSave;
			}
		}

		#endregion

	} // oclOptions
} // namespace TalneFen
