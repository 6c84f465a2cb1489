/*
 * Holds the settings of one POP3 mailbox that is fetched and routed: server, credentials, port and
 * SSL option, routing and envelope-header options, bounce choices and flags taken from the
 * comment. The constructor sets defaults, and the partial class in oclPop3Account_f.cs fills the
 * properties from a file or ini line and derives further state from them. Two private string
 * properties map each pair of bounce flags to and from the codes "0", "1" and "2" used in saved
 * lines. PstrKey joins server and user name with '/'.
 */
using System;
using System.Collections.Generic;
using GenUtilC;

namespace TalneFen {
  public partial class oclPop3Account {
    /// <summary>
    /// Separates header name from occurrence count in a stored envelope header value, e.g.
    /// "Delivered-To*2"; MGetRoutingInfoHeaderWithOccur splits on the same character written as a
    /// literal.
    /// </summary>
    public const char SEP_EnvelopeInfoHeader = '*';
    /// <summary>
    /// MGetRoutingInfoHeaderWithOccur reads this placeholder, in any case, as an empty header name.
    /// It is also the default for missing bounce fields, and the bounce setters turn it into both
    /// flags false.
    /// </summary>
    public const string LABEL_NONE = "<none>";
    /// <summary>
    /// Port used when the port field is missing or StringToInt falls back to its default.
    /// </summary>
    public const int DEFAULT_Port = 110;
    public const int DEFAULT_Port_SSL = 995;
    public string PPop3Server { get; set; }
    public string PPop3UserName { get; set; }
    public string PPop3Password { get; set; }
    public string PDisplayName { get; private set; }
    public bool PfTopSupported { get; set; }
    /// <summary>
    /// Set by AnalyzeComment when the comment contains "NoWarning" anywhere, in any case.
    /// </summary>
    public bool PNoWarn { get; private set; }

    /// <summary>
    /// Set to &lt;config folder&gt;\Incoming\&lt;PSubFolder&gt; only while running as a service
    /// with saving enabled; it stays empty otherwise.
    /// </summary>
    private string mstrPath2Save2;
    public bool PSave2Folder { get;  private set; }
    public string PSave2FolderPath2Save2 { get { return mstrPath2Save2; } }
    public string PSubFolder { get;  private set; }
    /// <summary>
    /// Parsed from the number after '|' in the SaveToDisk comment option; 0 when that text is not
    /// an integer, which AnalyzeComment's own comment calls no deletion.
    /// </summary>
    public int PDelAfterHours { get; private set; }
    public bool PSpamAssassinUse { get; private set; }
    public string PSpamAssassinParms { get; private set; }
    /// <summary>
    /// Three states from the comment: false when "-VCheck" occurs, true when only "VCheck" occurs,
    /// and null from the constructor when neither has been seen.
    /// </summary>
    public bool? PVcheck { get; private set; }
    public bool PVcheckAlwaysDelete { get; private set; }
    public bool PIsBritishTelecom { get; private set; }
    public int PintPop3Port { get; set; }
    public RenroLin.oclVBSmtpClient.SSLOption PSslOption { get; set; }
    public bool PfDisable { get; set; }
    public int PintIncomingSizeLimit_kB { get; set; }
    public string PstrAddress { get;  set; }
    /// <summary>
    /// if local smtp address is added, make it valid for the inc algorithm to change ENV info (original To)
    /// </summary>
    public bool PfAppendLocalSmtpToAddrValid { get; set; }
    public bool PfUseMsgSubjectForRouting { get; set; }
    public bool PfUseHumanPartForRouting { get; set; }
    public string PstrEnvelopeInfoHeader { get;  set; }
    public string PstrEnvelopeHeaderMask { get;  set; }
    public bool PfEnvelopeHeaderKW { get;  set; }
    /// <summary>
    /// At least 1 after MGetRoutingInfoHeaderWithOccur, taken from the number after '*' in the
    /// stored header value.
    /// </summary>
    public int PintEnvelopeInfoHeaderOccurr { get; set; }
    public bool PfEnvelopeHeaderExclusive { get;  set; }

    public bool PfLeaveUnroutableOnServer { get;  set; }
    public int PintDaysBeforeDeleteMsg { get;  set; }
    public bool PfUnknownInDomainSendBounceMsg { get;  set; }
    public bool PfUnknownInDomainSendBounceMsgOnly { get;  set; }
    /// <summary>
    /// Folds the two unknown-in-domain flags into one saved code: "0" means no bounce, "1" bounce
    /// only, "2" bounce and handle. The setter compares case-insensitively and turns any other
    /// value, null and LABEL_NONE included, into both flags false, so the flags round-trip through
    /// the writers and parsers.
    /// </summary>
    private string PstrUnknownInDomainBounce {
      get {
        if (PfUnknownInDomainSendBounceMsg) return PfUnknownInDomainSendBounceMsgOnly ? BOUNCE_ONLY : BOUNCE_AndHandle;
        return BOUNCE_NONE;
      }
      set {
        if (string.Compare(BOUNCE_ONLY, value, true) == 0) {
          PfUnknownInDomainSendBounceMsg = true;
          PfUnknownInDomainSendBounceMsgOnly = true;
        } else if (string.Compare(BOUNCE_AndHandle, value, true) == 0) {
          PfUnknownInDomainSendBounceMsg = true;
          PfUnknownInDomainSendBounceMsgOnly = false;
        } else {
          PfUnknownInDomainSendBounceMsg = false;
          PfUnknownInDomainSendBounceMsgOnly = false;
        }
      }
    }
    public bool PfLeftCompanyBounce { get;  set; }
    public bool PfLeftCompanyBounceOnly { get;  set; }

