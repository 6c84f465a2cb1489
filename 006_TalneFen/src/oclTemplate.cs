/*
 * Loads, caches and installs the text templates used for mail notifications and disclaimers. Each
 * instance is bound to one TemplateType, and PFileName maps that type and a language to a file.
 * The active copy lives in a Templates folder under the configuration folder, and
 * language-specific defaults sit in a Templates folder under the application path. Reading PText
 * or PSubjectPrefix calls GetText, which rereads the active file only when its last write time
 * changes and splits off leading lines depending on the type. MCreateDefault and the static
 * create-all methods copy or write defaults into the active folder. SectionInText unwraps or drops
 * tagged sections of finished text.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Collections.Generic;
using GenUtilC;


namespace TalneFen
{
    /// <summary>
    /// Each instance caches one template file: the last write time seen, the parsed subject prefix,
    /// the body text, up to two prefix lines and the message of the last failure.
    /// </summary>
    public class oclTemplate
    {
        //
        // Enum TemplateType
        public enum TemplateType 
        {
            /// <summary>
            /// Undefined is the enum's default value. PFileName gives it the placeholder name
            /// TemplateNameNotInitialized, and MCreateDefault writes nothing for it.
            /// </summary>
            Undefined = 0,
            DisclaimerText = 1, 
            DisclaimerHtml = 2, 
            SentSuccessful    = 3,
            SentSuccUnsucc  = 4,
            SentUnsuccessful  = 5,
            NotSentGeneric  = 6,
            NotSentSmtpError  = 7,
            NotSentTooBig = 8,
            DeletedByAdmin  = 9,
            StillQueued     = 10,
            NotReceivedTooBig  = 11,
            UnknownInDomain  = 12,
            LeftCompany  = 13,
            BounceTooBig = 14,
            Intercepted = 15,
            VCheck = 16,
            InterceptedBounce = 17
        }

        //
        // Keywords for outgoing

        public const string KEYWORD_Mta = "%ReportingMTA%";
        /// <summary>
        /// Placeholders wrapped in percent signs that may appear in outgoing-mail notification
        /// templates; this class loads them as part of the text but does not replace them.
        /// </summary>
        public const string KEYWORD_Size = "%MessageSize%";
        public const string KEYWORD_SuccessfulRecipients = "%SuccessfulRecipients%";
        public const string KEYWORD_UnsuccessfulRecipients = "%UnsuccessfulRecipients%";
        public const string KEYWORD_TempErrRecipients = "%TempErrRecipients%";
        public const string KEYWORD_ErrorMsg = "%ErrorMessage%";
        public const string KEYWORD_SmtpDialog = "%SmtpDialog%";
        public const string KEYWORD_SizeLimit = "%SizeLimit%";
        public const string KEYWORD_Admin = "%Admin%";
        public const string KEYWORD_Priority = "%Priority%";
        public const string KEYWORD_QueuedDateTime = "%QueuedDateTime%";
        public const string KEYWORD_DeletedInDays = "%DeletedInDays%";
        public const string KEYWORD_MessageHeaders = "%MessageHeaders%";
        public const string KEYWORD_Pop3Server = "%Pop3Server%";
        public const string KEYWORD_Pop3UserName = "%Pop3UserName%";
        public const string KEYWORD_MsgFile = "%FileContainingMessage%";

        //
        // Keywords for incoming
        public const string KEYWORD_Attachments = "%ListOfAttachments%";
        /// <summary>
        /// Placeholders for incoming-mail notification templates, carried through the loaded text
        /// in the same way as those above.
        /// </summary>
        public const string KEYWORD_MsgSubject = "%MsgSubject%";
        public const string KEYWORD_RetryHrsLeft = "%RetryHrsLeft%";

        // Sections of templates which are only used in certain cases

        public const string SECTION_WillBeDeleted = "WillBeDeleted";
        /// <summary>
        /// Section names for SectionInText, which wraps each one in angle brackets, so
        /// SECTION_Deleted marks text between &lt;Deleted&gt; and &lt;/Deleted&gt;, matched
        /// regardless of case.
        /// </summary>
        public const string SECTION_VcheckInfectedAttached = "InfectedAttached";
        public const string SECTION_ErrorMsg = "ErrorMessage";
        public const string SECTION_IsFrozen = "MessageIsFrozen";
        public const string SECTION_ToSmtpRelay = "ToSmtpRelay";
        public const string SECTION_Deleted = "Deleted";
        public const string SECTION_NotDeleted = "NotDeleted";
        public const string SECTION_HasUnsuccessfulRecipients = "HasUnsuccessfulRecipients";
        public const string SECTION_HasTempErrRecipients = "HasTempErrRecipients";

        // Constants
        private const string SUBDIR_Template = "Templates";
        /// <summary>
        /// Delimiter handed to oclUtilC.Token when splitting off the leading lines of a template,
        /// and also used to wrap the HTML disclaimer body.
        /// </summary>
        private const string CRLF = "\r\n";

        //
        // Variables
        private oclConfig moConfig;
        /// <summary>
        /// Fixed at construction; it selects the file name in PFileName, the line layout in GetText
        /// and the default source in MCreateDefault.
        /// </summary>
        private oclTemplate.TemplateType mTemplateType;
        /// <summary>
        /// Starts at MinValue, which differs from both the MaxValue fallback and a missing file's
        /// 1601 date, so the first GetText attempts a read.
        /// </summary>
        private DateTime mdatetimeLastFileDate = DateTime.MinValue;
        private string mstrSubjectPrefix = String.Empty;
        /// <summary>
        /// Body text left after the leading lines a type consumes; it keeps the previous successful
        /// content when a later read fails.
        /// </summary>
        private string mstrText = String.Empty;
        private string mstrPrefix1 = String.Empty;
        private string mstrPrefix2 = String.Empty;
        private string mstrErrorMsg = String.Empty;

        //
        // Constructor
        public oclTemplate(oclConfig oConfig, oclTemplate.TemplateType templateType)
        {
            moConfig = oConfig;
            mTemplateType = templateType;
        }

        //
        // Properties
        public oclTemplate.TemplateType PType
        {
            get { return mTemplateType; }
        }

        /// <summary>
        /// Holds the message from the most recent GetText or MCreateDefault, each of which clears
        /// it first, so it describes only that call.
        /// </summary>
        public string PErrorMsg
        {
            get { return mstrErrorMsg; }
        }

        /// <summary>
        /// Reading this property runs GetText first, so it reflects the file on disk. For most
        /// types the value is already bracketed with a trailing space, e.g. "[Sent] ", or is empty.
        /// </summary>
        public string PSubjectPrefix
        {
            get { GetText(); return mstrSubjectPrefix; }
        }

        /// <summary>
        /// Unlike PText and PSubjectPrefix, this getter and PPrefix2 do not call GetText, so they
        /// stay empty until one of those properties has been read at least once.
        /// </summary>
        public string PPrefix1      // available only for some templates, empty string from other templates
        {
            get { return mstrPrefix1; }
        }

        public string PPrefix2      // available only for some templates, empty string from other templates
        {
            get { return mstrPrefix2; }
        }

        /// <summary>
        /// Each read checks the file's last write time and reparses the file when it has changed,
        /// so template edits take effect without a restart. After a failed read, the earlier text
        /// is returned and PErrorMsg is set.
        /// </summary>
        public string PText
        {
            get { GetText(); return mstrText; }
        }

        //
        // Methods

        public string PFileName(oclConfig.oeLangID enumLangID)
        {
            // UseTemplate gives an empty language suffix. The zero value of oeLangID shares the
            // English branch and yields En, and any other value leaves the LangNotInitialized
            // marker in the name.
            string strLang = "LangNotInitialized";
            switch (enumLangID)
            {
                case oclConfig.oeLangID.UseTemplate: strLang = string.Empty; break;
                case default(oclConfig.oeLangID):
                case oclConfig.oeLangID.English: strLang = "En"; break;
                case oclConfig.oeLangID.German: strLang = "De"; break;
                case oclConfig.oeLangID.French: strLang = "Fr"; break;
            }
             // Disclaimer names ignore the language, while every other named type appends the
             // suffix. For example, StillQueued gives OutgoingStillQueuedDe.txt with German and
             // OutgoingStillQueued.txt with UseTemplate.
             string strName = "TemplateNameNotInitialized";

            switch (this.PType)
            {
                case TemplateType.DisclaimerText: strName = "Disclaimer.txt"; break;
                case TemplateType.DisclaimerHtml: strName = "Disclaimer.htm"; break;
                case TemplateType.InterceptedBounce: strName = String.Format("IncomingInterceptedBounce{0}.txt", strLang); break;
                case TemplateType.Intercepted: strName = String.Format("IncomingIntercepted{0}.txt", strLang); break;
                case TemplateType.LeftCompany: strName = String.Format("IncomingLeftOrg{0}.txt", strLang); break;
                case TemplateType.BounceTooBig: strName = String.Format("IncomingTooBigBounceMsg{0}.txt", strLang); break;
                case TemplateType.NotReceivedTooBig: strName = String.Format("IncomingTooBig{0}.txt", strLang); break;
                case TemplateType.UnknownInDomain: strName = String.Format("IncomingUnknownInDomain{0}.txt", strLang); break;
                case TemplateType.VCheck: strName = String.Format("IncomingVCheck{0}.txt", strLang); break;
                case TemplateType.DeletedByAdmin: strName = String.Format("OutgoingDeletedByAdmin{0}.txt", strLang); break;
                case TemplateType.NotSentGeneric: strName = String.Format("OutgoingNotSentGenericError{0}.txt", strLang); break;
                case TemplateType.NotSentSmtpError: strName = String.Format("OutgoingNotSentSmtpError{0}.txt", strLang); break;
                case TemplateType.NotSentTooBig: strName = String.Format("OutgoingNotSentTooBig{0}.txt", strLang); break;
                case TemplateType.SentSuccUnsucc: strName = String.Format("OutgoingPartiallySuccessful{0}.txt", strLang); break;
                case TemplateType.SentSuccessful: strName = String.Format("OutgoingSent{0}.txt", strLang); break;
                case TemplateType.StillQueued: strName = String.Format("OutgoingStillQueued{0}.txt", strLang); break;
                case TemplateType.SentUnsuccessful: strName = String.Format("OutgoingUnsuccessful{0}.txt", strLang); break;
            }

            // UseTemplate points at the active, editable copy under the configuration folder. A
            // specific language points at the shipped default under the application path, e.g.
            // AppPath()\Templates\OutgoingSentEn.txt, and MCreateDefault copies from the second
            // location to the first.
            if (enumLangID == oclConfig.oeLangID.UseTemplate)
            {
                return Path.Combine(Path.Combine(this.moConfig.PConfigFolder, SUBDIR_Template), strName);
            }
            else
            {
                return Path.Combine(Path.Combine(this.moConfig.AppPath(), SUBDIR_Template), strName);
            }
        }

        //
        // Loads the current template or returns from memory if already read from file.
        private void GetText()
        {
            // Only the active UseTemplate file is ever read here; the language-specific files
            // serve only as copy sources.
            mstrErrorMsg = String.Empty;
            string strFileName = this.PFileName(oclConfig.oeLangID.UseTemplate);

            DateTime datetimeFile;
            try
            {
                // For a missing file this returns a fixed 1601 date rather than throwing, so the
                // read below still runs, fails, and records the error message.
                datetimeFile = File.GetLastWriteTime(strFileName);
            }
            catch (System.Exception)
            {
                // Errors such as an invalid path yield MaxValue, which differs from the stored
                // date, so the read is attempted and its own exception supplies the message.
                datetimeFile = DateTime.MaxValue;
            }

            // An equal time means the cached fields are still current and nothing is read. Because
            // a failed read does not store the time, a missing or locked file is retried on every
            // access.
            if (datetimeFile != mdatetimeLastFileDate)
            {
                string strContent = String.Empty;
                try
                {
                    // Encoding.Default reads the file in the system's default encoding, so
                    // templates are expected to be saved in that encoding.
                    using (StreamReader oReader = new StreamReader(strFileName, System.Text.Encoding.Default))
                    {
                        strContent = oReader.ReadToEnd();
                    }
                    // The time is stored before parsing, so if parsing below throws, the same file
                    // version is not parsed again until it changes on disk.
                    mdatetimeLastFileDate = datetimeFile;

                    switch (this.PType)
                    {
                        case oclTemplate.TemplateType.DisclaimerHtml:
                            string strBody;
                            // Only the part inside the body element is kept: two TokenEx calls cut
                            // at <body> and then at </body>, ignoring case, and the second result
                            // becomes the body. The search is for the exact text <body>, so a body
                            // tag with attributes is not found and the whole file is used.
                            if (strContent.IndexOf("<body>", 0, StringComparison.InvariantCultureIgnoreCase) >= 0)
                            {
                                oclUtilC.TokenEx(ref strContent, "<body>", StringComparison.InvariantCultureIgnoreCase);
                                strBody = oclUtilC.TokenEx(ref strContent, "</body>", StringComparison.InvariantCultureIgnoreCase);
                            }
                            else
                            {
                                strBody = strContent;
                            }
                            // Example: a body of <hr> gives "\r\n<br><hr>\r\n", that is, a line
                            // break, a br tag, the body and a closing line break.
                            mstrText = String.Format("{0}<br>{1}{0}", CRLF, strBody);
                            break;

                        case oclTemplate.TemplateType.SentSuccessful:
                        case oclTemplate.TemplateType.NotSentGeneric:
                        case oclTemplate.TemplateType.NotSentSmtpError:
                        case oclTemplate.TemplateType.NotSentTooBig:
                        case TemplateType.DeletedByAdmin:
                        case TemplateType.Intercepted:
                        case TemplateType.VCheck:
                            // Token, called with CRLF as delimiter, supplies the subject prefix,
                            // and strContent as changed by the ref call becomes the body.
                            this.mstrSubjectPrefix = oclUtilC.Token(ref strContent, CRLF);

                            // An empty first line falls back to a built-in English prefix. Every
                            // type in this group has a non-empty fallback, so all of them end up
                            // with a bracketed prefix.
                            if (string.IsNullOrEmpty(this.mstrSubjectPrefix))
                            {
                                switch (this.PType)
                                {
                                    case oclTemplate.TemplateType.SentSuccessful: this.mstrSubjectPrefix = "Sent"; break;
                                    case oclTemplate.TemplateType.NotSentGeneric:
                                    case oclTemplate.TemplateType.NotSentSmtpError:
                                    case oclTemplate.TemplateType.NotSentTooBig:
                                    case oclTemplate.TemplateType.DeletedByAdmin: this.mstrSubjectPrefix = "Not sent"; break;
                                    case TemplateType.Intercepted: this.mstrSubjectPrefix = "Intercepted"; break;
                                    case TemplateType.VCheck: this.mstrSubjectPrefix = "Virus check"; break;
                                }
                            }
                            // Example: a first line Delivered gives "[Delivered] ", and an empty
                            // first line for VCheck gives "[Virus check] ".
                            this.mstrSubjectPrefix = PutInBrackets(this.mstrSubjectPrefix);
                            mstrText = strContent;
                            break;

                        case oclTemplate.TemplateType.SentSuccUnsucc:
                        case oclTemplate.TemplateType.SentUnsuccessful:
                        case TemplateType.StillQueued:
                            // These three types consume three leading lines: subject prefix, then
                            // PPrefix1, then PPrefix2, with the rest kept as body; each of the
                            // three fallbacks is non-empty.
                            this.mstrSubjectPrefix = oclUtilC.Token(ref strContent, CRLF);

                            if (string.IsNullOrEmpty(this.mstrSubjectPrefix))
                            {
                                switch (this.PType)
                                {
                                    case oclTemplate.TemplateType.SentSuccUnsucc: this.mstrSubjectPrefix = "Partially sent"; break;
                                    case oclTemplate.TemplateType.SentUnsuccessful: this.mstrSubjectPrefix = "Not sent"; break;
                                    case TemplateType.StillQueued: this.mstrSubjectPrefix = "Still queued"; break;
                                }
                            }

                            this.mstrSubjectPrefix = PutInBrackets(this.mstrSubjectPrefix);

                            // The order matters: these calls run after the subject line is taken,
                            // so the file's second and third lines become PPrefix1 and PPrefix2.
                            this.mstrPrefix1 = oclUtilC.Token(ref strContent, CRLF);
                            this.mstrPrefix2 = oclUtilC.Token(ref strContent, CRLF);
                            mstrText = strContent;
                            break;

                        case oclTemplate.TemplateType.NotReceivedTooBig:
                            // Two leading lines are consumed here: the subject prefix, falling
                            // back to Too big, and PPrefix1. PPrefix2 is never set for this type.
                            this.mstrSubjectPrefix = oclUtilC.Token(ref strContent, CRLF);

                            if (string.IsNullOrEmpty(this.mstrSubjectPrefix))
                            {
                                switch (this.PType)
                                {
                                    case TemplateType.NotReceivedTooBig: this.mstrSubjectPrefix = "Too big"; break;
                                }
                            }

                            this.mstrSubjectPrefix = PutInBrackets(this.mstrSubjectPrefix);

                            this.mstrPrefix1 = oclUtilC.Token(ref strContent, CRLF);
                            mstrText = strContent;
                            break;

                        case TemplateType.UnknownInDomain:
                        case TemplateType.LeftCompany:
                        case TemplateType.BounceTooBig:
                        case TemplateType.InterceptedBounce:
                            // The prefixes are cleared, and the first line is used as the subject
                            // prefix exactly as written, with no fallback and no brackets, so an
                            // empty first line gives an empty prefix.
                            this.mstrPrefix1 = string.Empty;
                            this.mstrPrefix2 = string.Empty;
                            this.mstrSubjectPrefix = oclUtilC.Token(ref strContent, CRLF);
                            mstrText = strContent;
                            break;

                        // DisclaimerText and Undefined reach this branch; they keep the whole file
                        // as text with no subject prefix.
                        default:    // Disclaimer handled above 
                            mstrText = strContent;
                            break;
                    }
                }
                catch (Exception exc)
                {
                    // Only the message is recorded; fields not yet reassigned by this call keep
                    // their values from the last good read.
                    mstrErrorMsg = exc.Message;
                }
            }
        }

        /// <summary>
        /// Returns "[x] " with a trailing space so it can go directly before a subject; null or
        /// empty input gives an empty string rather than a bare "[] ".
        /// </summary>
        private string PutInBrackets(string strLine)
        {
            if (!String.IsNullOrEmpty(strLine))
            {
                return string.Format("[{0}] ", strLine);
            }
            else
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// Ensures the active template folder under PConfigFolder exists, creating it if needed. A
        /// failure is reported by a message box, not through PErrorMsg, so MCreateDefault then
        /// returns false with an empty error message.
        /// </summary>
        private bool CheckFolder()
        {
            string strDir = Path.Combine(this.moConfig.PConfigFolder, SUBDIR_Template);

            if (Directory.Exists(strDir))
            {
                return true;
            }
            else
            {
                try
                {
                    Directory.CreateDirectory(strDir);
                    return true;
                }
                catch (Exception exc)
                {
                    MessageBox.Show(String.Format("Cannot create template folder ({0})", exc.Message),
                        "System messages templates", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
            }
        }

        /// <summary>
        /// Writes the default version of the template file if it does not exist yet or if overwrite = true.
        /// </summary>
        public bool MCreateDefault(oclConfig.oeLangID enumLangID, bool fOverwrite, Form frmOwn)
        {
            // Clearing first means a false return caused by CheckFolder leaves PErrorMsg empty.
            mstrErrorMsg = String.Empty;
            if (!CheckFolder()) return false;

            // The destination is the active copy and the source is the language-specific default.
            // When the destination exists and fOverwrite is false, nothing is touched and the call
            // still counts as success.
            string strDestFilename = this.PFileName(oclConfig.oeLangID.UseTemplate);
            string strSourceFilename = this.PFileName(enumLangID);
            if (fOverwrite || !File.Exists(strDestFilename))
            {
                try
                {
                    switch (this.PType)
                    {
                        // Disclaimers are written from the built-in lines below regardless of
                        // language, so no source file is needed for them.
                        case oclTemplate.TemplateType.DisclaimerText:
                            this.WriteDefaultDisclaimerText(strDestFilename);
                            return true;

                        case oclTemplate.TemplateType.DisclaimerHtml:
                            this.WriteDefaultDisclaimerHtml(strDestFilename);
                            return true;

                        case oclTemplate.TemplateType.SentSuccessful:
                        case oclTemplate.TemplateType.SentSuccUnsucc:
                        case oclTemplate.TemplateType.SentUnsuccessful:
                        case oclTemplate.TemplateType.NotSentGeneric:
                        case oclTemplate.TemplateType.NotSentSmtpError:
                        case oclTemplate.TemplateType.NotSentTooBig:
                        case oclTemplate.TemplateType.DeletedByAdmin:
                        case TemplateType.StillQueued:
                        case TemplateType.NotReceivedTooBig:
                        case TemplateType.UnknownInDomain:
                        case TemplateType.LeftCompany:
                        case TemplateType.BounceTooBig:
                        case TemplateType.Intercepted:
                        case TemplateType.VCheck:
                        case TemplateType.InterceptedBounce:
                            // Copies the shipped default over the active file; a missing source or
                            // an inaccessible folder throws, and the error is reported below with
                            // the source name.
                            File.Copy(strSourceFilename, strDestFilename, true);
                            return true;
                        // Undefined has no default content and is treated as already done.
                        default:
                            return true;
                    }
                }
                catch (Exception exc)
                {
                    mstrErrorMsg = string.Format("Unexpected error when creating default template file: {0} ({1})", strSourceFilename, exc.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        //
        // Backs up the existing template file as .bak and deletes it.
        // Returns true if a file has been backed up and deleted.
        private bool mDeleteAndBackup(out string strFilename)
        {
            // The out parameter is set before any file access, so callers get the path and its
            // folder even when nothing was backed up.
            strFilename = PFileName(oclConfig.oeLangID.UseTemplate);
            try
            {
                if (System.IO.File.Exists(strFilename))
                {
                    // Example: C:\Cfg\Templates\OutgoingSent.txt becomes
                    // c:\cfg\templates\outgoingsent.bak. The whole path is lower-cased, every .txt
                    // in it is replaced, and an earlier backup is overwritten.
                    string strFilenameBackup = strFilename.ToLower().Replace(".txt", ".bak");

                    System.IO.File.Copy(strFilename, strFilenameBackup, true);
                    // Deleting the active file makes the later MCreateDefault see it as missing
                    // and copy a fresh default even without fOverwrite.
                    System.IO.File.Delete(strFilename);
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (System.Exception )
            {
                // Any failure reports false, including a copy that worked followed by a failed
                // delete, so the file is not listed as backed up.
                return false;
            }
        }

        /// <summary>
        /// Creates all default templates for incoming mail notifications.
        /// </summary>
        public static bool MIncomingTemplatesCreateAllDefaults(oclConfig oConfig, 
            oclConfig.oeLangID enuLangID, bool fOverwrite, Form frmOwn, List<string> strErrMsg)
        {
            bool fSuccess = true;
            // The single & operator evaluates every CreateDefault call even after one fails, so
            // errors from all seven templates are collected; the result is true only if all seven
            // succeed.
            return fSuccess &
                CreateDefault(new oclTemplate(oConfig, TemplateType.NotReceivedTooBig),
                    enuLangID, fOverwrite, frmOwn, strErrMsg) &
                CreateDefault(new oclTemplate(oConfig, TemplateType.UnknownInDomain),
                    enuLangID, fOverwrite, frmOwn, strErrMsg) &
                CreateDefault(new oclTemplate(oConfig, TemplateType.LeftCompany),
                    enuLangID, fOverwrite, frmOwn, strErrMsg) &
                CreateDefault(new oclTemplate(oConfig, TemplateType.BounceTooBig),
                    enuLangID, fOverwrite, frmOwn, strErrMsg) &
                CreateDefault(new oclTemplate(oConfig, TemplateType.Intercepted),
                    enuLangID, fOverwrite, frmOwn, strErrMsg) &
                CreateDefault(new oclTemplate(oConfig, TemplateType.InterceptedBounce),
                    enuLangID, fOverwrite, frmOwn, strErrMsg) &
                CreateDefault(new oclTemplate(oConfig, TemplateType.VCheck),
                    enuLangID, fOverwrite, frmOwn, strErrMsg);
        }

        // Checks if the user is asking us to update the templates for outgoing messages (since new or changed information
        // has been added to the .txt files). If this is the case, we back up the existing files and change the flag that 
        // we have already asked. The return value is set to TRUE if the files have been changed and the user hasn't
        // explicitely asked for overwriting them.
        // After this, it calls the appropriate methods for writing the current default templates
        // This method does NOT update the incoming templates
        // Returns list of backed up/deleted templates
        public static void MoutgoingTemplatesCreateAllDefaults(oclConfig oConfig, oclOptions oOptions, oclOutgoing oOutgoing,
            oclConfig.oeLangID enuLangID, bool fOverwrite, Form frmOwn, List<string> strErrMsg, out bool fTemplatesUpdated)
        {
            fTemplatesUpdated = false;

            // With fOverwrite every file is replaced anyway, so the up-to-date flag is simply set
            // and no backups are made.
            if (fOverwrite)
            {
                oOptions.P_OutgoingTemplatesUpToDate = true;
            }
            else
            {
                string strFilename;
                string strBackedUpTemplates = String.Empty;
                // Backups happen only while the flag is outdated. The four templates for sent,
                // partly sent, unsent and still-queued messages are moved to .bak and deleted so
                // fresh defaults replace them below, and the other outgoing templates are left
                // alone.
                if (!oOptions.P_OutgoingTemplatesUpToDate)
                {
                    if (oOutgoing.P_MsgTemplateSentSucc.mDeleteAndBackup(out strFilename))
                    {
                        strBackedUpTemplates += ", " + System.IO.Path.GetFileName(strFilename);
                    }
                    // The folder shown in the report is taken from the first template's path; all
                    // four templates share the UseTemplate folder.
                    string strFilepath = System.IO.Path.GetDirectoryName(strFilename) + System.IO.Path.DirectorySeparatorChar;
                    if (oOutgoing.P_MsgTemplateSentSuccUnsucc.mDeleteAndBackup(out strFilename))
                    {
                        strBackedUpTemplates += ", " + System.IO.Path.GetFileName(strFilename);
                    }
                    if (oOutgoing.P_MsgTemplateSentUnsucc.mDeleteAndBackup(out strFilename))
                    {
                        strBackedUpTemplates += ", " + System.IO.Path.GetFileName(strFilename);
                    }
                    if (oOutgoing.P_MsgTemplateStillQueued.mDeleteAndBackup(out strFilename))
                    {
                        strBackedUpTemplates += ", " + System.IO.Path.GetFileName(strFilename);
                    }

                    oOptions.P_OutgoingTemplatesUpToDate = true;
                    // This is set whenever the flag was outdated, even if none of the four files
                    // existed and nothing was backed up.
                    fTemplatesUpdated = true;
                    if (!String.IsNullOrEmpty(strBackedUpTemplates))
                    {
                        // Each name was added with a leading separator, so the first two
                        // characters are dropped: ", OutgoingSent.txt, OutgoingStillQueued.txt"
                        // becomes "OutgoingSent.txt, OutgoingStillQueued.txt".
                        strBackedUpTemplates = strBackedUpTemplates.Substring((", ").Length);
                        string strMsg = String.Format("The following outgoing mail notification templates " +
                            "have been updated and set back to their default state: {0}, in folder {1}",
                            strBackedUpTemplates, strFilepath);
                        // The notice always goes into strErrMsg and is shown as a warning only
                        // when an owner form is given.
                        strErrMsg.Add(strMsg);
                        if (frmOwn != null)
                        {
                            MessageBox.Show(frmOwn , strMsg, frmOwn.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                    }
                }

            }
            // All eight outgoing templates receive defaults in this order. Their return values are
            // not checked, so any errors stay only in each template's PErrorMsg and do not reach
            // strErrMsg.
            oOutgoing.P_MsgTemplateSentSucc.MCreateDefault(enuLangID, fOverwrite, frmOwn);
            oOutgoing.P_MsgTemplateSentSuccUnsucc.MCreateDefault(enuLangID, fOverwrite, frmOwn);
            oOutgoing.P_MsgTemplateSentUnsucc.MCreateDefault(enuLangID, fOverwrite, frmOwn);

            oOutgoing.P_MsgTemplateNotSentGeneric.MCreateDefault(enuLangID, fOverwrite, frmOwn);
            oOutgoing.P_MsgTemplateSmtpError.MCreateDefault(enuLangID, fOverwrite, frmOwn);
            oOutgoing.P_MsgTemplateNotSentTooBig.MCreateDefault(enuLangID, fOverwrite, frmOwn);

            oOutgoing.P_MsgTemplateDeletedByAdmin.MCreateDefault(enuLangID, fOverwrite, frmOwn);
            oOutgoing.P_MsgTemplateStillQueued.MCreateDefault(enuLangID, fOverwrite, frmOwn);
        }

        private static bool CreateDefault(oclTemplate oTemplate, oclConfig.oeLangID enuLangID,
            bool fOverwrite, Form frmOwn, List<string> strErrMsg)
        {
            // On failure the template's PErrorMsg is added to the shared list, letting the caller
            // gather messages from several templates in one place.
            if (!oTemplate.MCreateDefault(enuLangID, fOverwrite, frmOwn))
            {
                strErrMsg.Add(oTemplate.PErrorMsg);
                return false;
            }
            else
            {
                return true;
            }
        }

        //
        // Template builders, i.e. the default templates as source in case some user modified them
        //
        private void WriteDefaultDisclaimerHtml(string strFilename)
        {
            // Overwrites the file with a complete HTML page whose body GetText later extracts, so
            // only the hr and the paragraph reach the disclaimer.
            System.IO.File.WriteAllLines(strFilename, new string[]{
                @"<html><head>",
                @"<!-- only text between the body tags is used for the disclaimer -->",
                @"</head>",
                @"<body>",
                @"<hr>",
                @"<p><font face=""Arial"" size=""2"" color=""#408080"">",
                @"Disclaimer text added by BELBEDOR MailGate",
                @"</font></p>",
                @"</body></html>"});
        }
        private void WriteDefaultDisclaimerText(string strFilename)
        {
            // The first line is the conventional "-- " signature separator, trailing space
            // included, and the disclaimer line follows it.
            System.IO.File.WriteAllLines(strFilename,
                new string[] { @"-- ", @"Disclaimer text added by BELBEDOR MailGate" });
        }

        //
        // When sending a message for delivering, this method takes the readily formatted string 
        // containing the message body of a,e.g., a notification message and filters out the parts that are
        // not relevant for the addressee of this message. Returns resulting string.
        //  Example: revert/keep text located between <HasRecipientsWithNonTempErrors> and
        // </HasRecipientsWithNonTempErrors> , fKeep = return also original content of section
        public static string SectionInText(string strText, string strSection, bool fKeep)
        {
            // Tags are built from the section name, so SECTION_ErrorMsg gives <ErrorMessage> and
            // </ErrorMessage>. IndexOf finds only the first occurrence of each, ignoring case.
            string strStart = "<" + strSection + ">";
            string strEnd = "</" + strSection + ">";
            int intStart = strText.IndexOf(strStart, StringComparison.InvariantCultureIgnoreCase);
            int intEnd = strText.IndexOf(strEnd, StringComparison.InvariantCultureIgnoreCase);

            // A pair is handled only when both tags exist and the first opening tag comes before
            // the first closing tag. Otherwise, including when the closing tag comes first, the
            // text is returned unchanged.
            if (intStart >= 0 && intEnd >= 0 && intStart < intEnd)
            {
                if (fKeep)
                {
                    // Keeping the section removes the tag texts with case-insensitive replacements
                    // and leaves the content between them in place.
                    strText = oclUtilC.ReplaceCaseInsensitive(strText, strStart, String.Empty);
                    return oclUtilC.ReplaceCaseInsensitive(strText, strEnd, String.Empty);
                }
                else
                {
                    // Dropping the section splits the text at the opening tag and then at the
                    // closing tag with TokenEx. The part returned by the first call is joined with
                    // what the second call leaves, and the result is checked again, so further
                    // sections of the same name are handled in turn until no ordered pair remains.
                    string strRemovedPart = oclUtilC.TokenEx(ref strText, strStart, StringComparison.InvariantCultureIgnoreCase);
                    oclUtilC.TokenEx(ref strText, strEnd, StringComparison.InvariantCultureIgnoreCase);
                    return SectionInText(strRemovedPart + strText, strSection, fKeep);
                }
            }
            return strText;
        }
    }
}
