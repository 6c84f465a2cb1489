/*
 * Runs one mail-server check or test send inside a modal dialog and writes the protocol exchange
 * to a read-only log. Each public method sets the caption and instructions, creates a client,
 * subscribes handlers, starts the connection or send, then blocks in ShowDialog until the dialog
 * is hidden or cancelled, and afterwards unsubscribes. The client's completion events decide the
 * outcome. They append to the log through SetControlText, which marshals to the UI thread with
 * Invoke, and they record success in mfSuccess through Goodnews. They then either hide the dialog,
 * when mfCloseAfterComplete is set, or relabel the Cancel button as Close. The check methods
 * return mfSuccess; the send methods return nothing.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using System.Globalization;

using PmgResources.Properties;
using RenroLin;

using GenUtilC;


namespace Lannetra.Config.Utility
{
	/// <summary>
	/// <b>frmTryConnection</b> is a connection test tool.
	/// It provides the tools to control the connections to POP3 (INPUT) and SMTP (ROUTING) servers,
	/// ensuring the <b>MailGate</b> configuration parameters are correct and the routes
	/// and mailboxes information is reported to the <b>MailGate</b> administrator.
	/// </summary>
	public partial class frmTryConnection: Form
	{
		// Private members
        private CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;

		/// <summary>
		/// Text shown by Goodnews when moPop3Client_ESendMsgDone reports a message as sent.
		/// </summary>
		private string mstrTestMessageGoodNews = Resources.TRYCONN_TestMessage_GoodNews;
        /// <summary>
        /// Maximum message size read from the SMTP client right after a successful connect;
        /// moSmtpClient_EDisconnectDone logs it only when it is above zero.
        /// </summary>
        private int mintMaxMsgSize;

		/// <summary>
		/// Must be non-null, because frmTryConnection_Shown reads its Icon without a check.
		/// </summary>
		private Form mformOwner = null;
		
		private oclVBPop3AccountRebex moPop3Client = null;
        private oclVBSmtpClient moSmtpClient = null;

        /// <summary>
        /// Result returned by both check methods. It is set true by Goodnews and by the POP3
        /// connect handler, and set false only on a non-TLS SMTP connect failure; on a new instance
        /// it starts false.
        /// </summary>
        private bool mfSuccess;
        /// <summary>
        /// When true, completion or failure hides the dialog, which ends ShowDialog and returns
        /// control to the caller without user action. When false, the button is relabelled Close
        /// and the user ends the dialog.
        /// </summary>
        private bool mfCloseAfterComplete;
        /// <summary>
        /// Set when a single message fails, so the summary handler does not log the same error a
        /// second time.
        /// </summary>
        private bool mfHadSendMsgErrMsg;

		#region Method ctor
        
        /// <summary>
		/// Constructor of the Dialog Box
		/// </summary>
        public frmTryConnection(Form formOwner)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
            // The client's events may come before ShowDialog: with the handle made here they are marshalled to this thread.
            CreateHandle();

            // Kept only so the Shown handler can copy the owner's icon.
            this.mformOwner = formOwner;

            // The check and send methods overwrite this caption with a protocol- and host-specific
            // title; the button starts as Cancel until ClosebuttonShow relabels it.
            this.Text = Resources.GEN_TryConnection;
            cmdClose.Text = Resources.GEN_Cancel;
        }
		#endregion // End of Method ctor

		#region Public methods 
		#region Check POP3

        /// <summary>
        /// Connects to the POP3 server. On success the connect handler logs the mailbox message
        /// count and disconnects. The result is returned only after the dialog ends. A null
        /// oOptions is treated as allowing all SSL cipher suites and versions.
        /// </summary>
        public bool MCheckPop3Connection(string strHost, oclVBSmtpClient.SSLOption enuSSL, int intPort, string strUser, string strPwd, TalneFen.oclOptions oOptions, bool fCloseAfterComplete)
		{
			
			// Update label title according to messages protocol
			this.Text = string.Format(Resources.TRYCONN_Title, "POP3", strHost, intPort);
			lbInstructions.Text = string.Format(Resources.TRYCONN_Instructions, "POP3");

            this.mfCloseAfterComplete = fCloseAfterComplete;

			// Initializing POP3 client/server
			this.moPop3Client = new oclVBPop3AccountRebex();
            // A null options object counts as allow-all, the same rule the SSL notes below use
            // when deciding what to log.
            moPop3Client.PSslAllowAllSuites = (oOptions == null || oOptions.PAllowAllSslCipherSuites);
            moPop3Client.PSslAllowAllVersions = (oOptions == null || oOptions.PAllowAllSslVersions);
			
			// The trace handler receives every protocol line, because the trace option below
			// routes tracing to this event.
			moPop3Client.ETrace += new oclVBPop3AccountRebex.ETraceEventHandler(moPop3Client_ETrace);
            moPop3Client.EPop3ConnectDone += new oclVBPop3AccountRebex.EPop3ConnectDoneEventHandler(moPop3Client_EPop3ConnectDone);
            moPop3Client.EPop3DisconnectDone += new oclVBPop3AccountRebex.EPop3DisconnectDoneEventHandler(moPop3Client_EPop3DisconnectDone);
            moPop3Client.EUnexpectedError += new oclVBPop3AccountRebex.EUnexpectedErrorEventHandler(moPop3Client_EUnexpectedError);
			
			// Filled by M_Pop3Connect when it fails synchronously.
			string strErrMsg = string.Empty;

			// Connection to the POP3 server
			#region connection
			moPop3Client.PPop3TraceOption = oclVBPop3AccountRebex.TraceOption.ToEvent;

            // The SSL notes are logged only when a secure mode is chosen, so a NoSSL check shows
            // no cipher or version lines even with allow-all options.
            if (enuSSL != oclVBSmtpClient.SSLOption.NoSSL)
            {
                if (oOptions == null || oOptions.PAllowAllSslCipherSuites)
                {
                    AddToLog(Resources.TRYCONN_SslAllCipherSuitesEnabled);
                }
            }
            if (enuSSL != oclVBSmtpClient.SSLOption.NoSSL)
            {
                if (oOptions == null || oOptions.PAllowAllSslVersions)
                {
                    AddToLog(Resources.TRYCONN_SslAllVersionsEnabled);
                }
            }

            AddToLog(string.Format(Resources.TRYCONN_Connecting, strHost, intPort));

            // A synchronous failure is routed through the same handler as an asynchronous one. The
            // error text is logged as a connect failure and the dialog finishes the same way,
            // either hidden or showing Close.
            if (!this.moPop3Client.M_Pop3Connect(strHost, intPort, 0, strUser, strPwd, enuSSL, ref strErrMsg))
			{
                moPop3Client_EPop3ConnectDone(false, strErrMsg);
			}

            // Blocks until a handler hides the form or the user presses the Cancel/Close button.
            ShowDialog();
			#endregion connection

            // Detached after the dialog so that later events from this client no longer reach the
            // form.
            this.moPop3Client.EPop3ConnectDone -= new oclVBPop3AccountRebex.EPop3ConnectDoneEventHandler(moPop3Client_EPop3ConnectDone);
            this.moPop3Client.EPop3DisconnectDone -= new oclVBPop3AccountRebex.EPop3DisconnectDoneEventHandler(moPop3Client_EPop3DisconnectDone);
            this.moPop3Client.EUnexpectedError -= new oclVBPop3AccountRebex.EUnexpectedErrorEventHandler(moPop3Client_EUnexpectedError);

			return this.mfSuccess;
		}

        /// <summary>
        /// Completes the POP3 check. On success it records the result, logs the message count and
        /// any warning, then starts the disconnect. With mfCloseAfterComplete set, Goodnews has
        /// already hidden the form, so the remaining log lines are written to a hidden dialog.
        /// </summary>
        private void moPop3Client_EPop3ConnectDone(bool fConnected, string strErrMsg)
        {
            // Resource strings are looked up in the current UI culture, so the culture captured at
            // construction is set on the thread running the handler before any text is formatted.
            Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            if (fConnected)
            {
                this.mfSuccess = true;
                // POP3 has no login method to report, so the placeholder that the SMTP handler
                // fills with the method name is left empty here.
                Goodnews(string.Format(Resources.TRYCONN_ConnOK, string.Empty));

                AddToLog(string.Format(Resources.TRYCONN_POP3_MsgCount, moPop3Client.PPop3MsgCount));

                // A connect can succeed and still carry a message; it is logged as a warning
                // rather than treated as failure.
                if (!string.IsNullOrEmpty(strErrMsg))
                {
                    AddToLog(string.Format(Resources.TRYCONN_Warning, strErrMsg));
                }

                // Cleared so that a disconnect error is not mixed with the connect message just
                // logged.
                strErrMsg = string.Empty;
                if (! moPop3Client.M_Pop3Disconnect(ref strErrMsg))
                {
                    moPop3Client_EPop3DisconnectDone(false, strErrMsg);
                }
            }
            else
            {
                // The numeric argument is not used by Unexpected, which appends the tag in
                // parentheses after the description.
                Unexpected("POP3/Rebex", 0, string.Format(Resources.TRYCONN_ConnNOK, strErrMsg));
                if (this.mfCloseAfterComplete)
                {
                    this.Hide();
                }
                else
                {
                    ClosebuttonShow();
                }
            }

            // Checked on both branches, so the negotiated cipher is logged even after a failed
            // connect if the client has it.
            if (!string.IsNullOrEmpty(moPop3Client.PPop3SSLConnectionInfo))
            {
                AddToLog(string.Format("*** SSL Cipher: {0}", moPop3Client.PPop3SSLConnectionInfo));
            }
        }

        /// <summary>
        /// A failure in the Disconnected state is logged as a warning; every other state is logged
        /// as an error.
        /// </summary>
        private void moPop3Client_EUnexpectedError(oclVBPop3AccountRebex.Pop3State enumState, string strErrMsg)
        {
            Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            if (enumState == oclVBPop3AccountRebex.Pop3State.Disconnected)
            {
                AddToLog(string.Format(Resources.TRYCONN_Warning, strErrMsg));
            }
            else
            {
                AddToLog(string.Format(Resources.TRYCONN_Error, strErrMsg));
            }
        }

        /// <summary>
        /// Logs a disconnect failure, then ends the dialog the same way whether or not the
        /// disconnect succeeded.
        /// </summary>
        private void moPop3Client_EPop3DisconnectDone(bool fOK, string strServerResp)
        {
            Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            if (! fOK)
            {
                Unexpected("POP3/Rebex", 0, string.Format(Resources.TRYCONN_DisconnectErr, strServerResp));
            }
            if (this.mfCloseAfterComplete)
            {
                this.Hide();
            }
            else
            {
                ClosebuttonShow();
            }
        }

        private void moPop3Client_ETrace(string strData)
        {
            Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            // hide password
            strData = oclUtilC.RemoveTrailingCrLf(strData);
            // The trailing CR/LF is stripped first because AddToLog adds its own. Any line
            // beginning with "pass" in any case, for example "PASS secret", is replaced wholesale
            // by "PASS ********".
            if (strData.StartsWith("pass", StringComparison.InvariantCultureIgnoreCase))
            {
                strData = "PASS ********";
            }

            AddToLog(strData);
        }

		#endregion Check POP3



		#region Check SMTP

        /// <summary>
        /// Connects to the SMTP server, optionally logging in, and returns mfSuccess once the
        /// dialog ends. A non-empty strInstructions replaces the default instructions text.
        /// </summary>
        public bool MCheckStmpConnection(string strHelo, string strHost, int intPort, oclVBSmtpClient.SSLOption enuSSL,
                                            bool fDoLogin, string strSmtpUser, string strSmtpPwd, TalneFen.oclOptions oOptions, 
                                            bool fCloseAfterComplete, string strInstructions)
		{
			// Update label title according to messages protocol
			this.Text = string.Format(Resources.TRYCONN_Title, "SMTP", strHost, intPort);
            lbInstructions.Text = string.IsNullOrEmpty(strInstructions) ? string.Format(Resources.TRYCONN_Instructions, "SMTP") : strInstructions;

			this.moSmtpClient = new oclVBSmtpClient();
			moSmtpClient.PSslAllowAllSuites = (oOptions == null || oOptions.PAllowAllSslCipherSuites);
			moSmtpClient.PSslAllowAllVersions = (oOptions == null || oOptions.PAllowAllSslVersions);
			
            if (enuSSL != oclVBSmtpClient.SSLOption.NoSSL)
            {
                if (oOptions == null || oOptions.PAllowAllSslCipherSuites)
                {
                    AddToLog(Resources.TRYCONN_SslAllCipherSuitesEnabled);
                }
            }
            if (enuSSL != oclVBSmtpClient.SSLOption.NoSSL)
            {
                if (oOptions == null || oOptions.PAllowAllSslVersions)
                {
                    AddToLog(Resources.TRYCONN_SslAllVersionsEnabled);
                }
            }

			// With fDoLogin false, authentication is None and empty strings are sent in place of
			// the user and password, so the stored credentials are never passed.
			oclVBSmtpClient.LannetraSmtpAuthentication enuAuth = (fDoLogin ? oclVBSmtpClient.LannetraSmtpAuthentication.Auto : oclVBSmtpClient.LannetraSmtpAuthentication.None);
            this.mfCloseAfterComplete = fCloseAfterComplete;
			string strErrMsg = string.Empty;

			#region connection

            AddToLog(string.Format(Resources.TRYCONN_Connecting, strHost, intPort));

			moSmtpClient.EConnectDone += new oclVBSmtpClient.EConnectDoneEventHandler(moSmtpClient_EConnectDone);
            moSmtpClient.EDataReceived += new oclVBSmtpClient.EDataReceivedEventHandler(moSmtpClient_EDataReceived);
            moSmtpClient.EDataSent += new oclVBSmtpClient.EDataSentEventHandler(moSmtpClient_EDataSent);
            moSmtpClient.EDebugMsg += new oclVBSmtpClient.EDebugMsgEventHandler(moSmtpClient_EDebugMsg);
            moSmtpClient.EDisconnectDone += new oclVBSmtpClient.EDisconnectDoneEventHandler(moSmtpClient_EDisconnectDone);

			// use oclVBSmtpClient by default
			if (! moSmtpClient.M_Connect(strHelo, strHost, intPort, enuSSL, (fDoLogin ? strSmtpUser : string.Empty), (fDoLogin ? strSmtpPwd : string.Empty), enuAuth, 30, ref strErrMsg))
            {
                // Unlike the POP3 check, a synchronous failure is only logged. No completion
                // handler is called, so the button keeps its Cancel label unless a client event
                // arrives.
                AddToLog(string.Format(Resources.TRYCONN_Smtp_SyncErr, strHost, intPort, strErrMsg));
            }

            ShowDialog();

            // Detached after the dialog ends, mirroring the subscriptions made before M_Connect.
            moSmtpClient.EConnectDone -= new oclVBSmtpClient.EConnectDoneEventHandler(moSmtpClient_EConnectDone);
            moSmtpClient.EDataReceived -= new oclVBSmtpClient.EDataReceivedEventHandler(moSmtpClient_EDataReceived);
            moSmtpClient.EDataSent -= new oclVBSmtpClient.EDataSentEventHandler(moSmtpClient_EDataSent);
            moSmtpClient.EDebugMsg -= new oclVBSmtpClient.EDebugMsgEventHandler(moSmtpClient_EDebugMsg);
            moSmtpClient.EDisconnectDone -= new oclVBSmtpClient.EDisconnectDoneEventHandler(moSmtpClient_EDisconnectDone);

            return mfSuccess;

			#endregion

		}

        /// <summary>
        /// Completes the SMTP check. If strLoginMethod is "LOGIN", the ConnOK text receives "
        /// (LOGIN)"; if it is null or empty, it receives nothing. The server's size limit is read
        /// before disconnecting so the disconnect handler can report it.
        /// </summary>
        private void moSmtpClient_EConnectDone(bool fConnected, string strLoginMethod, string strMsg)
        {
            Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            if (fConnected)
            {
                Goodnews(string.Format(Resources.TRYCONN_ConnOK, (string.IsNullOrEmpty(strLoginMethod) ? string.Empty : " (" + strLoginMethod + ")")));

                this.mintMaxMsgSize = moSmtpClient.PintMaxMessageSize;

                string strErrMsg = string.Empty;
                // If M_Disconnect fails synchronously, the dialog is finished here, because the
                // disconnect handler that would normally do it is not called.
                if (!moSmtpClient.M_Disconnect(ref strErrMsg))
                {
                    if (this.mfCloseAfterComplete)
                    {
                        this.Hide();
                    }
                    else
                    {
                        ClosebuttonShow();
                    }
                }
            }
            else
            {
                // A failure message that mentions TLS/SSL in any case is logged as a
                // TLS-not-supported notice only. It neither clears mfSuccess nor ends the dialog;
                // every other failure does both.
                if ((strMsg.IndexOf("TLS/SSL", StringComparison.InvariantCultureIgnoreCase) >= 0))
                {
                    AddToLog(string.Format(Resources.TRYCONN_Smtp_TlsNotSupported, strMsg));
                }
                else
                {
                    AddToLog(string.Format(Resources.TRYCONN_ConnNOK, strMsg));
                    this.mfSuccess = false;
                    if (this.mfCloseAfterComplete)
                    {
                        this.Hide();
                    }
                    else
                    {
                        ClosebuttonShow();
                    }
                }
            }

            if (!string.IsNullOrEmpty(moSmtpClient.PSmtpSSLConnectionInfo))
            {
                AddToLog(string.Format("*** SSL Cipher: {0}", moSmtpClient.PSmtpSSLConnectionInfo));
            }
        }

        private void moSmtpClient_EDataReceived(string strData)
        {
            Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            AddToLog(string.Format("<< {0}", strData));
        }

        private void moSmtpClient_EDataSent(string strData)
        {
            Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            AddToLog(string.Format(">> {0}", strData));
        }

        /// <summary>
        /// Only messages flagged fAlways reach the log; the error-flag argument is not used.
        /// </summary>
        private void moSmtpClient_EDebugMsg(string strDebugText, bool fAlways, bool fSetErrFlag)
        {
            Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            if (fAlways)
            {
                AddToLog(string.Format("*** {0}", strDebugText));
            }
        }

        private void moSmtpClient_EDisconnectDone(bool fOK, string strServerResponse)
        {
            Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

            // Zero means no size was captured, so no limit line is written.
            if (mintMaxMsgSize > 0)
            {
                AddToLog(string.Format(Resources.TRYCONN_Smtp_MaxMsgSize, oclUtilC.ShowSize(this.mintMaxMsgSize)));
            }
            if (! fOK)
            {
                AddToLog(string.Format(Resources.TRYCONN_DisconnectErr, strServerResponse));
            }

            // The normal end of a successful SMTP check, reached through the disconnect that the
            // connect handler started.
            if (this.mfCloseAfterComplete)
            {
                this.Hide();
            }
            else
            {
                ClosebuttonShow();
            }
		}

		#endregion Check SMTP

		#region Send Test Message

		/// <summary>
		/// Builds one test message with a plain and an HTML body, sends it through the POP3 account
		/// client's SMTP sending, and shows the dialog until it is closed. The send methods never
		/// set mfCloseAfterComplete, so on a new instance the dialog waits for the user after
		/// ESendMsgsDone relabels the button.
		/// </summary>
		public void MSendTestMessage(TalneFen.oclOptions oOptions, string strHost, int intPort, oclVBSmtpClient.SSLOption enuSSL, string strSmtpUser, string strSmtpPwd, oclVBSmtpClient.LannetraSmtpAuthentication enumSmtpAuth, string strAddr)
		{
			string strSubject = Resources.TRYCONN_TestMessage_Subject;
			string strBody = Resources.TRYCONN_TestMessage_Body;

			InitPop3ClientToSendMessage(strHost, strAddr, oOptions);

			int intMessIndex = -1;
			// The returned index addresses this message in every following setter.
			intMessIndex = moPop3Client.M_MsgAdd("<>", strAddr);

			// With no options, a fixed sender is used; otherwise the logging from-address from the
			// options is used.
			if (oOptions == null)
			{
				moPop3Client.M_MsgSetFrom(intMessIndex, "Belbedor@MailGate");
			}
			else
			{
                moPop3Client.M_MsgSetFrom(intMessIndex, oOptions.PLogging.PLogMsgFromAddr);
			}
			moPop3Client.M_MsgSetTo(intMessIndex, strAddr);
			moPop3Client.M_MsgSetSubject(intMessIndex, strSubject);
			// The plain body is set before strBody is reused, so the HTML wrapping below does not
			// affect it.
			moPop3Client.M_MsgSetBody(intMessIndex, strBody + "\r\n");
			// The HTML part wraps the same body text in a simple styled paragraph.
			strBody = "<!DOCTYPE HTML PUBLIC \"-//W3C//DTD HTML 4.0 Transitional//EN\">\r\n" +
				"<HTML><HEAD>\r\n"+
				"</HEAD>\r\n"+
				"<BODY bgColor=#ffffcc>\r\n"+
				"<p><font face=\"Arial\" size=\"2\" color=\"#990033\" >" + strBody + "</font></p>\r\n" + 
				"</BODY></HTML>\r\n";

			// Assign html body
			moPop3Client.M_MsgSetHtml(intMessIndex, strBody);

            if (enuSSL != oclVBSmtpClient.SSLOption.NoSSL)
            {
                if (oOptions == null || oOptions.PAllowAllSslCipherSuites)
                {
                    AddToLog(Resources.TRYCONN_SslAllCipherSuitesEnabled);
                }
            }
            if (enuSSL != oclVBSmtpClient.SSLOption.NoSSL)
            {
                if (oOptions == null || oOptions.PAllowAllSslVersions)
                {
                    AddToLog(Resources.TRYCONN_SslAllVersionsEnabled);
                }
            }

			AddToLog(string.Format(Resources.TRYCONN_TestMessage_Connecting, strHost, intPort));

			string strErrMsg = string.Empty;
            // A synchronous failure calls the summary handler with zero sent. The per-message
            // error flag was just reset, so the error is logged once and the button turns into
            // Close.
            if (!moPop3Client.M_SendMsgColl(strHost, intPort, enuSSL, strSmtpUser, strSmtpPwd, enumSmtpAuth, 60, ref strErrMsg))
			{
				moPop3Client_ESendMsgsDone(false, 0, strErrMsg);
			}

			ShowDialog();

			// Runs after the dialog ends, detaching every handler that InitPop3ClientToSendMessage
			// attached.
			UninitPop3ClientToSendMessage();
		}

        /// <summary>
        /// Sends an existing message file instead of a built test message. A read error is reported
        /// in a message box, and the method returns without showing the dialog or sending anything.
        /// </summary>
        public void MSendFile(TalneFen.oclOptions oOptions, string strHost, int intPort, oclVBSmtpClient.SSLOption enuSSL, string strSmtpUser, string strSmtpPwd, oclVBSmtpClient.LannetraSmtpAuthentication enumSmtpAuth, string strAddr, string strFile)
		{
			InitPop3ClientToSendMessage(strHost, strAddr, oOptions);

			// Load message
			try
			{
				moPop3Client.M_IncReadMsg(false, strFile);
			}
			catch(Exception ex)
			{
				MessageBox.Show(string.Format(Resources.TRYCONN_TestMessage_ErrorReading, strFile, ex.Message),
					this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}

            int intMessIdx = moPop3Client.M_MsgAdd("<>", strAddr);
            // Attaches the message loaded by M_IncReadMsg to the entry just added for strAddr.
            moPop3Client.M_MsgAddOrigMsg(intMessIdx, false);

            // When the options enable inbound SMTP tracing, the exchange is also written in
            // cleartext to the configured trace file; otherwise file tracing is switched off.
            if (oOptions.PfInboundSmtpTrace)
			{
				moPop3Client.PSmtpTraceOption = oclVBPop3AccountRebex.TraceOption.ToFileCleartext;
                moPop3Client.PSmtpTraceFile = oOptions.PstrInboundSmtpTraceFile;
				AddToLog(Resources.TRYCONN_TestMessage_TraceActivated);
			}
			else
			{
				moPop3Client.PSmtpTraceOption = oclVBPop3AccountRebex.TraceOption.None;
			}

            if (enuSSL != oclVBSmtpClient.SSLOption.NoSSL)
            {
                if (oOptions == null || oOptions.PAllowAllSslCipherSuites)
                {
                    AddToLog(Resources.TRYCONN_SslAllCipherSuitesEnabled);
                }
            }
            if (enuSSL != oclVBSmtpClient.SSLOption.NoSSL)
            {
                if (oOptions == null || oOptions.PAllowAllSslVersions)
                {
                    AddToLog(Resources.TRYCONN_SslAllVersionsEnabled);
                }
            }

			AddToLog(string.Format(Resources.TRYCONN_TestMessage_Connecting, strHost, intPort));

			string strErrMsg = string.Empty;
            // The same failure path as in MSendTestMessage: the summary handler logs the error and
            // relabels the button.
            if (!moPop3Client.M_SendMsgColl(strHost, intPort, enuSSL, strSmtpUser, strSmtpPwd, enumSmtpAuth, 60, ref strErrMsg))
			{
				moPop3Client_ESendMsgsDone(false, 0, strErrMsg);
			}

			ShowDialog();

			UninitPop3ClientToSendMessage();
		}

		/// <summary>
		/// Prepares a fresh client for sending. It resets the duplicate-error flag, sets the
		/// caption and instructions, subscribes the send handlers and empties the message
		/// collection. It must run before any message is added, and it is paired with
		/// UninitPop3ClientToSendMessage after ShowDialog.
		/// </summary>
		private void InitPop3ClientToSendMessage(string strHost, string strAddr, TalneFen.oclOptions oOptions)
		{
			this.mfHadSendMsgErrMsg = false;

			this.Text = string.Format(Resources.TRYCONN_TestMessage_Title, strAddr, strHost);
			lbInstructions.Text = Resources.TRYCONN_TestMsg_Instructions;

			// Initialize client
			this.moPop3Client = new oclVBPop3AccountRebex();
			moPop3Client.PSslAllowAllSuites = (oOptions == null || oOptions.PAllowAllSslCipherSuites);
			moPop3Client.PSslAllowAllVersions = (oOptions == null || oOptions.PAllowAllSslVersions);

			moPop3Client.ESendMsgDone += new oclVBPop3AccountRebex.ESendMsgDoneEventHandler(moPop3Client_ESendMsgDone);
            moPop3Client.ESendMsgsDone += new oclVBPop3AccountRebex.ESendMsgsDoneEventHandler(moPop3Client_ESendMsgsDone);
            moPop3Client.ESmtpCommandSent += new oclVBPop3AccountRebex.ESmtpCommandSentEventHandler(moPop3Client_ESmtpCommandSent);
            moPop3Client.ESmtpDataReceived += new oclVBPop3AccountRebex.ESmtpDataReceivedEventHandler(moPop3Client_ESmtpDataReceived);
            moPop3Client.ESMTPRejectedMailFrom += new oclVBPop3AccountRebex.ESMTPRejectedMailFromEventHandler(moPop3Client_ESMTPRejectedMailFrom);
            moPop3Client.ESmtpRejectedRecipient += new oclVBPop3AccountRebex.ESmtpRejectedRecipientEventHandler(moPop3Client_ESmtpRejectedRecipient);
            moPop3Client.EUnexpectedError += new oclVBPop3AccountRebex.EUnexpectedErrorEventHandler(moPop3Client_EUnexpectedError);

			// Clear send message collection
			moPop3Client.M_MsgClear();
		}

		/// <summary>
		/// Detaches the send handlers; any exception while doing so is swallowed, so cleanup never
		/// raises.
		/// </summary>
		private void UninitPop3ClientToSendMessage()
		{
			// un-link events
            try
            {
                moPop3Client.ESendMsgDone -= new oclVBPop3AccountRebex.ESendMsgDoneEventHandler(moPop3Client_ESendMsgDone);
                moPop3Client.ESendMsgsDone -= new oclVBPop3AccountRebex.ESendMsgsDoneEventHandler(moPop3Client_ESendMsgsDone);
                moPop3Client.ESmtpCommandSent -= new oclVBPop3AccountRebex.ESmtpCommandSentEventHandler(moPop3Client_ESmtpCommandSent);
                moPop3Client.ESmtpDataReceived -= new oclVBPop3AccountRebex.ESmtpDataReceivedEventHandler(moPop3Client_ESmtpDataReceived);
                moPop3Client.ESMTPRejectedMailFrom -= new oclVBPop3AccountRebex.ESMTPRejectedMailFromEventHandler(moPop3Client_ESMTPRejectedMailFrom);
                moPop3Client.ESmtpRejectedRecipient -= new oclVBPop3AccountRebex.ESmtpRejectedRecipientEventHandler(moPop3Client_ESmtpRejectedRecipient);
                moPop3Client.EUnexpectedError -= new oclVBPop3AccountRebex.EUnexpectedErrorEventHandler(moPop3Client_EUnexpectedError);
            }
            catch (Exception)
            {
            }
		}

		#region SMTP command events

		/// <summary>
		/// Reports one message. Success shows the green good-news frame; failure logs the server
		/// response and sets the flag that suppresses the summary's repeat of the error.
		/// </summary>
		private void moPop3Client_ESendMsgDone(bool fOK, int intNb, string strServerResponse)
		{
			Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

			if (fOK)
			{
				AddToLog(Resources.TRYCONN_TestMessage_Sent);
				Goodnews(this.mstrTestMessageGoodNews);
			}
			else
			{
				AddToLog(string.Format(Resources.TRYCONN_TestMessage_Error, strServerResponse));
				this.mfHadSendMsgErrMsg = true;
			}
		}

		/// <summary>
		/// Final event of a send. A failure is logged only if no per-message error was already
		/// shown, and the button becomes Close in every case.
		/// </summary>
		private void moPop3Client_ESendMsgsDone(bool fOK, int intTotalSent, string strErrMsg)
		{
			Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

			if (!fOK)
			{
                // do not display the same message twice
                if (! this.mfHadSendMsgErrMsg)
                {
                    AddToLog(string.Format(Resources.TRYCONN_TestMessage_Error, strErrMsg));
                }
			}

			ClosebuttonShow();
		}

		private void moPop3Client_ESmtpCommandSent(string strData)
		{
			Thread.CurrentThread.CurrentUICulture = this.mcurrCult;
			AddToLog(string.Format(">> {0}", strData));
		}
		
		private void moPop3Client_ESmtpDataReceived(string strData)
		{
			Thread.CurrentThread.CurrentUICulture = this.mcurrCult;
			AddToLog(string.Format("<< {0}", strData));
		}

		/// <summary>
		/// Logs the rejected sender and always answers true through the by-ref flag.
		/// </summary>
		private void moPop3Client_ESMTPRejectedMailFrom(string strRecip, string strResp, ref bool fTryWithEmpty)
		{
			Thread.CurrentThread.CurrentUICulture = this.mcurrCult;
			AddToLog(string.Format(Resources.TRYCONN_TestMessage_MailFromErr, strRecip, strResp));
			fTryWithEmpty = true;
		}

		private void moPop3Client_ESmtpRejectedRecipient(string strRecip, string strResp) 
		{
			Thread.CurrentThread.CurrentUICulture = this.mcurrCult;
			AddToLog(string.Format(Resources.TRYCONN_TestMessage_RecipientErr, strRecip, strResp));
		}

		#endregion


		#endregion Send Test Message
		#endregion Public methods

		#region Private methods
		#region "Thread-safe" controls access

		// This delegate enables asynchronous calls for setting control text
		private delegate void SetTextCallBack(Control contr, string str);

		// This delegate enables asynchronous calls for setting control visible
		private delegate void SetVisibleCallBack(Control contr, bool fVis);

		/// <summary>
		/// Displays a message on the Dialog Box.
		/// </summary>
		/// <param name="contr">The control to modify the text</param>
		/// <param name="str">The text to add</param>
		private void SetControlText(Control contr, string str)
		{
			
			// Displaying textboxes needs thread-safety behavior
            try
            {
                // InvokeRequired required compares the thread ID of the
                // calling thread to the thread ID of the creating thread.
                // If these threads are different, it returns true.
			
                if (this.InvokeRequired)
                {	
                    // Re-enters this same method on the form's thread through Invoke, where
                    // InvokeRequired is false and the else branch runs.
                    SetTextCallBack d = new SetTextCallBack(SetControlText);
                    this.Invoke(d, new object[] { contr, str });
                }
                else
                {
                    // A TextBox is appended to and scrolled so the newest log line stays visible;
                    // any other control has its text replaced, which is how cmdClose becomes
                    // "Close".
                    if (contr is TextBox)
				    {
				        contr.Text += str;
				        ((TextBox)contr).SelectionStart = contr.Text.Length;
					    ((TextBox)contr).ScrollToCaret();
				    }
				    else
				    {
					    contr.Text = str;
				    }
                }
            }
            catch (Exception)
            {
                // last chance
            }
		}

		/// <summary>
		/// Same marshalling as SetControlText, but without a catch, so an exception from Invoke or
		/// from setting Visible reaches the caller.
		/// </summary>
		private void SetControlVisible(Control contr, bool fVis)
		{
			// Displaying textboxes needs thread-safety behavior

			// InvokeRequired required compares the thread ID of the
			// calling thread to the thread ID of the creating thread.
			// If these threads are different, it returns true.
			
			if (this.InvokeRequired)
			{	
				SetVisibleCallBack d = new SetVisibleCallBack(SetControlVisible);
				object[] param = {contr, fVis};
				this.Invoke(d, param );
			}
			else
			{
                contr.Visible = fVis;
			}
		}
		#endregion

		private void AddToLog(string strLine)
		{
			// Each log entry ends with CR/LF so the multiline TextBox shows one entry per line.
			SetControlText(txtLog, strLine + "\r\n");
		}

		/// <summary>
		/// Turns the Cancel button into a Close button.
		/// </summary>
		private void ClosebuttonShow()
		{
            // Only the text changes; the button keeps its Cancel dialog result, so pressing it
            // still ends the dialog.
            SetControlText(cmdClose, Resources.GEN_Close);
		}

		/// <summary>
		/// Display an unexpected message error.
		/// </summary>
		private void Unexpected(string strFunc, int lngErr, string strDescr)
		{
			// For example, "Connection failed" with tag "POP3/Rebex" is logged as "Connection
			// failed (POP3/Rebex)".
			AddToLog(string.Format("{0} ({1})", strDescr, strFunc));
		}
		
		/// <summary>
		/// Display a success message with green background.
		/// </summary>
		private void Goodnews(string strMsg)
		{
			// Shows the message, reveals the label and the green frame behind it, and records
			// success. With mfCloseAfterComplete set, it also hides the dialog so ShowDialog
			// returns.
			SetControlText(lbGoodNews, strMsg);
			SetControlVisible(lbGoodNews, true);
			SetControlVisible(lbColorFrame, true);
            this.mfSuccess = true;
            if (this.mfCloseAfterComplete)
            {
                this.Hide();
            }
		}
		#endregion Private methods

        private void cmdClose_Click(object sender, EventArgs e)
        {
            // Hiding ends the modal loop, so the waiting check or send method continues with its
            // unsubscribing.
            Hide();
        }

        private void frmTryConnection_Shown(object sender, EventArgs e)
        {
            // Runs on Shown rather than in the constructor, taking the owner's icon each time the
            // dialog is displayed.
            Icon = mformOwner.Icon;
        }

        private void frmTryConnection_FormClosing(object sender, FormClosingEventArgs e)
        {
            
        }
	}// End of Class

}
