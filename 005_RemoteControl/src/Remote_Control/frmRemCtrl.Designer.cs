namespace Remote_Control
{
  partial class frmRemCtrl
  {
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmRemCtrl));
      this.statusStrip = new System.Windows.Forms.StatusStrip();
      this.statusstripHit = new System.Windows.Forms.ToolStripStatusLabel();
      this.statusstripMsg = new System.Windows.Forms.ToolStripStatusLabel();
      this.statusstripCountDown = new System.Windows.Forms.ToolStripStatusLabel();
      this.statusstripDate = new System.Windows.Forms.ToolStripStatusLabel();
      this.statusstripTime = new System.Windows.Forms.ToolStripStatusLabel();
      this.toolBar = new System.Windows.Forms.ToolStrip();
      this.toolcmdConnect = new System.Windows.Forms.ToolStripButton();
      this.toolcmdDisconnect = new System.Windows.Forms.ToolStripButton();
      this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
      this.toolcmdHelp = new System.Windows.Forms.ToolStripButton();
      this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
      this.toollabelSearch = new System.Windows.Forms.ToolStripLabel();
      this.toolstriptxtSearch = new System.Windows.Forms.ToolStripTextBox();
      this.toolcmdSearch = new System.Windows.Forms.ToolStripButton();
      this.toolcmdSearchPrev = new System.Windows.Forms.ToolStripButton();
      this.toolcmdSearchNext = new System.Windows.Forms.ToolStripButton();
      this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
      this.timTick = new System.Windows.Forms.Timer(this.components);
      this.imageList = new System.Windows.Forms.ImageList(this.components);
      this.notifyIcon = new System.Windows.Forms.NotifyIcon(this.components);
      this.contextmenuTaskbarIcon = new System.Windows.Forms.ContextMenuStrip(this.components);
      this.mnutaskRestore = new System.Windows.Forms.ToolStripMenuItem();
      this.mnutaskMinimize = new System.Windows.Forms.ToolStripMenuItem();
      this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
      this.mnutaskExit = new System.Windows.Forms.ToolStripMenuItem();
      this.toolTips = new System.Windows.Forms.ToolTip(this.components);
      this.tabpageAbout = new System.Windows.Forms.TabPage();
      this.linklableFctb = new System.Windows.Forms.LinkLabel();
      this.lbCopyrightNotic = new System.Windows.Forms.Label();
      this.lbVersion = new System.Windows.Forms.Label();
      this.txtEmailSupport = new System.Windows.Forms.TextBox();
      this.linkHttpBelbedor = new System.Windows.Forms.LinkLabel();
      this.pictureBelbedor = new System.Windows.Forms.PictureBox();
      this.tabpagePreferences = new System.Windows.Forms.TabPage();
      this.cmbDisplayLanguage = new System.Windows.Forms.ComboBox();
      this.lbLanguage = new System.Windows.Forms.Label();
      this.chkStartWithSession = new System.Windows.Forms.CheckBox();
      this.chkMinimizeInsteadOfExit = new System.Windows.Forms.CheckBox();
      this.chkNotifyIcon = new System.Windows.Forms.CheckBox();
      this.groupPmgService = new System.Windows.Forms.GroupBox();
      this.lbEmptyLocalhost = new System.Windows.Forms.Label();
      this.cmdConnect = new System.Windows.Forms.Button();
      this.txtPmgServiceIpAddr = new System.Windows.Forms.TextBox();
      this.lbPmgServiceIpAddr = new System.Windows.Forms.Label();
      this.tabpageOutQ = new System.Windows.Forms.TabPage();
      this.fctbOut = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound12 = new System.Windows.Forms.TabPage();
      this.fctbIn12 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound11 = new System.Windows.Forms.TabPage();
      this.fctbIn11 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound10 = new System.Windows.Forms.TabPage();
      this.fctbIn10 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound9 = new System.Windows.Forms.TabPage();
      this.fctbIn9 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound8 = new System.Windows.Forms.TabPage();
      this.fctbIn8 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound7 = new System.Windows.Forms.TabPage();
      this.fctbIn7 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound6 = new System.Windows.Forms.TabPage();
      this.fctbIn6 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound5 = new System.Windows.Forms.TabPage();
      this.fctbIn5 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound4 = new System.Windows.Forms.TabPage();
      this.fctbIn4 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound3 = new System.Windows.Forms.TabPage();
      this.fctbIn3 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound2 = new System.Windows.Forms.TabPage();
      this.fctbIn2 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageInbound1 = new System.Windows.Forms.TabPage();
      this.fctbIn1 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageSession = new System.Windows.Forms.TabPage();
      this.fctbSession = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabLog = new System.Windows.Forms.TabControl();
      this.mnuFctb = new System.Windows.Forms.ContextMenuStrip(this.components);
      this.mnuFctbSelectAll = new System.Windows.Forms.ToolStripMenuItem();
      this.mnuFctbCopy = new System.Windows.Forms.ToolStripMenuItem();
      this.toolStripSeparator5 = new System.Windows.Forms.ToolStripSeparator();
      this.mnuFctbClearCurrent = new System.Windows.Forms.ToolStripMenuItem();
      this.mnuFctbClearAll = new System.Windows.Forms.ToolStripMenuItem();
      this.toolStripSeparator6 = new System.Windows.Forms.ToolStripSeparator();
      this.mnuFctbFontSmaller = new System.Windows.Forms.ToolStripMenuItem();
      this.mnuFctbFontBigger = new System.Windows.Forms.ToolStripMenuItem();
      this.toolStripSeparator7 = new System.Windows.Forms.ToolStripSeparator();
      this.mnuFctbMenuFind = new System.Windows.Forms.ToolStripMenuItem();
      this.mnuFctbFind = new System.Windows.Forms.ToolStripMenuItem();
      this.mnuFctbFindPrevious = new System.Windows.Forms.ToolStripMenuItem();
      this.mnuFctbFindNext = new System.Windows.Forms.ToolStripMenuItem();
      this.mnuFctbMnuDownloadSession = new System.Windows.Forms.ToolStripMenuItem();
      this.mnuFctbSessionStart = new System.Windows.Forms.ToolStripMenuItem();
      this.mnuFctbSessionStop = new System.Windows.Forms.ToolStripMenuItem();
      this.tabpageOutSend1 = new System.Windows.Forms.TabPage();
      this.fctbOutS1 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend2 = new System.Windows.Forms.TabPage();
      this.fctbOutS2 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend3 = new System.Windows.Forms.TabPage();
      this.fctbOutS3 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend4 = new System.Windows.Forms.TabPage();
      this.fctbOutS4 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend5 = new System.Windows.Forms.TabPage();
      this.fctbOutS5 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend6 = new System.Windows.Forms.TabPage();
      this.fctbOutS6 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend7 = new System.Windows.Forms.TabPage();
      this.fctbOutS7 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend8 = new System.Windows.Forms.TabPage();
      this.fctbOutS8 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend9 = new System.Windows.Forms.TabPage();
      this.fctbOutS9 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend10 = new System.Windows.Forms.TabPage();
      this.fctbOutS10 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend11 = new System.Windows.Forms.TabPage();
      this.fctbOutS11 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.tabpageOutSend12 = new System.Windows.Forms.TabPage();
      this.fctbOutS12 = new FastColoredTextBoxNS.FastColoredTextBox();
      this.timerCloseForLangChange = new System.Windows.Forms.Timer(this.components);
      this.timOutTab = new System.Windows.Forms.Timer(this.components);
      this.timStatusclock = new System.Windows.Forms.Timer(this.components);
      this.menuShortcuts = new System.Windows.Forms.MenuStrip();
      this.findToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
      this.contextMenuToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
      this.statusStrip.SuspendLayout();
      this.toolBar.SuspendLayout();
      this.contextmenuTaskbarIcon.SuspendLayout();
      this.tabpageAbout.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBelbedor)).BeginInit();
      this.tabpagePreferences.SuspendLayout();
      this.groupPmgService.SuspendLayout();
      this.tabpageOutQ.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOut)).BeginInit();
      this.tabpageInbound12.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn12)).BeginInit();
      this.tabpageInbound11.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn11)).BeginInit();
      this.tabpageInbound10.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn10)).BeginInit();
      this.tabpageInbound9.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn9)).BeginInit();
      this.tabpageInbound8.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn8)).BeginInit();
      this.tabpageInbound7.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn7)).BeginInit();
      this.tabpageInbound6.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn6)).BeginInit();
      this.tabpageInbound5.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn5)).BeginInit();
      this.tabpageInbound4.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn4)).BeginInit();
      this.tabpageInbound3.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn3)).BeginInit();
      this.tabpageInbound2.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn2)).BeginInit();
      this.tabpageInbound1.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn1)).BeginInit();
      this.tabpageSession.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbSession)).BeginInit();
      this.tabLog.SuspendLayout();
      this.mnuFctb.SuspendLayout();
      this.tabpageOutSend1.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS1)).BeginInit();
      this.tabpageOutSend2.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS2)).BeginInit();
      this.tabpageOutSend3.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS3)).BeginInit();
      this.tabpageOutSend4.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS4)).BeginInit();
      this.tabpageOutSend5.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS5)).BeginInit();
      this.tabpageOutSend6.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS6)).BeginInit();
      this.tabpageOutSend7.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS7)).BeginInit();
      this.tabpageOutSend8.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS8)).BeginInit();
      this.tabpageOutSend9.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS9)).BeginInit();
      this.tabpageOutSend10.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS10)).BeginInit();
      this.tabpageOutSend11.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS11)).BeginInit();
      this.tabpageOutSend12.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS12)).BeginInit();
      this.menuShortcuts.SuspendLayout();
      this.SuspendLayout();
      // 
      // statusStrip
      // 
      this.statusStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.statusstripHit,
            this.statusstripMsg,
            this.statusstripCountDown,
            this.statusstripDate,
            this.statusstripTime});
      resources.ApplyResources(this.statusStrip, "statusStrip");
      this.statusStrip.Name = "statusStrip";
      this.statusStrip.ShowItemToolTips = true;
      // 
      // statusstripHit
      // 
      resources.ApplyResources(this.statusstripHit, "statusstripHit");
      this.statusstripHit.BackColor = System.Drawing.Color.LimeGreen;
      this.statusstripHit.Name = "statusstripHit";
      // 
      // statusstripMsg
      // 
      resources.ApplyResources(this.statusstripMsg, "statusstripMsg");
      this.statusstripMsg.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left;
      this.statusstripMsg.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
      this.statusstripMsg.Name = "statusstripMsg";
      // 
      // statusstripCountDown
      // 
      this.statusstripCountDown.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left;
      this.statusstripCountDown.Name = "statusstripCountDown";
      resources.ApplyResources(this.statusstripCountDown, "statusstripCountDown");
      this.statusstripCountDown.Spring = true;
      // 
      // statusstripDate
      // 
      resources.ApplyResources(this.statusstripDate, "statusstripDate");
      this.statusstripDate.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left;
      this.statusstripDate.Name = "statusstripDate";
      // 
      // statusstripTime
      // 
      resources.ApplyResources(this.statusstripTime, "statusstripTime");
      this.statusstripTime.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left;
      this.statusstripTime.Name = "statusstripTime";
      // 
      // toolBar
      // 
      this.toolBar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
      this.toolBar.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolcmdConnect,
            this.toolcmdDisconnect,
            this.toolStripSeparator1,
            this.toolcmdHelp,
            this.toolStripSeparator2,
            this.toollabelSearch,
            this.toolstriptxtSearch,
            this.toolcmdSearch,
            this.toolcmdSearchPrev,
            this.toolcmdSearchNext,
            this.toolStripSeparator3});
      this.toolBar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow;
      resources.ApplyResources(this.toolBar, "toolBar");
      this.toolBar.Name = "toolBar";
      // 
      // toolcmdConnect
      // 
      this.toolcmdConnect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      resources.ApplyResources(this.toolcmdConnect, "toolcmdConnect");
      this.toolcmdConnect.Name = "toolcmdConnect";
      this.toolcmdConnect.Click += new System.EventHandler(this.toolcmdConnect_Click);
      // 
      // toolcmdDisconnect
      // 
      this.toolcmdDisconnect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      resources.ApplyResources(this.toolcmdDisconnect, "toolcmdDisconnect");
      this.toolcmdDisconnect.Name = "toolcmdDisconnect";
      this.toolcmdDisconnect.Click += new System.EventHandler(this.toolcmdDisconnect_Click);
      // 
      // toolStripSeparator1
      // 
      this.toolStripSeparator1.Name = "toolStripSeparator1";
      resources.ApplyResources(this.toolStripSeparator1, "toolStripSeparator1");
      // 
      // toolcmdHelp
      // 
      this.toolcmdHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      resources.ApplyResources(this.toolcmdHelp, "toolcmdHelp");
      this.toolcmdHelp.Name = "toolcmdHelp";
      this.toolcmdHelp.Click += new System.EventHandler(this.toolcmdHelp_Click);
      // 
      // toolStripSeparator2
      // 
      this.toolStripSeparator2.Name = "toolStripSeparator2";
      resources.ApplyResources(this.toolStripSeparator2, "toolStripSeparator2");
      // 
      // toollabelSearch
      // 
      this.toollabelSearch.Name = "toollabelSearch";
      resources.ApplyResources(this.toollabelSearch, "toollabelSearch");
      // 
      // toolstriptxtSearch
      // 
      this.toolstriptxtSearch.AcceptsReturn = true;
      this.toolstriptxtSearch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.toolstriptxtSearch.Name = "toolstriptxtSearch";
      resources.ApplyResources(this.toolstriptxtSearch, "toolstriptxtSearch");
      this.toolstriptxtSearch.KeyDown += new System.Windows.Forms.KeyEventHandler(this.toolstriptxtSearch_KeyDown);
      this.toolstriptxtSearch.TextChanged += new System.EventHandler(this.toolstriptxtSearch_TextChanged);
      // 
      // toolcmdSearch
      // 
      this.toolcmdSearch.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      resources.ApplyResources(this.toolcmdSearch, "toolcmdSearch");
      this.toolcmdSearch.Name = "toolcmdSearch";
      this.toolcmdSearch.Click += new System.EventHandler(this.toolcmdSearch_Click);
      // 
      // toolcmdSearchPrev
      // 
      this.toolcmdSearchPrev.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      resources.ApplyResources(this.toolcmdSearchPrev, "toolcmdSearchPrev");
      this.toolcmdSearchPrev.Name = "toolcmdSearchPrev";
      this.toolcmdSearchPrev.Click += new System.EventHandler(this.toolcmdSearchPrev_Click);
      // 
      // toolcmdSearchNext
      // 
      this.toolcmdSearchNext.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      resources.ApplyResources(this.toolcmdSearchNext, "toolcmdSearchNext");
      this.toolcmdSearchNext.Name = "toolcmdSearchNext";
      this.toolcmdSearchNext.Click += new System.EventHandler(this.toolcmdSearchNext_Click);
      // 
      // toolStripSeparator3
      // 
      this.toolStripSeparator3.Name = "toolStripSeparator3";
      resources.ApplyResources(this.toolStripSeparator3, "toolStripSeparator3");
      // 
      // timTick
      // 
      this.timTick.Enabled = true;
      this.timTick.Interval = 1000;
      this.timTick.Tick += new System.EventHandler(this.timTick_Tick);
      // 
      // imageList
      // 
      this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
      this.imageList.TransparentColor = System.Drawing.Color.Transparent;
      this.imageList.Images.SetKeyName(0, "PmgRemCtl16x16.ico");
      this.imageList.Images.SetKeyName(1, "PmgRemCtlOff16x16.ico");
      this.imageList.Images.SetKeyName(2, "play_16.ico");
      this.imageList.Images.SetKeyName(3, "stop_16.ico");
      this.imageList.Images.SetKeyName(4, "help_16.ico");
      this.imageList.Images.SetKeyName(5, "search.ico");
      this.imageList.Images.SetKeyName(6, "search-previous.ico");
      this.imageList.Images.SetKeyName(7, "search-next.ico");
      // 
      // notifyIcon
      // 
      this.notifyIcon.ContextMenuStrip = this.contextmenuTaskbarIcon;
      resources.ApplyResources(this.notifyIcon, "notifyIcon");
      this.notifyIcon.MouseClick += new System.Windows.Forms.MouseEventHandler(this.notifyIcon_MouseClick);
      // 
      // contextmenuTaskbarIcon
      // 
      this.contextmenuTaskbarIcon.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnutaskRestore,
            this.mnutaskMinimize,
            this.toolStripSeparator4,
            this.mnutaskExit});
      this.contextmenuTaskbarIcon.Name = "contextmenuTaskbar";
      resources.ApplyResources(this.contextmenuTaskbarIcon, "contextmenuTaskbarIcon");
      this.contextmenuTaskbarIcon.Opening += new System.ComponentModel.CancelEventHandler(this.contextmenuTaskbarIcon_Opening);
      this.contextmenuTaskbarIcon.ItemClicked += new System.Windows.Forms.ToolStripItemClickedEventHandler(this.contextmenuTaskbarIcon_ItemClicked);
      // 
      // mnutaskRestore
      // 
      this.mnutaskRestore.Name = "mnutaskRestore";
      resources.ApplyResources(this.mnutaskRestore, "mnutaskRestore");
      // 
      // mnutaskMinimize
      // 
      this.mnutaskMinimize.Name = "mnutaskMinimize";
      resources.ApplyResources(this.mnutaskMinimize, "mnutaskMinimize");
      // 
      // toolStripSeparator4
      // 
      this.toolStripSeparator4.Name = "toolStripSeparator4";
      resources.ApplyResources(this.toolStripSeparator4, "toolStripSeparator4");
      // 
      // mnutaskExit
      // 
      this.mnutaskExit.Name = "mnutaskExit";
      resources.ApplyResources(this.mnutaskExit, "mnutaskExit");
      // 
      // tabpageAbout
      // 
      this.tabpageAbout.BackColor = System.Drawing.Color.White;
      this.tabpageAbout.Controls.Add(this.linklableFctb);
      this.tabpageAbout.Controls.Add(this.lbCopyrightNotic);
      this.tabpageAbout.Controls.Add(this.lbVersion);
      this.tabpageAbout.Controls.Add(this.txtEmailSupport);
      this.tabpageAbout.Controls.Add(this.linkHttpBelbedor);
      this.tabpageAbout.Controls.Add(this.pictureBelbedor);
      resources.ApplyResources(this.tabpageAbout, "tabpageAbout");
      this.tabpageAbout.Name = "tabpageAbout";
      // 
      // linklableFctb
      // 
      resources.ApplyResources(this.linklableFctb, "linklableFctb");
      this.linklableFctb.Name = "linklableFctb";
      this.linklableFctb.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linklableFctb_LinkClicked);
      // 
      // lbCopyrightNotic
      // 
      resources.ApplyResources(this.lbCopyrightNotic, "lbCopyrightNotic");
      this.lbCopyrightNotic.Name = "lbCopyrightNotic";
      // 
      // lbVersion
      // 
      resources.ApplyResources(this.lbVersion, "lbVersion");
      this.lbVersion.Name = "lbVersion";
      // 
      // txtEmailSupport
      // 
      this.txtEmailSupport.BackColor = System.Drawing.Color.White;
      this.txtEmailSupport.BorderStyle = System.Windows.Forms.BorderStyle.None;
      resources.ApplyResources(this.txtEmailSupport, "txtEmailSupport");
      this.txtEmailSupport.Name = "txtEmailSupport";
      this.txtEmailSupport.ReadOnly = true;
      // 
      // linkHttpBelbedor
      // 
      resources.ApplyResources(this.linkHttpBelbedor, "linkHttpBelbedor");
      this.linkHttpBelbedor.Name = "linkHttpBelbedor";
      this.linkHttpBelbedor.TabStop = true;
      this.linkHttpBelbedor.VisitedLinkColor = System.Drawing.Color.Blue;
      this.linkHttpBelbedor.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkHttpBelbedor_LinkClicked);
      // 
      // pictureBelbedor
      // 
      resources.ApplyResources(this.pictureBelbedor, "pictureBelbedor");
      this.pictureBelbedor.Name = "pictureBelbedor";
      this.pictureBelbedor.TabStop = false;
      // 
      // tabpagePreferences
      // 
      this.tabpagePreferences.BackColor = System.Drawing.Color.White;
      this.tabpagePreferences.Controls.Add(this.cmbDisplayLanguage);
      this.tabpagePreferences.Controls.Add(this.lbLanguage);
      this.tabpagePreferences.Controls.Add(this.chkStartWithSession);
      this.tabpagePreferences.Controls.Add(this.chkMinimizeInsteadOfExit);
      this.tabpagePreferences.Controls.Add(this.chkNotifyIcon);
      this.tabpagePreferences.Controls.Add(this.groupPmgService);
      resources.ApplyResources(this.tabpagePreferences, "tabpagePreferences");
      this.tabpagePreferences.Name = "tabpagePreferences";
      // 
      // cmbDisplayLanguage
      // 
      this.cmbDisplayLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cmbDisplayLanguage.FormattingEnabled = true;
      resources.ApplyResources(this.cmbDisplayLanguage, "cmbDisplayLanguage");
      this.cmbDisplayLanguage.Name = "cmbDisplayLanguage";
      this.cmbDisplayLanguage.SelectedIndexChanged += new System.EventHandler(this.cmbDisplayLanguage_SelectedIndexChanged);
      // 
      // lbLanguage
      // 
      resources.ApplyResources(this.lbLanguage, "lbLanguage");
      this.lbLanguage.Name = "lbLanguage";
      // 
      // chkStartWithSession
      // 
      resources.ApplyResources(this.chkStartWithSession, "chkStartWithSession");
      this.chkStartWithSession.Name = "chkStartWithSession";
      this.chkStartWithSession.UseVisualStyleBackColor = true;
      this.chkStartWithSession.CheckedChanged += new System.EventHandler(this.chkStartWithSession_CheckedChanged);
      // 
      // chkMinimizeInsteadOfExit
      // 
      resources.ApplyResources(this.chkMinimizeInsteadOfExit, "chkMinimizeInsteadOfExit");
      this.chkMinimizeInsteadOfExit.Name = "chkMinimizeInsteadOfExit";
      this.chkMinimizeInsteadOfExit.UseVisualStyleBackColor = true;
      this.chkMinimizeInsteadOfExit.CheckedChanged += new System.EventHandler(this.chkMinimizeInsteadOfExit_CheckedChanged);
      // 
      // chkNotifyIcon
      // 
      resources.ApplyResources(this.chkNotifyIcon, "chkNotifyIcon");
      this.chkNotifyIcon.Name = "chkNotifyIcon";
      this.chkNotifyIcon.UseVisualStyleBackColor = true;
      this.chkNotifyIcon.CheckedChanged += new System.EventHandler(this.chkNotifyIcon_CheckedChanged);
      // 
      // groupPmgService
      // 
      this.groupPmgService.Controls.Add(this.lbEmptyLocalhost);
      this.groupPmgService.Controls.Add(this.cmdConnect);
      this.groupPmgService.Controls.Add(this.txtPmgServiceIpAddr);
      this.groupPmgService.Controls.Add(this.lbPmgServiceIpAddr);
      resources.ApplyResources(this.groupPmgService, "groupPmgService");
      this.groupPmgService.Name = "groupPmgService";
      this.groupPmgService.TabStop = false;
      // 
      // lbEmptyLocalhost
      // 
      resources.ApplyResources(this.lbEmptyLocalhost, "lbEmptyLocalhost");
      this.lbEmptyLocalhost.Name = "lbEmptyLocalhost";
      // 
      // cmdConnect
      // 
      resources.ApplyResources(this.cmdConnect, "cmdConnect");
      this.cmdConnect.Name = "cmdConnect";
      this.cmdConnect.UseVisualStyleBackColor = true;
      this.cmdConnect.Click += new System.EventHandler(this.cmdConnect_Click);
      // 
      // txtPmgServiceIpAddr
      // 
      this.txtPmgServiceIpAddr.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      resources.ApplyResources(this.txtPmgServiceIpAddr, "txtPmgServiceIpAddr");
      this.txtPmgServiceIpAddr.Name = "txtPmgServiceIpAddr";
      this.txtPmgServiceIpAddr.TextChanged += new System.EventHandler(this.txtPmgServiceIpAddr_TextChanged);
      this.txtPmgServiceIpAddr.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtPmgServiceIpAddr_KeyDown);
      // 
      // lbPmgServiceIpAddr
      // 
      resources.ApplyResources(this.lbPmgServiceIpAddr, "lbPmgServiceIpAddr");
      this.lbPmgServiceIpAddr.Name = "lbPmgServiceIpAddr";
      // 
      // tabpageOutQ
      // 
      this.tabpageOutQ.Controls.Add(this.fctbOut);
      resources.ApplyResources(this.tabpageOutQ, "tabpageOutQ");
      this.tabpageOutQ.Name = "tabpageOutQ";
      this.tabpageOutQ.UseVisualStyleBackColor = true;
      // 
      // fctbOut
      // 
      this.fctbOut.AcceptsReturn = false;
      this.fctbOut.AcceptsTab = false;
      this.fctbOut.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOut, "fctbOut");
      this.fctbOut.BackBrush = null;
      this.fctbOut.CharHeight = 12;
      this.fctbOut.CharWidth = 6;
      this.fctbOut.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOut.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOut.IsReplaceMode = false;
      this.fctbOut.Name = "fctbOut";
      this.fctbOut.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOut.ReadOnly = true;
      this.fctbOut.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOut.ShowLineNumbers = false;
      this.fctbOut.Zoom = 100;
      // 
      // tabpageInbound12
      // 
      this.tabpageInbound12.Controls.Add(this.fctbIn12);
      resources.ApplyResources(this.tabpageInbound12, "tabpageInbound12");
      this.tabpageInbound12.Name = "tabpageInbound12";
      this.tabpageInbound12.UseVisualStyleBackColor = true;
      // 
      // fctbIn12
      // 
      this.fctbIn12.AcceptsReturn = false;
      this.fctbIn12.AcceptsTab = false;
      this.fctbIn12.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn12, "fctbIn12");
      this.fctbIn12.BackBrush = null;
      this.fctbIn12.CharHeight = 12;
      this.fctbIn12.CharWidth = 6;
      this.fctbIn12.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn12.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn12.IsReplaceMode = false;
      this.fctbIn12.Name = "fctbIn12";
      this.fctbIn12.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn12.ReadOnly = true;
      this.fctbIn12.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn12.ShowLineNumbers = false;
      this.fctbIn12.Zoom = 100;
      // 
      // tabpageInbound11
      // 
      this.tabpageInbound11.Controls.Add(this.fctbIn11);
      resources.ApplyResources(this.tabpageInbound11, "tabpageInbound11");
      this.tabpageInbound11.Name = "tabpageInbound11";
      this.tabpageInbound11.UseVisualStyleBackColor = true;
      // 
      // fctbIn11
      // 
      this.fctbIn11.AcceptsReturn = false;
      this.fctbIn11.AcceptsTab = false;
      this.fctbIn11.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn11, "fctbIn11");
      this.fctbIn11.BackBrush = null;
      this.fctbIn11.CharHeight = 12;
      this.fctbIn11.CharWidth = 6;
      this.fctbIn11.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn11.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn11.IsReplaceMode = false;
      this.fctbIn11.Name = "fctbIn11";
      this.fctbIn11.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn11.ReadOnly = true;
      this.fctbIn11.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn11.ShowLineNumbers = false;
      this.fctbIn11.Zoom = 100;
      // 
      // tabpageInbound10
      // 
      this.tabpageInbound10.Controls.Add(this.fctbIn10);
      resources.ApplyResources(this.tabpageInbound10, "tabpageInbound10");
      this.tabpageInbound10.Name = "tabpageInbound10";
      this.tabpageInbound10.UseVisualStyleBackColor = true;
      // 
      // fctbIn10
      // 
      this.fctbIn10.AcceptsReturn = false;
      this.fctbIn10.AcceptsTab = false;
      this.fctbIn10.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn10, "fctbIn10");
      this.fctbIn10.BackBrush = null;
      this.fctbIn10.CharHeight = 12;
      this.fctbIn10.CharWidth = 6;
      this.fctbIn10.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn10.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn10.IsReplaceMode = false;
      this.fctbIn10.Name = "fctbIn10";
      this.fctbIn10.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn10.ReadOnly = true;
      this.fctbIn10.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn10.ShowLineNumbers = false;
      this.fctbIn10.Zoom = 100;
      // 
      // tabpageInbound9
      // 
      this.tabpageInbound9.Controls.Add(this.fctbIn9);
      resources.ApplyResources(this.tabpageInbound9, "tabpageInbound9");
      this.tabpageInbound9.Name = "tabpageInbound9";
      this.tabpageInbound9.UseVisualStyleBackColor = true;
      // 
      // fctbIn9
      // 
      this.fctbIn9.AcceptsReturn = false;
      this.fctbIn9.AcceptsTab = false;
      this.fctbIn9.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn9, "fctbIn9");
      this.fctbIn9.BackBrush = null;
      this.fctbIn9.CharHeight = 12;
      this.fctbIn9.CharWidth = 6;
      this.fctbIn9.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn9.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn9.IsReplaceMode = false;
      this.fctbIn9.Name = "fctbIn9";
      this.fctbIn9.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn9.ReadOnly = true;
      this.fctbIn9.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn9.ShowLineNumbers = false;
      this.fctbIn9.Zoom = 100;
      // 
      // tabpageInbound8
      // 
      this.tabpageInbound8.Controls.Add(this.fctbIn8);
      resources.ApplyResources(this.tabpageInbound8, "tabpageInbound8");
      this.tabpageInbound8.Name = "tabpageInbound8";
      this.tabpageInbound8.UseVisualStyleBackColor = true;
      // 
      // fctbIn8
      // 
      this.fctbIn8.AcceptsReturn = false;
      this.fctbIn8.AcceptsTab = false;
      this.fctbIn8.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn8, "fctbIn8");
      this.fctbIn8.BackBrush = null;
      this.fctbIn8.CharHeight = 12;
      this.fctbIn8.CharWidth = 6;
      this.fctbIn8.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn8.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn8.IsReplaceMode = false;
      this.fctbIn8.Name = "fctbIn8";
      this.fctbIn8.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn8.ReadOnly = true;
      this.fctbIn8.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn8.ShowLineNumbers = false;
      this.fctbIn8.Zoom = 100;
      // 
      // tabpageInbound7
      // 
      this.tabpageInbound7.Controls.Add(this.fctbIn7);
      resources.ApplyResources(this.tabpageInbound7, "tabpageInbound7");
      this.tabpageInbound7.Name = "tabpageInbound7";
      this.tabpageInbound7.UseVisualStyleBackColor = true;
      // 
      // fctbIn7
      // 
      this.fctbIn7.AcceptsReturn = false;
      this.fctbIn7.AcceptsTab = false;
      this.fctbIn7.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn7, "fctbIn7");
      this.fctbIn7.BackBrush = null;
      this.fctbIn7.CharHeight = 12;
      this.fctbIn7.CharWidth = 6;
      this.fctbIn7.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn7.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn7.IsReplaceMode = false;
      this.fctbIn7.Name = "fctbIn7";
      this.fctbIn7.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn7.ReadOnly = true;
      this.fctbIn7.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn7.ShowLineNumbers = false;
      this.fctbIn7.Zoom = 100;
      // 
      // tabpageInbound6
      // 
      this.tabpageInbound6.Controls.Add(this.fctbIn6);
      resources.ApplyResources(this.tabpageInbound6, "tabpageInbound6");
      this.tabpageInbound6.Name = "tabpageInbound6";
      this.tabpageInbound6.UseVisualStyleBackColor = true;
      // 
      // fctbIn6
      // 
      this.fctbIn6.AcceptsReturn = false;
      this.fctbIn6.AcceptsTab = false;
      this.fctbIn6.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn6, "fctbIn6");
      this.fctbIn6.BackBrush = null;
      this.fctbIn6.CharHeight = 12;
      this.fctbIn6.CharWidth = 6;
      this.fctbIn6.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn6.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn6.IsReplaceMode = false;
      this.fctbIn6.Name = "fctbIn6";
      this.fctbIn6.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn6.ReadOnly = true;
      this.fctbIn6.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn6.ShowLineNumbers = false;
      this.fctbIn6.Zoom = 100;
      // 
      // tabpageInbound5
      // 
      this.tabpageInbound5.Controls.Add(this.fctbIn5);
      resources.ApplyResources(this.tabpageInbound5, "tabpageInbound5");
      this.tabpageInbound5.Name = "tabpageInbound5";
      this.tabpageInbound5.UseVisualStyleBackColor = true;
      // 
      // fctbIn5
      // 
      this.fctbIn5.AcceptsReturn = false;
      this.fctbIn5.AcceptsTab = false;
      this.fctbIn5.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn5, "fctbIn5");
      this.fctbIn5.BackBrush = null;
      this.fctbIn5.CharHeight = 12;
      this.fctbIn5.CharWidth = 6;
      this.fctbIn5.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn5.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn5.IsReplaceMode = false;
      this.fctbIn5.Name = "fctbIn5";
      this.fctbIn5.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn5.ReadOnly = true;
      this.fctbIn5.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn5.ShowLineNumbers = false;
      this.fctbIn5.Zoom = 100;
      // 
      // tabpageInbound4
      // 
      this.tabpageInbound4.Controls.Add(this.fctbIn4);
      resources.ApplyResources(this.tabpageInbound4, "tabpageInbound4");
      this.tabpageInbound4.Name = "tabpageInbound4";
      this.tabpageInbound4.UseVisualStyleBackColor = true;
      // 
      // fctbIn4
      // 
      this.fctbIn4.AcceptsReturn = false;
      this.fctbIn4.AcceptsTab = false;
      this.fctbIn4.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn4, "fctbIn4");
      this.fctbIn4.BackBrush = null;
      this.fctbIn4.CharHeight = 12;
      this.fctbIn4.CharWidth = 6;
      this.fctbIn4.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn4.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn4.IsReplaceMode = false;
      this.fctbIn4.Name = "fctbIn4";
      this.fctbIn4.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn4.ReadOnly = true;
      this.fctbIn4.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn4.ShowLineNumbers = false;
      this.fctbIn4.Zoom = 100;
      // 
      // tabpageInbound3
      // 
      this.tabpageInbound3.Controls.Add(this.fctbIn3);
      resources.ApplyResources(this.tabpageInbound3, "tabpageInbound3");
      this.tabpageInbound3.Name = "tabpageInbound3";
      this.tabpageInbound3.UseVisualStyleBackColor = true;
      // 
      // fctbIn3
      // 
      this.fctbIn3.AcceptsReturn = false;
      this.fctbIn3.AcceptsTab = false;
      this.fctbIn3.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn3, "fctbIn3");
      this.fctbIn3.BackBrush = null;
      this.fctbIn3.CharHeight = 12;
      this.fctbIn3.CharWidth = 6;
      this.fctbIn3.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn3.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn3.IsReplaceMode = false;
      this.fctbIn3.Name = "fctbIn3";
      this.fctbIn3.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn3.ReadOnly = true;
      this.fctbIn3.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn3.ShowLineNumbers = false;
      this.fctbIn3.Zoom = 100;
      // 
      // tabpageInbound2
      // 
      this.tabpageInbound2.Controls.Add(this.fctbIn2);
      resources.ApplyResources(this.tabpageInbound2, "tabpageInbound2");
      this.tabpageInbound2.Name = "tabpageInbound2";
      this.tabpageInbound2.UseVisualStyleBackColor = true;
      // 
      // fctbIn2
      // 
      this.fctbIn2.AcceptsReturn = false;
      this.fctbIn2.AcceptsTab = false;
      this.fctbIn2.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn2, "fctbIn2");
      this.fctbIn2.BackBrush = null;
      this.fctbIn2.CharHeight = 12;
      this.fctbIn2.CharWidth = 6;
      this.fctbIn2.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn2.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn2.IsReplaceMode = false;
      this.fctbIn2.Name = "fctbIn2";
      this.fctbIn2.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn2.ReadOnly = true;
      this.fctbIn2.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn2.ShowLineNumbers = false;
      this.fctbIn2.Zoom = 100;
      // 
      // tabpageInbound1
      // 
      this.tabpageInbound1.Controls.Add(this.fctbIn1);
      resources.ApplyResources(this.tabpageInbound1, "tabpageInbound1");
      this.tabpageInbound1.Name = "tabpageInbound1";
      this.tabpageInbound1.UseVisualStyleBackColor = true;
      // 
      // fctbIn1
      // 
      this.fctbIn1.AcceptsReturn = false;
      this.fctbIn1.AcceptsTab = false;
      this.fctbIn1.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbIn1, "fctbIn1");
      this.fctbIn1.BackBrush = null;
      this.fctbIn1.CharHeight = 12;
      this.fctbIn1.CharWidth = 6;
      this.fctbIn1.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbIn1.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbIn1.IsReplaceMode = false;
      this.fctbIn1.Name = "fctbIn1";
      this.fctbIn1.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbIn1.ReadOnly = true;
      this.fctbIn1.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbIn1.ShowLineNumbers = false;
      this.fctbIn1.Zoom = 100;
      // 
      // tabpageSession
      // 
      resources.ApplyResources(this.tabpageSession, "tabpageSession");
      this.tabpageSession.Controls.Add(this.fctbSession);
      this.tabpageSession.Name = "tabpageSession";
      this.tabpageSession.UseVisualStyleBackColor = true;
      // 
      // fctbSession
      // 
      this.fctbSession.AcceptsReturn = false;
      this.fctbSession.AcceptsTab = false;
      this.fctbSession.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbSession, "fctbSession");
      this.fctbSession.BackBrush = null;
      this.fctbSession.CharHeight = 12;
      this.fctbSession.CharWidth = 6;
      this.fctbSession.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbSession.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbSession.IsReplaceMode = false;
      this.fctbSession.Name = "fctbSession";
      this.fctbSession.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbSession.ReadOnly = true;
      this.fctbSession.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbSession.ShowLineNumbers = false;
      this.fctbSession.Zoom = 100;
      // 
      // tabLog
      // 
      this.tabLog.ContextMenuStrip = this.mnuFctb;
      this.tabLog.Controls.Add(this.tabpageSession);
      this.tabLog.Controls.Add(this.tabpageInbound1);
      this.tabLog.Controls.Add(this.tabpageInbound2);
      this.tabLog.Controls.Add(this.tabpageInbound3);
      this.tabLog.Controls.Add(this.tabpageInbound4);
      this.tabLog.Controls.Add(this.tabpageInbound5);
      this.tabLog.Controls.Add(this.tabpageInbound6);
      this.tabLog.Controls.Add(this.tabpageInbound7);
      this.tabLog.Controls.Add(this.tabpageInbound8);
      this.tabLog.Controls.Add(this.tabpageInbound9);
      this.tabLog.Controls.Add(this.tabpageInbound10);
      this.tabLog.Controls.Add(this.tabpageInbound11);
      this.tabLog.Controls.Add(this.tabpageInbound12);
      this.tabLog.Controls.Add(this.tabpageOutQ);
      this.tabLog.Controls.Add(this.tabpageOutSend1);
      this.tabLog.Controls.Add(this.tabpageOutSend2);
      this.tabLog.Controls.Add(this.tabpageOutSend3);
      this.tabLog.Controls.Add(this.tabpageOutSend4);
      this.tabLog.Controls.Add(this.tabpageOutSend5);
      this.tabLog.Controls.Add(this.tabpageOutSend6);
      this.tabLog.Controls.Add(this.tabpageOutSend7);
      this.tabLog.Controls.Add(this.tabpageOutSend8);
      this.tabLog.Controls.Add(this.tabpageOutSend9);
      this.tabLog.Controls.Add(this.tabpageOutSend10);
      this.tabLog.Controls.Add(this.tabpageOutSend11);
      this.tabLog.Controls.Add(this.tabpageOutSend12);
      this.tabLog.Controls.Add(this.tabpagePreferences);
      this.tabLog.Controls.Add(this.tabpageAbout);
      resources.ApplyResources(this.tabLog, "tabLog");
      this.tabLog.Name = "tabLog";
      this.tabLog.SelectedIndex = 0;
      this.tabLog.SelectedIndexChanged += new System.EventHandler(this.tabLog_SelectedIndexChanged);
      // 
      // mnuFctb
      // 
      this.mnuFctb.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuFctbSelectAll,
            this.mnuFctbCopy,
            this.toolStripSeparator5,
            this.mnuFctbClearCurrent,
            this.mnuFctbClearAll,
            this.toolStripSeparator6,
            this.mnuFctbFontSmaller,
            this.mnuFctbFontBigger,
            this.toolStripSeparator7,
            this.mnuFctbMenuFind,
            this.mnuFctbMnuDownloadSession});
      this.mnuFctb.Name = "contextmenuFctb";
      resources.ApplyResources(this.mnuFctb, "mnuFctb");
      this.mnuFctb.Opening += new System.ComponentModel.CancelEventHandler(this.mnuFctb_Opening);
      // 
      // mnuFctbSelectAll
      // 
      this.mnuFctbSelectAll.Name = "mnuFctbSelectAll";
      resources.ApplyResources(this.mnuFctbSelectAll, "mnuFctbSelectAll");
      this.mnuFctbSelectAll.Click += new System.EventHandler(this.mnuFctbSelectAll_Click);
      // 
      // mnuFctbCopy
      // 
      this.mnuFctbCopy.Name = "mnuFctbCopy";
      resources.ApplyResources(this.mnuFctbCopy, "mnuFctbCopy");
      this.mnuFctbCopy.Click += new System.EventHandler(this.mnuFctbCopy_Click);
      // 
      // toolStripSeparator5
      // 
      this.toolStripSeparator5.Name = "toolStripSeparator5";
      resources.ApplyResources(this.toolStripSeparator5, "toolStripSeparator5");
      // 
      // mnuFctbClearCurrent
      // 
      this.mnuFctbClearCurrent.Name = "mnuFctbClearCurrent";
      resources.ApplyResources(this.mnuFctbClearCurrent, "mnuFctbClearCurrent");
      this.mnuFctbClearCurrent.Click += new System.EventHandler(this.mnuFctbClearCurrent_Click);
      // 
      // mnuFctbClearAll
      // 
      this.mnuFctbClearAll.Name = "mnuFctbClearAll";
      resources.ApplyResources(this.mnuFctbClearAll, "mnuFctbClearAll");
      this.mnuFctbClearAll.Click += new System.EventHandler(this.mnuFctbClearAll_Click);
      // 
      // toolStripSeparator6
      // 
      this.toolStripSeparator6.Name = "toolStripSeparator6";
      resources.ApplyResources(this.toolStripSeparator6, "toolStripSeparator6");
      // 
      // mnuFctbFontSmaller
      // 
      this.mnuFctbFontSmaller.Name = "mnuFctbFontSmaller";
      resources.ApplyResources(this.mnuFctbFontSmaller, "mnuFctbFontSmaller");
      this.mnuFctbFontSmaller.Click += new System.EventHandler(this.mnuFctbFontSmaller_Click);
      // 
      // mnuFctbFontBigger
      // 
      this.mnuFctbFontBigger.Name = "mnuFctbFontBigger";
      resources.ApplyResources(this.mnuFctbFontBigger, "mnuFctbFontBigger");
      this.mnuFctbFontBigger.Click += new System.EventHandler(this.mnuFctbFontBigger_Click);
      // 
      // toolStripSeparator7
      // 
      this.toolStripSeparator7.Name = "toolStripSeparator7";
      resources.ApplyResources(this.toolStripSeparator7, "toolStripSeparator7");
      // 
      // mnuFctbMenuFind
      // 
      this.mnuFctbMenuFind.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuFctbFind,
            this.mnuFctbFindPrevious,
            this.mnuFctbFindNext});
      this.mnuFctbMenuFind.Name = "mnuFctbMenuFind";
      resources.ApplyResources(this.mnuFctbMenuFind, "mnuFctbMenuFind");
      this.mnuFctbMenuFind.DropDownOpening += new System.EventHandler(this.mnuFctbMenuFind_DropDownOpening);
      // 
      // mnuFctbFind
      // 
      this.mnuFctbFind.Name = "mnuFctbFind";
      resources.ApplyResources(this.mnuFctbFind, "mnuFctbFind");
      this.mnuFctbFind.Click += new System.EventHandler(this.mnuFctbFind_Click);
      // 
      // mnuFctbFindPrevious
      // 
      this.mnuFctbFindPrevious.Name = "mnuFctbFindPrevious";
      resources.ApplyResources(this.mnuFctbFindPrevious, "mnuFctbFindPrevious");
      this.mnuFctbFindPrevious.Click += new System.EventHandler(this.mnuFctbFindPrevious_Click);
      // 
      // mnuFctbFindNext
      // 
      this.mnuFctbFindNext.Name = "mnuFctbFindNext";
      resources.ApplyResources(this.mnuFctbFindNext, "mnuFctbFindNext");
      this.mnuFctbFindNext.Click += new System.EventHandler(this.mnuFctbFindNext_Click);
      // 
      // mnuFctbMnuDownloadSession
      // 
      this.mnuFctbMnuDownloadSession.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuFctbSessionStart,
            this.mnuFctbSessionStop});
      this.mnuFctbMnuDownloadSession.Name = "mnuFctbMnuDownloadSession";
      resources.ApplyResources(this.mnuFctbMnuDownloadSession, "mnuFctbMnuDownloadSession");
      this.mnuFctbMnuDownloadSession.DropDownOpening += new System.EventHandler(this.mnuFctbMnuDownloadSession_DropDownOpening);
      // 
      // mnuFctbSessionStart
      // 
      this.mnuFctbSessionStart.Name = "mnuFctbSessionStart";
      resources.ApplyResources(this.mnuFctbSessionStart, "mnuFctbSessionStart");
      this.mnuFctbSessionStart.Click += new System.EventHandler(this.mnuFctbSessionStart_Click);
      // 
      // mnuFctbSessionStop
      // 
      this.mnuFctbSessionStop.Name = "mnuFctbSessionStop";
      resources.ApplyResources(this.mnuFctbSessionStop, "mnuFctbSessionStop");
      this.mnuFctbSessionStop.Click += new System.EventHandler(this.mnuFctbSessionStop_Click);
      // 
      // tabpageOutSend1
      // 
      this.tabpageOutSend1.Controls.Add(this.fctbOutS1);
      resources.ApplyResources(this.tabpageOutSend1, "tabpageOutSend1");
      this.tabpageOutSend1.Name = "tabpageOutSend1";
      this.tabpageOutSend1.UseVisualStyleBackColor = true;
      // 
      // fctbOutS1
      // 
      this.fctbOutS1.AcceptsReturn = false;
      this.fctbOutS1.AcceptsTab = false;
      this.fctbOutS1.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS1, "fctbOutS1");
      this.fctbOutS1.BackBrush = null;
      this.fctbOutS1.CharHeight = 12;
      this.fctbOutS1.CharWidth = 6;
      this.fctbOutS1.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS1.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS1.IsReplaceMode = false;
      this.fctbOutS1.Name = "fctbOutS1";
      this.fctbOutS1.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS1.ReadOnly = true;
      this.fctbOutS1.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS1.ShowLineNumbers = false;
      this.fctbOutS1.Zoom = 100;
      // 
      // tabpageOutSend2
      // 
      this.tabpageOutSend2.Controls.Add(this.fctbOutS2);
      resources.ApplyResources(this.tabpageOutSend2, "tabpageOutSend2");
      this.tabpageOutSend2.Name = "tabpageOutSend2";
      this.tabpageOutSend2.UseVisualStyleBackColor = true;
      // 
      // fctbOutS2
      // 
      this.fctbOutS2.AcceptsReturn = false;
      this.fctbOutS2.AcceptsTab = false;
      this.fctbOutS2.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS2, "fctbOutS2");
      this.fctbOutS2.BackBrush = null;
      this.fctbOutS2.CharHeight = 12;
      this.fctbOutS2.CharWidth = 6;
      this.fctbOutS2.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS2.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS2.IsReplaceMode = false;
      this.fctbOutS2.Name = "fctbOutS2";
      this.fctbOutS2.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS2.ReadOnly = true;
      this.fctbOutS2.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS2.ShowLineNumbers = false;
      this.fctbOutS2.Zoom = 100;
      // 
      // tabpageOutSend3
      // 
      this.tabpageOutSend3.Controls.Add(this.fctbOutS3);
      resources.ApplyResources(this.tabpageOutSend3, "tabpageOutSend3");
      this.tabpageOutSend3.Name = "tabpageOutSend3";
      this.tabpageOutSend3.UseVisualStyleBackColor = true;
      // 
      // fctbOutS3
      // 
      this.fctbOutS3.AcceptsReturn = false;
      this.fctbOutS3.AcceptsTab = false;
      this.fctbOutS3.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS3, "fctbOutS3");
      this.fctbOutS3.BackBrush = null;
      this.fctbOutS3.CharHeight = 12;
      this.fctbOutS3.CharWidth = 6;
      this.fctbOutS3.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS3.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS3.IsReplaceMode = false;
      this.fctbOutS3.Name = "fctbOutS3";
      this.fctbOutS3.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS3.ReadOnly = true;
      this.fctbOutS3.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS3.ShowLineNumbers = false;
      this.fctbOutS3.Zoom = 100;
      // 
      // tabpageOutSend4
      // 
      this.tabpageOutSend4.Controls.Add(this.fctbOutS4);
      resources.ApplyResources(this.tabpageOutSend4, "tabpageOutSend4");
      this.tabpageOutSend4.Name = "tabpageOutSend4";
      this.tabpageOutSend4.UseVisualStyleBackColor = true;
      // 
      // fctbOutS4
      // 
      this.fctbOutS4.AcceptsReturn = false;
      this.fctbOutS4.AcceptsTab = false;
      this.fctbOutS4.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS4, "fctbOutS4");
      this.fctbOutS4.BackBrush = null;
      this.fctbOutS4.CharHeight = 12;
      this.fctbOutS4.CharWidth = 6;
      this.fctbOutS4.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS4.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS4.IsReplaceMode = false;
      this.fctbOutS4.Name = "fctbOutS4";
      this.fctbOutS4.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS4.ReadOnly = true;
      this.fctbOutS4.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS4.ShowLineNumbers = false;
      this.fctbOutS4.Zoom = 100;
      // 
      // tabpageOutSend5
      // 
      this.tabpageOutSend5.Controls.Add(this.fctbOutS5);
      resources.ApplyResources(this.tabpageOutSend5, "tabpageOutSend5");
      this.tabpageOutSend5.Name = "tabpageOutSend5";
      this.tabpageOutSend5.UseVisualStyleBackColor = true;
      // 
      // fctbOutS5
      // 
      this.fctbOutS5.AcceptsReturn = false;
      this.fctbOutS5.AcceptsTab = false;
      this.fctbOutS5.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS5, "fctbOutS5");
      this.fctbOutS5.BackBrush = null;
      this.fctbOutS5.CharHeight = 12;
      this.fctbOutS5.CharWidth = 6;
      this.fctbOutS5.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS5.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS5.IsReplaceMode = false;
      this.fctbOutS5.Name = "fctbOutS5";
      this.fctbOutS5.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS5.ReadOnly = true;
      this.fctbOutS5.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS5.ShowLineNumbers = false;
      this.fctbOutS5.Zoom = 100;
      // 
      // tabpageOutSend6
      // 
      this.tabpageOutSend6.Controls.Add(this.fctbOutS6);
      resources.ApplyResources(this.tabpageOutSend6, "tabpageOutSend6");
      this.tabpageOutSend6.Name = "tabpageOutSend6";
      this.tabpageOutSend6.UseVisualStyleBackColor = true;
      // 
      // fctbOutS6
      // 
      this.fctbOutS6.AcceptsReturn = false;
      this.fctbOutS6.AcceptsTab = false;
      this.fctbOutS6.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS6, "fctbOutS6");
      this.fctbOutS6.BackBrush = null;
      this.fctbOutS6.CharHeight = 12;
      this.fctbOutS6.CharWidth = 6;
      this.fctbOutS6.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS6.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS6.IsReplaceMode = false;
      this.fctbOutS6.Name = "fctbOutS6";
      this.fctbOutS6.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS6.ReadOnly = true;
      this.fctbOutS6.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS6.ShowLineNumbers = false;
      this.fctbOutS6.Zoom = 100;
      // 
      // tabpageOutSend7
      // 
      this.tabpageOutSend7.Controls.Add(this.fctbOutS7);
      resources.ApplyResources(this.tabpageOutSend7, "tabpageOutSend7");
      this.tabpageOutSend7.Name = "tabpageOutSend7";
      this.tabpageOutSend7.UseVisualStyleBackColor = true;
      // 
      // fctbOutS7
      // 
      this.fctbOutS7.AcceptsReturn = false;
      this.fctbOutS7.AcceptsTab = false;
      this.fctbOutS7.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS7, "fctbOutS7");
      this.fctbOutS7.BackBrush = null;
      this.fctbOutS7.CharHeight = 12;
      this.fctbOutS7.CharWidth = 6;
      this.fctbOutS7.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS7.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS7.IsReplaceMode = false;
      this.fctbOutS7.Name = "fctbOutS7";
      this.fctbOutS7.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS7.ReadOnly = true;
      this.fctbOutS7.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS7.ShowLineNumbers = false;
      this.fctbOutS7.Zoom = 100;
      // 
      // tabpageOutSend8
      // 
      this.tabpageOutSend8.Controls.Add(this.fctbOutS8);
      resources.ApplyResources(this.tabpageOutSend8, "tabpageOutSend8");
      this.tabpageOutSend8.Name = "tabpageOutSend8";
      this.tabpageOutSend8.UseVisualStyleBackColor = true;
      // 
      // fctbOutS8
      // 
      this.fctbOutS8.AcceptsReturn = false;
      this.fctbOutS8.AcceptsTab = false;
      this.fctbOutS8.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS8, "fctbOutS8");
      this.fctbOutS8.BackBrush = null;
      this.fctbOutS8.CharHeight = 12;
      this.fctbOutS8.CharWidth = 6;
      this.fctbOutS8.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS8.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS8.IsReplaceMode = false;
      this.fctbOutS8.Name = "fctbOutS8";
      this.fctbOutS8.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS8.ReadOnly = true;
      this.fctbOutS8.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS8.ShowLineNumbers = false;
      this.fctbOutS8.Zoom = 100;
      // 
      // tabpageOutSend9
      // 
      this.tabpageOutSend9.Controls.Add(this.fctbOutS9);
      resources.ApplyResources(this.tabpageOutSend9, "tabpageOutSend9");
      this.tabpageOutSend9.Name = "tabpageOutSend9";
      this.tabpageOutSend9.UseVisualStyleBackColor = true;
      // 
      // fctbOutS9
      // 
      this.fctbOutS9.AcceptsReturn = false;
      this.fctbOutS9.AcceptsTab = false;
      this.fctbOutS9.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS9, "fctbOutS9");
      this.fctbOutS9.BackBrush = null;
      this.fctbOutS9.CharHeight = 12;
      this.fctbOutS9.CharWidth = 6;
      this.fctbOutS9.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS9.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS9.IsReplaceMode = false;
      this.fctbOutS9.Name = "fctbOutS9";
      this.fctbOutS9.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS9.ReadOnly = true;
      this.fctbOutS9.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS9.ShowLineNumbers = false;
      this.fctbOutS9.Zoom = 100;
      // 
      // tabpageOutSend10
      // 
      this.tabpageOutSend10.Controls.Add(this.fctbOutS10);
      resources.ApplyResources(this.tabpageOutSend10, "tabpageOutSend10");
      this.tabpageOutSend10.Name = "tabpageOutSend10";
      this.tabpageOutSend10.UseVisualStyleBackColor = true;
      // 
      // fctbOutS10
      // 
      this.fctbOutS10.AcceptsReturn = false;
      this.fctbOutS10.AcceptsTab = false;
      this.fctbOutS10.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS10, "fctbOutS10");
      this.fctbOutS10.BackBrush = null;
      this.fctbOutS10.CharHeight = 12;
      this.fctbOutS10.CharWidth = 6;
      this.fctbOutS10.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS10.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS10.IsReplaceMode = false;
      this.fctbOutS10.Name = "fctbOutS10";
      this.fctbOutS10.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS10.ReadOnly = true;
      this.fctbOutS10.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS10.ShowLineNumbers = false;
      this.fctbOutS10.Zoom = 100;
      // 
      // tabpageOutSend11
      // 
      this.tabpageOutSend11.Controls.Add(this.fctbOutS11);
      resources.ApplyResources(this.tabpageOutSend11, "tabpageOutSend11");
      this.tabpageOutSend11.Name = "tabpageOutSend11";
      this.tabpageOutSend11.UseVisualStyleBackColor = true;
      // 
      // fctbOutS11
      // 
      this.fctbOutS11.AcceptsReturn = false;
      this.fctbOutS11.AcceptsTab = false;
      this.fctbOutS11.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS11, "fctbOutS11");
      this.fctbOutS11.BackBrush = null;
      this.fctbOutS11.CharHeight = 12;
      this.fctbOutS11.CharWidth = 6;
      this.fctbOutS11.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS11.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS11.IsReplaceMode = false;
      this.fctbOutS11.Name = "fctbOutS11";
      this.fctbOutS11.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS11.ReadOnly = true;
      this.fctbOutS11.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS11.ShowLineNumbers = false;
      this.fctbOutS11.Zoom = 100;
      // 
      // tabpageOutSend12
      // 
      this.tabpageOutSend12.Controls.Add(this.fctbOutS12);
      resources.ApplyResources(this.tabpageOutSend12, "tabpageOutSend12");
      this.tabpageOutSend12.Name = "tabpageOutSend12";
      this.tabpageOutSend12.UseVisualStyleBackColor = true;
      // 
      // fctbOutS12
      // 
      this.fctbOutS12.AcceptsReturn = false;
      this.fctbOutS12.AcceptsTab = false;
      this.fctbOutS12.AutoCompleteBracketsList = new char[] { '(', ')', '{', '}', '[', ']', '"', '"', '\'', '\'' };
      resources.ApplyResources(this.fctbOutS12, "fctbOutS12");
      this.fctbOutS12.BackBrush = null;
      this.fctbOutS12.CharHeight = 12;
      this.fctbOutS12.CharWidth = 6;
      this.fctbOutS12.Cursor = System.Windows.Forms.Cursors.IBeam;
      this.fctbOutS12.DisabledColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))), ((int)(((byte)(180)))));
      this.fctbOutS12.IsReplaceMode = false;
      this.fctbOutS12.Name = "fctbOutS12";
      this.fctbOutS12.Paddings = new System.Windows.Forms.Padding(0);
      this.fctbOutS12.ReadOnly = true;
      this.fctbOutS12.SelectionColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(255)))));
      this.fctbOutS12.ShowLineNumbers = false;
      this.fctbOutS12.Zoom = 100;
      // 
      // timerCloseForLangChange
      // 
      this.timerCloseForLangChange.Tick += new System.EventHandler(this.timerCloseForLangChange_Tick);
      // 
      // timOutTab
      // 
      this.timOutTab.Enabled = true;
      this.timOutTab.Interval = 200;
      this.timOutTab.Tick += new System.EventHandler(this.timOutTab_Tick);
      // 
      // timStatusclock
      // 
      this.timStatusclock.Enabled = true;
      this.timStatusclock.Interval = 5000;
      this.timStatusclock.Tick += new System.EventHandler(this.timStatusclock_Tick);
      // 
      // menuShortcuts
      // 
      this.menuShortcuts.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.findToolStripMenuItem,
            this.contextMenuToolStripMenuItem});
      resources.ApplyResources(this.menuShortcuts, "menuShortcuts");
      this.menuShortcuts.Name = "menuShortcuts";
      // 
      // findToolStripMenuItem
      // 
      this.findToolStripMenuItem.Name = "findToolStripMenuItem";
      resources.ApplyResources(this.findToolStripMenuItem, "findToolStripMenuItem");
      this.findToolStripMenuItem.Click += new System.EventHandler(this.menuAccKeyAltF_Click);
      // 
      // contextMenuToolStripMenuItem
      // 
      this.contextMenuToolStripMenuItem.Name = "contextMenuToolStripMenuItem";
      resources.ApplyResources(this.contextMenuToolStripMenuItem, "contextMenuToolStripMenuItem");
      this.contextMenuToolStripMenuItem.Click += new System.EventHandler(this.menuAccKeyShiftF10_Click);
      // 
      // frmRemCtrl
      // 
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.tabLog);
      this.Controls.Add(this.toolBar);
      this.Controls.Add(this.statusStrip);
      this.Controls.Add(this.menuShortcuts);
      this.MainMenuStrip = this.menuShortcuts;
      this.Name = "frmRemCtrl";
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmRemCtrl_FormClosing);
      this.Load += new System.EventHandler(this.frmRemCtrl_Load);
      this.Shown += new System.EventHandler(this.frmRemCtrl_Shown);
      this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.frmRemCtrl_HelpRequested);
      this.Resize += new System.EventHandler(this.frmRemCtrl_Resize);
      this.statusStrip.ResumeLayout(false);
      this.statusStrip.PerformLayout();
      this.toolBar.ResumeLayout(false);
      this.toolBar.PerformLayout();
      this.contextmenuTaskbarIcon.ResumeLayout(false);
      this.tabpageAbout.ResumeLayout(false);
      this.tabpageAbout.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBelbedor)).EndInit();
      this.tabpagePreferences.ResumeLayout(false);
      this.tabpagePreferences.PerformLayout();
      this.groupPmgService.ResumeLayout(false);
      this.groupPmgService.PerformLayout();
      this.tabpageOutQ.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOut)).EndInit();
      this.tabpageInbound12.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn12)).EndInit();
      this.tabpageInbound11.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn11)).EndInit();
      this.tabpageInbound10.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn10)).EndInit();
      this.tabpageInbound9.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn9)).EndInit();
      this.tabpageInbound8.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn8)).EndInit();
      this.tabpageInbound7.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn7)).EndInit();
      this.tabpageInbound6.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn6)).EndInit();
      this.tabpageInbound5.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn5)).EndInit();
      this.tabpageInbound4.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn4)).EndInit();
      this.tabpageInbound3.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn3)).EndInit();
      this.tabpageInbound2.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn2)).EndInit();
      this.tabpageInbound1.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbIn1)).EndInit();
      this.tabpageSession.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbSession)).EndInit();
      this.tabLog.ResumeLayout(false);
      this.mnuFctb.ResumeLayout(false);
      this.tabpageOutSend1.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS1)).EndInit();
      this.tabpageOutSend2.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS2)).EndInit();
      this.tabpageOutSend3.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS3)).EndInit();
      this.tabpageOutSend4.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS4)).EndInit();
      this.tabpageOutSend5.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS5)).EndInit();
      this.tabpageOutSend6.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS6)).EndInit();
      this.tabpageOutSend7.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS7)).EndInit();
      this.tabpageOutSend8.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS8)).EndInit();
      this.tabpageOutSend9.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS9)).EndInit();
      this.tabpageOutSend10.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS10)).EndInit();
      this.tabpageOutSend11.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS11)).EndInit();
      this.tabpageOutSend12.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.fctbOutS12)).EndInit();
      this.menuShortcuts.ResumeLayout(false);
      this.menuShortcuts.PerformLayout();
      this.ResumeLayout(false);
      this.PerformLayout();

    }

    #endregion

    private System.Windows.Forms.StatusStrip statusStrip;
    private System.Windows.Forms.ToolStrip toolBar;
    private System.Windows.Forms.ToolStripButton toolcmdConnect;
    private System.Windows.Forms.ToolStripButton toolcmdDisconnect;
    private System.Windows.Forms.ToolStripStatusLabel statusstripHit;
    private System.Windows.Forms.ToolStripStatusLabel statusstripMsg;
    private System.Windows.Forms.ToolStripStatusLabel statusstripCountDown;
    private System.Windows.Forms.ToolStripStatusLabel statusstripDate;
    private System.Windows.Forms.ToolStripStatusLabel statusstripTime;
    private System.Windows.Forms.Timer timTick;
    private System.Windows.Forms.ImageList imageList;
    private System.Windows.Forms.NotifyIcon notifyIcon;
    private System.Windows.Forms.ToolTip toolTips;
    private System.Windows.Forms.Timer timerCloseForLangChange;
    private System.Windows.Forms.ToolStripTextBox toolstriptxtSearch;
    private System.Windows.Forms.ToolStripButton toolcmdSearch;
    private System.Windows.Forms.ToolStripButton toolcmdSearchPrev;
    private System.Windows.Forms.ToolStripButton toolcmdSearchNext;
    private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
    private System.Windows.Forms.ToolStripButton toolcmdHelp;
    private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
    private System.Windows.Forms.ToolStripLabel toollabelSearch;
    private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
    private System.Windows.Forms.TabPage tabpageAbout;
    private System.Windows.Forms.LinkLabel linklableFctb;
    private System.Windows.Forms.Label lbCopyrightNotic;
    private System.Windows.Forms.Label lbVersion;
    private System.Windows.Forms.TextBox txtEmailSupport;
    private System.Windows.Forms.LinkLabel linkHttpBelbedor;
    private System.Windows.Forms.PictureBox pictureBelbedor;
    private System.Windows.Forms.TabPage tabpagePreferences;
    private System.Windows.Forms.CheckBox chkNotifyIcon;
    private System.Windows.Forms.GroupBox groupPmgService;
    private System.Windows.Forms.Button cmdConnect;
    private System.Windows.Forms.TextBox txtPmgServiceIpAddr;
    private System.Windows.Forms.Label lbPmgServiceIpAddr;
    private System.Windows.Forms.TabPage tabpageOutQ;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOut;
    private System.Windows.Forms.TabPage tabpageInbound12;
    private System.Windows.Forms.TabPage tabpageInbound11;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn11;
    private System.Windows.Forms.TabPage tabpageInbound10;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn10;
    private System.Windows.Forms.TabPage tabpageInbound9;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn9;
    private System.Windows.Forms.TabPage tabpageInbound8;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn8;
    private System.Windows.Forms.TabPage tabpageInbound7;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn7;
    private System.Windows.Forms.TabPage tabpageInbound6;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn6;
    private System.Windows.Forms.TabPage tabpageInbound5;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn5;
    private System.Windows.Forms.TabPage tabpageInbound4;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn4;
    private System.Windows.Forms.TabPage tabpageInbound3;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn3;
    private System.Windows.Forms.TabPage tabpageInbound2;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn2;
    private System.Windows.Forms.TabPage tabpageInbound1;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn1;
    private System.Windows.Forms.TabPage tabpageSession;
    private FastColoredTextBoxNS.FastColoredTextBox fctbSession;
    private System.Windows.Forms.TabControl tabLog;
    private FastColoredTextBoxNS.FastColoredTextBox fctbIn12;
    private System.Windows.Forms.ContextMenuStrip mnuFctb;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbSelectAll;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbCopy;
    private System.Windows.Forms.ContextMenuStrip contextmenuTaskbarIcon;
    private System.Windows.Forms.ToolStripMenuItem mnutaskRestore;
    private System.Windows.Forms.ToolStripMenuItem mnutaskMinimize;
    private System.Windows.Forms.ToolStripSeparator toolStripSeparator4;
    private System.Windows.Forms.ToolStripMenuItem mnutaskExit;
    private System.Windows.Forms.CheckBox chkMinimizeInsteadOfExit;
    private System.Windows.Forms.ToolStripSeparator toolStripSeparator5;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbFontSmaller;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbFontBigger;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbClearCurrent;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbClearAll;
    private System.Windows.Forms.ToolStripSeparator toolStripSeparator6;
    private System.Windows.Forms.Timer timOutTab;
    private System.Windows.Forms.Timer timStatusclock;
    private System.Windows.Forms.CheckBox chkStartWithSession;
    private System.Windows.Forms.Label lbEmptyLocalhost;
    private System.Windows.Forms.MenuStrip menuShortcuts;
    private System.Windows.Forms.ToolStripMenuItem findToolStripMenuItem;
    private System.Windows.Forms.ToolStripMenuItem contextMenuToolStripMenuItem;
    private System.Windows.Forms.ToolStripSeparator toolStripSeparator7;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbMenuFind;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbFind;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbFindPrevious;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbFindNext;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbMnuDownloadSession;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbSessionStart;
    private System.Windows.Forms.ToolStripMenuItem mnuFctbSessionStop;
    private System.Windows.Forms.ComboBox cmbDisplayLanguage;
    private System.Windows.Forms.Label lbLanguage;
    private System.Windows.Forms.TabPage tabpageOutSend1;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS1;
    private System.Windows.Forms.TabPage tabpageOutSend2;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS2;
    private System.Windows.Forms.TabPage tabpageOutSend3;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS3;
    private System.Windows.Forms.TabPage tabpageOutSend4;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS4;
    private System.Windows.Forms.TabPage tabpageOutSend5;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS5;
    private System.Windows.Forms.TabPage tabpageOutSend6;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS6;
    private System.Windows.Forms.TabPage tabpageOutSend7;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS7;
    private System.Windows.Forms.TabPage tabpageOutSend8;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS8;
    private System.Windows.Forms.TabPage tabpageOutSend9;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS9;
    private System.Windows.Forms.TabPage tabpageOutSend10;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS10;
    private System.Windows.Forms.TabPage tabpageOutSend11;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS11;
    private System.Windows.Forms.TabPage tabpageOutSend12;
    private FastColoredTextBoxNS.FastColoredTextBox fctbOutS12;
  }
}
