/*
 * Downloads mail from POP3 accounts one account at a time. For each message it checks the size,
 * skips messages already recorded as downloaded, reads the headers or the whole message, and
 * routes it. It can run a virus check, a spam check and content rules, then forwards the result
 * over SMTP to the internal mail server and either deletes the message on the POP3 server or
 * leaves it there. Control passes through the completion handlers of oclVBPop3AccountRebex, and
 * each step ends by queueing GotoNextItem or ThreadPoolCallback on the thread pool; per-message
 * state lives in the m-fields shared by those callbacks and is reset in GTNext_PerMsgParms.
 * Message IDs seen in a session collect in mMsgIDsNewSection and are written to the account's
 * stored list when the account is left. The worker signals the end of its work by setting the
 * ManualResetEvent passed to the constructor.
 */
namespace Lannetra.Service.Tasks
{
	using System;
	using System.Collections.Generic;
    using System.Diagnostics;
    using System.Globalization;
    using System.IO;
    using System.Text;
    using System.Threading;
    using AsyncClientServerLib.Message;
    using GenUtilB;
    using GenUtilC;
    using Lannetra.Config;
    using TalneFen;
    using RenroLin;
    using PmgResources.Properties;
    using SocketServerLib;
    using MessageStyle = AsyncClientServerLib.Message.oclServiceMessage.MessageStyle;
    using MsgType = AsyncClientServerLib.Message.oclServiceMessage.MsgType;
    using SSLOption = RenroLin.oclVBSmtpClient.SSLOption;

    internal class oclPop3Download
	{
        /// <summary>
        /// Raised by Pop3AccountNext to get the next account. The handler receives the task number
        /// by ref, so it can assign one on the first call, and returns null in the out parameter
        /// when no account is left, which ends the task.
        /// </summary>
        public event oclPop3Download.EventGetNextPop3Account GetNextPop3Account;
		/// <summary>
		/// Sink for every log line of this worker. WriteLog raises it with task number 0 and
		/// MsgType.Service as long as no task number has been assigned.
		/// </summary>
		public event oclPop3Download.EventWriteLog EWriteLog;
        /// <summary>
        /// Receives short progress texts such as byte counts during download and SMTP transfer; the
        /// progress handlers throttle them to one update per 2 seconds.
        /// </summary>
        public event oclPop3Download.EventWriteStatus EWriteStatus;

        /// <summary>
        /// intTaskNumber is passed by ref; Pop3AccountNext stores whatever the handler leaves in
        /// it, so the handler decides the worker's task number.
        /// </summary>
        public delegate void EventGetNextPop3Account(object sender, ref int intTaskNumber, out oclPop3Account oPop3Account);
        public delegate void EventWriteLog(object sender, oclServiceMessage.MsgType messType, int intTaskNumber, string strMsg,
                                            bool fAddToPrev, oclServiceMessage.MessageStyle messStyle);
        public delegate void EventWriteStatus(object sender, string strMsg);

        /// <summary>
        /// Records which limit made the current message too big, so TooBigMsg_WriteLog and
        /// IncomingSizeLimitDisplay name and show the right limit; NoneApplies produces the generic
        /// text and '(???)'.
        /// </summary>
        private enum SizeLimit
        {
            NoneApplies = 0,
            ByPop3Property,
            BySmtpServerLimit
        }
        /// <summary>
        /// Per-worker values that persist across accounts: the config, the task number handed out
        /// by GetNextPop3Account, and one temp file path reused for every downloaded message of
        /// this worker.
        /// </summary>
        private class CPop3DownloadParms
		{
		    public CPop3DownloadParms(oclPmgConfig oPmgConfig, string strTempFolder)
		    {
		        this.PPmgConfig = oPmgConfig;
                // -1 means no task number yet; WriteLog treats any negative number as unassigned
                // and logs as a Service message for task 0.
                this.PTaskNumber = -1;
                // Path.GetRandomFileName gives a random 8.3-style name, so workers sharing the
                // same temp folder write to different files.
                this.PtmpFName4Session = Path.Combine(strTempFolder, "pmg-" + Path.GetRandomFileName() + ".tmp");
            }

		    public oclPmgConfig PPmgConfig { get; private set; }
            public int PTaskNumber { get; private set; }
		    public string PtmpFName4Session { get; private set; }
            public bool PTaskNumberNotIntialized { get { return this.PTaskNumber == -1; } }

		    public void MSetTaskNumber(int intTaskNumber)
		    {
		        this.PTaskNumber = intTaskNumber;
		    }

        }
        
        /// <summary>
        /// Folds consecutive already-downloaded messages into one log line. MNotDownloadMsg extends
        /// the open run while each new message matches the flags and dates saved when the run was
        /// opened, and NotDownloadMsgCommit writes the run as one item or a range. WriteLog commits
        /// a pending run before any other line, so the grouped line always appears before unrelated
        /// text.
        /// </summary>
        private class CNotDownloadMsgLog
        {
            /// <summary>
            /// Sentinel meaning no run is open (PFirstMsgID) or the run holds a single item
            /// (PLastMsgID).
            /// </summary>
            private const int NO_MSG = -1;

            public CNotDownloadMsgLog()
            {
                this.PFirstMsgID = NO_MSG;
                this.PdatSvCurrentMsgFirstSeen = DateTime.MinValue;
            }


            /// <summary>
            /// Run state: message numbers of the first and last item, plus the values the run was
            /// opened with; every following message must match the PSv* values to join the run.
            /// </summary>
            private int             PFirstMsgID         { get; set; }
            private int             PLastMsgID          { get; set; }
            private bool            PSvHdrDownload      { get; set; }
            private bool            PSvMsgTooBig        { get; set; }
            private bool            PSvAlreadyDownloaded{ get; set; }
            private int             PSvWillBeDeletedInDays { get; set; }
            private DateTime        PdatSvCurrentMsgFirstSeen { get; set; }

            /// <summary>
            /// Set at the end of every MNotDownloadMsg call to whether that message was first seen
            /// more than 10 days ago; when a non-matching message closes the run, this is passed as
            /// fAndBefore to the commit.
            /// </summary>
            private bool            mfZulangHer;

            public void             MNotDownloadMsg(oclPop3Download oPop3Download, bool fMsgTooBig, 
                                        bool fHdrDownload, bool fAlreadyDownloaded)
            {
                // Only messages already recorded as downloaded are grouped; any other call leaves
                // the run as it is.
                if (!fAlreadyDownloaded)
                    return;
                // Without a first-seen date neither the age in days nor the 'done on' text can be
                // computed, so such a message is not grouped.
                if (!oPop3Download.mdatCurrentMsgFirstSeen.HasValue)
                    return;
                // Age in whole days, rounded to nearest by Convert.ToInt32; for example 10.6 days
                // gives 11, which is above the 10-day threshold used below.
                int intDub1stSeenInDays = Convert.ToInt32((System.DateTime.Now - oPop3Download.mdatCurrentMsgFirstSeen.Value).TotalDays);

                // A message joins the open run when all three flags match and either it is older
                // than 10 days, or it has the same days left to deletion and, when the account
                // does not delete by age, the same first-seen calendar day. Example: messages 4
                // and 5 both first seen today on an account with no age limit join; message 6 seen
                // yesterday opens a new run.
                if (this.PFirstMsgID != NO_MSG && 
                    fMsgTooBig == this.PSvMsgTooBig &&
                    fHdrDownload == this.PSvHdrDownload &&
                    fAlreadyDownloaded == this.PSvAlreadyDownloaded &&
                    (intDub1stSeenInDays > 10 ||
                     (oPop3Download.mintWillBeDeletedInDays == this.PSvWillBeDeletedInDays &&
                      (oPop3Download.moPop3Account.PintDaysBeforeDeleteMsg > 0 ||
                       oPop3Download.mdatCurrentMsgFirstSeen.Value.Date == this.PdatSvCurrentMsgFirstSeen.Date))
                     )
                    )
                {
                    // Only the end of the run moves; the first number and the saved values stay
                    // unchanged.
                    this.PLastMsgID = oPop3Download.mintMsgEnCours;
                }
                else
                {
                    // A non-matching message closes the previous run first; mfZulangHer still
                    // holds the age flag of the previous message, so 'or before' is added when
                    // that one was older than 10 days.
                    if (this.PFirstMsgID != NO_MSG)
                        this.NotDownloadMsgCommit(oPop3Download, mfZulangHer);

                    // Opens a new run at this message with its own values; PLastMsgID NO_MSG marks
                    // a run of one.
                    this.PFirstMsgID = oPop3Download.mintMsgEnCours;
                    this.PLastMsgID = NO_MSG;
                    this.PSvMsgTooBig = fMsgTooBig;
                    this.PSvHdrDownload = fHdrDownload;
                    this.PSvAlreadyDownloaded = fAlreadyDownloaded;
                    this.PSvWillBeDeletedInDays = oPop3Download.mintWillBeDeletedInDays;
                    this.PdatSvCurrentMsgFirstSeen = oPop3Download.mdatCurrentMsgFirstSeen.Value;
                }

                this.mfZulangHer = (intDub1stSeenInDays > 10);
            }
            /// <summary>
            /// Writes the open run as one log line and closes it; returns at once when no run is
            /// open. fAndBefore adds 'or before' and 'or earlier' wording and takes the days left
            /// from the current message instead of the saved value.
            /// </summary>
            public void             NotDownloadMsgCommit(oclPop3Download oPop3Download, bool fAndBefore)
            {
                if (this.PFirstMsgID == NO_MSG)
                    return;
                string      strMsg;
                if (this.PSvMsgTooBig)
                {
                    strMsg = Resources.POP3_NotDwn_TooBigNotificationNotSent;
                }
                else
                {
                    // Holds the POP3 message count of the session; it is passed as the last format
                    // argument after the item number or range.
                    int intNumberOfRecipients = oPop3Download.moPop3Rbx.PPop3MsgCount;

                    // PLastMsgID still NO_MSG means the run has a single message, which uses the
                    // singular text.
                    if (this.PLastMsgID == NO_MSG)
                        strMsg = string.Format(Resources.POP3_NotDwn_Item, this.PFirstMsgID, intNumberOfRecipients);
                    else
                        strMsg = string.Format(Resources.POP3_NotDwn_Items, this.PFirstMsgID, this.PLastMsgID,
                                                    intNumberOfRecipients);

                    strMsg += " ";
                    // Runs read with headers only get the 'downloaded' wording, runs read in full
                    // get the 'forwarded' wording.
                    if (this.PSvHdrDownload)
                        strMsg += Resources.POP3_NotDwn_Downloaded;
                    else
                        strMsg += Resources.POP3_NotDwn_Forwarded;
                }


                string  strAppend;
                if (this.PSvAlreadyDownloaded)
                {
                    // DATE_DeleteImm as first-seen date marks a message flagged in an earlier
                    // session for immediate deletion, so no real date is shown.
                    if (this.PdatSvCurrentMsgFirstSeen == oclIncMsgID.DATE_DeleteImm)
                        strAppend = " " + Resources.POP3_NotDwn_AlreadyDone;
                    else
                        strAppend = " " + string.Format(Resources.POP3_NotDwn_DoneOn, 
                                                oPop3Download.mdatCurrentMsgFirstSeen ?? this.PdatSvCurrentMsgFirstSeen);

                    if (fAndBefore)
                        strAppend += " " + Resources.POP3_NotDwn_OrBefore;

                    if (!this.PSvMsgTooBig)
                    {
                        // Days left to deletion: -1 when the current message has no age-based
                        // deletion; otherwise the current message's value when fAndBefore, else
                        // the value saved with the run. Example: saved 3, current 1, fAndBefore
                        // false gives 3.
                        int     intDaysRest = 
                            (oPop3Download.mintWillBeDeletedInDays >= 0 ? 
                                (fAndBefore ? oPop3Download.mintWillBeDeletedInDays : this.PSvWillBeDeletedInDays) : -1);

                        // A positive count gives 'will be deleted in N day(s)' with singular or
                        // plural; a saved 0 means the deadline has passed and gives the 'soon'
                        // text; a negative count adds nothing.
                        if (intDaysRest > 0)
                        {
                            strAppend += string.Format(Resources.POP3_NotDwn_WillBeDeleted, intDaysRest,
                                                    intDaysRest > 1 ? Resources.GEN_Days : Resources.GEN_Day);
                            if (fAndBefore)
                                strAppend += " " + Resources.POP3_NotDwn_OrEarlier;
                        }
                        else if (this.PSvWillBeDeletedInDays == 0)
                        {
                            strAppend += Resources.POP3_NotDwn_WillBeDeletedSoon;
                        }
                    }

                    strAppend += ").";
                }
                else
                {
                    strAppend = ".";
                }
                // The run is closed before logging because WriteLog calls NotDownloadMsgCommit
                // again; with PFirstMsgID reset that inner call returns at once instead of writing
                // the same line twice.
                this.PFirstMsgID = NO_MSG;
                oPop3Download.WriteLog(strMsg + strAppend, false, MessageStyle.Normal);
            }

        }
        
        /// <summary>
        /// Virus check for one message, created fresh for every message in GTNext_PerMsgParms. It
        /// decides from config, account and size whether to check, runs the check on the downloaded
        /// temp file, sends the configured notices, and keeps the result for the counters in
        /// SMTP_Done and the text of the X-Pmg-Virus-Check header added to outgoing messages.
        /// </summary>
        private class CVCheckEC
        {
            private const string        MSGHEADER_PMG_VCHECK = @"X-Pmg-Virus-Check";
            
            private oclPop3Download     moPop3Download;
            private oclPop3Downloads    moPop3Downloads;
            private oclPmgConfig        moPmgConfig;

            /// <summary>
            /// Per-message result: mfIsVInfected is set for every failed check, including a cleaned
            /// file; mstrVcheckedFile is the file the checker produced, mstrVCheckHeader the header
            /// text or skip reason.
            /// </summary>
            private bool                mfIsVInfected = false;
            private string              mstrVcheckedFile = string.Empty;
            private string              mstrVCheckHeader = string.Empty;

            public CVCheckEC(oclPop3Download oPop3Download)
            {
                this.moPop3Download     = oPop3Download;
                this.moPop3Downloads    = this.moPop3Download.moPop3Downloads;
                this.moPmgConfig        = oPop3Download.moPmgConfig;
            }

            public bool         PIsInfected
            {
                get { return mfIsVInfected; }
            }

            public bool         MShouldDoVCheck4Account(oclPop3Account oPop3Account)
            {
                return M_ShouldDoVCheck4Account(this.moPop3Downloads, moPmgConfig.PRules.PVirusCheck, oPop3Account);
            }

            /// <summary>
            /// Static so Pop3Connect can show in the connect line whether checking is on before any
            /// per-message object exists. The global PDoVcheck switch comes first; then Never gives
            /// false, WhenTagged needs the account flag set to true (unset counts as false), and
            /// Always checks unless the account flag is explicitly false.
            /// </summary>
            public static bool  M_ShouldDoVCheck4Account(oclPop3Downloads oPop3Downloads, oclVirusCheck oVCheck, oclPop3Account oPop3Account)
            {
                if (!oPop3Downloads.PDoVcheck)
                    return false;

                switch (oVCheck.PDoVCheck)
                {
                    case oclVirusCheck.DoIt.Never:
                        return false;
                    case oclVirusCheck.DoIt.WhenTagged:
                        return (oPop3Account.PVcheck ?? false);
                    case oclVirusCheck.DoIt.Always:
                        return (oPop3Account.PVcheck ?? true);
                }

                // Any other DoIt value turns checking off.
                return false;
            }

            /// <summary>
            /// Adds the size limit to the account decision. Size is compared in whole kB after
            /// integer division: with a limit of 1000 kB, a 1,024,999-byte message is 1000 kB and
            /// is checked, while 1,025,024 bytes is 1001 kB and is skipped. strReason is non-empty
            /// only when the limit caused the skip, and the same text becomes the header.
            /// </summary>
            public bool         M_ShouldDoVCheck4Msg(int intMsgSize, oclPop3Account oPop3Account, out string strReason)
            {
                bool fVCheckN = this.MShouldDoVCheck4Account(oPop3Account);

                if (fVCheckN)
                {
                    var oVCheck = this.moPmgConfig.PRules.PVirusCheck;
                    if (oVCheck.PintSizeLimit_kB > 0 && (intMsgSize/1024) > oVCheck.PintSizeLimit_kB)
                    {
                        fVCheckN = false;
                        string strAdd = string.Format(" (size= {0} kB > {1} kB=size limit).", intMsgSize/1024, oVCheck.PintSizeLimit_kB);
                        strReason = @"message above size limit" + strAdd;
                        this.mstrVCheckHeader = @"messages over size limit are excluded" + strAdd;
                    }
                    else
                    {
                        strReason = string.Empty;
                    }
                }
                else
                {
                    strReason = string.Empty;
                }
                return fVCheckN;
            }
            
            /// <summary>
            /// Runs the virus check on the downloaded message. Returns true only when an infected
            /// or access-denied message had its notice handed to SMTP, which then drives the flow;
            /// in all other cases it returns false and the caller continues. fDontDownload is set
            /// when an infected message could not be notified, so the caller deletes or leaves it
            /// instead of forwarding.
            /// </summary>
            public bool         VCheckMsgDeleted(ref bool fDontDownload)
            {
                string  strReason;
                if (!this.M_ShouldDoVCheck4Msg(this.moPop3Download.mintCurrrentMsgSize, 
                            this.moPop3Download.moPop3Account, out strReason))
                {

                    // A skip caused by the size limit is logged and kept for the header; a skip
                    // because checking is off stays silent.
                    if (!string.IsNullOrEmpty(strReason))
                    {
                        this.moPop3Download.WriteLog(MsgType.Normal, Resources.POP3_VCheck + strReason, false, MessageStyle.Normal);
                        this.mstrVCheckHeader = strReason;
                    }
                    return false;
                }


                // The original temp path is kept because M_DoVCheck takes mtmpFName by ref and may
                // change it, while the forward notice must attach the file from before the check.
                string          strTmpFile = this.moPop3Download.mtmpFName;
                bool            fInfected, fAccessDenied;

                // A true result means the message passed; the checker's output file is removed at
                // once.
                if (this.moPmgConfig.PRules.PVirusCheck.M_DoVCheck(ref this.moPop3Download.mtmpFName, out fInfected, 
                                                            out fAccessDenied, out this.mstrVcheckedFile,
                                                            out this.mstrVCheckHeader))
                {
                    this.M_DeleteVCheckedFile(); 
                    this.mfIsVInfected = false;
                    return false;
                }
                else
                {
                    // Any failed check counts as infected and sets the session-wide positive flag.
                    this.mfIsVInfected = true;
                    this.moPop3Download.moPop3Downloads.PVcheckPositive = true;
                    if (fInfected || fAccessDenied)
                    {
                        string  strGotWhat = fAccessDenied ? Resources.POP3_Vcheck_AccessDenied : Resources.POP3_Vcheck_Swallowed;
                        this.moPop3Download.WriteLog("*** " + Resources.POP3_VCheck +
                                        string.Format(strGotWhat, this.mstrVcheckedFile, this.mstrVCheckHeader),
                                        false, MessageStyle.Critical);
                        // Accounts set to always delete checked messages override an earlier
                        // decision to leave the message on the server.
                        if (this.moPop3Download.moPop3Account.PVcheckAlwaysDelete)
                            this.moPop3Download.mfDontDelete = false;

                        bool    fErr;
                        bool    fOK = this.VCheckSendNotificationMsg(strTmpFile, out fErr);
                        // True means SMTP started; moPop3_ESendMsgsDone and SMTP_Done continue
                        // from here.
                        if (fOK)
                            return true;
                        if (fErr)
                        {
                            this.moPop3Download.WriteLog(Resources.GEN_Error + Resources.POP3_VCheck +
                                            String.Format("sending notification for message interception by virus-scanning software ({0})", this.moPop3Download.mtmpFName),
                                            false, MessageStyle.Critical);
                            this.moPop3Download.moPop3Downloads.PGenErrorOccurred = true;
                            this.moPop3Download.moPop3Downloads.PPop3ErrorOccurred = true;
                        }

                        // Without a sent notice the message is not forwarded, but it is still
                        // counted as downloaded and as virus-positive.
                        fDontDownload = true;
                        this.moPop3Downloads.MMsgCountAdd(this.moPop3Download.mintCurrrentMsgSize);
                        this.moPop3Downloads.MVCheckCountAdd();
                        return false;
                    }

                    // The check failed without the infected or denied flags: logged as cleaned,
                    // and processing continues with the possibly changed temp file.
                    this.moPop3Download.WriteLog("*** " + Resources.POP3_VCheck +
                                    String.Format(Resources.POP3_Vcheck_Cleaned, this.mstrVcheckedFile),
                                    false, MessageStyle.Normal);
                    if (this.moPop3Download.moPop3Account.PVcheckAlwaysDelete)
                        this.moPop3Download.mfDontDelete = false;
                    return false;
                }
            }

            /// <summary>
            /// Removes the checker's output file; called after a clean result and from SMTP_Done.
            /// The path is cleared only after a successful delete, so a failed delete is tried
            /// again on the next call; errors are swallowed.
            /// </summary>
            public void         M_DeleteVCheckedFile()
            {
                if (string.IsNullOrEmpty(this.mstrVcheckedFile))
                    return;

                try
                {
                    File.Delete(this.mstrVcheckedFile);
                    this.mstrVcheckedFile = string.Empty;
                }
                catch (Exception)
                {

                }
            }

            /// <summary>
            /// Builds up to two messages in the cleared outgoing collection of moPop3Rbx and sends
            /// them to the internal mail server: a notice to the intended recipients when
            /// PfIntendedNotify is set, and a copy with the infected message attached to
            /// PFwdInfectedTo. Returns false with fErr false when neither target is configured;
            /// otherwise returns whether sending started, with fErr true on a send failure or
            /// exception.
            /// </summary>
            private bool VCheckSendNotificationMsg(string strInfectedTempFile, out bool fErr)
            {
                if (!this.moPmgConfig.PRules.PVirusCheck.PfIntendedNotify && this.moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo == null)
                {
                    fErr = false;
                    return false;
                }

                try
                {
                    var oTempl = new oclTemplate(this.moPmgConfig.PConfig, oclTemplate.TemplateType.VCheck);

                    string strMsgText = oTempl.PText;


                    // A template read error is only logged; the text read so far is still used.
                    this.moPop3Download.TemplateCheckError(oTempl);
                    oclVBPop3AccountRebex oPop3Msg = this.moPop3Download.moPop3Rbx;

                    var arrAttachments = oclRule.GetListOfAttachments(oPop3Msg);
                    // Attachment names joined with ', ' fill the %ListOfAttachments% placeholder
                    // and the log line.
                    string strAttachments = string.Join(oclPop3Download.DELIM_AddrList, arrAttachments.ToArray());
                    if (arrAttachments != null && arrAttachments.Count > 0)
                    {
                        this.moPop3Download.WriteLog(MsgType.Normal, Resources.POP3_VCheck +
                                string.Format("Attachments: {0}", strAttachments), false, MessageStyle.Normal);
                    }


                    // Placeholders are replaced case-insensitively, so '%pop3server%' matches as
                    // well.
                    strMsgText = oclUtilC.ReplaceCaseInsensitive(strMsgText, @"%Pop3Server%", oPop3Msg.PPop3Host);
                    strMsgText = oclUtilC.ReplaceCaseInsensitive(strMsgText, @"%Pop3UserName%", oPop3Msg.PPop3User);
                    strMsgText = oclUtilC.ReplaceCaseInsensitive(strMsgText, @"%MessageSize%", 
                                                    oclUtilC.ShowSize(this.moPop3Download.mintCurrrentMsgSize));
                    strMsgText = oclUtilC.ReplaceCaseInsensitive(strMsgText, @"%FileContainingMessage%", this.mstrVcheckedFile);
                    strMsgText = oclUtilC.ReplaceCaseInsensitive(strMsgText, @"%ListOfAttachments%", strAttachments);

                    // mfHdrDownload selects whether the header text comes from the header-only
                    // read or from the full message.
                    strMsgText = oclUtilC.ReplaceCaseInsensitive(strMsgText, @"%MessageHeaders%", 
                                                    oPop3Msg.get_PIncMsgHeaderText(this.moPop3Download.mfHdrDownload));

                    string  strSubjectPrefix = oTempl.PSubjectPrefix;
                    if (this.moPop3Download.mfCntNonRouted)
                        strSubjectPrefix += string.Format(@"[{0}] ", this.moPop3Download.mstrPrefixUnroutableEtc);

                    // An empty string means no forward address for infected messages is
                    // configured.
                    string  strToInfIfNotInfToo = (this.moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo == null) ? 
                                                                            string.Empty : this.moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo.PSmtpAddress;
                    // arrInsert2TmpMsg refers to the same list object as marrRouteTo, so the add
                    // and remove below also change the routing list of the message.
                    List<string>    arrInsert2TmpMsg = this.moPmgConfig.PRules.PVirusCheck.PfIntendedNotify ?
                                                this.moPop3Download.marrRouteTo : null;

                    // NotifyAndMsg adds the forward address to the notice list as well; PlainMsg
                    // and every other value remove it, so that address receives only the copy with
                    // the message attached.
                    if (!string.IsNullOrEmpty(strToInfIfNotInfToo))
                    {
                        switch (this.moPmgConfig.PRules.PVirusCheck.PFwdInfectedWhat)
                        {
                            case oclRule.WhatToSend.NotifyAndMsg:
                                GenUtilC.oclUtilC.AddToListIfNotInIt(arrInsert2TmpMsg, strToInfIfNotInfToo);
                                break;
                            case oclRule.WhatToSend.PlainMsg:
                                GenUtilC.oclUtilC.RemoveValueFromList(arrInsert2TmpMsg, strToInfIfNotInfToo);
                                break;
                            default:
                                GenUtilC.oclUtilC.RemoveValueFromList(arrInsert2TmpMsg, strToInfIfNotInfToo);
                                break;
                        }
                    }


                    // Clears any queued outgoing messages so only the notices built below are
                    // sent.
                    oPop3Msg.M_MsgClear();
                    if (arrInsert2TmpMsg != null && arrInsert2TmpMsg.Count > 0)
                    {
                        // Recipients are joined with plain commas for the SMTP envelope; the empty
                        // first argument means the notice carries no attachment.
                        if (this.VCheckPrepNotificationMsg(string.Empty, string.Join(@",", arrInsert2TmpMsg.ToArray()),
                            strSubjectPrefix, strMsgText))
                        {
                            this.moPop3Download.WriteLog(Resources.POP3_VCheck +
                                                         string.Format(Resources.POP3_Vcheck_NotifyRecips,
                                                                       string.Join(oclPop3Download.DELIM_AddrList,
                                                                                   arrInsert2TmpMsg.ToArray())),
                                                         false, MessageStyle.Normal
                                );
                        }
                    }

                    if (!string.IsNullOrEmpty(strToInfIfNotInfToo))
                    {
                        // The forward address gets the copy with the original message attached,
                        // since strInfectedTempFile is passed.
                        if (this.VCheckPrepNotificationMsg(strInfectedTempFile, strToInfIfNotInfToo, strSubjectPrefix, strMsgText))
                        {
                            this.moPop3Download.WriteLog(Resources.POP3_VCheck +
                                                         string.Format(Resources.POP3_Vcheck_NotifyOther, strToInfIfNotInfToo),
                                                         false, MessageStyle.Normal);
                        }
                    }


                    var oDoIt = this.moPop3Download;
                    // Replaces the routing text used for the X-Pmg-Routed-To header and the
                    // inbound log with the virus-check targets.
                    this.moPop3Download.mstrNewToHdrForLog =
                        oDoIt.ArrFusionToStr("Virus-check", null, !string.IsNullOrEmpty(strToInfIfNotInfToo) ? new List<string> { strToInfIfNotInfToo } : null,
                                                        arrInsert2TmpMsg, DELIM_AddrList);


                    var oRbx = this.moPmgConfig.PInternalMailServer;

                    string      strErrMsg = string.Empty;
                    // 60 is passed as the send timeout argument; the result tells whether sending
                    // started, and mfSmtpTakesCare records that SMTP now owns the next step.
                    bool        fOK = oPop3Msg.M_SendMsgColl(oRbx.P_strSendIncomingTo, oRbx.P_intSendIncomingToPort,
                                                        oRbx.P_enumUseSSL, oRbx.P_strSmtpLogin, oRbx.P_strSmtpPwd,
                                                        oRbx.P_enumSmtpAuth, 60,
                                                        ref strErrMsg);
                    this.moPop3Download.mfSmtpTakesCare = fOK;
                    if (!fOK)
                    {
                        this.moPop3Download.WriteLog(Resources.GEN_Error +
                                               string.Format("Sending notification for virus check ({0}). Server response: {1}",
                                                   "smtp", strErrMsg), false, MessageStyle.Critical);
                        fErr = true;
                    }
                    else
                        fErr = false;
                    return fOK;
                }
                catch (Exception ex)
                {
                    this.moPop3Download.WriteLog(Resources.GEN_Error +
                                           string.Format(@"sending notification for virus check ({0})). Server response: {1}",
                                                             "ex", oclUtilC.RemoveAllCrLf(ex.Message)), false, MessageStyle.Critical);
                    fErr = true;
                    return false;
                }
            }

