/*
 * Runs the SMTP listener for outgoing mail and turns its events into queue entries. The
 * constructor fills the shared connection parameters through MUpdateParms, subscribes five server
 * events and then starts listening; fOkay tells the caller whether listening began. Each session
 * passes through the connection check (remote IP), the MAIL FROM check (sender, size, login) and,
 * once a message arrives, the silent-drop test before it joins the queued list and the out-queue
 * XML is rewritten. The handlers read moPmgConfig on every call, while MIpAddressOrPortChanged
 * reports when the configured address or port no longer matches the running listener.
 */
using System;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using AsyncClientServerLib.Message;
using LannoLix;
using TalneFen;

namespace Lannetra.Service
{
	/// <summary>
	/// The SMTP listener of the outgoing queue: the internal mail server hands outgoing mail to it,
	/// and each message received is saved in the queue folder and added to the queue.
	/// </summary>
	public class oclOutQ
	{
		readonly oclServiceHost moServiceHost;
		readonly Lannetra.Config.oclPmgConfig moPmgConfig;
		readonly oclSmtpClientConnectionParams mSmtpParms;
		readonly oclSmtpServer mSmtpServer;

		public oclOutQ(oclServiceHost oServiceHost, Lannetra.Config.oclPmgConfig oPmgConfig, out bool fOkay)
		{
			moServiceHost = oServiceHost;
			moPmgConfig = oPmgConfig;
			mSmtpParms = new oclSmtpClientConnectionParams(oPmgConfig.POutgoing);
			// MUpdateParms never touches this flag, so it stays true across configuration
			// refreshes.
			mSmtpParms.P_fSaveToDisk = true;
			MUpdateParms();

			// The server is built after MUpdateParms so it is handed fully filled parameters.
			mSmtpServer = new oclSmtpServer(mSmtpParms);
			mSmtpServer.ESMTPConnectionRequest += smtpServer_ESMTPConnectionRequest;
			mSmtpServer.EMailFromReceived += smtpServer_EMailFromReceived;
			mSmtpServer.EMessageReceived += smtpServer_EMessageReceived;
			mSmtpServer.ESMTPError += smtpServer_ESMTPError;
			mSmtpServer.ESMTPDialog += smtpServer_ESMTPDialog;
			try
			{
				// Any exception from starting leaves fOkay false and is reported through
				// WriteToConsoleOrEventlog instead of the session log.
				mSmtpServer.MServerStart(ListenOnAddress(), oPmgConfig.POutgoing.P_intListenOnPort);
				fOkay = true;
				AddToLog(string.Format("Listening for outgoing mail on {0}, port {1}", mSmtpServer.PListeningOnAddr, mSmtpServer.PListingOnPort),
					oclServiceMessage.MessageStyle.Normal);
			}
			catch (Exception exc)
			{
				fOkay = false;
				oclServiceHost.WriteToConsoleOrEventlog(string.Format("Cannot listen for outgoing mail on port {0}: {1}",
					oPmgConfig.POutgoing.P_intListenOnPort, GenUtilC.oclUtilC.RemoveAllCrLf(exc.Message)),
					false, EventLogEntryType.Error, oclServiceHost.EVENTLOGID_StartConn);
			}
		}

		/// <summary>
		/// Copies the (refreshed) configuration into the parameters each new SMTP session uses.
		/// </summary>
		public void MUpdateParms()
		{
			oclOutgoing oOutgoing = moPmgConfig.POutgoing;
			long lngTraceSize;
			mSmtpParms.P_fSupportDSN = true;
			// Negative limits are clamped to 0, which EMailFromReceived treats as no limit because
			// it refuses only when the limit is above 0.
			mSmtpParms.P_intMaxSize = Math.Max(0, moPmgConfig.PServiceData.POutgoingTemp.P_IspSizeLimitToUse);
			mSmtpParms.P_fLogSmtpDialog = oOutgoing.P_SmtpTrace1;
			// The trace file is set only when tracing is on and MCheckFileTrace accepts the file;
			// otherwise no file name is set.
			mSmtpParms.P_strTraceFile = oOutgoing.P_SmtpTrace1 && oclServiceHost.MCheckFileTrace(oOutgoing.P_SmtpTraceFile1, out lngTraceSize)
				? oOutgoing.P_SmtpTraceFile1 : string.Empty;
			mSmtpParms.P_fSpecialTrace = oOutgoing.P_SpecialTrace1;
			mSmtpParms.P_HeaderPriority = oOutgoing.P_strHeaderPriority;
			mSmtpParms.P_strLicKeyID = moPmgConfig.PLicensePmg.P_ShortLicKey;
			mSmtpParms.PDebug = moPmgConfig.POptions.PfDebug;
			// EMailFromReceived also refuses every sender when P_TakeCareOf is false.
			mSmtpParms.P_fAvailable = oOutgoing.P_TakeCareOf;
		}

