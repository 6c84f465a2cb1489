/*
 * Holds one queued outgoing SMTP message: its envelope sender and recipients, per-recipient SMTP
 * results, queue timing and the path of the file that holds the message. The shared oclOutgoing
 * object passed to the constructor supplies the queue folder, the priority header values, the time
 * limits and the notification templates. The MGetMsgText... methods pick a template, fill its
 * placeholders from this object's state and the stored results, and then insert the message
 * headers read from the file if asked. MReturnMsgNow must run before MGetMsgTextInQNotSentWarning,
 * because it sets the remaining retry hours that the warning text shows.
 */
using System;
using System.Collections.Generic;
using System.IO;
using GenUtilC;
using GenUtilB;
using PmgResources;

namespace TalneFen {
    /// <summary>
    /// The recipient lists and their result lists are read by index, so P_RcptToResult[i] must be
    /// the result for P_RcptTo[i]. The same holds for the two ...2Notify lists.
    /// </summary>
    public class oclQedSmtpMsg {
        public const int OUTGOINGSIZELIMIT_Default = 0;
        public const int SMTPRESULT_OK = 250;

        private const int MAX_HeaderLines = 10000;
        private const char SEP = ',';

        public enum ErrQedSmtpMsg {
            NoError = 0,
            NotListed = 28000,
            NoSection,
            NoMailFrom,
            FileNotFound,
            MissingRcptTo
        }

        public enum MsgPriority {
            Low = 0,
            Normal,
            High,
        }

        /// <summary>
        /// P_SendNotificationSet casts a parsed integer to this enum, so a text value of 2 gives
        /// TooBig. The cast does not check the range, so a number outside the listed members is
        /// stored as it is.
        /// </summary>
        public enum Notification {
            None = 0,
            Short,
            TooBig,
            Error,
            Error_NoOrigMsg,

        }

        /// <summary>
        /// Shared queue settings and templates. Several members dereference it, so it must be set
        /// before they are used.
        /// </summary>
        private oclOutgoing moOutgoing;
        /// <summary>
        /// Caches the priority on first read of P_MsgPriority. Null means it has not been worked
        /// out yet.
        /// </summary>
        private MsgPriority? mMsgPriority;
        private Notification menumNotification;
        /// <summary>
        /// Size limit from P_SendNotificationSet. Null means none was given, and MGetMsgTextTooBig
        /// then uses the limit passed to it.
        /// </summary>
        private int? mintSendNotificationSizeLimit;
        /// <summary>
        /// Set only by MReturnMsgNow and read by the still-queued warning text. It stays 0 until
        /// that method runs.
        /// </summary>
        private int mintRetryHrsLeft;
        private string mstrCompleteSubject;
        private string mstrFromInMessage;

        public oclQedSmtpMsg(oclOutgoing oOutgoing) {
            moOutgoing = oOutgoing;
            // The queue time is also the first "last notify" time, so PWarningForTransientErr
            // counts hours from queueing until a notification moves P_DateLastNotify.
            P_FreezeUntil = null;
            P_DateQueued = DateTime.Now;
            P_DateLastNotify = P_DateQueued;
            P_DisclaimerErrMsg = string.Empty;
            P_intTempErrRetryFreezeMult = 1;
        }

        #region >=10.0 from current ...Outgoing.cs

        public string P_MailFrom { get; set; }
        /// <summary>
        /// Drops everything after the first space, so trailing SMTP parameters do not show.
        /// </summary>
        public string P_MailFromClean { get { return MCleanAddr(P_MailFrom); } }
        
        public string P_MessageSubject { get; set; }

        public string P_PriorityHeaderValue { get; set; }
        public long P_Size { get; set; }
        public string P_SizeToString { get { return oclUtilC.ShowSize(P_Size); } }
        public bool P_BeingSent { get; set; }
        public DateTime P_DateLastNotify { get; set; }
        public DateTime P_DateQueued { get; set; }
        public string P_DateQueuedToString { get
            { return P_DateQueued.ToShortDateString() + " " + P_DateQueued.ToShortTimeString(); } }
        public bool P_Done { get; set; }
        public DateTime? P_FreezeUntil { get; set; }

