/*
 * Collects the log lines of one service session in memory. At the end of the session it either
 * writes them to disk as one session log or mails them to internal or external recipients. Lines
 * arrive through MAdd into four groups, each guarded by its own lock: general control lines,
 * twelve inbound task lists, the outgoing queue list and twelve outgoing send lists. MPrep must be
 * called before MSend: it builds the text with LogMsgMake and, for mail, moves the lists into
 * backups. MSend then sends, queues or writes the text. CommitTrans drops the backups after
 * success, while Rollback puts them back in front of newer lines so they appear in the next
 * session log.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;

using AsyncClientServerLib.Message;
using TalneFen;
using Lannetra.Config;
using RenroLin;

namespace Lannetra.Service
{
    /// <summary>
    /// Stores and transmits log messages (this program is a service, cannot write directy to the GUI).
    /// </summary>
    public class oclLogMsg
    {
        /// <summary>
        /// Selects the delivery route in MSend: InternalRecips and ExternaRecips mail the log, and
        /// ToFile writes it to the log directory.
        /// </summary>
        public enum LogType { InternalRecips, ExternaRecips, ToFile };

        #region Private members
        private oclServiceHost mServiceHost;
        private oclPmgConfig moPmgConfig;

        private LogType mlogType;
        private List<string> mlogControl;
        /// <summary>
        /// Indexed by task, with 12 slots. MAdd drops lines whose task index falls outside 0 to 11.
        /// </summary>
        private List<string>[] mlogInbound;
        private List<string> mlogOutQ;
        private List<string>[] mlogOutSend;

        /// <summary>
        /// Text built by MPrep and consumed by MSend; an empty value means there is nothing to
        /// send.
        /// </summary>
        private string mstrPreppedText;
        private string mstrErrTag;

        private oclVBPop3AccountRebex moPop3SendLog;
        /// <summary>
        /// Signalled by ESendMsgsDone so that MSend can wait for the asynchronous send to finish.
        /// It is recreated before every direct send.
        /// </summary>
        private ManualResetEvent mSendCompleted;

        // Session log files
        //   FILEPREFIX_AlwaysWrite = consolidated session log
        //   FILEPREFIX_WriteOnErrorOnly = session log for session w/ errors
        private const string FILEPREFIX_AlwaysWrite = "PmgLog"; // consolidated session log
        /// <summary>
        /// The always-write cleanup pattern PmgLog*.txt also matches files with this prefix, so in
        /// that mode they count toward the size total and can be deleted.
        /// </summary>
        private const string FILEPREFIX_WriteOnErrorOnly = "PmgLog_"; //no writing for session w/o errors

        /// <summary>
        /// True between BeginTrans and CommitTrans or Rollback. Both return at once when it is
        /// false, so a completion that arrives after a timeout rollback changes nothing.
        /// </summary>
        private bool mfIntransAction;

        /// <summary>
        /// Copies of the lists taken by BeginTrans while a mailed log is in flight; null outside a
        /// transaction.
        /// </summary>
        private List<string> mlogControlBack;
        private List<string>[] mlogInboundBack;
        private List<string> mlogOutQBack;
        private List<string>[] mlogOutSendBack;

        private object mlockControl = new object();
        private object mlockInbound = new object();
        private object mlockOutQ = new object();
        private object mlockOutSend = new object();
        #endregion

        public oclLogMsg(oclServiceHost oServHost, oclPmgConfig oPmgConfig, string strRecips, LogType logType)
        {
            mServiceHost = oServHost;
            moPmgConfig = oPmgConfig;
            PRecips = strRecips;
            mlogType = logType;
            ClearAllLists();
        }

        /// <summary>
        /// Dest TO: data (or string.empty for SSL)
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        /// <remarks></remarks>
        public string PRecips { private get; set; }

        public void MAdd(oclServiceMessage.MsgType messType,
                                int taskIndex,
                                string strMsg, bool fAppendToPrevious)
        {
            // Inbound and outgoing send lines belong to a task slot. An index outside 0 to 11
            // discards the line silently instead of throwing.
            if (messType == oclServiceMessage.MsgType.InboundLog)
            {
                if (taskIndex < 0 || taskIndex >= 12)
                    return;
            }
            if (messType == oclServiceMessage.MsgType.OutgoingLog)
            {
                if (taskIndex < 0 || taskIndex >= 12)
                    return;
            }

            List<string> listCurr;
            object lockCurr;
            // Picks the list and lock for the message kind; any other kind is ignored.
            switch (messType)
            {
                case oclServiceMessage.MsgType.GeneralMsg:
                    listCurr = mlogControl;
                    lockCurr = mlockControl;
                    break;
                case oclServiceMessage.MsgType.InboundLog:
                    listCurr = mlogInbound[taskIndex];
                    lockCurr = mlockInbound;
                    break;
                case oclServiceMessage.MsgType.OutQLog:
                    listCurr = mlogOutQ;
                    lockCurr = mlockOutQ;
                    break;
                case oclServiceMessage.MsgType.OutgoingLog:
                    listCurr = mlogOutSend[taskIndex];
                    lockCurr = mlockOutSend;
                    break;
                default:
                    return;
            }
            lock (lockCurr)
            {
                Add2List(listCurr, strMsg, fAppendToPrevious);
            }
        }

        /// <summary>
        /// Caps a list. Once it holds more than 10000 entries, the oldest 2000 are removed and a
        /// marker is placed first. For example, 10001 entries become 8001, then 8002 with the
        /// marker, then 8003 with the new line.
        /// </summary>
        private void Add2List(List<string> currList, string strMsg, bool fAppendToPrevious)
        {
            lock (currList)
            {
                if (currList.Count > 10000)
                {
                    currList.RemoveRange(0, 2000);
                    currList.Insert(0, "<Truncated - excessive length>");
                }

                // Appending glues the text onto the last entry without a new timestamp. A new
                // entry gets an [HH:mm] prefix from the local clock.
                if (fAppendToPrevious)
                {
                    currList[currList.Count - 1] += strMsg;
                }
                else
                {
                    strMsg = string.Format("[{0:HH:mm}] {1}", DateTime.Now, strMsg);
                    currList.Add(strMsg);
                }
            }
        }

        /// <summary>
        /// The error tag is kept for the mail subject and the disk file name. When fSendLogMsg is
        /// false, the collected lines are discarded and MSend will do nothing. When it is true, the
        /// text is built first and BeginTrans then moves the lines into backups, so lines logged
        /// during the send land in emptied lists.
        /// </summary>
        public void MPrep(bool fSendLogMsg, string strErrTag)
        {
            mstrErrTag = strErrTag;
            if (fSendLogMsg)
            {
                mstrPreppedText = LogMsgMake();
                BeginTrans();
            }
            else
            {
                mstrPreppedText = string.Empty;
                ClearAllLists();
            }
        }

        public void MSend()
        {
            // Nothing has been prepared, either because MPrep was told not to send or because the
            // text was already consumed.
            if (string.IsNullOrEmpty(mstrPreppedText))
            {
                return;
            }

            bool fInternal = false;
            switch (mlogType)
            {
                case LogType.InternalRecips:
                    fInternal = true;
                    break;
                case LogType.ExternaRecips:
                    break;
                // The disk write commits inside LogMsgContentsToDisk. The lists are cleared here
                // because BeginTrans left them untouched for this type.
                case LogType.ToFile:
                    LogMsgContentsToDisk();
                    mstrPreppedText = string.Empty;
                    ClearAllLists();
                    return;
            }

            // The mail client is created once and reused. Event handlers are attached only at
            // creation, so they are never registered twice.
            if (moPop3SendLog == null)
            {
                moPop3SendLog = new RenroLin.oclVBPop3AccountRebex();
                moPop3SendLog.ESendMsgDone += new RenroLin.oclVBPop3AccountRebex.ESendMsgDoneEventHandler(moPop3SendLog_ESendMsgDone);
                moPop3SendLog.ESendMsgsDone += new RenroLin.oclVBPop3AccountRebex.ESendMsgsDoneEventHandler(moPop3SendLog_ESendMsgsDone);
            }
            // Each send starts from an empty message collection that holds exactly this one log
            // message.
            moPop3SendLog.M_MsgClear();
            int intLogIdx = moPop3SendLog.M_MsgAdd("<>", PRecips);
            moPop3SendLog.M_MsgSetFrom(intLogIdx, moPmgConfig.POptions.PLogging.PLogMsgFromAddr);
            moPop3SendLog.M_MsgSetTo(intLogIdx, PRecips);
            moPop3SendLog.M_MsgSetSubject(intLogIdx, "BELBEDOR MailGate Session Log message" + mstrErrTag);
            moPop3SendLog.M_MsgSetBody(intLogIdx, mstrPreppedText);

            // Internal recipients always go straight to the internal mail server. External ones go
            // there too, unless P_TakeCareOf or PAllowSendingOnly is set; in that case the message
            // is handed to the outgoing queue.
            var fSend2InternalDest = fInternal ? true : !(moPmgConfig.POutgoing.P_TakeCareOf || moPmgConfig.POutgoing.PAllowSendingOnly);

            string strSendDestMsg = fInternal
                        ? string.Format($"Sending session log.")
                        : $"Sending session log message to remote destination: {PRecips}.";

            if (fSend2InternalDest)
            {
                oclInternalMailServer objIntMailSrv = moPmgConfig.PInternalMailServer;
                string strErr = string.Empty;
                // Made before the send starts, so ESendMsgsDone always finds this send's event.
                mSendCompleted = new ManualResetEvent(false);
                // A true result means the send was started. Completion is reported later through
                // ESendMsgsDone, which commits or rolls back.
                if (moPop3SendLog.M_SendMsgColl(objIntMailSrv.P_strSendIncomingTo, objIntMailSrv.P_intSendIncomingToPort, objIntMailSrv.P_enumUseSSL, objIntMailSrv.P_strSmtpLogin, objIntMailSrv.P_strSmtpPwd, objIntMailSrv.P_enumSmtpAuth, /* Timeout in seconds */ 60, ref strErr))
                {
                    if (!fInternal)
                    {
                        mServiceHost.MAddToLog(this, oclServiceMessage.MsgType.GeneralMsg, 0, strSendDestMsg);
                    }
                    mServiceHost.MWriteStatus($"Sending session log...");
                    // Waits 61 seconds, one more than the timeout given to the send. If no
                    // completion arrives in time, the lines are rolled back, and a completion
                    // arriving later finds no open transaction.
                    var waitmore = !mSendCompleted.WaitOne(61 * 1000);
                    mServiceHost.MWriteStatus(string.Empty);
                    if (waitmore)
                    {
                        Debug.WriteLine("Timeout sending Rebex session log.");
                        Rollback();
                    }
                }
                else
                {
                    // The send could not be started, so the error is logged in bold and the lines
                    // are put back.
                    mServiceHost.MAddToLog(this, oclServiceMessage.MsgType.GeneralMsg, 0, PmgResources.Properties.Resources.GEN_Error + strSendDestMsg + " Server response: " + strErr, false, oclServiceMessage.MessageStyle.Bold);
                    Rollback();
                }
            }
            else
            {
                // Committed as soon as the message is handed to the queue, without waiting for
                // delivery.
                mServiceHost.MAddToLog(this, oclServiceMessage.MsgType.GeneralMsg, 0, strSendDestMsg + " (OutQ)", false, oclServiceMessage.MessageStyle.Regular);
                mServiceHost.M_PutMsgIntoQoutQ("Session log message", moPop3SendLog, intLogIdx);
                CommitTrans();
            }
        }


        /// <summary>
        /// Label used in the send result lines; it is empty for ToFile.
        /// </summary>
        private string LabelIntExt()
        {
            switch (mlogType)
            {
                case LogType.InternalRecips:
                    return "Local";
                case LogType.ExternaRecips:
                    return "Remote";
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Sent one log mail, async mode.
        /// </summary>
        /// <param name="fOK"></param>
        /// <param name="intNb"></param>
        /// <param name="strServerResponse"></param>
        private void moPop3SendLog_ESendMsgDone(bool fOK, int intNb, string strServerResponse)
        {
            // Per-message result. Only failures are logged; success is handled once for the whole
            // batch in ESendMsgsDone.
            if (!fOK)
            {
                mServiceHost.MAddToLog(this, oclServiceMessage.MsgType.GeneralMsg, 0, PmgResources.Properties.Resources.GEN_Error + $"Problem sending Session Log message ({LabelIntExt()}): {strServerResponse}", false, oclServiceMessage.MessageStyle.Bold);
            }
        }

        /// <summary>
        /// Ends the transaction for the batch: commit on success, rollback on failure or on an
        /// exception. In every case mSendCompleted is set in finally, so the waiting MSend returns
        /// even if commit, rollback or logging throws.
        /// </summary>
        private void moPop3SendLog_ESendMsgsDone(bool fOK, int intTotalSent, string strErrMsg)
        {
            try
            {
                if (fOK)
                {
                    this.CommitTrans();
                    if (moPmgConfig.POptions.PfDebug)
                        mServiceHost.MAddToLog(this, oclServiceMessage.MsgType.GeneralMsg, 0, $"{PmgResources.Properties.Resources.GEN_Debug}Session Log message sent ({LabelIntExt()})", false, oclServiceMessage.MessageStyle.Italic, false);
                }
                else
                    this.Rollback();
            }
            catch (Exception)
            {
                try
                {
                    this.Rollback();
                }
                catch (Exception)
                {
                }
            }
            finally
            {
                mSendCompleted.Set();
            }
        }

        /// <summary>
        /// Replaces every list with a new empty one and recreates 12 slots for both task arrays. It
        /// is called at construction, when logging is skipped and after a disk write.
        /// </summary>
        private void ClearAllLists()
        {
            lock (mlockControl)
                mlogControl = new List<string>();

            lock (mlockInbound)
            {
                mlogInbound = new List<string>[12];
                for (int i = 0; i < mlogInbound.Length; i++)
                    mlogInbound[i] = new List<string>();
                mlogOutSend = new List<string>[12];
                for (int i = 0; i < mlogOutSend.Length; i++)
                    mlogOutSend[i] = new List<string>();
            }

            lock (mlockOutQ)
                mlogOutQ = new List<string>();
        }

        /// <summary>
        /// Writes the session log to disk, after cleaning out older session logs
        /// (see CleanoutSessionLogs).
        /// </summary>
        private void LogMsgContentsToDisk()
        {
            try
            {
                string strSessionFileLogPath;
                // Old session logs are pruned before the new one is written, so the new file is
                // never counted or deleted by the cleanup.
                if (moPmgConfig.PConfig.MCheckCreateLogDir(out strSessionFileLogPath))
                {
                    CleanoutSessionLogs(strSessionFileLogPath);
                    // The error tag becomes a file name affix: spaces and parentheses are trimmed
                    // from the ends, slashes are removed and an underscore is prefixed. For
                    // example ' (A/B)' gives '_AB', and an empty tag gives no affix.
                    string strAffix = mstrErrTag.Trim(new char[] { ' ', '(', ')' });
                    strAffix = strAffix.Replace("/", string.Empty);
                    if (!string.IsNullOrEmpty(strAffix))
                        strAffix = "_" + strAffix;

                    string strSessionLogFileSpec = moPmgConfig.POptions.PLogging.PSessionLogToDisk ? FILEPREFIX_AlwaysWrite : FILEPREFIX_WriteOnErrorOnly;
                    // The file name is the prefix, then the local date and hour-minute, then the
                    // affix, then .txt. With append false, a second write in the same minute with
                    // the same affix replaces the earlier file.
                    strSessionLogFileSpec += "{0:yyyy-MM-dd}_{0:HHmm}{1}.txt";
                    using (StreamWriter tfWriter = new StreamWriter(Path.Combine(strSessionFileLogPath, string.Format(strSessionLogFileSpec, DateTime.Now, strAffix)), false, Encoding.Default))
                        tfWriter.Write(mstrPreppedText);
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                // Any write error is swallowed and the transaction is committed regardless, so a
                // failed disk write never puts lines back.
                CommitTrans();
            }
        }

        /// <summary>
        /// Keeps the session log folder within limits by deleting the oldest files first.
        /// Always-write mode has no age limit and a cap of 2097152000 bytes (2000 MiB). Error-only
        /// mode removes files older than 30 days and keeps the total under 104857600 bytes (100
        /// MiB).
        /// </summary>
        private void CleanoutSessionLogs(string strLogPath)
        {
            int delOptDays;
            long delOptSize; 
            string strSessionLogFileSpec;

            if (moPmgConfig.POptions.PLogging.PSessionLogToDisk)
            {
                delOptDays = 0;
                delOptSize = 2097152000L;
                strSessionLogFileSpec = FILEPREFIX_AlwaysWrite + "*.txt";
            }
            else
            {
                delOptDays = 30;
                delOptSize = 104857600L;
                strSessionLogFileSpec = FILEPREFIX_WriteOnErrorOnly + "*.txt";
            }

            try
            {
                DirectoryInfo objDirInfo = new DirectoryInfo(strLogPath);
                long lngTotal = objDirInfo.GetFiles(strSessionLogFileSpec)
                    .Sum(fi => fi.Length);

                if (lngTotal == 0)   // Nothing to clean out
                    return;

                // Skipped entirely when the total is within the cap and no age limit applies.
                if (lngTotal > delOptSize
                    || delOptDays > 0)
                {
                    var lstFileInfo = objDirInfo.GetFiles(strSessionLogFileSpec)
                    .OrderBy(f => f.LastWriteTime)
                    .ToList();

                    if (lstFileInfo == null || lstFileInfo.Count == 0)
                        return;

                    // Files are visited oldest first. A file is deleted while the total is over
                    // the cap or, with an age limit, while it is older than that limit, and the
                    // first file that passes both checks ends the loop. For example, with a 110
                    // MiB total, a 100 MiB cap and a 15 MiB oldest file, that file goes and the
                    // total drops to 95 MiB; after that only age decides.
                    do
                    {
                        bool fOverlimit = lngTotal > delOptSize;
                        if (!fOverlimit && delOptDays > 0)
                            fOverlimit = lstFileInfo[0].LastWriteTime.AddDays(delOptDays) < DateTime.Now;

                        if (!fOverlimit)
                            break;  // limits not reached - no need to check further

                        try
                        {
                            // A file that can't be deleted is skipped without lowering the total,
                            // so a newer file may be deleted in its place.
                            lstFileInfo[0].Delete();
                            lngTotal -= lstFileInfo[0].Length;
                        }
                        catch (Exception)
                        {
                            // go on with the next files
                        }
                        finally
                        {
                            lstFileInfo.RemoveAt(0);
                        }
                    } while (lstFileInfo.Count != 0);
                }
            }
            catch (Exception)
            {
                // If some files cannot be deleted, we keep the current session log file anyway
            }
        }

        #region Transaction
        /// <summary>
        /// Called when the new contents have been saved and the log lists can be cleared.
        /// </summary>
        /// <remarks></remarks>
        private void BeginTrans()
        {
            // For the mail types, the lists are copied to backups and emptied so that new lines
            // can keep arriving during the send. ToFile keeps its lists, and MSend clears them
            // after writing.
            if (mlogType != LogType.ToFile)
            {
                lock (mlockControl)
                {
                    mlogControlBack = new List<string>(mlogControl);
                    mlogControl.Clear();
                }
                lock (mlockInbound)
                {
                    mlogInboundBack = new List<string>[12];
                    for (int i = 0; i < mlogInbound.Length; i++)
                    {
                        mlogInboundBack[i] = new List<string>(mlogInbound[i]);
                        mlogInbound[i].Clear();
                    }
                }
                lock (mlockOutQ)
                {
                    mlogOutQBack = new List<string>(mlogOutQ);
                    mlogOutQ.Clear();
                }
                lock (mlockOutSend)
                {
                    mlogOutSendBack = new List<string>[12];
                    for (int i = 0; i < mlogOutSend.Length; i++)
                    {
                        mlogOutSendBack[i] = new List<string>(mlogOutSend[i]);
                        mlogOutSend[i].Clear();
                    }
                }
            }
            mfIntransAction = true;
        }

        /// <summary>
        /// Called when the session log was handled successfully - backup lists can be cleared.
        /// </summary>
        /// <remarks></remarks>
        private void CommitTrans()
        {
            // Drops the backups, so the sent lines are gone for good; outside a transaction
            // nothing happens.
            if (!mfIntransAction)
                return;
            lock (mlockControl)
                mlogControlBack = null;
            lock (mlockInbound)
                mlogInboundBack = null;
            lock (mlockOutQ)
                mlogOutQBack = null;
            lock (mlockOutSend)
                mlogOutSendBack = null;
            mfIntransAction = false;
        }

        /// <summary>
        /// Called when a send fails. Puts back the lines in the back up list then
        /// erases the backup list.
        /// </summary>
        /// <remarks></remarks>
        private void Rollback()
        {
            // Backups are inserted at the front of each list, so the restored older lines come
            // before lines logged during the failed send, and the next session log holds both.
            if (!mfIntransAction)
                return;
            lock (mlockControl)
            {
                mlogControl.InsertRange(0, mlogControlBack);
            }
            mlogControlBack = null;
            lock (mlockInbound)
            {
                for (int i = 0; i < mlogInbound.Length; i++)
                {
                    mlogInbound[i].InsertRange(0, mlogInboundBack[i]);
                }
            }
            mlogInboundBack = null;
            lock (mlockOutQ)
            {
                mlogOutQ.InsertRange(0, mlogOutQBack);
            }
            mlogOutQBack = null;
            lock (mlockOutSend)
            {
                for (int i = 0; i < mlogOutSend.Length; i++)
                {
                    mlogOutSend[i].InsertRange(0, mlogOutSendBack[i]);
                }
            }
            mlogOutSendBack = null;
            mfIntransAction = false;
        }
        #endregion

        public void MAllInboundEndWithDone()
        {
            // Debug-only check. For each non-empty inbound task, the last line must end with the
            // done text, contain the error text or contain LOGIN-DELAY; when the last line is a
            // debug line, the one before it is checked instead. The first task that fails is
            // reported with its 1-based number, sets both error flags and stops the check.
            if (moPmgConfig.POptions.PfDebug)
            {
                for (int kPop3 = 0; kPop3 < mlogInbound.Length; kPop3++)
                {
                    int z = mlogInbound[kPop3].Count - 1;
                    if (z >= 0 && mlogInbound[kPop3][z].IndexOf(PmgResources.Properties.Resources.GEN_Debug, 0) >= 0)
                    {
                        --z;
                    }
                    if (z >= 0 && !mlogInbound[kPop3][z].EndsWith(PmgResources.Properties.Resources.GEN_Done, StringComparison.InvariantCultureIgnoreCase) && mlogInbound[kPop3][z].IndexOf(PmgResources.Properties.Resources.GEN_Error, 0) < 0 && mlogInbound[kPop3][z].IndexOf("LOGIN-DELAY", StringComparison.InvariantCultureIgnoreCase) < 0)
                    {
                        mServiceHost.MAddToLog(this, oclServiceMessage.MsgType.GeneralMsg, 0, $"{PmgResources.Properties.Resources.GEN_Error}POP3 Task not correctly terminated ({kPop3 + 1}).", false, oclServiceMessage.MessageStyle.Bold);
                        mServiceHost.PPop3ErrorOccurred = true;
                        mServiceHost.PGenErrorOccurred = true;
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Builds the session text: title and rule, all control lines, one titled section per
        /// non-empty inbound task numbered from 1, the queue section if it is not empty, and one
        /// section per non-empty outgoing send task. Each group is read under its own lock. If
        /// anything throws, the text built so far is returned with the exception message appended.
        /// </summary>
        private string LogMsgMake()
        {
            string strLogMessageBody = PmgResources.Properties.Resources.SESS_Log + Environment.NewLine +
                                       "========================================" + Environment.NewLine;
            try
            {
                lock (mlockControl)
                    strLogMessageBody = strLogMessageBody + String.Join(Environment.NewLine, mlogControl.ToArray()) + Environment.NewLine +
                                        Environment.NewLine;

                lock (mlockInbound)
                {
                    for (int i = 0; i < mlogInbound.Length; i++)
                    {
                        if (mlogInbound[i] != null && mlogInbound[i].Count > 0)
                        {
                            strLogMessageBody = strLogMessageBody + PmgResources.Properties.Resources.SESS_Inbound + $" [{i + 1}]" + Environment.NewLine +
                                                "========================================" + Environment.NewLine;
                            strLogMessageBody = strLogMessageBody + string.Join(Environment.NewLine, mlogInbound[i].ToArray()) + Environment.NewLine;
                            strLogMessageBody += Environment.NewLine;
                        }
                    }
                }

                lock (mlockOutQ)
                {
                    if (mlogOutQ != null && mlogOutQ.Count > 0)
                    {
                        strLogMessageBody = strLogMessageBody + PmgResources.Properties.Resources.SESS_Outbound + Environment.NewLine +
                                            "========================================" + Environment.NewLine;
                        strLogMessageBody = strLogMessageBody + string.Join(Environment.NewLine, mlogOutQ.ToArray()) + Environment.NewLine;
                        strLogMessageBody += Environment.NewLine;
                    }
                }
                lock (mlockOutSend)
                {
                    for (int i = 0; i < mlogOutSend.Length; i++)
                    {
                        if (mlogOutSend[i] != null && mlogOutSend[i].Count > 0)
                        {
                            strLogMessageBody = strLogMessageBody + PmgResources.Properties.Resources.SESS_OutSend + $" [{i + 1}]" + Environment.NewLine +
                                                "========================================" + Environment.NewLine;
                            strLogMessageBody = strLogMessageBody + string.Join(Environment.NewLine, mlogOutSend[i].ToArray()) + Environment.NewLine;
                            strLogMessageBody += Environment.NewLine;
                        }
                    }
                }

                return strLogMessageBody;
            }
            catch (Exception ex)
            {
                return strLogMessageBody + Environment.NewLine + "Exception in LogMsgMake: " + ex.Message + Environment.NewLine;
            }
        }
    }
}