		public bool MIpAddressOrPortChanged()
		{
			IPAddress ipWanted = ListenOnAddress();
			// A listener asked for Any may report IPv6Any once bound; comparing that with Any
			// would flag a change on every check, so Any adopts the bound address and only a port
			// change counts.
			if (ipWanted.Equals(IPAddress.Any))
				ipWanted = mSmtpServer.PListeningOnAddr;	// Any may have become IPv6Any
			return !ipWanted.Equals(mSmtpServer.PListeningOnAddr)
				|| moPmgConfig.POutgoing.P_intListenOnPort != mSmtpServer.PListingOnPort;
		}

		public void MStopServer()
		{ mSmtpServer.MServerStop(true); }

		/// <summary>
		/// True when strSmtpAddr is one of the known SMTP addresses (the recipients' addresses).
		/// </summary>
		public static bool MValidateSender(oclSmtpAddresses oSmtpAddresses, string strSmtpAddr)
		{
			// A null list or an empty address gives false.
			if (oSmtpAddresses == null || string.IsNullOrEmpty(strSmtpAddr))
				return false;
			return oSmtpAddresses.FindItem(strSmtpAddr) != null;
		}

		IPAddress ListenOnAddress()
		{
			IPAddress ipAddr;
			// An empty or unparseable setting makes the listener use all interfaces.
			if (IPAddress.TryParse(moPmgConfig.POutgoing.P_strListenOn, out ipAddr))
				return ipAddr;
			return IPAddress.Any;
		}

		void AddToLog(string strText, oclServiceMessage.MessageStyle messStyle)
		{ moServiceHost.MAddToLog(this, oclServiceMessage.MsgType.OutQLog, 0, strText, false, messStyle); }

		void smtpServer_ESMTPConnectionRequest(oclSmtpServer sender, int intClientIndex, EndPoint remoteEndpoint, out bool fAccept)
		{
			// Relaying from any IP accepts at once and skips the DNS lookups.
			fAccept = moPmgConfig.POutgoing.P_fRelayFromAnyIP;
			if (fAccept)
				return;
			IPAddress ipRemote = ((IPEndPoint)remoteEndpoint).Address;
			// A mapped address is turned back into IPv4 so it can equal the IPv4 results of the
			// lookups below.
			if (ipRemote.IsIPv4MappedToIPv6)
				ipRemote = ipRemote.MapToIPv4();
			// Without an explicit list only the internal mail server may relay.
			string strAllowed = moPmgConfig.POutgoing.P_strAcceptFromIP;
			if (string.IsNullOrEmpty(strAllowed))
				strAllowed = moPmgConfig.PInternalMailServer.P_strSendIncomingTo;
			// Entries may be separated by semicolons, commas or spaces and are resolved through
			// DNS; a lookup that fails is skipped and the loop keeps going after a match.
			foreach (string strHost in (strAllowed ?? string.Empty).Split(new[] { ';', ',', ' ' }, StringSplitOptions.RemoveEmptyEntries))
			{
				try
				{
					foreach (IPAddress ip in Dns.GetHostAddresses(strHost))
						if (ip.Equals(ipRemote))
							fAccept = true;
				}
				catch (SocketException) { }
			}
			if (!fAccept)
				AddToLog(PmgResources.Properties.Resources.GEN_Error + string.Format("Connection for outgoing mail refused from {0}", ipRemote),
					oclServiceMessage.MessageStyle.Error);
		}

