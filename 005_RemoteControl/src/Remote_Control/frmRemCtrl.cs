/*
 * Runs the main window of a client that connects over TCP to a service, shows the service's log
 * messages in read-only colored text boxes, and lets the user start or stop download sessions.
 * Messages arrive on the socket thread in sockClient_ReceiveMessageEvent and are routed by type.
 * Session and per-task logs go through Log, which moves the work onto the UI thread. Out-queue
 * lines are queued and drained in batches by timOutTab_Tick. The one-second timTick drives the
 * shared countdown fields: detecting silence, the auto-connect timeout, the connect timeout and
 * periodic reconnects. Per-task tab pages start hidden and are added when their first message
 * arrives; search walks the visible pages of one task group.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Globalization;
using System.Threading;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using System.Drawing;
using System.ComponentModel;

using GenUtilC;
using TalneFen;
using Remote_Control.Properties;
using SocketServerLib.Client;
using SocketServerLib.Message;
using SocketServerLib.SocketHandler;
using AsyncClientServerLib.Message;
using AsyncClientServerLib.Client;
using FastColoredTextBoxNS;
using Timer = System.Windows.Forms.Timer;
using System.Drawing.Text;
using Lannetra.Templates;

namespace Remote_Control
{
  public partial class frmRemCtrl : Form
  {
    /// <summary>
    /// One out-queue line waiting to be displayed. It is built on the socket thread, queued in
    /// mOutQMessages, and later written to fctbOut in a batch.
    /// </summary>
    class CDisplayMessage
    {
      public CDisplayMessage(string text, bool fAppendToPrevious, Style style)
      {
        PText = text; 
        PAppendToPrevious = fAppendToPrevious;
        PStyle = style; 
      }

      public string PText { get; private set; }
      public bool PAppendToPrevious { get; private set; }
      public Style PStyle { get; private set; }
    }

    /// <summary>
    /// A snapshot of the case-insensitive matches in one text box, taken when the object is built,
    /// plus a cursor into them. SearchDo builds a new one whenever the search moves to another tab,
    /// and steps through it otherwise.
    /// </summary>
    class CSearchResults
    {
      /// <summary>
      /// The list form is rebuilt by MShiftUpRanges; the array copy serves indexed access for the
      /// navigation methods.
      /// </summary>
      private List<Range> mlistSearchResults;
      private Range[] marrSearchResults;
      /// <summary>
      /// Position of the result last returned. MGetLast on an empty set leaves it at -1, and
      /// MShiftUpRanges can push it below zero; MGetNext and MGetPrevious both refuse to move from
      /// a negative index.
      /// </summary>
      private int mCurrentIndex;

      /// <summary>
      /// A null text box leaves both collections null, so this object then holds no results to
      /// navigate.
      /// </summary>
      public CSearchResults(FastColoredTextBox fctb, string strSearchText)
      {
        if (fctb == null)
        {
          mlistSearchResults = null;
          marrSearchResults = null;
          return;
        }

        // The search text is regex-escaped, so characters such as '.' or '(' match literally.
        // IgnoreCase makes "error" also match "ERROR".
        IEnumerable<Range> ranges = fctb.Range.GetRanges(Regex.Escape(strSearchText), RegexOptions.IgnoreCase);
        mlistSearchResults = new List<Range>();
        foreach (Range range in ranges)
        {
          mlistSearchResults.Add(range);
        }
        marrSearchResults = mlistSearchResults.ToArray();
      }

      /// <summary>
      /// Restarts at the first match; returns null when there are no matches.
      /// </summary>
      public Range MGetFirst()
      {
        mCurrentIndex = 0;
        if (marrSearchResults.Length > 0)
          return marrSearchResults[mCurrentIndex];
        return null;
      }

      /// <summary>
      /// Jumps to the last match for a backward search; with no matches the index becomes -1 and
      /// null is returned.
      /// </summary>
      public Range MGetLast()
      {
        mCurrentIndex = marrSearchResults.Length - 1;
        if (marrSearchResults.Length > 0)
          return marrSearchResults[mCurrentIndex];
        return null;
      }

      /// <summary>
      /// Advances only while a later match exists. At the last match it returns null and leaves the
      /// index unchanged, which signals SearchNext to move to another tab.
      /// </summary>
      public Range MGetNext()
      {
        if ((mCurrentIndex < marrSearchResults.Length - 1) &&
            (mCurrentIndex >= 0))
        {
          mCurrentIndex++;
          return marrSearchResults[mCurrentIndex];
        }
        return null;
      }

      /// <summary>
      /// Steps back only while the index is above zero; at the first match it returns null, which
      /// lets SearchPrevious move to an earlier tab.
      /// </summary>
      public Range MGetPrevious()
      {
        if (mCurrentIndex > 0)
        {
          mCurrentIndex--;
          return marrSearchResults[mCurrentIndex];
        }
        return null;
      }

      /// <summary>
      /// Keeps stored match ranges in line with the text after CheckMaxLength removes intByLines
      /// lines from the top. Matches in the removed lines are dropped, and later ones move up by
      /// intByLines.
      /// </summary>
      public void MShiftUpRanges(int intByLines)
      {
        List<Range> listRans = new List<Range>();
        foreach (Range ran in mlistSearchResults)
        {
          if (ran.Start.iLine > intByLines - 1)
          {
            listRans.Add(new Range(ran.tb, ran.Start.iChar, ran.Start.iLine - intByLines, ran.End.iChar, ran.End.iLine - intByLines));
          }
          else
          {
            // Each dropped match lies before the current one only if the current one was later in
            // the list; the decrement keeps the cursor on the same logical match.
            mCurrentIndex--;
          }
        }
        mlistSearchResults = listRans;
        marrSearchResults = mlistSearchResults.ToArray();
      }
    }

    /// <summary>
    /// Delegates that let SetControlEnabled, SetControlText and SetControlTooltip re-invoke
    /// themselves on the UI thread.
    /// </summary>
    private delegate void SetEnabledCallBack(System.ComponentModel.Component contr, bool fEnable);
    private delegate void SetTextCallBack(System.ComponentModel.Component contr, string str);
    private delegate void SetTooltipCallBack(System.ComponentModel.Component contr, string str);

    /// <summary>
    /// Raw Win32 SendMessage, used once on the tab control's window handle in
    /// TabControl_HandleCreated.
    /// </summary>
    [DllImport("user32.dll", EntryPoint = "SendMessage")]
    private static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wp, IntPtr lp);

    /// <summary>
    /// Frees icon handles created with Bitmap.GetHicon. Icon.FromHandle does not take ownership of
    /// the handle, so an icon replaced on the tray must have its handle destroyed here.
    /// </summary>
    [DllImport("user32.dll", EntryPoint = "DestroyIcon", CharSet = CharSet.Auto)]
    private static extern bool DestroyIcon(IntPtr handle);

    /// <summary>
    /// Indexes into imageList for the tray icon in the connected and disconnected states.
    /// </summary>
    private const int ILIST_ICON16x16 = 0;
    private const int ILIST_ICON16x16OFF = 1;
    private const string DEBUG_TAG = "*** Debug *** ";
    /// <summary>
    /// Sizes of the per-task page arrays. A message's PTaskIndex is used directly as an index, so
    /// it must stay below these counts.
    /// </summary>
    private const int MAX_InboundTabPages = 12;
    private const int MAX_OutSendTabPages = 12;
    private const string SHORTCUTNAME = "BELBEDOR MailGate Remote Control";
    private const int AUTOSCROLL_CDOWN = 300;
    /// <summary>
    /// Number of timTick ticks (seconds) an auto-started session may wait for a connection before
    /// the failure box is shown.
    /// </summary>
    private const int TIMEOUT_AutoConnect = 30;
    /// <summary>
    /// -1 marks the connect countdown as idle; timTick acts only on positive values or exactly
    /// zero.
    /// </summary>
    private const int WINSOCK_NoCountdown = -1;
    /// <summary>
    /// Ticks allowed between sockClient.Connect and a connection or close event before timTick
    /// abandons the attempt.
    /// </summary>
    private const int WINSOCK_Timeout = 10;

    /// <summary>
    /// The current socket client. ConnectToService replaces it and DisconnectFromService closes it
    /// and sets it to null, so the event handlers and the send buttons rely on it being non-null
    /// while connected.
    /// </summary>
    private oclServiceSocketClient sockClient;
    private oclRemCtlParms mRemCtrlParms;
    /// <summary>
    /// Service state taken from the last STATUSBAR message; SetConnectedState and
    /// StatusbarToolTipText choose button states and tooltips from it.
    /// </summary>
    private oclServiceMessage.ConnState menumConnState;
    /// <summary>
    /// Tab pages per inbound task index; index 0 is always shown, and the others are added on
    /// demand by CheckInboundTabpageInCollection.
    /// </summary>
    private TabPage[] mInbound;
    private TabPage[] mOutSend;
    private bool mfConnectedStateOld;
    /// <summary>
    /// Set when Exit is chosen from the tray menu or the system menu, so FormClosing really closes
    /// instead of minimizing.
    /// </summary>
    private bool mfExitClickedOnContextMenu;
    /// <summary>
    /// When true, the next timTick closes the form, and FormClosing skips saving parameters.
    /// </summary>
    private bool mfCanExitNow;
    /// <summary>
    /// True while a session start requested by the parameters is still pending; it is cleared once
    /// the connection event starts it or once the timeout expires.
    /// </summary>
    private bool mfAutoConnect;
    private bool mfConnectedToPmg;
    /// <summary>
    /// Set by typing in the address box; it blocks the 20-second automatic reconnect until the user
    /// connects explicitly.
    /// </summary>
    private bool mfServiceAddrHasBeenChanged;
    private int mintAutoScrollCDown;
    /// <summary>
    /// Set just before the language-change close, so FormClosing does not turn that close into a
    /// minimize.
    /// </summary>
    private bool mfChangeLanguage;
    /// <summary>
    /// Results of the current search, or null after a clear. CheckMaxLength shifts them when lines
    /// are trimmed.
    /// </summary>
    private CSearchResults mSearchResutlts;
    /// <summary>
    /// The tab where the current search began; NextTaskTab and PrevInboundTab stop when they come
    /// back around to it.
    /// </summary>
    private TabPage mtabpageSearchStart;
    private bool mfAddedExitToSysMenu;

    private CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;
    /// <summary>
    /// Hand-off from the socket thread to timOutTab_Tick for out-queue lines, which are drained in
    /// batches rather than logged one by one.
    /// </summary>
    private oclQueue<CDisplayMessage> mOutQMessages = new oclQueue<CDisplayMessage>();
    /// <summary>
    /// One text style per service message style; GetStyleForMessage maps the enum to these, with
    /// infoStyle as the fallback.
    /// </summary>
    private TextStyle infoStyle = new TextStyle(Brushes.Black, null, FontStyle.Regular);
    private TextStyle outqueueStyle = new TextStyle(Brushes.Black, null, FontStyle.Regular);
    private TextStyle outsendStyle = new TextStyle(Brushes.Black, null, FontStyle.Regular);
    private TextStyle outqmaintStyle = new TextStyle(Brushes.DarkViolet, null, FontStyle.Regular);
    private TextStyle warningStyle = new TextStyle(Brushes.SaddleBrown, null, FontStyle.Regular);
    private TextStyle errorStyle = new TextStyle(Brushes.Red, null, FontStyle.Regular);
    private TextStyle debugStyle = new TextStyle(Brushes.DarkSlateGray, null, FontStyle.Regular);
    /// <summary>
    /// Seconds since the last received message; the receive handler resets it to 1 and timTick
    /// increments it. Values above 180 mean the link is treated as lost.
    /// </summary>
    private int mintCountDown = 1;
    /// <summary>
    /// Connect-attempt countdown, idle at -1; see WINSOCK_Timeout.
    /// </summary>
    private int mintWinsockCountdown = -1;
    /// <summary>
    /// Command id of the Exit item appended to the window's system menu; WndProc checks clicks
    /// against it.
    /// </summary>
    private int SYSMENU_EXIT_ID = 1;

    /// <summary>
    /// Constructor.
    /// </summary>
    /// <param name="oRemCtlParms"></param>
    public frmRemCtrl(oclRemCtlParms oRemCtlParms)
    {
      try
      {
        InitializeComponent();

        mRemCtrlParms = oRemCtlParms;
        // Takes the auto-start request and clears it in the parameter object, so the object no
        // longer asks for a session once this form owns the request.
        mfAutoConnect = oRemCtlParms.PStartSession;
        oRemCtlParms.PStartSession = false;

        // The handler needs the control's native handle, so it runs when the handle is created
        // rather than here.
        tabLog.HandleCreated += new EventHandler(TabControl_HandleCreated);

        // Toolbar button images come from imageList by position; indexes 0 and 1 are kept for the
        // tray icons.
        toolBar.ImageList = imageList;
        toolcmdConnect.ImageIndex = 2;
        toolcmdDisconnect.ImageIndex = 3;
        toolcmdHelp.ImageIndex = 4;
        toolcmdSearch.ImageIndex = 5;
        toolcmdSearchPrev.ImageIndex = 6;
        toolcmdSearchNext.ImageIndex = 7;

        mInbound = new TabPage[MAX_InboundTabPages];
        mInbound[0] = tabpageInbound1;
        mInbound[1] = tabpageInbound2;
        mInbound[2] = tabpageInbound3;
        mInbound[3] = tabpageInbound4;
        mInbound[4] = tabpageInbound5;
        mInbound[5] = tabpageInbound6;
        mInbound[6] = tabpageInbound7;
        mInbound[7] = tabpageInbound8;
        mInbound[8] = tabpageInbound9;
        mInbound[9] = tabpageInbound10;
        mInbound[10] = tabpageInbound11;
        mInbound[11] = tabpageInbound12;
        // Starts at 1: only the first inbound page stays visible, and pages 2 to 12 are
        // re-inserted by CheckInboundTabpageInCollection when their task first logs.
        for (int i = 1; i < MAX_InboundTabPages; i++)
        {
          tabLog.TabPages.Remove(mInbound[i]);
        }
        // Every page, shown or hidden, gets the text box context menu, so pages added later
        // already have it.
        foreach (TabPage tabpage in mInbound)
        {
          tabpage.ContextMenuStrip = mnuFctb;
        }
        mOutSend = new TabPage[MAX_OutSendTabPages];
        mOutSend[0] = tabpageOutSend1;
        mOutSend[1] = tabpageOutSend2;
        mOutSend[2] = tabpageOutSend3;
        mOutSend[3] = tabpageOutSend4;
        mOutSend[4] = tabpageOutSend5;
        mOutSend[5] = tabpageOutSend6;
        mOutSend[6] = tabpageOutSend7;
        mOutSend[7] = tabpageOutSend8;
        mOutSend[8] = tabpageOutSend9;
        mOutSend[9] = tabpageOutSend10;
        mOutSend[10] = tabpageOutSend11;
        mOutSend[11] = tabpageOutSend12;

        for (int i = 1; i < MAX_OutSendTabPages; i++)
        {
          tabLog.TabPages.Remove(mOutSend[i]);
        }
        foreach (TabPage tabpage in mOutSend)
        {
          tabpage.ContextMenuStrip = mnuFctb;
        }

        // The Find shortcut is derived from the search label's text through
        // oclUtilC.AltAccelerator and combined with Alt, so it follows the localized label.
        string strLabel = toollabelSearch.Text;
        findToolStripMenuItem.ShortcutKeys = oclUtilC.AltAccelerator(ref strLabel) | Keys.Alt;
      }
      catch (Exception ex)
      {
        // Construction errors are reported but not rethrown, so the form can still open partly
        // initialized.
        MessageBox.Show(String.Format("Unexpected error occurred in form constructor: {0}", ex.Message),
                        SHORTCUTNAME, MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
    }

    /// <summary>
    /// Sends a fixed tab-control message to the tab control as soon as its window handle exists;
    /// the cast keeps it from running for any other sender.
    /// </summary>
    private void TabControl_HandleCreated(object sender, EventArgs e)
    {
      TabControl tabControl = sender as TabControl;

      if (tabControl != null)
        SendMessage(tabControl.Handle, 0x1300 + 49, IntPtr.Zero, (IntPtr)4);
    }

    /// <summary>
    /// Copies stored preferences into the controls. It is called from frmRemCtrl_Shown, so the
    /// form's handle exists when the system menu is changed.
    /// </summary>
    private void InitParms()
    {
      txtPmgServiceIpAddr.Text = mRemCtrlParms.PHost;
      // Setting the address text above raised TextChanged; the flag is reset so that loading a
      // value does not count as a user edit.
      mfServiceAddrHasBeenChanged = false;
      chkNotifyIcon.Checked = mRemCtrlParms.PInTaskbar;
      notifyIcon.Visible = mRemCtrlParms.PInTaskbar;
      // The tray icon is built from the connected-state image; SetConnectedState later swaps it
      // and destroys the old handle.
      if (mRemCtrlParms.PInTaskbar)
        notifyIcon.Icon = Icon.FromHandle(((Bitmap)imageList.Images[ILIST_ICON16x16]).GetHicon());

      chkMinimizeInsteadOfExit.Checked = mRemCtrlParms.PCloseMinimizes;
      // The Exit item in the system menu is only needed when closing minimizes, because it is then
      // the way to really exit.
      if (mRemCtrlParms.PCloseMinimizes)
        AddExitToSysMenu();
      DisplayAboutTab();
      AutoStartConfiguration();

      oclTemplateSwitchLanguage.AddItemsToCombobox(cmbDisplayLanguage);
      // The "(Automatic)" entry goes at position 0, ahead of the language items.
      cmbDisplayLanguage.Items.Insert(0, new oclTemplateSwitchLanguage(oclConfig.oeLangID.Default, "(Automatic)"));
    }

    /// <summary>
    /// Shows whether the startup shortcut exists. The check box is disabled while it is set, so the
    /// CheckedChanged handler does not create or delete the shortcut.
    /// </summary>
    private void AutoStartConfiguration()
    {
      chkStartWithSession.Enabled = false;
      chkStartWithSession.Checked = File.Exists(ShortCutName());
      chkStartWithSession.Enabled = true;
    }

    private string ShortCutName()
    {
      return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), SHORTCUTNAME + ".lnk");
    }

    /// <summary>
    /// Reacts only to user changes (see AutoStartConfiguration). Checking creates the shortcut in
    /// the user's Startup folder; unchecking deletes it, and a failed delete is ignored.
    /// </summary>
    private void chkStartWithSession_CheckedChanged(object sender, EventArgs e)
    {
      if (chkStartWithSession.Enabled)
      {
        if (chkStartWithSession.Checked)
        {
          CShellLink.MakeShortCut(Environment.GetFolderPath(Environment.SpecialFolder.Startup), oclUtilC.ExeFullPath(), String.Empty, SHORTCUTNAME);
        }
        else
        {
          try
          {
            File.Delete(ShortCutName());
          }
          catch (Exception) { }
        }
      }
    }

    /// <summary>
    /// The version label's designer text is used as a format string: it is kept in Tag and then
    /// filled with the application version number.
    /// </summary>
    private void DisplayAboutTab()
    {
      lbVersion.Tag = lbVersion.Text;
      linkHttpBelbedor.Text = PmgResources.Properties.Resources.GEN_UrlPmg;
      linkHttpBelbedor.Links.Clear();
      // The whole label text is one link whose link data is the text itself, so clicking opens the
      // displayed address.
      linkHttpBelbedor.Links.Add(0, linkHttpBelbedor.Text.Length, linkHttpBelbedor.Text);
      txtEmailSupport.Text = PmgResources.Properties.Resources.ABOUT_EmailSupport;
      lbVersion.Text = String.Format((String)lbVersion.Tag, oclUtilC.ConstructAppVersionNumber());
      oclUtilC.LinkLabelAddLink(linklableFctb, "Fast Colored Text Box", "http://www.codeproject.com/Articles/161871/Fast-Colored-TextBox-for-syntax-highlighting",
                                "GNU Lesser General Public License (LGPLv3)", "http://www.opensource.org/licenses/lgpl-3.0.html");
    }

    #region win socket stuff

    /// <summary>
    /// Starts a fresh connection attempt. It returns true when Connect did not throw, not when the
    /// link is up; success is reported later by sockClient_ConnectionEvent, and silence is caught
    /// by the winsock countdown in timTick.
    /// </summary>
    private bool ConnectToService(bool fInteractive)
    {
      using ( new CHourGlass(true))
      {
        try
        {
          // Any earlier client is closed first, so only one socket client and one set of event
          // subscriptions exist at a time.
          DisconnectFromService();
          txtPmgServiceIpAddr.Text = txtPmgServiceIpAddr.Text.Trim();
          // The host is resolved to an IP address; the two resource strings are the error texts
          // for a failed lookup and for a missing IPv4 address.
          IPAddress ipaddr = oclRemCtlParms.GetIpAddressForHost(txtPmgServiceIpAddr.Text,
                                                  PmgResources.Properties.Resources.CONNECT_DnsResolutionError,
                                                  PmgResources.Properties.Resources.CONNECT_DnsNoIpv4);

          sockClient = new oclServiceSocketClient();
          sockClient.ReceiveMessageEvent += sockClient_ReceiveMessageEvent;
          sockClient.ConnectionEvent += sockClient_ConnectionEvent;
          sockClient.CloseConnectionEvent += sockClient_CloseConnectionEvent;

          // Armed before Connect, so that if neither a connection event nor a close event ever
          // arrives, timTick gives up after WINSOCK_Timeout ticks.
          mintWinsockCountdown = WINSOCK_Timeout;    // timeout e.g. for notrun of service
          sockClient.Connect(new IPEndPoint(ipaddr, mRemCtrlParms.PPort));
          return true;
        }
        catch (Exception ex)
        {
          // On any failure the UI shows disconnected. A message box appears only for
          // user-initiated attempts, so background retries stay silent.
          SetConnectedState(false, PmgResources.Properties.Resources.STATUS_NoLinkToService);
          if (fInteractive)
          {
            MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.CONNECT_CouldNotBeEstablished, ex.Message),
                            this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
          }
          SetControlEnabled(cmdConnect, true);
          return false;
        }
      }
    }

    /// <summary>
    /// Public so code outside the form can drop the link. Close and dispose errors are written to
    /// the session log instead of being thrown.
    /// </summary>
    public void DisconnectFromService()
    {
      if (sockClient != null)
      {
        try
        {
          sockClient.Close();
          sockClient.Dispose();
          sockClient = null;
        }
        catch (Exception ex)
        {
          try
          {
            Log(fctbSession, MakeLogLine(String.Format("Error closing socket connection: {0}", ex.Message)),
                false, errorStyle);
          }
          catch (Exception) { }
        }
      }
    }

    /// <summary>
    /// Raised by the socket client once connected. It clears the connect timeout, marks the link
    /// up, and completes a pending auto-start.
    /// </summary>
    void sockClient_ConnectionEvent(oclAbstractTcpSocketClientHandler handler)
    {
      try
      {
        mintWinsockCountdown = -1;
        SetControlEnabled(cmdConnect, true);
        SetConnectedState(true, String.Empty);
        if (mfAutoConnect)
        {
          mfAutoConnect = false;
          // Passing sockClient as sender is how toolcmdConnect_Click knows to skip the
          // confirmation dialog.
          toolcmdConnect_Click(sockClient, null);
          // With auto-exit requested, the next timTick closes the form after the session start has
          // been sent.
          if (mRemCtrlParms.PExitAuto)
          {
            mfCanExitNow = true;
          }
        }
      }
      catch (Exception ex)
      {
        if (mRemCtrlParms.PDebug)
        {
          Log(fctbSession, MakeLogLine(String.Format("Error ConnectionEvent: {0}", ex.Message)),
              false, errorStyle);
        }
      }
    }

    /// <summary>
    /// Starts timOutTab from any thread, moving the call onto the UI thread when needed.
    /// </summary>
    private void StartOutTimer()
    {
      if (InvokeRequired)
      {
        this.Invoke(new MethodInvoker(
                    () =>
                    {
                      timOutTab.Start();
                    }));
      }
      else
      {
        timOutTab.Start();    // if not already
      }
    }

    /// <summary>
    /// Runs on the socket thread for every message. Any message counts as a sign of life, and the
    /// message type decides which text box, queue or status field receives its text.
    /// </summary>
    void sockClient_ReceiveMessageEvent(oclAbstractTcpSocketClientHandler handler, oclAbstractMessage message)
    {
      try
      {
        // Restarting at 1 keeps timTick from reaching the 180-tick silence limit.
        mintCountDown = 1;   // Restart
        // Lights the hit indicator; the next timTick turns it off again, so it blinks while
        // messages flow.
        StatusbarHit(true);
        oclServiceMessage msg = (oclServiceMessage)message;
        // The message's typed properties must be filled before PMsgType and the other properties
        // are read.
        msg.MSetMsgProperties();  // Enum type casting
        switch (msg.PMsgType)
        {
          case oclServiceMessage.MsgType.LOGINFO:     
            bool fAppendPrevious;
            String strMsg = msg.PMsgText(out fAppendPrevious);
            Style style = GetStyleForMessage(msg.PMsgStyle);
            Log(fctbSession, strMsg, fAppendPrevious, style);
            break;
          // The task's page and all lower-numbered pages are made visible before logging, so
          // FctbOnTab finds the page's text box.
          case oclServiceMessage.MsgType.LOGINBOUND:
            CheckInboundTabpageInCollection(msg.PTaskIndex);
            strMsg = msg.PMsgText(out fAppendPrevious);
            style = GetStyleForMessage(msg.PMsgStyle);
            Log(FctbOnTab(mInbound[msg.PTaskIndex]), strMsg, fAppendPrevious, style);
            break;
          // Out-queue lines are only queued here; timOutTab_Tick writes them in batches on the UI
          // thread.
          case oclServiceMessage.MsgType.LOGOUT_QUEUE:
            strMsg = msg.PMsgText(out fAppendPrevious);
            style = GetStyleForMessage(msg.PMsgStyle);
            mOutQMessages.Enqueue(new CDisplayMessage(strMsg, fAppendPrevious, style));
            break;
          case oclServiceMessage.MsgType.LOGOUT_SEND:
            CheckOutSendTabpageInCollection(msg.PTaskIndex);
            strMsg = msg.PMsgText(out fAppendPrevious);
            style = GetStyleForMessage(msg.PMsgStyle);
            Log(FctbOnTab(mOutSend[msg.PTaskIndex]), strMsg, fAppendPrevious, style);
            break;
          case oclServiceMessage.MsgType.STATUS:
            strMsg = msg.PMsgText(out fAppendPrevious);
            SetControlText(statusstripMsg, strMsg);
            break;
          case oclServiceMessage.MsgType.STATUSBAR:     // job countdown
            // This overload also stores the service state in menumConnState, which
            // SetConnectedState and StatusbarToolTipText then read.
            strMsg = msg.PMsgText(out menumConnState);
            SetConnectedState(true, strMsg);
            SetControlText(statusstripCountDown, strMsg);
            StatusbarToolTipText(strMsg);
            if (notifyIcon.Visible)
            {
              TaskIcon_Tooltip(strMsg);
            }
            break;
          case oclServiceMessage.MsgType.OUTQUEUE_MAINT_LOG:
            break;
          default:
            break;
        }

      }
      catch (Exception ex)
      {
        if (mRemCtrlParms.PDebug)
        {
          Log(fctbSession, MakeLogLine(String.Format("*** Debug *** Error ReceiveMessageEvent: {0}", ex.Message)),
              false, errorStyle);
        }
      }
    }

    /// <summary>
    /// Connection closed by either side: the connect countdown stops, Connect is enabled again, and
    /// the disconnected state is shown. The reconnect logic in timTick then takes over.
    /// </summary>
    void sockClient_CloseConnectionEvent(oclAbstractTcpSocketClientHandler handler)
    {
      try
      {
        mintWinsockCountdown = -1;
        SetControlEnabled(cmdConnect, true);
        SetConnectedState(false, PmgResources.Properties.Resources.STATUS_NoLinkToService);
      }
      catch (Exception ex)
      {
        if (mRemCtrlParms.PDebug)
        {
          Log(fctbSession, MakeLogLine(String.Format("Error CloseConnectionEvent: {0}", ex.Message)),
              false, errorStyle);
        }
      }
    }


    #endregion

    #region Log

    /// <summary>
    /// Makes the page for intInboundIndex visible, together with every lower index that is still
    /// hidden. Each page is inserted just before the out-queue page, so ascending insertion keeps
    /// the pages in order. Example: index 3 arrives with only page 0 shown, so pages 1, 2 and 3 are
    /// inserted in that order.
    /// </summary>
    private void CheckInboundTabpageInCollection(int intInboundIndex)
    {
      if (!tabLog.TabPages.Contains(mInbound[intInboundIndex]))
      {
        // Starts at 1 because page 0 is never removed.
        for (int i = 1; i < (intInboundIndex + 1); i++)
        {
          if (!tabLog.TabPages.Contains(mInbound[i]))
          {
            // The socket thread cannot change the tab collection directly; Invoke runs the insert
            // on the UI thread and waits for it.
            if (tabLog.InvokeRequired)
            {
              tabLog.Invoke(new MethodInvoker(
                            () =>
                            {
                              tabLog.TabPages.Insert(tabLog.TabPages.IndexOf(tabpageOutQ), mInbound[i]);
                            }));
            }
            else
            {
              tabLog.TabPages.Insert(tabLog.TabPages.IndexOf(tabpageOutQ), mInbound[i]);
            }
          }
        }
      }
    }

    /// <summary>
    /// Same as the inbound version, but for the send pages, which are inserted before the
    /// Preferences page.
    /// </summary>
    private void CheckOutSendTabpageInCollection(int intOutSendIndex)
    {
      if (!tabLog.TabPages.Contains(mOutSend[intOutSendIndex]))
      {
        for (int i = 1; i < (intOutSendIndex + 1); i++)
        {
          if (!tabLog.TabPages.Contains(mOutSend[i]))
          {
            if (tabLog.InvokeRequired)
            {
              tabLog.Invoke(new MethodInvoker(
                            () =>
                            {
                              tabLog.TabPages.Insert(tabLog.TabPages.IndexOf(tabpagePreferences), mOutSend[i]);
                            }));
            }
            else
            {
              tabLog.TabPages.Insert(tabLog.TabPages.IndexOf(tabpagePreferences), mOutSend[i]);
            }
          }
        }
      }
    }

    /// <summary>
    /// Message styles without a matching case fall back to infoStyle.
    /// </summary>
    private TextStyle GetStyleForMessage(oclServiceMessage.MessageStyle messStyle)
    {
      switch (messStyle)
      {
        case oclServiceMessage.MessageStyle.INFO: return infoStyle;
        case oclServiceMessage.MessageStyle.WARNING: return warningStyle;
        case oclServiceMessage.MessageStyle.ERROR: return errorStyle;
        case oclServiceMessage.MessageStyle.DEBUG: return debugStyle;
        case oclServiceMessage.MessageStyle.OUTQUEUE: return outqueueStyle;
        case oclServiceMessage.MessageStyle.OUTSEND: return outsendStyle;
        case oclServiceMessage.MessageStyle.OUTQMAINT: return outqmaintStyle;
        default: return infoStyle;
      }
    }
    /// <summary>
    /// Shift-up lines in textbox if exceeding MaxLines.
    /// </summary>
    /// <param name="userSelection"></param>
    /// <returns>updated selection</returns>
    private Range CheckMaxLength(FastColoredTextBox fctb, Range userSelection)
    {
      if (fctb.LinesCount > mRemCtrlParms.PMaxLines)
      {
        List<int> iLinesToRemove = new List<int>();
        // Integer division: with PMaxLines below 4 the list is empty and nothing is removed.
        for (int i = 0; i < mRemCtrlParms.PMaxLines / 4; i++)
        {
          iLinesToRemove.Add(i);
        }
        fctb.RemoveLines(iLinesToRemove);
        // A selection below the removed block moves up by the removed count. A selection that
        // started inside the block is replaced by an empty selection at the start of the last
        // line.
        if ((userSelection.Start.iLine - iLinesToRemove.Count) >= 0)
        {
          userSelection = new Range(fctb,
                                    new Place(userSelection.Start.iChar, userSelection.Start.iLine - iLinesToRemove.Count),
                                    new Place(userSelection.End.iChar, userSelection.End.iLine - iLinesToRemove.Count));
        }
        else
        {
          userSelection = new Range(fctb, new Place(0, fctb.LinesCount - 1), new Place(0, fctb.LinesCount - 1));
        }
        // Stored search ranges must be shifted by the same count, or later navigation would select
        // the wrong text.
        if (mSearchResutlts != null)
          mSearchResutlts.MShiftUpRanges(iLinesToRemove.Count);
      }
      return userSelection;
    }
    /// <summary>
    /// Log one textline, possibly appended to the previous one
    /// </summary>
    /// <param name="fctb"></param>
    /// <param name="text"></param>
    /// <param name="fAppendToPrevious"></param>
    /// <param name="style"></param>
    private void Log1Line(FastColoredTextBox fctb, string text, bool fAppendToPrevious, Style style)
    {
      // Appends to the last text line, or starts a new line.
      if (fAppendToPrevious)
      {
        // AppendText always ends lines with CRLF, so the last line is empty and the previous line
        // (LinesCount - 2) is the last one with text. With fewer than two lines, an append request
        // writes nothing.
        if ((fctb.LinesCount - 2) >= 0)   // there is a previous line
        {
          fctb.Selection.Start = new Place(fctb[fctb.LinesCount - 2].Count, fctb.LinesCount - 2);
          fctb.Selection.End = fctb.Selection.Start;
          fctb.InsertText(text, style);
        }
      }
      else
      {
        // The trailing line break leaves an empty last line, which the append branch above relies
        // on.
        fctb.AppendText(text + "\r\n", style);      // Append a new line
      }
    }
    /// <summary>
    /// Log messages
    /// </summary>
    /// <param name="fctb"></param>
    /// <param name="msgsToDisplay"></param>
    private void Log(FastColoredTextBox fctb, List<CDisplayMessage> msgsToDisplay)
    {
      // Messages arrive on the socket thread; the text box and its selection are only touched on
      // the UI thread.
      if (fctb.InvokeRequired)
      {
        fctb.Invoke(new MethodInvoker(() => Log(fctb, msgsToDisplay)));
        return;
      }
      try
      {
        // Updates are batched so the whole set of lines is drawn once.
        fctb.BeginUpdate();
        fctb.Selection.BeginUpdate();
        // Remember userSelection
        Range userSelection = fctb.Selection.Clone();
        bool fUserScroll = (!(userSelection.IsEmpty && (userSelection.Start.iLine >= (fctb.LinesCount - 2))));
        // Shift-up lines in textbox if exceeding MaxLines
        userSelection = CheckMaxLength(fctb, userSelection);
        //Append text
        foreach (CDisplayMessage msg in msgsToDisplay)
        {
          // Each message is written in order, so an append-to-previous entry joins the line
          // written just before it.
          Log1Line(fctb, msg.PText, msg.PAppendToPrevious, msg.PStyle);
        }
        // Ensure selection didnt move, but only if user has moved the scroll
        if (fUserScroll)
        {
          fctb.Selection.Start = userSelection.Start;
          fctb.Selection.End = userSelection.End;
        }
        else    // Scroll down bottomleft
        {
          // Following mode: jump to the end so the newest line is visible.
          fctb.GoEnd();
        }
        return;
      }
      catch (Exception)
      {
        return;      // don't handle error. If you do, you'll have endless loop
      }
      finally
      {
        fctb.Selection.EndUpdate();
        fctb.EndUpdate();
      }
    }
    /// <summary>
    /// Log one message
    /// </summary>
    /// <param name="fctb"></param>
    /// <param name="text"></param>
    /// <param name="fAppendToPrevious"></param>
    /// <param name="style"></param>
    private void Log(FastColoredTextBox fctb, String text, bool fAppendToPrevious, Style style)
    {
      // Messages arrive on the socket thread; the text box and its selection are only touched on
      // the UI thread.
      if (fctb.InvokeRequired)
      {
        fctb.Invoke(new MethodInvoker(() => Log(fctb, text, fAppendToPrevious, style)));
        return;
      }
      try
      {
        // Single-message version of the batch Log above; here the follow decision is made after
        // trimming and appending, so it compares with the new line count.
        fctb.BeginUpdate();
        fctb.Selection.BeginUpdate();
        // Remember userSelection
        Range userSelection = fctb.Selection.Clone();
        // Shift-up lines in textbox if exceeding MaxLines
        userSelection = CheckMaxLength(fctb, userSelection);
        // Trimming runs first, so the new line always fits within PMaxLines plus the lines added.
        Log1Line(fctb, text, fAppendToPrevious, style);
        // Ensure selection didnt move, but only if user has moved the scroll
        bool fUserScroll = (!(userSelection.IsEmpty && (userSelection.Start.iLine >= (fctb.LinesCount - 2))));
        if (fUserScroll)
        {
          fctb.Selection.Start = userSelection.Start;
          fctb.Selection.End = userSelection.End;
        }
        else    // Scroll down bottomleft
        {
          fctb.GoEnd();
        }
        return;
      }
      catch (Exception)
      {
        return;      // don't handle error. If you do, you'll have endless loop
      }
      finally
      {
        // EndUpdate calls are guarded separately, so a failure while closing the batch cannot
        // escape from logging.
        try
        {
          fctb.Selection.EndUpdate();
          fctb.EndUpdate();
        }
        catch (Exception)
        {
        }
      }
    }
    /// <summary>
    /// Sets the visible text on controls, status labels or the tray icon from any thread. Invoke
    /// blocks the caller until the UI thread has applied it; other component types are ignored.
    /// </summary>
    private void SetControlText(System.ComponentModel.Component contr, string str)
    {
      if (this.InvokeRequired)
        this.Invoke(new SetTextCallBack(SetControlText), new object[2] { contr, str });
      else
      {
        if (contr is Control)
          ((Control)contr).Text = str;
        else if (contr is ToolStripStatusLabel)
          ((ToolStripStatusLabel)contr).Text = str;
        else if (contr is NotifyIcon)
          ((NotifyIcon)contr).Text = str;
      }
    }


    /// <summary>
    /// Only status labels carry a tooltip here; other components are ignored.
    /// </summary>
    private void SetControlTooltip(System.ComponentModel.Component contr, string str)
    {
      if (this.InvokeRequired)
        this.Invoke(new SetTooltipCallBack(SetControlTooltip), new object[2] { contr, str });
      else
      {
        if (contr is ToolStripStatusLabel)
          ((ToolStripStatusLabel)contr).ToolTipText = str;
      }
    }

    /// <summary>
    /// Uses BeginInvoke, unlike the text setters, so a socket-thread caller does not wait for the
    /// UI thread; the change is applied later.
    /// </summary>
    private void SetControlEnabled(System.ComponentModel.Component contr, bool fEnable)
    {
      if (this.InvokeRequired)
      {
        this.BeginInvoke(new SetEnabledCallBack(SetControlEnabled), new object[2] { contr, fEnable });
        return;
      }
      if (contr is Control)
        ((Control)contr).Enabled = fEnable;
      else if (contr is Timer)
        ((Timer)contr).Enabled = fEnable;
      else if (contr is ToolStripButton)
        ((ToolStripButton)contr).Enabled = fEnable;
    }

    /// <summary>
    /// Avoid ctrl crash textbox from main thread
    /// </summary>
    /// <param name="txtBox"></param>
    private void FctbGoEnd(FastColoredTextBox ftcb)
    {
      // Scrolls a text box to its end from any thread.
      if (ftcb.InvokeRequired)
      {
        ftcb.Invoke(new MethodInvoker(
                   ftcb.GoEnd));
      }
      else
      {
        ftcb.GoEnd();
      }
    }

    /// <summary>
    /// Applies to the selected tab; Preferences and About have no text box and are skipped.
    /// </summary>
    private void FctbGoEnd()
    {
      FastColoredTextBox fctb = FctbOnCurrentTab();
      if (fctb != null)
        FctbGoEnd(fctb);
    }

    /// <summary>
    /// Collapses the selection to the start of the last line; an empty box is left alone.
    /// </summary>
    private void FctbCancelSelection(FastColoredTextBox ftcb)
    {
      if (ftcb.Selection == null)
        return;
      if (ftcb.LinesCount == 0)
        return;

      // The range is built on the calling thread and only assigned on the UI thread.
      Range sel0 = new Range(ftcb, 0, ftcb.LinesCount - 1, 0, ftcb.LinesCount - 1);
      if (ftcb.InvokeRequired)
      {
        ftcb.Invoke(new MethodInvoker(
                  () =>
                  {
                    ftcb.Selection = sel0;
                  }));
      }
      else
      {
        ftcb.Selection = sel0;
      }
    }

    private void FctbCancelSelection()
    {
      FastColoredTextBox fctb = FctbOnCurrentTab();
      if (fctb != null)
        FctbCancelSelection(fctb);
    }

    /// <summary>
    /// Maps a page to the text box it holds; null means a page without a log (Preferences or
    /// About).
    /// </summary>
    private FastColoredTextBox FctbOnTab(TabPage tab)
    {
      if (tab == tabpageSession) return fctbSession;
      if (tab == tabpageInbound1) return fctbIn1;
      if (tab == tabpageInbound2) return fctbIn2;
      if (tab == tabpageInbound3) return fctbIn3;
      if (tab == tabpageInbound4) return fctbIn4;
      if (tab == tabpageInbound5) return fctbIn5;
      if (tab == tabpageInbound6) return fctbIn6;
      if (tab == tabpageInbound7) return fctbIn7;
      if (tab == tabpageInbound8) return fctbIn8;
      if (tab == tabpageInbound9) return fctbIn9;
      if (tab == tabpageInbound10) return fctbIn10;
      if (tab == tabpageInbound11) return fctbIn11;
      if (tab == tabpageInbound12) return fctbIn12;
      if (tab == tabpageOutQ) return fctbOut;
      if (tab == tabpageOutSend1) return fctbOutS1;
      if (tab == tabpageOutSend2) return fctbOutS2;
      if (tab == tabpageOutSend3) return fctbOutS3;
      if (tab == tabpageOutSend4) return fctbOutS4;
      if (tab == tabpageOutSend5) return fctbOutS5;
      if (tab == tabpageOutSend6) return fctbOutS6;
      if (tab == tabpageOutSend7) return fctbOutS7;
      if (tab == tabpageOutSend8) return fctbOutS8;
      if (tab == tabpageOutSend9) return fctbOutS9;
      if (tab == tabpageOutSend10) return fctbOutS10;
      if (tab == tabpageOutSend11) return fctbOutS11;
      if (tab == tabpageOutSend12) return fctbOutS12;
      return null;    // Preferences, about
    }

    /// <summary>
    /// Used by menus, search and tab switching to act on the visible log.
    /// </summary>
    private FastColoredTextBox FctbOnCurrentTab()
    {
      return FctbOnTab(tabLog.SelectedTab);
    }
    #endregion

    #region Statusbar & misc

    /// <summary>
    /// Display associated tooltip for different screens on statustrip field (even for unknown screens by fuzzy search)
    /// </summary>
    /// <param name="strSbarText"></param>
    /// <returns></returns>
    private String Sbar_Cdown_Tooltip(String strSbarText)
    {
      // Chooses a tooltip from keywords in the status text. Checks run in priority order:
      // "Listening", then "Collect", then "/", then none of them, each refined by "Next: ".
      // Example: "Collect 3 Next: 12:00" matches Collect with Next and gives the combined
      // listening/next-session text.
      bool foundNext = strSbarText.Contains("Next: ");
      bool foundOutq = strSbarText.Contains("/");
      bool foundListen = strSbarText.Contains("Listening");
      bool foundCollect = strSbarText.Contains("Collect");
      if (foundListen)
      {
        if (foundNext)
        {
          return "Listening for outgoing msgs / next download session";
        }
        return "Listening for outgoing msgs";
      }
      else if (foundCollect)
      {
        if (foundNext)
        {
          return "Listening for outgoing msgs / next download session";
        }
        return "Collecting outgoing msgs";
      }
      else if (foundOutq)
      {
        if (foundNext)
        {
          return "Next download session / outgoing mail queue status";
        }
        return "Outgoing mail queue status";
      }
      else if (!(foundListen | foundCollect | foundOutq))
      {
        if (foundNext)
        {
          return "Next download session";
        }
        return String.Empty;
      }
      return String.Empty;
    }

    /// <summary>
    /// Display associated tooltip for different screens on statustrip field
    /// </summary>
    /// <param name="strText"></param>
    private void StatusbarToolTipText(String strText)
    {
      // The tooltip depends on the last state received (menumConnState), not on the text alone.
      SetControlText(statusstripCountDown, strText);
      switch (menumConnState)
      { 
        case oclServiceMessage.ConnState.Idle:
          SetControlTooltip(statusstripCountDown, Sbar_Cdown_Tooltip(strText));
          break;
        case oclServiceMessage.ConnState.Connect:
        case oclServiceMessage.ConnState.Kill_Connection:
          SetControlTooltip(statusstripCountDown, PmgResources.Properties.Resources.STATUS_Tooltip_Connect);
          break;
        default:
          SetControlTooltip(statusstripCountDown, String.Empty);
          break;
      }
    }
    /// <summary>
    /// Add additional line to tooltip of tasktray icon
    /// </summary>
    /// <param name="strAddText"></param>
    private void TaskIcon_Tooltip(String strAddText)
    {
      // The tray tooltip is the window title, followed by the status text on a second line when
      // there is any.
      String strTooltip;
      if (String.IsNullOrEmpty(strAddText))
        strTooltip = this.Text;
      else
        strTooltip = this.Text + Environment.NewLine + strAddText;
      SetControlText(notifyIcon, strTooltip);
    }
    /// <summary>
    /// Display online/offline state in statusstrip & taskbar
    /// </summary>
    /// <param name="fConnected"></param>
    /// <param name="strStatusText"></param>
    private void SetConnectedState(bool fConnected, String strStatusText)
    {
      // Updates the status bar, tray icon, session log and button states for the connected or
      // disconnected state. mfConnectedStateOld makes the log entries and the icon swap happen
      // only on a change of state.
      try
      {
        if (fConnected)
        {
          // Connected after being disconnected: clear the message field, switch the tray icon back
          // and log the remote address.
          if (!mfConnectedStateOld)     // true after re-established connection
          {
            SetControlText(statusstripMsg, String.Empty);
            if (mRemCtrlParms.PInTaskbar)
            {
              Icon oldIcon = IconFromImageList(imageList, ILIST_ICON16x16);
              // The old icon's native handle is destroyed before replacement, so repeated swaps do
              // not leak handles.
              if (notifyIcon.Icon != null) DestroyIcon(notifyIcon.Icon.Handle);
              notifyIcon.Icon = oldIcon;
            }
            Log(fctbSession, MakeLogLine(String.Format(PmgResources.Properties.Resources.CONNECT_Established,
                                         sockClient.PRemoteEndPoint.Address.ToString())),
                             false,   // dont append to prev
                             infoStyle);
          }
        }
        else
        {
          // Disconnected: the reason goes to the status bar and tray tooltip, and the countdown
          // text is cleared.
          SetControlText(statusstripMsg, strStatusText);
          SetControlText(statusstripCountDown, String.Empty);
          TaskIcon_Tooltip(strStatusText);
          if (mRemCtrlParms.PInTaskbar)
          {
            SetControlText(notifyIcon, strStatusText);
            Icon newIcon = IconFromImageList(imageList, ILIST_ICON16x16OFF);
            if (notifyIcon.Icon != null) DestroyIcon(notifyIcon.Icon.Handle);
            notifyIcon.Icon = newIcon;
          }
          // "Connection lost" is logged only when the state falls from connected, so repeated
          // retries do not flood the log.
          if (mfConnectedStateOld)
          {
            Log(fctbSession, MakeLogLine(PmgResources.Properties.Resources.CONNECT_Lost),
                             false,   // dont append to prev
                             warningStyle);
          }
        }
      }
      catch (Exception ex)
      {
        if (mRemCtrlParms.PDebug)
        {
          Log(fctbSession, MakeLogLine(String.Format("*** Debug *** Error SetConnectedState: {0}", ex.Message)),
              false, errorStyle);
        }
        // After an error the state flags stay unchanged, so the next call tries the same
        // transition again.
        return;
      }
      mfConnectedToPmg = fConnected;
      if (fConnected)
      {
        // While connected, the buttons follow the service state: idle allows Start, connecting
        // allows Stop, and busy states allow neither. Any state not listed leaves the buttons as
        // they are.
        switch (menumConnState)
        {
          case oclServiceMessage.ConnState.Idle:
            if (toolcmdDisconnect.Enabled)
              SetControlEnabled(toolcmdDisconnect, false);
            if (!toolcmdConnect.Enabled)
              SetControlEnabled(toolcmdConnect, true);
            break;
          case oclServiceMessage.ConnState.Connect:
          case oclServiceMessage.ConnState.Kill_Connection:
            if (!toolcmdDisconnect.Enabled)
              SetControlEnabled(toolcmdDisconnect, true);
            if (toolcmdConnect.Enabled)
              SetControlEnabled(toolcmdConnect, false);
            break;
          case oclServiceMessage.ConnState.Listen:
          case oclServiceMessage.ConnState.Download:
          case oclServiceMessage.ConnState.Send:
          case oclServiceMessage.ConnState.Send_To_Xeol:
            if (toolcmdDisconnect.Enabled)
              SetControlEnabled(toolcmdDisconnect, false);
            if (toolcmdConnect.Enabled)
              SetControlEnabled(toolcmdConnect, false);
            break;
          default:
            break;
        }
      }
      else
      {
        // With no link, neither session command can be sent.
        if (toolcmdDisconnect.Enabled)
          SetControlEnabled(toolcmdDisconnect, false);
        if (toolcmdConnect.Enabled)
          SetControlEnabled(toolcmdConnect, false);
      }
      // Stored last, so the next call can tell whether the state changed.
      mfConnectedStateOld = fConnected;
    }
    /// <summary>
    /// Creates an icon from an image-list bitmap. The bitmap is disposed afterwards, and the icon's
    /// handle is later freed by DestroyIcon in SetConnectedState.
    /// </summary>
    private Icon IconFromImageList(ImageList imList, int imglistIndex)
    {
      Bitmap bmp = null;
      try
      {
        bmp = imList.Images[imglistIndex] as Bitmap;
        if (bmp == null)
          throw new Exception(String.Format("Can't get bitmap #{0} from imagelist", imglistIndex));
        return Icon.FromHandle(bmp.GetHicon());
      }
      catch (Exception)
      {
        throw;
      }
      finally
      {
        if (bmp != null)
          bmp.Dispose();
      }


    }
    /// <summary>
    /// Prefixes local time in 24-hour form, for example "[14:05] Connection lost".
    /// </summary>
    private string MakeLogLine(string strMessage)
    {
      return String.Format("[{0:HH:mm}] {1}", DateTime.Now, strMessage);
    }
    /// <summary>
    /// Invoke to ensure no crash when modifying GUI controls
    /// </summary>
    /// <param name="sStrip"></param>
    /// <param name="bkColor"></param>
    private void SetStatusstripBackColor(ToolStripStatusLabel sStrip, Color bkColor)
    {
      // Status labels are not controls, so the thread check uses the strip that holds the label.
      if (sStrip.GetCurrentParent().InvokeRequired)
      {
        sStrip.GetCurrentParent().Invoke(new MethodInvoker(
                                         () =>
                                         {
                                           sStrip.BackColor = bkColor;
                                         }));
      }
      else
      {
        sStrip.BackColor = bkColor;
      }
    }

    /// <summary>
    /// Off means matching the message field's background color, so the indicator blends in.
    /// </summary>
    private void StatusbarHit(bool fVisible)
    {
      if (fVisible)
        SetStatusstripBackColor(statusstripHit, Color.LimeGreen);
      else
        SetStatusstripBackColor(statusstripHit, statusstripMsg.BackColor);
    }

    #endregion

    #region Events

    /// <summary>
    /// Asks the service to start a download session. Confirmation is skipped when sender is
    /// sockClient (the auto-start path). The button is disabled until a later status update
    /// re-enables it.
    /// </summary>
    private void toolcmdConnect_Click(object sender, EventArgs e)
    {
      if ((sender == sockClient) || 
          (MessageBox.Show(this, PmgResources.Properties.Resources.SESSION_Start, 
                                 this.Text, 
                                 MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes))
      {
        oclServiceMessage msg = new oclServiceMessage(oclServiceMessage.MsgType.CONNECT_START);
        SetControlEnabled(toolcmdConnect, false);
        sockClient.Send(msg);      // Send download session message
      }
    }

    /// <summary>
    /// Sends the stop request after confirmation and disables the button; SetConnectedState
    /// re-enables it from later states.
    /// </summary>
    private void toolcmdDisconnect_Click(object sender, EventArgs e)
    {
      if (MessageBox.Show(this, PmgResources.Properties.Resources.SESSION_Stop, 
                                this.Text,
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
      {
        oclServiceMessage msg = new oclServiceMessage(oclServiceMessage.MsgType.CONNECT_STOP);
        toolcmdDisconnect.Enabled = false;
        sockClient.Send(msg);      // Send stop download session
      }
    }

    /// <summary>
    /// Restores the saved bounds only when location and size are non-zero and the rectangle is on a
    /// current screen; otherwise designer defaults stay. Errors are ignored.
    /// </summary>
    private void frmRemCtrl_Load(object sender, EventArgs e)
    {
      try
      {
        // The maximized and minimized cases also restore location and size, so the normal bounds
        // are right when the window is later restored.
        if (Settings.Default.Location != new Point(0, 0) &&
            Settings.Default.Size != new Size(0, 0) && oclUtilC.RectangleIsOnScreen(new Rectangle(Settings.Default.Location, Settings.Default.Size)))
        {
          if (Settings.Default.Maximized)
          {
            this.Location = Settings.Default.Location;
            this.WindowState = FormWindowState.Maximized;
            this.Size = Settings.Default.Size;
          }
          else if (Settings.Default.Minimized)   // restore saved bounds, minimize later     
          {
            this.Location = Settings.Default.Location;
            this.WindowState = FormWindowState.Minimized;
            this.Size = Settings.Default.Size;
          }
          else    // Normal
          {
            this.Location = Settings.Default.Location;  // Saved PANEL loc is screen-loc
            this.Size = Settings.Default.Size;
          }
        }
      }
      catch (Exception)
      {
      }
    }

    /// <summary>
    /// Runs once when the form first appears: it loads preferences, optionally shows the
    /// Preferences tab, fills the clock and starts the first connection attempt without dialogs.
    /// </summary>
    private void frmRemCtrl_Shown(object sender, EventArgs e)
    {
      try
      {
        InitParms();
        if (mRemCtrlParms.PShowPreferences)
        {
          tabLog.SelectedTab = tabpagePreferences;
          mRemCtrlParms.PShowPreferences = false;
        }
        // Called directly so date and time show at once instead of after the first 5-second tick.
        timStatusclock_Tick(null, null);
        ConnectToService(false);      // First connect
      }
      catch (Exception ex)
      {
        MessageBox.Show(String.Format("Unexpected error occurred in form_shown event: {0}", ex.Message),
                        this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
    }

    /// <summary>
    /// Decides between minimizing and really closing, then saves parameters and window bounds.
    /// </summary>
    private void frmRemCtrl_FormClosing(object sender, FormClosingEventArgs e)
    {
      // A user close only minimizes when both tray options are on and no exit path (tray or
      // system-menu Exit, auto-exit, language change) has set its flag.
      if (e.CloseReason == CloseReason.UserClosing && chkMinimizeInsteadOfExit.Checked 
          && chkNotifyIcon.Checked 
          && !mfExitClickedOnContextMenu 
          && !mfCanExitNow
          && !mfChangeLanguage)
      {
        // Isn't called when auto-exit
        e.Cancel = true;
        WindowState = FormWindowState.Minimized;
        return;
      }
      // An auto-exit close skips saving parameters.
      if (!mfCanExitNow)    // Save reg exit
      {
        mRemCtrlParms.PHost = txtPmgServiceIpAddr.Text;
        mRemCtrlParms.PInTaskbar = chkNotifyIcon.Checked;
        mRemCtrlParms.PCloseMinimizes = chkMinimizeInsteadOfExit.Checked;
        // The argument is true only when the user closed the window.
        mRemCtrlParms.MParmsToReg((e.CloseReason == CloseReason.UserClosing));
      }
      // The socket is closed on every real close, including auto-exit and language change.
      DisconnectFromService();
      try
      {
        // saving location:
        if (this.WindowState == FormWindowState.Maximized)
        {
          // RestoreBounds holds the normal-state bounds while maximized or minimized, so those are
          // saved instead of the current ones.
          Settings.Default.Location = RestoreBounds.Location;
          Settings.Default.Size = RestoreBounds.Size;
          Settings.Default.Maximized = true;
          Settings.Default.Minimized = false;
        }
        else if (this.WindowState == FormWindowState.Normal)
        {
          Settings.Default.Location = Location;
          Settings.Default.Size = Size;
          Settings.Default.Maximized = false;
          Settings.Default.Minimized = false;
        }
        else      // Minimized
        {
          Settings.Default.Location = RestoreBounds.Location;
          Settings.Default.Size = RestoreBounds.Size;
          Settings.Default.Maximized = false;
          Settings.Default.Minimized = true;
        }
        Settings.Default.Save();
      }
      catch (Exception)
      {
        // A lot of possible errors...
      }
    }

    /// <summary>
    /// A manual connect clears the "address edited" flag, so automatic retries resume with the
    /// address used. On success the Session tab is shown.
    /// </summary>
    private void cmdConnect_Click(object sender, EventArgs e)
    {
      mfServiceAddrHasBeenChanged = false;
      if (ConnectToService(true))
      {
        tabLog.SelectedTab = tabpageSession;
      }
    }

    /// <summary>
    /// Runs every second. It handles auto-exit, silence detection, the auto-start timeout, the
    /// connect timeout, periodic reconnects and the hit indicator, in that order.
    /// </summary>
    private void timTick_Tick(object sender, EventArgs e)
    {
      // Closing from the timer lets the connection handler that set the flag finish first.
      if (mfCanExitNow)     // after auto-connect
      {
        Close();
        return;
      }

      mintCountDown++;
      // After 180 silent seconds the link is shown as lost. Resetting to 160 repeats the check
      // every 20 seconds while the silence lasts, and it also lands on a multiple of 20, so the
      // retry below can fire.
      if (mintCountDown > 180)
      {
        mintCountDown = 160;
        SetConnectedState(false, PmgResources.Properties.Resources.STATUS_NoLinkToService);
      }

      // An auto-start that gets no connection within TIMEOUT_AutoConnect ticks shows an error box
      // that closes itself after 10 seconds. With auto-exit set, the next tick closes the form.
      if (mfAutoConnect && (mintCountDown > TIMEOUT_AutoConnect))
      {
        mfAutoConnect = false;
        GenUtilC.AutoClosingMessageBox.Show(PmgResources.Properties.Resources.AUTO_SessionFailed, this.Text, MessageBoxIcon.Error, 10000);
        if (mRemCtrlParms.PExitAuto)
        {
          mfCanExitNow = true;      // leave autostart
        }
      }

      // Counts down the connect attempt; reaching exactly 0 means no connect or close event came
      // in time.
      if (mintWinsockCountdown > 0)      // Timeout Start connection
      {
        mintWinsockCountdown--;
      }
      else if (mintWinsockCountdown == 0)
      {
        // Abandons the attempt, shows disconnected, re-enables Connect and returns the countdown
        // to idle.
        DisconnectFromService();
        SetConnectedState(false, PmgResources.Properties.Resources.STATUS_NoLinkToService);
        cmdConnect.Enabled = true;
        mintWinsockCountdown = -1;
      }
      // Retries every 20 ticks, but only while disconnected, with an unedited address, and with no
      // attempt in progress (cmdConnect enabled).
      if (((mintCountDown % 20) == 0) && !mfConnectedToPmg && !mfServiceAddrHasBeenChanged && cmdConnect.Enabled )  // retry every 20 sec
      {
        ConnectToService(false);
      }
      // Turns off the hit indicator that the receive handler lit, giving a one-tick blink per
      // burst of messages.
      StatusbarHit(false);
      if (mintAutoScrollCDown > 0)
        mintAutoScrollCDown--;
    }

    /// <summary>
    /// With the tray option on, minimizing hides the window from the taskbar and leaves only the
    /// tray icon. mRemCtrlParms is checked because Resize can fire before it is set.
    /// </summary>
    private void frmRemCtrl_Resize(object sender, EventArgs e)
    {
      try
      {
        if (mRemCtrlParms == null)
          return;
        if (mRemCtrlParms.PInTaskbar)
        {
          if (FormWindowState.Minimized == this.WindowState)
          {
            notifyIcon.Visible = true;
            this.Hide();
          }
          else if (FormWindowState.Normal == this.WindowState)
          {
          }
        }
      }
      catch (Exception ex)
      {
        MessageBox.Show(String.Format("Unexpected error occurred in form resize: {0}", ex.Message),
                        this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
    }

    /// <summary>
    /// Any edit, including the trim in ConnectToService, marks the address as changed and pauses
    /// automatic reconnects.
    /// </summary>
    private void txtPmgServiceIpAddr_TextChanged(object sender, EventArgs e)
    {
      mfServiceAddrHasBeenChanged = true;
    }

    /// <summary>
    /// Enter in the address box acts as the Connect button, but only while Connect is enabled.
    /// </summary>
    private void txtPmgServiceIpAddr_KeyDown(object sender, KeyEventArgs e)
    {
      if (e.KeyCode == Keys.Return && cmdConnect.Enabled)
      {
        cmdConnect_Click(null, null);
        e.Handled = true;
      }
    }

    /// <summary>
    /// Focuses the new tab's log, enables search only for tabs with a log, collapses the selection
    /// and scrolls to the end, so the new tab follows new text.
    /// </summary>
    private void tabLog_SelectedIndexChanged(object sender, EventArgs e)
    {
      FastColoredTextBox fctb = FctbOnCurrentTab();
      if (fctb != null)
        fctb.Focus();
      toolstriptxtSearch.Enabled = (fctb != null);
      FctbCancelSelection();
      FctbGoEnd();
    }

    /// <summary>
    /// Applies the tray option at once and stores it. Minimize-instead-of-exit depends on the tray
    /// icon, so that check box is enabled only with it.
    /// </summary>
    private void chkNotifyIcon_CheckedChanged(object sender, EventArgs e)
    {
      notifyIcon.Visible = chkNotifyIcon.Checked;
      mRemCtrlParms.PInTaskbar = notifyIcon.Visible;
      if (chkNotifyIcon.Checked)
      {
        if (notifyIcon.Icon == null)
          notifyIcon.Icon = Icon.FromHandle(((Bitmap)imageList.Images[ILIST_ICON16x16]).GetHicon());
        notifyIcon.Text = this.Text;
      }

      chkMinimizeInsteadOfExit.Enabled = chkNotifyIcon.Checked;
    }

    private void linkHttpBelbedor_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      oclUtilC.LinkLabelOpenLink(e);
    }

    /// <summary>
    /// Choosing a different language stores it, sets DialogResult to Ignore, and starts a timer
    /// that closes the form; equal selections are ignored.
    /// </summary>
    private void cmbDisplayLanguage_SelectedIndexChanged(object sender, EventArgs e)
    {
      oclConfig.oeLangID langID = ((oclTemplateSwitchLanguage)cmbDisplayLanguage.SelectedItem).PLangID;
      if (langID != mRemCtrlParms.oeLanguage)
      {
        mRemCtrlParms.oeLanguage = langID;
        // DialogResult Ignore is the value left on the form for whoever shows it, marking the
        // close as a language change.
        this.FindForm().DialogResult = System.Windows.Forms.DialogResult.Ignore;
        timerCloseForLangChange.Enabled = true;
        timerCloseForLangChange.Start();
      }
    }

    /// <summary>
    /// One-shot: the timer is stopped, the language-change flag is set so FormClosing really
    /// closes, and the form closes outside the combo box event.
    /// </summary>
    private void timerCloseForLangChange_Tick(object sender, EventArgs e)
    {
      timerCloseForLangChange.Enabled = false;
      mfChangeLanguage = true;
      Close();
    }

    #endregion

    #region Search 12 tabpages
    /// <summary>
    /// Finds which task array holds a page and its index in it; session, out-queue, Preferences and
    /// About return -1 with a null array.
    /// </summary>
    int GetTabpageTaskIndex(TabPage tabPage, out TabPage[] pageArray)
    {
      for (int i = 0; i < mInbound.Length; i++)
      {
        if (mInbound[i] == tabPage)
        {
          pageArray = mInbound;
          return i;
        }
      }
      for (int i = 0; i < mOutSend.Length; i++)
      {
        if (mOutSend[i] == tabPage)
        {
          pageArray = mOutSend;
          return i;
        }
      }
      pageArray = null;
      return -1;    // not found
    }

    /// <summary>
    /// Walks forward through the same task array, wrapping, and returns the first page that is
    /// currently visible. It returns null when that page is the search start, which ends a full
    /// round. Example: pages 1 to 3 visible, start at page 2, current page 3 gives page 1; from
    /// page 1 the next is page 2, the start, so null.
    /// </summary>
    private TabPage NextTaskTab(int pageIndex, TabPage[] pageArray)
    {
      TabPage nextTab = null;
      int i = pageIndex;
      for (int k = 0; k < pageArray.Length; k++)
      {
        i++;
        if (i > (pageArray.Length - 1))
        {
          i = 0;
        }
        // Hidden pages are skipped, because they have no text to search.
        if (tabLog.TabPages.Contains(pageArray[i]))
        {
          nextTab = pageArray[i];
          if (nextTab != mtabpageSearchStart)
            return nextTab;
          else
            return null;    // stop searching
        }
      }
      return null;    // stop searching
    }

    /// <summary>
    /// Backward counterpart of NextTaskTab. It first finds the visible page just before the search
    /// start (wrapping), then walks backward from the current page and stops when it reaches that
    /// page.
    /// </summary>
    private TabPage PrevInboundTab(int pageIndex, TabPage[] pageArray)
    {
      TabPage prevTab = null;
      int i = pageIndex;
      TabPage prevStartTab = null;
      TabPage[] searchArray;
      int iStartIndex;
      // Without a start page in a task array, there is no backward tab step.
      iStartIndex = GetTabpageTaskIndex(mtabpageSearchStart, out searchArray);
      if (iStartIndex < 0)
        return null;
      for (int k = 0; k < pageArray.Length; k++)
      {
        iStartIndex--;
        if (iStartIndex < 0)
        {
          iStartIndex = searchArray.Length - 1;
        }
        if (tabLog.TabPages.Contains(searchArray[iStartIndex]))
        {
          prevStartTab = searchArray[iStartIndex];
          break;
        }
      }
      // Example: pages 1 to 3 visible, start at page 2 gives page 1 as the stop page. From page 3,
      // one step back reaches page 2, which is not the stop page, so page 2 is returned.
      for (int k = 0; k < pageArray.Length; k++)
      {
        i--;
        if (i < 0)
        {
          i = pageArray.Length - 1;
        }
        if (tabLog.TabPages.Contains(pageArray[i]))
        {
          prevTab = pageArray[i];
          if (prevTab != prevStartTab)
            return prevTab;
          else
            return null;    // stop searching
        }
      }
      return null;    // stop searching
    }
    /// <summary>
    /// A new search starts on the current tab, and this tab is remembered as the start page. Prev
    /// and Next are enabled only if something was found.
    /// </summary>
    private void toolcmdSearch_Click(object sender, EventArgs e)
    {
      mtabpageSearchStart = tabLog.SelectedTab;
      bool found = SearchNext(true);
      toolcmdSearchPrev.Enabled = found;
      toolcmdSearchNext.Enabled = found;
    }

    private void toolcmdSearchNext_Click(object sender, EventArgs e)
    {
      SearchNext(false);
    }

    private void toolcmdSearchPrev_Click(object sender, EventArgs e)
    {
      SearchPrevious();
    }

    /// <summary>
    /// With fTabChanged, a fresh result snapshot is taken for this text box and the first or last
    /// match is chosen by direction; otherwise it steps from the current match. A found match is
    /// selected and scrolled into view.
    /// </summary>
    private bool SearchDo(FastColoredTextBox fctb, bool fFwd, bool fTabChanged)
    {
      try
      {
        Range range = null;
        if (fTabChanged)
        {
          mSearchResutlts = new CSearchResults(fctb, toolstriptxtSearch.Text);
          if (fFwd)
            range = mSearchResutlts.MGetFirst();
          else
            range = mSearchResutlts.MGetLast();
        }
        else
        {
          if (fFwd)
            range = mSearchResutlts.MGetNext();
          else
            range = mSearchResutlts.MGetPrevious();
        }
        if (range == null)
          return false;      // Nothing found in current tab
        fctb.Selection = range;
        fctb.DoSelectionVisible();
        return true;
      }
      catch (Exception ex)
      {
        MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.ERROR_Unexpected, "SearchDo", ex.Message),
                              this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
        return false;
      }
    }

    /// <summary>
    /// Searches forward on the current tab, then on the following visible pages of the same task
    /// group, until a match is found or the walk returns to the start page.
    /// </summary>
    private bool SearchNext(bool fTabChanged)
    {
      try
      {
        bool fSearching = true;
        // True only for a new search. It decides whether to return to the start tab and which
        // message to show, and the return value depends on it.
        bool fWrapContinue = fTabChanged;
        do
        {
          FastColoredTextBox fctb = FctbOnCurrentTab();
          if (SearchDo(fctb, true, fTabChanged))
          {   // found
            fSearching = false;
          }
          else
          {
            TabPage[] arrTabPages;
            int intIndex = GetTabpageTaskIndex(tabLog.SelectedTab, out arrTabPages);
            // Tabs outside the task arrays (session, out-queue) are searched alone, with no move
            // to other tabs.
            if (arrTabPages == null)
            {
              fSearching = false;       // Not in arraypages
            }
            else
            {
              // Moving to another tab forces a new result snapshot on the next loop pass.
              TabPage nextTab = NextTaskTab(intIndex, arrTabPages);     // search-able tabs on same task
              if (nextTab == null)
              {
                fSearching = false;
                // A new search with no match anywhere goes back to the tab where it began.
                if (fWrapContinue)
                {
                  tabLog.SelectedTab = mtabpageSearchStart;
                }
              }
              else
              {
                tabLog.SelectedTab = nextTab;
                fTabChanged = true;
              }
            }
            if (!fSearching)    // then inform user
            {
              string strMsg = (fWrapContinue ? PmgResources.Properties.Resources.SEARCH_NotFound : PmgResources.Properties.Resources.SEARCH_NoMoreOccurrences);
              MessageBox.Show(this, strMsg,
                                    this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
              // Returns false after a new search that found nothing, which keeps Prev/Next
              // disabled. After navigating past the last match it returns true, so they stay
              // enabled.
              return (!fWrapContinue);
            }
          }
        } while (fSearching);
        return true;
      }
      catch (Exception ex)
      {
        MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.ERROR_Unexpected, "SearchNext", ex.Message),
                              this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
        return false;
      }
    }

    /// <summary>
    /// Backward version of SearchNext. It continues from the existing results first, then walks
    /// earlier visible pages through PrevInboundTab.
    /// </summary>
    private void SearchPrevious()
    {
      try
      {
        bool fSearching = true;
        // Starts false so the first pass continues in the current snapshot instead of rebuilding
        // it.
        bool fTabChanged = false;
        do
        {
          FastColoredTextBox fctb = FctbOnCurrentTab();
          if (SearchDo(fctb, false, fTabChanged))
          {   // found
            fSearching = false;
          }
          else
          {
            TabPage[] arrTabPages;
            int intIndex = GetTabpageTaskIndex(tabLog.SelectedTab, out arrTabPages);
            if (arrTabPages == null)
            {
              fSearching = false;       // Not in arraypages
            }
            // PrevInboundTab decides when the backward walk ends; when it returns null the loop
            // stops and the user is told there are no more matches.
            TabPage prevTab = PrevInboundTab(intIndex, arrTabPages);     // search-able tabs on same task
            if (prevTab == null)
            {
              fSearching = false;
            }
            else
            {
              tabLog.SelectedTab = prevTab;
              fTabChanged = true;
            }
            if (!fSearching)    // then inform user
            {
              MessageBox.Show(this, PmgResources.Properties.Resources.SEARCH_NoMoreOccurrences, 
                                    this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
          }
        } while (fSearching);
      }
      catch (Exception ex)
      {
        MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.ERROR_Unexpected, "SarchPrevious", ex.Message),
                              this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
      }
    }

    /// <summary>
    /// Search is possible only with text. Any change invalidates the old results, so Prev and Next
    /// stay off until a new search runs. The clear handlers call this to reset the buttons.
    /// </summary>
    private void toolstriptxtSearch_TextChanged(object sender, EventArgs e)
    {
      this.toolcmdSearch.Enabled = !String.IsNullOrEmpty(this.toolstriptxtSearch.Text);
      if (toolcmdSearchPrev.Enabled)
        toolcmdSearchPrev.Enabled = false;
      if (toolcmdSearchNext.Enabled)
        toolcmdSearchNext.Enabled = false;
    }

    /// <summary>
    /// Changes the font size on the text box of each page currently in the tab control; hidden task
    /// pages keep their size. Errors on single boxes are ignored.
    /// </summary>
    private void FctbsChangeFontSize(int increment)
    {
      foreach (TabPage tp in tabLog.TabPages)
      {
        foreach (Control ctl in tp.Controls)
        {
          try
          {
            if (ctl is FastColoredTextBox)
            {
              ((FastColoredTextBox)ctl).ChangeFontSize(increment);
            }
          }
          catch (Exception)
          {
          }
        }
      }
    }

    /// <summary>
    /// Copy is enabled only when the current log has selected text; other items keep their state.
    /// </summary>
    private void mnuFctb_Opening(object sender, System.ComponentModel.CancelEventArgs e)
    {
      try
      {
        FastColoredTextBox fctb = FctbOnCurrentTab();
        if (fctb != null)
          mnuFctbCopy.Enabled = (!String.IsNullOrEmpty(fctb.SelectedText));
      }
      catch (Exception)
      {
      }
    }

    private void mnuFctbSelectAll_Click(object sender, EventArgs e)
    {
      try
      {
        FastColoredTextBox fctb = FctbOnCurrentTab();
        if (fctb != null)
        {
          fctb.SelectAll();
        }
      }
      catch (Exception)
      {
      }
    }

    private void mnuFctbCopy_Click(object sender, EventArgs e)
    {
      try
      {
        FastColoredTextBox fctb = FctbOnCurrentTab();
        if (fctb != null)
        {
          if (String.IsNullOrEmpty(fctb.SelectedText))
            return;
          Clipboard.SetText(fctb.SelectedText, TextDataFormat.Text);
        }
      }
      catch (Exception)
      {
      }
    }

    private void mnuFctbFontSmaller_Click(object sender, EventArgs e)
    {
      FctbsChangeFontSize(-1);
    }

    private void mnuFctbFontBigger_Click(object sender, EventArgs e)
    {
      FctbsChangeFontSize(+1);
    }

    /// <summary>
    /// Clears the current log and drops the search results, since their ranges refer to removed
    /// text.
    /// </summary>
    private void mnuFctbClearCurrent_Click(object sender, EventArgs e)
    {
      try
      {
        FastColoredTextBox fctb = FctbOnCurrentTab();
        if (fctb != null)
        {
          fctb.Clear();
        }
        toolstriptxtSearch_TextChanged(null, null);
        // Nulled after the button reset, so Next/Prev cannot use ranges of cleared text.
        mSearchResutlts = null;
      }
      catch (Exception)
      {
      }
    }

    /// <summary>
    /// Clears every text box on the pages currently shown, then resets search as in the single-tab
    /// version.
    /// </summary>
    private void mnuFctbClearAll_Click(object sender, EventArgs e)
    {
      try
      {
        foreach (TabPage tp in tabLog.TabPages)
        {
          foreach (Control ctl in tp.Controls)
          {
            try
            {
              if (ctl is FastColoredTextBox)
              {
                ((FastColoredTextBox)ctl).Clear();
              }
            }
            catch (Exception)
            {
            }
          }
        }
        toolstriptxtSearch_TextChanged(null, null);
        mSearchResutlts = null;
      }
      catch (Exception)
      {
      }
    }

    /// <summary>
    /// The Find submenu follows the toolbar's Next and Previous buttons.
    /// </summary>
    private void mnuFctbMenuFind_DropDownOpening(object sender, EventArgs e)
    {
      mnuFctbFindNext.Enabled = toolcmdSearchNext.Enabled;
      mnuFctbFindPrevious.Enabled = toolcmdSearchPrev.Enabled;
    }

    /// <summary>
    /// With search text present this runs the search; otherwise it moves focus to the search box so
    /// text can be typed.
    /// </summary>
    private void mnuFctbFind_Click(object sender, EventArgs e)
    {
      if (toolcmdSearch.Enabled)
      {
        toolcmdSearch_Click(null, null);
      }
      else
      {
        this.toolstriptxtSearch.Focus();
      }
    }
    private void mnuFctbFindPrevious_Click(object sender, EventArgs e)
    {
      toolcmdSearchPrev_Click(null, null);
    }

    private void mnuFctbFindNext_Click(object sender, EventArgs e)
    {
      toolcmdSearchNext_Click(null, null);
    }

    /// <summary>
    /// Restore brings the window back from the tray, Minimize minimizes, and Exit really closes.
    /// </summary>
    private void contextmenuTaskbarIcon_ItemClicked(object sender, ToolStripItemClickedEventArgs e)
    {
      try
      {
        if (e.ClickedItem == mnutaskRestore)
        {
          this.Show();
          this.WindowState = FormWindowState.Normal;
        }
        else if (e.ClickedItem == mnutaskMinimize)
        {
          this.WindowState = FormWindowState.Minimized;
        }
        else if (e.ClickedItem == mnutaskExit)
        {
          // The flag makes FormClosing close instead of minimizing back to the tray.
          mfExitClickedOnContextMenu = true;
          this.Close();
        }
      }
      catch (Exception)
      {
      }
    }

    /// <summary>
    /// Only the applicable action is enabled: Minimize while the window is not minimized, Restore
    /// otherwise.
    /// </summary>
    private void contextmenuTaskbarIcon_Opening(object sender, System.ComponentModel.CancelEventArgs e)
    {
      try
      {
        mnutaskMinimize.Enabled = (WindowState != FormWindowState.Minimized);
        mnutaskRestore.Enabled = !mnutaskMinimize.Enabled;
      }
      catch (Exception)
      {
      }
    }

    /// <summary>
    /// FrmHelp
    /// </summary>
    public Lannetra.Config.Utility.frmRtfRead PfrmHelp { get; set; }

    /// <summary>
    /// Keeps a single help window. The first request creates and shows it owned by this form; later
    /// ones restore it if minimized and focus it.
    /// </summary>
    private void toolcmdHelp_Click(object sender, EventArgs e)
    {
      if (PfrmHelp == null)
      {
        PfrmHelp = new Lannetra.Config.Utility.frmRtfRead();
        PfrmHelp.Show(this);
        return;
      }
      try
      {
        if (PfrmHelp.WindowState == FormWindowState.Minimized)
        {
          PfrmHelp.WindowState = FormWindowState.Normal;
        }
        PfrmHelp.Focus();
      }
      catch (Exception)
      {
      }
    }

    private void frmRemCtrl_HelpRequested(object sender, HelpEventArgs hlpevent)
    {
      toolcmdHelp_Click(null, null);    // F1
    }

    /// <summary>
    /// Drains the out-queue every 200 ms. The timer is stopped while logging, so a slow batch
    /// cannot overlap the next tick.
    /// </summary>
    private void timOutTab_Tick(object sender, EventArgs e)
    {
      timOutTab.Stop();
      // Takes every queued line at once, so one Log call writes and redraws the whole batch.
      List<CDisplayMessage> arrOutMsg = this.mOutQMessages.DequeueAll();
      if (arrOutMsg != null && arrOutMsg.Count > 0)
      {
        Log(fctbOut, arrOutMsg);
      }
      timOutTab.Start();
    }
    #endregion

    /// <summary>
    /// Refreshes the status bar date and time every 5 seconds, in the current culture's short
    /// formats.
    /// </summary>
    private void timStatusclock_Tick(object sender, EventArgs e)
    {
      statusstripTime.Text = DateTime.Now.ToShortTimeString();
      statusstripDate.Text = DateTime.Today.ToShortDateString();
    }

    private void linklableFctb_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      oclUtilC.LinkLabelOpenLink(e);
    }

    private void notifyIcon_Click(object sender, EventArgs e)
    {
    }
    /// <summary>
    /// move focus to searchtext & Open context menu
    /// </summary>
    private void menuAccKeyAltF_Click(object sender, EventArgs e)
    {
      this.toolstriptxtSearch.Focus();
    }

    /// <summary>
    /// Shift+F10 shortcut: focuses the current log and opens its context menu at one third of its
    /// size. Example: a 600 by 300 box opens the menu at (200, 100).
    /// </summary>
    private void menuAccKeyShiftF10_Click(object sender, EventArgs e)
    {
      FastColoredTextBox fctb = FctbOnCurrentTab();
      if (fctb != null)
      {
        fctb.Focus();
        mnuFctb.Show(fctb, new Point(fctb.Width / 3, fctb.Height / 3));
      }
    }

    /// <summary>
    /// Enter in the search box starts a new search when the Search button is enabled.
    /// </summary>
    private void toolstriptxtSearch_KeyDown(object sender, KeyEventArgs e)
    {
      if (e.KeyCode == Keys.Return && toolcmdSearch.Enabled)
      {
        toolcmdSearch_Click(null, null);
        e.Handled = true;
      }
    }

    /// <summary>
    /// The Session submenu follows the toolbar buttons, which SetConnectedState drives from the
    /// service state.
    /// </summary>
    private void mnuFctbMnuDownloadSession_DropDownOpening(object sender, EventArgs e)
    {
      mnuFctbSessionStart.Enabled = toolcmdConnect.Enabled;
      mnuFctbSessionStop.Enabled = toolcmdDisconnect.Enabled;
    }

    /// <summary>
    /// Calls the toolbar handler with a null sender, so the confirmation dialog is shown.
    /// </summary>
    private void mnuFctbSessionStart_Click(object sender, EventArgs e)
    {
      if (toolcmdConnect.Enabled)
        toolcmdConnect_Click(null, null);
    }

    private void mnuFctbSessionStop_Click(object sender, EventArgs e)
    {
      if (toolcmdDisconnect.Enabled)
        toolcmdDisconnect_Click(null, null);
    }

    /// <summary>
    /// A left click on the tray icon shows the window, restores it and brings it to the front.
    /// </summary>
    private void notifyIcon_MouseClick(object sender, MouseEventArgs e)
    {
      if (e.Button == MouseButtons.Left)
      {
        this.Show();
        this.WindowState = FormWindowState.Normal;
        CApplicationRunningHelper.ShowWindowToFront(this.Handle);
      }
    }

    /// <summary>
    /// Appends Exit to the system menu once per form; the flag prevents duplicate entries when both
    /// InitParms and the check box request it.
    /// </summary>
    private void AddExitToSysMenu()
    {
      if (!mfAddedExitToSysMenu)
      {
        CSysMenu.AppendItem(this.Handle, true, SYSMENU_EXIT_ID, mnutaskExit.Text);
        mfAddedExitToSysMenu = true;
      }
    }

    /// <summary>
    /// Besides normal processing, this handles the message that asks the running instance to show
    /// itself, and the Exit item appended to the system menu.
    /// </summary>
    protected override void WndProc(ref Message message)
    {
      if (CApplicationRunningHelper.IsShowFirstInstanceMessage(message))
      {     // Show from taskbar already running
        this.Show();
        this.WindowState = FormWindowState.Normal;
        CApplicationRunningHelper.ShowWindowToFront(this.Handle);     // In front of other windows
      }
      base.WndProc(ref message);
      // Checked after base processing; the flag makes FormClosing close for real instead of
      // minimizing.
      if (CSysMenu.ItemClicked(message, SYSMENU_EXIT_ID))
      {
        mfExitClickedOnContextMenu = true;
        Close();
      }
    }

    /// <summary>
    /// Checking adds the Exit item to the system menu; unchecking leaves it in place.
    /// </summary>
    private void chkMinimizeInsteadOfExit_CheckedChanged(object sender, EventArgs e)
    {
      if (chkMinimizeInsteadOfExit.Checked)
      {
        AddExitToSysMenu();
      }
    }
  }
}
