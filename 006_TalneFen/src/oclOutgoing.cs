/*
 * Holds the settings for passing outgoing mail to SMTP relay servers. The full constructor works
 * out the queue folder and queue files. ReadConfig then loads everything from the main INI file
 * (through m_FromFile), the queue INI file and the list of other SMTP relays. M_ToFile writes most
 * settings back, including five keys that older files kept in the Options section, and deletes
 * those old copies after moving them. While reading, several values are derived or clamped: the
 * direct-delivery fallback, the DSN mask, the notification hours and the return-after limit.
 * Message templates and disclaimer texts are created on first use and then cached for the object's
 * lifetime.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using GenUtilC;
using RenroLin;

using Enum.Extensions;

namespace TalneFen
{
  public class oclOutgoing
  {
    /// <summary>
    /// Stored in the INI as its integer value under Sort before sending; m_FromFile casts the read
    /// integer back to this enum.
    /// </summary>
    public enum SortOutgoingOption
    {
      /// <summary>Keine Sortierung</summary>
      KeepOrder = 0,
      /// <summary>kleinste Dateien zuerst</summary>
      BySize = 1,
      /// <summary>zuerst nach Priorität, dann nach Grösse</summary>
      ByPriorityThenSize = 2,
      /// <summary>zuerst nach Priorität, dann Eingangsreihenfolge</summary>
      ByPriorityKeepOrder = 3
    }

    /// <summary>
    /// Flag values (powers of two, Never = 0) so options can be combined; m_FromFile masks the
    /// stored INI integer with a mask built from Delay, Failure and Success.
    /// </summary>
    public enum DSN
    {
      Never = 0,
      Success = 1,
      Failure = 2,
      Delay = 4
    }

    /// <summary>Wert für die maximale Nachrichtengrösse, wenn sich PMG den max msg size selbst melden lassen soll</summary>
    public const int MAXMSGSIZE_Default = 0;
    /// <summary>Wert für die maximale Nachrichtengrösse, wenn KEIN MAIL-FROM SIZE=x ausgeliefert werden soll</summary>
    public const int MAXMSGSIZE_Forbidden = -1;
    /// <summary>die allermeisten Lotus NOtes-Installationen sind für diesen UNIQUETAG ausgelegt</summary>
    public const string  UNIQUETAG_DEFAULT = "__";

    public const int DEFAULT_ManualMsgSizeLimit_bytes = 20480000;
        
    /// <summary>
    /// Source of the config folder and the main INI path. Every file path in this class is built
    /// from it, so it must be set by the full constructor before any path property is used.
    /// </summary>
    private oclConfig moConfig;
    /// <summary>
    /// Only used for the default header name and priority values read in m_FromFile, so it must not
    /// be null when reading.
    /// </summary>
    private oclInternalMailServer moIntMailServer= null;
    /// <summary>
    /// Used to resolve the archive recipient by SMTP address while reading the config.
    /// </summary>
    private oclRecipients moRecipients= null;

    /// <summary>Standard-Port für SMTP-Kommunikation</summary>
    public const int DEFAULTPORT_SMTP = 25;
    public const int DEFAULTPORT_SMTP_SSL= 465;

    /// <summary>alternativer Port, wenn die Standard-Ports 25/465 unbrauchbar sind (bekommt man problemlos vom ISP)</summary>
    public const int TCPPORT_AlternativeToListenOn = 2500;

    private bool mfAllowSendingOnly;   // Senden erlauben, auch wenn nicht in Lizenz enthalten

    /// <summary>
    /// Queue folder: the configured path or the config folder, plus the Outgoing subfolder. It is
    /// set only in the full constructor.
    /// </summary>
    private string mstrStoreInDir;
    /// <summary>
    /// Queue INI file inside the queue folder. It holds the ISP size limit under Options, separate
    /// from the main INI.
    /// </summary>
    private string mstrOutQFile;
    private string mstrOutQFileXML;
    /// <summary>
    /// Backing field for P_IspSizeLimit. MGetEsmtpSupportParms sets it directly, so loading the
    /// value does not trigger a write back.
    /// </summary>
    private int mintIspSizeLimit;
    /// <summary>
    /// Raw take-care-of flag as read or set. P_TakeCareOf also requires P_fLic before it reports
    /// true.
    /// </summary>
    private bool mfTakeCareOf;

    private const string OUTGOINGSMTP_SubDir= "Outgoing";
    private const string INIFILEROOT_OutMessageQueue= "Pmg_OutQ.ini";
    /// <summary>
    /// Public because the XML queue file name is this root plus .xml.
    /// </summary>
    public const string  XMLFILEROOT_OutMessageQueue= "Pmg_OutQ";      

    // Werte für .INI-File
    private const string INIPARM_IspMaxSize= "Maximum message size announced by ISP ESMTP server";
    private const string INIPARM_ManualMaxSize= "Manual Maximum message size setting";

    /// <summary>
    /// Main INI section for the outgoing settings. A few older keys may still be in Options; see
    /// ParmsInNewSection.
    /// </summary>
    private const string SECTION_Outgoing = "Outgoing mail";
    private const string INIPARM_FreeSpaceMini_Mb= "Check free disk space Mb"; 
    private const string INIPARM_ListenOnPort= "Listen for outgoing mail on port";
    private const string INIPARM_Unique_ADDRESS_TAG_InSenderDomainOnly= "MakeUniqueAddressTag_CheckInSenderDomainOnly";
    private const string INIPARM_TakeCareOf= "Take care of outgoing mail";
    private const string INIPARM_MaxTasks= "Max Send tasks";

    private const string INIPARM_ISP_IPNAME= "ISP Mailserver IP Name";
    private const string INIPARM_ISP_IPNAME2= "ISP Mailserver IP Name alt";
    private const string INIPARM_ISP_SOCKET= "ISP Mailserver SocketNumber";
    private const string INIPARM_ISP_SSL= "Use SSL";
    private const string INIPARM_ISP_SSL2= "Use SSL alt";
    private const string INIPARM_NOTIFICATION = "Send submission notification";
        
    private const string INIPARM_MaxQueueLen= "Maximum queue length";

    private const string INIPARM_MaxMsgPerSmtpConn = "Maximum messages per SMTP connection";
    private const string INIPARM_MaxTime2KeepSmtpConn = "Max time 2 keep SMTP Connection (min)";

    private const string INIPARM_TempErrFreeze= "Freeze in case of temporary error (min)";
    private const string INIPARM_Treat4xxAsTransientErr= "Treat 4xx as transient error";

    private const string INIPARM_SortBeforeSend= "Sort before sending";
 
    private const string INIPARM_HeaderPriority= "Delivery priority header";
    private const string INIPARM_HeaderValHighPri= "High priority delivery value";
    private const string INIPARM_HeaderValLowPri= "Low priority delivery value";

    private const string INIPARM_NotSentNotification = "Notify sender if message not sent (lo-norm-hi)";
    private const string INIPARM_NotSentReturnAfter= "Remove message from queue after (hrs)";

    private const string INIPARM_RelayFromAnyIP= "Relay from any IP address";
    private const string INIPARM_AcceptFromIP= "Accept to relay from IP address";
    
    private const string INIPARM_ListenOnIpAddress= "Listen on IP address";
        
    private const string INIPARM_Helo= "Helo";
    private const string INIPARM_DoLogin= "Log into SMTP Relay server";
    private const string INIPARM_Username= "Username";
    private const string INIPARM_Password= "Password";
    private const string INIPARM_DoLogin2= "Log into SMTP Relay server alt";
    private const string INIPARM_Username2= "Username alt";
    private const string INIPARM_Password2 = "Password alt";
    private const string INIPARM_SwitchToAltForRecips= "Swich to alt for Recips";
    private const string INIPARM_UseCramMd5IfAvail= "Use CRAM-MD5 if available";
    private const string INIPARM_DoIndividualLogin= "Login with sender credentials";
    private const string INIPARM_UNIQUE_ADDRESS_TAG= "Make unique address tag";
    private const string INIPARM_RewriteRealNames = "Rewrite real names";
    private const string INIPARM_EnableChunking= "Enable chunking";

    private const string INIPARM_Archive = "Archive";
    /// <summary>
    /// Marker written after a comma in the Archive key, as in host,X. It says the value is a relay
    /// host and not a recipient address.
    /// </summary>
    private const string TAG_ArchiveToSmtpRelay = "X";

    private const string INIPARM_AddDisclaimer= "Add Disclaimer";

    private const string INIPARM_AllowIdentifiedOnly= "Allow only known SMTP sender address";
    private const string INIPARM_Warn4NotIdentified= "Send warning for unknown SMTP sender address";
    /// <summary>
    /// Read as an integer and masked to the three DSN flag bits.
    /// </summary>
    private const string INIPARM_SmtpCliDSNDefault= "Default DSN Options";


    private const string INIPARM_SilentdropSubjectPrefix = "Silent drop subject_prefix";
    private const string INIPARM_DontUseEmtpyMailFrom4Notifications = "Dont use empty MAIL FROM for notifications";
    private const string INIPARM_AvoidEmptyReturnPath = "Avoid emtpy MAIL FROM";

    private const string INIPARM_OofPrefix= "OOF_Reply Prefix";
    private const string INIPARM_OofMakeAnonymous = "OOF_Reply make anonymous";

    private const string INIPARM_NeverFreezeFrom= "Never freeze From";
    private const string INIPARM_NeverFreezeTo = "Never freeze To";
    private const string INIPARM_TimeoutAtTransferComplete= "Timeout at transfer complete state (sec)";

    private const string INIPARM_SessionLog4AllSmtpErrors = "Session log for all SMTP errors";
    
        
    /// <summary>ESMTP wird immer verwendet</summary>
    public const bool  P_fUseEsmtp = true;

    /// <summary>-1 kennzeichnet die automatische Bestimmung der maximalen Nachrichtengrösse (kein manuelles Limit)</summary>
    private const int  MANUALSIZELIMIT_Automatic = -1;

    // dieses XML-File enthält die Liste der Message-ids, die aus der OutQ gelöscht werden sollen
    private const string XMLFILE_RemoveList = "PmgDelFromQ.xml";

    /// <summary>
    /// Removal-list XML file lying in the config folder.
    /// </summary>
    public string PDelFromOutQXML
    {
      get { return System.IO.Path.Combine(moConfig.PConfigFolder, XMLFILE_RemoveList); }
    }

    // SMTP-Client Authentifizierung
    public const string TAG_SMTPLOGIN = "LOGIN@SMTP";
        
    /// <summary>
    /// Licence switch that gates P_TakeCareOf.
    /// </summary>
    public bool P_fLic { get; set; }

    /// <summary>Senden (in das Internet) erlaubt, auch wenn nicht lizenziert - Modus zum Kennenlernen des Produkts</summary>
    public bool PAllowSendingOnly
    {
      get
      {
        return mfAllowSendingOnly;
      }
      // Setting true stores the opposite of P_TakeCareOf, so this mode is on only while sending is
      // not already handled. Setting false always clears it. m_FromFile resets it to false on
      // every read.
      set
      {
        // nur aktivierbar, wenn nicht auch P_TakeCareOf
        if (value)
          mfAllowSendingOnly= ! this.P_TakeCareOf;
        else
          mfAllowSendingOnly = false; 
      }
    }

    /// <summary>Versenden durchführen</summary>
    public bool  P_TakeCareOf
    {
      // Both must be true. With P_fLic false this reads false even if the INI asked for sending,
      // and M_ToFile then writes that false.
      get { return mfTakeCareOf && P_fLic; }
      set { mfTakeCareOf = value;}
    }

    /// <summary>
    /// Sentinel stored in P_strSendTo in place of a host name to mark direct delivery.
    /// </summary>
    private const string USE_DNS_Query = "query dns";

    public bool P_SendDirect
    {
      get
      {
        // Direct delivery is not a separate flag, only this comparison, so assigning a real host
        // to P_strSendTo turns it off.
        return (this.P_strSendTo == USE_DNS_Query);
      }
      set 
      {
        // Setting false changes nothing; leaving direct mode needs a new value in P_strSendTo.
        if (value)
          this.P_strSendTo = USE_DNS_Query;
      }
    }

    public string  P_OutQFile 
    { 
      get {  return mstrOutQFile;} 
    }

    public string  P_OutQFileXML 
    { 
      get {  return mstrOutQFileXML;} 
    }

    /// <summary>Verzeichnis der Warteschlange für ausgehende Nachrichten</summary>
    public string  P_OutQFolder
    { 
      get {  return mstrStoreInDir;} 
    }

    /// <summary>PMG ab 0.8.4: TCP-Port, an dem Nachrichten für die Weiterleitung angenommen werden</summary>
    public int P_intListenOnPort { get; set; }

    public string P_strListenOn { get; set; }	
    public bool P_fRelayFromAnyIP { get; set; }
    public string P_strAcceptFromIP
    {
      // Filled only by m_FromFile. There is no setter, and M_ToFile does not write it.
      get {return this.mstrAcceptFromIP;}
    }
    private string mstrAcceptFromIP= string.Empty;

    /// <summary>der SMTP-Relay-Server (zum Empfangen der Mails im Internet zum Weiterleiten an Internet-Adressen)</summary>
    public string P_strSendTo { get; set; }
    /// <summary>alternativer SMTP-Relay-Server (zum Empfangen der Mails im Internet) zum Weiterleiten an Internet-Adressen</summary>
    public string P_strSendTo2 { get; set; }
    /// <summary>
    /// Read from the INI, then forced to 0 if the alternative relay has no host, or requires login
    /// but lacks a username or password.
    /// </summary>
    public int P_lngSwitchToAltForRecips { get; set; }

    /// <summary>TCP-Port des SMTP-Relay-Hosts entsprechend P_strSendTo</summary>
    public int P_intSendToPort { get; set; }

    /// <summary>
    /// Defaults to 1 when the INI has no value.
    /// </summary>
    public int P_MaxOutDeQTasks { get; set; }

    public RenroLin.oclVBSmtpClient.SSLOption P_enuUseSSL { get; set; }
    public RenroLin.oclVBSmtpClient.SSLOption P_enuUseSSL2 { get; set; }
    public oclSmtpRelays P_SmtpRelays { get; set; }

    /// <summary>wird für SMTP-Authentifizierung benötigt anzugeben, falls der SMTP-Relay-Host einen anderen Namen casted als von ihm für's HELO angegeben wird</summary>
    public string P_strHelo { get; set; }

    /// <summary>wenn "Login into SMTP Relay server": Benutzername & Passwort am SMTP-Relay-Server</summary>
    public bool P_fAuthLogin { get; set; }
    public string P_strUsername { get; set; }
    public string P_strPassword { get; set; }
    public bool P_fAuthLogin2 { get; set; }
    public string P_strUsername2 { get; set; }
    public string P_strPassword2 { get; set; }
    public bool P_fDoIndividualLogin { get; set; }
    /// <summary>bei SMTP AUTH bevorzugt den Rechenweg CRAM-MD5 gehen, sofern der ISP das anbietet</summary>
    public bool P_fUseCramMd5IfAvail { get; set; }

    public string P_strArchiveToSmtpRelay { get; set; }
    public oclRecipient PArchiveToRecipient { get; set; }

    public bool P_fAddDisclaimer { get; set; }
    public bool P_AllowIdentifiedOnly { get; set; }
    public bool P_Warn4NotIdentified { get; set; }
    public oclOutgoing.DSN P_SmtpCliDSNDefault { get; set; }
    
    public string P_strUniqueAddressTag { get; set; }
    public bool P_fUniqueAddressTag_InSenderDomainOnly { get; set; }
    
    /// <summary>rewrite real names for senders for whom the SMTP 'from' field and RFC822 'From' field are identical</summary>
    public bool P_fRewriteRealNames { get; set; }
    public bool P_DontUseEmptyMailFrom4Notifications { get; private set; }
    public bool P_fAvoidEmptyReturnPath { get; private set; }
    /// <summary>
    /// Filled in m_FromFile and read by M_MailFrom4Notification.
    /// </summary>
    private bool P_DontUseEmptyMailfrom4Notifications { get; set; }
    
    public bool P_OofMakeAnonymous { get; set; }
    public string [] P_OofPrefix { get; set; }
    /// <summary>
    /// Null when the INI list is empty; otherwise holds the ';'-separated entries, trimmed.
    /// </summary>
    public string[] ParrNeverFreezeFrom { get; private set; }
    public string[] ParrNeverFreezeTo { get; private set; }

    /// <summary>automatische Bestimmung der maximalen Message size via MAIL FROM...SIZE anhand der Ankündigung des ISPs (bzw. falls dieser nicht anstpricht, via MAXMSGSIZE_Default</summary>
    public bool P_AllMaxMsgSizesDefault { get; set; }
        
    public int P_MaxMsgSizeForRecips { get; set; }

    /// <summary>min Freikapazität in MB des Volumes, auf dem die Store-Dateien liegen - passiert dies, werden keine Dateien mehr weitergeleitet</summary>
    public int P_lngCheckFreeMb { get; set; }

    /// <summary>maximale Anzahl in der LocalRelay gestellten Nachrichten, danach lehnt LocalRelay's Listener weitere Mails ab</summary>
    public int P_lngMaxQueueLen { get; set; }

    public string P_strHeaderPriority { get; set; }
    public string P_strHeaderValHighPri { get; set; }
    public string P_strHeaderValLowPri { get; set; }
        
    /// <summary>definiert, in welcher Reihenfolge Outgoinge Messages an den SMTP-Relay-Server ausgehändigt werden</summary>
    public oclOutgoing.SortOutgoingOption P_enumSendOrder { get; set; }
        

    //Notifications
    /// <summary>remove message from outgoing mail queue if not sent until n hours</summary>
    public int P_intReturnNotSentAfter { get; set; }
    /// <summary>true, wenn P_intReturnNotSentAfter dem Standardwert P_lngReturnNotSentAfterDefault entspricht</summary>
    public bool P_fReturnNotSentAfterIsDefault { get; set; }

    /// <summary>Standardwert für P_intReturnNotSentAfter: das Vierfache von P_intNotifyNotSentNormal, mindestens 24 Stunden</summary>
    public int P_lngReturnNotSentAfterDefault
    {
      get
      {
        // Example: normal 12 h gives 48 h; normal 5 h gives 20, which is raised to the 24-hour
        // minimum.
        int intHrs = 4 * this.P_intNotifyNotSentNormal;
        if (intHrs < 24)
          intHrs = 24;
        return intHrs;
      }
    }

    /// <summary>
    /// Null when nothing usable is configured; every kept entry has at least 4 characters.
    /// </summary>
    public string[] ParrSilentDropSubjectPrefix { get; private set; }
    

    /// <summary>falls chunking am Remote-server möglich ist, daran testen, falls der SMTP-Server damit Probleme hat, abschaltbar (bei wenigen Nachrichten merkt man den Zeitverlust für die nicht versuchten chunking-Methode nicht, bei >20 Mails in der Outgoing Queue schon)</summary>
    public bool P_fEnableChunking { get; set; }
    public int P_lngMaxMsgPerSmtpConn { get; set; }
    public bool P_f4xxErrsAsTransient { get; set; }


    /// <summary>RFC 2821 appendix D : recommends 5 minutes</summary>
    public int P_lngMaxTime2KeepSmtpConnection_minutes { get; set; }

    /// <summary>wenn temporärer Fehler aufgetreten ist, diese Zeit in Minuten nicht erneut versuchen</summary>
    public int P_lngTempErrorFreeze_minutes { get; set; }

    /// <summary>maximale MessageSize, die PMG akzeptiert unabhängig davon, welcher ESMTP-MAXSIZE der Downstream-Server anzeigt</summary>
    public int P_intManualSizeLimit { get; set; }

    /// <summary>vom ISP angekündigte maximale Nachrichtengrösse; Änderungen werden in die OutQ-INI geschrieben</summary>
    public int P_IspSizeLimit
    {
      get
      {
        return mintIspSizeLimit;
      }
      set
      {
        // Only a changed value is written, and it goes to the Options section of the queue INI,
        // not the main INI. Each change opens that file anew.
        if (mintIspSizeLimit != value)
        {
          mintIspSizeLimit = value;
          GenUtilC.oclIniReader  iniWriteOutQ = new oclIniReader(this.mstrOutQFile);
          iniWriteOutQ.Write("Options", INIPARM_IspMaxSize, mintIspSizeLimit);
        }
      }
    }

    /// <summary>
    /// Bounds in kB used by MCheckSizeLimit, which returns the accepted value in bytes.
    /// </summary>
    public const int OUTGOING_MIN_SizeLimit_kB = 100;
    public const int OUTGOING_MAX_SizeLimit_kB = 1000000;

    /// <summary>true, wenn kein manuelles Limit gesetzt ist und die maximale Nachrichtengrösse automatisch bestimmt wird</summary>
    public bool P_fUseAutomaticSizeLimit
    {
      get
      {
        // Automatic mode is just the -1 value of P_intManualSizeLimit, not a separate flag.
        return this.P_intManualSizeLimit == oclOutgoing.MANUALSIZELIMIT_Automatic;

      }
      set
      {
        // Setting false keeps the current limit; a manual limit has to be assigned to
        // P_intManualSizeLimit directly.
        if (value)
          this.P_intManualSizeLimit = oclOutgoing.MANUALSIZELIMIT_Automatic;
      }
    }

    /// <summary>Zeit in Sekunden, die auf die Antwort des Servers gewartet wird, nachdem der Client mit '.' den Transmission End angezeigt hat (der Server entscheidet im Anschluß an diese '.'-Eingabe, ob er die Nachricht annehmen will oder nicht. Evtl. führt Virenbefall auf dem Server zu längerer CPU-Last und zusätzlichen Checks sowie dazu, dass er dann nur noch nicht-antwortet)</summary>
    public int  P_TimeoutAtTransferComplete { get; private set; }

    public bool P_fNotifySubmission { get; set; }

    /// <summary>Benachrichtigung des Absenders über nicht versandte Nachrichten niedriger Priorität</summary>
    public int P_intNotifyNotSentLow { get; set; }
    /// <summary>Benachrichtigung des Absenders über nicht versandte Nachrichten normaler Priorität</summary>
    public int P_intNotifyNotSentNormal { get; set; }
    /// <summary>Benachrichtigung des Absenders über nicht versandte Nachrichten hoher Priorität</summary>
    public int P_intNotifyNotSentHigh { get; set; }

    /// <summary>
    /// Set from bits of the Outbound SMTP Trace key in m_FromFile.
    /// </summary>
    public bool P_SmtpTrace1 { get; set; }
    public bool P_SmtpTrace2 { get; set; }
    public string P_SmtpTraceFile1 { get; set; }
    public string P_SmtpTraceFile2 { get; set; }
    public bool P_SpecialTrace1 { get; set; }

    public bool P_fSessionlog4AllSmtpErrors { get; set; }



    public string  P_RewriteRealNameFullFileName
    { 
      // Path of the real-name rewrite list in the config folder; only the name is built here.
      get { return System.IO.Path.Combine(moConfig.PConfigFolder, "OutgoingRewriteRealNames.txt");}
    }


    /// <summary>Nach Aufruf von M_ToFile: stehen dort Fehlermeldungen</summary>
    public string  PSaveErrMsg
    {
      get {return this.mstrSaveErrMsg;}
    }
    private string  mstrSaveErrMsg= string.Empty;

    /// <summary>stellt sicher, dass das Verzeichnis zur OutMessageQueue existiert; falls nicht, wird es eingerichtet</summary>
    public void  MCheckDir()
    {
      // CreateDirectory also creates any missing parent folders.
      if (!System.IO.Directory.Exists(this.P_OutQFolder))
        System.IO.Directory.CreateDirectory(this.P_OutQFolder);

    }

    /// <summary>Aufbau in PMG 0.7.9.(x-1)</summary>
    public oclOutgoing(oclConfig oConfig, oclInternalMailServer oInternalMailServer, oclRecipients oRecipients, bool fCloseSmtpRelaysFile, out string strMsg, out bool fFatalError)
    {
      // The out values are set first, so they have a value even before ReadConfig fills them.
      fFatalError = false;
      strMsg = string.Empty;

      moConfig = oConfig;
      moIntMailServer= oInternalMailServer;
      moRecipients= oRecipients;

      // The queue folder comes from the main INI and is fixed for the object's lifetime; MRefresh
      // does not recompute it.
      GenUtilC.oclIniReader  iniR = new oclIniReader(moConfig.ConfigIniFile);
      string strPath = iniR.ReadCreateString(SECTION_Outgoing, "Store outgoing messages in - UNC notation", string.Empty);
      // An empty or missing path puts the queue in the Outgoing subfolder of the config folder;
      // otherwise it goes under the given path.
      if (string.IsNullOrEmpty(strPath))
      {
        mstrStoreInDir = System.IO.Path.Combine(moConfig.PConfigFolder, OUTGOINGSMTP_SubDir);
      }
      else
      {
        mstrStoreInDir = System.IO.Path.Combine(strPath, OUTGOINGSMTP_SubDir);
      }

      // Both queue file paths must exist before ReadConfig, because MGetEsmtpSupportParms reads
      // the ISP limit from the queue INI.
      mstrOutQFile = System.IO.Path.Combine(mstrStoreInDir, INIFILEROOT_OutMessageQueue);
      mstrOutQFileXML = System.IO.Path.Combine(mstrStoreInDir, XMLFILEROOT_OutMessageQueue + ".xml");


      this.P_intManualSizeLimit= oclOutgoing.MANUALSIZELIMIT_Automatic; // -1
      // Created before ReadConfig, which loads the relay list through it.
      this.P_SmtpRelays = new oclSmtpRelays(oConfig);


      // Only a failed read of the relay list is fatal. A warning from m_FromFile alone is passed
      // out through strMsg without setting fFatalError.
      fFatalError = ! this.ReadConfig(fCloseSmtpRelaysFile, out strMsg);
    }

    /// <summary>
    /// Leaves moConfig, the relays and all paths unset; members that use them need an object built
    /// with the other constructor.
    /// </summary>
    public oclOutgoing() {}

    /// <summary>liest die Konfiguration erneut ein</summary>
    /// <returns>true, wenn kein Fehler beim Lesen aufgetreten ist</returns>
    public bool MRefresh(bool fCloseSmtpRelaysFile, out string strMsg)
    {
      // Rereads all settings into this object; the queue paths and the cached templates stay as
      // they were.
      return ReadConfig(fCloseSmtpRelaysFile, out strMsg);
    }

    private bool ReadConfig(bool fCloseSmtpRelaysFile, out string strMsg )
    {
      bool fErr= false;

      // Allgemeine INI
      this.m_FromFile(out strMsg);

      // die Liste der weiteren Empfänger
      string  strFile;
      // The out string carries the error text; a missing relay file counts as no error.
      if (P_SmtpRelays.MFromFile(fCloseSmtpRelaysFile, out strFile) == oclConfig.FILEACCESSRESULT.ERR_NOTFOUND)
        strFile = string.Empty;
      if (! string.IsNullOrEmpty(strFile))
      {
        // Appends to any earlier warning on a new line (CRLF).
        strMsg += (string.IsNullOrEmpty(strMsg) ? string.Empty : "\r\n") + string.Format("Problem reading list of other SMTP Relays to handle outgoing mail. Error message: {0}", strFile);
        fErr= true;
      }
      // Only the relay list can make this false.
      return ! fErr;
              
    }    




    /// <summary>Schreibt die OutgoingSMTP-Einstellungen in die PmgRequestQ.ini</summary>
    public bool M_ToFile()
    {
      // All keys go to the main INI under the Outgoing section.
      GenUtilC.oclIniReader  iniR = new oclIniReader(moConfig.ConfigIniFile);

      bool fRet = true;

      // &= does not short-circuit, so every key is written even after a failed write, and fRet
      // ends false if any write failed.
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_TakeCareOf, this.P_TakeCareOf);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_ListenOnPort, this.P_intListenOnPort);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_ListenOnIpAddress, this.P_strListenOn);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_RelayFromAnyIP, this.P_fRelayFromAnyIP);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_FreeSpaceMini_Mb, this.P_lngCheckFreeMb);
      fRet &= iniR.Write(SECTION_Outgoing 
        , INIPARM_ManualMaxSize, this.P_fUseAutomaticSizeLimit ? oclOutgoing.MANUALSIZELIMIT_Automatic : this.P_intManualSizeLimit
        );

      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_AllowIdentifiedOnly, this.P_AllowIdentifiedOnly);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_Warn4NotIdentified, this.P_Warn4NotIdentified);

      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_ISP_IPNAME, this.P_strSendTo);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_ISP_SOCKET, this.P_intSendToPort);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_Helo, this.P_strHelo);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_DoLogin, this.P_fAuthLogin);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_Username, this.P_strUsername);
      // Written through Schluessel with true; m_FromFile reads it back with false, so the two
      // calls must stay paired.
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_Password, oclConfig.Schluessel(this.P_strPassword, true));
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_ISP_SSL, oclConfig.SslOptionToString(this.P_enuUseSSL, false));
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_RewriteRealNames, this.P_fRewriteRealNames);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_UNIQUE_ADDRESS_TAG, this.P_strUniqueAddressTag);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_MaxTasks, this.P_MaxOutDeQTasks);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_NOTIFICATION, this.P_fNotifySubmission);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_SortBeforeSend, (int) this.P_enumSendOrder);
      // Written as low,normal,high hours, for example 24,12,12, the same format m_FromFile parses.
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_NotSentNotification
        , this.P_intNotifyNotSentLow.ToString() + ','.ToString() +  P_intNotifyNotSentNormal.ToString() + ','.ToString() +  P_intNotifyNotSentHigh.ToString()
        );

      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_DoIndividualLogin, this.P_fDoIndividualLogin);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_HeaderPriority, this.P_strHeaderPriority);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_HeaderValHighPri, this.P_strHeaderValHighPri);
      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_HeaderValLowPri, this.P_strHeaderValLowPri);

      // A relay host is stored as host,X; otherwise the archive recipient's SMTP address is
      // stored, or empty when there is none. m_FromFile splits this back on the comma and checks
      // for the X marker.
      string xArchiveVal
      = string.IsNullOrEmpty(this.P_strArchiveToSmtpRelay) 
      ? ( this.PArchiveToRecipient == null ? string.Empty : this.PArchiveToRecipient.PSmtpAddress)
      : this.P_strArchiveToSmtpRelay + "," + oclOutgoing.TAG_ArchiveToSmtpRelay
      ;

      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_Archive, xArchiveVal);

      fRet &= iniR.Write(SECTION_Outgoing, INIPARM_AddDisclaimer, this.P_fAddDisclaimer);
      
      // This message is replaced below if saving the relay list also fails.
      if (! fRet)
        this.mstrSaveErrMsg = "Inifile seems to be read-only";


      //SMTP relays of outgoing mail
      if (P_SmtpRelays.MToFile() != oclConfig.FILEACCESSRESULT.OK)
      {
        this.mstrSaveErrMsg= P_SmtpRelays.PSaveCSVErrMsg;
        fRet= false;
      }


      // Entfernen redundanter INI-Keys auf der alten Location
      if (! this.ParmsInNewSection(iniR))
      {
        iniR.DeleteKey("Options", INIPARM_ListenOnPort);
        iniR.DeleteKey("Options", INIPARM_UNIQUE_ADDRESS_TAG);
        iniR.DeleteKey("Options", INIPARM_ISP_IPNAME);
        iniR.DeleteKey("Options", INIPARM_ISP_SOCKET);
        iniR.DeleteKey("Options", INIPARM_NOTIFICATION);
      }



      return fRet;
    }
        


    /// <summary>Liest folgende Einstellungen aus PmgRequestQ.ini</summary>
    private void  m_FromFile(out string strMsg)
    {
      strMsg = string.Empty;

      // Reset before reading so the trial mode never survives a reload.
      this.PAllowSendingOnly = false;

      GenUtilC.oclIniReader  iniR = new oclIniReader(moConfig.ConfigIniFile);

      // Five keys are read from Outgoing once the old Options copy is gone, and from Options
      // otherwise; M_ToFile moves them.
      if (ParmsInNewSection(iniR))
      {
        this.P_intListenOnPort = iniR.ReadInteger(SECTION_Outgoing, INIPARM_ListenOnPort, DEFAULTPORT_SMTP);
        this.P_strUniqueAddressTag = iniR.ReadString(SECTION_Outgoing, INIPARM_UNIQUE_ADDRESS_TAG, oclOutgoing.UNIQUETAG_DEFAULT);
        this.P_strSendTo = iniR.ReadString(SECTION_Outgoing, INIPARM_ISP_IPNAME, string.Empty);
        this.P_intSendToPort = iniR.ReadInteger(SECTION_Outgoing, INIPARM_ISP_SOCKET, DEFAULTPORT_SMTP);
        this.P_fNotifySubmission = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_NOTIFICATION, false);
      }
      else
      {
        this.P_intListenOnPort = iniR.ReadInteger("Options", INIPARM_ListenOnPort, DEFAULTPORT_SMTP);
        this.P_strUniqueAddressTag = iniR.ReadString("Options", INIPARM_UNIQUE_ADDRESS_TAG, oclOutgoing.UNIQUETAG_DEFAULT);
        this.P_strSendTo = iniR.ReadString("Options", INIPARM_ISP_IPNAME, string.Empty);
        this.P_intSendToPort = iniR.ReadInteger("Options", INIPARM_ISP_SOCKET, DEFAULTPORT_SMTP);
        this.P_fNotifySubmission = iniR.ReadBoolean("Options", INIPARM_NOTIFICATION, false);
      }

      // The alternative relay and both SSL options exist only in the Outgoing section.
      this.P_strSendTo2 = iniR.ReadString(SECTION_Outgoing, INIPARM_ISP_IPNAME2, string.Empty);
      this.P_enuUseSSL = oclConfig.StringToSslOption(iniR.ReadString(SECTION_Outgoing, INIPARM_ISP_SSL, string.Empty), false);
      this.P_enuUseSSL2 = oclConfig.StringToSslOption(iniR.ReadString(SECTION_Outgoing, INIPARM_ISP_SSL2, string.Empty), false);

      {
        // -1 marks a missing key: sending is then taken on when a relay host is set. Any stored
        // value other than 1 means off.
        int lng = iniR.ReadInteger(SECTION_Outgoing, INIPARM_TakeCareOf, -1);
        if (lng == -1)
        {			// Feldnamen gab's früher nicht: versenden, falls ein ISP angegeben wurde
          mfTakeCareOf = !string.IsNullOrEmpty(P_strSendTo);
        }
        else
          mfTakeCareOf = (lng == 1);
      }

      // falls keine Send-To-Addresse existiert, automatisch direkt ausliefern
      if (!mfTakeCareOf && string.IsNullOrEmpty(this.P_strSendTo))
      {
        // With sending off and no relay host, P_strSendTo gets the direct-delivery sentinel. This
        // runs after the take-care-of check, which saw the empty host.
        this.P_SendDirect = true;
      }


      this.P_MaxOutDeQTasks = iniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_MaxTasks, 1);

      this.P_strListenOn = iniR.ReadString(SECTION_Outgoing, INIPARM_ListenOnIpAddress, string.Empty);
      this.P_fRelayFromAnyIP = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_RelayFromAnyIP, true);
      this.P_fEnableChunking = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_EnableChunking, true);

      this.P_lngCheckFreeMb = iniR.ReadInteger(SECTION_Outgoing, INIPARM_FreeSpaceMini_Mb, 20);
      // Defaults to 100 when no value is stored.
      this.P_lngMaxQueueLen = iniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_MaxQueueLen, oclOutgoing.OUTGOING_MIN_SizeLimit_kB);
      this.P_lngMaxMsgPerSmtpConn = iniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_MaxMsgPerSmtpConn, 30);
      this.P_lngMaxTime2KeepSmtpConnection_minutes = iniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_MaxTime2KeepSmtpConn, 5);
      this.P_lngTempErrorFreeze_minutes = iniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_TempErrFreeze, 5);
      this.P_f4xxErrsAsTransient = iniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_Treat4xxAsTransientErr, true);
      // Values below 300 seconds are raised to 300, so a stored 60 becomes 300.
      this.P_TimeoutAtTransferComplete = iniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_TimeoutAtTransferComplete, 300);
      if (P_TimeoutAtTransferComplete < 300)
        P_TimeoutAtTransferComplete = 300;
    
      // Reads the ISP limit from the queue INI and the manual limit from this INI.
      this.MGetEsmtpSupportParms(iniR);

      try
      {
        // A read error falls back to KeepOrder.
        this.P_enumSendOrder = (oclOutgoing.SortOutgoingOption)iniR.ReadInteger(SECTION_Outgoing, INIPARM_SortBeforeSend, 0);
      }
      catch (Exception)
      {
        this.P_enumSendOrder = oclOutgoing.SortOutgoingOption.KeepOrder;
      }


      this.P_strHelo = iniR.ReadCreateString(SECTION_Outgoing, INIPARM_Helo, string.Empty);
      this.P_fAuthLogin = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_DoLogin, false);
      this.P_strUsername = iniR.ReadString(SECTION_Outgoing, INIPARM_Username, string.Empty);
      // Passwords are passed through Schluessel with false after reading, matching the true used
      // in M_ToFile.
      this.P_strPassword = oclConfig.Schluessel(iniR.ReadString(SECTION_Outgoing, INIPARM_Password, string.Empty), false);
      this.P_fAuthLogin2 = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_DoLogin2, false);
      this.P_strUsername2 = iniR.ReadString(SECTION_Outgoing, INIPARM_Username2, string.Empty);
      this.P_strPassword2 = oclConfig.Schluessel(iniR.ReadString(SECTION_Outgoing, INIPARM_Password2, string.Empty), false);
      this.P_lngSwitchToAltForRecips = iniR.ReadInteger(SECTION_Outgoing, INIPARM_SwitchToAltForRecips, 0);


      if (this.P_lngSwitchToAltForRecips > 0)
      {
        if (string.IsNullOrEmpty(this.P_strSendTo2)
        || (this.P_fAuthLogin2 && ( string.IsNullOrEmpty(this.P_strUsername2) || string.IsNullOrEmpty(this.P_strPassword2))))
        {
          this.P_lngSwitchToAltForRecips = 0;
        }
      }

      this.P_fUseCramMd5IfAvail = iniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_UseCramMd5IfAvail, true);
      this.P_fDoIndividualLogin = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_DoIndividualLogin, false);
      this.P_fRewriteRealNames = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_RewriteRealNames, false);


      // The archive value is either host,X (archive to a relay) or a recipient SMTP address.
      string strArchiveVal = iniR.ReadString(SECTION_Outgoing, INIPARM_Archive, string.Empty);
      // Token yields the part before the first comma. What remains in strArchiveVal is compared to
      // the X marker, ignoring case.
      this.P_strArchiveToSmtpRelay = GenUtilC.oclUtilC.Token(ref strArchiveVal, ','.ToString()).Trim() ;
      bool fNotAdr = string.Equals(strArchiveVal, oclOutgoing.TAG_ArchiveToSmtpRelay, System.StringComparison.InvariantCultureIgnoreCase);
      // Without the marker, the first part is a recipient address: it is looked up and the relay
      // string is cleared, so only one archive target stays set. Example: host,X keeps host as the
      // relay, while a bare address becomes PArchiveToRecipient.
      if (! string.IsNullOrEmpty(P_strArchiveToSmtpRelay)
      && ! fNotAdr)
      {
        this.PArchiveToRecipient = moRecipients.FindBySmtpAddress(this.P_strArchiveToSmtpRelay);
        if (this.PArchiveToRecipient == null)
        {
          // A missing recipient yields only this warning; PArchiveToRecipient stays null.
          strMsg = string.Format("Outgoing message archiving has been configured for the Recipient {0}, but this Recipient is no longer available.", P_strArchiveToSmtpRelay);
        }
        this.P_strArchiveToSmtpRelay = string.Empty;
      }


      this.P_fAddDisclaimer = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_AddDisclaimer, false);

      this.P_AllowIdentifiedOnly = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_AllowIdentifiedOnly, false);
      this.P_Warn4NotIdentified = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_Warn4NotIdentified, false);
      // The mask is built with the Add extension from Delay, Failure and Success. The INI default
      // is built from Failure and Delay.
      oclOutgoing.DSN enuDefault = oclOutgoing.DSN.Delay;
      enuDefault= enuDefault.Add(DSN.Failure);
      enuDefault= enuDefault.Add(DSN.Success);
      oclOutgoing.DSN enuDefaultFromIni = DSN.Failure;
      enuDefaultFromIni = enuDefaultFromIni.Add(DSN.Delay);
      // Only bits present in the mask survive. For example, if the mask is 7, a stored 12 yields 4
      // (Delay).
      this.P_SmtpCliDSNDefault = enuDefault & (DSN)iniR.ReadInteger(SECTION_Outgoing, INIPARM_SmtpCliDSNDefault, (int)enuDefaultFromIni);
    



      this.P_fSessionlog4AllSmtpErrors = iniR.ReadBoolean(SECTION_Outgoing, INIPARM_SessionLog4AllSmtpErrors, false);
      this.P_fUniqueAddressTag_InSenderDomainOnly= iniR.ReadBoolean(SECTION_Outgoing, INIPARM_Unique_ADDRESS_TAG_InSenderDomainOnly, true);
            

      // schauen, ob Parameter das EIngabeformat Lo,Norm,Hi hat


      string xNotifyVal = iniR.ReadString(SECTION_Outgoing, INIPARM_NotSentNotification, string.Empty );

      // The loop ends once either the parsed values or the defaults have been applied.
      bool fOut = false;

      do 
      {

        // A missing value gives 24 h for low, 12 h for normal and 12 h for high priority.
        if (string.IsNullOrEmpty(xNotifyVal))
        {
          this.P_intNotifyNotSentLow = 24;
          this.P_intNotifyNotSentNormal = 1 * 12;
          this.P_intNotifyNotSentHigh = 24 / 2;
          fOut = true;
        }
        else
        {
          // The first two values come from Token calls on the ref string and the third from what
          // remains; for example, 48,24,12 gives 48, 24 and 12.
          try
          {
            this.P_intNotifyNotSentLow = int.Parse(oclUtilC.Token(ref xNotifyVal, ','.ToString()).Trim());
            this.P_intNotifyNotSentNormal = int.Parse(oclUtilC.Token(ref xNotifyVal, ','.ToString()).Trim());
            this.P_intNotifyNotSentHigh = int.Parse(xNotifyVal.Trim());
            fOut = true;
          }
          catch (Exception)
          {
            // Any parse error empties the text so the next pass applies the defaults. The loop
            // therefore runs at most twice, and partly parsed values are overwritten.
            xNotifyVal = string.Empty;
          }
        }


      } while (! fOut);
           

      // The read value is masked to its low 15 bits (0 to 32767); for example, -1 becomes 32767
      // and 40000 becomes 7232. The default derives from P_intNotifyNotSentNormal, so that must be
      // parsed first.
      this.P_intReturnNotSentAfter = 32767 & iniR.ReadInteger(SECTION_Outgoing, INIPARM_NotSentReturnAfter, P_lngReturnNotSentAfterDefault);
      // Compared before the clamp below is applied.
      this.P_fReturnNotSentAfterIsDefault = this.P_intReturnNotSentAfter == this.P_lngReturnNotSentAfterDefault;
      // Must be at least one hour beyond the normal notification time; for example, normal 12 and
      // a stored 10 give 13.
      if (this.P_intReturnNotSentAfter < P_intNotifyNotSentNormal + 1)
      {
        this.P_intReturnNotSentAfter = P_intNotifyNotSentNormal + 1;
      }
           
      this.mstrAcceptFromIP = iniR.ReadCreateString(SECTION_Outgoing, INIPARM_AcceptFromIP , string.Empty);
      

      string strSilentDropSubjectPrefix= iniR.ReadCreateString(SECTION_Outgoing, INIPARM_SilentdropSubjectPrefix , string.Empty );
      if (string.IsNullOrEmpty(strSilentDropSubjectPrefix))
      {
        this.ParrSilentDropSubjectPrefix= null ;
      }
      else
      {
        // Commas become character code 8 before the first DecodeFromIni pass, and semicolons after
        // it. Both then act as separators in the split.
        strSilentDropSubjectPrefix = strSilentDropSubjectPrefix.Replace(','.ToString(), ((char)8).ToString());
        strSilentDropSubjectPrefix = oclConfig.DecodeFromIni(strSilentDropSubjectPrefix, 1);
        strSilentDropSubjectPrefix = strSilentDropSubjectPrefix.Replace(';'.ToString(), ((char)8).ToString());
        string[] be = strSilentDropSubjectPrefix.Split(((char)8).ToString().ToCharArray() , StringSplitOptions.RemoveEmptyEntries);
        List<string> rarrPrefixes = new List<string>();
	
			  foreach (string iItem in be)
			  {
          string strPrefix = iItem.Trim();
          strPrefix = oclConfig.DecodeFromIni(strPrefix , 2);
          // Each part is trimmed, decoded a second time, and kept only if it has at least 4
          // characters.
          if (strPrefix.Length >= 4)
            rarrPrefixes.Add(strPrefix);
        }

        // Null rather than an empty array when nothing is kept.
        if (rarrPrefixes.Count > 0)
          this.ParrSilentDropSubjectPrefix = rarrPrefixes.ToArray();
        else
          this.ParrSilentDropSubjectPrefix = null;
          
      }

      
      // Defaults for the priority header come from the internal mail server object.
      this.P_strHeaderPriority = iniR.ReadString(SECTION_Outgoing, INIPARM_HeaderPriority, this.moIntMailServer.P_DefaultPriHeaderName);
      this.P_strHeaderValHighPri = iniR.ReadString(SECTION_Outgoing, INIPARM_HeaderValHighPri, this.moIntMailServer.P_DefaultPriHiValue);
      this.P_strHeaderValLowPri = iniR.ReadString(SECTION_Outgoing, INIPARM_HeaderValLowPri, this.moIntMailServer.P_DefaultPriLoValue);

      this.P_DontUseEmptyMailfrom4Notifications = iniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_DontUseEmtpyMailFrom4Notifications, false);
      this.P_fAvoidEmptyReturnPath = iniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_AvoidEmptyReturnPath, false);

      this.P_OofMakeAnonymous = iniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_OofMakeAnonymous, false);
      // Entries are split on ';' but, unlike the never-freeze lists, not trimmed.
      List<string> xarrOof = new List<string>(iniR.ReadCreateString(SECTION_Outgoing, INIPARM_OofPrefix, string.Empty).Split(';'.ToString().ToCharArray(), StringSplitOptions.RemoveEmptyEntries));
      if (xarrOof.Count > 0)
      {
        for (int i = 0; i < xarrOof.Count; i++)
        {
          // Entries of 5 characters or fewer are dropped; i-- keeps the index on the element that
          // moved into the removed slot.
          if (xarrOof[i].Length <= 5)
          {
            xarrOof.RemoveAt(i);
            i--;
          }
        }
      }

      this.P_OofPrefix = xarrOof.ToArray();
      // Anonymous OOF replies need at least one prefix, so the flag is cleared when none remain.
      if (this.P_OofPrefix == null || this.P_OofPrefix.Length == 0)
      {
        this.P_OofMakeAnonymous = false;
      }

      {
        // An empty list becomes null; otherwise each entry is trimmed.
        List<string> xarr = new List<string>(iniR.ReadCreateString(SECTION_Outgoing, INIPARM_NeverFreezeFrom, string.Empty).Split(';'.ToString().ToCharArray(), StringSplitOptions.RemoveEmptyEntries));
        if (xarr.Count == 0)
        {
          this.ParrNeverFreezeFrom = null;
        }
        else
        {
          for (int i = 0; i < xarr.Count; i++)
          {
            xarr[i] = xarr[i].Trim();
          }
          this.ParrNeverFreezeFrom = xarr.ToArray();
        }
 
      }

      {
        List<string> xarr = new List<string>(iniR.ReadCreateString(SECTION_Outgoing, INIPARM_NeverFreezeTo, string.Empty).Split(';'.ToString().ToCharArray(), StringSplitOptions.RemoveEmptyEntries));
        if (xarr.Count == 0)
        {
          this.ParrNeverFreezeTo = null;
        }
        else
        {
          for (int i = 0; i < xarr.Count; i++)
          {
            xarr[i] = xarr[i].Trim();
          }
          this.ParrNeverFreezeTo = xarr.ToArray();
        }

      }


      // SMTPTRACE-Switches
      {
        // Bit 1 enables trace 1 with its file, bit 4 the special trace (only together with bit 1),
        // and bit 2 trace 2. Example: 5 gives trace 1 plus special; 6 gives trace 2 only.
        int intSmtpTrace = iniR.ReadInteger("Options", "Outbound SMTP Trace", 0);
        this.P_SmtpTrace1 = (intSmtpTrace & 1) == 1;
        if (this.P_SmtpTrace1)
        {
          this.P_SmtpTraceFile1 = System.IO.Path.Combine(moConfig.PConfigFolder, "PmgOutboundSmtpTrace1.txt");
          this.P_SpecialTrace1 = (intSmtpTrace & 4) == 4;
        }
        this.P_SmtpTrace2 = (intSmtpTrace & 2) == 2;
        if (this.P_SmtpTrace2)
        {
          this.P_SmtpTraceFile2 = System.IO.Path.Combine(moConfig.PConfigFolder, "PmgOutboundSmtpTrace2.txt");
        }


      }

    }

    private bool ParmsInNewSection(oclIniReader oIniR)
    {
      // True when Options no longer holds the notification key, read as the -1 default. That is
      // taken as the sign that the moved keys live in Outgoing.
      return (-1 == oIniR.ReadInteger("Options", INIPARM_NOTIFICATION, -1));
    }

    /// <summary>Parameter noch aus PM0.8.1.0</summary>
    public void  MGetEsmtpSupportParms(oclIniReader iniR)
    {
      // Sets the field, not P_IspSizeLimit, so reading writes nothing back; a missing value reads
      // as 0.
      GenUtilC.oclIniReader  iniReadOutQ = new oclIniReader(this.mstrOutQFile);
      mintIspSizeLimit = iniReadOutQ.ReadInteger("Options", INIPARM_IspMaxSize, 0);

      // A missing key means automatic mode (-1).
      P_intManualSizeLimit = iniR.ReadInteger(SECTION_Outgoing, INIPARM_ManualMaxSize , oclOutgoing.MANUALSIZELIMIT_Automatic);
    }

    /// <summary>falls Fehler: Wert=-1 zurück ; andernfalls strErrMsg= ''</summary>
    public static int  MCheckSizeLimit(ref string  strValue, out string strErrMsg)
    {
      // The input is taken as kB; a ConvertValue result of -1 is treated as invalid.
      int lngxLimit = GenUtilC.oclUtilC.ConvertValue(strValue);
      if (lngxLimit == -1)
      {
        strErrMsg = PmgResources.Properties.Resources.OG_SizeLimitInvalid;
      }
      else 
      {
        // Accepted range is 100 to 1000000 kB inclusive. For example, 2048 returns 2097152 bytes,
        // and 50 returns -1 with the too-small text. The maximum gives 1024000000, within int
        // range.
        if (lngxLimit < oclOutgoing.OUTGOING_MIN_SizeLimit_kB)
        {
          strErrMsg = string.Format(PmgResources.Properties.Resources.OG_SizeLimitTooSmall, GenUtilC.oclUtilC.ShowSize(oclOutgoing.OUTGOING_MIN_SizeLimit_kB));
        }
        else
        {
          if (lngxLimit > oclOutgoing.OUTGOING_MAX_SizeLimit_kB)
          {
            strErrMsg = string.Format(PmgResources.Properties.Resources.OG_SizeLimitTooBig, GenUtilC.oclUtilC.ShowSize(oclOutgoing.OUTGOING_MAX_SizeLimit_kB));
          }
          else
          {
            strErrMsg = string.Empty;
            return lngxLimit * 1024;
          }
        }

      }

      return -1;
    }

    public string M_MailFrom4Notification(string strFrom )
    {
      // Only when configured is the sender's parsed address used as MAIL FROM. Otherwise, or when
      // parsing fails, the empty reverse path <> is returned.
      if (this.P_DontUseEmptyMailfrom4Notifications)
      {
        string  strcStd, strcSmtp;
        // strFrom is a parameter copy, so changes made by the ref call do not reach the caller.
        if (GenUtilC.oclInetMail.ParseRFC822Address(ref strFrom, out strcStd, out strcSmtp))
        {
          return GenUtilC.oclInetMail.PutSmtpAddressInBrackets(strcStd);
        }
        else
        {
          return "<>";
        }
      }
      else
      {
        return "<>";
      }

    }

    /// <summary>Programm verlassen, Objekte schließen</summary>
    public void  MTerminate()
    {
      // Delegates to the relay list; nothing else is released here.
      P_SmtpRelays.MTerminate();
    }


    /// <summary>
    /// Each template is created on first access and then cached; MRefresh does not recreate it.
    /// </summary>
    private oclTemplate  moMsgTextDeletedByAdmin = null;
    public oclTemplate  P_MsgTemplateDeletedByAdmin
    {
      get
      {
        if (moMsgTextDeletedByAdmin == null)
          moMsgTextDeletedByAdmin= new oclTemplate(moConfig, oclTemplate.TemplateType.DeletedByAdmin);
        return moMsgTextDeletedByAdmin;
      }
    }

    private oclTemplate  moMsgTextNotSentGeneric = null;
    public oclTemplate  P_MsgTemplateNotSentGeneric
    {
      get
      {
        if (moMsgTextNotSentGeneric == null)
          moMsgTextNotSentGeneric = new oclTemplate(moConfig, oclTemplate.TemplateType.NotSentGeneric);
        return moMsgTextNotSentGeneric;
      }
    }

    private oclTemplate  moMsgTextSmtpError = null;
    public oclTemplate  P_MsgTemplateSmtpError
    {
      get
      {
        if (moMsgTextSmtpError == null)
          moMsgTextSmtpError = new oclTemplate(moConfig, oclTemplate.TemplateType.NotSentSmtpError);
        return moMsgTextSmtpError;
      }
    }

    private oclTemplate  moMsgTextNotSentTooBig = null;
    public oclTemplate  P_MsgTemplateNotSentTooBig
    {
      get
      {
        if (moMsgTextNotSentTooBig == null)
          moMsgTextNotSentTooBig = new oclTemplate(moConfig, oclTemplate.TemplateType.NotSentTooBig);
        return moMsgTextNotSentTooBig;
      }
    }

    private oclTemplate  moMsgTextSentSucc = null;
    public oclTemplate  P_MsgTemplateSentSucc
    {
      get
      {
        if (moMsgTextSentSucc == null)
          moMsgTextSentSucc = new oclTemplate(moConfig, oclTemplate.TemplateType.SentSuccessful);
        return moMsgTextSentSucc;
      }
    }

    private oclTemplate  moMsgTextSentSuccUnsucc = null;
    public oclTemplate  P_MsgTemplateSentSuccUnsucc
    {
      get
      {
        if (moMsgTextSentSuccUnsucc == null)
          moMsgTextSentSuccUnsucc = new oclTemplate(moConfig, oclTemplate.TemplateType.SentSuccUnsucc);
        return moMsgTextSentSuccUnsucc;
      }
    }

    private oclTemplate  moMsgTextSentUnsucc = null;
    public oclTemplate  P_MsgTemplateSentUnsucc
    {
      get
      {
        if (moMsgTextSentUnsucc == null)
          moMsgTextSentUnsucc = new oclTemplate(moConfig, oclTemplate.TemplateType.SentUnsuccessful);
        return moMsgTextSentUnsucc;
      }
    }

    private oclTemplate  moMsgTextStillQueued = null;
    public oclTemplate  P_MsgTemplateStillQueued
    {
      get
      {
        if (moMsgTextStillQueued == null)
          moMsgTextStillQueued = new oclTemplate(moConfig, oclTemplate.TemplateType.StillQueued);
        return moMsgTextStillQueued;
      }
    }

    private oclTemplate  moDisclaimerText = null;
    /// <summary>
    /// Creates and caches the text disclaimer template once, returns its text, and passes its error
    /// message out through strMsg.
    /// </summary>
    public string  M_GetDisclaimerText(out string strMsg)
    {
      if (moDisclaimerText == null)
        moDisclaimerText = new oclTemplate(moConfig, oclTemplate.TemplateType.DisclaimerText);
      if (moDisclaimerText == null)
      {
        strMsg = "Cannot create template for Text disclaimer";
        return string.Empty;
      }

      string strSig = moDisclaimerText.PText;
      strMsg = moDisclaimerText.PErrorMsg;
      return strSig;
    }

    private oclTemplate  moDisclaimerHtml = null;
    /// <summary>
    /// Works like M_GetDisclaimerText, but for the HTML disclaimer template.
    /// </summary>
    public string  M_GetDisclaimerHtml(out string strMsg)
    {
      if (moDisclaimerHtml == null)
        moDisclaimerHtml = new oclTemplate(moConfig, oclTemplate.TemplateType.DisclaimerHtml);
      if (moDisclaimerHtml == null)
      {
        strMsg = "Cannot create template for HTML disclaimer";
        return string.Empty;
      }

      string strSig = moDisclaimerHtml.PText;
      strMsg = moDisclaimerHtml.PErrorMsg;
      return strSig;
    }
  }
}