		void smtpServer_EMailFromReceived(oclSmtpServer sender, int intClientIndex, string strOrig, int intSize,
			out bool fAccept, out oclSmtpServer.MsgRefusedReason enumReason, out int intMaxSize)
		{
			oclOutgoing oOutgoing = moPmgConfig.POutgoing;
			// Refusal with Forbidden is the default, so every early return below refuses unless it
			// sets another reason.
			fAccept = false;
			enumReason = oclSmtpServer.MsgRefusedReason.Forbidden;
			intMaxSize = mSmtpParms.P_intMaxSize;
			oclSmtpAddress oSender = moPmgConfig.PSmtpAddresses.FindItem(strOrig ?? string.Empty);
			if (!oOutgoing.P_TakeCareOf)
				return;
			// An unknown sender is refused before the warning, so the warning only appears when
			// unknown senders are allowed.
			if (oSender == null && oOutgoing.P_AllowIdentifiedOnly)
				return;
			if (oSender == null && oOutgoing.P_Warn4NotIdentified)
				AddToLog(string.Format("Outgoing message from an unknown sender: {0}", strOrig), oclServiceMessage.MessageStyle.Warning);
			// Example: a limit of 10000000 bytes and a declared size of 12000000 gives TooBig; the
			// size is checked before the login test.
			if (intMaxSize > 0 && intSize > intMaxSize)
			{
				enumReason = oclSmtpServer.MsgRefusedReason.TooBig;
				return;
			}
			if (oOutgoing.P_fDoIndividualLogin && (oSender == null || oSender.P_SmtpCredStatus != oclSmtpAddress.SmtpCred.OK))
			{
				enumReason = oclSmtpServer.MsgRefusedReason.NoSmtpLogin;
				return;
			}
			// Success is the only path that clears the reason and sets fAccept.
			enumReason = oclSmtpServer.MsgRefusedReason.Undefined;
			fAccept = true;
		}

		void smtpServer_EMessageReceived(oclSmtpServer sender, int intClientIndex, oclQedSmtpMsg oSmtpMsg, out bool fSuccessfullyQueued)
		{
			fSuccessfullyQueued = false;
			string[] arrSilentDrop = moPmgConfig.POutgoing.ParrSilentDropSubjectPrefix;
			if (arrSilentDrop != null && oSmtpMsg.P_MessageSubject != null)
			{
				foreach (string strPrefix in arrSilentDrop)
				{
					// Leading blanks and case are ignored: the prefix "[drop]" matches the subject
					// "  [DROP] test".
					if (oSmtpMsg.P_MessageSubject.TrimStart().StartsWith(strPrefix, StringComparison.InvariantCultureIgnoreCase))
					{
						AddToLog(string.Format("Message silently dropped: {0}", oSmtpMsg.P_MessageSubject), oclServiceMessage.MessageStyle.Normal);
						// A dropped message returns with fSuccessfullyQueued still false and is
						// never added to the queue.
						return;
					}
				}
			}
			Tasks.oclOutgoingTemp oOutgoingTemp = moPmgConfig.PServiceData.POutgoingTemp;
			oOutgoingTemp.PQueuedSmtpMsgs.MAdd(oSmtpMsg);
			// These flags are only ever set to true in this class.
			switch (oSmtpMsg.P_MsgPriority)
			{
				case oclQedSmtpMsg.MsgPriority.High: oOutgoingTemp.PPriorityHighReceived = true; break;
				case oclQedSmtpMsg.MsgPriority.Low: oOutgoingTemp.PPriorityLowReceived = true; break;
				default: oOutgoingTemp.PPriorityNormalReceived = true; break;
			}
			// The XML is written after MAdd so the saved queue includes the new message.
			moServiceHost.MWriteOutQXML(true);
			fSuccessfullyQueued = true;
			AddToLog(string.Format("Message queued: from {0} to {1}, {2} ({3})", oSmtpMsg.P_MailFrom, oSmtpMsg.P_RcptToToString,
				oSmtpMsg.P_MessageSubject, oSmtpMsg.P_SizeToString), oclServiceMessage.MessageStyle.Normal);
		}

		void smtpServer_ESMTPError(oclSmtpServer sender, int intClientIndex, string strContext, int intNumber, string strDescr, int intSCode, string strSource)
		{
			// This class sets the host's error flag but never clears it.
			moServiceHost.PSmtpQErrorOccurred = true;
			AddToLog(PmgResources.Properties.Resources.GEN_Error + string.Format("SMTP listener ({0}, {1}): {2}", strContext, strSource, strDescr),
				oclServiceMessage.MessageStyle.Error);
		}

		/// <summary>
		/// "&gt; " marks data sent by the listener and "&lt; " data received; lines go out with
		/// Debug style.
		/// </summary>
		void smtpServer_ESMTPDialog(oclSmtpServer sender, int intClientIndex, bool fDataSent, string strData)
		{ AddToLog((fDataSent ? "> " : "< ") + GenUtilC.oclUtilC.RemoveTrailingCrLf(strData), oclServiceMessage.MessageStyle.Debug); }
	}//oclOutQ
}//Lannetra.Service