            /// <summary>
            /// Adds one notice to the outgoing collection with the empty envelope sender
            /// '&lt;&gt;', a Received header, the logging From address, the virus header and the
            /// original address headers. The 'InfectedAttached' template section is kept only when
            /// the original message is attached. On exception it logs, sets the general error flag
            /// and returns false.
            /// </summary>
            private bool VCheckPrepNotificationMsg(string strInfectedTmpFile, string strSendTo, string strSubjectPrefix, string strMsgText)
            {
                int             iMsg = -1;

                try
                {
                    var oRbx = this.moPop3Download.moPop3Rbx;
                    iMsg = oRbx.M_MsgAdd("<>", strSendTo);

                    oRbx.M_MsgAddHeader(iMsg, @"Received",
                                                    this.moPop3Download.ConstructReceivedHeader(), true);
                    oRbx.M_MsgSetFrom(iMsg, this.moPmgConfig.POptions.PLogging.PLogMsgFromAddr);
                    this.AddVcheckHeader(iMsg);

                    oRbx.M_MsgTransferAddrHdrs(iMsg, false);

                    oRbx.M_MsgSetSubject(iMsg, strSubjectPrefix + this.moPop3Download.mstrCleanSubject);
                    if (string.IsNullOrEmpty(strInfectedTmpFile))
                    {
                        strMsgText =oclTemplate.SectionInText(strMsgText, "InfectedAttached", false);
                        oRbx.M_MsgSetBody(iMsg, strMsgText);
                    }
                    else
                    {
                        strMsgText = oclTemplate.SectionInText(strMsgText, "InfectedAttached", true);
                        oRbx.M_MsgSetBody(iMsg, strMsgText);

                        oRbx.M_MsgAddOrigMsgAsAttachment(iMsg);
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    this.moPop3Download.WriteLog(Resources.GEN_Error +
                              string.Format("Preparing notification for Virus check ({0}): {1}", iMsg, oclUtilC.RemoveAllCrLf(ex.Message)),
                              false, MessageStyle.Critical);
                    this.moPop3Downloads.PGenErrorOccurred = true;
                    return false;
                }
            }


            /// <summary>
            /// Adds X-Pmg-Virus-Check to an outgoing message only when a check result or skip
            /// reason was recorded for the current message.
            /// </summary>
            public void         AddVcheckHeader(int iMsg)
            {
                if (!string.IsNullOrEmpty(this.mstrVCheckHeader))
                    this.moPop3Download.moPop3Rbx.M_MsgAddHeader(iMsg, oclPop3Download.CVCheckEC.MSGHEADER_PMG_VCHECK, this.mstrVCheckHeader);
            }
        }
            
        /// <summary>
        /// Spam check for one message, created in GTNext_PerMsgParms. It runs the external checker
        /// synchronously through sa.cmd on the temp file, waits up to the connection timeout, reads
        /// the X-Spam-Status result from the output file, and can change the worker's routing
        /// fields for spam. It also recognises SMTP replies meaning the internal server rejected a
        /// message as spam.
        /// </summary>
        private class CSpamCheckEC
        {
            /// <summary>
            /// {0} takes the task number, so every worker has its own output and log file.
            /// </summary>
            private const string    SPAMASS_CheckedFile = @"PmgSaChk{0}.tmp";
            public const string     HEADER_SpamStatus = @"X-Spam-Status";
            public const string     PMGHEADER_SpamAssassin = @"X-Pmg-SpamAssassin";
            
            private oclPop3Download     moPop3Download;
            private oclPop3Downloads    moPop3Downloads;

            private oclRules.CSpamAssassin      moSpamAssConfig;
            private oclOptions                  moOptions;

            public CSpamCheckEC(oclPop3Download oPop3Download, string strTempFolder)
            {
                this.moPop3Download     = oPop3Download;
                this.moPop3Downloads    = oPop3Download.moPop3Downloads;
                
                this.moSpamAssConfig    = this.moPop3Download.moPmgConfig.PRules.PSpamAssassin;
                this.moOptions          = this.moPop3Download.moPmgConfig.POptions;
                
                this.PRejectedAsSpamByExchange  = false;
                this.PIsSpam                    = false;
                this.PCurrentlyWorking          = false;

                // The task number is already assigned by Pop3AccountNext here, which keeps the
                // file names per worker.
                int intTaskNumber = oPop3Download.moPop3DownloadParms.PTaskNumber;

                try
                {
                    // Short path names are used because the paths go onto a command line; if the
                    // folder cannot be resolved, PMayUse switches the check off for this message.
                    this.PSpamAssChecked        = Path.Combine(GenUtilC.oclUtilC.ShortPathName(strTempFolder), string.Format(CSpamCheckEC.SPAMASS_CheckedFile, intTaskNumber));
                    this.PSpamAssLog            = Path.Combine(GenUtilC.oclUtilC.ShortPathName(strTempFolder), string.Format("PmgSpamA{0}.log", intTaskNumber));
                    this.PMayUse                = true;
                }
                catch (Exception ex)
                {
                    oPop3Download.WriteLog(Resources.GEN_Error +
                                           string.Format("- Could not get short path name for temp folder: {0}. Doesn't exist? Error message: {1}",
                                            strTempFolder, oclUtilC.RemoveAllCrLf(ex.Message)), false, MessageStyle.Critical);
                    this.moPop3Downloads.PGenErrorOccurred = true;
                    this.moPop3Downloads.PPop3ErrorOccurred = true;
                    this.PMayUse = false;
                }
            }

            public bool     PMayUse { get; private set; }
            public bool     PCurrentlyWorking { get; private set; }
            private string  PSpamAssChecked { get; set; }
            private string  PSpamAssLog { get; set; }
            public bool     PIsSpam { get; private set; }
            public bool     PRejectedAsSpamByExchange { get; private set; }
            public bool     PSpamMsgOverSize { get; private set; }
            public bool     POutputFound { get; set; }

            /// <summary>
            /// Decides whether a failed SMTP reply means 'rejected as spam'. Two configured reply
            /// codes each have their own text; both codes at 0 disables the test. The parsed reply
            /// code must equal a configured code and the matching text must occur anywhere in the
            /// reply, ignoring case. Example: code 550 with text 'spam' and reply '550 5.7.1
            /// rejected as spam' gives true. The result is also kept in PRejectedAsSpamByExchange
            /// for SMTP_Done.
            /// </summary>
            public bool     SMTP_RejectedAsSpam(string strSmtpErrMsg)
            {
                if (this.moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpErr == 0 && 
                        this.moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpErr2 == 0)
                    return false;

                bool    fIntr;
                int     intErrNumber = GenUtilC.oclInetMail.GetReplyCode(strSmtpErrMsg, out fIntr);

                // no number detected
                if (intErrNumber == 0)
                    return false;
                

                if (intErrNumber == this.moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpErr)
                {
                    this.PRejectedAsSpamByExchange =
                        strSmtpErrMsg.IndexOf(this.moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpResponse,
                                                StringComparison.InvariantCultureIgnoreCase) >= 0;
                    if (PRejectedAsSpamByExchange)
                        return true;
                }

                if (intErrNumber == this.moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpErr2)
                {
                    this.PRejectedAsSpamByExchange =
                        strSmtpErrMsg.IndexOf(this.moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpResponse2,
                                                StringComparison.InvariantCultureIgnoreCase) >= 0;
                    if (PRejectedAsSpamByExchange)
                        return true;
                }

                return false;
            }


            /// <summary>
            /// Combines the rule's size and account decision with PMayUse; PSpamMsgOverSize keeps
            /// whether the size limit was the reason, for the log line and the X-Pmg-SpamAssassin
            /// header.
            /// </summary>
            public  bool    SpamCheckThisMessage(int intMsgSize, oclPop3Account oPop3Account)
            {
                bool            fSizeLimitApplied;
                bool fOK = this.moSpamAssConfig.M_SpamCheckThisMessage(intMsgSize, oPop3Account, out fSizeLimitApplied);

                
                this.PSpamMsgOverSize = fSizeLimitApplied;
                
                return (fOK && PMayUse);
            }