        /// <summary>
        /// A message is frozen only while the current time is before P_FreezeUntil. Once that time
        /// has passed, or when it is null, the message counts as not frozen.
        /// </summary>
        public bool P_IsFrozen { get {
            if (P_FreezeUntil != null) {
                return DateTime.Now < (DateTime)P_FreezeUntil;
            } else {
                return false;
            }
        } }

        public List<string> P_RcptTo { get; set; }

        /// <summary>
        /// Creates the list on first use, so callers never have to create P_RcptTo themselves.
        /// </summary>
        public void M_RcptToAdd(string strNewVal) {
            if (P_RcptTo == null) {
                P_RcptTo = new List<string>();
            }
            P_RcptTo.Add(strNewVal);
        }

        public string P_RcptToToString {
            get {
                if (P_RcptTo == null || P_RcptTo.Count == 0) {
                    return String.Empty;
                }
                else {
                    // Works on a copy of the list, so the addresses stored in P_RcptTo keep their
                    // parameters.
                    string[] arrAddr = P_RcptTo.ToArray();
                    for (int i = 0; i < arrAddr.Length; i++) {
                        arrAddr[i] = MCleanAddr(arrAddr[i]);
                    }
                    return String.Join(", ", arrAddr);
                }
            }
        }

        public List<string> P_RcptToResult { get; set; }

        public void P_RcptToResultAdd(string strNewVal) {
            if (P_RcptToResult == null) {
                P_RcptToResult = new List<string>();
            }
            P_RcptToResult.Add(strNewVal);
        }

        public bool P_SendToArchive { get; set; }
        public string P_LastTransientError { get; set; }

        public List<string> P_RcptTo2Notify { get; set; }
        public List<string> P_RcptToResult2Notify { get; set; }

        public void P_RcptToResult2NotifyAdd(string strNewVal) {
            if (P_RcptToResult2Notify == null) {
                P_RcptToResult2Notify = new List<string>();
            }
            P_RcptToResult2Notify.Add(strNewVal);
        }

        public int P_intDsnOptions { get; set; }

        public int P_intTempErrRetryFreezeMult { get; set; }

        public bool P_fSendDirect { get; set; }
        public string P_DeletedByAdmin { get; set; }
        public string P_ErrorInfo { get; set; }
        public string P_DisclaimerErrMsg { get; set; }
        public string P_FileName { get; set; }
        /// <summary>
        /// The getter returns only the file name. The setter joins the given name to the folder of
        /// moOutgoing.P_OutQFile, so setting "x.eml" points P_FileName at that file in the queue
        /// folder.
        /// </summary>
        public string P_FileKey {
            get { return Path.GetFileName(P_FileName); }
            set { P_FileName = Path.Combine(Path.GetDirectoryName(moOutgoing.P_OutQFile), value); }
        }
        public string P_FileKeyShort { get { return Path.GetFileNameWithoutExtension(P_FileName); } }
        /// <summary>
        /// The priority is worked out once and cached. If P_PriorityHeaderValue changes after the
        /// first read, the cached value does not change. A header value that matches neither
        /// configured value, including null, gives Normal.
        /// </summary>
        public MsgPriority P_MsgPriority {
            get {
                if (mMsgPriority == null) {
                    if (string.Equals(P_PriorityHeaderValue, moOutgoing.P_strHeaderValHighPri,
                        StringComparison.InvariantCultureIgnoreCase)) {
                        mMsgPriority = MsgPriority.High;
                    }
                    else if (string.Equals(P_PriorityHeaderValue, moOutgoing.P_strHeaderValLowPri,
                        StringComparison.InvariantCultureIgnoreCase)) {
                        mMsgPriority = MsgPriority.Low;
                    }
                    else {
                        mMsgPriority = MsgPriority.Normal;
                    }
                }
                return (MsgPriority)mMsgPriority;
            }
        }

        public string P_MsgPriorityLabel
        {
            get
            {
                switch (P_MsgPriority) {
                    case TalneFen.oclQedSmtpMsg.MsgPriority.High: return PmgResources.Properties.Resources.OUTQPRIORITY_High;
                    case TalneFen.oclQedSmtpMsg.MsgPriority.Low: return PmgResources.Properties.Resources.OUTQPRIORITY_Low;
                    default: return PmgResources.Properties.Resources.OUTQPRIORITY_Normal;
                }
            }
        }

