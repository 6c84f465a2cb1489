/*
 * Lists the messages in a POP3 mailbox, shows the headers of a chosen message, saves a whole
 * message to the desktop, and on closing can delete the messages flagged in the grid. When the
 * form is shown, it queues a connect through timerCmd. The client object then runs each command in
 * the background and reports back through events that may fire off the UI thread, so every UI
 * change goes through the Invoke helpers. mfPop3Busy is set when a command starts and cleared in
 * its Done callback, which keeps commands from overlapping; the keep-alive timer, the header view
 * and disconnect all check it. Fetching all headers and deleting messages run on a
 * BackgroundWorker with synchronous client calls. Closing goes delete, then disconnect, then
 * UnloadForm, which hides the form with DialogResult Cancel.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.Specialized;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using GenUtilC;
using TalneFen;
using RenroLin;
using Lannetra.Config.Utility;
using PmgResources.Properties;

namespace Lannetra.Config {
    public partial class frmPop3ViewDelete : Form {
        #region constants & enums
        /// <summary>
        /// Holds the UI culture of the thread that builds the form; each client callback copies it
        /// onto its own thread, so resource lookups and string formatting there use the same
        /// language as the UI.
        /// </summary>
        private System.Globalization.CultureInfo mcurrCult = System.Threading.Thread.CurrentThread.CurrentUICulture;
        private string mstrDisconnect = Resources.GEN_Disconnect;
        private string mstrConnected = Resources.POP3VD_Connected;
        private string mstrClose = Resources.GEN_Close;
        private string mstrNoMessages = Resources.POP3VD_NoMessages;
        private string mstrDisconnected = Resources.POP3VD_Disconnected;
        /// <summary>
        /// Timeout in seconds for disconnect, single header fetches, message downloads and the
        /// background worker; keep-alive probes use the keep-alive interval instead.
        /// </summary>
        private const int POP_Timeout = 30;
        /// <summary>
        /// Deferred actions that timerCmd_Tick runs on the UI thread; SetNextAction stores one and
        /// starts the timer.
        /// </summary>
        private enum NextAction { ConnectToPop3, UnloadForm, HourglassFalse };
        #endregion

        #region private fields
        /// <summary>
        /// Created anew in ConnectToPop3, which also hooks up all six completion and disconnect
        /// events to the handlers below.
        /// </summary>
        private oclVBPop3AccountRebex moPop3Client = null;
        /// <summary>
        /// Holds the list behind the grid; sorting reorders its PList in place and the grid shows
        /// the new order after a Refresh.
        /// </summary>
        private CMessages moMessages = null;
        private TalneFen.oclPop3Account moPop3Account;
        /// <summary>
        /// True from the moment a client command is accepted until its Done callback or the
        /// background worker finishes; a keep-alive tick skips while it is set, the header view
        /// refuses and Disconnect only warns.
        /// </summary>
        private bool mfPop3Busy = false;
        /// <summary>
        /// Mailbox summary built in FillMsgList and appended to several status texts.
        /// </summary>
        private string mstrMboxStatus;
        private bool mfConnected = false;          // POP3 connection is open
        /// <summary>
        /// Set when the server reports no messages, so the disconnected status also says the
        /// mailbox is empty.
        /// </summary>
        private bool mf0Msgs = false;
        /// <summary>
        /// Once set, the disconnect completion queues UnloadForm instead of only clearing the
        /// hourglass, and FormClosing no longer reroutes the close.
        /// </summary>
        private bool mfExitNow = false;
        /// <summary>
        /// Target of the latest single-message header fetch or download; the completion callbacks
        /// write their results into it and the show-headers timer reads it.
        /// </summary>
        private CMessage mThisMsg = null;

        // Big variable for all the POP3-related longrunning processes & thier results
        private BackgroundWorker mbGround = null;

        /// <summary>
        /// Read and acted on by timerCmd_Tick; a later SetNextAction before the tick replaces an
        /// earlier one.
        /// </summary>
        private NextAction mNextAction;
        /// <summary>
        /// Chooses whether the next timerShowHeaders tick opens the header viewer or saves the
        /// downloaded message.
        /// </summary>
        private TimerShowHeadersAction mTimerShowHeadersAction = TimerShowHeadersAction.ShowHeaders;

        #endregion

        #region also private fields
        private const int POP3_TIMEOUT = 30;
        /// <summary>
        /// Makes cmdClose_Click act only once, so the delete and disconnect sequence cannot start
        /// twice.
        /// </summary>
        private bool mfCloseClicked = false;
        /// <summary>
        /// True while the running header fetch is a keep-alive probe; EGetMsgHeadersDone branches
        /// on it and then resets it to false in every case.
        /// </summary>
        private bool mfKeepAlive = true;
        /// <summary>
        /// Set after every header was fetched in the background; it unlocks sorting by From, To and
        /// Subject and stops the fetch-all button from being enabled again.
        /// </summary>
        private bool mfAllMessageHeadersFetched = false;
        /// <summary>
        /// Full path of the downloaded message: the desktop plus a random name from
        /// Path.GetRandomFileName; SaveMsgAs moves it to a name built from the subject.
        /// </summary>
        private string mstrDownloadedMsgTempFileName;
        /// <summary>
        /// After one accepted password check, later saves skip the password prompt for the life of
        /// the form.
        /// </summary>
        private bool mfPwdOK = false;
        #endregion

        #region Column sorting
        // Keeps track of all the over sort operations
        private ListDictionary sortOrderLD = new ListDictionary();
        #endregion


        #region constructors etc.
        /// <summary>
        /// Binds the five designer columns to CMessage properties by name; with AutoGenerateColumns
        /// off, no other properties of CMessage become columns. The connection is not opened here
        /// but queued from the Shown handler.
        /// </summary>
        public frmPop3ViewDelete(TalneFen.oclPop3Account oPop3Account, TalneFen.oclConfig oConfig) {
            InitializeComponent();

            // Keeps the form open until UnloadForm sets Cancel; with no CancelButton, Esc does not
            // close it.
            DialogResult = System.Windows.Forms.DialogResult.None;
            CancelButton = null;

            dgridMessages.AutoGenerateColumns = false;
            COL_Delete.DataPropertyName = "PDeleteIt";
            COL_From.DataPropertyName = "PFrom";
            COL_Size.DataPropertyName = "PSizeToString";
            COL_Subject.DataPropertyName = "PSubject";
            COL_To.DataPropertyName = "PTo";
            // Strips the "&" mnemonic marker, because a column header shows it literally.
            COL_Delete.HeaderText = Resources.GEN_Delete.Replace("&", string.Empty);

            oConfig.SetHelpProvider(helpProvider, this, 739);

            moPop3Account = oPop3Account;
        }
        #endregion

        #region POP3 connections
        /// <summary>
        /// Subscribes the handlers to a fresh client and starts the connect. A true return means
        /// the connect is under way and its result arrives through EPop3ConnectDone; on false the
        /// handler is called directly with the error, so both outcomes share one path.
        /// </summary>
        private void ConnectToPop3(TalneFen.oclPop3Account oPop3Account) {
            moPop3Client = new oclVBPop3AccountRebex();
            moPop3Client.EPop3ConnectDone += moPop3Client_EPop3ConnectDone;
            moPop3Client.EGetMsgHeadersDone += moPop3Client_EGetMsgHeadersDone;
            moPop3Client.EGetMsgDone += moPop3Client_EGetMsgDone;
            moPop3Client.EPop3DisconnectDone += moPop3Client_EPop3DisconnectDone;
            moPop3Client.EPop3Disconnected += moPop3Client_EPop3Disconnected;
            moPop3Client.EPop3ResetDone += moPop3Client_EPop3ResetDone;

            ShowStatus(string.Format(PmgResources.Properties.Resources.POP3VD_Connecting, oPop3Account.PPop3Server));

            string strErrMsg = string.Empty;
            if (moPop3Client.M_Pop3Connect(
                oPop3Account.PPop3Server, oPop3Account.PintPop3Port, 0, oPop3Account.PPop3UserName, oPop3Account.PPop3Password, oPop3Account.PSslOption, ref strErrMsg)) {
                CHourGlass.Enabled = true;
                mfPop3Busy = true;
            } else {
                moPop3Client_EPop3ConnectDone(false, strErrMsg);
            }
        }
        #endregion

        #region Callbacks from POPopClient
        /// <summary>
        /// With at least one message, marks the form connected, enables fetch-all and fills the
        /// grid. With zero messages it sets mf0Msgs and disconnects at once, so the status reads
        /// disconnected plus no messages. On failure it reports, queues the hourglass off and marks
        /// the form disconnected without a disconnect round trip.
        /// </summary>
        private void moPop3Client_EPop3ConnectDone(bool fConnected, string strErrMsg) {
            // This callback may run on the client's thread, which has its own culture.
            System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;

            mfPop3Busy = false;

            try {
                if (fConnected == true) {
                    if (moPop3Client.PPop3MsgCount > 0) {
                        SetConnectedStatus(true, true);
                        SetControlEnabled(cmdGetAllMsgHeaders, true);
                        FillMsgList();
                    } else {
                        mf0Msgs = true;
                        Disconnect();
                    }
                } else {
                    UnExpected(Resources.POP3VD_Connection, strErrMsg);
                    SetNextAction(NextAction.HourglassFalse);
                    SetConnectedStatus(false, false);
                    mThisMsg = null;
                }
            } catch (Exception ex) {
                UnExpected("Unexpected error in Pop3ConnectDone: {0}", ex.Message);
            }
        }

        /// <summary>
        /// Handles two kinds of request, chosen by mfKeepAlive. A keep-alive probe only restores
        /// the status and controls. A user request copies the headers into mThisMsg and schedules
        /// the viewer through timerShowHeaders. On failure it reports the error and re-enables the
        /// controls.
        /// </summary>
        private void moPop3Client_EGetMsgHeadersDone(bool fOK, string strErrMsg, bool fTimeOut) {
            mfPop3Busy = false;

            System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;

            if (fOK == true) {
                if (mfKeepAlive == true) {
                    ShowStatus(Resources.POP3VD_Connected + mstrMboxStatus);
                    KeepAliveEnableControls(true, false);
                    SetNextAction(NextAction.HourglassFalse);
                } else {
                    SetNextAction(NextAction.HourglassFalse);
                    ShowStatus(Resources.POP3VD_MsgHeadersDone + mstrMboxStatus);
                    UpdateCurrMsg(mThisMsg, true);
                    // The viewer is opened from a timer tick, so the window is created on the UI
                    // thread, whichever thread ran this callback.
                    mTimerShowHeadersAction = TimerShowHeadersAction.ShowHeaders;
                    SetControlEnabled(timerShowHeaders, true);
                    StartTimer(timerShowHeaders);
                }
            } else {
                SetNextAction(NextAction.HourglassFalse);
                UnExpected(Resources.POP3VD_MsgHeadersNOK, strErrMsg);
                KeepAliveEnableControls(true, false);
                if (mfKeepAlive == false) {
                    mfPop3Busy = false;
                }
            }
            mfKeepAlive = false;
        }
        /// <summary>
        /// Copies From, To, Subject and the raw header text of the last fetched message from the
        /// client into currMsg; fFromHeaders is passed to every getter to pick the header-only
        /// fetch or the full download. From takes only the first address. To joins the addresses
        /// with ", " and no trailing separator: three recipients a, b, c give "a, b, c". Also runs
        /// on the worker thread, so the grid refresh is posted with BeginInvoke.
        /// </summary>
        private void UpdateCurrMsg(CMessage currMsg, bool fFromHeaders) {
            currMsg.PMsgHeaders = moPop3Client.get_PIncMsgHeaderText(fFromHeaders);
            if (moPop3Client.get_PIncFromCount(fFromHeaders) > 0) {
                currMsg.PFrom = moPop3Client.get_PIncFrom(fFromHeaders, 0, oclVBPop3AccountRebex.MailAddressField.Complete);
            }
            if (moPop3Client.get_PIncToCount(fFromHeaders) > 0) {
                // Sanity check
                int MAX_ADDRESS = 1000;
                int IntToCount;
                if (moPop3Client.get_PIncToCount(fFromHeaders) > MAX_ADDRESS) {
                    IntToCount = MAX_ADDRESS;
                    MessageboxInvoke(this, string.Format(Resources.POP3VD_TooManyAdrs, moPop3Client.get_PIncToCount(true), MAX_ADDRESS), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                } else {
                    IntToCount = moPop3Client.get_PIncToCount(fFromHeaders);
                }
                string strTo = string.Empty;
                for (int ii = 0; ii < IntToCount; ii++) {
                    strTo += moPop3Client.get_PIncTo(fFromHeaders, ii, oclVBPop3AccountRebex.MailAddressField.Complete)
                        + ((ii < IntToCount - 1) ? ", " : string.Empty);
                }
                currMsg.PTo = strTo;
            }
            currMsg.PSubject = moPop3Client.get_PIncSubject(fFromHeaders);
            // Called from mbGround_DoWork as well, where the grid must not be touched directly.
            if (this.dgridMessages.InvokeRequired) {
                this.dgridMessages.BeginInvoke((MethodInvoker)(this.dgridMessages.Refresh));
            } else {
                dgridMessages.Refresh();
            }
        }

        /// <summary>
        /// On success fills mThisMsg from the full message and schedules SaveMsgAs through
        /// timerShowHeaders. On failure it clears mThisMsg and reports the error, then disconnects
        /// if frmProp.IsServerProtocolViolation returns true for the error and the client state, or
        /// else re-enables the controls.
        /// </summary>
        private void moPop3Client_EGetMsgDone(bool fOK, string strErrMsg, bool fTimeOut) {
            System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;

            try {
                mfPop3Busy = false;
                SetNextAction(NextAction.HourglassFalse);
                if (fOK == true) {
                    ShowStatus(Resources.POP3VD_MsgDone + mstrMboxStatus);
                    if (mThisMsg != null) {
                        UpdateCurrMsg(mThisMsg, false);
                        mTimerShowHeadersAction = TimerShowHeadersAction.SaveMsgAs;
                        SetControlEnabled(timerShowHeaders, true);
                        StartTimer(timerShowHeaders);
                    }
                } else {
                    mThisMsg = null;
                    UnExpected(Resources.POP3VD_MsgDwnload, strErrMsg);
                    MessageboxInvoke(this, string.Format(Resources.POP3VD_ErrorOccurred, strErrMsg), this.Text + " - " + Resources.POP3VD_MsgDwnload, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    if (frmProp.IsServerProtocolViolation(strErrMsg, moPop3Client.PPop3State)) {
                        Disconnect();
                    } else {
                        // Reenable important user selections
                        KeepAliveEnableControls(true, false);
                    }
                }
            } catch (Exception ex) {
                MessageboxInvoke(this, string.Format("Unexpected error in POP3.GetMsgDone: {0}", ex.Message), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                try {
                    // On an unexpected error the downloaded file is removed; any failure of the
                    // delete itself is ignored.
                    System.IO.File.Delete(mstrDownloadedMsgTempFileName);
                } catch (Exception) {
                }
            }
        }

        /// <summary>
        /// A failed disconnect is only reported; the form is still marked disconnected and Close is
        /// enabled again. mfExitNow decides between unloading the form and just clearing the
        /// hourglass.
        /// </summary>
        private void moPop3Client_EPop3DisconnectDone(bool fOK, string strServerResp) {
            System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
            try {
                if (fOK == false) {
                    UnExpected(Resources.POP3VD_Disconnect, strServerResp);
                }
                mfPop3Busy = false;
                SetConnectedStatus(false, true);
                SetControlEnabled(cmdClose, true);
                if (mfExitNow == true) {
                    SetNextAction(NextAction.UnloadForm);
                } else {
                    SetNextAction(NextAction.HourglassFalse);
                }
            } catch (Exception) {
            }
        }
        /// <summary>
        /// The server closed the connection: after the warning, mfExitNow is set and the normal
        /// disconnect completion runs, so the form unloads.
        /// </summary>
        private void moPop3Client_EPop3Disconnected(oclVBPop3AccountRebex.Pop3State oldState) {
            System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
            try {
                MessageboxInvoke(this, Resources.POP3VD_ConnectionClosedByRemote, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                mfExitNow = true;

                // Clean-up
                moPop3Client_EPop3DisconnectDone(true, string.Empty);
            } catch (Exception) {
            }
        }

        /// <summary>
        /// Same path as a remote close, and it also clears mfPop3Busy because no command will
        /// complete.
        /// </summary>
        private void moPop3Client_EPop3ResetDone() {
            System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
            try {
                MessageboxInvoke(this, Resources.POP3VD_ConnectionReset, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                mfPop3Busy = false;
                mfExitNow = true;

                // Clean-up
                moPop3Client_EPop3DisconnectDone(true, string.Empty);
            } catch (Exception) {
            }
        }
        #endregion

        #region Misc. operations subs
        /// <summary>
        /// Builds one CMessage per server message with its number, size and UID, while From, To,
        /// Subject and headers stay empty until fetched. Marshals itself to the UI thread first,
        /// because it is called from the connect callback. DataSource is cleared before the new
        /// list is bound, and SelectionChanged is called at the end to fill the detail box for the
        /// first selected row.
        /// </summary>
        private void FillMsgList() {
            if (this.InvokeRequired) {
                this.BeginInvoke((MethodInvoker)(this.FillMsgList));
                return;
            }
            dgridMessages.DataSource = null;

            moMessages = new CMessages();
            // 64-bit total so the sum of many int message sizes cannot overflow.
            Int64 lngSize = 0;
            int IntMsgCount = moPop3Client.PPop3MsgCount;
            if (IntMsgCount > 0) {
                // POP3 numbers messages from 1, so a count of 3 gives indices 1, 2 and 3, and
                // PIndex carries that number to later fetch, download and delete calls.
                for (int ii = 1; ii <= IntMsgCount; ii++) {
                    lngSize += moPop3Client.get_PPop3MsgSize(ii);

                    CMessage opop3Msg = new CMessage();
                    opop3Msg.PIndex = ii;
                    opop3Msg.PSize = moPop3Client.get_PPop3MsgSize(ii);
                    opop3Msg.PUID = moPop3Client.get_PPop3MsgGuid(ii);

                    moMessages.PList.Add(opop3Msg);
                }

                mstrMboxStatus = string.Format(Resources.POP3VD_HaveMessages, IntMsgCount,
                    oclUtilC.ShowSize(lngSize));
            } else {
                mstrMboxStatus = " " + Resources.POP3VD_NoMessages;
            }

            CHourGlass.Enabled = false;

            ShowStatus(mstrMboxStatus);

            // BindingList wraps PList without copying it, which is why sorting PList in place
            // changes the grid order.
            dgridMessages.DataSource = new BindingList<CMessage>(moMessages.PList);
            dgridMessages_SelectionChanged(null, null);
        }

        /// <summary>
        /// Uses the synchronous Invoke, so the label is set before a background caller continues.
        /// </summary>
        private void ShowStatus(string strStatus) {
            if (this.statusStrip.InvokeRequired) {
                this.statusStrip.Invoke((MethodInvoker)(() => { this.toolStripStatus.Text = strStatus; }));
                return;
            }
            this.toolStripStatus.Text = strStatus;
        }

        /// <summary>
        /// Only updates the status bar; no dialog is shown.
        /// </summary>
        private void UnExpected(string strWhere, string strErr) {
            ShowStatus(string.Format(Resources.POP3VD_UnExpected, strWhere, strErr));
        }

        /// <summary>
        /// The Close button reads Disconnect while connected and Close otherwise. Disconnecting
        /// also disables both header buttons. The delete checkbox and the keep-alive timer follow
        /// the connection state, and the timer is restarted on connect so the first probe comes one
        /// full interval later.
        /// </summary>
        private void SetConnectedStatus(bool fConnected, bool fStatusMessage) {
            if (fConnected) {
                SetControlText(cmdClose, mstrDisconnect);
                if (fStatusMessage) {
                    ShowStatus(mstrConnected + " " + mstrMboxStatus);
                }
            } else {
                SetControlText(cmdClose, mstrClose);
                SetControlEnabled(cmdGetAllMsgHeaders, false);
                SetControlEnabled(cmdViewMsgHeaders, false);
                if (fStatusMessage) {
                    ShowStatus(mstrDisconnected + (mf0Msgs ? " " + mstrNoMessages : string.Empty));
                }
            }
            SetControlEnabled(chkDeleteFlagged, fConnected);
            mfConnected = fConnected;
            SetControlEnabled(timerKeepAlive, fConnected);
            if (fConnected == true) {
                StartTimer(timerKeepAlive);
            }
        }

        /// <summary>
        /// While a command is running, only a warning is shown and no disconnect happens; the
        /// status still reads disconnecting.
        /// </summary>
        private void Disconnect() {
            ShowStatus(Resources.POP3VD_Disconnecting);
            if (mfPop3Busy == false) {
                DisconnectFinish();
            } else {
                MessageBox.Show(this, Resources.POP3VD_Busy, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Same start-or-fail pattern as the connect: a false return calls the completion handler
        /// directly with the error.
        /// </summary>
        private void DisconnectFinish() {
            moPop3Client.PPop3TimeoutSecs = POP_Timeout;      // Give him some extra time
            string strErrMsg = string.Empty;
            if (moPop3Client.M_Pop3Disconnect(ref strErrMsg)) {
                CHourGlass.Enabled = true;
                mfPop3Busy = true;
            } else {
                moPop3Client_EPop3DisconnectDone(false, strErrMsg);
            }
        }

        /// <summary>
        /// Setting mfExitNow first makes the disconnect completion unload the form.
        /// </summary>
        private void MsgDeleteDone() {
            mfExitNow = true;
            Disconnect();
        }

        /// <summary>
        /// timerCmd ticks after 50 ms on the UI thread, so the action runs there even when this is
        /// called from a client callback.
        /// </summary>
        private void SetNextAction(NextAction nextAction) {
            mNextAction = nextAction;
            SetControlEnabled(timerCmd, true);
            StartTimer(timerCmd);
        }
        /// <summary>
        /// Timers must be started on the UI thread; Invoke waits until the start is done.
        /// </summary>
        private void StartTimer(Timer timer) {
            if (this.InvokeRequired) {
                this.Invoke((MethodInvoker)(timer.Start));
                return;
            }
            timer.Start();
        }
        #endregion

        #region Utility function to talk from background to main thread
        private delegate void SetTextCallBack(System.ComponentModel.Component contr, string str);
        private delegate void SetEnabledCallBack(System.ComponentModel.Component contr, Boolean fEnable);
        /// <summary>
        /// Synchronous; sets Text for a Control or a ToolStripStatusLabel and ignores other
        /// component types.
        /// </summary>
        private void SetControlText(System.ComponentModel.Component contr, string str) {
            if (this.InvokeRequired) {
                this.Invoke(new SetTextCallBack(this.SetControlText), new object[] { contr, str });
            } else {
                if (contr is Control) {
                    ((Control)contr).Text = str;
                } else if (contr is ToolStripStatusLabel) {
                    ((ToolStripStatusLabel)contr).Text = str;
                }
            }
        }
        /// <summary>
        /// Uses BeginInvoke, so when called off the UI thread the change happens later and the
        /// caller does not wait; Timers are handled too because Timer is a Component and not a
        /// Control.
        /// </summary>
        private void SetControlEnabled(System.ComponentModel.Component contr, bool fEnable) {
            if (this.InvokeRequired) {
                this.BeginInvoke(new SetEnabledCallBack(this.SetControlEnabled), new object[] { contr, fEnable });
            } else {
                if (contr is Control) {
                    ((Control)contr).Enabled = fEnable;
                } else if (contr is Timer) {
                    ((Timer)contr).Enabled = fEnable;
                }
            }
        }
        #endregion

        #region Other utility methods
        /// <summary>
        /// Posts the box with BeginInvoke when off the UI thread, so the caller continues without
        /// waiting for the user.
        /// </summary>
        private void MessageboxInvoke(IWin32Window owner, string text, string title, MessageBoxButtons buttons, MessageBoxIcon icon) {
            if (this.InvokeRequired) {
                this.BeginInvoke(new MessageboxCB(this.MessageboxInvoke), new object[] { owner, text, title, buttons, icon });
            } else {
                MessageBox.Show(owner, text, title, buttons, icon);
            }
        }
        private delegate void MessageboxCB(IWin32Window owner, string text, string title, MessageBoxButtons buttons, MessageBoxIcon icon);
        #endregion

        #region Eventhandlers & Timers
        /// <summary>
        /// Runs once. Connected with the delete box checked: deletes the flagged messages in the
        /// background, which then exits. Connected without it: disconnects and exits. Not
        /// connected: unloads at once.
        /// </summary>
        private void cmdClose_Click(object sender, EventArgs e) {
            if (mfCloseClicked) {
                return;
            }
            mfCloseClicked = true;
            if (mfConnected == true) {
                if (chkDeleteFlagged.Checked == true) {
                    DeleteMessagesBGround();
                } else {
                    MsgDeleteDone();
                }
            } else {
                mfExitNow = true;
                SetNextAction(NextAction.UnloadForm);
            }
        }

        /// <summary>
        /// Stopping first makes each SetNextAction run exactly one action.
        /// </summary>
        private void timerCmd_Tick(object sender, EventArgs e) {
            timerCmd.Stop();

            switch (mNextAction) {
                case NextAction.ConnectToPop3:
                    ConnectToPop3(moPop3Account);
                    break;
                case NextAction.UnloadForm:
                    mstrMboxStatus = string.Empty;      // Clear at exit
                    CHourGlass.Enabled = false;
                    DialogResult = System.Windows.Forms.DialogResult.Cancel;    // ends ShowDialog: under Mono a plain Hide leaves the owner disabled
                    this.Hide();
                    break;
                case NextAction.HourglassFalse:
                    CHourGlass.Enabled = false;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// A user close while Close is disabled (a command is running) is refused with a busy
        /// status. Otherwise, unless an exit is already under way, Close was clicked or the owner
        /// is closing, the close is cancelled and sent through cmdClose_Click with the delete box
        /// cleared, so the title-bar close never deletes flagged messages.
        /// </summary>
        private void frmPop3ViewDelete_FormClosing(object sender, FormClosingEventArgs e) {
            if (e.CloseReason == CloseReason.UserClosing && !cmdClose.Enabled) {
                ShowStatus(PmgResources.Properties.Resources.POP3VD_Busy);
                e.Cancel = true;
            }
            if (mfExitNow == false && e.CloseReason != CloseReason.FormOwnerClosing && mfCloseClicked == false) {
                e.Cancel = true;
                chkDeleteFlagged.Checked = false;
                cmdClose_Click(null, null);
            }
        }

        #endregion

        #region Message headers
        /// <summary>
        /// Queues the connect through timerCmd; taking the owner's icon requires the form to be
        /// shown with an owner.
        /// </summary>
        private void frmPop3ViewDelete_Shown(object sender, EventArgs e) {
            SetNextAction(NextAction.ConnectToPop3);

            // Set the icon of the form
            this.Icon = this.Owner.Icon;
        }

        /// <summary>
        /// A keep-alive probe fetches the headers of message 1 with a timeout equal to the
        /// keep-alive interval: 30000 ms / 1000 = 30 s, and no hourglass. A user request fetches
        /// mThisMsg with POP_Timeout and shows the hourglass. If the command cannot start, the
        /// completion handler gets the error directly.
        /// </summary>
        private void GetMessageHeaders() {
            string strErrMsg = string.Empty;

            if (mfKeepAlive == true) {
                ShowStatus(PmgResources.Properties.Resources.POP3VD_KeepingAlive);
                moPop3Client.PPop3TimeoutSecs = timerKeepAlive.Interval / 1000;
                if (moPop3Client.M_GetMsgHeaders(1, ref strErrMsg)) {
                    mfPop3Busy = true;
                } else {
                    moPop3Client_EGetMsgHeadersDone(false, strErrMsg, false);
                }
            } else {
                int IntMsgNum = mThisMsg.PIndex;

                ShowStatus(string.Format(Resources.POP3VD_RetrievingMsgHeader, IntMsgNum, moPop3Client.PPop3MsgCount));
                moPop3Client.PPop3TimeoutSecs = POP_Timeout;

                if (moPop3Client.M_GetMsgHeaders(IntMsgNum, ref strErrMsg)) {
                    CHourGlass.Enabled = true;
                    mfPop3Busy = true;
                } else {
                    moPop3Client_EGetMsgHeadersDone(false, strErrMsg, false);
                }
            }
        }

        /// <summary>
        /// With fButtonsOnly the keep-alive timer is left alone; otherwise it runs only when
        /// enabling and connected. Fetch-all is enabled again only if not all headers were fetched,
        /// the form is connected and the mailbox has messages. Close and Save As simply follow
        /// fEnable.
        /// </summary>
        private void KeepAliveEnableControls(bool fEnable, bool fButtonsOnly) {
            if (!fButtonsOnly) {
                SetControlEnabled(timerKeepAlive, fEnable && mfConnected);
            }
            if (fEnable) {
                if (!mfAllMessageHeadersFetched && mfConnected) {
                    // Only enable the  "get msg headers" button if there were no errors. Each mesg. is fetched individually now.
                    SetControlEnabled(cmdGetAllMsgHeaders, moPop3Client.PPop3MsgCount > 0);
                }
            } else {
                SetControlEnabled(cmdGetAllMsgHeaders, false);
            }
            SetControlEnabled(cmdClose, fEnable);
            SetControlEnabled(cmdSaveAs, fEnable);
        }

        /// <summary>
        /// Skipped while a command runs; otherwise the buttons are disabled for the probe and
        /// enabled again by its completion.
        /// </summary>
        private void timerKeepAlive_Tick(object sender, EventArgs e) {
            if (mfPop3Busy) {
                return;
            }
            KeepAliveEnableControls(false, false);
            mfKeepAlive = true;
            GetMessageHeaders();
        }

        /// <summary>
        /// Only clears mfKeepAlive so the next header completion is handled as a user request; the
        /// timer itself is not touched.
        /// </summary>
        private void RestartKeepAliveTimer() {
            mfKeepAlive = false;
        }
        /// <summary>
        /// The worker is created once and reused; progress reporting must be on for ReportProgress
        /// to work.
        /// </summary>
        private void PrepBGroundProcess() {
            if (mbGround == null) {
                mbGround = new BackgroundWorker();
                mbGround.WorkerReportsProgress = true;
                mbGround.DoWork += new DoWorkEventHandler(mbGround_DoWork);
                mbGround.RunWorkerCompleted += new RunWorkerCompletedEventHandler(mbGround_RunWorkerCompleted);
                mbGround.ProgressChanged += new ProgressChangedEventHandler(mbGround_ProgressChanged);
            }
        }

        /// <summary>
        /// Disables the controls and sets busy before starting, so no keep-alive probe or other
        /// command runs while messages are deleted.
        /// </summary>
        private void DeleteMessagesBGround() {
            KeepAliveEnableControls(false, false);
            RestartKeepAliveTimer();
            PrepBGroundProcess();

            CBgroundArgs args = new CBgroundArgs();
            args.task = BGroundTask.DeleteMsgs;
            args.dgridRows = dgridMessages.Rows;
            mfPop3Busy = true;

            mbGround.RunWorkerAsync(args);
        }
        /// <summary>
        /// Same setup as the delete task; each row's headers are fetched one by one on the worker
        /// thread.
        /// </summary>
        private void GetAllMsgHeadersBGround() {
            KeepAliveEnableControls(false, false);
            RestartKeepAliveTimer();
            PrepBGroundProcess();

            CBgroundArgs args = new CBgroundArgs();
            args.task = BGroundTask.GetMsgHeaders;
            args.dgridRows = dgridMessages.Rows;
            mfPop3Busy = true;

            mbGround.RunWorkerAsync(args);
        }
        #endregion

        #region Background worker
        private enum BGroundTask { GetMsgHeaders, DeleteMsgs };
        /// <summary>
        /// Passed in as the worker argument and handed back through e.Result with the outcome.
        /// </summary>
        private class CBgroundArgs {
            public BGroundTask task { get; set; }
            // Out
            public bool PSuccess { get; set; }
            public string PErrMsg { get; set; }
            // In/out
            public DataGridViewRowCollection dgridRows { get; set; }
        }
        /// <summary>
        /// Sent with each progress report; PDone marks the second report of a deleted message.
        /// </summary>
        private class CProgressState {
            public BGroundTask task { get; set; }
            public CMessage PCurrMsg { get; set; }
            public DataGridViewRow PCurrRow { get; set; }
            public bool PDone { get; set; }
        }
        /// <summary>
        /// Walks the grid rows in their shown order and reports each one before working on it. For
        /// headers it fetches synchronously and copies the result into the row's message. For
        /// deletes it handles only flagged messages and reports again with PDone so the row can be
        /// greyed. The first failure stores the error and ends the loop.
        /// </summary>
        private void mbGround_DoWork(object sender, DoWorkEventArgs e) {
            CBgroundArgs args = (CBgroundArgs)e.Argument;
            CProgressState PState = new CProgressState();   // Reusable
            PState.task = args.task;
            args.PSuccess = true;
            moPop3Client.PPop3TimeoutSecs = POP_Timeout;

            // http://stackoverflow.com/questions/985174/backgroundworker-and-listviewitemcollection-object
            foreach (DataGridViewRow row in args.dgridRows) {
                string strErrMsg = string.Empty;
                bool fTimeOut = false;
                CMessage curMsg = (CMessage)row.DataBoundItem;
                PState.PCurrMsg = curMsg;
                PState.PCurrRow = row;
                PState.PDone = false;
                mbGround.ReportProgress(0, PState);

                switch (args.task) {
                    case BGroundTask.GetMsgHeaders:
                        if (moPop3Client.M_GetMsgheadersSync(curMsg.PIndex, ref strErrMsg, ref fTimeOut)) {
                            UpdateCurrMsg(curMsg, true);
                            Application.DoEvents();
                        } else {
                            args.PErrMsg = strErrMsg;
                            args.PSuccess = false;
                            // This break leaves only the switch; the PSuccess check below ends the
                            // loop.
                            break;
                        }
                        break;
                    case BGroundTask.DeleteMsgs:
                        if (curMsg.PDeleteIt == true) {
                            if (moPop3Client.M_DeleteMsgSync(curMsg.PIndex, ref strErrMsg)) {
                                PState.PDone = true;
                                mbGround.ReportProgress(0, PState);
                            } else {
                                args.PErrMsg = strErrMsg;
                                args.PSuccess = false;
                                break;
                            }
                        }
                        break;
                }
                // Stops at the first failure, so later rows are neither fetched nor deleted.
                if (!args.PSuccess) {
                    break;
                }
            }
            e.Result = args;
        }
        /// <summary>
        /// Runs on the UI thread because the worker was started there. A deleted row turns light
        /// grey; any other report only updates the status.
        /// </summary>
        private void mbGround_ProgressChanged(object sender, ProgressChangedEventArgs e) {
            CProgressState PState = (CProgressState)e.UserState;
            switch (PState.task) {
                case BGroundTask.GetMsgHeaders:
                    ShowStatus(string.Format(Resources.POP3VD_RetrievingMsgHeader, PState.PCurrMsg.PIndex, moPop3Client.PPop3MsgCount));
                    break;
                case BGroundTask.DeleteMsgs:
                    if (PState.PDone) {
                        PState.PCurrRow.DefaultCellStyle.ForeColor = Color.LightGray;
                        Application.DoEvents();
                    } else {
                        ShowStatus(string.Format("Deleting message {0}...", PState.PCurrMsg.PIndex));
                    }
                    break;
            }
        }
        /// <summary>
        /// e.Error is set when DoWork threw, and reading e.Result then would throw too, hence the
        /// early return. A successful header run unlocks header sorting; a successful delete run
        /// goes on to disconnect and exit. Failures are only reported in the status. The controls
        /// are re-enabled at the end in every case.
        /// </summary>
        private void mbGround_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e) {
            SetNextAction(NextAction.HourglassFalse);
            dgridMessages.UseWaitCursor = false;
            mfPop3Busy = false;
            if (e.Error != null) {
                UnExpected("Background task failed", e.Error.Message);
                KeepAliveEnableControls(true, false);
                return;
            }
            CBgroundArgs args = (CBgroundArgs)e.Result;
            if (args.PSuccess) {
                switch (args.task) {
                    case BGroundTask.GetMsgHeaders:
                        mfAllMessageHeadersFetched = true;
                        ShowStatus(Resources.POP3VD_Connected + mstrMboxStatus);
                        break;
                    case BGroundTask.DeleteMsgs:
                        MsgDeleteDone();
                        break;
                }
            } else {
                switch (args.task) {
                    case BGroundTask.GetMsgHeaders:
                        UnExpected("Get message headers failed", args.PErrMsg);
                        break;
                    case BGroundTask.DeleteMsgs:
                        UnExpected("Delete messages on exit failed", args.PErrMsg);
                        break;
                }
            }
            KeepAliveEnableControls(true, false);
        }

        private void cmdGetAllMsgHeaders_Click(object sender, EventArgs e) {
            GetAllMsgHeadersBGround();
        }
        #endregion

        #region message items
        /// <summary>
        /// One grid row; PIndex is the server's message number, and the size column shows
        /// PSizeToString while sorting uses the numeric PSize.
        /// </summary>
        private class CMessage {
            public int PIndex { get; set; }
            public string PUID { get; set; }
            public string PFrom { get; set; }
            public string PTo { get; set; }
            public string PSubject { get; set; }
            public int PSize { get; set; }
            public string PSizeToString {
                get { return oclUtilC.ShowSize(this.PSize); }
            }
            public string PMsgHeaders { get; set; }
            public bool PDeleteIt { get; set; }
        }
        /// <summary>
        /// The PROPNAME constants hold the same strings the constructor assigns as
        /// DataPropertyName.
        /// </summary>
        private class CMessages {
            public const string PROPNAME_PDeleteIt = "PDeleteIt";
            public const string PROPNAME_PFrom = "PFrom";
            public const string PROPNAME_PTo = "PTo";
            public const string PROPNAME_PSubject = "PSubject";
            public const string PROPNAME_PSize = "PSizeToString";
            // Kind of array, should be a iterative structure with a global index
            public List<CMessage> PList { get; set; }

            public CMessages() {
                this.PList = new List<CMessage>();
            }
        }
        #endregion

        #region Get msg headers & Save as
        /// <summary>
        /// MultiSelect is off, so at most one row is selected; returns null when none is.
        /// </summary>
        private CMessage GetSelectedMessage() {
            return ((dgridMessages.SelectedRows.Count > 0) ? (CMessage)dgridMessages.SelectedRows[0].DataBoundItem : null);
        }
        /// <summary>
        /// Headers already fetched are shown at once through the timer; otherwise they are fetched
        /// first, which is refused while another command runs.
        /// </summary>
        private void cmdViewMsgHeaders_Click(object sender, EventArgs e) {
            CMessage thisMsg = GetSelectedMessage();
            if (thisMsg != null) {
                if (mfPop3Busy) {
                    ShowStatus(Resources.POP3VD_Busy);
                    return;
                }
                mThisMsg = thisMsg;
                if (string.IsNullOrEmpty(thisMsg.PMsgHeaders)) {
                    RestartKeepAliveTimer();
                    GetMessageHeaders();
                } else {
                    mTimerShowHeadersAction = TimerShowHeadersAction.ShowHeaders;
                    SetControlEnabled(timerShowHeaders, true);
                    StartTimer(timerShowHeaders);
                }
            }
        }

        /// <summary>
        /// Builds the file name from the subject of the downloaded message. After
        /// KeepOnlyLettersAndNumbers, runs of spaces are collapsed over at most 20 passes, spaces
        /// become underscores and the result is cut to 30 characters. The "-", the first 5
        /// characters of the random temp name and ".txt" are then added: "Hello   World" becomes
        /// "Hello_World-" plus those 5 characters plus ".txt". The temp file is moved to that name
        /// on the desktop.
        /// </summary>
        private void SaveMsgAs() {
            string strSubject = oclUtilC.KeepOnlyLettersAndNumbers(moPop3Client.get_PIncSubject(false));
            for (int ii = 0; ii < 20; ii++) {
                if (strSubject.IndexOf("  ") < 0) {
                    break;
                }
                strSubject = strSubject.Replace("  ", " ");
            }
            strSubject = strSubject.Replace(" ", "_");
            if (strSubject.Length > 30) {
                strSubject = strSubject.Substring(0, 30);
            }

            strSubject += "-" + Path.GetFileNameWithoutExtension(mstrDownloadedMsgTempFileName).Substring(0, 5) + ".txt";
            File.Move(mstrDownloadedMsgTempFileName, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), strSubject));
            MessageBox.Show(this, string.Format(Resources.POP3VD_MsgSaved, strSubject), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        private enum TimerShowHeadersAction { ShowHeaders, SaveMsgAs };
        /// <summary>
        /// ShowHeaders refreshes the detail box and opens a non-modal viewer owned by this form,
        /// titled with the message number; SaveMsgAs finishes a download.
        /// </summary>
        private void timerShowHeaders_Tick(object sender, EventArgs e) {
            timerShowHeaders.Enabled = false;       // Just a one-shot
            switch (mTimerShowHeadersAction) {
                case TimerShowHeadersAction.ShowHeaders:
                    if (mThisMsg != null) {
                        dgridMessages_SelectionChanged(null, null);
                        Config.Utility.frmTextRead frmRead
                            = new Config.Utility.frmTextRead(string.Format(Resources.POP3VD_Msgheader, mThisMsg.PIndex), mThisMsg.PMsgHeaders);
                        frmRead.Show(this);
                    }
                    break;
                case TimerShowHeadersAction.SaveMsgAs:
                    SaveMsgAs();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// The first call stores the designer title of the group box in Tag, and each later call
        /// formats that stored text with the message number and UID, so the placeholders are never
        /// lost. Returns early when no row is selected.
        /// </summary>
        private void dgridMessages_SelectionChanged(object sender, EventArgs e) {
            if (groupMessageProps.Tag == null) {
                groupMessageProps.Tag = groupMessageProps.Text;
            }

            CMessage currMsg = GetSelectedMessage();
            if (currMsg == null) {
                // Probably from cmdClose->Disconnect-> MsgDeleteDone -> Disconnected => Clear all in the datagrid 
                // Causes NullRef... String formatter uses current culture info
                return;
            }
            groupMessageProps.Text = string.Format((string)groupMessageProps.Tag, currMsg.PIndex, currMsg.PUID);

            txtFrom.Text = currMsg.PFrom;
            txtTo.Text = currMsg.PTo;
            txtSubject.Text = currMsg.PSubject;
            cmdViewMsgHeaders.Enabled = true;

            cmdSaveAs.Enabled = true;
        }

        /// <summary>
        /// Asks for the account password once per form. It then downloads the selected message to a
        /// random desktop file; the download finishes in EGetMsgDone, which schedules SaveMsgAs
        /// through the timer.
        /// </summary>
        private void cmdSaveAs_Click(object sender, EventArgs e) {
            if (mfPwdOK == false) {
                Config.Utility.frmCheckPassword frmChkPwd
                    = new frmCheckPassword(moPop3Account.PstrLabel, moPop3Account.PPop3Password);
                frmChkPwd.ShowDialog(this);
                if (frmChkPwd.DialogResult != System.Windows.Forms.DialogResult.OK) {
                    MessageBox.Show(this, Resources.POP3VD_PwdNotProvided, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
            }
            mfPwdOK = true;

            CMessage thisMsg = GetSelectedMessage();
            if (thisMsg != null) {
                mThisMsg = thisMsg;
                this.ShowStatus(Resources.POP3VD_DownloadingMsg);
                mstrDownloadedMsgTempFileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop),
                    Path.GetRandomFileName());
                moPop3Client.PPop3TimeoutSecs = POP_Timeout;
                string strErrMsg = string.Empty;
                if (moPop3Client.M_GetMsg(mThisMsg.PIndex, mstrDownloadedMsgTempFileName, string.Empty, string.Empty, ref strErrMsg)) {
                    CHourGlass.Enabled = true;
                    mfPop3Busy = true;
                } else {
                    moPop3Client_EGetMsgDone(false, strErrMsg, false);
                }
            }
        }
        #endregion

        #region Column sorting
        /// <summary>
        /// Toggles the order per column name: the first click gives ascending, the second
        /// descending, the third ascending again.
        /// </summary>
        private SortOrder SetOrderDirection(string column) {
            if (sortOrderLD.Contains(column)) {
                sortOrderLD[column] = ((SortOrder)sortOrderLD[column] == SortOrder.Ascending) ? SortOrder.Descending : SortOrder.Ascending;
            } else {
                sortOrderLD.Add(column, SortOrder.Ascending);
            }
            return (SortOrder)sortOrderLD[column];
        }
        /// <summary>
        /// Descending order is done by swapping the two messages before comparing. Null messages
        /// compare equal, and a null string sorts before any text in ascending order.
        /// </summary>
        private class CMessageSorter : IComparer<CMessage> {
            public enum SortField { ID, From, To, Subject, Size }
            private SortField mSortField;
            private SortOrder mSortOrder;
            public CMessageSorter(SortField field, SortOrder order) {
                mSortField = field;
                mSortOrder = order;
            }
            private int SafeStringCompare(string x, string y) {
                if (x == null) {
                    return (y == null) ? 0 : -1;
                } else {
                    return (y == null) ? 1 : x.CompareTo(y);
                }
            }
            public int Compare(CMessage x, CMessage y) {
                if (mSortOrder == SortOrder.Descending) {
                    // Switch them
                    CMessage tempMsg = x;
                    x = y;
                    y = tempMsg;
                }
                if (x == null || y == null) {
                    return 0;
                }
                switch (mSortField) {
                    case SortField.ID:
                        return x.PIndex.CompareTo(y.PIndex);
                    case SortField.From:
                        return SafeStringCompare(x.PFrom, y.PFrom);
                    case SortField.To:
                        return SafeStringCompare(x.PTo, y.PTo);
                    case SortField.Subject:
                        return SafeStringCompare(x.PSubject, y.PSubject);
                    case SortField.Size:
                        return x.PSize.CompareTo(y.PSize);
                    default:
                        return 0;
                }
            }
        }
        /// <summary>
        /// Ignored while the worker runs over the rows. From, To and Subject are empty until every
        /// header is fetched, so they cannot be sorted before that. The Delete column sorts by
        /// server number and not by the checkbox. The list is sorted in place, the sort glyph is
        /// moved to the clicked column and the detail box is synced to the new selection.
        /// </summary>
        private void dgridMessages_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e) {
            if (mbGround != null && mbGround.IsBusy) {
                return;
            }
            CMessageSorter sorter = null;
            var col = dgridMessages.Columns[e.ColumnIndex];
            if (!mfAllMessageHeadersFetched) {
                // Disable hdr sorts unless all hdrs are fetched
                if (col == COL_From || col == COL_To || col == COL_Subject) {
                    return;
                }
            }
            SortOrder sortOrder = SetOrderDirection(col.Name);
            if (col == COL_Delete) {
                sorter = new CMessageSorter(CMessageSorter.SortField.ID, sortOrder);
            } else if (col == COL_From) {
                sorter = new CMessageSorter(CMessageSorter.SortField.From, sortOrder);
            } else if (col == COL_To) {
                sorter = new CMessageSorter(CMessageSorter.SortField.To, sortOrder);
            } else if (col == COL_Subject) {
                sorter = new CMessageSorter(CMessageSorter.SortField.Subject, sortOrder);
            } else if (col == COL_Size) {
                sorter = new CMessageSorter(CMessageSorter.SortField.Size, sortOrder);
            }
            if (sorter != null) {
                moMessages.PList.Sort(sorter);
                dgridMessages.Refresh();
                foreach (var colHdr in dgridMessages.Columns) {
                    ((DataGridViewColumn)colHdr).HeaderCell.SortGlyphDirection = SortOrder.None;
                }
                dgridMessages.Columns[e.ColumnIndex].HeaderCell.SortGlyphDirection = sortOrder;
                dgridMessages_SelectionChanged(null, null);
            }
        }
        /// <summary>
        /// Does nothing before the list exists. CMessage sends no change notices, so the binding is
        /// refreshed to repaint the checkboxes.
        /// </summary>
        private void SetStatusForAllMessages(bool fCheck) {
            if (moMessages == null) { 
                return; 
            } 

            if (moMessages.PList == null) {
                return;
            }
            foreach (CMessage Msg in moMessages.PList) {
                Msg.PDeleteIt = fCheck;
            }
            ((CurrencyManager)this.BindingContext[dgridMessages.DataSource]).Refresh();
        }
        private void toolstripDeleteAll_Click(object sender, EventArgs e) {
            SetStatusForAllMessages(true);
        }

        private void toolStripDeleteNone_Click(object sender, EventArgs e) {
            SetStatusForAllMessages(false);
        }

        /// <summary>
        /// The group box border is drawn by DrawGroupBox with the form's back colour and black for
        /// both colours.
        /// </summary>
        private void groupMessageProps_Paint(object sender, PaintEventArgs e) {
            GroupBox box = (GroupBox)sender;
            GenUtilC.oclUtilC.DrawGroupBox(this.BackColor, box, e.Graphics, Color.Black, Color.Black);
        }
        #endregion

        /// <summary>
        /// F10 opens the grid's context menu at the centre of the grid, converted to screen
        /// coordinates, so Delete All and Delete None can be reached from the keyboard.
        /// </summary>
        private void dgridMessages_KeyDown(object sender, KeyEventArgs e) {
            if (e.KeyCode == Keys.F10) {
                Point ptLoc = new Point(dgridMessages.Width / 2, dgridMessages.Height / 2);
                ptLoc = dgridMessages.PointToScreen(ptLoc);
                contextMenuDataGrid.Show(ptLoc);
                contextMenuDataGrid.Focus();
            }
        }

    }
}