            /// <summary>
            /// Runs one check synchronously: removes old output and log files, launches sa.cmd from
            /// the application folder, and passes the outcome to SpamAssassinCompleted. Returns
            /// false when the old files cannot be removed; otherwise the result mostly reflects
            /// whether SpamAssassinCompleted ran without exception, so callers use POutputFound to
            /// learn whether a checked file exists.
            /// </summary>
            public bool     SpamAssassinSync()
            {
                bool            fOKSoFar = true;
                string          strErrMsg;

                if (!M_CleanupTempFile(out strErrMsg))
                {
                    this.moPop3Download.WriteLog(Resources.GEN_Error + Resources.POP3_SpamAssassin + strErrMsg, false, MessageStyle.Critical);
                    fOKSoFar = false;
                }
                if (!M_CleanupLog(out strErrMsg))
                {
                    this.moPop3Download.WriteLog(Resources.GEN_Error + Resources.POP3_SpamAssassin + strErrMsg, false, MessageStyle.Critical);
                    fOKSoFar = false;
                }

                if (!fOKSoFar)
                {
                    // Reports the failure through the same completion path, which logs it and
                    // leaves POutputFound false.
                    SpamAssassinCompleted(false, 0, false, @"Cannot use SpmaAssassin.");
                    return false;
                }

                string      strSaLauncherBat = Path.Combine(oclUtilC.AppPath(), @"sa.cmd");
                bool        fLaunched = true;
                if (File.Exists(strSaLauncherBat))
                {
                    // Arguments: quoted short path of the downloaded message, quoted output path,
                    // quoted log path, then the account's extra parameters unquoted.
                    string      strSaArguments = string.Format(@"""{0}"" ""{1}"" ""{2}"" {3}",
                                                        oclUtilC.ShortPathName(this.moPop3Download.mtmpFName),
                                                        this.PSpamAssChecked,
                                                        this.PSpamAssLog,
                                                        this.moPop3Download.moPop3Account.PSpamAssassinParms);
                    // Restarts the countdown kept by moPop3Downloads before the blocking run, as
                    // the progress handlers do when data arrives.
                    this.moPop3Downloads.MInitCountdown();
                    int             intExitCode;
                    bool            fTimeout;
                    if (RunSaProcess(strSaLauncherBat, strSaArguments,
                                     this.moPop3Downloads.PConnectionTimeout, out intExitCode, out fTimeout, out strErrMsg))
                    {
                        SpamAssassinCompleted(true, intExitCode, fTimeout, strErrMsg);
                    }
                    else
                    {
                        fLaunched = SpamAssassinCompleted(false, 0, false, string.Format("Cannot intialize task: {0}", strErrMsg));
                    }
                }
                else
                {
                    fLaunched = SpamAssassinCompleted(false, 0, false,
                                                      string.Format(Resources.POP3_SpamAssassin_CmdFileNotFound,
                                                                    @"sa.cmd"));
                }
                return fLaunched;
            }

            /// <summary>
            /// Starts the launcher without a window and waits up to intTimeout_secs seconds plus 1
            /// ms (60 gives 60001 ms). On timeout it ends the whole process tree with taskkill,
            /// then kills the launcher directly, and returns false with fTimeout true. A failed
            /// start returns false with exit code -1.
            /// </summary>
            private bool RunSaProcess(string strProg, string strArguments,
                                                    int intTimeout_secs,
                                                    out int intExitCode, out bool fTimeout, out string strErrMsg)
            {
                Process     p = new Process();
                try
                {
                    p.StartInfo.WorkingDirectory    = Path.GetDirectoryName(strProg);
                    p.StartInfo.CreateNoWindow      = true;
                    p.StartInfo.UseShellExecute     = false;
                    p.StartInfo.RedirectStandardInput = false;
                    p.StartInfo.RedirectStandardOutput = false;

                    p.StartInfo.FileName = strProg;
                    p.StartInfo.Arguments = strArguments;
                    p.Start();

                    strErrMsg = string.Empty;
                }
                catch (Exception ex)
                {
                    strErrMsg = @"SpamAssassin process did not start: " + oclUtilC.RemoveAllCrLf(ex.Message);
                    intExitCode = -1;
                    fTimeout = false;
                    return false;
                }

                try
                {
                    // The extra millisecond means a timeout of 0 seconds still waits 1 ms.
                    p.WaitForExit(intTimeout_secs * 1000 + 1);
                    if (p.HasExited)
                    {
                        intExitCode = p.ExitCode;
                        fTimeout = false;
                        return true;
                    }


                    // Prepare sub process to kill
                    string  strTaskKill = string.Empty;
                    try
                    {
                        // Tree kill through the command interpreter named by ComSpec: /T also ends
                        // the processes started by the launcher, /F forces termination.
                        var     prKill = new Process();
                        prKill.StartInfo.FileName = Environment.GetEnvironmentVariable("ComSpec");
                        prKill.StartInfo.Arguments = string.Format(@"/c taskkill /pid {0} /T /F", p.Id);
                        prKill.StartInfo.CreateNoWindow = true;
                        prKill.StartInfo.UseShellExecute = false;
                        prKill.Start();
                        prKill.WaitForExit();
                    }
                    catch (Exception ex)
                    {
                        strTaskKill = string.Format(@" Kill process tree failed: {0}.", GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message));
                    }

                    // The launcher is killed directly in addition to the tree kill.
                    p.Kill();

                    intExitCode = -1;
                    fTimeout = true;
                    strErrMsg = string.Format(@"SpamAssassin process timed out.{0}", strTaskKill);
                    return false;
                }
                catch (Exception ex)
                {
                    strErrMsg = string.Format(@"SpamAssassin process execution exception: {0}", 
                                                    GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message));
                    if (!p.HasExited)
                        p.Kill();

                    intExitCode = -1;
                    fTimeout = false;
                    return false;
                }
            }

            /// <summary>
            /// Evaluates a finished or failed run. POutputFound ends true only when the run
            /// succeeded, the output file exists, the exit code is below 32 and the output is not
            /// empty or nearly empty. Then the original temp file is deleted, mtmpFName switches to
            /// the output file so later steps forward the checked version, and spam routing may
            /// replace marrRouteTo. Returns false only on an exception.
            /// </summary>
            private bool    SpamAssassinCompleted(bool fSuccess, int intRes, bool fTimeout, string strErrMsg)
            {
                try
                {
                    this.moPop3Downloads.MInitCountdown();
                    this.PCurrentlyWorking = false;

                    // make sure that spam-checked file exists:
                    if (fSuccess)
                        this.POutputFound = File.Exists(this.PSpamAssChecked);
                    else
                    {
                        this.POutputFound = false;

                        if (fTimeout)
                            strErrMsg = "timeout.";

                        this.moPop3Download.WriteLog(Resources.GEN_Error + Resources.POP3_SpamAssassin +
                                            string.Format(@" task error: {0}", strErrMsg), false, MessageStyle.Critical);
                        this.moPop3Downloads.PGenErrorOccurred = true;
                        this.moPop3Downloads.PPop3ErrorOccurred = true;
                    }


                    if (this.POutputFound)
                    {
                        if (this.moOptions.PfDebug)
                        {
                            this.moPop3Download.WriteLog(Resources.GEN_Debug + Resources.POP3_SpamAssassin +
                                                    string.Format(@" Result: {0}.", intRes), false, MessageStyle.Gray);
                        }

                        // Exit codes of 32 and above are treated as an installation error; lower
                        // codes are accepted as normal results.
                        if (intRes >= 32)
                        {
                            this.moPop3Download.WriteLog(Resources.GEN_Error + Resources.POP3_SpamAssassin +
                                                string.Format(@" Got unexpected SpamAssassin exit code ({0}). Please check installation.",
                                                                intRes), false, MessageStyle.Critical);
                            this.moPop3Downloads.PGenErrorOccurred = true;
                            this.moPop3Downloads.PPop3ErrorOccurred = true;
                            this.POutputFound = false;
                        }

                        if (this.POutputFound)
                        {
                            // Compares the output size with the original temp file before
                            // mtmpFName is switched below.
                            this.POutputFound = M_OutputFilesizeOK(new FileInfo(this.moPop3Download.mtmpFName).Length, out strErrMsg);
                            if (!string.IsNullOrEmpty(strErrMsg))
                            {
                                this.moPop3Download.WriteLog(Resources.GEN_Error + Resources.POP3_SpamAssassin + strErrMsg,
                                                        false, MessageStyle.Critical);
                            }
                        }
                    }
                    else if (fSuccess)
                    {
                        this.moPop3Download.WriteLog(Resources.GEN_Error + Resources.POP3_SpamAssassin +
                                                string.Format(@"Output file ({0}) not found. Please check installation.", this.PSpamAssChecked),
                                                false, MessageStyle.Critical);
                        this.moPop3Downloads.PGenErrorOccurred = true;
                        this.moPop3Downloads.PPop3ErrorOccurred = true;
                    }

                    if (this.POutputFound)
                    {
                        try
                        {
                            if (File.Exists(this.moPop3Download.mtmpFName))
                                File.Delete(this.moPop3Download.mtmpFName);
                        }
                        catch (Exception ex)
                        {
                            if (this.moPop3Download.moPmgConfig.POptions.PfDebug)
                            {
                                this.moPop3Download.WriteLog(Resources.GEN_Debug + Resources.GEN_Error + Resources.POP3_SpamAssassin +
                                            string.Format(@"Error deleting file containing downloaded message: {0}",
                                                                GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)), false, MessageStyle.Critical);
                            }
                        }

                        // From here on the worker reads and forwards the checked file instead of
                        // the original download.
                        this.moPop3Download.mtmpFName = this.PSpamAssChecked;
                        float fLevel = SpamAssassinGetSpamLevel();
                        if (this.PIsSpam)
                        {
                            bool    fHiSpamSpecial;
                            if (this.moSpamAssConfig.PHiSpamFwdSpecial)
                            {
                                // High-level handling applies only when the score is strictly
                                // above PHiSpamLevel: with level 10, a score of 12.3 is high and
                                // 10.0 is not. A score that could not be read is -9999 and never
                                // counts as high.
                                fHiSpamSpecial = fLevel > Convert.ToSingle(this.moSpamAssConfig.PHiSpamLevel);
                                if (fHiSpamSpecial)
                                {
                                    this.moPop3Download.WriteLog(Resources.POP3_SpamAssassin +
                                        string.Format(Resources.POP3_SpamAssassin_HiLevelSpam, fLevel, 
                                                      this.moSpamAssConfig.PHiSpamLevel), false, MessageStyle.Normal);
                                }
                                else if (this.moOptions.PfDebug)
                                {
                                    this.moPop3Download.WriteLog(Resources.GEN_Debug + Resources.POP3_SpamAssassin +
                                        string.Format(Resources.POP3_SpamAssassin_LowLevelSpam, fLevel,
                                                      this.moSpamAssConfig.PHiSpamLevel), false, MessageStyle.Gray);
                                }
                            }
                            else
                                fHiSpamSpecial = false;

                            if (fHiSpamSpecial)
                            {
                                // Never removes all recipients, so the message is only logged and
                                // counted as spam; To sends it only to the configured address and
                                // sets the routing tag. Any other value keeps the normal routing.
                                switch (this.moSpamAssConfig.PHiSpamFwd)
                                {
                                    case oclRules.CSpamAssassin.SPAMASS_Fwd.Never:
                                        this.moPop3Download.marrRouteTo = null;
                                        this.moPop3Download.mstrRStratTo = string.Empty;
                                        this.moPop3Download.mstrNewToHdrForLog = string.Empty;
                                        break;
                                    case oclRules.CSpamAssassin.SPAMASS_Fwd.To:
                                        this.moPop3Download.marrRouteTo = new List<string> { this.moSpamAssConfig.PHiSpamFwdToRecip.PSmtpAddress };
                                        this.moPop3Download.mstrRStratTo = "HiLevelSpam";
                                        this.moPop3Download.mstrNewToHdrForLog = this.moSpamAssConfig.PHiSpamFwdToRecip.PSmtpAddress;
                                        break;
                                }
                            }
                            else
                            {
                                switch (this.moSpamAssConfig.PSpamFwd)
                                {
                                    case oclRules.CSpamAssassin.SPAMASS_Fwd.Never:
                                        this.moPop3Download.marrRouteTo = null;
                                        this.moPop3Download.mstrRStratTo = string.Empty;
                                        this.moPop3Download.mstrNewToHdrForLog = string.Empty;
                                        break;
                                    case oclRules.CSpamAssassin.SPAMASS_Fwd.To:
                                        this.moPop3Download.marrRouteTo = new List<string> { this.moSpamAssConfig.PSpamFwdToRecip.PSmtpAddress };
                                        this.moPop3Download.mstrRStratTo = "Spam";
                                        this.moPop3Download.mstrNewToHdrForLog = this.moSpamAssConfig.PSpamFwdToRecip.PSmtpAddress;
                                        break;
                                }
                            }
                        }
                    }

                    return true;
                }
                catch (Exception ex)
                {
                    this.moPop3Download.WriteLog(Resources.GEN_Error + Resources.POP3_SpamAssassin +
                                        GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message), false, MessageStyle.Critical);
                    this.POutputFound = false;
                    return false;
                }
            }

            /// <summary>
            /// Logs the X-Spam-Status value on one line. Up to five passes collapse double spaces,
            /// each pass halving a run, so runs of up to 32 spaces shrink to one; tabs then become
            /// spaces. Spam results get a '***' prefix.
            /// </summary>
            public void     SpamAssassinBis(string strSpamStatus)
            {
                for (int i = 0; i < 5; i++)
                {
                    if (strSpamStatus.IndexOf(@"  ") < 0)
                        break;
                    strSpamStatus = strSpamStatus.Replace(@"  ", @" ");
                }
                strSpamStatus = strSpamStatus.Replace("\t", " ");
                this.moPop3Download.WriteLog((this.PIsSpam ? "*** " : string.Empty) + Resources.POP3_SpamAssassin +
                                string.Format(Resources.POP3_SpamAssassin_Status, strSpamStatus),
                                false, MessageStyle.Normal
                    );
            }

            private bool M_CleanupLog(out string strErrMsg)
            {
                return CleanUpFile(@"previous log", this.PSpamAssLog, out strErrMsg);
            }

            /// <summary>
            /// Public so the worker can also remove the output file after an error in GotoNextItem
            /// and when leaving an account.
            /// </summary>
            public bool M_CleanupTempFile(out string strErrMsg)
            {
                return CleanUpFile(@"temp", this.PSpamAssChecked, out strErrMsg);
            }


            /// <summary>
            /// Deletes the file and checks that it is gone; failure returns an error text and sets
            /// the POP3 and general error flags. Nothing is done while PSpamAssChecked is empty.
            /// </summary>
            private bool CleanUpFile(string strWhat, string strFile, out string strErrMsg)
            {
                strErrMsg = string.Empty;
                try
                {
                    if (!string.IsNullOrEmpty(this.PSpamAssChecked))
                    {
                        if (File.Exists(strFile))
                        {
                            File.Delete(strFile);
                        }
                        if (File.Exists(strFile))
                        {
                            throw (new Exception(@"Delete failed. File still exists."));
                        }
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    strErrMsg = string.Format(@"Cannot clean {0} file ({1}): {2}", strWhat, strFile,
                                              GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message));
                    this.moPop3Downloads.PPop3ErrorOccurred = true;
                    this.moPop3Downloads.PGenErrorOccurred = true;
                    return false;
                }
            }

            /// <summary>
            /// Scans the header block of the checked file for X-Spam-Status, stopping at the first
            /// empty line, the end of the file or after 1000 lines. From 'Yes, score=5.1
            /// required=5.0 tests=...' it sets PIsSpam from the word before the first comma and
            /// parses the number after the first '=' up to the next space, giving 5.1. Returns
            /// -9999 when there is no header, no number, or an error.
            /// </summary>
            private float SpamAssassinGetSpamLevel()
            {
                try
                {
                    string  strSpamStatus = string.Empty;
                    bool    fFoundSpamStatus = false;
                    using (FileStream fsT = new FileStream(this.PSpamAssChecked, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        using (StreamReader srT = new StreamReader(fsT, Encoding.Default))
                        {
                            string  strInputLine;
                            bool    fExitLoop;

                            int     intMaxLine = 0;
                            do
                            {
                                strInputLine = srT.ReadLine();
                                intMaxLine++;
                                fExitLoop = (fFoundSpamStatus || srT.EndOfStream || 
                                             string.IsNullOrEmpty(strInputLine) || intMaxLine > 1000);
                                if (fExitLoop)
                                {
                                    // continue jumps to the while test, which ends the loop
                                    // because fExitLoop is true; the using blocks still dispose
                                    // the reader and the stream.
                                    fsT.Close();
                                    continue;
                                }

                                if (strInputLine.StartsWith(CSpamCheckEC.HEADER_SpamStatus, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    // Skips the header name plus ': '; a line with nothing after
                                    // that leaves the status empty, which yields -9999.
                                    if (strInputLine.Length > CSpamCheckEC.HEADER_SpamStatus.Length + 2)
                                    {
                                        strSpamStatus = strInputLine.Substring(CSpamCheckEC.HEADER_SpamStatus.Length + 2);
                                    }
                                    fFoundSpamStatus = true;
                                }
                            }
                            while (!fExitLoop);
                        }
                    }

                    if (fFoundSpamStatus && !string.IsNullOrEmpty(strSpamStatus))
                    {
                        // X-Spam-Status: Yes, score=5.1 required=5.0 tests=BAYES_40,BIZ_TLD,
                        //  HTML_90_100,HTML_MESSAGE,RATWARE_NAME_ID 
                        string strSpam = GenUtilC.oclUtilC.Token(ref strSpamStatus, @",").Trim();
                        // Only a case-insensitive 'yes' marks spam; any other word, e.g. 'No',
                        // leaves PIsSpam false.
                        this.PIsSpam = string.Equals(strSpam, @"yes", StringComparison.InvariantCultureIgnoreCase);

                        GenUtilC.oclUtilC.Token(ref strSpamStatus, @"=");
                        float   iLevel;
                        // AllowDecimalPoint with invariant culture accepts digits and '.', and no
                        // sign, so a score such as '-1.5' does not parse and -9999 is returned.
                        bool fOk = float.TryParse(GenUtilC.oclUtilC.Token(ref strSpamStatus, @" "),
                                                    NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture,
                                                    out iLevel);
                        if (fOk)
                            return iLevel;
                        else
                            return -9999;

                    }
                    else
                        return -9999;
                }
                catch (Exception)
                {
                    return -9999;
                }
            }
            
            /// <summary>
            /// Compares the output with the input size, allowing the output to be up to 200 bytes
            /// smaller. An empty output fails; output under 100 bytes from input over 300 bytes
            /// fails as nearly empty; any other shortfall is logged as incomplete but accepted.
            /// Example with 5000 bytes of input: 4900 passes silently, 4000 is logged yet used, 50
            /// fails.
            /// </summary>
            private bool M_OutputFilesizeOK(long intInputFileSize, out string strErrMsg)
            {
                strErrMsg = string.Empty;
                long intOutputFileSize = new FileInfo(this.PSpamAssChecked).Length;
                if (intOutputFileSize <= 0)
                {
                    strErrMsg = string.Format(@"Output file is empty. Please check installation. See SpamAssassin debug output ({0})",
                                                this.PSpamAssLog);
                    this.moPop3Downloads.PGenErrorOccurred = true;
                    return false;
                }
                else if (intOutputFileSize < intInputFileSize - 200)
                {
                    if (intOutputFileSize < 100 && intInputFileSize > 300)
                    {
                        strErrMsg = string.Format(@"Does not seem to be working. Environment points to Perl? Output file practically empty ({0} bytes); should be at least {1} bytes.",
                                        intOutputFileSize, intInputFileSize);
                        this.moPop3Downloads.PGenErrorOccurred = true;
                        return false;
                    }
                    else
                    {
                        strErrMsg = string.Format(@"Output file seems incomplete. File size: {0} bytes; should be at least {1} bytes.",
                                    intOutputFileSize, intInputFileSize);
                        this.moPop3Downloads.PGenErrorOccurred = true;
                        return true;
                    }
                }
                else
                    return true;
            }
        }

        /// <summary>
        /// Separator for address lists in log lines and headers; SMTP envelope recipient lists are
        /// joined with ',' instead.
        /// </summary>
        private const string                        DELIM_AddrList = ", ";

        private const bool                          mfUseUIDL = true;

        /// <summary>
        /// Set by FinishTask to tell the owner that this worker has ended; PTaskFinished polls it.
        /// </summary>
        private ManualResetEvent                    mDoneEvent           = null;
        private oclPmgConfig                        moPmgConfig;
        private oclPop3Downloads                    moPop3Downloads;
        private CPop3DownloadParms                  moPop3DownloadParms;
        /// <summary>
        /// Connection object for the current account; it holds the POP3 session, the incoming
        /// message and the outgoing message collection used for SMTP. Created in Pop3Connect and
        /// dropped in FinishTask.
        /// </summary>
        private oclVBPop3AccountRebex               moPop3Rbx;
        private CVCheckEC                           moVCheckEC;
        private CSpamCheckEC                        moSpamCheckEC;

        private oclPop3AccountTemp                       moPop3AccountTemp;

        /// <summary>
        /// IDs seen in this connection with first-seen date, size and too-big flag, written to the
        /// account's stored list by MsgIDsCollectionUpdate; DATE_DeleteImm as first-seen date marks
        /// an ID whose message is to be deleted.
        /// </summary>
        private Dictionary<string, oclIncMsgID>          mMsgIDsNewSection;
        private CNotDownloadMsgLog                       mNotDownloadedMsgLog;

        /// <summary>
        /// Set when the message just handled is the last one listed on the server.
        /// </summary>
        private bool                                 mfDeleteOldMsgIDs;
        /// <summary>
        /// Set when a delete failed or the session was found disconnected during SMTP. GotoNextItem
        /// then stops taking further messages and reconnects if some remain, and SMTP_Done keeps
        /// the current message on the server flagged for deletion next time.
        /// </summary>
        private bool                                 mfEmergencyCommit;

        private bool                            mfConnectedToPop3;
        /// <summary>
        /// When true the next Pop3AccountNext reuses moPop3Account instead of asking for a new
        /// account; computed in GotoNextItem.
        /// </summary>
        private bool                            ovReconnectToTheSamePop3Account;
        /// <summary>
        /// Set after a lost connection or protocol violation during a download. The worker
        /// disconnects and reconnects to the same account, and the connect handler keeps
        /// mintMsgEnCours so processing continues after the failed message.
        /// </summary>
        private bool                            ovRefreshPop3ConnectionThenProcessNextMessage;
        private int                             mintMsgTooBigCnt;
        /// <summary>
        /// True on the first connection to an account and false on reconnects, so too-big and
        /// already-downloaded notices are not repeated after a reconnect.
        /// </summary>
        private bool                    mfNotifyAlreadyDownloaded;
        /// <summary>
        /// True after a refresh reconnect; prevents the disconnect from replacing the stored ID
        /// list, because that session did not go through all messages.
        /// </summary>
        private bool                    mfNeverDeleteOldMsgIDs;

        /// <summary>
        /// Set by M_Stop; checked at the start of each step so the worker ends at its next check.
        /// </summary>
        private bool                                mfFinishTaskNow;

        private bool                                mfAtLeastOneMsgDeleted;

        private string                              mstrCurrentMsgUID;
        private bool                                mfAlreadyDownloaded;
        /// <summary>
        /// First-seen date of the current message from the stored ID list; null when the ID was not
        /// found.
        /// </summary>
        private DateTime?                            mdatCurrentMsgFirstSeen;
        /// <summary>
        /// Days until the current message is due for age-based deletion: -1 when the account does
        /// not delete by age, 0 when already due.
        /// </summary>
        private int                             mintWillBeDeletedInDays;
        /// <summary>
        /// Cleared when the current message must not be recorded as downloaded, e.g. after an
        /// analysis or send error or when it is already flagged for deletion.
        /// </summary>
        private bool                            mfWriteToNewSection;

        /// <summary>
        /// Envelope recipients on the internal server for the current message; null or empty means
        /// it is not forwarded.
        /// </summary>
        private List<string>                    marrRouteTo;
        private List<string>                    marrUnknownInDomain;
        private List<string>                    marrLeftCompany;
        private string                          mstrRStratTo;

        private bool                            mfHdrDownload;
        private string                          mstrCleanSubject;
        /// <summary>
        /// 1-based number of the message being processed; 0 before the first message of a fresh
        /// connection.
        /// </summary>
        private int                             mintMsgEnCours;
        private int                             mintCurrrentMsgSize;
        private string                          mstrSave2File;
        private string                          mstrPrefixUnroutableEtc;
        private string                          mstrNewToHdrForLog;
        /// <summary>
        /// File holding the current message; starts as the session temp file and may be switched to
        /// the virus or spam checker's output.
        /// </summary>
        private string                          mtmpFName;
        private string                          mtmpFNameOrigLabel;
        private bool                            mfTried2GetSendersIP;
        private string                          mstrCurrentOrigIP;
        private bool                            mfCntNonRouted;
        /// <summary>
        /// True keeps the current message on the POP3 server after processing; set by routing,
        /// errors and too-big handling, and cleared when age-based deletion is due.
        /// </summary>
        private bool                            mfDontDelete;
        private bool                            mfDejaVu;
        private bool                            mfDejaVuTooBig;
        private bool                            mfMsgSavedToFolder;

        private bool                            mfContentCheckHit;
        private string                          mstrActiveRule;
        private bool                            mfMsgAccepted;

        private string                          mstrFrom4Log;
        private string                          mstrTo4Log;
        private string                          mstrCc4Log;

        /// <summary>
        /// True while an SMTP send has started and moPop3_ESendMsgsDone is expected to continue the
        /// flow; SMTP_Done reads and clears it.
        /// </summary>
        private bool                            mfSmtpTakesCare;
        private bool                            mfNoDisconnectMessage;

        /// <summary>
        /// UIDs whose download hit a server protocol violation; on the reconnect AnalyzeMsgHeader
        /// leaves them on the server for the next session.
        /// </summary>
        private List<string>                    mvtBadMsgIDs;


        private oclPop3Account                          moPop3Account;

        private bool                                    mfDisconnectionInProgress;

        /// <summary>
        /// Highest byte count reported by POP3 progress for the current message, used in status and
        /// error texts.
        /// </summary>
        private int                                     mintAlreadyDownloaded;
        private const int                               PROGRESS_UpdateRate_seconds = 2;

        /// <summary>
        /// UI culture of the thread that created the worker; every callback copies it onto its own
        /// thread so resource texts appear in the same language.
        /// </summary>
        private CultureInfo                             mcurrCult = Thread.CurrentThread.CurrentUICulture;
        private DateTime                                mtimeLastProgress = DateTime.Now;

		public oclPop3Download(oclPmgConfig oPmgConfig, oclPop3Downloads oPop3Downloads, ManualResetEvent doneEvent)
		{
			this.moPmgConfig		= oPmgConfig;
			this.moPop3Downloads	= oPop3Downloads;
            this.mDoneEvent         = doneEvent;
            this.moPop3DownloadParms = new CPop3DownloadParms(oPmgConfig, this.moPop3Downloads.PTempFolder);
		}

        /// <summary>
        /// UIDs of too-big messages already handled during this account visit; reset for each new
        /// account but kept across reconnects, so a notice goes out only once.
        /// </summary>
        private List<string>  marrDejaVuTooBig { get; set; }

        /// <summary>
        /// Returns true if the ID is already listed; otherwise adds it and returns false, so the
        /// first query for an ID is false and later ones true.
        /// </summary>
        public bool MDejaVuTooBig(string strMsgID)
        {
            if (this.marrDejaVuTooBig.Contains(strMsgID))
                return true;
            else
            {
                this.marrDejaVuTooBig.Add(strMsgID);
                return false;
            }
        }

        private bool  BadMsgIDsContain(string strMsgID)
        {
            if (this.mvtBadMsgIDs != null && this.mvtBadMsgIDs.Contains(strMsgID))
                return true;
            else
                return false;
        }

        /// <summary>
        /// Ignores empty IDs and duplicates; the list is created on first use.
        /// </summary>
        private void BadMsgIDsAdd(string strMsgID)
        {
            if (string.IsNullOrEmpty(strMsgID))
                return;
            if (this.mvtBadMsgIDs == null)
                this.mvtBadMsgIDs = new List<string>();
            if (!this.BadMsgIDsContain(strMsgID))
                this.mvtBadMsgIDs.Add(strMsgID);
        }

		/// <summary>
		/// Entry point on a thread-pool thread; GotoNextPop3Account also queues it to start the
		/// next account.
		/// </summary>
		public void ThreadPoolCallback(object threadContext)
		{
			Thread.CurrentThread.CurrentUICulture = this.mcurrCult;
            Pop3AccountNext();
		}

        /// <summary>
        /// Chooses the account to process. On a reconnect it reuses the current one; otherwise it
        /// books the previous account's too-big count, resets the per-account lists and asks the
        /// GetNextPop3Account handler. No account, or no handler, ends the task.
        /// </summary>
        private void Pop3AccountNext()
        {
            if (this.mfFinishTaskNow)
            {
                FinishTask("Pop3AccountNext.FinishTaskNow");
                return;
            }

            oclPop3Account  oPop3Account = null;
            if (this.ovReconnectToTheSamePop3Account)
            {
                oPop3Account = this.moPop3Account;
                if (moPmgConfig.POptions.PfDebug)
                    WriteLog(Resources.GEN_Debug + @"Commit downloads active", false, MessageStyle.Gray);
                this.mfNotifyAlreadyDownloaded = false;
            }
            else
            {
                oPop3Account = null;
                
                this.marrDejaVuTooBig = new List<string>();
                // Adds the too-big count of the account just finished before resetting it; on the
                // first call the count is 0.
                this.moPop3Downloads.MMsgTooBigCountAdd(this.mintMsgTooBigCnt);
                this.mintMsgTooBigCnt = 0;
                
                this.mvtBadMsgIDs = new List<string>();
                
                var     intTaskNumber = this.moPop3DownloadParms.PTaskNumber;
                if (this.GetNextPop3Account != null)
                {
                    this.GetNextPop3Account(this, ref intTaskNumber, out oPop3Account);
                }
                // Stores whatever number the handler returned; it names this worker's temp files,
                // trace files and log lines from now on.
                this.moPop3DownloadParms.MSetTaskNumber(intTaskNumber);
                this.mfNotifyAlreadyDownloaded = true;
            }

            if (oPop3Account == null)
            {
                FinishTask("Pop3AccountNext");
                return;
            }


            Pop3Connect(oPop3Account);
        }


        /// <summary>
        /// Called from outside when the worker has run too long. If a POP3 operation is under way
        /// it forces a disconnect or aborts a pending connect and returns true, letting the normal
        /// handlers finish the task; otherwise it logs a forced termination, finishes the task at
        /// once and returns false.
        /// </summary>
        public bool                 M_MustDoPop3Disconnect()
        {
            try
            {
                bool        fPop3ConnectionInProgress = false;
                if (this.moPop3Rbx != null)
                {
                    if (this.mfConnectedToPop3)
                    {
                        this.mfConnectedToPop3 = false;
                        // While SMTP is sending, the POP3 side is left alone; only a busy POP3
                        // session is disconnected.
                        if (!this.mfSmtpTakesCare && this.moPop3Rbx.PPop3State != oclVBPop3AccountRebex.Pop3State.Idle)
                        {
                            WriteLog(Resources.GEN_Error + @": POP3 connection timed out.", false, MessageStyle.Critical);
                            this.moPop3Downloads.PPop3ErrorOccurred = true;

                            fPop3ConnectionInProgress = true;

                            string  strErrMsg = string.Empty;
                            // If the disconnect cannot be started, the connect-done handler is
                            // called with failure, which leads through AbortCurrentAccount.
                            if (!this.moPop3Rbx.M_Pop3Disconnect(ref strErrMsg))
                                this.moPop3_EPop3ConnectDone(false, strErrMsg);
                        }
                    }
                    else
                    {
                        if (this.moPop3Rbx.PPop3State == oclVBPop3AccountRebex.Pop3State.Connecting)
                        {
                            WriteLog(Resources.GEN_Error + @": timeout when establishing POP3 connection.",
                                        false, MessageStyle.Critical);
                            AbortCurrentAccount(true, false, false);
                            fPop3ConnectionInProgress = true;
                        }
                    }
                }

                if (!fPop3ConnectionInProgress)
                {
                    WriteLog(string.Format(Resources.POP3_ForceTermination, "scheduler timeout etc."), 
                                false, MessageStyle.Critical);
                    FinishTask("MustDoPop3Disconnect");
                }
                return fPop3ConnectionInProgress;
            }
            catch(Exception ex)
            {
                WriteLog(Resources.GEN_Error + @": unexpected error in MustDoPop3Disconnnect: " + 
                        oclUtilC.RemoveAllCrLf(ex.Message), false, MessageStyle.Critical);
                this.moPop3Downloads.PGenErrorOccurred = true;
                return false;
            }
        }

        /// <summary>
        /// Only sets a flag; the worker stops at its next check.
        /// </summary>
        public  void        M_Stop()
        {
            if (this.moPmgConfig.POptions.PfDebug)
                WriteLog(Resources.GEN_Debug + @"called M_Stop", false, MessageStyle.Critical);
            this.mfFinishTaskNow = true;
        }

        /// <summary>
        /// Unsubscribes from the connection object so no later event reaches this worker, drops the
        /// object and signals the done event.
        /// </summary>
        private void        FinishTask(string strCaller)
        {
            if (this.moPmgConfig.POptions.PfDebug)
                WriteLog(Resources.GEN_Debug + string.Format(@"called FinishTask({0})", strCaller), false, MessageStyle.Gray);

            PrepPop3Events(this.moPop3Rbx, false);
            this.moPop3Rbx = null;

            this.mDoneEvent.Set();
        }

        /// <summary>
        /// True when there is no done event or it is already set; WaitOne(0) tests without
        /// blocking.
        /// </summary>
        public bool         PTaskFinished
        {
            get
            {
                return (this.mDoneEvent == null || this.mDoneEvent.WaitOne(0));
            }
        }

        /// <summary>
        /// Prepares per-account state and starts the connection. The outcome arrives in
        /// moPop3_EPop3ConnectDone; if the start fails, that handler is called directly with the
        /// error. Any exception aborts the account with the error flag.
        /// </summary>
        private void Pop3Connect(oclPop3Account oPop3Account)
        {
            if (this.mfFinishTaskNow)
            {
                FinishTask("Pop3Connect");
                return;
            }

            try
            {
                this.moPop3Account = oPop3Account;
                
                string  strErr;
                if (!this.moPop3Account.M_GetLeftCompanyList(this.moPmgConfig.PConfig, out strErr))
                {
                    this.WriteLog(Resources.GEN_Error + string.Format(@"reading 'left company'-list: {0}", strErr), false, MessageStyle.Critical);
                    this.moPop3Downloads.PPop3ErrorOccurred = true;
                }

                string              strVCheck =
                    CVCheckEC.M_ShouldDoVCheck4Account(this.moPop3Downloads, this.moPmgConfig.PRules.PVirusCheck, oPop3Account)
                            ? @" (" + Resources.POP3_VCheck + Resources.POP3_VCheck_Activated : string.Empty;

                this.moPop3Rbx = new oclVBPop3AccountRebex();
                this.PrepPop3Events(this.moPop3Rbx, true);
                // Stored per-account data: message IDs from earlier sessions, the last connection
                // time and the error counters.
                this.moPop3AccountTemp = moPmgConfig.PServiceData.MGetPop3AccountEntry(oPop3Account);

                this.mMsgIDsNewSection = new Dictionary<string, oclIncMsgID>();
                this.mNotDownloadedMsgLog = new CNotDownloadMsgLog();


                this.mfDeleteOldMsgIDs = false;

                this.mfEmergencyCommit = false;

                this.mfConnectedToPop3 = false;
                this.ovRefreshPop3ConnectionThenProcessNextMessage = false;
                this.mfAtLeastOneMsgDeleted = false;
                // Already-downloaded notices are shown on the first connection to an account, not
                // on a reconnect.
                this.mfNotifyAlreadyDownloaded = !this.ovReconnectToTheSamePop3Account;
                
                this.mfNeverDeleteOldMsgIDs = false;

                // The POP3 timeout uses the same connection timeout as the spam checker's wait.
                this.moPop3Rbx.PPop3TimeoutSecs = this.moPop3Downloads.PConnectionTimeout;

                // trace options

                Pop3Connect_TraceOptions();

                if (this.moPop3Account.PSave2Folder)
                {
                    this.WriteLog(string.Format(@"Incoming messages are saved to folder: {0}",
                                    this.moPop3Account.PSubFolder) +
                                    ((this.moPop3Account.PDelAfterHours > 0)
                                        ? string.Format(@", cleanup after {0} hour(s)", this.moPop3Account.PDelAfterHours)
                                        : string.Empty), false, MessageStyle.Normal);
                    // Files in the save folder older than PDelAfterHours are removed before
                    // downloading starts.
                    if (this.moPop3Account.PDelAfterHours > 0)
                        this.CleanFolder(this.moPop3Account.PSave2FolderPath2Save2, this.moPop3Account.PDelAfterHours);
                }

                SSLOption       sslConnectionOption;
                int             intPop3Port;
                Pop3Connect_SslOption(out sslConnectionOption, out intPop3Port);

                this.WriteLog(string.Format(Resources.POP3_Connecting,
                        oPop3Account.PPop3UserName, oPop3Account.PPop3Server,
                        string.IsNullOrEmpty(oPop3Account.PDisplayName) ? string.Empty : (@" (" + oPop3Account.PDisplayName + @")"), strVCheck,
                        oclServiceData.MSslOptionForLog(sslConnectionOption)),
                        false, MessageStyle.Normal
                        );


                // Seconds since the last connection to this account, computed only when
                // login-delay handling is on and an earlier time is known; passed on to
                // M_Pop3Connect.
                int intLoginSecs = 0;
                if (moPmgConfig.PPop3Accounts.PCapaLoginDelayRespect && moPop3AccountTemp.PLastConnection != DateTime.MinValue)
                {
                    try
                    {
                        intLoginSecs = Convert.ToInt32(DateTime.Now.Subtract(moPop3AccountTemp.PLastConnection).TotalSeconds);
                    }
                    catch (Exception)
                    {
                    }
                }

                string      strConnErr = string.Empty;
                // A reconnect that rounds to 1 second after the last login waits 2 seconds first;
                // 0 and 2 or more do not wait. Example: 1.4 s rounds to 1 and sleeps, 0.4 s rounds
                // to 0 and does not.
                if (intLoginSecs > 0 && intLoginSecs < 2)
                    Thread.Sleep(2000);

                if (this.moPop3Rbx.M_Pop3Connect(oPop3Account.PPop3Server, intPop3Port, intLoginSecs,
                                            oPop3Account.PPop3UserName, oPop3Account.PPop3Password,
                                            sslConnectionOption, ref strConnErr) == true)
                {
                    this.moPop3Downloads.MInitCountdown(true);
                }
                else
                {
                    moPop3_EPop3ConnectDone(false, strConnErr);
                }

            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error + string.Format(@"Unexpected error in Pop3Connect, ex: " +
                                            GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                                        false, MessageStyle.Critical);
                this.moPop3Downloads.PGenErrorOccurred = true;
                AbortCurrentAccount(true, false, false);
            }
        }

        /// <summary>
        /// Sets the POP3 and inbound SMTP trace files for this task; the configured names receive
        /// the task number plus 1 as {0}, so task 0 uses number 1. A trace is switched off when
        /// MCheckFileTrace reports the file as too large.
        /// </summary>
        private void Pop3Connect_TraceOptions()
        {
            string                  strTraceFile = string.Empty;
            if (this.moPmgConfig.POptions.PfPop3Trace && !string.IsNullOrEmpty(this.moPmgConfig.POptions.PstrPop3TraceFile))
            {
                strTraceFile = string.Format(this.moPmgConfig.POptions.PstrPop3TraceFile, 
                                                    this.moPop3DownloadParms.PTaskNumber + 1);
                long    intExcessiveFileSize;
                if (global::Lannetra.Service.oclServiceHost.MCheckFileTrace(strTraceFile, out intExcessiveFileSize))
                {
                    this.moPop3Rbx.PPop3TraceOption   = oclVBPop3AccountRebex.TraceOption.fFileAndEvents;
                    this.moPop3Rbx.PSmtpTraceFile     = strTraceFile;
                }
                else
                {
                    this.moPop3Rbx.PPop3TraceOption   = oclVBPop3AccountRebex.TraceOption.fOff;

                    this.WriteLog(oclServiceMessage.MsgType.Service, string.Format(@"POP3 trace option has been disabled [{0}]. Excessive trace file size: {1}", 
                                    this.moPop3DownloadParms.PTaskNumber,
                                    oclUtilC.ShowSize(intExcessiveFileSize)), 
                                            false, MessageStyle.Critical);
                }
            }
            else
            {
                this.moPop3Rbx.PPop3TraceOption   = oclVBPop3AccountRebex.TraceOption.fOff;
            }

            if (this.moPmgConfig.POptions.PfInboundSmtpTrace && 
                !string.IsNullOrEmpty(this.moPmgConfig.POptions.PstrInboundSmtpTraceFile))
            {
                strTraceFile = string.Format(this.moPmgConfig.POptions.PstrInboundSmtpTraceFile, 
                                        this.moPop3DownloadParms.PTaskNumber + 1);
                long            intExcessiveFileSize;

                if (global::Lannetra.Service.oclServiceHost.MCheckFileTrace(strTraceFile, out intExcessiveFileSize))
                {
                    this.moPop3Rbx.PSmtpTraceOption   = oclVBPop3AccountRebex.TraceOption.fFileAndEvents;
                    this.moPop3Rbx.PSmtpTraceFile     = strTraceFile;
                }
                else
                {
                    this.moPop3Rbx.PSmtpTraceOption   = oclVBPop3AccountRebex.TraceOption.fOff;
                    this.WriteLog(oclServiceMessage.MsgType.Service,
                                string.Format(@"Inbound SMTP trace option has been disabled [{0}]. Excessive trace file size: {1}",
                                            this.moPop3DownloadParms.PTaskNumber,
                                            oclUtilC.ShowSize(intExcessiveFileSize)),
                                            false, MessageStyle.Critical);
                }
            }
            else
            {
                this.moPop3Rbx.PSmtpTraceOption   = oclVBPop3AccountRebex.TraceOption.fOff;
            }
        }

        /// <summary>
        /// Takes SSL mode and port from the account. When SSL is configured but the license does
        /// not allow it, SSL is turned off, accounts using implicit SSL move to port 110, and the
        /// error goes to both the session and the service log.
        /// </summary>
        private void Pop3Connect_SslOption(out SSLOption sslOption, out int intPop3Port)
        {
            this.moPop3Rbx.PSslAllowAllSuites               = this.moPmgConfig.POptions.PAllowAllSslCipherSuites;
            this.moPop3Rbx.PSslAllowAllVersions             = this.moPmgConfig.POptions.PAllowAllSslVersions;


            sslOption   = this.moPop3Account.PSslOption;
            intPop3Port = this.moPop3Account.PintPop3Port;

            if (sslOption != SSLOption.None && !this.moPmgConfig.PLicensePmg.P_AllowSSL)
            {
                if (oclConfig.SslOptionWithoutCertifValidation(sslOption) == SSLOption.Implicit)
                {
                    intPop3Port = 110;
                }
                sslOption = SSLOption.None;
                string      strErr = Resources.GEN_Error + string.Format(Resources.OUTDEQ_SslNotAllowed, this.moPop3Account.PPop3UserName,
                                this.moPop3Account.PPop3Server,
                                this.moPop3Account.PDisplayName);
                this.WriteLog(strErr, false, MessageStyle.Critical);
                this.WriteLog(MsgType.Service, strErr, false, MessageStyle.Critical);
                this.moPop3Downloads.PPop3ErrorOccurred = true;
            }
        }

        /// <summary>
        /// Subscribes or unsubscribes every completion and progress handler of the connection
        /// object; errors while unsubscribing are ignored.
        /// </summary>
        private void PrepPop3Events(oclVBPop3AccountRebex oPop3, bool fSubscribe)
        {
            if (fSubscribe)
            {
                oPop3.EPop3ConnectDone          += moPop3_EPop3ConnectDone;
                oPop3.EGetMsgHeadersDone        += moPop3_EGetMsgHeadersDone;
                oPop3.EGetMsgDone               += moPop3_EGetMsgDone;
                oPop3.ESMTPRejectedMailFrom     += moPop3_ESMTPRejectedMailFrom;
                oPop3.ESmtpRejectedRecipient    += moPop3_ESmtpRejectedRecipient;
                oPop3.ESendMsgDone              += moPop3_ESendMsgDone;
                oPop3.ESendMsgsDone             += moPop3_ESendMsgsDone;
                oPop3.EDeleteMsgDone            += moPop3_EDeleteMsgDone;
                oPop3.EPop3DisconnectDone       += moPop3_EPop3DisconnectDone;
                oPop3.EPop3Progress             += moPop3_EPop3Progress;
                oPop3.ESmtpProgress             += oPop3_ESmtpProgress;
                oPop3.EPop3Disconnected         += moPop3_EPop3Disconnected;
                oPop3.EPop3ResetDone            += moPop3_EPop3ResetDone;
            }
            else
            {
                try
                {
                    oPop3.EPop3ConnectDone          -= moPop3_EPop3ConnectDone;
                    oPop3.EGetMsgHeadersDone        -= moPop3_EGetMsgHeadersDone;
                    oPop3.EGetMsgDone               -= moPop3_EGetMsgDone;
                    oPop3.ESMTPRejectedMailFrom     -= moPop3_ESMTPRejectedMailFrom;
                    oPop3.ESmtpRejectedRecipient    -= moPop3_ESmtpRejectedRecipient;
                    oPop3.ESendMsgDone              -= moPop3_ESendMsgDone;
                    oPop3.ESendMsgsDone             -= moPop3_ESendMsgsDone;
                    oPop3.EDeleteMsgDone            -= moPop3_EDeleteMsgDone;
                    oPop3.EPop3DisconnectDone       -= moPop3_EPop3DisconnectDone;
                    oPop3.EPop3Progress             -= moPop3_EPop3Progress;
                    oPop3.ESmtpProgress             -= oPop3_ESmtpProgress;
                    oPop3.EPop3Disconnected         -= moPop3_EPop3Disconnected;
                    oPop3.EPop3ResetDone            -= moPop3_EPop3ResetDone;
                }
                catch (Exception)
                {

                }
            }
        }

        /// <summary>
        /// On success it logs the message count, resets the error counters and starts message
        /// processing through GotoNextItemQ. On failure a LOGIN-DELAY reply is not treated as an
        /// error, a name-resolution failure stops reconnecting, and any other failure asks for a
        /// reconnect; the connect error counter decides whether the error flag is raised. Either
        /// way the account is then aborted.
        /// </summary>
        private  void moPop3_EPop3ConnectDone(bool fConnected, string strErrMsg)
        {
            this.mfConnectedToPop3 = fConnected;
            try
            {
                System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

                if (fConnected)
                {
                    // Successfully connected, download all Id(s)
                    this.moPop3Downloads.PAtLeastOneConnEstablished = true;
                    this.moPop3AccountTemp.M_ConnectErrCounterReset();
                    this.moPop3Downloads.MInitCountdown();
                    this.moPop3AccountTemp.PLastConnection = DateTime.Now;

                    string      strUIDLOption = this.moPop3Rbx.PSupportsUIDL ? @" (UIDL)" : @" (no UIDL)";
                    if (moPop3Rbx.PPop3MsgCount > 0)
                    {
                        this.WriteLog(string.Format(Resources.POP3_ConnectDoneM1, strUIDLOption, moPop3Rbx.PPop3MsgCount),
                            true, MessageStyle.Normal);
                    }
                    else
                    {
                        this.WriteLog(Resources.POP3_ConnectDoneM0, true, MessageStyle.Normal);
                        this.mfNoDisconnectMessage = true;
                    }

                    if (!string.IsNullOrEmpty(strErrMsg))
                        this.WriteLog(Resources.GEN_Warning + string.Format(@"- {0}", strErrMsg),
                                        true, oclServiceMessage.MessageStyle.Important);
                     
                    if (oclOptions.SSLCipher_ShowInSessionLog && this.moPmgConfig.POptions.PfDebug &&
                            !string.IsNullOrEmpty(this.moPop3Rbx.PPop3SSLConnectionInfo))
                    {
                        this.WriteLog(Resources.GEN_Debug + string.Format(@"SSL Cipher: {0}", this.moPop3Rbx.PPop3SSLConnectionInfo),
                                        false, MessageStyle.Gray);
                    }

                    // After a refresh reconnect the stored IDs must not be replaced at the end,
                    // since this session does not process every message.
                    if (this.ovRefreshPop3ConnectionThenProcessNextMessage)
                    {
                        this.mfNeverDeleteOldMsgIDs = true;
                    }
                    else
                    {
                        this.mfNeverDeleteOldMsgIDs = false;
                        // Fresh connection: starts before message 1, because GotoNextItem
                        // increments before use.
                        this.mintMsgEnCours = 0;
                    }

                    this.ovRefreshPop3ConnectionThenProcessNextMessage = false;
                    this.GotoNextItemQ();
                }
                else
                {
                    bool PPop3ErrorOccurred;
                    if (strErrMsg.StartsWith(@"LOGIN-DELAY", StringComparison.InvariantCultureIgnoreCase))
                    {
                        strErrMsg = strErrMsg.ReplaceCaseInsensitive("LOGIN-DELAY:", String.Empty);
                        this.WriteLog(strErrMsg, true, oclServiceMessage.MessageStyle.Normal);
                        this.moPop3Downloads.PAtLeastOneConnEstablished = true;
                        PPop3ErrorOccurred = false;
                    }
                    else if (strErrMsg.Contains(@"NameResolutionFailure"))
                    {
                        this.WriteLog(Resources.GEN_Error + string.Format(Resources.POP3_ConnectDoneErr, strErrMsg), false, oclServiceMessage.MessageStyle.Critical);
                        this.moPop3AccountTemp.PErrInPevisousSession = true;
                        this.moPop3Downloads.PShouldReconnect = false;
                        this.ovReconnectToTheSamePop3Account = false;
                        this.ovRefreshPop3ConnectionThenProcessNextMessage = false;
                        PPop3ErrorOccurred = this.moPop3AccountTemp.M_ConnectErrCounterIncrement(
                                                    moPmgConfig.POptions.PLogging.PintConnectErrorThreshold,
                                                    moPop3Account.PNoWarn);
                        if (PPop3ErrorOccurred)
                            this.moPop3Downloads.PPop3ErrorOccurred = true;
                    }
                    else
                    {
                        this.WriteLog(Resources.GEN_Error + string.Format(Resources.POP3_ConnectDoneErr, strErrMsg), false, oclServiceMessage.MessageStyle.Critical);
                        this.mfNoDisconnectMessage = true;
                        this.moPop3AccountTemp.PErrInPevisousSession = true;
                        this.moPop3Downloads.PShouldReconnect = true;
                        PPop3ErrorOccurred = this.moPop3AccountTemp.M_ConnectErrCounterIncrement(
                                                    moPmgConfig.POptions.PLogging.PintConnectErrorThreshold,
                                                    moPop3Account.PNoWarn);
                        if (PPop3ErrorOccurred)
                            this.moPop3Downloads.PPop3ErrorOccurred = true;
                    }

                    
                    if (oclOptions.SSLCipher_ShowInSessionLog && this.moPmgConfig.POptions.PfDebug &&
                            !string.IsNullOrEmpty(this.moPop3Rbx.PPop3SSLConnectionInfo))
                    {
                        this.WriteLog(Resources.GEN_Debug + string.Format(@"SSL Cipher: {0}", this.moPop3Rbx.PPop3SSLConnectionInfo),
                                        false, MessageStyle.Gray);
                    }

                    // fDisconnectIfNecessary true lets AbortCurrentAccount close a session that is
                    // not idle.
                    AbortCurrentAccount(PPop3ErrorOccurred, false, true);
                }
            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error + string.Format(Resources.POP3_ConnectDoneErr,
                                    "ex: " + GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)), false, oclServiceMessage.MessageStyle.Critical);
                AbortCurrentAccount(true, false, false);
            }
        }

        /// <summary>
        /// Ends the POP3 session once: a call while a disconnect is already running is logged as an
        /// error and ignored. Trace write errors are reported first, and when not connected the
        /// done handler is called directly.
        /// </summary>
        private void Pop3_Disconnect()
        {
            try
            {
                this.moPop3Downloads.MInitCountdown();

                if (this.mfDisconnectionInProgress)
                {
                    this.WriteLog(Resources.GEN_Error + "call to POP3_Disconnect while disconnection in progress", false, oclServiceMessage.MessageStyle.Critical);
                    this.moPop3Downloads.PGenErrorOccurred = true;
                    return;
                }
                this.mfDisconnectionInProgress = true;
                if (this.mfConnectedToPop3)
                {

                    if (!string.IsNullOrEmpty(this.moPop3Rbx.PPop3TraceFileWriteErr))
                    {
                        this.WriteLog(MsgType.Service, Resources.GEN_Error + 
                                        string.Format(@"POP3 Trace file [{0}] write error: {1}",
                                        this.moPop3DownloadParms.PTaskNumber, 
                                        this.moPop3Rbx.PPop3TraceFileWriteErr), false, oclServiceMessage.MessageStyle.Critical);

                    }

                    if (!string.IsNullOrEmpty(this.moPop3Rbx.PSmtpTraceFileWriteErr))
                    {
                        this.WriteLog(MsgType.Service, Resources.GEN_Error + string.Format(@"Inbound SMTP Trace file [{0}] write error: {1}",
                                        this.moPop3DownloadParms.PTaskNumber, this.moPop3Rbx.PSmtpTraceFileWriteErr), false, oclServiceMessage.MessageStyle.Critical);

                    }



                    if (!this.mfNoDisconnectMessage)
                        this.WriteLog(MsgType.Normal, @"Disconnecting from POP3 server...", 
                                        false, oclServiceMessage.MessageStyle.Normal);
                    this.mfNoDisconnectMessage = false;

                    string      strErrMsg = string.Empty;
                    if (!moPop3Rbx.M_Pop3Disconnect(ref strErrMsg))
                        moPop3_EPop3DisconnectDone(false, strErrMsg);
                }
                else
                {
                    this.mfNoDisconnectMessage = true;
                    moPop3_EPop3DisconnectDone(true, string.Empty);
                }


            }
            catch (Exception ex)
            {
                moPop3_EPop3DisconnectDone(false, @"Unexpected error in Pop3_Disconnect: " + GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message));
            }
        }

        /// <summary>
        /// Leaves the account after disconnecting. The stored ID list is replaced only when a real
        /// session ended and it was a full session, not a refresh reconnect; the error flag is set
        /// when the disconnect failed after at least one delete.
        /// </summary>
        private void moPop3_EPop3DisconnectDone(bool fOK, string strServerResp)
        {
            this.mfDisconnectionInProgress = false;

            try
            {
                System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

                bool    fWasConnected = this.mfConnectedToPop3;
                this.mfConnectedToPop3 = false;
                if (fOK)
                {
                    if (!this.mfNoDisconnectMessage)
                        WriteLog(string.Format(Resources.GEN_Done), true, MessageStyle.Normal);
                }
                else
                {
                    WriteLog(Resources.GEN_Error + string.Format(Resources.POP3_DisconnectDoneErr, strServerResp), false, oclServiceMessage.MessageStyle.Critical);
                }

                if (!fOK && this.mfAtLeastOneMsgDeleted)
                {
                    AbortCurrentAccount(true, fWasConnected && (!this.mfNeverDeleteOldMsgIDs && !this.ovRefreshPop3ConnectionThenProcessNextMessage),
                                        false);
                }
                else
                {
                    AbortCurrentAccount(false, fWasConnected && (!this.mfNeverDeleteOldMsgIDs && !this.ovRefreshPop3ConnectionThenProcessNextMessage),
                                        false);
                }

            }
            catch (Exception ex)
            {
                WriteLog(Resources.GEN_Error + string.Format(Resources.POP3_DisconnectDoneErr,
                                    "ex: " + oclUtilC.RemoveAllCrLf(ex.Message)), false, oclServiceMessage.MessageStyle.Critical);
                AbortCurrentAccount(true, false, false);
            }

        }

        /// <summary>
        /// Only logs an unexpected disconnection; the handler of the running step continues the
        /// flow. While SMTP or the spam check is working, a text saying the transfer is awaited is
        /// logged instead.
        /// </summary>
        private void moPop3_EPop3Disconnected(oclVBPop3AccountRebex.Pop3State oldState)
        {
            this.mfConnectedToPop3 = false;
          
            System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            if (this.mfSmtpTakesCare || this.moSpamCheckEC.PCurrentlyWorking)
            {
                string  strErr = Resources.GEN_Error + string.Format(": Unexpected disconnection from POP3 server. Waiting for end of message transfer to internal mail server (old state: {0}).",
                                                oldState);
                WriteLog(strErr, false, oclServiceMessage.MessageStyle.Critical);
                return;
            }


            string  strServerResponse = oclUtilC.LastLine(this.moPop3Rbx.PPop3ServerResponse).Replace(Environment.NewLine, string.Empty);

            string strErr2 = Resources.GEN_Error + 
                            string.Format(Resources.POP3_UnexpectedDisconnection, oldState, 
                                    string.IsNullOrEmpty(strServerResponse) ? string.Empty : ((@" (" + string.Format(Resources.GEN_ServerResponse, strServerResponse)))
                                    ) + ")";



            WriteLog(strErr2, false, oclServiceMessage.MessageStyle.Critical);
        }

        /// <summary>
        /// A connection reset abandons the account with the error flag and moves on to the next
        /// one.
        /// </summary>
        private void moPop3_EPop3ResetDone()
        {
            WriteLog(Resources.GEN_Error + ": POP3 connection reset. Going to next POP3 Account", false, oclServiceMessage.MessageStyle.Critical);
            AbortCurrentAccount(true, false, false);
        }


        /// <summary>
        /// Keeps the largest byte count seen. During a quick message retrieval it updates the
        /// status and the countdown at most every 2 seconds; in other states it resets the
        /// countdown on every event.
        /// </summary>
        private void moPop3_EPop3Progress(int lngBytesTransferred, int lngSinceLast)
        {
            if (lngBytesTransferred > this.mintAlreadyDownloaded)
                this.mintAlreadyDownloaded = lngBytesTransferred;
            try
            {
                if (this.moPop3Rbx.PPop3State == oclVBPop3AccountRebex.Pop3State.RetrievingMessageQuick)
                {
                    if ((DateTime.Now - this.mtimeLastProgress).TotalMilliseconds > 2000)
                    {
                        this.mtimeLastProgress = DateTime.Now;
                        this.WriteStatus(string.Format(@"Incoming data: {0}", GenUtilC.oclUtilC.ShowSize(this.mintAlreadyDownloaded)));

                        // update progress if anything received
                        this.moPop3Downloads.MInitCountdown();
                    }
                }
                else
                {
                    // update progress if anything received
                    this.moPop3Downloads.MInitCountdown();
                }

            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Throttled to one status update and countdown reset per 2 seconds, sharing
        /// mtimeLastProgress with the POP3 progress handler.
        /// </summary>
        private void oPop3_ESmtpProgress(int lngBytesTransferred, int lngSinceLast)
        {
            try
            {
                if ((DateTime.Now - this.mtimeLastProgress).TotalMilliseconds > 2000)
                {
                    this.mtimeLastProgress = DateTime.Now;
                    this.WriteStatus(string.Format(@"Incoming SMTP: {0}", GenUtilC.oclUtilC.ShowSize(this.mintAlreadyDownloaded)));
                    this.moPop3Downloads.MInitCountdown();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Moves to the next message number and dispatches it. It disconnects instead when the last
        /// message was handled, a stop was requested or a reconnect is needed; otherwise it resets
        /// per-message state and runs the too-big or normal path, which return true when an
        /// asynchronous step started and false to move straight on.
        /// </summary>
        private void GotoNextItem(Object threadContext)
        {
        try
        {
            System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            bool  fMsgsTobeRetrieved = false;
            if (!this.mfEmergencyCommit && this.moPop3Rbx != null)
            {
                // Tested before the increment: having finished message 4 of 5 gives true, message
                // 5 of 5 gives false.
                fMsgsTobeRetrieved = (this.mintMsgEnCours < this.moPop3Rbx.PPop3MsgCount);
            }

            mintMsgEnCours++;
            // A reconnect happens only after an emergency commit or a refresh request and only
            // while messages remain; after the last message the account simply ends.
            this.ovReconnectToTheSamePop3Account = 
                        (this.mfEmergencyCommit || this.ovRefreshPop3ConnectionThenProcessNextMessage) && 
                        fMsgsTobeRetrieved;


            if (this.mintMsgEnCours > this.moPop3Rbx.PPop3MsgCount || this.mfFinishTaskNow || this.ovReconnectToTheSamePop3Account)
            {
                Disconnect(!this.mfNoDisconnectMessage);
                return;
            }

            this.GTNext_PerMsgParms();
            // Clears the previous incoming message before the next one is read.
            this.moPop3Rbx.M_ResetIncomingMsg();

            if (this.mfMsgTooBig)
            {
                if (this.GTNextM_HandleTooBig())
                    return;
            }
            else
            {
                if (this.GTNextM_HandleNormal())
                    return;
            }

            this.GotoNextItemQ();
        }
        catch(Exception ex)
        {
            this.WriteLog(Resources.GEN_Error + string.Format(@"while handling next message: {0}", 
                                                    oclUtilC.RemoveAllCrLf(ex.Message)), false, oclServiceMessage.MessageStyle.Critical);
			string					strErrMsg;
			this.moSpamCheckEC.M_CleanupTempFile(out strErrMsg);
            this.AbortCurrentAccount(true, false, false);
        }
        }

        /// <summary>
        /// Resets every per-message field and creates new virus and spam check objects so nothing
        /// carries over from the previous message. Size and the too-big decision come first, from
        /// the POP3 listing.
        /// </summary>
        private void GTNext_PerMsgParms()
        {
            this.mintCurrrentMsgSize = this.moPop3Rbx.get_PPop3MsgSize(this.mintMsgEnCours);
            this.GTNextM_CheckIfTooBig();
            this.mstrCurrentMsgUID = string.Empty;

            this.mfAlreadyDownloaded = false;
            this.mfWriteToNewSection = true;

            this.mintAlreadyDownloaded = 0;
            this.mtimeLastProgress = DateTime.Now;
            this.mfCntNonRouted = false;
            this.mfTried2GetSendersIP = false;
            this.mstrCurrentOrigIP = string.Empty;
            this.mfDejaVu = false;
            this.mfDejaVuTooBig = false;
            this.mfMsgSavedToFolder = false;
            this.mstrPrefixUnroutableEtc = string.Empty;
            this.mstrNewToHdrForLog = string.Empty;

            this.mfContentCheckHit = false;
            this.mstrActiveRule = string.Empty;

            this.moVCheckEC = new CVCheckEC(this);
            this.moSpamCheckEC = new CSpamCheckEC(this, this.moPop3Downloads.PTempFolder);

            this.mfSmtpTakesCare = false;
            this.mfMsgAccepted = false;
        
            this.mstrCleanSubject = string.Empty;
            
            this.mstrFrom4Log = string.Empty;
            this.mstrTo4Log = string.Empty;
            this.mstrCc4Log = string.Empty;

            this.marrLeftCompany = null;
            this.marrUnknownInDomain = null;
            this.mstrRStratTo = string.Empty;

            this.mfNoDisconnectMessage = false;
            this.mfDisconnectionInProgress = false;
        }

        private SizeLimit mSizeLimitApplied;
        private bool      mfMsgTooBig;

        /// <summary>
        /// The account limit in kB is checked first, then the internal server's limit in bytes.
        /// Example: an account limit of 2000 kB is 2,048,000 bytes, so a 2,100,000-byte message is
        /// too big by ByPop3Property. Exceeding only the server limit also raises the POP3 error
        /// flag.
        /// </summary>
        private void GTNextM_CheckIfTooBig()
        {
            this.mSizeLimitApplied = SizeLimit.NoneApplies;
            if (this.moPop3Account.PintIncomingSizeLimit_kB > 0 &&
                mintCurrrentMsgSize > 
                    this.moPop3Account.PintIncomingSizeLimit_kB * 1024)
            {
                this.mfMsgTooBig = true;
                this.mSizeLimitApplied = SizeLimit.ByPop3Property;
            }
            else if (this.moPmgConfig.PInternalMailServer.PintMaxMsgSize > 0 &&
                mintCurrrentMsgSize >
                    this.moPmgConfig.PInternalMailServer.PintMaxMsgSize)
            {
                this.mfMsgTooBig = true;
                this.mSizeLimitApplied = SizeLimit.BySmtpServerLimit;
                this.moPop3Downloads.PPop3ErrorOccurred = true;
            }
            else
            {
                this.mfMsgTooBig = false;
            }
        }

        /// <summary>
        /// Handles a message over a size limit without downloading it. With UIDL the stored ID is
        /// looked up: a known message is deleted when due or recorded again and logged; an unknown
        /// one has its headers read when TOP is supported so a notice can be sent. Without UIDL
        /// only a header read or a log line is possible. Returns true when an asynchronous step
        /// started.
        /// </summary>
        private bool GTNextM_HandleTooBig()
        {
            this.mintMsgTooBigCnt++;

            var     PPop3TopSupported = this.moPop3Account.PfTopSupported;

            if (this.moPop3Rbx.PSupportsUIDL)    // uidl, mostly used
            {
                this.mstrCurrentMsgUID = this.moPop3Rbx.get_PPop3MsgGuid(this.mintMsgEnCours);
                bool fShouldDeleteOldMsgID;
                this.mfAlreadyDownloaded = this.moPop3AccountTemp.MMsgIDinOldSection(this.mstrCurrentMsgUID,
                            out this.mdatCurrentMsgFirstSeen, out fShouldDeleteOldMsgID);
                if (this.mfAlreadyDownloaded)
                {
                    bool    fRetNotHandled;
                    // Already known and due for deletion: the delete-done handler continues the
                    // flow.
                    if (this.DeleteMsgNow(this.mdatCurrentMsgFirstSeen, out this.mintWillBeDeletedInDays))
                    {
                        this.POP3_DeleteMessage();
                        fRetNotHandled = true;
                    }
                    else
                    {
                        // Records the ID again for this session so it remains known next time.
                        this.UpdateMsgIdNewSection(this.mstrCurrentMsgUID, this.mdatCurrentMsgFirstSeen, this.mfMsgTooBig && fShouldDeleteOldMsgID,
                                                   this.mintCurrrentMsgSize);
                        fRetNotHandled = false;
                    }

                    // When the lookup reports fShouldDeleteOldMsgID the too-big error is logged
                    // again; otherwise the message joins the grouped already-downloaded line.
                    if (fShouldDeleteOldMsgID)
                    {
                        this.TooBigMsg_WriteLog(this.mintWillBeDeletedInDays, this.mintCurrrentMsgSize);
                    }
                    else
                    {
                        this.mNotDownloadedMsgLog.MNotDownloadMsg(this, false, true, true);
                    }

                    return fRetNotHandled;
                }

                if (PPop3TopSupported)
                {
                    this.TooBigRetrievingHeaders();
                    this.Pop3_RetrieveMessageHdrs();
                    return true;
                }

                TooBigMsg_WriteLog(0, this.mintCurrrentMsgSize);

                // Without headers no recipients can be found, so the account's unroutable
                // destination is used.
                this.marrRouteTo = this.moPop3Account.MGetUnroutableDest(this.moPmgConfig.PRecipients);

                this.mfCntNonRouted = true;
                this.mfDontDelete = true;

                // With fHdrDownload false SMTP_PrepTooBig only logs that no notice is possible and
                // returns false, so the ID is recorded and processing moves on.
                if (this.SMTP_PrepTooBig(false))
                    return true;

                this.UpdateMsgIdNewSection(this.mstrCurrentMsgUID, default(DateTime?), this.mfMsgTooBig,
                        this.mintCurrrentMsgSize);
                return false;
            }

            if (PPop3TopSupported)
            {
                this.TooBigRetrievingHeaders();
                this.Pop3_RetrieveMessageHdrs();
                return true;
            }

            TooBigMsg_WriteLog(0, this.mintCurrrentMsgSize);
            // Without UIDL or TOP the message cannot be identified or described; it is skipped
            // with a warning on the first connection to the account.
            if (this.mfNotifyAlreadyDownloaded)
            {
                this.WriteLog(Resources.POP3_Headers_TooBigNoNotification, false, MessageStyle.Important);
                this.moPop3Downloads.PPop3ErrorOccurred = true;
            }

            // ignore this message:
            return false;
        }

        private void            TooBigRetrievingHeaders()
        {
            WriteLog(string.Format(Resources.POP3_Headers_RetrieveTooBig, this.mintMsgEnCours,
                moPop3Rbx.PPop3MsgCount, GenUtilC.oclUtilC.ShowSize(this.mintCurrrentMsgSize)), false, MessageStyle.Normal);
        }
        
        /// <summary>
        /// With UIDL, a message found in the stored list is not downloaded again unless the lookup
        /// says its stored entry should be dropped. Otherwise the headers are read first when TOP
        /// is supported, or the whole message at once. Returns true whenever a POP3 step was
        /// started.
        /// </summary>
        private bool GTNextM_HandleNormal()
        {
            if (this.moPop3Rbx.PSupportsUIDL)
            {
                this.mstrCurrentMsgUID = this.moPop3Rbx.get_PPop3MsgGuid(this.mintMsgEnCours);
                bool fShouldDeleteOldMsgID;
                this.mfAlreadyDownloaded = this.moPop3AccountTemp.MMsgIDinOldSection(this.mstrCurrentMsgUID,
                            out this.mdatCurrentMsgFirstSeen, out fShouldDeleteOldMsgID);

                if (this.mfAlreadyDownloaded && fShouldDeleteOldMsgID)
                    this.mfAlreadyDownloaded = false;
            }

            if (this.mfAlreadyDownloaded)
            {
                bool    fRetNotHandled;
                if (this.DeleteMsgNow(this.mdatCurrentMsgFirstSeen, out this.mintWillBeDeletedInDays))
                {
                    this.POP3_DeleteMessage();
                    fRetNotHandled = true;
                }
                else
                {
                    this.UpdateMsgIdNewSection(this.mstrCurrentMsgUID, this.mdatCurrentMsgFirstSeen, false, this.mintCurrrentMsgSize);
                    fRetNotHandled = false;
                }
                this.mNotDownloadedMsgLog.MNotDownloadMsg(this, false, true, true);
                return fRetNotHandled;
            }

            bool    PPop3TopSupported = this.moPop3Account.PfTopSupported;
            var strIn = PPop3TopSupported ? Resources.POP3_Headers_For + @" " : string.Empty;
            WriteLog(string.Format(Resources.POP3_Headers_Retrieving, strIn, 
                        mintMsgEnCours, this.moPop3Rbx.PPop3MsgCount, GenUtilC.oclUtilC.ShowSize(mintCurrrentMsgSize)), false, MessageStyle.Normal);
            if (PPop3TopSupported)
                Pop3_RetrieveMessageHdrs();
            else
                Pop3_RetrieveMessage();
            return true;
        }

        /// <summary>
        /// Decides whether a known message is due for deletion. DATE_DeleteImm means due now with 0
        /// days left. With PintDaysBeforeDeleteMsg above 0, days left are the limit minus the
        /// rounded age, floored at 0, and the message is due once first-seen plus the limit lies in
        /// the past. Example: limit 7, seen 5.4 days ago gives 2 days left and not due. Without a
        /// limit or date it returns false with -1.
        /// </summary>
        private bool DeleteMsgNow(DateTime? datCurrentMsgFirstSeen, out int intWillBeDeletedInDays)
        {
            if (datCurrentMsgFirstSeen.HasValue && datCurrentMsgFirstSeen.Value == oclIncMsgID.DATE_DeleteImm)
            {
                if (this.moPmgConfig.POptions.PfDebug)
                    this.WriteLog(Resources.GEN_Error + Resources.GEN_Debug + @"Message should have been deleted in previous session", 
                                    false, MessageStyle.Critical);
                intWillBeDeletedInDays = 0;
                return true;
            }

            int intDeleteMessageDays = this.moPop3Account.PintDaysBeforeDeleteMsg;
            
            if (intDeleteMessageDays > 0 && datCurrentMsgFirstSeen.HasValue)
            {
                var fDateDiff = DateTime.Now - datCurrentMsgFirstSeen.Value;

                int intDaysLeft = Convert.ToInt32(Math.Round(fDateDiff.TotalDays));
                intWillBeDeletedInDays = intDeleteMessageDays - intDaysLeft;
                if (intWillBeDeletedInDays < 0)
                    intWillBeDeletedInDays = 0;

                return (datCurrentMsgFirstSeen.Value + new TimeSpan(intDeleteMessageDays, 0, 0, 0) < DateTime.Now);
            }
            else
            {
                intWillBeDeletedInDays = -1;
                return false;
            }

        }

        /// <summary>
        /// Logs the too-big error for the limit that applied, adds the remaining days when
        /// positive, and adds the size to the session total. Nothing happens on reconnects, where
        /// mfNotifyAlreadyDownloaded is false.
        /// </summary>
        private void TooBigMsg_WriteLog(int intDelInDays, int intSize)
        {
            if (!mfNotifyAlreadyDownloaded)
                return;

            string  strMsg = string.Empty;
            MessageStyle    nStyle = MessageStyle.Critical;
            switch (mSizeLimitApplied)
            {
                case SizeLimit.ByPop3Property:
                    strMsg = Resources.GEN_Error + string.Format(Resources.POP3_TooBig_Pop3AccountProperty, 
                                                mintMsgEnCours, moPop3Rbx.PPop3MsgCount, 
                                                GenUtilC.oclUtilC.ShowSize(intSize),
                                                GenUtilC.oclUtilC.ShowSize(moPop3Account.PintIncomingSizeLimit_kB * 1024));
                    nStyle = MessageStyle.Critical;
                    break;

                case SizeLimit.BySmtpServerLimit:
                    strMsg = Resources.GEN_Error + string.Format(Resources.POP3_TooBig_SmtpServerLimit, mintMsgEnCours, 
                                                moPop3Rbx.PPop3MsgCount, 
                                                GenUtilC.oclUtilC.ShowSize(intSize),
                                                GenUtilC.oclUtilC.ShowSize(moPmgConfig.PInternalMailServer.PintMaxMsgSize));
                    nStyle = MessageStyle.Critical;
                    break;
                default:
                    strMsg = Resources.GEN_Error + string.Format(Resources.POP3_TooBig_UnknownReason,
                                                mintMsgEnCours, moPop3Rbx.PPop3MsgCount,
                                                GenUtilC.oclUtilC.ShowSize(intSize));
                    nStyle = MessageStyle.Critical;
                    break;
            }

            if (intDelInDays > 0)
                strMsg += string.Format(Resources.POP3_TooBig_WillBeDeletedIn, intDelInDays);
            else
                strMsg = strMsg + @")";

            WriteLog(strMsg, false, nStyle);

            this.moPop3Downloads.MMsgTooBigSizeAdd(intSize);
        }
        
		/// <summary>
		/// Leaves the current account. When the session is missing or idle, or no disconnect is
		/// wanted, it writes the collected IDs and goes to the next account, or finishes when a
		/// stop was requested. When the session is still active it disconnects, and
		/// moPop3_EPop3DisconnectDone calls back here. Outside a connection phase the task is
		/// finished. The error flag is raised only for accounts without PNoWarn.
		/// </summary>
		private void AbortCurrentAccount(bool fSetErrFlag, bool fDeleteOldMsgIDs, bool fDisconnectIfNecessary)
		{
			if (fSetErrFlag && !this.moPop3Account.PNoWarn)
				this.moPop3Downloads.PPop3ErrorOccurred = true;

            if (this.moPop3Rbx == null || this.moPop3Rbx.PPop3State == oclVBPop3AccountRebex.Pop3State.Idle || !fDisconnectIfNecessary)
			{
				this.mfConnectedToPop3 = false;
			    if (this.moPop3Downloads.PConnectionInProgress)
			    {
                    // IDs are written before the next account starts; fDeleteOldMsgIDs replaces
                    // the stored list instead of merging into it.
                    this.MsgIDsCollectionUpdate(fDeleteOldMsgIDs);

                    this.moPop3Downloads.MInitCountdown(false);

			        if (this.mfFinishTaskNow)
			            FinishTask("FinishtaskNow.AbortCurrentAccount.ConnectionInProgress");
			        else
			            this.GotoNextPop3Account();
			    }
			    else
			    {
                    if (this.mfConnectedToPop3 && this.moPop3Rbx != null)
                    {
                        this.Pop3_Disconnect();
                        this.mfConnectedToPop3 = false;
                        if (this.mfFinishTaskNow)
                            FinishTask("FinishtaskNow.AbortCurrentAccount.!ConnectionInProgress & ConnectedToPop3");
                    }
                    else
                    {
                        this.moPop3Downloads.MInitCountdown(false);
                        FinishTask("FinishtaskNow.AbortCurrentAccount.!ConnectionInProgress & !ConnectedToPop3");
                    }
			    }
			}
			else
			{
			    this.Pop3_Disconnect();
			}
		}


        /// <summary>
        /// Records a message ID for this session after cleaning it; empty IDs are ignored and a
        /// missing first-seen date becomes now. The first entry for an ID is kept and later calls
        /// for the same ID are ignored.
        /// </summary>
        private void UpdateMsgIdNewSection(string strMsgID, DateTime? datFirstSeen,
                                           bool fMsgTooBig, int intMsgSize)
        {
            strMsgID = oclIncMsgID.CleanMsgID(strMsgID);
            if (string.IsNullOrEmpty(strMsgID))
                return;

            if (!datFirstSeen.HasValue)
                datFirstSeen = DateTime.Now;

            var oItem = new oclIncMsgID(strMsgID);
            oItem.PFirstSeen    = datFirstSeen.Value;
            oItem.PTooBig       = fMsgTooBig;
            oItem.PMsgSize      = intMsgSize;

            if (!this.mMsgIDsNewSection.ContainsKey(strMsgID))
                this.mMsgIDsNewSection.Add(strMsgID, oItem);
        }

        /// <summary>
        /// Writes this session's IDs to the account's stored list. With fDeleteOld the stored list
        /// is cleared and rebuilt from this session only, leaving out entries flagged
        /// DATE_DeleteImm, so IDs not seen in this session disappear. Otherwise entries are merged.
        /// Saving is enabled when anything changed; with no session IDs at all nothing happens,
        /// even with fDeleteOld.
        /// </summary>
        private void MsgIDsCollectionUpdate(bool fDeleteOld)
        {
            if (this.mMsgIDsNewSection == null ||
                this.mMsgIDsNewSection.Count == 0)
                return;

            bool fNewID = false;

            if (fDeleteOld)
            {
                var     fPop3AccHasTempMsgSection = this.moPop3AccountTemp.PHasMsgIDs;

                this.moPop3AccountTemp.MClearMsgIDs();

                {
                    foreach (var oItem in this.mMsgIDsNewSection)
                    {
                        if (oItem.Value.PFirstSeen != oclIncMsgID.DATE_DeleteImm)
                            this.moPop3AccountTemp.MAddMsgIdToCollection(oItem.Key, oItem.Value);
                    }
                    // A rebuild counts as a change when the old list had entries or this session
                    // added any.
                    fNewID = (fPop3AccHasTempMsgSection || (this.mMsgIDsNewSection.Count > 0));
                }
            }
            else
            {
                if (this.mMsgIDsNewSection.Count > 0)
                foreach (var strMsgID in this.mMsgIDsNewSection)
                    fNewID |= this.moPop3AccountTemp.MAddMsgIdToCollection(strMsgID.Key, strMsgID.Value);
            }

            if (fNewID)
                this.moPop3Downloads.MWriteMsgIDsEnable();
        }

        /// <summary>
        /// Starts a header-only read; setting the last-progress time 2 seconds back makes the first
        /// status update due at once.
        /// </summary>
        private void Pop3_RetrieveMessageHdrs()
        {
            this.mtimeLastProgress = DateTime.Now.AddSeconds(-PROGRESS_UpdateRate_seconds);
            this.mfHdrDownload = true;

            string  strErrMsg = string.Empty;
            if (! this.moPop3Rbx.M_GetMsgHeaders(this.mintMsgEnCours, ref strErrMsg))
                this.moPop3_EGetMsgHeadersDone(false, strErrMsg, false);
        }

        /// <summary>
        /// After the headers arrive, AnalyzeMsgHeader routes the message. With recipients, a
        /// too-big message gets its notice once, and a normal one passes the header-only content
        /// check and is then downloaded. Without recipients SMTP_SendNormal logs and finishes it.
        /// On failure reconnect flags are set, and a timeout, an idle session or a protocol
        /// violation requests a refresh reconnect.
        /// </summary>
        private void moPop3_EGetMsgHeadersDone(bool fOK, string strErrMsg, bool fTimeOut)
        {
            string          strLogStatus = string.Empty;
            try
            {
                System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

                if (fOK)
                {
                    this.moPop3Downloads.MInitCountdown();

                    strLogStatus = "Call AnalyzeMsgHeader";
                    if (this.AnalyzeMsgHeader())
                    {
                        this.Pop3_Done_GetSendersIP();
                        if (this.mfMsgTooBig)
                        {
                            if (this.mfDejaVuTooBig)
                            {
                                this.GotoNextItemQ();
                            }
                            else
                            {
                                this.mfDontDelete = true;
                                strLogStatus = "call SendTooBigNotify";

                                // True means SMTP started and will reach SMTP_Done; on false
                                // SMTP_Done runs here unless SMTP still owns the flow.
                                if (!this.SMTP_PrepTooBig(true))
                                {
                                    if (this.mfSmtpTakesCare)
                                    {
                                        if (this.moPmgConfig.POptions.PfDebug)
                                            this.WriteLog(MsgType.Normal, Resources.GEN_Debug + @"Send TooBig msg (first time): SMTP_PrepTooBig failed.", 
                                                        false, MessageStyle.Gray);
                                    }
                                    else
                                    {
                                        this.SMTP_Done();
                                    }
                                }
                            }

                        }
                        else
                        {
                            // content check, Pre SMTP is relevant for header download only
                            bool fDontDownload = false;
                            // An intercepting rule that started SMTP returns true; SMTP handles
                            // the rest of this message.
                            if (this.ContentCheckIntercept(true, ref fDontDownload))
                            {
                                this.mfDeleteOldMsgIDs |= (this.mintMsgEnCours == this.moPop3Rbx.PPop3MsgCount);
                            }
                            else if (fDontDownload)
                            {
                                this.mfDeleteOldMsgIDs |= (this.mintMsgEnCours == this.moPop3Rbx.PPop3MsgCount);
                                strLogStatus = @"GotoNextItem/NoDownload-ContCheckHeaders";

                                // The rule says not to download: the message is deleted or left
                                // without reading its body.
                                this.Pop3_Done_GotoNext(!this.mfDontDelete, "H1");
                            }
                            else
                            {
                                this.Pop3_RetrieveMessage();
                            }
                        }
                    }
                    else
                    {
                        strLogStatus = @"H1";
                        this.SMTP_SendNormal(strLogStatus);
                    }
                }
                else
                {
                    this.moPop3AccountTemp.PErrInPevisousSession = true;
                    this.moPop3Downloads.PShouldReconnect = true;
                    this.moPop3Downloads.PPop3ErrorOccurred = true;

                    // did we get a time out?
                    if (fTimeOut || this.moPop3Rbx.PPop3State == oclVBPop3AccountRebex.Pop3State.Idle)
                    {
                        this.WriteLog(Resources.GEN_Error + Resources.POP3_ErrHeaderDownload + @" " + Resources.POP3_ConnectionLost +
                                    @" " + string.Format(Resources.POP3_GoToNexeMsg, strErrMsg), false, MessageStyle.Critical);
                        this.ovRefreshPop3ConnectionThenProcessNextMessage = true;
                        this.GotoNextItemQ();
                    }
                    else
                    { 
                        this.WriteLog(Resources.GEN_Error + Resources.POP3_ErrHeaderDownload + @" " + Resources.POP3_ConnectionLost +
                                @" " + string.Format(Resources.POP3_GoToNexeMsg, strErrMsg), false, MessageStyle.Critical);
                        if (this.IsServerProtocolViolation(strErrMsg, this.moPop3Rbx.PPop3State))
                        {
                            this.ovRefreshPop3ConnectionThenProcessNextMessage = true;
                            this.BadMsgIDsAdd(this.mstrCurrentMsgUID);
                        }

                        this.GotoNextItemQ();
                    }

                }
            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error + string.Format(@"while downloading message headers from POP3 server. Unexpected error: {0}",
                                                                oclUtilC.RemoveAllCrLf(ex.Message)), false, oclServiceMessage.MessageStyle.Critical);
                this.GotoNextItemQ();
            }
        }

        /// <summary>
        /// Starts the full download. The message is written to the session temp file only when
        /// something needs it on disk: saving to folder, a virus check or a spam check; otherwise
        /// mstrSave2File stays empty. The result arrives in moPop3_EGetMsgDone.
        /// </summary>
        private void Pop3_RetrieveMessage()
        {
            this.mtimeLastProgress = DateTime.Now.AddSeconds(-PROGRESS_UpdateRate_seconds);
            this.mfHdrDownload = false;

            this.mtmpFName = this.moPop3DownloadParms.PtmpFName4Session;
            this.mstrSave2File = string.Empty;
            if (this.moPop3Account.PSave2Folder)
            {
                this.mstrSave2File = this.mtmpFName;
            }
            string  strReason;
            if (this.mstrSave2File == string.Empty)
                if (this.moVCheckEC.M_ShouldDoVCheck4Msg(this.mintCurrrentMsgSize, this.moPop3Account, out strReason))
                {
                    this.mstrSave2File = this.mtmpFName;
                }

            bool    fSizeLimitApplied4SpamAss;
            if (this.mstrSave2File == string.Empty)
                if (this.moPmgConfig.PRules.PSpamAssassin.M_SpamCheckThisMessage(this.mintCurrrentMsgSize, this.moPop3Account,
                                                        out fSizeLimitApplied4SpamAss))
                {
                    this.mstrSave2File = this.mtmpFName;
                }

            this.mtmpFNameOrigLabel = (this.mstrSave2File == string.Empty) ?
                                        string.Empty :
                                        string.Format(" / Temp file: {0}", 
                                            Path.GetFileName(this.mstrSave2File));

            string strErrMsg = string.Empty;

            if (this.moPop3Rbx.M_GetMsg(this.mintMsgEnCours, this.mstrSave2File,
                                    GenUtilC.oclUtilC.ConstructAppVersionNumber() + this.moPmgConfig.PLicensePmg.P_ShortLicKey,
                                    GenUtilC.oclInetMail.DateRFC822(DateTime.Now), ref strErrMsg) != true)
            {
                this.moPop3_EGetMsgDone(false, strErrMsg, false);
            }
        }

        /// <summary>
        /// After a full download the headers are analysed here unless TOP already read them; then
        /// the message is saved, virus-checked, content-checked and sent. A true result from
        /// VCheckMsgDeleted or ContentCheckIntercept means SMTP now runs; fGetNext means skip
        /// forwarding and delete or leave the message.
        /// </summary>
        private void moPop3_EGetMsgDone(bool fOK, string strErrMsg, bool fTimeOut)
        {
            try
            {
                System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

                if (fOK)
                {
                    this.mfDeleteOldMsgIDs |= (this.mintMsgEnCours == this.moPop3Rbx.PPop3MsgCount);

                    bool    fAnalyzeOk;
                    if (this.moPop3Account.PfTopSupported)
                        fAnalyzeOk = true;
                    else
                        fAnalyzeOk = AnalyzeMsgHeader();
                    this.WriteStatus(string.Format(@"Incoming done: {0}", 
                                        GenUtilC.oclUtilC.ShowSize(this.moPop3Rbx.get_PPop3MsgSize(this.mintMsgEnCours))));
                    if (fAnalyzeOk)
                    {
                        GetMsgDone_GetIt();
                        bool fGetNext = false;
                        if (!this.moVCheckEC.VCheckMsgDeleted(ref fGetNext))
                            if (!this.ContentCheckIntercept(false, ref fGetNext))
                            {
                                if (fGetNext)
                                    this.Pop3_Done_GotoNext(!this.mfDontDelete, "M1");
                                else
                                {
                                    SMTP_SendNormal("M2");
                                }
                            }
                    }
                    else
                    {
                        // No recipients or a failed analysis; SMTP_SendNormal still logs the
                        // message and finishes it.
                        SMTP_SendNormal("M3");
                    }
                }
                else
                {
                    this.moPop3AccountTemp.PErrInPevisousSession = true;
                    this.moPop3Downloads.PShouldReconnect = true;
                    this.moPop3Downloads.PPop3ErrorOccurred = true;
                    string strErrHint = Resources.GEN_Error +
                                        string.Format("after downloading {0}/{1} from POP3 server.",
                                        GenUtilC.oclUtilC.ShowSize(this.mintAlreadyDownloaded), GenUtilC.oclUtilC.ShowSize(this.mintCurrrentMsgSize));
                    // did we get a time out?
                    if (fTimeOut || this.moPop3Rbx.PPop3State == oclVBPop3AccountRebex.Pop3State.Idle)
                    {
                        this.WriteLog(strErrHint + @" " +
                            string.Format("Lost connection. We reconnect, then try to download the next message. ({0})", strErrMsg),
                                        false, MessageStyle.Critical);
                        this.ovRefreshPop3ConnectionThenProcessNextMessage = true;
                        GotoNextItemQ();
                    }
                    else
                    {
                        WriteLog(strErrHint + @" " +
                                string.Format("Trying next message. ({0}, {1})", strErrMsg, 
                                                this.moPop3Rbx.PPop3State),
                                                false, MessageStyle.Critical);
                        if (IsServerProtocolViolation(strErrMsg, this.moPop3Rbx.PPop3State))
                        {
                            // The connection is refreshed before the next message, and this UID
                            // is skipped on the reconnect.
                            this.ovRefreshPop3ConnectionThenProcessNextMessage = true;
                            this.BadMsgIDsAdd(this.mstrCurrentMsgUID);
                            GotoNextItemQ();
                        }
                        else
                            GotoNextItemQ();
                    }
                }

            }
            catch (Exception ex)
            {
                string  strErrHint = Resources.GEN_Error +
                        string.Format("after downloading {0}/{1} from POP3 server.", GenUtilC.oclUtilC.ShowSize(this.mintAlreadyDownloaded),
                                                                    GenUtilC.oclUtilC.ShowSize(this.mintCurrrentMsgSize));
                WriteLog(strErrHint + @" " +
                            string.Format("Unexpected error. Going to next item (Exception: {0})", 
                                                        oclUtilC.RemoveAllCrLf(ex.Message)),
                                            false, MessageStyle.Critical);
                GotoNextItemQ();
            }
        }

        /// <summary>
        /// Reads sender, subject and address headers from the header-only or full message, decides
        /// whether it was already downloaded (by Message-ID without UIDL), computes routing through
        /// oclRoutingLogic.CalcExchDestination, filters sender notices already sent today, picks
        /// the subject prefix and records IDs. Returns true when at least one destination exists.
        /// strInterimStateInfoHelp names the last step reached, for the error log.
        /// </summary>
        private bool AnalyzeMsgHeader()
        {
            string      strInterimStateInfoHelp = string.Empty;
            try
            {
                string strDontDeliverTo = string.Empty;
                int intDestCount = 0;

                strInterimStateInfoHelp = "10";
                this.mstrFrom4Log = this.moPop3Rbx.get_PIncFrom(this.mfHdrDownload, 0, oclVBPop3AccountRebex.MailAddressField.Email);
                this.mstrCleanSubject = this.moPop3Rbx.get_PIncSubject(this.mfHdrDownload);
                strInterimStateInfoHelp = "20";
                string strToAddr = string.Empty;
                string strCcAddr = string.Empty;
                moPop3Rbx.M_GetAddressingHeaders(this.mfHdrDownload, this.moPmgConfig.PPop3Accounts.PfUseResentToHeader, ref strToAddr,
                                                ref this.mstrTo4Log, ref strCcAddr, ref this.mstrCc4Log);

                strInterimStateInfoHelp = "30";
                string strMessageID = this.moPop3Rbx.get_PIncMessageID(this.mfHdrDownload);

                if (!this.moPop3Rbx.PSupportsUIDL)
                {
                    this.mstrCurrentMsgUID = strMessageID;
                    bool            fPreIDExists = false;
                    this.mfAlreadyDownloaded = this.moPop3AccountTemp.MMsgIDinOldSection(this.mstrCurrentMsgUID,
                                out this.mdatCurrentMsgFirstSeen, out fPreIDExists);
                    // Without UIDL, a found Message-ID counts as new again when the lookup flags
                    // its stored entry, except for too-big messages.
                    if (this.mfAlreadyDownloaded && fPreIDExists && !this.mfMsgTooBig)
                        this.mfAlreadyDownloaded = false;
                }

                strInterimStateInfoHelp = "40";
                    if (!this.mfAlreadyDownloaded)
                    {
                        // Address lists longer than 800 characters are cut and end with '...' in
                        // the log.
                        const int iMaxMsgLen = 800;
                        WriteLog(MsgType.Normal, string.Format(Resources.POP3_Route_MailFrom, this.mstrFrom4Log), false, MessageStyle.Normal);
                        string  strRcptTo = string.Empty;
                        if (!string.IsNullOrEmpty(strToAddr))
                            strRcptTo = string.Format(Resources.POP3_Route_RcptTo, strToAddr,
                                                this.mstrTo4Log.Length > iMaxMsgLen
                                                    ? this.mstrTo4Log.Substring(0, iMaxMsgLen) + "..."
                                                    : this.mstrTo4Log);

                        if (!string.IsNullOrEmpty(strCcAddr))
                        {
                            if (!string.IsNullOrEmpty(strRcptTo))
                                strRcptTo += DELIM_AddrList;
                            strRcptTo += string.Format(Resources.POP3_Route_RcptTo, strCcAddr,
                                                this.mstrCc4Log.Length > iMaxMsgLen
                                                    ? this.mstrCc4Log.Substring(0, iMaxMsgLen) + "..."
                                                    : this.mstrCc4Log);
                        }


                        WriteLog(MsgType.Normal, strRcptTo, false, MessageStyle.Normal);
                        WriteLog(MsgType.Normal, string.Format(Resources.POP3_Route_Subject, this.mstrCleanSubject), false, MessageStyle.Normal);
                        // A UID that caused a protocol violation earlier in this account visit is
                        // left on the server for the next session.
                        if (BadMsgIDsContain(this.mstrCurrentMsgUID))
                        {
                            this.WriteLog(MsgType.Normal, "Download of this message will be retried in next download session", false, oclServiceMessage.MessageStyle.Important);
                            this.mfDontDelete = true;
                            return false;
                        }
                        strInterimStateInfoHelp = "Warn4TooMany";
                        this.AnalyzeMsgHeader_Warn4TooManyToCc(this.moPop3Rbx.get_PIncToCount(this.mfHdrDownload), @"To");
                        this.AnalyzeMsgHeader_Warn4TooManyToCc(this.moPop3Rbx.get_PIncCcCount(this.mfHdrDownload), @"Cc");
                        strInterimStateInfoHelp = @"CalcExchDest";

                        bool    fTooManyDest;
                        int     intMaxDest;
                        
                        // Fills the routing fields (recipients, tag, unknown and left-company
                        // lists, dont-delete, non-routed flag) through out parameters; the DejaVu
                        // delegates let it detect duplicate delivery across the session.
                        oclRoutingLogic.CalcExchDestination(
                            this.moPop3DownloadParms.PTaskNumber,
                                            this.moPmgConfig.POptions, this.moPmgConfig.PRecipients, this.moPop3Account,
                                            this.moPmgConfig.PPop3Accounts, this.moPop3Rbx, this.mfHdrDownload,
                                            this.mstrCleanSubject, this.mintCurrrentMsgSize,
                                            out this.mstrNewToHdrForLog, out this.mstrRStratTo, out this.marrUnknownInDomain,
                                            out this.marrLeftCompany, out intDestCount, out this.mfDontDelete,
                                            out this.marrRouteTo, strMessageID, out strDontDeliverTo,
                                            out fTooManyDest, out intMaxDest, out this.mfCntNonRouted,
                                            new oclRoutingLogic.DejaVuGet(this.moPop3Downloads.PDejaVu.MGet),
                                            new oclRoutingLogic.DejaVuAdd(this.moPop3Downloads.PDejaVu.MAdd));

                        if (fTooManyDest)
                        {
                            WriteLog(MsgType.Normal, Resources.GEN_Error +
                                                        string.Format(Resources.POP3_Route_TooManyDest, intMaxDest),
                                                    false, MessageStyle.Important);
                        }
                    }
                strInterimStateInfoHelp = "60";
                if (intDestCount > 0)
                {
                    if (this.mfMsgTooBig)
                    {
                        // The first sighting of a too-big UID logs that a notice is sent; later
                        // sightings log that no further notice follows.
                        if (this.marrDejaVuTooBig.Contains(this.mstrCurrentMsgUID))
                            this.mfDejaVuTooBig = true;
                        else
                        {
                            this.marrDejaVuTooBig.Add(this.mstrCurrentMsgUID);
                        }

                        var strMsg = ((this.mfDejaVuTooBig) ? Resources.POP3_Route_TooBigNotifNoMore 
                                            : Resources.POP3_Route_TooBigNotif) + 
                                            string.Format(Resources.POP3_Route_TooBigTo, this.mstrNewToHdrForLog, this.mstrRStratTo);
                        WriteLog(strMsg, false, MessageStyle.Normal);
                    }
                }
                else if (!this.mfAlreadyDownloaded && string.IsNullOrEmpty(strDontDeliverTo))
                {
                    // The 'excluded by routing' line is skipped when the only outcome is a bounce
                    // for unknown or left-company addresses on an account set to bounce only.
                    if ((this.marrUnknownInDomain == null || this.marrUnknownInDomain.Count == 0 || !this.moPop3Account.PfUnknownInDomainSendBounceMsgOnly) &&
                        (this.marrLeftCompany == null || this.marrLeftCompany.Count == 0 || !this.moPop3Account.PfLeftCompanyBounceOnly))
                    {
                        this.WriteLog(string.Format(@"Item not downloaded (excluded by routing criteria) ({0})", this.mstrRStratTo), false, MessageStyle.Normal);
                    }
                }
                strInterimStateInfoHelp = "70";
                // Subject prefix: the unknown-in-domain prefix for the Unroutable and
                // PassThroughUnknown tags, the unroutable prefix otherwise; the blocks below may
                // replace it.
                if (string.Equals(this.mstrRStratTo, RoutingStrategyTags.Unroutable, StringComparison.CurrentCulture))
                    this.mstrPrefixUnroutableEtc = this.moPmgConfig.PPop3Accounts.PPrefixUnknownInDomain;
                else if (string.Equals(this.mstrRStratTo, RoutingStrategyTags.PassThroughUnknown, StringComparison.CurrentCulture))
                    this.mstrPrefixUnroutableEtc = this.moPmgConfig.PPop3Accounts.PPrefixUnknownInDomain;
                else
                    this.mstrPrefixUnroutableEtc = this.moPmgConfig.PPop3Accounts.PPrefixUnroutable;
                strInterimStateInfoHelp = "80";

                string  strSenderAddress = oclRoutingLogic.BounceMsgGetDestination(this.moPop3Rbx, this.mfHdrDownload);
                if (this.marrUnknownInDomain != null && this.marrUnknownInDomain.Count > 0)
                {
                    this.mstrPrefixUnroutableEtc = this.moPmgConfig.PPop3Accounts.PPrefixUnknownInDomain;

                    bool    fEntryModified = false;
                    // Addresses whose sender already got this notice today are blanked and then
                    // removed in one pass after the loop, so indexes stay valid during it.
                    for (int i = 0; i < this.marrUnknownInDomain.Count; i++)
                    {
                        string  strAddress = this.marrUnknownInDomain[i];
                        if (!this.moPmgConfig.PServiceData.PBounceMsgs.M_ShouldSend(strSenderAddress, 
                                                oclBounceMsg.Reason.UnknownInDomain, strAddress))
                        {
                            if (this.moPmgConfig.POptions.PfDebug)
                                this.WriteLog(Resources.GEN_Debug + Resources.GEN_No + @" " +
                                string.Format(Resources.POP3_NotifUnknownInDomain, strSenderAddress, strAddress) + @" " +
                                Resources.GEN_AlreadyDoneToday, false, oclServiceMessage.MessageStyle.Gray);
                            this.marrUnknownInDomain[i] = string.Empty;
                            fEntryModified = true;
                        }
                    }
                    if (fEntryModified)
                        this.marrUnknownInDomain.RemoveAll(st => string.IsNullOrEmpty(st));
                }

                strInterimStateInfoHelp = "90";
                if (this.marrUnknownInDomain != null && this.marrUnknownInDomain.Count > 0)
                    this.WriteLog(MsgType.Normal, string.Format(Resources.POP3_NotifUnknownInDomain, strSenderAddress, 
                                    string.Join(oclPop3Download.DELIM_AddrList, this.marrUnknownInDomain.ToArray())),
                                    false, MessageStyle.Normal);

                if (this.marrLeftCompany != null && this.marrLeftCompany.Count > 0)
                {
                    this.mstrPrefixUnroutableEtc = this.moPmgConfig.PPop3Accounts.PPrefixLeftCompany;
                    bool fEntryModified = false;
                    for (int i = 0; i < this.marrLeftCompany.Count; i++)
                    {
                        string strAddress = this.marrLeftCompany[i];
                        if (!this.moPmgConfig.PServiceData.PBounceMsgs.M_ShouldSend(strSenderAddress,
                                                    oclBounceMsg.Reason.LeftCompany, strAddress))
                        {
                            if (this.moPmgConfig.POptions.PfDebug)
                                this.WriteLog(Resources.GEN_Debug + "No " + string.Format(Resources.POP3NotifLeftCompany,
                                    strSenderAddress, this.moPmgConfig.PRules.P_LabelLeftOrgList, strAddress) + " Already done today.", false, MessageStyle.Gray);
                            this.marrLeftCompany[i] = string.Empty;
                            fEntryModified = true;
                        }
                    }

                    if (fEntryModified)
                    {
                        this.marrLeftCompany.RemoveAll(st => string.IsNullOrEmpty(st));
                    }
                }
                strInterimStateInfoHelp = "100";
                if (this.marrLeftCompany != null && this.marrLeftCompany.Count > 0)
                {
                    WriteLog(string.Format(Resources.POP3NotifLeftCompany,
                             strSenderAddress, this.moPmgConfig.PRules.P_LabelLeftOrgList, string.Join(oclPop3Download.DELIM_AddrList, this.marrLeftCompany.ToArray())),  
                             false, MessageStyle.Normal);
                }
                // Duplicate delivery: the ID is recorded when something was delivered or the
                // message stays on the server, and mfDejaVu later suppresses the spam log entry.
                if (!string.IsNullOrEmpty(strDontDeliverTo))
                {
                    this.WriteLog(string.Format(@"No duplicate message delivery for: {0}", strDontDeliverTo), false, MessageStyle.Normal);
                    if (intDestCount != 0 || mfDontDelete)
                        this.UpdateMsgIdNewSection(this.mstrCurrentMsgUID, this.mdatCurrentMsgFirstSeen, this.mfMsgTooBig, this.mintCurrrentMsgSize);
                    this.mfDejaVu = true;
                }
                strInterimStateInfoHelp = "110";
                // A known message may be due for deletion, which overrides the routing's
                // dont-delete decision.
                if (this.mfAlreadyDownloaded)
                {
                    if (this.DeleteMsgNow(this.mdatCurrentMsgFirstSeen, out this.mintWillBeDeletedInDays))
                    {
                        this.mfDontDelete = false;
                    }
                    this.UpdateMsgIdNewSection(this.mstrCurrentMsgUID, this.mdatCurrentMsgFirstSeen, this.mfMsgTooBig, this.mintCurrrentMsgSize);
                    if (this.mfMsgTooBig)
                    {
                        TooBigMsg_WriteLog(this.mintWillBeDeletedInDays, this.mintCurrrentMsgSize);
                    }

                    this.mNotDownloadedMsgLog.MNotDownloadMsg(this, this.mfMsgTooBig, this.mfHdrDownload, this.mfAlreadyDownloaded);
                }
                else if (this.mfMsgTooBig)
                {
                    // A new too-big message reports the account's full deletion period.
                    this.TooBigMsg_WriteLog(this.moPop3Account.PintDaysBeforeDeleteMsg, this.mintCurrrentMsgSize);
                }

                return intDestCount > 0;
            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error + string.Format(@"Analyze MsgHeader ({0}): {1}", strInterimStateInfoHelp, oclUtilC.RemoveAllCrLf(ex.Message)), false,
                    oclServiceMessage.MessageStyle.Critical);
                // After an error the message is neither recorded nor deleted, so it is tried again
                // next session.
                this.mfWriteToNewSection = false;
                this.mfDontDelete = true;
                this.moPop3Downloads.PGenErrorOccurred = true;
                
                return false;
            }
        }

        /// <summary>
        /// Warns when a header holds more than 2001 addresses: 2001 passes, 2002 is logged; the
        /// text states that only the first 2000 are used.
        /// </summary>
        private void AnalyzeMsgHeader_Warn4TooManyToCc(int intNumberOfAddresses, string strWhich)
        {
            if ((intNumberOfAddresses - 1) > 2000)
            {
                this.WriteLog(Resources.GEN_Error + 
                        string.Format(@"Too many '{0}' destination addresses in message ({1}). Only the first {2} are used.", strWhich, intNumberOfAddresses, 2000),
                    false, oclServiceMessage.MessageStyle.Critical);
                this.moPop3Downloads.PPop3ErrorOccurred = true;
            }
        }

        /// <summary>
        /// Builds the 'not received, too big' notice to marrRouteTo and optionally a bounce to the
        /// sender, then sends the collection to the internal server. Headers are required; without
        /// them it logs and returns false. The POP3 error flag is always set. Returns whether
        /// sending started; the bounce is also queued for outgoing mail only when outgoing handling
        /// is enabled.
        /// </summary>
        private bool SMTP_PrepTooBig(bool fHdrDownload)
        {
            try
            {
                this.moPop3Downloads.PPop3ErrorOccurred = true;
                
                if (!fHdrDownload)
                {
                    WriteLog(Resources.GEN_Error + @" - Cannot send notifications and bounce messages for oversized messages if the POP3 Account does not support 'Download message headers first'",
                                                                                    false, oclServiceMessage.MessageStyle.Critical);
                    return false;
                }

                var		oMail = new oclTemplate(this.moPmgConfig.PConfig, oclTemplate.TemplateType.NotReceivedTooBig);
                string  strMsgText = oMail.PText;

                this.moPop3Rbx.M_MsgClear();
                int iMsg = this.moPop3Rbx.M_MsgAdd(@"<>", string.Join(@",", this.marrRouteTo.ToArray()));

                this.moPop3Rbx.M_MsgSetFrom(iMsg, this.moPmgConfig.POptions.PLogging.PLogMsgFromAddr);

                this.TemplateCheckError(oMail);
                string      strSubject = oMail.PSubjectPrefix;

                if (this.mfCntNonRouted)
                    strSubject += string.Format(@"[{0}] ", this.mstrPrefixUnroutableEtc);

                string strCleanSubject = fHdrDownload ?
										     this.moPop3Rbx.get_PIncSubject(true) : oMail.PPrefix1;

                this.moPop3Rbx.M_MsgSetTo(iMsg, string.Join(@",", this.marrRouteTo.ToArray()));
                this.moPop3Rbx.M_MsgSetSubject(iMsg, strSubject + strCleanSubject);

                strMsgText = strMsgText.ReplaceCaseInsensitive(@"%Pop3Server%", this.moPop3Rbx.PPop3Host);
                strMsgText = strMsgText.ReplaceCaseInsensitive(@"%Pop3UserName%", this.moPop3Rbx.PPop3User);
                strMsgText = strMsgText.ReplaceCaseInsensitive(@"%MessageSize%", oclUtilC.ShowSize(this.mintCurrrentMsgSize));
                strMsgText = strMsgText.ReplaceCaseInsensitive(@"%SizeLimit%", this.IncomingSizeLimitDisplay());


                // With age-based deletion the 'WillBeDeleted' template section is kept and filled
                // with the configured days; otherwise that section is removed.
                int intDeleteMessageDays = this.moPop3Account.PintDaysBeforeDeleteMsg;
                if (intDeleteMessageDays > 0)
                {
                    strMsgText = oclTemplate.SectionInText(strMsgText, "WillBeDeleted", true);
                    strMsgText = strMsgText.ReplaceCaseInsensitive(@"%DeletedInDays%", intDeleteMessageDays.ToString());
                }
                else
                {
                    strMsgText = oclTemplate.SectionInText(strMsgText, "WillBeDeleted", false);
                    strMsgText = strMsgText.ReplaceCaseInsensitive(@"%DeletedInDays%", @"");
                }


                if (fHdrDownload)
                {
                    strMsgText = strMsgText.ReplaceCaseInsensitive(@"%MessageHeaders%", @"Received: " +
                                        ConstructReceivedHeader() + Environment.NewLine +
                                        this.moPop3Rbx.get_PIncMsgHeaderText(fHdrDownload));
                }
                else
                {
                    strMsgText = strMsgText.ReplaceCaseInsensitive(@"%MessageHeaders%",
                                Resources.GEN_NotAvailable + @" (POP3 server does not support the 'TOP n' command)");
                }

                this.moPop3Rbx.M_MsgSetBody(iMsg, strMsgText);

                if (this.moPop3Account.PfTooBigSendBounceMsg)
                {
                    bool    fHeadersMissing;
                    iMsg = this.SMTP_PrepBounce(this.marrRouteTo, oclBounceMsg.Reason.TooBig, out fHeadersMissing);

                    if (iMsg >= 0)
                    {
                        string strBounceMsgDest = oclRoutingLogic.BounceMsgGetDestination(this.moPop3Rbx, this.mfHdrDownload);
                        WriteLog(string.Format(Resources.POP3_NotifBackToSenderForTooBig, strBounceMsgDest), false, MessageStyle.Normal);
                        
                        if (this.moPmgConfig.POutgoing.P_TakeCareOf || this.moPmgConfig.POutgoing.PAllowSendingOnly)
                        {
                            this.moPop3Downloads.M_PutMsgIntoQoutQ(@"Bounce message", this.moPop3Rbx, iMsg);
                        }
                    }
                    else if (fHeadersMissing)
                    {
                        WriteLog(MsgType.Normal, Resources.POP3_EmptyReturnPath, false, oclServiceMessage.MessageStyle.Important);
                    }
                    else
                    {
                        WriteLog(Resources.GEN_Error + @"- Preparation of bounce message for oversized message failed.",
                                 false, oclServiceMessage.MessageStyle.Critical);
                        this.moPop3Downloads.PPop3ErrorOccurred = true;
                    }
                }

                // deliver/forward to exchange server
                var oRbx = this.moPmgConfig.PInternalMailServer;

                string  strServerResponse = string.Empty;
                this.mfSmtpTakesCare = this.moPop3Rbx.M_SendMsgColl(oRbx.P_strSendIncomingTo, oRbx.P_intSendIncomingToPort, oRbx.P_enumUseSSL,
                                                       oRbx.P_strSmtpLogin, oRbx.P_strSmtpPwd, oRbx.P_enumSmtpAuth, 60,
                                                       ref strServerResponse);

                if (!this.mfSmtpTakesCare)
                {
                    this.WriteLog(Resources.GEN_Error + String.Format(@"Send msgs to server, server response: {0}", strServerResponse), false,
                        oclServiceMessage.MessageStyle.Critical);
                }
                return this.mfSmtpTakesCare;
            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error + string.Format(@"Unexpected error in 'Notify toobig': {0}", GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)), 
                    false, oclServiceMessage.MessageStyle.Critical);
                this.moPop3Downloads.PPop3ErrorOccurred = true;
                this.moPop3Downloads.PGenErrorOccurred = true;
                return false;
            }
        }

        /// <summary>
        /// Always asks to retry with an empty MAIL FROM; only in debug mode is the rejection logged
        /// and flagged as an error.
        /// </summary>
        private void moPop3_ESMTPRejectedMailFrom(string strRecip, string strResp, ref bool fTryWithEmpty)
        {
            System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            if (this.moPmgConfig.POptions.PfDebug)
            {
                WriteLog(Resources.GEN_Debug + Resources.GEN_Error + string.Format("Rejected MAIL FROM address: {0}, server response: {1}", strRecip, strResp), false, MessageStyle.Gray);
                WriteLog(Resources.GEN_Debug + string.Format("Now retrying to send message with empty MAIL FROM address", strRecip, strResp), false, MessageStyle.Gray);
                this.moPop3Downloads.PGenErrorOccurred = true;
                this.moPop3Downloads.PPop3ErrorOccurred = true;

            }
            fTryWithEmpty = true;
        }

        private void moPop3_ESmtpRejectedRecipient(string strRecip, string strResp)
        {
            System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            WriteLog(Resources.GEN_Error + string.Format(Resources.POP3_RejectedRecipient, strRecip, strResp), false, MessageStyle.Critical);
            this.moPop3Downloads.PGenErrorOccurred = true;
            this.moPop3Downloads.PPop3ErrorOccurred = true;
        }

        /// <summary>
        /// Result for one message of a batch; a rejection recognised as spam is logged without
        /// raising the error flags.
        /// </summary>
        private void moPop3_ESendMsgDone(bool fOK, int intNb, string strServerResponse)
        {
            try
            {
                System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

                if (fOK)
                {
                    if (this.moPmgConfig.POptions.PfDebug)
                        WriteLog(Resources.GEN_Debug + String.Format(@"Msg {0} / {1} sent. (MAIL FROM: {2})", intNb + 1, this.moPop3Rbx.PMsgsCount, this.moPop3Rbx.M_MsgGetMailFrom(intNb)), false, MessageStyle.Gray);
                }
                else
                {
                    if (this.moSpamCheckEC.SMTP_RejectedAsSpam(strServerResponse))
                    {
                        WriteLog(string.Format(Resources.POP3_RejectedAsSpamByInternalMailSrv, intNb + 1, this.moPop3Rbx.PMsgsCount, strServerResponse),
                            false, MessageStyle.Normal);
                    }
                    else
                    {
                        WriteLog(Resources.GEN_Error + string.Format(Resources.POP3_RejectedByInternalMailSrv, intNb + 1, this.moPop3Rbx.PMsgsCount, strServerResponse),
                            false, MessageStyle.Critical);
                        this.moPop3Downloads.PGenErrorOccurred = true;
                        this.moPop3Downloads.PPop3ErrorOccurred = true;
                    }
                }

            }
            catch (Exception ex)
            {
                WriteLog(Resources.GEN_Error + string.Format("sending message to internal mail server: ex: {0}", GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                            false, MessageStyle.Critical);
                this.moPop3Downloads.PGenErrorOccurred = true;
                this.moPop3Downloads.PPop3ErrorOccurred = true;
            }
        }

        /// <summary>
        /// End of an SMTP batch: the message counts as accepted only when every queued message was
        /// sent, so 2 of 3 is not accepted. SMTP_Done then decides delete or leave.
        /// </summary>
        private void moPop3_ESendMsgsDone(bool fOK, int intTotalSent, string strErrMsg)
        {
            try
            {
                System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

                this.mfMsgAccepted = (intTotalSent == this.moPop3Rbx.PMsgsCount);
                if (!this.mfMsgAccepted && !this.moSpamCheckEC.PRejectedAsSpamByExchange && this.moPmgConfig.POptions.PfDebug)
                {
                    WriteLog(Resources.GEN_Debug + Resources.GEN_Error + @"SMTP disconnect without message sent.", false, MessageStyle.Critical);
                    this.moPop3Downloads.PGenErrorOccurred = true;
                }

                SMTP_Done();
            }
            catch (Exception ex)
            {
                WriteLog(Resources.GEN_Debug + Resources.GEN_Error + @"SMTP disconnect without message sent. ex: " + GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)
                            , false, MessageStyle.Critical);
                this.moPop3Downloads.PGenErrorOccurred = true;

                AbortCurrentAccount(true, false, false);
            }
        }

        /// <summary>
        /// Starts deleting the current message; a failed start or an exception reaches the done
        /// handler as a failure.
        /// </summary>
        private void POP3_DeleteMessage()
        {
            try
            {
                string strErrMsg = string.Empty;
                if (!moPop3Rbx.M_DeleteMsg(this.mintMsgEnCours, ref strErrMsg))
                    moPop3_EDeleteMsgDone(false, strErrMsg, false);
            }
            catch (Exception ex)
            {
                this.moPop3_EDeleteMsgDone(false, "Exception in POP3_DeleteMessage: " + GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message), false);
            }
        }
        
        /// <summary>
        /// A successful delete records the ID with DATE_DeleteImm, which a list rebuild leaves out,
        /// and continues. A failed delete flags the ID for deletion next session and sets the
        /// emergency commit, so the account is reconnected or ended after this message; a failure
        /// with timeout aborts the account.
        /// </summary>
        private void moPop3_EDeleteMsgDone(bool fOK, string strServerResp, bool fTimeout)
        {
            try
            {
                System.Threading.Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

                if (fOK)
                    // successfully deleted
                {
                    this.mfAtLeastOneMsgDeleted = true;
                    this.moPop3Downloads.MInitCountdown();

                    this.WriteLog(string.Format(Resources.POP3_Deleted, this.mintMsgEnCours, moPop3Rbx.PPop3MsgCount),
                                                    false, MessageStyle.Normal);
                    this.FlagForImmDeletion(false);
                }
                else
                    // error deleting
                {
                    this.WriteLog(Resources.GEN_Error + String.Format(
                        "deleting item {0}/{1} on POP3 server. Will be deleted later. {2}", this.mintMsgEnCours, moPop3Rbx.PPop3MsgCount, strServerResp),
                        false, MessageStyle.Normal);
                    this.WriteLog(String.Format("Item {0}/{1} left on POP3 server.", this.mintMsgEnCours, moPop3Rbx.PPop3MsgCount),
                        false, MessageStyle.Normal);
                    this.FlagForImmDeletion(true);
                    this.mfEmergencyCommit = true;
                }

                if (!fOK & fTimeout)
                {
                    AbortCurrentAccount(true, false, false);
                }
                else
                {
                    GotoNextItemQ();
                }
            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error + string.Format(
                            "deleting item {0}/{1} on POP3 server. Will be deleted later. Ex: {2}", this.mintMsgEnCours, moPop3Rbx.PPop3MsgCount,
                            GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                    false, oclServiceMessage.MessageStyle.Critical);
                AbortCurrentAccount(true, false, false);
            }
        }

        /// <summary>
        /// Used by GotoNextItem at the end of the message list; completion arrives through
        /// moPop3_EPop3DisconnectDone.
        /// </summary>
        private void Disconnect(bool fLog)
        {
            if (fLog)
                this.WriteLog(Resources.POP3_Disconnecting, false, oclServiceMessage.MessageStyle.Normal);
            string strErrMsg = string.Empty;
            if (!this.moPop3Rbx.M_Pop3Disconnect(ref strErrMsg))
                this.moPop3_EPop3DisconnectDone(false, string.Empty);
            else
                this.mfNoDisconnectMessage = false;
        }

		/// <summary>
		/// Removes the session temp file and the spam output, then starts the next account as a new
		/// thread-pool work item.
		/// </summary>
		private void GotoNextPop3Account()
		{
			string				strErrMsg;

		    try
		    {
		        if (!string.IsNullOrEmpty(this.mtmpFName) && File.Exists(this.mtmpFName))
		            File.Delete(this.mtmpFName);
		    }
		    catch (Exception ex)
		    {
                if (this.moPmgConfig.POptions.PfDebug)
					this.WriteLog(Resources.GEN_Debug + @"Error deleting temp file: " + oclUtilC.RemoveAllCrLf(ex.Message), false, MessageStyle.Critical);
		    }
			if (this.moSpamCheckEC != null)
				this.moSpamCheckEC.M_CleanupTempFile(out strErrMsg);
			
			
            ThreadPool.QueueUserWorkItem(this.ThreadPoolCallback);
		}

        /// <summary>
        /// Queues the next message step on the thread pool instead of calling it directly, so each
        /// step starts on a new call stack even when reached from a completion handler.
        /// </summary>
        private void GotoNextItemQ()
        {
            ThreadPool.QueueUserWorkItem(this.GotoNextItem);
        }
        
        /// <summary>
        /// Logs sender IP and attachments, removes malformed header names for accounts with
        /// PIsBritishTelecom and rewrites the saved file, then copies the message to the save
        /// folder.
        /// </summary>
        private void GetMsgDone_GetIt()
        {
            this.Pop3_Done_GetSendersIP();
            this.MsgAnalyzeShowAttachments();

            if (this.moPop3Account.PIsBritishTelecom && this.BtConnectRemoveHeader())
            {
                try
                {
                    // The saved file is replaced by the message without the removed header.
                    File.Delete(this.mstrSave2File);
                    this.moPop3Rbx.M_IncSaveMsg(this.mstrSave2File);
                }
                catch (Exception ex)
                {
                    this.WriteLog(Resources.GEN_Error + string.Format(@"saving message to disk after removing malformed message header (BtConnect fix): {0}",
                                            GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                                            false, MessageStyle.Critical);
                    this.moPop3Downloads.PPop3ErrorOccurred = true;
                }
            }


            // save this message to specified physical directory:
            if (this.moPop3Account.PSave2Folder)
            {
                M_Save2Folder(this.mtmpFName, mstrCleanSubject);
                this.mfMsgSavedToFolder = true;
            }
        }
        
        /// <summary>
        /// Finishes a message that is not sent: either deletes it, recording the ID for deletion
        /// and continuing in the delete handler, or leaves it, records the ID when allowed and goes
        /// to the next message.
        /// </summary>
        private void Pop3_Done_GotoNext(bool fDelete, string strFunc)
        {
            if (fDelete)
            {
                this.FlagForImmDeletion(false);
                if (this.moPmgConfig.POptions.PfDebug)
                    WriteLog(Resources.GEN_Debug + @"Deleting item " + this.mintMsgEnCours +
                            " on POP3 server (" + strFunc + ").", false, MessageStyle.Gray);
                this.POP3_DeleteMessage();
            }
            else
            {
                // mark as downloaded (= left on POP3 server)
                this.WriteLog(String.Format(Resources.POP3_LeftOnServer, this.mintMsgEnCours, strFunc),
                            false, MessageStyle.Normal);
                if (this.mfWriteToNewSection)
                    this.UpdateMsgIdNewSection(this.mstrCurrentMsgUID, this.mdatCurrentMsgFirstSeen, false, this.mintCurrrentMsgSize);

                this.GotoNextItemQ();
            }
        }

        /// <summary>
        /// Records the ID with DATE_DeleteImm and blocks a later normal record for this message.
        /// </summary>
        private void FlagForImmDeletion(bool fNotify)
        {
            this.UpdateMsgIdNewSection(this.mstrCurrentMsgUID, oclIncMsgID.DATE_DeleteImm, this.mfMsgTooBig, 
                    this.mintCurrrentMsgSize);
            this.mfWriteToNewSection = false;
            if (fNotify)
                this.WriteLog(MsgType.Normal, "Item will be deleted next time.", false, MessageStyle.Normal);
        }

        /// <summary>
        /// Determines the sender IP once per message, only in debug mode or when incoming-log
        /// options 0 and 4 are both set; shown as normal text when logging asks for it, as gray
        /// debug text otherwise.
        /// </summary>
        private void Pop3_Done_GetSendersIP()
        {
            if (this.mfTried2GetSendersIP)
                return;

            bool    fLogIt = this.moPmgConfig.POptions.PLogging.PLogIncoming[0]
                        && this.moPmgConfig.POptions.PLogging.PLogIncoming[4];

            if (this.moPmgConfig.POptions.PfDebug | fLogIt)
            {
                this.mstrCurrentOrigIP = GetSenderIP(this.moPop3Rbx, this.mfHdrDownload);
                this.mfTried2GetSendersIP = true;
                oclServiceMessage.MessageStyle  nStyle = fLogIt ? oclServiceMessage.MessageStyle.Normal : oclServiceMessage.MessageStyle.Gray;
                string          strDbgMark = fLogIt ? @"" : Resources.GEN_Debug;
                WriteLog(strDbgMark + string.Format(Resources.POP3_Msg_SendersIP, this.mstrCurrentOrigIP), false, nStyle);
            }
        }
        
        /// <summary>
        /// Collects the Received headers and reverses them so the bottom one, added first along the
        /// delivery path, is examined first; the first header yielding an IP wins. Empty when none
        /// does.
        /// </summary>
        private string GetSenderIP(oclVBPop3AccountRebex oPop3Msg, bool fFromHdr)
        {
            List<string>    arrReceivedHeader = new List<string>();
            for (int i = 0; i < oPop3Msg.get_PIncMsgHeaderCount(fFromHdr); i++)
            {
                if (string.Equals(oPop3Msg.get_PIncMsgHeaderName(fFromHdr, i), @"Received", StringComparison.InvariantCultureIgnoreCase))
                    arrReceivedHeader.Add(oPop3Msg.get_PIncMsgHeaderValueByIdx(fFromHdr, i));
            }

            if (arrReceivedHeader.Count == 0)
                return string.Empty;

            arrReceivedHeader.Reverse();
            foreach (string strRecvColonIp in arrReceivedHeader)
            {
                try
                {
                    string strIPassumption = GenUtilC.oclInetMail.GetIpFromReceivedHeader(strRecvColonIp);
                    if (!string.IsNullOrEmpty(strIPassumption))
                        return strIPassumption;
                }
                catch (Exception ex)
                {
                    if (this.moPmgConfig.POptions.PfDebug)
                    {
                        this.WriteLog(Resources.GEN_Error + Resources.GEN_Debug +
                                string.Format(@"Exception ({0}) in GetSenderIP for header: {1}", GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message), strRecvColonIp),
                                false, oclServiceMessage.MessageStyle.Critical);
                        this.moPop3Downloads.PPop3ErrorOccurred = true;
                        this.moPop3Downloads.PGenErrorOccurred = true;
                    }
                }
            }

            return string.Empty;
        }
        
        /// <summary>
        /// Lists attachments when attachment rules exist (normal style) or in debug mode (gray
        /// style).
        /// </summary>
        private  void       MsgAnalyzeShowAttachments()
        {
            bool    fAnalyzeAtt = false;

            MessageStyle    nStyle2Attach = MessageStyle.Normal;
            if (this.moPmgConfig.PRules.PWeHaveAttCheck)
            {
                fAnalyzeAtt = true;
            }
            else if (this.moPmgConfig.POptions.PfDebug)
            {
                fAnalyzeAtt = true;
                nStyle2Attach = MessageStyle.Gray;
            }

            if (fAnalyzeAtt)
            {
                List<string>           arrAttachmentsFound = oclRule.GetListOfAttachments(this.moPop3Rbx);
                if (arrAttachmentsFound != null && arrAttachmentsFound.Count > 0)
                {
                    string strAttachments = String.Join(oclPop3Download.DELIM_AddrList, arrAttachmentsFound.ToArray());
                    string strMsg = String.Format(Resources.POP3_Msg_Attachments, strAttachments);

                    this.WriteLog(strMsg, false, nStyle2Attach);
                }
            }
        }

        /// <summary>
        /// Removes header names containing a space, looking at indexes 0 to 8 at most; up to three
        /// are removed, one per pass, because indexes shift after each delete. Returns true when at
        /// least one was removed.
        /// </summary>
        private bool BtConnectRemoveHeader()
        {
            bool    fFound = false;
            string  strSpaceHdr = string.Empty;
            try
            {
                int intMaxHdrCnt = this.moPop3Rbx.get_PIncMsgHeaderCount(false);
                if (intMaxHdrCnt > 10)
                    intMaxHdrCnt = 10;
                for (int j = 0; j < 3; j ++)
                {
                    bool fFoundX = false;
                    for (int i = 0; i < intMaxHdrCnt - 1; i++)
                    {
                        string strHdrName = this.moPop3Rbx.get_PIncMsgHeaderName(false, i);
                        if (strHdrName.IndexOf(' ') >= 0)
                        {
                            this.moPop3Rbx.MIncMsgHeaderDeleteByIdx(false, i);
                            fFound = true;
                            strSpaceHdr = strHdrName;
                            fFoundX = true;
                            break;
                        }
                    }
                    if (!fFoundX)
                    {
                        break;
                    }
                }

                if (this.moPmgConfig.POptions.PfDebug & fFound)
                {
                    this.WriteLog(Resources.GEN_Debug + string.Format("BTConnect Fix: removed malformed header line ({0}:)", strSpaceHdr),
                                false, MessageStyle.Gray);
                }
                return fFound;
            }
            catch (Exception ex)
            {
                WriteLog(Resources.GEN_Error + 
                            string.Format("removing malformed header line ({0}:) from mesage (BTConnect Fix): {1}",
                            strSpaceHdr, oclUtilC.RemoveAllCrLf(ex.Message)),
                    false, MessageStyle.Critical);
                this.moPop3Downloads.PPop3ErrorOccurred = true;
                return false;
            }
        }

        /// <summary>
        /// File name from the subject: letters and digits kept, runs of spaces collapsed and turned
        /// into '_', cut to 30 characters, then '_', the current tick count and '.txt'. A copy
        /// error is logged and processing continues.
        /// </summary>
        private void M_Save2Folder(string strTmpFile, string strSubject)
        {
            string strSubjPref = GenUtilC.oclUtilC.KeepOnlyLettersAndNumbers(strSubject);
            for (int i = 0; i < 20; i++)
            {
                if (strSubjPref.IndexOf(@"  ") < 0)
                    break;
                strSubjPref = strSubjPref.Replace(@"  ", @" ");
            }
            strSubjPref = strSubjPref.Replace(' ', '_');
            if (strSubjPref.Length > 30)
                strSubjPref = strSubjPref.Substring(0, 30);

            string strDest = strSubjPref + @"_" + DateTime.Now.Ticks.ToString(@"0") + @".txt";

            strDest = Path.Combine(this.moPop3Account.PSave2FolderPath2Save2, strDest);
            try
            {
                File.Copy(strTmpFile, strDest);
                if (this.moPmgConfig.POptions.PfDebug)
                    this.WriteLog(Resources.GEN_Debug + @"Msg saved to disk.", false, MessageStyle.Gray);
            }
            catch (Exception ex)
            {
                WriteLog(Resources.GEN_Error + string.Format(@"Could not copy file containing message: {0}",
                    GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)), false, MessageStyle.Critical);
            }
        }

        /// <summary>
        /// Runs the spam check when the message has recipients and the check applies, then hands
        /// over to SMTP_SendNormalAndNotify. POutputFound is cleared when no check runs, so later
        /// steps use the original download.
        /// </summary>
        private void SMTP_SendNormal(string strStatus)
        {
            string              strTakeCareOf = "SN1";
            try
            {
                this.moPop3Rbx.M_MsgClear();
				if (this.marrRouteTo != null && this.marrRouteTo.Count > 0)
				{
					var                 fSpamCheck = this.moSpamCheckEC.SpamCheckThisMessage(this.mintCurrrentMsgSize, this.moPop3Account);
					if (this.moSpamCheckEC.PSpamMsgOverSize)
					{
						this.WriteLog(Resources.POP3_SpamAssassin + @" " + 
										string.Format(Resources.POP3_SpamAssassin_OnlySmall,
										this.moPmgConfig.PRules.PSpamAssassin.PSizeLimit_kB), false, MessageStyle.Normal);
					}

                    strTakeCareOf = "CallSA";
                    if (fSpamCheck)
                    {
                        if (this.moSpamCheckEC.SpamAssassinSync())
                        {
                            strStatus = "postSA";
                        }
                        else
                        {
                            strStatus = "postSA/err";
                        }
                    }
                    else
                    {
                        this.moSpamCheckEC.POutputFound = false;
                    }

                    this.SMTP_SendNormalAndNotify(strStatus);
                }
				else
				{
					this.SMTP_SendNormalAndNotify(strStatus);
				}
            }
            catch (Exception ex)
            {
                WriteLog(Resources.GEN_Error + string.Format(" Send SMTP message ({0} / {1}): {2}", strStatus, strTakeCareOf, 
                                        oclUtilC.RemoveAllCrLf(ex.Message)),
                    false, oclServiceMessage.MessageStyle.Normal);
                this.mfWriteToNewSection = false;
                this.moPop3Downloads.PGenErrorOccurred = true;

                Pop3_Done_GotoNext(false, strStatus + @"/err");
            }
        }

        /// <summary>
        /// Builds the outgoing collection: the forwarded copy for marrRouteTo and bounces for
        /// unknown-in-domain and left-company addresses, and logs the spam status. Without
        /// recipients the message is only logged, counted as spam unless it was a duplicate. If the
        /// collection holds anything it is sent and SMTP_Done continues; otherwise the message is
        /// deleted or left at once.
        /// </summary>
        private void SMTP_SendNormalAndNotify(string strStatus)
        {
            string  strTakeCareOf = @"AfterSA";

            try
            {
                int iMsgT = -1;

                string strMsgID = string.Empty;

                if (this.marrRouteTo == null || this.marrRouteTo.Count == 0)
                {
                    WriteLog(string.Format(Resources.POP3_NotRoutedToAny
                        , this.mtmpFNameOrigLabel
                        ), false, MessageStyle.Normal);
                    // Unrouted spam: the checked file is read back to take the X-Spam-Status value
                    // for the log line.
                    if (!this.mfDejaVu && this.moSpamCheckEC.POutputFound)
                    {
                        try
                        {
                            // read spam msg back...
                            this.moPop3Rbx.M_IncReadMsg(false, this.mtmpFName);

                            strMsgID = this.moPop3Rbx.get_PIncMsgHeaderValue(false, @"X-Spam-Status");
                        }
                        catch (Exception ex)
                        {
                            if (this.moPmgConfig.POptions.PfDebug)
                                this.WriteLog(Resources.GEN_Debug + string.Format("Analyze spam message: {0}", oclUtilC.RemoveAllCrLf(ex.Message)),
                                            false, oclServiceMessage.MessageStyle.Gray);
                        }
                    }
                }
                else
                {
                    this.WriteLog(string.Format(Resources.POP3_Route_To, this.mstrNewToHdrForLog, this.mstrRStratTo, this.mtmpFNameOrigLabel),
                                    false, MessageStyle.Normal);
                    iMsgT = this.SMTP_PrepNormal(string.Join(@",", this.marrRouteTo.ToArray()), this.moSpamCheckEC.POutputFound);
                    if (iMsgT >= 0 && this.moSpamCheckEC.POutputFound)
                    {
                        strMsgID = this.moPop3Rbx.M_MsgGetHeader(iMsgT, @"X-Spam-Status");
                    }
                }

                strTakeCareOf = "SpamBis";
				if (this.moSpamCheckEC.POutputFound)
				{
					this.moSpamCheckEC.SpamAssassinBis(strMsgID);
				}

                strTakeCareOf = @"Log";

                if (this.marrRouteTo == null || this.marrRouteTo.Count == 0)
                {
                    if (!this.mfDejaVu)
                    {
                        this.LogInbound(this.moPop3Account.PstrKey, this.mstrFrom4Log,
                                        this.mstrTo4Log, this.mstrCc4Log, this.mstrNewToHdrForLog,
                                        Resources.POP3_SpamCheck + this.mstrCleanSubject, this.mintCurrrentMsgSize,
                                        this.mstrCurrentOrigIP);

                        this.moPop3Downloads.MMsgCountAdd(this.mintCurrrentMsgSize);
                        this.moPop3Downloads.MSpamCountAdd();
                    }
                }
                else if (this.moSpamCheckEC.PSpamMsgOverSize)
                {
                    // iMsgT here still refers to the forwarded copy built above.
                    this.moPop3Rbx.M_MsgAddHeader(iMsgT, oclPop3Download.CSpamCheckEC.PMGHEADER_SpamAssassin,
                        string.Format(@"Not checked. Message over size limit of {0} kB", this.moPmgConfig.PRules.PSpamAssassin.PSizeLimit_kB));
                }
                
                strTakeCareOf = @"UnknownInDomain";

                if (this.marrUnknownInDomain != null && this.marrUnknownInDomain.Count > 0)
                {
                    bool    fHeaderMissing;
                    iMsgT = this.SMTP_PrepBounce(this.marrUnknownInDomain, oclBounceMsg.Reason.UnknownInDomain, 
                                                                                            out fHeaderMissing);
                    if (iMsgT < 0)
                    {
                        if (fHeaderMissing)
                            WriteLog(@"No bounce message: empty return path.", false, MessageStyle.Normal);
                        else
                        {
                            WriteLog(Resources.GEN_Error + @"- Preparation of bounce message for unknown address(es) in domain failed.",
                                 false, oclServiceMessage.MessageStyle.Critical);
                            this.moPop3Downloads.PGenErrorOccurred = true;
                        }
                    }
                    else if (this.moPmgConfig.POutgoing.P_TakeCareOf || this.moPmgConfig.POutgoing.PAllowSendingOnly)
                    {
                        this.moPop3Downloads.M_PutMsgIntoQoutQ(@"Bounce message", this.moPop3Rbx, iMsgT);
                    }
                }

                strTakeCareOf = @"LeftComp";

                if (this.marrLeftCompany != null && this.marrLeftCompany.Count > 0)
                {
                    bool    fHeaderMissing;
                    iMsgT = this.SMTP_PrepBounce(this.marrLeftCompany, oclBounceMsg.Reason.LeftCompany, out fHeaderMissing);
                    if (iMsgT < 0)
                    {
                        WriteLog(Resources.GEN_Error + @"- Preparation of bounce message for Left-Company address(es) failed.",
                                false, oclServiceMessage.MessageStyle.Critical);
                        this.moPop3Downloads.PGenErrorOccurred = true;
                    }
                    else if (this.moPmgConfig.POutgoing.P_TakeCareOf || this.moPmgConfig.POutgoing.PAllowSendingOnly)
                    {
                        this.moPop3Downloads.M_PutMsgIntoQoutQ(@"Bounce message", this.moPop3Rbx, iMsgT);
                    }
                }

				strTakeCareOf = @"SendMsgs";
								
				if (this.moPop3Rbx.PMsgsCount > 0)
                {
                    var oRbx = this.moPmgConfig.PInternalMailServer;
					string					strResponse = string.Empty;
					this.mfSmtpTakesCare = this.moPop3Rbx.M_SendMsgColl(oRbx.P_strSendIncomingTo, oRbx.P_intSendIncomingToPort, oRbx.P_enumUseSSL,
                                                           oRbx.P_strSmtpLogin, oRbx.P_strSmtpPwd, oRbx.P_enumSmtpAuth, 60, ref strResponse);
                    if (!this.mfSmtpTakesCare)
                    {
						this.mfDontDelete = true;
                        this.WriteLog(Resources.GEN_Error + String.Format(@"Send msgs, server response: {0}", strResponse), false,
                            oclServiceMessage.MessageStyle.Critical);
                        // If sending cannot start, the message stays on the POP3 server.
                        Pop3_Done_GotoNext(!this.mfDontDelete, strStatus + @"/errSMTP");
                    }
                }
                else
                {
                    Pop3_Done_GotoNext(!this.mfDontDelete, strStatus + @"/0");
                }
            }
            catch (Exception ex)
            {
                WriteLog(Resources.GEN_Error + string.Format("Send SMTP message/2 ({0}/{1}): {2}", strStatus, strTakeCareOf, 
                        oclUtilC.RemoveAllCrLf(ex.Message)),
                    false, oclServiceMessage.MessageStyle.Critical);
                this.mfWriteToNewSection = false;
                this.moPop3Downloads.PGenErrorOccurred = true;

                Pop3_Done_GotoNext(false, strStatus + @"/err");
            }
        }

        /// <summary>
        /// Adds the forwarded copy to the outgoing collection. The envelope sender is the message's
        /// return address, or '&lt;&gt;' when that is not a valid SMTP address; with fReadback the
        /// checked file is read back first so its added headers travel along. Routing and virus
        /// headers are added, the subject is prefixed for non-routed mail and configured headers
        /// are removed. Returns -1 on error, which also keeps the message on the server.
        /// </summary>
        private int SMTP_PrepNormal(string strRecips, bool fReadback)
        {
            int             iMsg = -1;
            try
            {
                string strSenderAddress = oclRoutingLogic.BounceMsgGetDestination(this.moPop3Rbx, this.mfHdrDownload);
                bool    fNotValid;
                if (!oclInetMail.ValidSmtpAddr(strSenderAddress, out fNotValid))
                    strSenderAddress = @"<>";

                iMsg = this.moPop3Rbx.M_MsgAdd(strSenderAddress, strRecips);
                if (fReadback)
                    this.moPop3Rbx.M_IncReadMsg(false, this.mtmpFName );
                this.moPop3Rbx.M_MsgAddOrigMsg(iMsg, false);
                string strUnroutable = string.Empty;
                if (this.mfCntNonRouted)
                    strUnroutable += string.Format(@"[{0}] ", this.mstrPrefixUnroutableEtc);

                this.moVCheckEC.AddVcheckHeader(iMsg);

                this.SMTP_AddXRoutedToHeader(iMsg);
                if (!string.IsNullOrEmpty(strUnroutable))
                    this.moPop3Rbx.M_MsgSetSubject(iMsg, strUnroutable + this.moPop3Rbx.M_MsgGetSubject(iMsg));

                this.SMTP_PrepNormal_RemoveHeaders(iMsg);
                if (iMsg < 0)
                    this.mfWriteToNewSection = false;
                return iMsg;
            }
            catch (Exception ex)
            {
                WriteLog(Resources.GEN_Error + @"Prep SMTP message: " + oclUtilC.RemoveAllCrLf(ex.Message),
                       false, MessageStyle.Critical);
                this.mfDontDelete = true;
                this.mfWriteToNewSection = false;
                if (iMsg >= 0)
                {
                    this.moPop3Rbx.M_MsgRemove(iMsg);
                    iMsg = -1;
                }

                return iMsg;
            }
        }

        private void SMTP_PrepNormal_RemoveHeaders(int iMsg)
        {
            if (this.moPmgConfig.PPop3Accounts.PlistDeleteHeaders != null)
            {
                foreach (var strHeader in this.moPmgConfig.PPop3Accounts.PlistDeleteHeaders)
                {
                    bool    fHeaderRemoved;
                        fHeaderRemoved = this.moPop3Rbx.M_MsgRemoveHeader(iMsg, strHeader);
                    if (this.moPmgConfig.POptions.PfDebug && fHeaderRemoved)
                        WriteLog(Resources.GEN_Debug + @"Removed header: " + strHeader, false, MessageStyle.Gray);
                }
            }
        }

        /// <summary>
        /// Fills the template for the bounce reason with subject, recipients, size, limit and
        /// headers; a too-big bounce without headers shows 'not available'. Returns the message
        /// index, or -1 when no valid return path exists, with fHeaderMissing telling whether it
        /// was missing.
        /// </summary>
        private int SMTP_PrepBounce(List<string> arrRecipsFromIncoming, oclBounceMsg.Reason enumBounceMsgReason, out bool fHeaderMissing)
        {
            oclTemplate.TemplateType     enTypeOfTemplate;
            switch (enumBounceMsgReason)
            {
                case oclBounceMsg.Reason.UnknownInDomain:
                    enTypeOfTemplate = oclTemplate.TemplateType.UnknownInDomain;
                    break;
                case oclBounceMsg.Reason.LeftCompany:
                    enTypeOfTemplate = oclTemplate.TemplateType.LeftCompany;
                    break;
                case oclBounceMsg.Reason.TooBig:
                    enTypeOfTemplate = oclTemplate.TemplateType.BounceTooBig;
                    break;
                default:
                    enTypeOfTemplate = oclTemplate.TemplateType.Undefined;
                    break;
            }
            var oMsg = new oclTemplate(this.moPmgConfig.PConfig, enTypeOfTemplate);
            string  strText = oMsg.PText;
            string  strSubject = oMsg.PSubjectPrefix;

            this.TemplateCheckError(oMsg);

            strText = strText.ReplaceCaseInsensitive(@"%MsgSubject%", this.mstrCleanSubject);
            if (arrRecipsFromIncoming == null || arrRecipsFromIncoming.Count == 0)
            {
                strText = strText.ReplaceCaseInsensitive(@"%UnsuccessfulRecipients%", "<none>");
                strSubject = strSubject.ReplaceCaseInsensitive(@"%UnsuccessfulRecipients%", "<none>");
            }
            else
            {
                strText = strText.ReplaceCaseInsensitive(@"%UnsuccessfulRecipients%",
                    string.Join(oclPop3Download.DELIM_AddrList, arrRecipsFromIncoming.ToArray()));
                strSubject = strSubject.ReplaceCaseInsensitive(@"%UnsuccessfulRecipients%",
                    string.Join(oclPop3Download.DELIM_AddrList, arrRecipsFromIncoming.ToArray()));
            }

            strText = strText.ReplaceCaseInsensitive(@"%MessageSize%", oclUtilC.ShowSize(this.mintCurrrentMsgSize));
            strText = strText.ReplaceCaseInsensitive(@"%SizeLimit%", this.IncomingSizeLimitDisplay());

            string strHeaderText = (enumBounceMsgReason == oclBounceMsg.Reason.TooBig && !this.mfHdrDownload) ?
                                                @"not available" : this.moPop3Rbx.get_PIncMsgHeaderText(this.mfHdrDownload);
            strText = strText.ReplaceCaseInsensitive(@"%MessageHeaders%", strHeaderText);

            strSubject = strSubject.ReplaceCaseInsensitive(@"%MsgSubject%", this.mstrCleanSubject);

            return this.MakeBounceMsg(strSubject, strText, out fHeaderMissing);
        }

        /// <summary>
        /// True only during a quick message retrieval and when the error text contains
        /// 'ServerProtocolViolation', ignoring case.
        /// </summary>
        private bool  IsServerProtocolViolation(string strErrMsg, oclVBPop3AccountRebex.Pop3State enuPop3State)
        {
            return (enuPop3State == oclVBPop3AccountRebex.Pop3State.RetrievingMessageQuick &&
                    strErrMsg.IndexOf(@"ServerProtocolViolation", StringComparison.InvariantCultureIgnoreCase) >= 0);
        }

        private string  IncomingSizeLimitDisplay()
        {
            switch (this.mSizeLimitApplied)
            {
                case SizeLimit.ByPop3Property:
                    return GenUtilC.oclUtilC.ShowSize(this.moPop3Account.PintIncomingSizeLimit_kB * 1024); 
                case SizeLimit.BySmtpServerLimit:
                    return GenUtilC.oclUtilC.ShowSize(this.moPmgConfig.PInternalMailServer.PintMaxMsgSize);
                default:
                    return @"(???)";
            }
        }

        /// <summary>
        /// Adds X-Pmg-Routed-To, X-Pmg-Saved-To-Disk and sender-notice headers listing
        /// unknown-in-domain and left-company addresses, each only when it has content.
        /// </summary>
        private void SMTP_AddXRoutedToHeader(int iMsg)
        {
            if (!string.IsNullOrEmpty(this.mstrNewToHdrForLog))
                this.moPop3Rbx.M_MsgAddHeader(iMsg, @"X-Pmg-Routed-To", this.mstrNewToHdrForLog);

            if (this.mfMsgSavedToFolder)
                this.moPop3Rbx.M_MsgAddHeader(iMsg, @"X-Pmg-Saved-To-Disk", "Done");

            if ((this.marrUnknownInDomain != null && this.marrUnknownInDomain.Count > 0) ||
                (this.marrLeftCompany != null && this.marrLeftCompany.Count > 0))
            {
                string strSender = oclRoutingLogic.BounceMsgGetDestination(this.moPop3Rbx, this.mfHdrDownload);
                if (this.marrUnknownInDomain != null && this.marrUnknownInDomain.Count > 0)
                    this.moPop3Rbx.M_MsgAddHeader(iMsg,  @"X-Pmg-NotifySender-Unknown-in-Domain", string.Format(@"SENDER {0}, ADDRESS(ES) {1}",
                                                      strSender, string.Join(oclPop3Download.DELIM_AddrList, this.marrUnknownInDomain.ToArray())));
                if (this.marrLeftCompany != null && this.marrLeftCompany.Count > 0)
                    this.moPop3Rbx.M_MsgAddHeader(iMsg,  @"X-Pmg-NotifySender-Left-Org-List", string.Format(@"SENDER {0}, ADDRESS(ES) {1}", strSender,
                                                    string.Join(oclPop3Download.DELIM_AddrList, this.marrLeftCompany.ToArray())));
            }
        }


        /// <summary>
        /// Finishes a message after SMTP: removes the virus checker file and clears the outgoing
        /// collection. If the internal server took the message or rejected it as spam, it counts
        /// and logs it, commits duplicate tracking and deletes it on POP3 unless it must stay; a
        /// kept message is recorded and processing continues. A message not taken stays on the
        /// server for the next session.
        /// </summary>
        private void SMTP_Done()
        {
			bool			            fPop = false;

            bool                        fSmtpTakesCare = this.mfSmtpTakesCare;
            this.mfSmtpTakesCare = false;
            string                      strCase = @"1";

            try
            {
                this.moVCheckEC.M_DeleteVCheckedFile();

                this.moPop3Rbx.M_MsgClear();


                // check if really still connected.
                if (this.mfConnectedToPop3 && this.moPop3Rbx.PPop3MsgCount > 0 && this.moPop3Rbx.PPop3State == oclVBPop3AccountRebex.Pop3State.Disconnected 
						&& this.mintMsgEnCours > 0
				)
                {
                    this.mfEmergencyCommit = true;
                    this.mfConnectedToPop3 = false;
                }

                string      strCntHlpr = String.Empty;
                if (this.mfMsgAccepted || this.moSpamCheckEC.PRejectedAsSpamByExchange)
				{
					strCase = @"2";
					if (!this.mfMsgTooBig)
					{
						this.moPop3Downloads.MMsgCountAdd(this.mintCurrrentMsgSize);
                        if (this.mfCntNonRouted)
                            this.moPop3Downloads.MNotRoutedCountAdd();

                        if (this.moSpamCheckEC.PIsSpam || this.moSpamCheckEC.PRejectedAsSpamByExchange)
							this.moPop3Downloads.MSpamCountAdd();
						if (this.moVCheckEC.PIsInfected)
						{
							this.moPop3Downloads.MVCheckCountAdd();
							strCntHlpr = Resources.POP3_VCheck;
						}
						else if (this.moSpamCheckEC.PIsSpam || this.moSpamCheckEC.PRejectedAsSpamByExchange)
						{
							strCntHlpr = Resources.POP3_SpamCheck;
						}
						else
						{
							strCntHlpr = string.Empty;
						}

                        strCase = @"3";
						this.LogInbound(this.moPop3Account.PstrKey, this.mstrFrom4Log,
                                            this.mstrTo4Log, this.mstrCc4Log,
                                            this.mstrNewToHdrForLog,
											strCntHlpr + this.mstrCleanSubject, this.mintCurrrentMsgSize,
                                            this.mstrCurrentOrigIP);
					}

					strCase = @"4";

					this.moPop3Downloads.PDejaVu.MCommit(this.moPop3DownloadParms.PTaskNumber);

					strCase = @"5";
					// During an emergency commit a message that would be deleted is flagged for
					// deletion next session and kept for now.
					if (this.mfEmergencyCommit && !this.mfDontDelete)
					{
						if (this.mintMsgEnCours > 0)
							this.FlagForImmDeletion(true);
						this.mfDontDelete = true;
					}

					if (mfDontDelete)
					{
					    if (this.mintMsgEnCours > 0)
					    {
					        var strDetail = this.moPmgConfig.POptions.PfDebug ? @" " + Resources.GEN_Debug + this.mstrCurrentMsgUID : string.Empty;
					        var nStyle2 = this.moPmgConfig.POptions.PfDebug ? oclServiceMessage.MessageStyle.Gray : oclServiceMessage.MessageStyle.Normal;
					        this.WriteLog(String.Format(Resources.POP3_LeftOnServer, this.mintMsgEnCours, strDetail),
					                     false, nStyle2);
					    }
						strCase = @"6";
						if (this.mfWriteToNewSection)
							this.UpdateMsgIdNewSection(this.mstrCurrentMsgUID, this.mdatCurrentMsgFirstSeen, this.mfMsgTooBig,
									this.mintCurrrentMsgSize);
						strCase = @"7";

						if (this.mfEmergencyCommit && !this.mfConnectedToPop3)
						{
							this.AbortCurrentAccount(true, false, false);
						}
						else
							fPop = true;
					}
					else
					{
						strCase = @"8";
                        if (this.mintMsgEnCours > 0)
                            this.FlagForImmDeletion(false);

						strCase = @"9";
						this.POP3_DeleteMessage();

					}
				}
				else
				{
                    if (fSmtpTakesCare)
                    {
                        WriteLog(String.Format(Resources.POP3_RejectedByInternalMailSrvErr, this.mintMsgEnCours),
                                    false, oclServiceMessage.MessageStyle.Important);
                    }
                    else
                    {
                        WriteLog(String.Format("Error when downloading headers or item {0}. Left on POP3 server. Will be retried in next download session.",
                                    this.mintMsgEnCours),
                                    false, oclServiceMessage.MessageStyle.Important);
                    }

					fPop = true;
				}

				if (fPop)
				{
					this.GotoNextItemQ();
				}

			}
			catch (Exception ex)
			{
			    this.WriteLog(Resources.GEN_Error + string.Format(@": SMTP_Done ({0} - {1}", strCase, GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)), false, oclServiceMessage.MessageStyle.Critical);
				this.GotoNextItemQ();
			}
        }


        /// <summary>
        /// Applies content rules. Returns true only when an intercepting rule queued messages and
        /// SMTP started. fDontDownload true on entry returns false at once; true on exit means skip
        /// forwarding. A pass-through rule only adds a header, after a header-only check on the
        /// later full call, and returns false. After a hit, later calls for the same message only
        /// add the pass-through header.
        /// </summary>
        private bool ContentCheckIntercept(bool fOnlyHeaders, ref bool fDontDownload)
        {
            if (fDontDownload)
            {
                return false;
            }

            try
            {
                if (this.mfContentCheckHit)
                {
                    if (!String.IsNullOrEmpty(this.mstrActiveRule))
                        this.moPop3Rbx.M_IncAddHeader(@"X-Pmg-ContentCheck-Pass-Through-Rule", this.mstrActiveRule);
                    return false;
                }
                string strReason;
                string strNewTo4HdrOriginal;

                oclRule         oActiveRule;
                if (!this.moPmgConfig.PRules.M_ContentCheck(fOnlyHeaders, this.mstrCleanSubject, this.moPop3Rbx, this.moPop3Account, out oActiveRule,
                                            out strReason))
                    return false;
                this.mfContentCheckHit = true;
                if (oActiveRule.PFunction == oclRule.RuleFunction.PassThrough)
                {
                    this.WriteLog(string.Format(Resources.POP3_ByRulePassThrough, oActiveRule.PstrDisplayname), false,
                        oclServiceMessage.MessageStyle.Normal);
                    if (fOnlyHeaders)
                    this.mstrActiveRule = oActiveRule.PstrDisplayname;
                    else
                    this.moPop3Rbx.M_IncAddHeader(@"X-Pmg-ContentCheck-Pass-Through-Rule",
                                                           oActiveRule.PstrDisplayname);
                    return false;
                }
                else
                {
                    this.WriteLog(MsgType.Normal, @"*** " + String.Format(
                        Resources.POP3_ByRuleIntercept, oActiveRule.PstrDisplayname), false, oclServiceMessage.MessageStyle.Important);

                    fDontDownload = oActiveRule.PfDontDownload;
                    this.moPop3Rbx.M_MsgClear();
                    int iNotifMsg = -1;

                    if (oActiveRule.PfSetErrorFlag)
                        this.moPop3Downloads.PContentCheckPositive = true;
                    
                    // Recipients are split by what they receive: the full message, notice plus
                    // message, or notice with headers. arrFwdRecips holds every address once, so
                    // an address placed in an earlier group is not added to a later one, and the
                    // order of the three passes gives the full message priority.
                    var arrFwdRecips = new List<string>();
                    var arrFwdPlainChecked = new List<string>();
                    var arrFwdFullChecked = new List<string>();
                    var arrNotifyChecked = new List<string>();
                    if (!oActiveRule.PfDontDownload)
                    {
                        if (oActiveRule.PfForwardToRecips)
                            switch (oActiveRule.PWhatToSendRecips)
                                {
                                case oclRule.WhatToSend.PlainMsg:
                                    this.AddToArray(this.marrRouteTo, ref arrFwdFullChecked, ref arrFwdRecips);
                                        break;
                                }
                        if (oActiveRule.PDest1 != null)
                            switch (oActiveRule.PWhatToSendDest1)
                            {
                                case oclRule.WhatToSend.PlainMsg:
                                    this.AddToArray(oActiveRule.PDest1.PSmtpAddress, ref arrFwdFullChecked, ref arrFwdRecips);
                                    break;
                            }
                        if (oActiveRule.PDest2 != null)
                            switch (oActiveRule.PWhatToSendDest2)
                            {
                                case oclRule.WhatToSend.PlainMsg:
                                    this.AddToArray(oActiveRule.PDest2.PSmtpAddress, ref arrFwdFullChecked, ref arrFwdRecips);
                                    break;
                            }

                        if (oActiveRule.PfForwardToRecips)
                            switch (oActiveRule.PWhatToSendRecips)
                            {
                                case oclRule.WhatToSend.NotifyAndMsg:
                                    this.AddToArray(this.marrRouteTo, ref arrFwdPlainChecked, ref arrFwdRecips);
                                    break;
                            }
                        if (oActiveRule.PDest1 != null)
                            switch (oActiveRule.PWhatToSendDest1)
                            {
                                case oclRule.WhatToSend.NotifyAndMsg:
                                    this.AddToArray(oActiveRule.PDest1.PSmtpAddress, ref arrFwdPlainChecked, ref arrFwdRecips);
                                    break;
                            }
                        if (oActiveRule.PDest2 != null)
                            switch (oActiveRule.PWhatToSendDest2)
                            {
                                case oclRule.WhatToSend.NotifyAndMsg:
                                    this.AddToArray(oActiveRule.PDest2.PSmtpAddress, ref arrFwdPlainChecked, ref arrFwdRecips);
                                    break;
                            }

                        if (oActiveRule.PfForwardToRecips)
                            switch (oActiveRule.PWhatToSendRecips)
                            {
                                case oclRule.WhatToSend.NotifyAndHdrs:
                                    this.AddToArray(this.marrRouteTo, ref arrNotifyChecked, ref arrFwdRecips);
                                    break;
                            }
                        if (oActiveRule.PDest1 != null)
                            switch (oActiveRule.PWhatToSendDest1)
                            {
                                case oclRule.WhatToSend.NotifyAndHdrs:
                                    this.AddToArray(oActiveRule.PDest1.PSmtpAddress, ref arrNotifyChecked, ref arrFwdRecips);
                                    break;
                            }
                        if (oActiveRule.PDest2 != null)
                            switch (oActiveRule.PWhatToSendDest2)
                            {
                                case oclRule.WhatToSend.NotifyAndHdrs:
                                    this.AddToArray(oActiveRule.PDest2.PSmtpAddress, ref arrNotifyChecked, ref arrFwdRecips);
                                    break;
                            }

                    }

                    strNewTo4HdrOriginal = this.mstrNewToHdrForLog;
                    this.mstrNewToHdrForLog = this.ArrFusionToStr("Intercept", arrFwdFullChecked, arrFwdPlainChecked, arrNotifyChecked, oclPop3Download.DELIM_AddrList);
                    if (arrFwdFullChecked != null && arrFwdFullChecked.Count > 0)
                    {
                        this.WriteLog(string.Format(Resources.POP3_RuleFwdPlainMsg,
                                            string.Join(oclPop3Download.DELIM_AddrList, arrFwdFullChecked.ToArray())),
                                                false, oclServiceMessage.MessageStyle.Normal);
                        // Full-message recipients get a normal forwarded copy.
                        iNotifMsg = this.SMTP_PrepNormal(string.Join(@",", arrFwdFullChecked.ToArray()), false);
                        if (iNotifMsg >= 0)
                        {
                            this.ContentCheckAddHeaders(iNotifMsg, oActiveRule.PstrDisplayname, arrFwdFullChecked, arrFwdPlainChecked, arrNotifyChecked);
                        }
                    }

                    if (arrFwdPlainChecked != null && arrFwdPlainChecked.Count > 0)
                    {
                        this.WriteLog(string.Format(Resources.POP3_RuleFwdNotifAndMsg,
                                        string.Join(oclPop3Download.DELIM_AddrList, arrFwdPlainChecked.ToArray())),
                                        false, oclServiceMessage.MessageStyle.Normal);
                        iNotifMsg = this.ContentCheckMakeNotification(string.Join(@",", arrFwdPlainChecked.ToArray()), strReason,
                            false);
                        if (iNotifMsg >= 0)
                        {
                            this.ContentCheckAddHeaders(iNotifMsg, oActiveRule.PstrDisplayname, arrFwdFullChecked, arrFwdPlainChecked, arrNotifyChecked);
                        }
                    }

                    if (arrNotifyChecked != null && arrNotifyChecked.Count > 0)
                    {
                        this.WriteLog(string.Format(Resources.POP3_RuleFwdNotif,
                                        string.Join(oclPop3Download.DELIM_AddrList, arrNotifyChecked.ToArray())),
                                false, oclServiceMessage.MessageStyle.Normal);
                        iNotifMsg = this.ContentCheckMakeNotification(string.Join(@",", arrNotifyChecked.ToArray()), strReason,
                            true);
                        if (iNotifMsg >= 0)
                        {
                            this.ContentCheckAddHeaders(iNotifMsg, oActiveRule.PstrDisplayname, arrFwdFullChecked, arrFwdPlainChecked, arrNotifyChecked);
                        }
                    }

                    if (oActiveRule.PfSendBounceMsg)
                    {
                        this.WriteLog(Resources.POP3_RuleNotifToSender,
								false, oclServiceMessage.MessageStyle.Normal);
                        iNotifMsg = this.ContentCheckMakeBounce(oActiveRule, strReason);
                        if (iNotifMsg >= 0)
                        {
                            if (this.moPmgConfig.POutgoing.P_TakeCareOf || this.moPmgConfig.POutgoing.PAllowSendingOnly)
                            {
                                this.moPop3Downloads.M_PutMsgIntoQoutQ(@"Bounce message", this.moPop3Rbx, iNotifMsg);
                            }
                        }
                    }
                }
                if (this.moPop3Rbx.PMsgsCount > 0)
                {
                    var oRbx = this.moPmgConfig.PInternalMailServer;

                    string          strErrMsg = string.Empty;
                    if (this.moPop3Rbx.M_SendMsgColl(oRbx.P_strSendIncomingTo, oRbx.P_intSendIncomingToPort, oRbx.P_enumUseSSL,
                                                        oRbx.P_strSmtpLogin, oRbx.P_strSmtpPwd, oRbx.P_enumSmtpAuth, 60, ref strErrMsg))
                    {
                        this.mfSmtpTakesCare = true;
                    }
                    else
                    {
                        this.WriteLog(Resources.GEN_Error + string.Format(@"- ContentCheckIntercept, Send msgs to server, server response: {0}", strErrMsg), false,
                                    oclServiceMessage.MessageStyle.Critical);
                        this.SMTP_Done();
                    }

                    return true; // ContentCheck completed
                }
                else
                {
                    // Nothing queued: with at least one action the message is skipped; a rule with
                    // no action is logged as incomplete, the routing text is restored, and
                    // fDontDownload is still set.
                    if (oActiveRule.PAtLeastOneAction)
                    {
                        fDontDownload = true;
                    }
                    else
                    {
                        this.WriteLog(Resources.GEN_Error + @" - incomplete Content-checking Rule detected. Please check configuration. The content-checking rule has been ignored.",
                            false, oclServiceMessage.MessageStyle.Critical);
                        this.moPop3Downloads.PPop3ErrorOccurred = true;
                        fDontDownload = true;
                        this.mstrNewToHdrForLog = strNewTo4HdrOriginal;
                    }
                    return false;
                }
            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error +
                    string.Format(Resources.GEN_UnexpectedErr, "ContentCheckIntercept", oclUtilC.RemoveAllCrLf(ex.Message)),
                    false, oclServiceMessage.MessageStyle.Critical);
                this.moPop3Downloads.PGenErrorOccurred = true;
                return false;
            }
        }

        /// <summary>
        /// Rule name header: non-printing characters replaced by '?' and cut to 60 characters.
        /// </summary>
        private void ContentCheckAddHeaders(int iMsg, string strRule, List<string> arrRecipsPlainMsg, List<string> arrRecipsFullMsg, List<string> arrRecipsNotify)
        {
            if (!string.IsNullOrEmpty(strRule))
                this.moPop3Rbx.M_MsgAddHeader(iMsg, @"X-Pmg-ContentCheck-Rule",
                                            GenUtilC.oclUtilC.ReplaceNonPrinting(strRule, @"?").Substring(0, Math.Min(strRule.Length, 60)));

            if (arrRecipsPlainMsg != null && arrRecipsPlainMsg.Count > 0)
                this.moPop3Rbx.M_MsgAddHeader(iMsg, @"X-Pmg-ContentCheck-Plain-Msg-To", string.Join(oclPop3Download.DELIM_AddrList, arrRecipsPlainMsg.ToArray()));

            if (arrRecipsFullMsg != null && arrRecipsFullMsg.Count > 0)
                this.moPop3Rbx.M_MsgAddHeader(iMsg, @"X-Pmg-ContentCheck-Full-Msg-To", string.Join(oclPop3Download.DELIM_AddrList, arrRecipsFullMsg.ToArray()));

            if (arrRecipsNotify != null && arrRecipsNotify.Count > 0)
                this.moPop3Rbx.M_MsgAddHeader(iMsg, @"X-Pmg-ContentCheck-Notify", string.Join(oclPop3Download.DELIM_AddrList, arrRecipsNotify.ToArray()));
        }

        /// <summary>
        /// Builds an 'intercepted' notice; '&lt;script&gt;' in the reason becomes '(script)'. The
        /// original message is attached unless fNotifyOnly is set or only headers were read.
        /// </summary>
        private int ContentCheckMakeNotification(string strSendto, string strReason, bool fNotifyOnly)
        {
            try
            {
                int iMsg = this.moPop3Rbx.M_MsgAdd("<>", strSendto);

                var oMail = new oclTemplate(this.moPmgConfig.PConfig, oclTemplate.TemplateType.Intercepted);
                string          strText = oMail.PText;

                this.TemplateCheckError(oMail);

                strText = strText.ReplaceCaseInsensitive(@"%Pop3Server%", this.moPop3Rbx.PPop3Host);
                strText = strText.ReplaceCaseInsensitive(@"%Pop3UserName%", this.moPop3Rbx.PPop3User);
                strReason = strReason.ReplaceCaseInsensitive("<script>", "(script)");
                strText = strText.ReplaceCaseInsensitive(@"%ErrorMessage%", strReason);
                strText = strText.ReplaceCaseInsensitive(@"%MessageHeaders%", this.moPop3Rbx.get_PIncMsgHeaderText(this.mfHdrDownload));

                this.moPop3Rbx.M_MsgSetFrom(iMsg, this.moPmgConfig.POptions.PLogging.PLogMsgFromAddr);

                string strTmpHlpThelp = this.mstrCleanSubject;
                this.moPop3Rbx.M_MsgSetSubject(iMsg, oMail.PSubjectPrefix + strTmpHlpThelp);
                this.moPop3Rbx.M_MsgTransferAddrHdrs(iMsg, this.mfHdrDownload);

                this.moVCheckEC.AddVcheckHeader(iMsg);

                this.moPop3Rbx.M_MsgSetBody(iMsg, strText);

                if (!fNotifyOnly && !this.mfHdrDownload)
                    this.moPop3Rbx.M_MsgAddOrigMsgAsAttachment(iMsg);
                return iMsg;
            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error + 
                        string.Format(Resources.GEN_UnexpectedErr, @"ContentCheckMakeNotification", oclUtilC.RemoveAllCrLf(ex.Message)), 
                    false, oclServiceMessage.MessageStyle.Critical);


                return -1;
            }
        }


        /// <summary>
        /// Bounce text and subject come from the rule itself, with subject, reason and headers
        /// filled in.
        /// </summary>
        private int ContentCheckMakeBounce(oclRule oActiveRule, string strReason)
        {
            try
            {
                string          strText = oActiveRule.PstrBounceMsg;
                strText = strText.ReplaceCaseInsensitive(@"%MsgSubject%", this.mstrCleanSubject);
                strText = strText.ReplaceCaseInsensitive(@"%ErrorMessage%", strReason);
                strText = strText.ReplaceCaseInsensitive(@"%MessageHeaders%", this.moPop3Rbx.get_PIncMsgHeaderText(this.mfHdrDownload));

                string          strSubject = oActiveRule.PstrBounceMsgSubjectPrefix;
                strSubject = strSubject.ReplaceCaseInsensitive(@"%MsgSubject%", this.mstrCleanSubject);

                bool            fHeaderMissing;
                return this.MakeBounceMsg(strSubject, strText, out fHeaderMissing);

            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error + 
                        string.Format(Resources.GEN_UnexpectedErr, @"ContentCheckMakeBounce", oclUtilC.RemoveAllCrLf(ex.Message)), 
                    false, oclServiceMessage.MessageStyle.Critical);


                return -1;
            }
        }

        /// <summary>
        /// Sends the bounce to the message's return address. An invalid address returns -1 and is
        /// logged unless it is simply missing; an exception also returns -1 with fReturnPathMissing
        /// true.
        /// </summary>
        private int MakeBounceMsg(string strSubject, string strText, out bool fReturnPathMissing)
        {
            try
            {
                int iMsg = -1;
                string          strBounceDest = oclRoutingLogic.BounceMsgGetDestination(this.moPop3Rbx, this.mfHdrDownload);

                if (!oclInetMail.ValidSmtpAddr(strBounceDest, out fReturnPathMissing))
                {
                    if (!fReturnPathMissing)
                        this.WriteLog(Resources.GEN_Error + @"- Preparation of bounce message failed: " + (string.IsNullOrEmpty(strBounceDest)
                            ? "Couldn't get sender's address"
                            : "Sender's address is not a valid SMTP address (" + strBounceDest + @")"),
                            false, oclServiceMessage.MessageStyle.Critical);
                    return -1;
                }
                
    			iMsg = this.moPop3Rbx.M_MsgAdd(
			            this.moPmgConfig.POutgoing.M_MailFrom4Notification( this.moPmgConfig.PPop3Accounts.PstrBounceMsgSender),
    					strBounceDest);

                this.moPop3Rbx.M_MsgSetFrom(iMsg, this.moPmgConfig.PPop3Accounts.PstrBounceMsgSender);

                this.moPop3Rbx.M_MsgSetTo(iMsg, strBounceDest);
                this.moPop3Rbx.M_MsgSetSubject(iMsg, strSubject);

                this.moPop3Rbx.M_MsgSetBody(iMsg, strText);

                return iMsg;
            }
            catch (Exception ex)
            {
                this.WriteLog(Resources.GEN_Error + 
                    string.Format(Resources.GEN_UnexpectedErr, @"MakeBounceMsg", oclUtilC.RemoveAllCrLf(ex.Message)), 
                    false, oclServiceMessage.MessageStyle.Critical);
                fReturnPathMissing = true;
                return -1;
            }
        }
        
        /// <summary>
        /// Adds each address through the single-address overload, keeping the cross-group
        /// uniqueness.
        /// </summary>
        private void AddToArray(List<string> arrToAdd, ref List<string> arrAddToThis, ref List<string> lstUnique)
        {
            foreach (var strToAdd in arrToAdd)
            {
                this.AddToArray(strToAdd, ref arrAddToThis, ref lstUnique);
            }
        }

        /// <summary>
        /// Adds the address to arrAddToThis only if it is not yet in lstUnique; lstUnique is
        /// replaced by the list AddToListIfNotInIt returns.
        /// </summary>
        private void AddToArray(string strToAdd, ref List<string> arrAddToThis, ref List<string> lstUnique)
        {
            bool    fNew;
            lstUnique = GenUtilC.oclUtilC.AddToListIfNotInIt(lstUnique, strToAdd, out fNew);
            if (fNew)
            {
                if (arrAddToThis == null)
                    arrAddToThis = new List<string>();

                arrAddToThis.Add(strToAdd);
            }
        }

        /// <summary>
        /// Joins the non-empty groups, with the delimiter also between groups; empty when all are
        /// empty. Example: ('Intercept', [a], null, [b], ', ') gives 'Intercept-PlainMsg: a,
        /// Intercept-Notify: b'.
        /// </summary>
        private string ArrFusionToStr(string strPrefix, List<string> arrPlain, List<string> arrFull, List<string> arrNotify, string strDelim)
        {
            List<string> arrRet = new List<string>();

            if (arrPlain != null && arrPlain.Count > 0)
                arrRet.Add(strPrefix + "-PlainMsg: " + string.Join(strDelim, arrPlain.ToArray()));
            if (arrFull != null && arrFull.Count > 0)
                arrRet.Add(strPrefix + "-FullMsg: " + string.Join(strDelim, arrFull.ToArray()));
            if (arrNotify != null && arrNotify.Count > 0)
                arrRet.Add(strPrefix + "-Notify: " + string.Join(strDelim, arrNotify.ToArray()));

            if (arrRet != null)
                return string.Join(strDelim, arrRet.ToArray());
            else
                return string.Empty;
        }

		/// <summary>
		/// Received header value naming POP3 host and user, the local FQDN, program version and
		/// license key, and an RFC 822 date.
		/// </summary>
		private string ConstructReceivedHeader()
		{
		    return string.Format(@"from {0}/{1} by {2} with POP3 protocol ({3} {4}{5}); {6}",
                                 moPop3Rbx.PPop3Host, moPop3Rbx.PPop3User, GenUtilC.oclInetMail.GetFQDN(), @"BELBEDOR MailGate",
                                 GenUtilC.oclUtilC.ConstructAppVersionNumber(), moPmgConfig.PLicensePmg.P_ShortLicKey,
                                 GenUtilC.oclInetMail.DateRFC822(DateTime.Now));
		}

        /// <summary>
        /// Only logs a template read error; the caller keeps using the template.
        /// </summary>
        private void TemplateCheckError(oclTemplate oTempl)
        {
            if (!String.IsNullOrEmpty(oTempl.PErrorMsg))
            {
                WriteLog(Resources.GEN_Error + string.Format("reading text for notification template: {0} ({1}).",
                            oTempl.PFileName(oclConfig.oeLangID.UseTemplate), oTempl.PErrorMsg), false, oclServiceMessage.MessageStyle.Critical);
            }
        }

        /// <summary>
        /// Deletes files whose last write is more than intDelAfterHours hours ago; with 24, a file
        /// written 25 hours ago is removed. Errors for single files and for the folder are ignored.
        /// </summary>
        private void CleanFolder(string strSubfolder, int intDelAfterHours)
        {
            try
            {
                foreach (string strPath in Directory.GetFiles(strSubfolder))
                {
                    try
                    {
                        var     dat = File.GetLastWriteTime(strPath);
                        if ((DateTime.Now - dat).TotalHours > intDelAfterHours)
                            File.Delete(strPath);
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Writes any pending grouped line first so log lines keep their order, then raises
        /// EWriteLog; before the task number is known, lines go out as Service messages for task 0.
        /// Exceptions from handlers are swallowed.
        /// </summary>
        private void WriteLog(oclServiceMessage.MsgType messType, string strMsg, bool fAddToPrev, oclServiceMessage.MessageStyle messStyle)
        {
            try
            {
                if (this.mNotDownloadedMsgLog != null)
                    this.mNotDownloadedMsgLog.NotDownloadMsgCommit(this, false);

                int intTaskNumber;
                if (this.moPop3DownloadParms.PTaskNumber < 0)
                {
                    intTaskNumber = 0;
                    messType = oclServiceMessage.MsgType.Service;
                }
                else
                    intTaskNumber = this.moPop3DownloadParms.PTaskNumber;

                if (this.EWriteLog != null) this.EWriteLog(this, messType, intTaskNumber, strMsg, fAddToPrev, messStyle);
            }
            catch (Exception)
            {
            }
        }


        private void WriteLog(string strMsg, bool fAddToPrev, oclServiceMessage.MessageStyle messStyle)
        {
            this.WriteLog(MsgType.Normal, strMsg, fAddToPrev, messStyle);
        }

        private void WriteStatus(string strMsg)
        {
            if (this.EWriteStatus != null) this.EWriteStatus(this, strMsg);
        }

        /// <summary>
        /// Passes the inbound log entry on with this worker's task number.
        /// </summary>
        private void LogInbound(string strPop3Account, string strFrom, string strToOrig, string strCcOrig,
                                        string strFwdTo, string strSubject,
                                        int intSize, string strOrigIP)
        {
            this.moPop3Downloads.MLogInbound(this.moPop3DownloadParms.PTaskNumber, strPop3Account, strFrom, strToOrig, strCcOrig,
                                            strFwdTo, strSubject, intSize, strOrigIP);
        }
    }

}