        /// <summary>
        /// Checks run in a fixed order and the first failure wins. A message with no sender and no
        /// file reports NoMailFrom only.
        /// </summary>
        public ErrQedSmtpMsg MCheckForErrors(out string strErrMsg) {
            if (string.IsNullOrEmpty(P_MailFrom)) {
				strErrMsg = "Outgoing message properties not found (or empty 'Mail From' part)";
                return ErrQedSmtpMsg.NoMailFrom;
            }
            if (!File.Exists(P_FileName)) {
				strErrMsg = "File containing outgoing message not found";
                return ErrQedSmtpMsg.FileNotFound;
            }
            if (P_RcptTo == null || P_RcptTo.Count == 0) {
                strErrMsg = "RCPT TO-list empty";
                return ErrQedSmtpMsg.MissingRcptTo;
            }
            strErrMsg = string.Empty;
            return ErrQedSmtpMsg.NoError;
        }

        /// <summary>
        /// Copies the file into the "MsgsWithErr" subfolder of the queue folder and leaves the
        /// original in place. File.Copy does not overwrite, so a file of the same name already in
        /// the subfolder makes the copy fail. In that case false is returned with the exception
        /// text in strMsg.
        /// </summary>
        public bool MCopyToErrSubDir(out string strMsg) {
            string strErrSubDir = Path.Combine(moOutgoing.P_OutQFolder, "MsgsWithErr");
            string strErrMsg;
            if (oclUtilC.CheckCreateFolder(strErrSubDir, out strErrMsg)) {
                try {
                    File.Copy(P_FileName, Path.Combine(strErrSubDir, Path.GetFileName(P_FileName)));
					strMsg = string.Format("Message in file {0} has been copied to {1} subfolder.", P_FileKey,
                        "MsgsWithErr");
                    return true;
                }
                catch (Exception ex) {
					strMsg = string.Format("Could not copy message in file {0} to {1} subfolder: {2}", P_FileKey,
                        "MsgsWithErr", ex.Message);
                    return false;
                }
            }
            else {
				strMsg = string.Format("Could not copy message in file {0} to {1} subfolder. Subfolder unavailable: {2}.",
					P_FileKey, "MsgsWithErr", strErrMsg);
                return false;
            }
        }