    public string PstrComment { get;  set; }

    public string PstrLeftCompanyListFile { get; set; }
    public DateTime PdatLeftCompanyListFileStamp { get; set; }
    public List<string> PlistLeftCompany { get; set; }
    public bool PfTooBigSendBounceMsg { get; set; }

    /// <summary>
    /// Same three-code mapping as PstrUnknownInDomainBounce, applied to the left-company bounce
    /// flag pair.
    /// </summary>
    private string PstrLeftCompanyBounce {
      get {
        if (PfLeftCompanyBounce) return PfLeftCompanyBounceOnly ? BOUNCE_ONLY : BOUNCE_AndHandle;
        return BOUNCE_NONE;
      }
      set {
        if (string.Compare(BOUNCE_ONLY, value, true) == 0) {
          PfLeftCompanyBounce = true;
          PfLeftCompanyBounceOnly = true;
        } else if (string.Compare(BOUNCE_AndHandle, value, true) == 0) {
          PfLeftCompanyBounce = true;
          PfLeftCompanyBounceOnly = false;
        } else {
          PfLeftCompanyBounce = false;
          PfLeftCompanyBounceOnly = false;
        }
      }
    }
    /// <summary>
    /// Set by M_MakeRoutingAtomList when at least one recipient of this account has routing info
    /// that is not joker-only.
    /// </summary>
    public bool PfOneRecipNoJoker { get; private set; }

    /// <summary>
    /// Null until M_MakeRoutingAtomList builds it; M_ValidateMailAddress iterates it.
    /// </summary>
    public List<oclRoutingAtom> ParrRoutingCrit { get; private set; }

    /// <summary>
    /// Produces keys such as "pop.example/user1"; the same pair always gives the same key.
    /// </summary>
    public static string MMakeKey(string strServer, string strUsername) { return strServer + "/" + strUsername; }
    public string PstrKey { get { return MMakeKey(PPop3Server, PPop3UserName); } }
    public string PstrLabel { get { return PPop3Server + " / " + PPop3UserName; } }

    public bool PfUnroutableCheckInitial { get; set; }
    public bool PfUnroutableWarningGiven { get; set; }

    /// <summary>
    /// File stamp passed by ref to oclRule.DataFromFile, so the left-company list is replaced only
    /// when a change is reported.
    /// </summary>
    private DateTime mdatArrLeftCompanyLastFileDate = DateTime.MinValue;
    public string[] ParrLeftCompany { get; private set; }

    private const string BOUNCE_NONE = "0";
    private const string BOUNCE_ONLY = "1";
    private const string BOUNCE_AndHandle = "2";

    /// <summary>
    /// Some of these defaults differ from those the parsers use for absent fields. For example,
    /// PfUseHumanPartForRouting is false here but true in MFromIniLine when fewer than 10 fields
    /// are present.
    /// </summary>
    public oclPop3Account() {
      PstrComment = string.Empty;
      PfUnknownInDomainSendBounceMsg = false;
      PfUnknownInDomainSendBounceMsgOnly = false;
      PdatLeftCompanyListFileStamp = DateTime.MinValue;
      PfDisable = false;
      PstrAddress = string.Empty;
      PfAppendLocalSmtpToAddrValid = true;
      PfTopSupported = true;
      PfUseMsgSubjectForRouting = false;
      PfUseHumanPartForRouting = false;
      PstrEnvelopeInfoHeader = string.Empty;
      PfEnvelopeHeaderExclusive = true;
      PfLeaveUnroutableOnServer = false;
      PintDaysBeforeDeleteMsg = 0;
      PstrComment = string.Empty;
      PintIncomingSizeLimit_kB = 0;
      PfUnknownInDomainSendBounceMsg = false;
      PfLeftCompanyBounce = false;
      PstrLeftCompanyListFile = string.Empty;
      PlistLeftCompany = null;
      PfUnroutableCheckInitial = false;
      PfUnroutableWarningGiven = false;
      // Starting as null keeps the VCheck state unknown when no comment keyword sets it.
      PVcheck = null;
    }
  }  // end of oclPop3Account
}  // end of namespace TalneFen
