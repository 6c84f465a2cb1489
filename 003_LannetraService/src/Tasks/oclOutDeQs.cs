namespace Lannetra.Service.Tasks
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using System.Threading;
    using AsyncClientServerLib.Message;
    using GenUtilC;
    using TalneFen;

    /// <summary>
    /// Manages the individual outbound queues.
    /// </summary>
    public class oclOutDeQs
    {
        private oclServiceHost moServiceHost;

        private oclOutDeQ[] marrCOutDeQ;

        private oclQedSmtpMsgs moQueuedSmtpMsgs;

        private oclQedSmtpMsg[] marrQedMsgsSorted;

        private Lannetra.Config.oclPmgConfig moPmgConfig;

        private oclOutgoing moOutgoing;

        private object mlockQueue = new object();

        /// <summary>
        /// Client's culture information to allow "translation"
        /// </summary>
        private CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;

        /// <summary>
        /// Object to lock for serializing msg count increments
        /// </summary>
        private object mlockMsgCounter = new object();

        /// <summary>
        /// In case "stop" is invoked
        /// </summary>
        private bool mfStopNow = false;

        /// <summary>
        /// Object for creating log file entries for outgoing messages
        /// </summary>
        private oclLogFile mOutgoingLogFile;

        /// <summary>
        /// Constructor
        /// </summary>
        public oclOutDeQs(oclServiceHost oServiceHost, Lannetra.Config.oclPmgConfig oPmgConfig)
        {
            moServiceHost = oServiceHost;
            moQueuedSmtpMsgs = oPmgConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs;
            moPmgConfig = oPmgConfig;
            moOutgoing = oPmgConfig.POutgoing;
            PServersWithErrs = new CServersWithErrs();
        }

        /// <summary>
        /// Set if there are errors in any queue.
        /// </summary>
        public bool PSmtpErrorOccurred
        {
            get
            {
                return moServiceHost.PSmtpErrorOccurred;
            }

            set
            {
                // This setter can only raise the host's error flag, never clear it. Assigning
                // false does nothing, so clearing is left to the host.
                if (value && (!moServiceHost.PSmtpErrorOccurred))
                {
                    moServiceHost.PSmtpErrorOccurred = true;
                }
            }
        }

        /// <summary>
        /// Set if there are errors in any task.
        /// </summary>
        public bool PGenErrorOccurred
        {
            set
            {
                // This works the same way: it only raises the host's general error flag, and false
                // is ignored.
                if (value && (!moServiceHost.PGenErrorOccurred))
                {
                    moServiceHost.PGenErrorOccurred = true;
                }
            }
        }

        /// <summary>
        /// Get the tracking object for servers with errors in their queues.
        /// </summary>
        public CServersWithErrs PServersWithErrs { get; private set; }

        /// <summary>
        /// Test if any queue is busy.
        /// </summary>
        public bool PIsBusy
        {
            get
            {
                // Before MStart, or after MStop, there are no workers, so the set counts as idle.
                if (this.marrCOutDeQ == null)
                {
                    return false;
                }

                foreach (oclOutDeQ oOutDeQ in this.marrCOutDeQ)
                {
                    if ((oOutDeQ != null) && oOutDeQ.PIsBusy)
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        /// <summary>
        /// Method to invoke checking if all tasks are active, return status.
        /// </summary>
        public void MCheckAllIdle(out bool fStopNow)
        {
            // The host is told only when every worker is idle. The stop flag is returned either
            // way, so the caller can end its loop.
            if (!this.PIsBusy)
            {
                this.moServiceHost.MOutDeQAllIdle();
            }

            fStopNow = this.mfStopNow;
        }

        /// <summary>
        /// Start user queues.
        /// </summary>
        public void MStart()
        {
            int intNum;
            // Without the multitask license, exactly one worker runs, whatever is configured.
            if (this.moPmgConfig.PLicensePmg.P_AllowMultitask)
            {
                intNum = this.moOutgoing.P_MaxOutDeQTasks;
                if (intNum == 0)
                {
                    // A value of 0 means the worker count follows the POP3 task count, capped at
                    // 12. For example, 20 POP3 tasks give 12 workers and 3 give 3. If the POP3
                    // count is 0, the array is empty and no worker is created.
                    intNum = Math.Min(this.moPmgConfig.PPop3Accounts.PintNbPop3Tasks, 12);
                }
                else if (intNum < 0)
                {
                    intNum = 1;
                }
                else if (intNum > 12)
                {
                    intNum = 12;
                }
            }
            else
            {
                intNum = 1;
            }

            // An array left over from an earlier start is reused at its old length. A changed task
            // count only takes effect after MStop has cleared it.
            if (this.marrCOutDeQ == null)
            {
                this.marrCOutDeQ = new oclOutDeQ[intNum];
            }

            for (int intCtrOutQ = 0; intCtrOutQ < this.marrCOutDeQ.Length; intCtrOutQ++)
            {
                // Every slot is replaced with a new worker, and each one is subscribed to the
                // shared message-lookup handler.
                this.marrCOutDeQ[intCtrOutQ] = new oclOutDeQ(this, this.moPmgConfig, intCtrOutQ);
                this.marrCOutDeQ[intCtrOutQ].EGetNextMessage += new oclOutDeQ.EventGetNextMessage(this.COutDeQs_EGetNextMessage);
            }

            // Logging is set up after the workers exist and on every start, so a restart picks up
            // changed log settings.
            this.MConfigLogging();
        }

        /// <summary>
        /// Stop any processing now.
        /// </summary>
        public void MStop()
        {
            // The flag is set before the workers are detached, so a lookup already running returns
            // null instead of handing out work.
            mfStopNow = true;
            if (marrCOutDeQ == null)
            {
                return;
            }

            for (int intCtr = 0; intCtr < marrCOutDeQ.Length; intCtr++)
            {
                try
                {
                    // Each slot gets its own try, so a null or faulty slot does not stop the rest
                    // from being detached.
                    this.marrCOutDeQ[intCtr].EGetNextMessage -= new oclOutDeQ.EventGetNextMessage(this.COutDeQs_EGetNextMessage);
                    this.marrCOutDeQ[intCtr] = null;
                }
                catch (Exception)
                {
                }
            }

            this.marrCOutDeQ = null;
        }

        /// <summary>
        /// Tell all tasks to stop now.
        /// </summary>
        public void MStopAll()
        {
            this.mfStopNow = true;
        }

        /// <summary>
        /// (Re)configure the optional log files.
        /// </summary>
        public void MConfigLogging()
        {
            // Only the first entry of PLogOutgoing decides whether outgoing mail is logged.
            if (this.moPmgConfig.POptions.PLogging.PLogOutgoing[0])
            {
                try
                {
                    oclOptions.CLogging oLogging = this.moPmgConfig.POptions.PLogging;
                    this.mOutgoingLogFile = new oclLogFile(
                        this.moPmgConfig.PConfig,
                        oLogging,
                        oclOptions.CLogging.LogType.Outgoing,
                        oLogging.PLogPeriod);
                }
                catch (Exception ex)
                {
                    this.MAddToLog(
                        -1,
                        PmgResources.Properties.Resources.GEN_Error
                        + string.Format(
                        "Error preparing log for {0}: {1}",
                        "outgoing messages",
                        oclUtilC.RemoveAllCrLf(ex.Message)),
                        fAddToPrev: false,
                        messStyle: oclServiceMessage.MessageStyle.allsystems);
                    this.PSmtpErrorOccurred = true;
                    this.PGenErrorOccurred = true;
                    // If the log file cannot be created, the error is reported and logging is
                    // turned off. Later calls to MLogOutbound then do nothing, and the service
                    // keeps running.
                    this.mOutgoingLogFile = null;
                }
            }
            else
            {
                this.mOutgoingLogFile = null;
            }
        }

        /// <summary>
        /// Perform an outgoing log file creation.
        /// </summary>
        /// <param name="intTaskNumber">
        /// The task reporting.
        /// </param>
        /// <param name="strFrom">
        /// From address of the message.
        /// </param>
        /// <param name="strTo">
        /// To address of the message.
        /// </param>
        /// <param name="strSubject">
        /// Subject of the message.
        /// </param>
        /// <param name="intSize">
        /// Size of the message.
        /// </param>
        public void MLogOutbound(int intTaskNumber, string strFrom, string strTo, string strSubject, long intSize)
        {
            // A write error is logged and flagged but not thrown, so a logging fault never stops a
            // send from being counted.
            if (this.mOutgoingLogFile != null)
            {
                try
                {
                    this.mOutgoingLogFile.MLogOutbound(strFrom, strTo, strSubject, intSize);
                }
                catch (Exception ex)
                {
                    this.MAddToLog(
                        intTaskNumber,
                        PmgResources.Properties.Resources.GEN_Error + string.Format("Error writing log file for {0} message: {1}", "outgoing", oclUtilC.RemoveAllCrLf(ex.Message)),
                        fAddToPrev: false,
                        messStyle: oclServiceMessage.MessageStyle.allsystems);
                    this.PSmtpErrorOccurred = true;
                    this.PGenErrorOccurred = true;
                }
            }
        }

        /// <summary>
        /// Update the counter for sent messages with an increment of one.
        /// </summary>
        /// <param name="lngSize">
        /// Size of the sent message.
        /// </param>
        public void MIncrementSentMsgCount(long lngSize)
        {
            // Workers call this at the same time, and the host counters are read and then updated
            // in two steps. The lock keeps two calls from losing one of the increments.
            lock (mlockMsgCounter)
            {
                // Both counters are nullable and start at null, so the first sent message sets
                // them directly. For example, null becomes 1, and null becomes the size of that
                // message.
                if (this.moServiceHost.PMsgCountSentInSession != null)
                {
                    this.moServiceHost.PMsgCountSentInSession = this.moServiceHost.PMsgCountSentInSession + 1;
                }
                else
                {
                    this.moServiceHost.PMsgCountSentInSession = 1;
                }

                if (this.moServiceHost.PMsgSizeSentInSession != null)
                {
                    this.moServiceHost.PMsgSizeSentInSession = this.moServiceHost.PMsgSizeSentInSession + lngSize;
                }
                else
                {
                    this.moServiceHost.PMsgSizeSentInSession = lngSize;
                }
            }
        }

        /// <summary>
        /// Method to get outbound queue item to process.
        /// </summary>
        /// <param name="oQedSmtpMsg">
        /// The message to process with a possible null value.
        /// </param>
        private void COutDeQs_EGetNextMessage(int intTaskNumber, out oclQedSmtpMsg oQedSmtpMsg)
        {
            string pass = "01";
            // The pass markers "01" to "06" only label how far the lookup got, so the catch block
            // can report the stage where an exception was thrown.
            try
            {
                // Once a stop is requested, every worker gets null and no new message is handed
                // out. Messages already claimed are left as they are.
                if (this.mfStopNow)
                {
                    oQedSmtpMsg = null;
                    return;
                }

                // One lock covers the frozen check, the sorted snapshot and the claim of a
                // message, so two workers asking at once can never both take the same message.
                lock (this.mlockQueue)
                {
                    bool fZeroFrozen = false;
                    // When no frozen messages remain, the queue XML is written at once instead of
                    // being deferred.
                    this.moServiceHost.MCheckAndFlagRemoveFrozen(ref fZeroFrozen);
                    if (fZeroFrozen)
                    {
                        this.MWriteOutQXML(fAtOnce: true);
                    }

                    pass = "02";
                    // The sorted array is a snapshot that is reused across calls. It is rebuilt
                    // only after a pass finds nothing to send or after an error, so messages
                    // queued in between are not seen until then.
                    if (this.marrQedMsgsSorted == null)
                    {
                        this.marrQedMsgsSorted = this.moQueuedSmtpMsgs.MGetSortedArray(this.moOutgoing.P_enumSendOrder);
                    }

                    pass = "03";
                    if (this.marrQedMsgsSorted != null)
                    {
                        pass = "04";
                        foreach (oclQedSmtpMsg oMsg in this.marrQedMsgsSorted)
                        {
                            string strErrText;
                            // A message is taken only if it is not done, not deleted by an admin,
                            // not frozen, not already claimed by another worker, and passes its
                            // own error check. All five must hold.
                            if ((!oMsg.P_Done)
                                && string.IsNullOrEmpty(oMsg.P_DeletedByAdmin)
                                && (!oMsg.P_IsFrozen)
                                && (!oMsg.P_BeingSent) && (oclQedSmtpMsg.ErrQedSmtpMsg.NoError == oMsg.MCheckForErrors(out strErrText)))
                            {
                                // take this message for sending
                                pass = "05";
                                // The message is marked as being sent while the lock is still
                                // held. This is what keeps the next caller from picking it again.
                                oMsg.P_BeingSent = true;
                                oQedSmtpMsg = oMsg;
                                this.moServiceHost.MOutDeQSetBusy();
                                return;
                            }
                        }
                    }

                    pass = "06";

                    oQedSmtpMsg = null;
                    // Dropping the snapshot here forces the next request to sort the queue again,
                    // which picks up newly queued messages.
                    this.marrQedMsgsSorted = null;
                }
            }
            catch (Exception ex)
            {
                this.MAddToLog(
                    intTaskNumber,
                    PmgResources.Properties.Resources.GEN_Error
                    + string.Format("Unexpected error in GetNextMessage ({0}), ex: {1}", pass, oclUtilC.RemoveAllCrLf(ex.Message)),
                    fAddToPrev: false,
                    messStyle: oclServiceMessage.MessageStyle.allsystems);
                this.moServiceHost.PGenErrorOccurred = true;
                this.moServiceHost.PSmtpErrorOccurred = true;
                oQedSmtpMsg = null;
                // The snapshot is cleared after a failure too, so a broken array is not reused on
                // the next call.
                this.marrQedMsgsSorted = null;
            }
        }

        /// <summary>
        /// Method to write the Outgoing Queue XML, possibly deferring even one second.
        /// </summary>
        /// <param name="fAtOnce">
        /// Write the XML NOW!
        /// </param>
        public void MWriteOutQXML(bool fAtOnce)
        {
            this.moServiceHost.MWriteOutQXML(fAtOnce);
            return;
        }

        /// <summary>
        /// Method to pass text to the service host's log.
        /// </summary>
        /// <param name="strText"> Text to add to log</param>
        public void MAddToLog(int intOutQIndex, string strText, bool fAddToPrev, oclServiceMessage.MessageStyle messStyle)
        {
            // Callers that are not a worker pass -1. That value is mapped to index 0 before it
            // reaches the host log.
            if (intOutQIndex < 0)
            {
                intOutQIndex = 0;
            }

            this.moServiceHost.MAddToLog(
                this,
                oclServiceMessage.MsgType.Tasks,
                intOutQIndex,
                strText,
                fAddToPrev,
                messStyle: messStyle);
        }

        /// <summary>
        /// Write status to the UI.
        /// </summary>
        /// <param name="strMsg">
        /// The message to write.
        /// </param>
        public void MWriteStatus(string strMsg)
        {
            this.moServiceHost.MWriteStatus(strMsg);
        }

        /// <summary>
        /// Initialized the outbound multi-task queues to wait for the configured time.
        /// </summary>
        /// <param name="fIncrement">
        /// Yes = increase poll time; No = restart at zero; null = ignore entirely.
        /// </param>
        public void MInitCountdown(bool? fIncrement)
        {
            // When outbound workers run on their own schedule, this request is ignored, and the
            // host countdown is used only in shared mode.
            if (!moServiceHost.POutDeQIndependant)
            {
                this.moServiceHost.MInitCountdown(fIncrement);
            }
        }

        /// <summary>
        /// Get the connection timeout value.
        /// </summary>
        public int PConnectionTimeout
        {
            get
            {
                return this.moServiceHost.PConnectionTimeout;
            }
        }

        /// <summary>
        /// Class to track which servers had SMTP connection problems. Instances are shared per SMTP server, but not 
        /// per hostname.
        /// </summary>
        public class CServersWithErrs
        {
            /// <summary>
            /// This is a plain list with no lock of its own. Duplicates are avoided only through
            /// the Contains check in MAdd.
            /// </summary>
            private List<string> mlistServers;

            /// <summary>
            /// Constuctor
            /// </summary>
            public CServersWithErrs()
            {
                this.mlistServers = new List<string>();
            }

            /// <summary>
            /// Method to add server with error
            /// </summary>
            /// <param name="strServer">server FQDN</param>
            public void MAdd(string strServer)
            {
                // Server names are lowercased before storage, so adding "Mail.X" and then "mail.x"
                // keeps one entry, and removing either form deletes it. A null name throws here.
                strServer = strServer.ToLower();
                if (!this.mlistServers.Contains(strServer))
                {
                    this.mlistServers.Add(strServer);
                }
            }

            /// <summary>
            /// Method to remove server from list.
            /// </summary>
            /// <param name="strServer">server FQDN</param>
            public void MRemove(string strServer)
            {
                strServer = strServer.ToLower();
                if (this.mlistServers.Contains(strServer))
                {
                    this.mlistServers.Remove(strServer);
                }
            }
        }
    }
}