        public static string MCleanAddr(string strDirtyAddr) {
            string[] arrStr = strDirtyAddr.Split(new char[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
            if (arrStr.Length == 0) {
                return "<>";
            }
            else {
                return arrStr[0];
            }
        }

        /// <summary>
        /// Also returns the cleaned sender through the out parameter, so callers do not have to
        /// clean it again.
        /// </summary>
        public bool MHasMailFromEmpty(out string strMailFromClean) {
            strMailFromClean = MCleanAddr(P_MailFrom);
            return string.Equals(strMailFromClean, "<>");
        }

        /// <summary>
        /// Parses "kind[,limit]". For example, "2,500000" gives TooBig with a limit of 500000, and
        /// "2" gives TooBig with no limit. Text that does not parse leaves the default, which is
        /// None and no limit. The split makes at most two parts, so in "1,2,3" the second part is
        /// "2,3", which does not parse and leaves the limit null.
        /// </summary>
        public void P_SendNotificationSet(string strParam) {
            Notification eNotif = Notification.None;
            int? intLimit = null;
            if (!string.IsNullOrEmpty(strParam)) {
                string[] arrStr = strParam.Split(new char[] { ',' }, 2, StringSplitOptions.RemoveEmptyEntries);
                if (arrStr.Length >= 1) {
                    int intParsed;
                    if (int.TryParse(arrStr[0], out intParsed)) {
                        eNotif = (Notification)intParsed;
                    }
                }
                if (arrStr.Length >= 2) {
                    int intParsed;
                    if (int.TryParse(arrStr[1], out intParsed)) {
                        intLimit = intParsed;
                    }
                }
            }
            menumNotification = eNotif;
            mintSendNotificationSizeLimit = intLimit;
        }

        public Notification P_SendNotification {
            get { return menumNotification; }
            // Setting the kind directly clears any stored size limit. Only P_SendNotificationSet
            // can store a limit.
            set {
                menumNotification = value;
                mintSendNotificationSizeLimit = null;
            }
        }

        public int? P_SendNotificationSizeLimit { get { return mintSendNotificationSizeLimit; } }

        /// <summary>
        /// Looks only at the first recipient entry, using a case-insensitive substring search for
        /// "notify=never" anywhere in the raw entry. It returns false when there are no recipients.
        /// </summary>
        public bool PNotifyNever {
            get {
                if (P_RcptTo == null || P_RcptTo.Count == 0) {
                    return false;
                }
                else {
                    return P_RcptTo[0].IndexOf("notify=never", StringComparison.InvariantCultureIgnoreCase) >= 0;
                }
            }
        }

        /// <summary>
        /// Fills the deleted-by-admin template. Each recipient goes on its own line with a leading
        /// space, and the last line break is removed before insertion. The SMTP dialog text comes
        /// from GetTempErr, so it is the last transient error or the first transient result.
        /// </summary>
        public string MGetMsgTxtDeletedByAdmin(out string strSubjectPrefix) {
            string strMsg = moOutgoing.P_MsgTemplateDeletedByAdmin.PText;
            strSubjectPrefix = moOutgoing.P_MsgTemplateDeletedByAdmin.PSubjectPrefix;
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%Admin%", P_DeletedByAdmin);
            string strRcptTo = String.Empty;
            if (P_RcptTo != null) {
                foreach (string strIt in P_RcptTo) {
                    strRcptTo += " " + MCleanAddr(strIt) + Environment.NewLine;
                } 
            }
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%UnsuccessfulRecipients%",
                oclUtilC.RemoveTrailingCrLf(strRcptTo));
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%ErrorMessage%", P_ErrorInfo);

            string strTempErrNow = GetTempErr();
            
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%SmtpDialog%", strTempErrNow);
            CheckToInsertMsgHdrs(ref strMsg);
            return strMsg;
        }

        public string MGetMsgTextGenericNotSent(string strMoreInfo, out string strSubjectPrefix) {
			string strMsg = moOutgoing.P_MsgTemplateNotSentGeneric.PText;
			strSubjectPrefix = moOutgoing.P_MsgTemplateNotSentGeneric.PSubjectPrefix;
			strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%ErrorMessage%",
				string.IsNullOrEmpty(strMoreInfo) ? PmgResources.Properties.Resources.GEN_NotAvailable : strMoreInfo);
			CheckToInsertMsgHdrs(ref strMsg);
			return strMsg;
        }

        /// <summary>
        /// When fOnlyCurrent is set and the current-attempt recipient list exists, that pair of
        /// lists is used. Otherwise the full lists are used.
        /// </summary>
        public string MGetMsgTextSent(bool fSmtpDirect, bool fOnlyCurrent, bool fWillBeDeleted, 
			out string strSubjectPrefix, out bool fExBad) {
            List<string> lstRcptTo;
            List<string> lstRcptToResult;
            if (fOnlyCurrent && P_RcptTo2Notify != null) {
                lstRcptTo = P_RcptTo2Notify;
                lstRcptToResult = P_RcptToResult2Notify;
            }
            else {
                lstRcptTo = P_RcptTo;
                lstRcptToResult = P_RcptToResult;
            }

            // Sorts the results into "some good" and "some bad" and stops as soon as both are
            // found. For example, "250" and "550 no such user" give both flags, so the mixed
            // template is chosen. No results at all leave both flags false, so the unsuccessful
            // template is used. This loop uses the exact-match overload of MSmtpResultOK.
            bool fExGood = false;
            fExBad = false;
            if (lstRcptToResult != null) {
                foreach (string strRcptToResIt in lstRcptToResult) {
                    bool fSmtpResultGood = MSmtpResultOK(strRcptToResIt);
                    fExGood = fExGood | fSmtpResultGood;
                    fExBad = fExBad | !fSmtpResultGood;
                    if (fExGood && fExBad) {
                        break;
                    }
                }
            }

            oclTemplate oMsg;
            if (fExGood && !fExBad) {
                oMsg = moOutgoing.P_MsgTemplateSentSucc;
            }
            else if (fExGood && fExBad) {
                oMsg = moOutgoing.P_MsgTemplateSentSuccUnsucc;
            }
            else {
                oMsg = moOutgoing.P_MsgTemplateSentUnsucc;
            }

            string strMsg = oMsg.PText;
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%MessageSize%", P_SizeToString);

            // Passes the opposite of fSmtpDirect as the flag for the "ToSmtpRelay" section.
            strMsg = oclTemplate.SectionInText(strMsg, "ToSmtpRelay", !fSmtpDirect);

            if (oMsg.PType == oclTemplate.TemplateType.SentSuccessful
                || oMsg.PType == oclTemplate.TemplateType.SentSuccUnsucc) {
                string strRcptTo = string.Empty;
                // Successful recipients are listed cleaned of parameters, each indented by two
                // spaces.
                for (int i = 0; i < lstRcptToResult.Count; i++) {
                    if (MSmtpResultOK(lstRcptToResult[i])) {
                        strRcptTo += "  " + MCleanAddr(lstRcptTo[i]) + Environment.NewLine;
                    }
                }
                strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%SuccessfulRecipients%",
                    oclUtilC.RemoveTrailingCrLf(strRcptTo));
            }

