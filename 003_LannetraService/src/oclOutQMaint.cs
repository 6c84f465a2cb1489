/*
 * Maintains a queue of outgoing SMTP messages. Messages are taken from an oclVBPop3AccountRebex
 * connection, saved as files in the out-queue folder and listed in moQueuedSmtpMsgs. A thread-pool
 * pass later walks a snapshot of that list, sends archive copies and sender notifications through
 * oclRebexSync, and then deletes finished messages or moves failed ones to the error subfolder.
 * Admin delete and freeze requests are applied at the start of each pass. Changes to the queue
 * either raise mfNeedWrOutQXml or start a one-shot timer, and the list is then saved with a
 * three-file rename so a complete XML copy stays on disk. Errors are logged through the service
 * host and raise its error flags; they are not rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using RenroLin;
using TalneFen;
using AsyncClientServerLib.Message;
using Lannetra.Service.Tasks;
using Lannetra.Config;
using LannoLix;
using System.Timers;

namespace Lannetra.Service
{
    /// <summary>
    /// The class holds references taken from oclPmgConfig when it is built. Besides those, it owns
    /// only the write timer and the flags that link the thread-pool pass to the XML writes; the
    /// queued messages themselves live in moQueuedSmtpMsgs.
    /// </summary>
    public class oclOutQMaint
    {
        /// <summary>
        /// Set by MCheckQueueMaint before it queues a pass, and cleared in NotifyPrep's finally
        /// block. While it is true, further MCheckQueueMaint calls return without queuing another
        /// pass.
        /// </summary>
        private bool mfDoingManagement;

        /// <summary>
        /// Receives every log line and the PGenErrorOccurred, PSmtpErrorOccurred and
        /// PSmtpQErrorOccurred flags that this class raises.
        /// </summary>
        private oclServiceHost moServiceHost;

        /// <summary>
        /// moQueuedSmtpMsgs is the list that every pass reads and changes. moOutgoing supplies the
        /// queue folder, the maximum queue length, the archive recipient and the notification
        /// templates.
        /// </summary>
        private oclOutgoingTemp moOutgoingTemp;
        private oclQedSmtpMsgs moQueuedSmtpMsgs;
        private oclOutgoing moOutgoing;
        private oclOptions moOptions;
        private oclInternalMailServer moInternalMailServer;
        private oclSmtpAddresses moSmtpAdresses;

        /// <summary>
        /// One-shot timer started by MWriteOutQXML. Its Elapsed handler saves the queue list to
        /// XML, so several requests made while it is pending lead to a single write.
        /// </summary>
        private System.Timers.Timer timerWriteQutQ;
        /// <summary>
        /// Raised by the handlers whenever a queued message's state changes during a pass.
        /// NotifyPrep checks it after the pass, asks the host to write the XML, then clears it.
        /// MCheckAndFlagRemoveFrozen also receives it by reference.
        /// </summary>
        private bool mfNeedWrOutQXml;
        /// <summary>
        /// Re-entry guard for timerWriteQutQ_Elapsed. It also covers the direct call that
        /// MWriteOutQXMLNow makes from another thread.
        /// </summary>
        private bool mfWritingXML;

        /// <summary>
        /// Captured from the thread that builds the instance. NotifyPrep copies it onto the pool
        /// thread so that resource texts and formatting use the same UI culture as the constructing
        /// thread.
        /// </summary>
        private System.Globalization.CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;

        // to lock only 1 thread at a time, when doing MCheckAndFlagRemoveFrozen
        private object mlockCheckAndFlagRemoveFrozen = new object();

        /// <summary>
        /// Holds an empty string when PfInboundSmtpNotifyTrace is off. Otherwise it is the
        /// configured trace-file pattern with "-OutQNotify" substituted into its {0} placeholder.
        /// TracefileConfigure hands it to each sending connection.
        /// </summary>
        public string PTraceFile { get; private set; }

        /// <summary>
        /// Values are in seconds. MWriteOutQXML multiplies them by 1000 because Timer.Interval is
        /// in milliseconds, so 3 gives 3000 ms and 20 gives 20000 ms.
        /// </summary>
        private int TIM_WriteXML_Short = 3; // in seconds
        private int TIM_WriteXML_Long = 20; // in seconds

        /// <summary>
        /// The constructor only copies references and prepares the timer. No file or network work
        /// happens until M_PutIntoQutQ, MCheckQueueMaint or MWriteOutQXML is called.
        /// </summary>
        public oclOutQMaint(oclServiceHost oServiceHost, oclPmgConfig oPmgConfig)
        {
            moServiceHost = oServiceHost;
            moOptions = oPmgConfig.POptions;
            moOutgoing = oPmgConfig.POutgoing;
            moInternalMailServer = oPmgConfig.PInternalMailServer;
            moOutgoingTemp = oPmgConfig.PServiceData.POutgoingTemp;
            moQueuedSmtpMsgs = oPmgConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs;
            moSmtpAdresses = oPmgConfig.PSmtpAddresses;

            timerWriteQutQ = new System.Timers.Timer();
            timerWriteQutQ.Elapsed
                += new System.Timers.ElapsedEventHandler(timerWriteQutQ_Elapsed);
            // With AutoReset false, Elapsed fires once per Start. Timer.Enabled then reads false
            // again, which lets the next MWriteOutQXML call arm a new interval.
            timerWriteQutQ.AutoReset = false;
            timerWriteQutQ.Stop();

            // String.Format throws if PstrInboundSmtpTraceFile is null while tracing is enabled,
            // and that would stop construction.
            this.PTraceFile = this.moOptions.PfInboundSmtpNotifyTrace
                ? String.Format(moOptions.PstrInboundSmtpTraceFile, "-OutQNotify")
                : String.Empty; // default if we don't log
        }

        /// <summary>
        /// Moves message iMsg from the connection into the outgoing queue. The message is saved to
        /// a new file, an oclQedSmtpMsg record is built from the saved file and the connection's
        /// envelope data, the record is listed, an XML write is scheduled, and only then is the
        /// message removed from the connection. strTag only labels the log lines.
        /// </summary>
        public void M_PutIntoQutQ(string strTag, oclVBPop3AccountRebex oPop3Connection, int iMsg)
        {
            // The recipient is read before any other step so that every error log below can name
            // it.
            var strCurrRcptTo = oPop3Connection.M_MsgGetRcptTo(iMsg);

            try
            {
                // If the queue folder cannot be ensured, the method returns before anything is
                // saved, and the message stays on the connection.
                this.moOutgoing.MCheckDir();
            }
            catch (Exception ex)
            {
                this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                    + String.Format("queue Bounce Message for {0} / create folder for outgoing queue: {1}",
                    strCurrRcptTo, GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                    oclServiceMessage.MessageStyle.Error);
                this.moServiceHost.PSmtpQErrorOccurred = true;
                this.moServiceHost.PGenErrorOccurred = true;
                return;
            }

            // The method refuses only when the current count is strictly above twice
            // P_lngMaxQueueLen. For example, with a maximum of 100, a count of 200 still passes
            // and becomes 201, and the next call, seeing 201 > 200, is refused. A refused message
            // stays on the connection, and only the queue error flag is raised.
            int iNoMsg = this.moQueuedSmtpMsgs.P_List.Count;
            if (iNoMsg > 2 * this.moOutgoing.P_lngMaxQueueLen)
            {
                this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                    + String.Format(PmgResources.Properties.Resources.OUTQM_QueueFull,
                    strTag, strCurrRcptTo, iNoMsg),
                    oclServiceMessage.MessageStyle.Error);
                this.moServiceHost.PSmtpQErrorOccurred = true;
                return;
            }

            // Declared outside the try block so that the catch block can delete whatever file was
            // already written.
            string strFile = null;
            try
            {
                // The file name comes from LannoLix for the out-queue folder. M_MsgSaveMsg then
                // writes the raw message to it.
                strFile = LannoLix.oclSmtpClientConnectionParams.MFileNameForNewQedMsg(
                    this.moOutgoing.P_OutQFolder);
                oPop3Connection.M_MsgSaveMsg(iMsg, strFile);

                var oMsge = new oclQedSmtpMsg(this.moOutgoing);
                oMsge.P_FileName = strFile;

                // The size is the saved file's length in bytes. PrepareNotificationMessage later
                // compares it with 2,097,152 to decide whether a notification may carry the whole
                // message.
                oMsge.P_Size = new System.IO.FileInfo(strFile).Length;
                oMsge.P_MailFrom = oPop3Connection.M_MsgGetMailFrom(iMsg);
                // The recipient is stored wrapped in angle brackets by PutSmtpAddressInBrackets.
                oMsge.M_RcptToAdd(
                    GenUtilC.oclInetMail.PutSmtpAddressInBrackets(strCurrRcptTo));
                oMsge.P_MessageSubject = oPop3Connection.M_MsgGetSubject(iMsg);

                // The record is added before the XML write is scheduled. As a result, the timer
                // handler, firing about 3 seconds later, already sees the new entry.
                this.moQueuedSmtpMsgs.MAdd(oMsge);
                this.MWriteOutQXML(true);
                // The message is removed from the connection only after the file, the record and
                // the write request all succeeded. Any earlier exception leaves the message on the
                // connection.
                oPop3Connection.M_MsgRemove(iMsg);
                this.AddToLog(
                    String.Format(PmgResources.Properties.Resources.OUTQM_PutInOutQ,
                        strTag, strCurrRcptTo),
                    oclServiceMessage.MessageStyle.Greensmall);
            }
            catch (Exception ex)
            {
                this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                    + String.Format("queue '{0}'-Message for {1}: {2}",
                        strTag, strCurrRcptTo,
                        GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                    oclServiceMessage.MessageStyle.Error);

                // Deletes the saved file, if one was created, whichever step failed. Exceptions
                // from the delete are swallowed so the two error flags below are still set.
                try
                {
                    if (!string.IsNullOrEmpty(strFile)
                        && System.IO.File.Exists(strFile))
                    {
                        System.IO.File.Delete(strFile);
                    }
                }
                catch (Exception) { } // intentionally ignore exceptions
                this.moServiceHost.PSmtpQErrorOccurred = true;
                this.moServiceHost.PGenErrorOccurred = true;
            }
        }

        /// <summary>
        /// Called to start a management pass. It returns at once and does the work on a ThreadPool
        /// thread through NotifyPrep.
        /// </summary>
        public void MCheckQueueMaint()
        {
            if (this.mfDoingManagement == true)
            {
                return;
            }

            // A null or empty queue needs no pass, and the flag stays false.
            if (((this.moQueuedSmtpMsgs == null) || (this.moQueuedSmtpMsgs.P_List.Count == 0)))
            {
                return;
            }

            // The flag is raised before the work item is queued, so a second call arriving before
            // the pool thread starts is already turned away.
            this.mfDoingManagement = true;
            ThreadPool.QueueUserWorkItem(new WaitCallback(this.NotifyPrep));
        }

        /// <summary>
        /// Runs one management pass on a pool thread. Any exception that escapes the steps is
        /// logged and raises both error flags, and the finally block always clears
        /// mfDoingManagement so later MCheckQueueMaint calls can start new passes.
        /// </summary>
        private void NotifyPrep(object threadContext)
        {
            try
            {
                Thread.CurrentThread.CurrentUICulture = this.mcurrCult; // "string.Format" is currently culture-sensitive!
                // Admin requests are applied first, so DoOutQManagement already sees
                // P_DeletedByAdmin and P_FreezeUntil changes from this round. The field is passed
                // by reference, so the method can only raise it.
                this.MCheckAndFlagRemoveFrozen(ref mfNeedWrOutQXml);
                this.DoOutQManagement();

                // The write goes through the service host's MWriteOutQXML, not this class's timer.
                // The flag is cleared only after that call returns.
                if (mfNeedWrOutQXml == true)
                {
                    this.moServiceHost.MWriteOutQXML(true);
                    this.mfNeedWrOutQXml = false;
                }

            }
            catch (Exception ex)
            {
                this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                    + String.Format("Unexpected error in OutQManagement.NotifyPrep. ex: {0}",
                        GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                    oclServiceMessage.MessageStyle.Error);
                this.moServiceHost.PGenErrorOccurred = true;
                this.moServiceHost.PSmtpQErrorOccurred = true;
            }
            finally
            {
                this.mfDoingManagement = false;
            }
        }

        /// <summary>
        /// Applies admin delete and freeze requests read through oclMsgsToDeleteFreeze to the
        /// queued records. The lock lets only one caller at a time read, remove and apply a request
        /// file. The ref flag is only ever ORed to true, never reset to false.
        /// </summary>
        public void MCheckAndFlagRemoveFrozen(ref bool fNeedWrOutQXml)
        {
            lock (this.mlockCheckAndFlagRemoveFrozen)
            {
                // The object is built from moOutgoing. Both request lists come back null when
                // there is nothing to apply.
                var oListsXML = new oclMsgsToDeleteFreeze(moOutgoing);

                // With no requests, the request file is left in place and the caller's flag is
                // unchanged.
                if (oListsXML.PMsgsToDelete == null && oListsXML.PMsgsToFreeze == null)
                {
                    return;
                }

                string strFileName;
                // The request file is removed before the requests are applied, so the same
                // requests are not read again on the next pass. The returned file name is not used
                // here.
                oListsXML.MKillXmlFile(out strFileName);

                // Both results are ORed in, so either list being non-empty requests an XML write.
                fNeedWrOutQXml |= SetRemovedByAdminStatus(oListsXML.PMsgsToDelete);
                fNeedWrOutQXml |= SetFreezeUnfreezeStatus(oListsXML.PMsgsToFreeze);
            }
        }

        /// <summary>
        /// Copies the admin's name into P_DeletedByAdmin for each listed key. It returns true
        /// whenever the list has at least one entry, even if no key matches a queued record.
        /// </summary>
        private bool SetRemovedByAdminStatus(List<oclMsgToDelete> listToDelete)
        {
            var fNeedWrOutQXml = false;

            if (listToDelete != null)
            {
                foreach (var msgDel in listToDelete)
                {
                    // An unknown key is skipped without a log line, but it still counts towards
                    // the write request below.
                    var oMsgDel = this.moQueuedSmtpMsgs.FindItem(msgDel.P_FileKey);
                    if (oMsgDel != null)
                    {
                        oMsgDel.P_DeletedByAdmin = msgDel.P_Admin;
                    }
                    fNeedWrOutQXml = true;
                }
            }
            return fNeedWrOutQXml;
        }

        /// <summary>
        /// Sets or clears P_FreezeUntil for each listed key. As with deletes, it returns true for
        /// any non-empty list.
        /// </summary>
        private bool SetFreezeUnfreezeStatus(List<oclMsgToFreeze> listToFreezeUnfreeze)
        {
            var fNeedWrOutQXml = false;

            if (listToFreezeUnfreeze != null)
            {
                foreach (var msgFreeze in listToFreezeUnfreeze)
                {
                    oclQedSmtpMsg oMsgFreeze = this.moQueuedSmtpMsgs.FindItem(msgFreeze.P_FileKey);
                    if (oMsgFreeze != null)
                    {
                        // A record already flagged for removal by an admin keeps its freeze state
                        // unchanged.
                        if (String.IsNullOrEmpty(oMsgFreeze.P_DeletedByAdmin))
                        {
                            // DateTime.MinValue in a request means unfreeze and is stored as null.
                            // Any other date becomes the new freeze limit.
                            if (msgFreeze.P_FreezeUntil == System.DateTime.MinValue)
                            {
                                oMsgFreeze.P_FreezeUntil = null;
                            }
                            else
                            {
                                oMsgFreeze.P_FreezeUntil = msgFreeze.P_FreezeUntil;
                            }
                        }
                    }
                    fNeedWrOutQXml = true;
                }
            }
            return fNeedWrOutQXml;
        }

        /// <summary>
        /// Handles every queued message once. For each one it picks the single notification or
        /// archive step that applies, builds those messages on a fresh oclVBPop3AccountRebex, sends
        /// them synchronously, and then deletes, moves or keeps the queued record. A failure with
        /// one message is logged and does not stop the others.
        /// </summary>
        private void DoOutQManagement()
        {
            // Copy list, to be able to release lock; Changes can be made in list when lock is released
            oclQedSmtpMsg[] oQedSmtpMsgs = null;
            try
            {
                // The snapshot is an array, so the loop is unaffected by records that other
                // threads add or remove while it runs. Records removed meanwhile are still
                // processed from the snapshot.
                oQedSmtpMsgs = this.moQueuedSmtpMsgs.MMakeArrayFromList();
            }
            catch (Exception ex)
            {
                this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                    + String.Format("Unexpected error doing Out-Queue-Management: {0}",
                        GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                    oclServiceMessage.MessageStyle.Error);
                return;
            }

            // Each message has its own try block, so an exception with one record is logged under
            // its short key and the loop continues.
            foreach (var oQedMsg in oQedSmtpMsgs)
            {
                try
                {
                    bool fMoveToErrSubDir = false;
                    bool fDeleteWhenSent = false;
                    bool fFileIsMissing = false;
                    bool fSetNotificationStatus = false;
                    int iMsgNotif = -1; // (Also used in case of error)
                    int iMsgItself = -1;


                    // A new object per message means each send carries only the archive copy and
                    // the notification built for this record.
                    oclVBPop3AccountRebex oPop3Rebex = new oclVBPop3AccountRebex(); // Rebex - for SMTP-Sending
                    oPop3Rebex.PSslAllowAllSuites = this.moOptions.PAllowAllSslCipherSuites;
                    oPop3Rebex.PSslAllowAllVersions = this.moOptions.PAllowAllSslVersions;

                    this.TracefileConfigure(oPop3Rebex);


                    string strMsgToLog;

                    string strQedErrMsg;
                    // A result of 0 means the record checks out, and the chain of state handlers
                    // decides what to do. Any other value goes to MsgWithError together with the
                    // error text.
                    var oQedSmtpMsgRes = oQedMsg.MCheckForErrors(out strQedErrMsg);
                    if (oQedSmtpMsgRes == 0) // no errors
                    {
                        // Check for state 'slated for removal' (Web-Interface) - should not happen at this position
                        var fSendIt = DeletedByAdmin(
                            oPop3Rebex, oQedMsg, out strMsgToLog, out iMsgNotif, ref fDeleteWhenSent);

                        // Check for state 'short mail' msg
                        if (!fSendIt)
                        {
                            // Each handler is tried only while the previous one returned false.
                            // All of them assign the out parameters, so strMsgToLog and iMsgNotif
                            // keep what the last handler called set. For example, a record with
                            // Notification.TooBig, the archive flag off and no admin flag gets
                            // false from DeletedByAdmin and NotifyShort, then true from
                            // NotifyTooBig, and NotifySmtpError and NotifyStillNotSent are not
                            // called.
                            fSendIt = NotifyShort(
                                oPop3Rebex, oQedMsg, out strMsgToLog, out iMsgNotif, out iMsgItself, ref fDeleteWhenSent);
                        }

                        // Check for state 'too big' msg
                        if (!fSendIt)
                        {
                            fSendIt = NotifyTooBig(oPop3Rebex, oQedMsg, out strMsgToLog, out iMsgNotif, ref fDeleteWhenSent);
                        }

                        // Check for state 'smtp error' msg
                        if (!fSendIt)
                        {
                            fSendIt = NotifySmtpError(oPop3Rebex, oQedMsg, out strMsgToLog, out iMsgNotif, ref fDeleteWhenSent);
                        }

                        // Check for state 'message undelivered warning'
                        if (!fSendIt)
                        {
                            fSendIt = NotifyStillNotSent(
                                oPop3Rebex, oQedMsg, out strMsgToLog, out iMsgNotif, ref fDeleteWhenSent, ref fSetNotificationStatus);
                        }
                    }
                    else
                    {
                        // Records that fail MCheckForErrors skip the state chain entirely. They
                        // get a generic not-sent notification, or go straight to the error
                        // subfolder.
                        MsgWithError(oPop3Rebex, oQedMsg, oQedSmtpMsgRes, strQedErrMsg, out iMsgNotif, out strMsgToLog,
                             ref fFileIsMissing, ref fMoveToErrSubDir, ref fDeleteWhenSent);
                    }


                    // Handlers fill strMsgToLog mostly when a notification cannot be built, for
                    // example when the sender is unknown.
                    if (!String.IsNullOrEmpty(strMsgToLog))
                    {
                        this.AddToLog(strMsgToLog, oclServiceMessage.MessageStyle.Bluesmall);
                    }


                    // Both indexes still at -1 means nothing was added to oPop3Rebex, so there is
                    // nothing to send. The record is finished or kept at once.
                    if (iMsgNotif < 0 && iMsgItself < 0)
                    {
                        // Done
                        fDeleteWhenSent |= oQedMsg.P_Done;
                        // A record already marked P_Done counts as deletable even if no handler
                        // asked for deletion.
                        NotifyDone(oQedMsg, fSetNotificationStatus, fDeleteWhenSent, fMoveToErrSubDir, fFileIsMissing);
                    }
                    else
                    {
                        // The sending-rotine (SMTP)
                        var oSmtpSender = new oclRebexSync(oPop3Rebex);

                        string strErrMsg;
                        List<string> lstRoutes;
                        List<oclRebexSync.CSendResult> lstSendResult;
                        string strSmtpTraceFile;
                        bool fSendDone = false;
                        // Sends every message added to oPop3Rebex through the internal mail
                        // server. It returns overall success plus one CSendResult per message,
                        // identified by its index.
                        var ResSending = oSmtpSender.MSendMessages(this.moInternalMailServer, 60, out strErrMsg,
                            out lstRoutes, out lstSendResult, out strSmtpTraceFile);


                        // A false result leaves the record and its flags unchanged apart from the
                        // error log, so the same notification is built again on the next pass.
                        if (ResSending)
                        {
                            if (this.moOptions.PfDebug)
                            {
                                if (lstRoutes != null && lstRoutes.Count > 0)
                                {
                                    foreach (var strRoute in lstRoutes)
                                    {
                                        this.AddToLog(PmgResources.Properties.Resources.GEN_Debug
                                            + PmgResources.Properties.Resources.GEN_Error
                                            + strRoute,
                                        oclServiceMessage.MessageStyle.Debug);
                                    }
                                }

                                if (!String.IsNullOrEmpty(strSmtpTraceFile))
                                {
                                    this.AddToLog(PmgResources.Properties.Resources.GEN_Debug
                                        + PmgResources.Properties.Resources.GEN_Error
                                        + strSmtpTraceFile,
                                    oclServiceMessage.MessageStyle.Debug);
                                }
                            }



                            // Each result updates the record through SendMsgDone. fSendDone
                            // becomes true if at least one of the messages was accepted.
                            if (lstSendResult != null && lstSendResult.Count > 0)
                            {
                                this.mfNeedWrOutQXml = true;
                                foreach (var oSendResult in lstSendResult)
                                {
                                    fSendDone |=
                                        SendMsgDone(oQedMsg, oSendResult, iMsgItself, iMsgNotif,
                                            fDeleteWhenSent, ref fMoveToErrSubDir);
                                }
                            }

                            // NotifyDone runs only after at least one successful send or a move
                            // decision. After a total failure, the record keeps its pending
                            // notification for the next pass.
                            if ((fSendDone) || (fMoveToErrSubDir))
                            {
                                NotifyDone(oQedMsg, true, fDeleteWhenSent, fMoveToErrSubDir, fFileIsMissing);
                            }
                        }
                        else
                        {
                            this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                                + String.Format("- Problem when sending notification (sync): {0}",
                                strErrMsg),
                            oclServiceMessage.MessageStyle.Error);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // This catch also covers exceptions from the handlers and from NotifyDone, so
                    // a failing record is skipped for this pass only.
                    this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                         + string.Format("Unexpected problem making notificaiton for [{0}]: {1}",
                         oQedMsg.P_FileKeyShort,
                         GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                        oclServiceMessage.MessageStyle.Error);
                }
            }
            return;
        }

        // 'slated for removal'
        private bool DeletedByAdmin(oclVBPop3AccountRebex oPop3Rebex,
            oclQedSmtpMsg oQedMsg, out string strMsgToLog, out int iMsgNotify, ref bool fDeleteWhenSent)
        {
            // Handles a record flagged for removal by an admin. Unless a transfer is already in
            // progress, it cancels the archive copy and any pending notification, builds a removal
            // notice for the sender when possible, and marks the record for deletion. It returns
            // true only when it took charge of the record.
            var fDeletedByAdmin = !(string.IsNullOrEmpty(oQedMsg.P_DeletedByAdmin));
            strMsgToLog = String.Empty;
            iMsgNotify = -1;

            if (fDeletedByAdmin)
            {
                // With P_Done set, false is returned and the remaining handlers treat the record
                // as a normal finished transfer. The admin flag stays set.
                if (oQedMsg.P_Done)
                {
                    // Not treating it (as when P_Done = true, the above concerns CurrMsg; next time around CurrMsg = null;
                    this.AddToLog(PmgResources.Properties.Resources.GEN_Debug +
                                      String.Format("Message [{0}] has been flagged for removal by {1}, but message transfer was already in progress.",
                                      oQedMsg.P_FileKeyShort, oQedMsg.P_DeletedByAdmin),
                                      oclServiceMessage.MessageStyle.Debug);
                    strMsgToLog = String.Empty;
                    iMsgNotify = -1;
                    return false; // messsage not handled (have been sent pr. now)
                }

                // The archive copy and the pending notification are cleared before the notice is
                // built, so NotifyDone can delete the record once the notice has been sent.
                oQedMsg.P_SendToArchive = false;
                oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.None;

                this.AddToLog(String.Format(PmgResources.Properties.Resources.OUTQM_RemovedByAdmin,
                    oQedMsg.P_FileKeyShort, oQedMsg.P_DeletedByAdmin),
                    oclServiceMessage.MessageStyle.Bluesmall);

                String strMailFrom;
                // No notice is built when the envelope sender is empty or the record says never to
                // notify. The record is then deleted without a send.
                if (!oQedMsg.MHasMailFromEmpty(out strMailFrom)
                    && (!oQedMsg.PNotifyNever))
                {
                    String strDeletedByAdmintFileName;
                    var strTextDelByAdmin = oQedMsg.MGetMsgTxtDeletedByAdmin(out strDeletedByAdmintFileName);

                    bool fSendersAddressUnknown;
                    PrepareNotificationMessage(
                        oPop3Rebex, strMailFrom, strTextDelByAdmin,
                        strDeletedByAdmintFileName, oQedMsg.P_CompleteSubject, oQedMsg,
                        true, out iMsgNotify, out strMsgToLog, out fSendersAddressUnknown);
                    // When no notice could be built, only an XML write is requested, because
                    // P_SendToArchive and P_SendNotification changed above.
                    if (iMsgNotify < 0)
                    {
                        this.mfNeedWrOutQXml = true; // makes changes to P_SendToArchive
                    }
                }
                // Deletion is requested whether or not a notice was built. NotifyDone still waits
                // for the archive and notification flags to be clear.
                fDeleteWhenSent = true;
            }
            return fDeletedByAdmin;
        }

        // 'short mail'
        private bool NotifyShort(oclVBPop3AccountRebex oPop3Rebex,
            oclQedSmtpMsg oQedMsg,
            out string strMsgToLog, out int iMsgNotify, out int iMsgItself, ref bool fDeleteWhenSent)
        {
            // Handles the short notification and the archive copy together. Either one can queue a
            // message, and the result is true if either applies, which stops the handler chain.
            var fNotifyShort = (oQedMsg.P_SendNotification == oclQedSmtpMsg.Notification.Short);
            iMsgNotify = -1;
            iMsgItself = -1;
            strMsgToLog = String.Empty;

            // The archive flag is dropped when no archive recipient is configured, so the code
            // below never uses a null PArchiveToRecipient.
            if (oQedMsg.P_SendToArchive && (moOutgoing.PArchiveToRecipient == null))
            {
                oQedMsg.P_SendToArchive = false;
            }

            // Nothing to be done
            String strMailFrom;
            // The archive flag is also dropped when the sender is empty and the record says never
            // to notify.
            if (((oQedMsg.P_SendToArchive == true) && (oQedMsg.MHasMailFromEmpty(out strMailFrom)))
                && (oQedMsg.PNotifyNever))
            {
                oQedMsg.P_SendToArchive = false;
            }

            // The result is fixed here, before the archive read is attempted. A failed archive
            // read below therefore still ends the chain for this pass.
            var fSendIt = fNotifyShort || oQedMsg.P_SendToArchive;
            // The default is deletion once the transfer itself is finished. The same value is
            // assigned again after the notification attempt.
            fDeleteWhenSent = oQedMsg.P_Done;

            if (fNotifyShort)
            {
                if (!oQedMsg.MHasMailFromEmpty(out strMailFrom) && (!oQedMsg.PNotifyNever))
                {
                    String strFile;
                    bool fSendWholeMsg;
                    // The text depends on P_fSendDirect and P_Done. The out strFile value is
                    // passed on as the subject prefix, and fSendWholeMsg decides whether the
                    // original message is attached in full.
                    var strText = oQedMsg.MGetMsgTextSent(oQedMsg.P_fSendDirect,
                        (!oQedMsg.P_Done) && (oQedMsg.P_fSendDirect), fDeleteWhenSent,
                        out strFile, out fSendWholeMsg);

                    bool fSendersAddressUnknown;
                    PrepareNotificationMessage(oPop3Rebex, strMailFrom, strText, strFile,
                        oQedMsg.P_CompleteSubject,
                        oQedMsg, fSendWholeMsg,
                        out iMsgNotify, out strMsgToLog, out fSendersAddressUnknown);

                    if (this.moOptions.PfDebug && iMsgNotify >= 0)
                    {
                        this.AddToLog(PmgResources.Properties.Resources.GEN_Debug
                            + String.Format(PmgResources.Properties.Resources.OUTQM_Notification,
                            strFile, oQedMsg.P_FileKeyShort),
                        oclServiceMessage.MessageStyle.Debug);
                    }
                }

                // If no notification could be built, the Short request is dropped so it is not
                // retried, and an XML write is requested.
                if (iMsgNotify < 0)
                {
                    oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.None;
                    this.mfNeedWrOutQXml = true;
                }
                fDeleteWhenSent = oQedMsg.P_Done; // Done - or didn't work out 
            }

            // Archive
            if ((oQedMsg.P_SendToArchive && (moOutgoing.PArchiveToRecipient != null)))
            {
                try
                {
                    // Loads the queued file into oPop3Rebex. M_MsgAddOrigMsg then copies that
                    // loaded message into the new archive message.
                    oPop3Rebex.M_IncReadMsg(false, oQedMsg.P_FileName);

                    // The archive copy uses "<>", the SMTP null reverse-path, so a failed delivery
                    // to the archive produces no bounce.
                    iMsgItself = oPop3Rebex.M_MsgAdd("<>", moOutgoing.PArchiveToRecipient.PSmtpAddress);
                    oPop3Rebex.M_MsgAddOrigMsg(iMsgItself, false /* fOnlyTextMsg */);

                    // Removes the two headers that request return and read receipts from the
                    // archive copy. Failures there are ignored.
                    this.NotifyShortArchiveCleanHeaders(oPop3Rebex, iMsgItself);

                    this.AddToLog(String.Format(PmgResources.Properties.Resources.OUTQM_ToArchive,
                        oQedMsg.P_FileKeyShort, moOutgoing.PArchiveToRecipient.PSmtpAddress),
                        oclServiceMessage.MessageStyle.Bluesmall);
                }
                catch (Exception ex)
                {
                    this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                        + String.Format("Cannot read message. Invalid format? Message [{0}] not sent to archive folder ({1}).",
                            oQedMsg.P_FileKeyShort, GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                        oclServiceMessage.MessageStyle.Error);
                    // An unreadable file loses its archive request, so NotifyDone does not wait
                    // for an archive copy that can never be sent.
                    oQedMsg.P_SendToArchive = false;
                }
            }
            return fSendIt;
        }

        // 'too big'
        private bool NotifyTooBig(oclVBPop3AccountRebex oPop3Rebex,
            oclQedSmtpMsg oQedMsg, out string strMsgToLog, out int iMsgNotify, ref bool fDeleteWhenSent)
        {
            // Handles Notification.TooBig. The record is always marked for deletion, and a notice
            // goes to the sender only when there is a sender and notifying is allowed.
            iMsgNotify = -1;
            strMsgToLog = String.Empty;

            var fSendIt = (oQedMsg.P_SendNotification == oclQedSmtpMsg.Notification.TooBig);
            if (fSendIt)
            {
                String strMailFrom;
                if (!oQedMsg.MHasMailFromEmpty(out strMailFrom) && (!oQedMsg.PNotifyNever))
                {
                    if (this.moOptions.PfDebug)
                    {
                        this.AddToLog(
                            PmgResources.Properties.Resources.GEN_Debug
                            + String.Format("'Too big' notification for message [{0}].",
                        oQedMsg.P_FileKeyShort),
                            oclServiceMessage.MessageStyle.Debug);
                    }

                    String strFile;
                    // The notice text includes P_IspSizeLimitToUse from the temporary service
                    // data. strFile becomes the subject prefix.
                    var strText = oQedMsg.MGetMsgTextTooBig(moOutgoingTemp.P_IspSizeLimitToUse, out strFile);

                    bool fSendersAddressUnknown;
                    PrepareNotificationMessage(oPop3Rebex, strMailFrom, strText, strFile, oQedMsg.P_CompleteSubject,
                        oQedMsg, true /* fSendWholeMsg */,
                        out iMsgNotify, out strMsgToLog, out fSendersAddressUnknown);

                }
                // Deletion is requested even when no notice is built. The record then goes in the
                // same pass if the archive flag is also clear.
                fDeleteWhenSent = true;

                // Clearing the request when no notice was built lets NotifyDone delete the record
                // at once instead of retrying.
                if (iMsgNotify < 0)
                {
                    oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.None;
                    this.mfNeedWrOutQXml = true;
                }
            }
            return fSendIt;
        }

        // 'smtp error'
        private bool NotifySmtpError(oclVBPop3AccountRebex oPop3Rebex,
            oclQedSmtpMsg oQedMsg, out string strMsgToLog, out int iMsgNotify, ref bool fDeleteWhenSent)
        {
            iMsgNotify = -1;
            strMsgToLog = String.Empty;

            // Error and Error_NoOrigMsg are handled alike, except that only Error attaches the
            // whole original message. SendMsgDone downgrades Error to Error_NoOrigMsg after one
            // failed send, so the next attempt goes without the full original.
            bool fSendIt = (oQedMsg.P_SendNotification == oclQedSmtpMsg.Notification.Error)
                || (oQedMsg.P_SendNotification == oclQedSmtpMsg.Notification.Error_NoOrigMsg);

            if (fSendIt)
            {
                String strMailFrom;
                if (!oQedMsg.MHasMailFromEmpty(out strMailFrom) && (!oQedMsg.PNotifyNever))
                {
                    if (this.moOptions.PfDebug)
                    {
                        this.AddToLog(
                            PmgResources.Properties.Resources.GEN_Debug
                            + String.Format(PmgResources.Properties.Resources.OUTQM_SmtpErrorNotify,
                            oQedMsg.P_FileKeyShort),
                            oclServiceMessage.MessageStyle.Debug);
                    }

                    String strFile;

                    var strText = oQedMsg.MGetMsgTextSmtpError(out strFile);
                    var fSendWholeMsg = (oQedMsg.P_SendNotification == oclQedSmtpMsg.Notification.Error);
                    bool fSendersAddressUnknown;
                    PrepareNotificationMessage(oPop3Rebex, strMailFrom,
                        strText, strFile, oQedMsg.P_CompleteSubject,
                        oQedMsg, fSendWholeMsg,
                        out iMsgNotify, out strMsgToLog, out fSendersAddressUnknown);
                }
                fDeleteWhenSent = true;

                // As in NotifyTooBig, a notice that cannot be built cancels the request so the
                // record can be deleted.
                if (iMsgNotify < 0)
                {
                    oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.None;
                    this.mfNeedWrOutQXml = true;
                }
            }
            return fSendIt;
        }

        // 'Message still undelivered warning'
        private bool NotifyStillNotSent(oclVBPop3AccountRebex oPop3Rebex, oclQedSmtpMsg oQedMsg,
             out string strMsgToLog, out int iMsgNotify, ref bool fDeleteWhenSent, ref bool fSetNotificationStatus)
        {
            iMsgNotify = -1;
            strMsgToLog = String.Empty;

            // A record whose transfer is already done gets neither the return nor the warning
            // below.
            if (oQedMsg.P_Done)
            {
                return false;
            }

            // Now to all other messages
            int nNoOfHoursInQueue;
            // MReturnMsgNow decides whether the record has stayed queued long enough to be
            // returned. It also reports the hours spent in the queue, which are used in the log
            // lines and the error info.
            var fSendIt = oQedMsg.MReturnMsgNow(out nNoOfHoursInQueue);
            if (fSendIt == true)
            {
                // Returning the message cancels any pending archive copy or notification, so only
                // the return notice, if one is built, is sent before deletion.
                oQedMsg.P_SendToArchive = false;
                oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.None;

                String strMailFrom;
                if (oQedMsg.MHasMailFromEmpty(out strMailFrom) || (oQedMsg.PNotifyNever))
                {
                    AddToLog(String.Format(PmgResources.Properties.Resources.OUTQM_TooLongInQ,
                        oQedMsg.P_FileKeyShort, nNoOfHoursInQueue),
                    oclServiceMessage.MessageStyle.Bluesmall);
                }
                else
                {
                    // Send error message
                    AddToLog(String.Format(PmgResources.Properties.Resources.OUTQM_TooLongReturnToSender,
                        oQedMsg.P_FileKeyShort, nNoOfHoursInQueue),
                    oclServiceMessage.MessageStyle.Bluesmall);
                    // P_ErrorInfo is set before the text is built, so the error text of the notice
                    // can include the hours in the queue.
                    oQedMsg.P_ErrorInfo = string.Format(
                        PmgResources.Properties.Resources.OUTQM_TooLongErrorInfo, nNoOfHoursInQueue);

                    String strFile;
                    bool fDummy;
                    // Direct-send records get the sent text with the too-long option, and the
                    // others get the SMTP error text. Either way, the whole message is requested,
                    // subject to the 2,097,152-byte limit in PrepareNotificationMessage.
                    var strText = oQedMsg.P_fSendDirect
                        ? oQedMsg.MGetMsgTextSent(true /* fSendConfirmationInsteadOfEmpty*/, false /* fDelAtOnce*/,
                                                true /* fInQueueForTooLong*/, out strFile, out fDummy)
                        : oQedMsg.MGetMsgTextSmtpError(out strFile);

                    bool fSendersAddressUnknown;
                    PrepareNotificationMessage(oPop3Rebex, strMailFrom,
                        strText, strFile,
                        oQedMsg.P_CompleteSubject,
                        oQedMsg, true /* fSendWholeMsg */,
                        out iMsgNotify, out strMsgToLog, out fSendersAddressUnknown);

                    if (iMsgNotify < 0)
                    {
                        this.mfNeedWrOutQXml = true;
                    }
                }
                fDeleteWhenSent = true;
            }
            else if (oQedMsg.PWarningForTransientErr)
            {
                // A warning record counts as handled even when no warning is sent. It is not
                // marked for deletion, so it stays queued for later sending.
                fSendIt = true;
                String strMailFrom;

                if (oQedMsg.MHasMailFromEmpty(out strMailFrom) || (oQedMsg.PNotifyNever))
                {
                    // Don't send warning
                    if (this.moOptions.PfDebug)
                    {
                        this.AddToLog(
                            PmgResources.Properties.Resources.GEN_Debug
                             + string.Format("No 'Message still undelivered' warning sent to {0} ({1}, {2}, queued: {3})",
                             strMailFrom, oQedMsg.P_FileKeyShort, oQedMsg.P_SizeToString,
                             oQedMsg.P_DateQueued.ToShortDateString() + " " + oQedMsg.P_DateQueued.ToShortTimeString()),
                        oclServiceMessage.MessageStyle.Debug);
                    }
                }
                else
                {
                    String strFile;
                    // The warning carries only the original headers, because fSendWholeMsg is
                    // false.
                    var strText = oQedMsg.MGetMsgTextInQNotSentWarning(out strFile);

                    // Send warning
                    bool fSendersAddressUnknown;
                    PrepareNotificationMessage(oPop3Rebex, strMailFrom,
                        strText, strFile, oQedMsg.P_CompleteSubject, oQedMsg,
                        false /*fSendWholeMsg*/,
                        out iMsgNotify, out strMsgToLog, out fSendersAddressUnknown);

                    if (iMsgNotify < 0) // cannot report this error!
                    {
                        this.mfNeedWrOutQXml = true;
                        // An unknown sender also raises the service host's SMTP error flag, in
                        // addition to the warning log below.
                        if (fSendersAddressUnknown)
                        {
                            this.moServiceHost.PSmtpErrorOccurred = true;
                        }

                        AddToLog(
                            String.Format("Cannot send 'Message still undelivered' warning to {0} ({1}) ({2}, {3}, queued: {4})",
                            strMailFrom, strMsgToLog, oQedMsg.P_FileKeyShort, oQedMsg.P_SizeToString, oQedMsg.P_DateQueuedToString),
                            oclServiceMessage.MessageStyle.Warning
                            );
                    }
                    else
                    {  // fSendIt / warning
                        AddToLog(
                            String.Format(PmgResources.Properties.Resources.OUTQM_StillUndeliveredWarning,
                                    strMailFrom, strMsgToLog,
                                    oQedMsg.P_FileKeyShort, oQedMsg.P_SizeToString,
                                    oQedMsg.P_DateQueuedToString),
                            oclServiceMessage.MessageStyle.Bluesmall
                            );
                    }
                }
                // Set in every warning case, so NotifyDone stamps P_DateLastNotify even when the
                // sender was skipped. This makes the next warning count from now.
                fSetNotificationStatus = true;
            }
            return fSendIt;
        }

        /// <summary>
        /// Removes the Return-Receipt-To and Disposition-Notification-To headers from message iMsg.
        /// Each removal has its own try block, so a failure on the first header does not stop the
        /// second.
        /// </summary>
        private void NotifyShortArchiveCleanHeaders(oclVBPop3AccountRebex oPop3Rebex, int iMsg)
        {
            var fWasSuccessfull = false;
            foreach (var Name in new string[] { "Return-Receipt-To", "Disposition-Notification-To" })
            {
                try
                {
                    fWasSuccessfull |= oPop3Rebex.M_MsgRemoveHeader(iMsg, Name);
                }
                catch (Exception) { } // intentionally ignore exceptions
            }
        }

        /// <summary>
        /// Handles a record that failed MCheckForErrors. It logs the error, builds a generic
        /// not-sent notice to the cleaned sender address, and decides whether the record ends in
        /// the error subfolder or is deleted. When the file is missing, the original cannot be
        /// attached and fKeep is false. The finally block raises PGenErrorOccurred in every case.
        /// </summary>
        private void MsgWithError(oclVBPop3AccountRebex oPop3Rebex, oclQedSmtpMsg oQedMsg,
            oclQedSmtpMsg.ErrQedSmtpMsg errQedSmtpMsg, string strErrMsg, out int iMsgNotif, out string strMsgToLog,
            ref bool fFileIsMissing, ref bool fMovetoErrSubdir, ref bool fDeleteWhenSent)
        {
            iMsgNotif = -1;
            try
            {
                // FileNotFound is the one error case treated specially. It controls attaching the
                // original, keeping the file, and deletion versus moving.
                fFileIsMissing = (errQedSmtpMsg == oclQedSmtpMsg.ErrQedSmtpMsg.FileNotFound);

                AddToLog(PmgResources.Properties.Resources.GEN_Error
                    + string.Format("[{0}] {1} (Mail From: {2}, Subject: {3})",
                            oQedMsg.P_FileKeyShort,
                            strErrMsg,
                            oclQedSmtpMsg.MCleanAddr(oQedMsg.P_MailFrom),
                            oQedMsg.P_MessageSubject),
                    oclServiceMessage.MessageStyle.Error);

                string strFile;
                var strText = oQedMsg.MGetMsgTextGenericNotSent(strErrMsg, out strFile);

                bool fSendersAddressUnknown;
                // The plain P_MessageSubject is used here, while the state handlers pass
                // P_CompleteSubject.
                PrepareNotificationMessage(oPop3Rebex,
                    oclQedSmtpMsg.MCleanAddr(oQedMsg.P_MailFrom), strText, strFile, oQedMsg.P_MessageSubject,
                   oQedMsg, !fFileIsMissing, out iMsgNotif, out strMsgToLog, out fSendersAddressUnknown);

                // With no notice to send, the record is moved to the error subfolder immediately.
                // The file is kept only if it still exists.
                if (iMsgNotif < 0)
                {
                    string strErrText;
                    moQueuedSmtpMsgs.MMoveToErrSubDir(oQedMsg.P_FileKey,
                        !fFileIsMissing /* fKeep*/, out strErrText);
                    this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                         + strErrText,
                        oclServiceMessage.MessageStyle.Error);
                    this.mfNeedWrOutQXml = true;
                }
                else
                {
                    // With a notice queued, the move is left to NotifyDone after sending. A record
                    // whose file is missing is deleted instead of moved.
                    fMovetoErrSubdir = !fFileIsMissing;
                    fDeleteWhenSent = !fMovetoErrSubdir;
                }
            }
            catch (Exception ex)
            {
                // An exception only fills strMsgToLog, which DoOutQManagement then logs. iMsgNotif
                // may already be set if the failure came after the notice was added.
                strMsgToLog = String.Format
                    ("Handling queued messages with errors, unexpected error: {0}",
                    GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message));
            }
            finally
            {
                this.moServiceHost.PGenErrorOccurred = true;
            }
        }

        /// <summary>
        /// Applies one send result to the record. Success clears the archive or notification flag
        /// that matches the message index, and only success returns true. Failure logs the server
        /// response and may downgrade an Error notification or request a move to the error
        /// subfolder.
        /// </summary>
        private bool SendMsgDone(oclQedSmtpMsg oQedMsg, oclRebexSync.CSendResult oSendResult,
            int intMsgItself, int intMsgNotif,
            bool fDeleteWhenSent, ref bool fMoveToErrSubDir)
        {
            var fSetNotificationStatus = false;

            String strMessageType;
            // The index identifies which message the result belongs to. Anything other than the
            // archive or notification index is labelled with its number.
            if (oSendResult.PNbMsg == intMsgItself)
            {
                strMessageType = "archive";
            }
            else if (oSendResult.PNbMsg == intMsgNotif)
            {
                strMessageType = "notification";
            }
            else
            {
                strMessageType = "i=" + oSendResult.PNbMsg.ToString(); // Shouldn't be, but anyway
            }


            // On success the matching flag is cleared, so NotifyDone can delete the record once
            // both flags are clear.
            if (oSendResult.POk)
            {
                if (oSendResult.PNbMsg == intMsgItself)
                {
                    oQedMsg.P_SendToArchive = false;
                }
                else if (oSendResult.PNbMsg == intMsgNotif)
                {
                    oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.None;
                }
                fSetNotificationStatus = true;

                if (this.moOptions.PfDebug)
                {
                    this.AddToLog(
                        PmgResources.Properties.Resources.GEN_Debug
                        + string.Format("- {0} sent.", strMessageType),
                        oclServiceMessage.MessageStyle.Debug);
                }
            }
            else
            {
                this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                    + string.Format("- Problem sending notification ({0}): {1}", strMessageType, oSendResult.PServerResponse),
                    oclServiceMessage.MessageStyle.Error);

                // After one failed send, an Error notification becomes Error_NoOrigMsg. The next
                // pass then retries without the whole original message.
                if (oQedMsg.P_SendNotification == oclQedSmtpMsg.Notification.Error)
                {
                    // Only one retry, changed in any case next time around
                    oQedMsg.P_SendNotification = oclQedSmtpMsg.Notification.Error_NoOrigMsg;
                }
                else if (fDeleteWhenSent)
                {
                    // Send notification has been sent, but something went wrong.
                    // Try send again, but only one time (as when the error was found)
                    bool fTransient;
                    // The reply code and the transient flag are read from the server's response
                    // text.
                    var nErrorCode = GenUtilC.oclInetMail.GetReplyCode(
                                oSendResult.PServerResponse, out fTransient);
                    // Only a non-transient reply that passes the >= -1 test marks an SMTP error
                    // and may request a move. Transient replies leave the record for a retry.
                    if ((nErrorCode >= -1) && (!fTransient))
                    {
                        moServiceHost.PSmtpErrorOccurred = true;
                        // A failed Short notification is not moved to the error subfolder. All
                        // other notification types are.
                        fMoveToErrSubDir = (oQedMsg.P_SendNotification != oclQedSmtpMsg.Notification.Short);
                    }
                }
                else if (this.moOptions.PfDebug)
                {
                    // Just to avoid faults each PmgQMaint (sent - not sent)
                    moServiceHost.PSmtpErrorOccurred = true;
                    // When debug is off, this failure case only logs the error and raises no error
                    // flag.
                    moServiceHost.PGenErrorOccurred = true;
                }
            }
            return fSetNotificationStatus;
        }


        /// <summary>
        /// Finishes a record after its handlers and sends. When fSetNotificationStatus is true it
        /// stamps P_DateLastNotify. It then moves the record to the error subfolder, or deletes it
        /// if deletion was requested and no archive copy or notification is still pending. In every
        /// other case the record stays queued.
        /// </summary>
        private void NotifyDone(oclQedSmtpMsg oQedMsg, bool fSetNotificationStatus, bool fDeleteWhenSent, bool fMoveToErrSubDir, bool fFileIsMissing)
        {
            // Stamping the time also requests an XML write so the new date is saved.
            if (oQedMsg != null & fSetNotificationStatus)
            {
                oQedMsg.P_DateLastNotify = System.DateTime.Now;
                this.mfNeedWrOutQXml = true;
            }

            // Moving takes precedence over deletion. The file is kept unless it was reported
            // missing.
            if (fMoveToErrSubDir)
            {
                var strErrText = String.Empty;
                if (oQedMsg != null)
                {
                    this.moQueuedSmtpMsgs.MMoveToErrSubDir(oQedMsg.P_FileKey,
                        !fFileIsMissing /* fKeep*/, out strErrText);
                }

                AddToLog(strErrText, oclServiceMessage.MessageStyle.Bluesmall);

                this.mfNeedWrOutQXml = true;
            }
            else if (fDeleteWhenSent && !oQedMsg.P_SendToArchive
                && (oQedMsg.P_SendNotification == oclQedSmtpMsg.Notification.None))
            {
                // Both the archive flag and the notification state must be clear. For example, a
                // TooBig notice that failed to send keeps P_SendNotification at TooBig, so the
                // record survives for a retry.
                DeleteQueuedMsg(oQedMsg);
                this.mfNeedWrOutQXml = true;
            }
        }

        /// <summary>
        /// Removes the record through MRemove with true as its second argument. A false return is
        /// logged and raises the general error flag.
        /// </summary>
        private void DeleteQueuedMsg(oclQedSmtpMsg oQedMsg)
        {
            if (this.moQueuedSmtpMsgs.MRemove(oQedMsg, true))
            {
                if (this.moOptions.PfDebug)
                {
                    this.AddToLog(
                         PmgResources.Properties.Resources.GEN_Debug
                        + String.Format("Message [{0}] removed from the queue of outgoing messages.",
                            oQedMsg.P_FileKeyShort),
                        oclServiceMessage.MessageStyle.Debug);
                }
            }
            else
            {
                this.AddToLog(
                    PmgResources.Properties.Resources.GEN_Error
                     + String.Format("removing outgoing Message from the queue ({0}).",
                    oQedMsg.P_FileName),
                    oclServiceMessage.MessageStyle.Debug);
                this.moServiceHost.PGenErrorOccurred = true;
            }
        }

        /// <summary>
        /// Builds one notification on oPop3Rebex, addressed to strOrig and sent from the logging
        /// address with the null reverse-path. The original is attached either whole or rebuilt
        /// from its headers. The method returns true on every path; callers read iMsgNotify
        /// instead, which stays -1 when nothing was added. strPrefix is the value callers receive
        /// as strFile and is placed in front of the subject.
        /// </summary>
        private bool PrepareNotificationMessage(oclVBPop3AccountRebex oPop3Rebex,
            string strOrig, string strText, string strPrefix, String strSubject,
            oclQedSmtpMsg oQedMsg, bool fSendWholeMsg,
            out int iMsgNotify, out string strMsgToLog, out bool fSendersAddressUnknown)
        {
            iMsgNotify = -1;
            fSendersAddressUnknown = false;

            var fSendWholeMsgInput = fSendWholeMsg;
            strMsgToLog = String.Empty;

            // Already made this check earlier
            if (fSendWholeMsg)
            {
                // Whole messages are attached only below 2,097,152 bytes (2 MiB). For example,
                // P_Size 3,000,000 falls back to headers only, while 1,500,000 keeps the full
                // attachment.
                fSendWholeMsg = (oQedMsg.P_Size < 2097152L);
            }

            // A subject that starts with the prefix of one of this service's notification
            // templates gets no notification. iMsgNotify stays -1, so callers treat it as nothing
            // to send.
            if (IsPmgSysMsg(strSubject))
            {
                return true; // Anyway
            }

            // Senders rejected by oclOutQ.MValidateSender get no notification. The log text is
            // prepared for the caller instead.
            if (!oclOutQ.MValidateSender(this.moSmtpAdresses, strOrig))
            {
                strMsgToLog = string.Format(
                    PmgResources.Properties.Resources.OUTQM_NoNotificationSenderUnknown,
                    strOrig, strSubject);

                // The log line is marked as an error, and the SMTP error flag raised, only when
                // the caller wanted the whole message, which fSendWholeMsgInput records before the
                // 2 MiB check.
                if (fSendWholeMsgInput)
                {
                    strMsgToLog = PmgResources.Properties.Resources.GEN_Error + ":" + strMsgToLog;
                    this.moServiceHost.PSmtpErrorOccurred = true;
                }
                fSendersAddressUnknown = true;
                return true; // Anyway
            }

            // "<>" is the SMTP null reverse-path, so a failure to deliver the notification
            // produces no bounce of its own.
            iMsgNotify = oPop3Rebex.M_MsgAdd("<>", strOrig);

            oPop3Rebex.M_MsgSetFrom(iMsgNotify, this.moOptions.PLogging.PLogMsgFromAddr);
            oPop3Rebex.M_MsgSetTo(iMsgNotify, strOrig);
            oPop3Rebex.M_MsgSetSubject(iMsgNotify, strPrefix + strSubject);
            oPop3Rebex.M_MsgSetBody(iMsgNotify, strText);


            bool fUseMsg = true;
            // Either branch loads the original into oPop3Rebex. M_MsgAddOrigMsgAsAttachment then
            // attaches whatever was loaded.
            if (fSendWholeMsg)
            {
                oPop3Rebex.M_IncReadMsg(false, oQedMsg.P_FileName);
            }
            else
            {
                string strHeadersChecked;
                // If the headers cannot be read, strHeadersChecked goes into the log line, and the
                // notification is sent without any attachment.
                if (oQedMsg.MGetHeaderText(true /* fAlsoSubject */, out strHeadersChecked))
                {
                    oPop3Rebex.M_ConstructMessage(false /* fOnlyTextMsg */, strHeadersChecked);
                }
                else
                {
                    strMsgToLog = string.Format("Could not get message headers for message ({0}).", strHeadersChecked);
                    fUseMsg = false; // Don't attach original message
                }
            }

            if (fUseMsg)
            {
                oPop3Rebex.M_MsgAddOrigMsgAsAttachment(iMsgNotify);
            }
            return true;
        }

        /// <summary>
        /// Sets tracing on a sending connection. SMTP commands and the total message size go to
        /// PTraceFile only when notify tracing is on and MCheckFileTrace accepts the file;
        /// otherwise the connection's POP3 trace option is set to None.
        /// </summary>
        private void TracefileConfigure(oclVBPop3AccountRebex oPop3Rebex)
        {
            if (this.moOptions.PfInboundSmtpNotifyTrace)
            {
                long nTraceFileSize;
                if (oclServiceHost.MCheckFileTrace(this.PTraceFile, out nTraceFileSize))
                {
                    oPop3Rebex.PSmtpTraceOption = oclVBPop3AccountRebex.TraceOption.SmtpCommands_TotalMsgSize;
                    oPop3Rebex.PSmtpTraceFile = this.PTraceFile;
                }
                else
                {
                    oPop3Rebex.PPop3TraceOption = oclVBPop3AccountRebex.TraceOption.None;
                }
            }
            else
            {
                oPop3Rebex.PPop3TraceOption = oclVBPop3AccountRebex.TraceOption.None;
            }
        }

        /// <summary>
        /// Returns true if the subject starts with the subject prefix of any one of the eight
        /// notification templates. PrepareNotificationMessage uses it so that no notification is
        /// built for one of this service's own notices.
        /// </summary>
        private bool IsPmgSysMsg(String strSubject)
        {
            if (this.IsPmgSysMsgCheckTemplate(
                moOutgoing.P_MsgTemplateSentSucc,
                strSubject))
            {
                return true;
            }

            if (this.IsPmgSysMsgCheckTemplate(
                moOutgoing.P_MsgTemplateSentSuccUnsucc,
                strSubject))
            {
                return true;
            }

            if (this.IsPmgSysMsgCheckTemplate(
                moOutgoing.P_MsgTemplateSentUnsucc,
                strSubject))
            {
                return true;
            }

            if (this.IsPmgSysMsgCheckTemplate(
                moOutgoing.P_MsgTemplateNotSentGeneric,
                strSubject))
            {
                return true;
            }

            if (this.IsPmgSysMsgCheckTemplate(
                moOutgoing.P_MsgTemplateSmtpError,
                strSubject))
            {
                return true;
            }

            if (this.IsPmgSysMsgCheckTemplate(
                moOutgoing.P_MsgTemplateNotSentTooBig,
                strSubject))
            {
                return true;
            }

            if (this.IsPmgSysMsgCheckTemplate(
                moOutgoing.P_MsgTemplateDeletedByAdmin,
                strSubject))
            {
                return true;
            }

            if (this.IsPmgSysMsgCheckTemplate(
                moOutgoing.P_MsgTemplateStillQueued,
                strSubject))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Reads the prefix only after IsPmgSysMsgGetPrefix has had the chance to log a template
        /// that cannot be loaded.
        /// </summary>
        private bool IsPmgSysMsgCheckTemplate(oclTemplate oTemplate, String strSubject)
        {
            this.IsPmgSysMsgGetPrefix(oTemplate);

            if (this.IsPmgSysMsgCheckForPrefix(oTemplate.PSubjectPrefix, strSubject))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// An empty or null prefix never matches. Otherwise this is a case-sensitive StartsWith
        /// using the invariant culture.
        /// </summary>
        private bool IsPmgSysMsgCheckForPrefix(string strPrefix, String strSubject)
        {
            if (string.IsNullOrEmpty(strPrefix) == false)
            {
                if (strSubject.StartsWith(strPrefix, StringComparison.InvariantCulture))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Runs only for templates whose prefix is empty. It reads PText and logs any resulting
        /// PErrorMsg with the template's default-language file name, raising the SMTP error flag.
        /// </summary>
        private void IsPmgSysMsgGetPrefix(oclTemplate oTemplate)
        {
            if (string.IsNullOrEmpty(oTemplate.PSubjectPrefix))
            {
                var strDummy = oTemplate.PText; // Sets PErrorMsg
                if (string.IsNullOrEmpty(oTemplate.PErrorMsg) == false)
                {
                    this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                        + String.Format("Error getting template text; filename: {0} ({1})",
                            oTemplate.PFileName(oclConfig.oeLangID.Default), oTemplate.PErrorMsg),
                        oclServiceMessage.MessageStyle.Error);
                    this.moServiceHost.PSmtpErrorOccurred = true;
                }
            }
        }

        /// <summary>
        /// All messages from this class go to the service host as log entries with code 0 and no
        /// ping-back. Only the text and style differ.
        /// </summary>
        private void AddToLog(string strText, oclServiceMessage.MessageStyle messStyle)
        {
            moServiceHost.MAddToLog(this, oclServiceMessage.MsgType.Log, 0,
                strText, false /* fPingBack */, messStyle);
        }

        /// <summary>
        /// Requests an XML write. The timer is armed only if it is not already running, so an
        /// earlier pending interval is never shortened or extended. For example, a call with false
        /// at 0 s arms 20 s; a call with true at 1 s changes nothing, and the write happens at 20
        /// s.
        /// </summary>
        public void MWriteOutQXML(bool fAtOnce)
        {
            if (this.timerWriteQutQ.Enabled == false)
            {
                if (fAtOnce)
                {
                    this.timerWriteQutQ.Interval = TIM_WriteXML_Short * 1000;
                }
                else
                {
                    this.timerWriteQutQ.Interval = TIM_WriteXML_Long * 1000;
                }
                this.timerWriteQutQ.Start();
            }
        }

        /// <summary>
        /// Writes immediately on the calling thread, but only if a write is pending. With the timer
        /// idle, nothing is written.
        /// </summary>
        public void MWriteOutQXMLNow()
        {
            if (this.timerWriteQutQ.Enabled == true)
            {
                // Called with null arguments; the handler does not use them.
                this.timerWriteQutQ_Elapsed(null, null);
            }
        }

        /// <summary>
        /// Saves the queue list through WriteOutQXML, logs each returned error, and in debug mode
        /// logs the entry count and file size before and after. Exceptions are logged and raise
        /// both error flags, and mfWritingXML is always cleared.
        /// </summary>
        private void timerWriteQutQ_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // A write already in progress makes this call return without stopping the timer.
            if (this.mfWritingXML == true)
                return;

            // The timer is stopped before the write, so a request arriving during the write arms a
            // new timer and leads to a later write.
            this.timerWriteQutQ.Stop();
            try
            {
                this.mfWritingXML = true;

                // PFileSize is read before and after the write, only for the debug line below.
                var lngFoldSizeBefore = this.moQueuedSmtpMsgs.PFileSize;

                List<string> lstErrMsg;
                int totalNoOfMsg;
                WriteOutQXML(out lstErrMsg, out totalNoOfMsg);

                // Each error text becomes its own log line. Both error flags are raised once for
                // the whole list.
                if (lstErrMsg != null && lstErrMsg.Count > 0)
                {
                    foreach (var strErrMsg in lstErrMsg)
                    {
                        this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                            + string.Format("Write OutQ XML file: {0}", strErrMsg),
                        oclServiceMessage.MessageStyle.Error);
                    }
                    moServiceHost.PGenErrorOccurred = true;
                    moServiceHost.PSmtpErrorOccurred = true;

                }

                if (this.moOptions.PfDebug)
                {
                    this.AddToLog(PmgResources.Properties.Resources.GEN_Debug
                        + string.Format("Write OutQ XML file finished (nb: {0}, size {1} -> {2})",
                           this.moQueuedSmtpMsgs.P_List.Count,
                           GenUtilC.oclUtilC.ShowSize(lngFoldSizeBefore),
                           (GenUtilC.oclUtilC.ShowSize(this.moQueuedSmtpMsgs.PFileSize))),
                        oclServiceMessage.MessageStyle.Debug);
                }
            }
            catch (Exception ex)
            {
                this.AddToLog(PmgResources.Properties.Resources.GEN_Error
                    + string.Format("Write OutQ XML file (ex): {0}",
                    GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)),
                    oclServiceMessage.MessageStyle.Error);
                moServiceHost.PGenErrorOccurred = true;
                moServiceHost.PSmtpErrorOccurred = true;
            }
            finally
            {
                this.mfWritingXML = false;
            }
        }

        // New xml-files, to prevent index destruction (never happens in W8)
        private bool WriteOutQXML(out List<string> lstErrMsg, out int totalMsgCount)
        {
            // Create the XML file names (plus extension).
            string strFile1 = Lannetra.Service.Tasks.oclServiceData.XMLCompleteFileName(
                moOutgoing.P_OutQFolder,
                "Pmg_OutQ",
                Lannetra.Service.Tasks.oclServiceData.XMLExt.Old);
            // strFile1 is the old copy, strFile2 the new file being written, and strFile3 the
            // regular current file. Only the XMLExt value passed to XMLCompleteFileName tells them
            // apart.
            string strFile2 = Lannetra.Service.Tasks.oclServiceData.XMLCompleteFileName(
                moOutgoing.P_OutQFolder,
                "Pmg_OutQ",
                Lannetra.Service.Tasks.oclServiceData.XMLExt.New);
            string strFile3 = Lannetra.Service.Tasks.oclServiceData.XMLCompleteFileName(
                moOutgoing.P_OutQFolder,
                "Pmg_OutQ",
                Lannetra.Service.Tasks.oclServiceData.XMLExt.Reg);

            // The write goes through a rotate: the old copy is deleted, the list is written to the
            // new file, the current file is renamed to old, and the new file is renamed to
            // current. If a step fails, the last complete list remains in either the current or
            // the old file. The method returns true only when both renames succeed.
            lstErrMsg = new List<string>();

            // File.Move fails if its target already exists, so the old copy has to go before the
            // current file can be renamed to it.
            try // Delete old XML-file
            {
                if (System.IO.File.Exists(strFile1))
                {
                    System.IO.File.Delete(strFile1);
                }
            }
            catch (Exception ex)
            {
                lstErrMsg.Add(string.Format("Error deleting old OutQ xml file ({0}): {1}",
                    System.IO.Path.GetFileName(strFile1), GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)));
                // The out count must be assigned before this early return. The new file is not
                // written in this case.
                totalMsgCount = 0;
                return false;
            }

            var lstXmlMsgCount = new List<string>();
            // When MToXml returns false, no message is added to lstErrMsg, so the caller has
            // nothing to log.
            if (this.moQueuedSmtpMsgs.MToXml(strFile2, ref lstXmlMsgCount, out totalMsgCount))
            {
                // An empty new file is not renamed, so the current copy on disk stays as it was.
                if (new System.IO.FileInfo(strFile2).Length > 0)
                {
                    string strPhase = string.Empty;
                    try
                    {
                        strPhase = "rename .xml to .old";
                        if (System.IO.File.Exists(strFile3))
                        {
                            // The current file may be absent, for example before the first write,
                            // so this rename is skipped then.
                            System.IO.File.Move(strFile3, strFile1);
                        }

                        strPhase = "rename .new to .xml";
                        // strPhase names the step that was running when an exception occurred, and
                        // the error message includes it.
                        System.IO.File.Move(strFile2, strFile3);

                        return true;
                    }
                    catch (Exception ex)
                    {
                        lstErrMsg.Add(string.Format(
                            "Error completing Write OutQ XML, phase {0}: {1}",
                            strPhase, GenUtilC.oclUtilC.RemoveAllCrLf(ex.Message)));
                        return false;
                    }
                }
                else
                {
                    lstErrMsg.Add("New OutQ XML file size = 0");
                    return false;
                }
            }
            else
            {
                return false;
            }
        }
    } // class
} // ns