            if (oMsg.PType == oclTemplate.TemplateType.SentSuccUnsucc
                || oMsg.PType == oclTemplate.TemplateType.SentUnsuccessful) {
                string strRcptTo = string.Empty;
                string strTempRcptTo = string.Empty;
                if (lstRcptToResult != null) {
				    for (int i = 0; i < lstRcptToResult.Count; i++) {
                        bool fIsTransient;
                        // Failed recipients are split by the transient flag. Permanent failures
                        // always go to %UnsuccessfulRecipients%. Transient failures go to
                        // %TempErrRecipients% only when the message will be deleted. Each entry is
                        // a PPrefix1 line with the raw recipient, followed by a PPrefix2 line with
                        // its result.
                        if (!MSmtpResultOK(lstRcptToResult[i], out fIsTransient)) {
                            if (fIsTransient) {
                                if (fWillBeDeleted) {
                                    strTempRcptTo += oMsg.PPrefix1 + lstRcptTo[i] + Environment.NewLine;
                                    strTempRcptTo += oMsg.PPrefix2 + lstRcptToResult[i] + Environment.NewLine;
                                }
                            }
                            else {
                                strRcptTo += oMsg.PPrefix1 + lstRcptTo[i] + Environment.NewLine;
                                strRcptTo += oMsg.PPrefix2 + lstRcptToResult[i] + Environment.NewLine;
                            }
                        }
                    }
                }
                strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%UnsuccessfulRecipients%",
                    oclUtilC.RemoveTrailingCrLf(strRcptTo));
                strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%TempErrRecipients%",
                    oclUtilC.RemoveTrailingCrLf(strTempRcptTo));
                // The "Has..." section flags follow whether any recipient text was built for each
                // group.
                strMsg = oclTemplate.SectionInText(strMsg, "HasUnsuccessfulRecipients", !string.IsNullOrEmpty(strRcptTo));
                strMsg = oclTemplate.SectionInText(strMsg, "HasTempErrRecipients", !string.IsNullOrEmpty(strTempRcptTo));
            }

            strSubjectPrefix = oMsg.PSubjectPrefix;

            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%ReportingMTA%", oclInetMail.GetFQDN());

            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%QueuedDateTime%", P_DateQueued.ToShortDateString()
                + " " + P_DateQueued.ToShortTimeString());

            // The "Deleted" and "NotDeleted" sections get opposite flags, both taken from
            // fWillBeDeleted.
            strMsg = oclTemplate.SectionInText(strMsg, "Deleted", fWillBeDeleted);
            strMsg = oclTemplate.SectionInText(strMsg, "NotDeleted", !fWillBeDeleted);

            CheckToInsertMsgHdrs(ref strMsg);

            return strMsg;
        }

		public string MGetMsgTextTooBig(int intIspSizeLimitToUse, out string strSubjectPrefix) {
			string strMsg = moOutgoing.P_MsgTemplateNotSentTooBig.PText;
			strSubjectPrefix = moOutgoing.P_MsgTemplateNotSentTooBig.PSubjectPrefix;
			strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%MessageSize%", P_SizeToString);
			// A limit stored by P_SendNotificationSet wins over the limit passed in. For example,
			// with no stored limit and a parameter of 10485760, the text shows ShowSize(10485760).
			int intSizeForNotification = mintSendNotificationSizeLimit != null
				? (int)mintSendNotificationSizeLimit : intIspSizeLimitToUse;
			strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%SizeLimit%",
				oclUtilC.ShowSize(intSizeForNotification));
			CheckToInsertMsgHdrs(ref strMsg);
			return strMsg;
		}

        public string MGetMsgTextInQNotSentWarning(out string strSubjectPrefix) {
            string strMsg = moOutgoing.P_MsgTemplateStillQueued.PText;
            strSubjectPrefix = moOutgoing.P_MsgTemplateStillQueued.PSubjectPrefix;
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%Priority%", P_MsgPriorityLabel);
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%QueuedDateTime%", P_DateQueuedToString);
            // This uses the value set by the latest MReturnMsgNow call, or 0 if that method has
            // not been called.
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%RetryHrsLeft%", mintRetryHrsLeft.ToString());

            strMsg = oclTemplate.SectionInText(strMsg, "ErrorMessage", true);
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%ErrorMessage%", GetTempErr());
            string strRcptTo = string.Empty;
            if (P_RcptToResult != null) {
                for (int i = 0; i < P_RcptToResult.Count; i++) {
                    bool fIsTempErr;
                    // Lists only recipients whose result is not OK and is flagged transient. Both
                    // calls are evaluated because of the single "&", so fIsTempErr is always set
                    // before it is read. The "MessageIsFrozen" section is then given false.
                    if (!MSmtpResultOK(P_RcptToResult[i], out fIsTempErr) & fIsTempErr) {
                        strRcptTo += moOutgoing.P_MsgTemplateStillQueued.PPrefix1 + P_RcptTo[i] + Environment.NewLine;
                        strRcptTo += moOutgoing.P_MsgTemplateStillQueued.PPrefix2 + P_RcptToResult[i] + Environment.NewLine;
                    }
                }
            }
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%TempErrRecipients%",
                oclUtilC.RemoveTrailingCrLf(strRcptTo));
            strMsg = oclTemplate.SectionInText(strMsg, "HasTempErrRecipients", !string.IsNullOrEmpty(strRcptTo));
            strMsg = oclTemplate.SectionInText(strMsg, "MessageIsFrozen", false);

            CheckToInsertMsgHdrs(ref strMsg);
            return strMsg;
        }

        public string MGetMsgTextSmtpError(out string strSubjectPrefix) {
            string strMsg = moOutgoing.P_MsgTemplateSmtpError.PText;
            strSubjectPrefix = moOutgoing.P_MsgTemplateSmtpError.PSubjectPrefix;
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%MessageSize%", P_SizeToString);
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%ErrorMessage%", P_ErrorInfo);
            strMsg = oclUtilC.ReplaceCaseInsensitive(strMsg, "%SmtpDialog%", GetTempErr());
            CheckToInsertMsgHdrs(ref strMsg);
            return strMsg;
        }

        /// <summary>
        /// The message file is read only when the text contains the placeholder, matched in any
        /// case. If reading fails, the resource text for "not available" is inserted in place of
        /// the read error.
        /// </summary>
        private void CheckToInsertMsgHdrs(ref string strText) {
            if (strText.IndexOf("%MessageHeaders%", StringComparison.InvariantCultureIgnoreCase) >= 0) {
                string strMsgIncludingHeaders;
                if (MGetHeaderText(false, out strMsgIncludingHeaders)) {
                    strText = oclUtilC.ReplaceCaseInsensitive(strText, "%MessageHeaders%", strMsgIncludingHeaders);
                } else {
                    strText = oclUtilC.ReplaceCaseInsensitive(strText, "%MessageHeaders%", PmgResources.Properties.Resources.GEN_NotAvailable);
                }
            }
        }

        /// <summary>
        /// Returns true only when the result string is exactly "250". A result such as "250 OK" is
        /// not OK here, unlike the overload below that goes through GetReplyCode.
        /// </summary>
        public static bool MSmtpResultOK(string strResult) {
            return string.Equals(strResult, SMTPRESULT_OK.ToString());
        }

        /// <summary>
        /// The transient flag comes from oclInetMail.GetReplyCode, and only a parsed code of 250
        /// counts as OK.
        /// </summary>
        public static bool MSmtpResultOK(string strResult, out bool fTransientErr) {
            int intResult = oclInetMail.GetReplyCode(strResult, out fTransientErr);
            return  intResult == SMTPRESULT_OK;
        }

        /// <summary>
        /// Prefers the stored last transient error. When that is empty, it falls back to the first
        /// transient recipient result, or to the resource text for "not available".
        /// </summary>
        private string GetTempErr() {
            string strTempErrNow = P_LastTransientError;
            if (string.IsNullOrEmpty(strTempErrNow)) {
                strTempErrNow = MSmtpResults_GetFirstTempError(false);
            }
            return strTempErrNow;
        }

        /// <summary>
        /// Rounds the age to whole hours for the out value and the retry hours, but compares the
        /// unrounded age with the limit. For example, with a limit of 48, an age of 50.4 hours
        /// gives 50, retry hours of 0 (clamped from -2) and true. An age of 47.6 hours gives 48,
        /// retry hours of 0 and false. Math.Round rounds halves to the even number.
        /// </summary>
        public bool MReturnMsgNow(out int intAgeHrs) {
            double dblAgeHrs = (DateTime.Now - P_DateQueued).TotalHours;
            intAgeHrs = Convert.ToInt32(Math.Round(dblAgeHrs));
            mintRetryHrsLeft = moOutgoing.P_intReturnNotSentAfter - intAgeHrs;
            if (mintRetryHrsLeft < 0) {
                mintRetryHrsLeft = 0;
            }
            return dblAgeHrs > moOutgoing.P_intReturnNotSentAfter;
        }

        /// <summary>
        /// Compares the hours since the last notification with the threshold for the message
        /// priority. For example, 13 hours against a High threshold of 12 gives true.
        /// </summary>
        public bool PWarningForTransientErr {
            get {
                double dblAgeHrs = (DateTime.Now - P_DateLastNotify).TotalHours;
                switch (P_MsgPriority) {
                    case MsgPriority.Low: return dblAgeHrs > moOutgoing.P_intNotifyNotSentLow;
                    case MsgPriority.High: return dblAgeHrs > moOutgoing.P_intNotifyNotSentHigh;
                    default: return dblAgeHrs > moOutgoing.P_intNotifyNotSentNormal;
                }
            }
        }

        /// <summary>
        /// Uses the exact-match "250" test on the full result list. An empty or null list gives
        /// false.
        /// </summary>
        public bool P_SmptResultHasAtLeast1Successful {
            get {
                if (P_RcptToResult != null && P_RcptToResult.Count > 0) {
                    foreach (string s1 in P_RcptToResult) {
                        if (MSmtpResultOK(s1)) {
                            return true;
                        }
                    }
                }
                return false;
            }
        }

        public bool P_SmtpResult2NotifyHasAtLeast1Successful {
            get {
                if (P_RcptToResult2Notify != null && P_RcptToResult2Notify.Count > 0) {
                    foreach (string s1 in P_RcptToResult2Notify) {
                        if (MSmtpResultOK(s1)) {
                            return true;
                        }
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Checks only the current-attempt results. It is true as soon as any reply code is 500 or
        /// above.
        /// </summary>
        public bool P_SmtpResultsCurrent_HasPermanentErrors {
            get {
                if (P_RcptToResult2Notify != null && P_RcptToResult2Notify.Count > 0) {
                    foreach (string s1 in P_RcptToResult2Notify) {
                        bool fNotUsed;
                        if (oclInetMail.GetReplyCode(s1, out fNotUsed) >= 500) {
                            return true;
                        }
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Returns the first whole result string flagged transient by GetReplyCode. When there is
        /// none, the flag chooses between the resource text for "not available" and an empty
        /// string.
        /// </summary>
        public string MSmtpResults_GetFirstTempError(bool fReturnEmptyIfNotAvail) {
            string strFirstTemp;

            if (P_RcptToResult != null) {
                foreach (string s1 in P_RcptToResult) {
                    bool fTempErr;
                    oclInetMail.GetReplyCode(s1, out fTempErr);
                    if (fTempErr) {
                        return s1;
                    }
                }
            }

            strFirstTemp = PmgResources.Properties.Resources.GEN_NotAvailable;
            if (!fReturnEmptyIfNotAvail) {
                return strFirstTemp;
            }
            return string.Empty;

        }

        #endregion 

        /// <summary>
        /// Reads lines up to the first empty line, which ends the header block, or to the end of
        /// the file. The file is opened with FileShare.Read so other readers can still open it.
        /// When asked, it drops a line that starts with "Content-type" (case-sensitive) and the
        /// continuation lines that follow it, which begin with a tab or space. Any exception gives
        /// false, with an error text in place of the headers.
        /// </summary>
        public bool MGetHeaderText(bool fRemoveContentTypeHeader, out string strMsgHeaders) {
            strMsgHeaders = string.Empty;
            try {
                using (StreamReader oSr = new StreamReader(new FileStream(P_FileName, FileMode.Open, FileAccess.Read, FileShare.Read))) {
                    string strRow;
                    bool fRemovedRow = false;
                    while (!oSr.EndOfStream) {
                        strRow = oSr.ReadLine();
                        if (string.IsNullOrEmpty(strRow)) {
                            break;
                        }
                        if (fRemoveContentTypeHeader) {
                            if (fRemovedRow) {
                                fRemovedRow = strRow[0] == '\t' || strRow[0] == ' ';
                            }
                            else {
                                fRemovedRow = strRow.StartsWith("Content-type");
                            }
                        }
                        if (!fRemovedRow) {
                            strMsgHeaders += strRow + Environment.NewLine;
                        }
                    }
                }
                return true;
            }
            catch (Exception ex) {
                strMsgHeaders = string.Format("Error reading message file ({0}): {1}", P_FileKey, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Parses the headers on first use and caches both the subject and the From address. When
        /// the header read fails, the error text is returned and nothing is cached, so the next
        /// read tries again.
        /// </summary>
        public string P_CompleteSubject {
            get {
                if (mstrCompleteSubject != null) {
                    return mstrCompleteSubject;
                }
                else {
                    var strErr = GetDetailsFromRebex();
                    if (strErr != null) {
                        return strErr;
                    }
                    else {
                        return mstrCompleteSubject;
                    }
                }
            }
        }

        /// <summary>
        /// Shares one parse with P_CompleteSubject, so reading either property fills both cached
        /// fields.
        /// </summary>
        public string P_FromInMsg {
            get {
                if (mstrFromInMessage != null) {
                    return mstrFromInMessage;
                }
                else {
                    var strErr = GetDetailsFromRebex();
                    if (strErr != null) {
                        return strErr;
                    }
                    else {
                        return mstrFromInMessage;
                    }
                }
            }
        }

        /// <summary>
        /// Returns null on success and the read error text on failure. The properties that call it
        /// rely on this to tell the two cases apart.
        /// </summary>
        private string GetDetailsFromRebex() {
            string strHeaders;
            if (!MGetHeaderText(false, out strHeaders)) {
                return strHeaders;
            }
            var oRebex = new RenroLin.oclVBPop3AccountRebex();
            oRebex.M_ConstructMessage(true, strHeaders);
            mstrCompleteSubject = oRebex.get_PIncSubject(true);
            mstrFromInMessage = oRebex.get_PIncFrom(true, 0,
                RenroLin.oclVBPop3AccountRebex.MailAddressField.Address);
            return null;
        }

        /// <summary>
        /// Returns false for an empty file name or when deletion throws. File.Delete does not throw
        /// for a file that is already gone, so that case returns true.
        /// </summary>
        public bool MDeleteFromQueue() {
            if (string.IsNullOrEmpty(P_FileName)) {
                return false;
            }
            try {
                File.Delete(P_FileName);
                return true;
            }
            catch (Exception) {
                return false;
            }
        }

    }

}
