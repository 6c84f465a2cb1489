namespace Lannetra.Config {
  partial class uctlServiceOptions {
    private System.ComponentModel.IContainer components;

    protected override void Dispose(bool disposing) {
      if (disposing && components != null) {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Component Designer generated code

    private void InitializeComponent() {
      this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlServiceOptions));
      this.numericPop3Tasks = new System.Windows.Forms.NumericUpDown();
      this.groupboxTemplates = new System.Windows.Forms.GroupBox();
      this.cmbResetStandardTemplates = new System.Windows.Forms.ComboBox();
      this.lbActivateTempatesLanguage = new System.Windows.Forms.Label();
      this.txtSendLogMsgFromAddress = new System.Windows.Forms.TextBox();
      this.lbSenderAddressInside = new System.Windows.Forms.Label();
      this.txtSenderBounceMsgs = new System.Windows.Forms.TextBox();
      this.lbGoodIdeaPostmaster = new System.Windows.Forms.Label();
      this.lbSenderForSystemMessages = new System.Windows.Forms.Label();
      this.uctlEditTemplate = new Lannetra.Config.Controls.uctlDragButton();
      this.lbTemplates = new System.Windows.Forms.Label();
      this.cmbTemplateToEdit = new System.Windows.Forms.ComboBox();
      this.groupboxTempFolder = new System.Windows.Forms.GroupBox();
      this.cmdChooseTemp = new System.Windows.Forms.Button();
      this.txtTempFolder = new System.Windows.Forms.TextBox();
      this.lbTemporaryExtension = new System.Windows.Forms.Label();
      this.radioThisFolder = new System.Windows.Forms.RadioButton();
      this.radioDefault = new System.Windows.Forms.RadioButton();
      this.tabServiceOptions = new System.Windows.Forms.TabControl();
      this.tabpageSchedule = new System.Windows.Forms.TabPage();
      this.lbSwitchTab1 = new System.Windows.Forms.Label();
      this.groupboxCoordination = new System.Windows.Forms.GroupBox();
      this.radioInOutQBoth = new System.Windows.Forms.RadioButton();
      this.radioOutQIndependent = new System.Windows.Forms.RadioButton();
      this.groupboxOutgoingSend = new System.Windows.Forms.GroupBox();
      this.lbOgNotEnabled = new System.Windows.Forms.Label();
      this.timepickOgPriHigh = new System.Windows.Forms.DateTimePicker();
      this.timepickOgPriNormal = new System.Windows.Forms.DateTimePicker();
      this.timepickOgPriLow = new System.Windows.Forms.DateTimePicker();
      this.cmbOgPriHigh = new System.Windows.Forms.ComboBox();
      this.cmbOgPriNormal = new System.Windows.Forms.ComboBox();
      this.cmbOgPriLow = new System.Windows.Forms.ComboBox();
      this.lbOgPriHigh = new System.Windows.Forms.Label();
      this.lbOgPriNormal = new System.Windows.Forms.Label();
      this.lbOgPriLow = new System.Windows.Forms.Label();
      this.groupboxCollectIncoming = new System.Windows.Forms.GroupBox();
      this.lb24hourFormat = new System.Windows.Forms.Label();
      this.timepickRetryInterval = new System.Windows.Forms.DateTimePicker();
      this.lbRetryInterval = new System.Windows.Forms.Label();
      this.lbRetryTimes = new System.Windows.Forms.Label();
      this.numericMaxRetries = new System.Windows.Forms.NumericUpDown();
      this.chkRetryAfterError = new System.Windows.Forms.CheckBox();
      this.lbBetweenAnd = new System.Windows.Forms.Label();
      this.timepickBetweenHi = new System.Windows.Forms.DateTimePicker();
      this.timepickBetweenLo = new System.Windows.Forms.DateTimePicker();
      this.timepickEvery = new System.Windows.Forms.DateTimePicker();
      this.lb00Interval = new System.Windows.Forms.Label();
      this.chkEveryBetween = new System.Windows.Forms.CheckBox();
      this.cmdStartDownloadSession = new System.Windows.Forms.Button();
      this.radioConnectManual = new System.Windows.Forms.RadioButton();
      this.radioConnectEvery = new System.Windows.Forms.RadioButton();
      this.tabpageIncomingMail = new System.Windows.Forms.TabPage();
      this.lbSwitchTab2 = new System.Windows.Forms.Label();
      this.lbPop3Tasks = new System.Windows.Forms.Label();
      this.tabpageLogging = new System.Windows.Forms.TabPage();
      this.lbSwitchTab3 = new System.Windows.Forms.Label();
      this.groupBox3 = new System.Windows.Forms.GroupBox();
      this.chkSessionLogToDisk = new System.Windows.Forms.CheckBox();
      this.numericErrThresholdPop3Connect = new System.Windows.Forms.NumericUpDown();
      this.lbErrorCountThreshold = new System.Windows.Forms.Label();
      this.chkSessionLogOnlyIfError = new System.Windows.Forms.CheckBox();
      this.txtSessionLog4Xtern = new System.Windows.Forms.TextBox();
      this.lbSessionLog4Remote = new System.Windows.Forms.Label();
      this.cmdListRecips4SessionLog = new System.Windows.Forms.Button();
      this.lbSessionLog4Local = new System.Windows.Forms.Label();
      this.groupBox2 = new System.Windows.Forms.GroupBox();
      this.chkLogOutgSubject = new System.Windows.Forms.CheckBox();
      this.chkLogOutgTo = new System.Windows.Forms.CheckBox();
      this.chkLogOutgFrom = new System.Windows.Forms.CheckBox();
      this.chkLogIncOrigIP = new System.Windows.Forms.CheckBox();
      this.chkLogIncSubject = new System.Windows.Forms.CheckBox();
      this.chkLogIncTo = new System.Windows.Forms.CheckBox();
      this.chkLogIncFrom = new System.Windows.Forms.CheckBox();
      this.chkLogOutgDoIt = new System.Windows.Forms.CheckBox();
      this.chkLogIncDoIt = new System.Windows.Forms.CheckBox();
      this.chkLogConn = new System.Windows.Forms.CheckBox();
      this.radioLogMonthly = new System.Windows.Forms.RadioButton();
      this.radioLogDaily = new System.Windows.Forms.RadioButton();
      this.lbCreateLogFiles = new System.Windows.Forms.Label();
      this.groupBox1 = new System.Windows.Forms.GroupBox();
      this.lbCriticalEvents = new System.Windows.Forms.Label();
      this.chkEventlogConnErr = new System.Windows.Forms.CheckBox();
      this.chkEventlogConnOK = new System.Windows.Forms.CheckBox();
      this.chkEventlogStartConn = new System.Windows.Forms.CheckBox();
      this.timDisconnectFromServ = new System.Windows.Forms.Timer(this.components);
      ((System.ComponentModel.ISupportInitialize)(this.numericPop3Tasks)).BeginInit();
      this.groupboxTemplates.SuspendLayout();
      this.groupboxTempFolder.SuspendLayout();
      this.tabServiceOptions.SuspendLayout();
      this.tabpageSchedule.SuspendLayout();
      this.groupboxCoordination.SuspendLayout();
      this.groupboxOutgoingSend.SuspendLayout();
      this.groupboxCollectIncoming.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.numericMaxRetries)).BeginInit();
      this.tabpageIncomingMail.SuspendLayout();
      this.tabpageLogging.SuspendLayout();
      this.groupBox3.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.numericErrThresholdPop3Connect)).BeginInit();
      this.groupBox2.SuspendLayout();
      this.groupBox1.SuspendLayout();
      this.SuspendLayout();
      // 
      // numericPop3Tasks
      // 
      this.numericPop3Tasks.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      resources.ApplyResources(this.numericPop3Tasks, "numericPop3Tasks");
      this.numericPop3Tasks.Maximum = new decimal(new int[] { 12, 0, 0, 0 });
      this.numericPop3Tasks.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
      this.numericPop3Tasks.Name = "numericPop3Tasks";
      this.numericPop3Tasks.Value = new decimal(new int[] { 1, 0, 0, 0 });
      this.numericPop3Tasks.ValueChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // groupboxTemplates
      // 
      resources.ApplyResources(this.groupboxTemplates, "groupboxTemplates");
      this.groupboxTemplates.Controls.Add(this.cmbResetStandardTemplates);
      this.groupboxTemplates.Controls.Add(this.lbActivateTempatesLanguage);
      this.groupboxTemplates.Controls.Add(this.txtSendLogMsgFromAddress);
      this.groupboxTemplates.Controls.Add(this.lbSenderAddressInside);
      this.groupboxTemplates.Controls.Add(this.txtSenderBounceMsgs);
      this.groupboxTemplates.Controls.Add(this.lbGoodIdeaPostmaster);
      this.groupboxTemplates.Controls.Add(this.lbSenderForSystemMessages);
      this.groupboxTemplates.Controls.Add(this.uctlEditTemplate);
      this.groupboxTemplates.Controls.Add(this.lbTemplates);
      this.groupboxTemplates.Controls.Add(this.cmbTemplateToEdit);
      this.groupboxTemplates.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupboxTemplates.Name = "groupboxTemplates";
      this.groupboxTemplates.TabStop = false;
      this.groupboxTemplates.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
      // 
      // cmbResetStandardTemplates
      // 
      resources.ApplyResources(this.cmbResetStandardTemplates, "cmbResetStandardTemplates");
      this.cmbResetStandardTemplates.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cmbResetStandardTemplates.FormattingEnabled = true;
      this.cmbResetStandardTemplates.Items.AddRange(new object[] { resources.GetString("cmbResetStandardTemplates.Items") });
      this.cmbResetStandardTemplates.Name = "cmbResetStandardTemplates";
      this.cmbResetStandardTemplates.SelectedIndexChanged += new System.EventHandler(this.cmbResetStandardTemplates_SelectedIndexChanged);
      // 
      // lbActivateTempatesLanguage
      // 
      resources.ApplyResources(this.lbActivateTempatesLanguage, "lbActivateTempatesLanguage");
      this.lbActivateTempatesLanguage.Name = "lbActivateTempatesLanguage";
      // 
      // txtSendLogMsgFromAddress
      // 
      resources.ApplyResources(this.txtSendLogMsgFromAddress, "txtSendLogMsgFromAddress");
      this.txtSendLogMsgFromAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.txtSendLogMsgFromAddress.Name = "txtSendLogMsgFromAddress";
      this.txtSendLogMsgFromAddress.TextChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // lbSenderAddressInside
      // 
      resources.ApplyResources(this.lbSenderAddressInside, "lbSenderAddressInside");
      this.lbSenderAddressInside.Name = "lbSenderAddressInside";
      // 
      // txtSenderBounceMsgs
      // 
      resources.ApplyResources(this.txtSenderBounceMsgs, "txtSenderBounceMsgs");
      this.txtSenderBounceMsgs.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.txtSenderBounceMsgs.Name = "txtSenderBounceMsgs";
      this.txtSenderBounceMsgs.TextChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // lbGoodIdeaPostmaster
      // 
      resources.ApplyResources(this.lbGoodIdeaPostmaster, "lbGoodIdeaPostmaster");
      this.lbGoodIdeaPostmaster.Name = "lbGoodIdeaPostmaster";
      // 
      // lbSenderForSystemMessages
      // 
      resources.ApplyResources(this.lbSenderForSystemMessages, "lbSenderForSystemMessages");
      this.lbSenderForSystemMessages.Name = "lbSenderForSystemMessages";
      // 
      // uctlEditTemplate
      // 
      resources.ApplyResources(this.uctlEditTemplate, "uctlEditTemplate");
      this.uctlEditTemplate.Name = "uctlEditTemplate";
      this.uctlEditTemplate.PfAlwaysUseTxtAssociation = false;
      this.uctlEditTemplate.PstrPathToFileToEdit = null;
      this.uctlEditTemplate.PstrToolTip = "To open this text in the editor of your choice, try to drag-and-drop this button to its window.";
      // 
      // lbTemplates
      // 
      resources.ApplyResources(this.lbTemplates, "lbTemplates");
      this.lbTemplates.Name = "lbTemplates";
      // 
      // cmbTemplateToEdit
      // 
      resources.ApplyResources(this.cmbTemplateToEdit, "cmbTemplateToEdit");
      this.cmbTemplateToEdit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cmbTemplateToEdit.FormattingEnabled = true;
      this.cmbTemplateToEdit.Name = "cmbTemplateToEdit";
      this.cmbTemplateToEdit.SelectedIndexChanged += new System.EventHandler(this.cmbTemplateToEdit_SelectedIndexChanged);
      // 
      // groupboxTempFolder
      // 
      resources.ApplyResources(this.groupboxTempFolder, "groupboxTempFolder");
      this.groupboxTempFolder.Controls.Add(this.cmdChooseTemp);
      this.groupboxTempFolder.Controls.Add(this.txtTempFolder);
      this.groupboxTempFolder.Controls.Add(this.lbTemporaryExtension);
      this.groupboxTempFolder.Controls.Add(this.radioThisFolder);
      this.groupboxTempFolder.Controls.Add(this.radioDefault);
      this.groupboxTempFolder.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupboxTempFolder.Name = "groupboxTempFolder";
      this.groupboxTempFolder.TabStop = false;
      this.groupboxTempFolder.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
      // 
      // cmdChooseTemp
      // 
      resources.ApplyResources(this.cmdChooseTemp, "cmdChooseTemp");
      this.cmdChooseTemp.Name = "cmdChooseTemp";
      this.cmdChooseTemp.UseVisualStyleBackColor = true;
      this.cmdChooseTemp.Click += new System.EventHandler(this.cmdChooseTemp_Click);
      // 
      // txtTempFolder
      // 
      resources.ApplyResources(this.txtTempFolder, "txtTempFolder");
      this.txtTempFolder.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
      this.txtTempFolder.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories;
      this.txtTempFolder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.txtTempFolder.Name = "txtTempFolder";
      this.txtTempFolder.TextChanged += new System.EventHandler(this.txtTempFolder_TextChanged);
      // 
      // lbTemporaryExtension
      // 
      resources.ApplyResources(this.lbTemporaryExtension, "lbTemporaryExtension");
      this.lbTemporaryExtension.Name = "lbTemporaryExtension";
      // 
      // radioThisFolder
      // 
      resources.ApplyResources(this.radioThisFolder, "radioThisFolder");
      this.radioThisFolder.Name = "radioThisFolder";
      this.radioThisFolder.TabStop = true;
      this.radioThisFolder.UseVisualStyleBackColor = true;
      this.radioThisFolder.CheckedChanged += new System.EventHandler(this.radioThisFolder_CheckedChanged);
      // 
      // radioDefault
      // 
      resources.ApplyResources(this.radioDefault, "radioDefault");
      this.radioDefault.Name = "radioDefault";
      this.radioDefault.TabStop = true;
      this.radioDefault.UseVisualStyleBackColor = true;
      this.radioDefault.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // tabServiceOptions
      // 
      resources.ApplyResources(this.tabServiceOptions, "tabServiceOptions");
      this.tabServiceOptions.Controls.Add(this.tabpageSchedule);
      this.tabServiceOptions.Controls.Add(this.tabpageIncomingMail);
      this.tabServiceOptions.Controls.Add(this.tabpageLogging);
      this.tabServiceOptions.Name = "tabServiceOptions";
      this.tabServiceOptions.SelectedIndex = 0;
      this.tabServiceOptions.DrawItem += new System.Windows.Forms.DrawItemEventHandler(this.tabServiceOptions_DrawItem);
      this.tabServiceOptions.SelectedIndexChanged += new System.EventHandler(this.tabServiceOptions_SelectedIndexChanged);
      // 
      // tabpageSchedule
      // 
      this.tabpageSchedule.BackColor = System.Drawing.Color.White;
      this.tabpageSchedule.Controls.Add(this.lbSwitchTab1);
      this.tabpageSchedule.Controls.Add(this.groupboxCoordination);
      this.tabpageSchedule.Controls.Add(this.groupboxOutgoingSend);
      this.tabpageSchedule.Controls.Add(this.groupboxCollectIncoming);
      resources.ApplyResources(this.tabpageSchedule, "tabpageSchedule");
      this.tabpageSchedule.Name = "tabpageSchedule";
      // 
      // lbSwitchTab1
      // 
      this.lbSwitchTab1.BackColor = System.Drawing.Color.Transparent;
      resources.ApplyResources(this.lbSwitchTab1, "lbSwitchTab1");
      this.lbSwitchTab1.Name = "lbSwitchTab1";
      // 
      // groupboxCoordination
      // 
      resources.ApplyResources(this.groupboxCoordination, "groupboxCoordination");
      this.groupboxCoordination.Controls.Add(this.radioInOutQBoth);
      this.groupboxCoordination.Controls.Add(this.radioOutQIndependent);
      this.groupboxCoordination.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupboxCoordination.Name = "groupboxCoordination";
      this.groupboxCoordination.TabStop = false;
      this.groupboxCoordination.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
      // 
      // radioInOutQBoth
      // 
      resources.ApplyResources(this.radioInOutQBoth, "radioInOutQBoth");
      this.radioInOutQBoth.Name = "radioInOutQBoth";
      this.radioInOutQBoth.TabStop = true;
      this.radioInOutQBoth.UseVisualStyleBackColor = true;
      this.radioInOutQBoth.CheckedChanged += new System.EventHandler(this.radioSequence_CheckedChanged);
      // 
      // radioOutQIndependent
      // 
      resources.ApplyResources(this.radioOutQIndependent, "radioOutQIndependent");
      this.radioOutQIndependent.Name = "radioOutQIndependent";
      this.radioOutQIndependent.TabStop = true;
      this.radioOutQIndependent.UseVisualStyleBackColor = true;
      this.radioOutQIndependent.CheckedChanged += new System.EventHandler(this.radioSequence_CheckedChanged);
      // 
      // groupboxOutgoingSend
      // 
      resources.ApplyResources(this.groupboxOutgoingSend, "groupboxOutgoingSend");
      this.groupboxOutgoingSend.Controls.Add(this.lbOgNotEnabled);
      this.groupboxOutgoingSend.Controls.Add(this.timepickOgPriHigh);
      this.groupboxOutgoingSend.Controls.Add(this.timepickOgPriNormal);
      this.groupboxOutgoingSend.Controls.Add(this.timepickOgPriLow);
      this.groupboxOutgoingSend.Controls.Add(this.cmbOgPriHigh);
      this.groupboxOutgoingSend.Controls.Add(this.cmbOgPriNormal);
      this.groupboxOutgoingSend.Controls.Add(this.cmbOgPriLow);
      this.groupboxOutgoingSend.Controls.Add(this.lbOgPriHigh);
      this.groupboxOutgoingSend.Controls.Add(this.lbOgPriNormal);
      this.groupboxOutgoingSend.Controls.Add(this.lbOgPriLow);
      this.groupboxOutgoingSend.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupboxOutgoingSend.Name = "groupboxOutgoingSend";
      this.groupboxOutgoingSend.TabStop = false;
      this.groupboxOutgoingSend.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
      // 
      // lbOgNotEnabled
      // 
      resources.ApplyResources(this.lbOgNotEnabled, "lbOgNotEnabled");
      this.lbOgNotEnabled.Name = "lbOgNotEnabled";
      // 
      // timepickOgPriHigh
      // 
      resources.ApplyResources(this.timepickOgPriHigh, "timepickOgPriHigh");
      this.timepickOgPriHigh.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
      this.timepickOgPriHigh.Name = "timepickOgPriHigh";
      this.timepickOgPriHigh.ShowUpDown = true;
      this.timepickOgPriHigh.ValueChanged += new System.EventHandler(this.timepickOgPriHigh_ValueChanged);
      // 
      // timepickOgPriNormal
      // 
      resources.ApplyResources(this.timepickOgPriNormal, "timepickOgPriNormal");
      this.timepickOgPriNormal.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
      this.timepickOgPriNormal.Name = "timepickOgPriNormal";
      this.timepickOgPriNormal.ShowUpDown = true;
      this.timepickOgPriNormal.ValueChanged += new System.EventHandler(this.timepickOgPriNormal_ValueChanged);
      // 
      // timepickOgPriLow
      // 
      resources.ApplyResources(this.timepickOgPriLow, "timepickOgPriLow");
      this.timepickOgPriLow.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
      this.timepickOgPriLow.Name = "timepickOgPriLow";
      this.timepickOgPriLow.ShowUpDown = true;
      this.timepickOgPriLow.ValueChanged += new System.EventHandler(this.timepickOgPriLow_ValueChanged);
      // 
      // cmbOgPriHigh
      // 
      this.cmbOgPriHigh.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      resources.ApplyResources(this.cmbOgPriHigh, "cmbOgPriHigh");
      this.cmbOgPriHigh.FormattingEnabled = true;
      this.cmbOgPriHigh.Name = "cmbOgPriHigh";
      this.cmbOgPriHigh.SelectedIndexChanged += new System.EventHandler(this.cmbOgPriHigh_SelectedIndexChanged);
      // 
      // cmbOgPriNormal
      // 
      this.cmbOgPriNormal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      resources.ApplyResources(this.cmbOgPriNormal, "cmbOgPriNormal");
      this.cmbOgPriNormal.FormattingEnabled = true;
      this.cmbOgPriNormal.Name = "cmbOgPriNormal";
      this.cmbOgPriNormal.SelectedIndexChanged += new System.EventHandler(this.cmbOgPriNormal_SelectedIndexChanged);
      // 
      // cmbOgPriLow
      // 
      this.cmbOgPriLow.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      resources.ApplyResources(this.cmbOgPriLow, "cmbOgPriLow");
      this.cmbOgPriLow.FormattingEnabled = true;
      this.cmbOgPriLow.Name = "cmbOgPriLow";
      this.cmbOgPriLow.SelectedIndexChanged += new System.EventHandler(this.cmbOgPriLow_SelectedIndexChanged);
      // 
      // lbOgPriHigh
      // 
      resources.ApplyResources(this.lbOgPriHigh, "lbOgPriHigh");
      this.lbOgPriHigh.Name = "lbOgPriHigh";
      // 
      // lbOgPriNormal
      // 
      resources.ApplyResources(this.lbOgPriNormal, "lbOgPriNormal");
      this.lbOgPriNormal.Name = "lbOgPriNormal";
      // 
      // lbOgPriLow
      // 
      resources.ApplyResources(this.lbOgPriLow, "lbOgPriLow");
      this.lbOgPriLow.Name = "lbOgPriLow";
      // 
      // groupboxCollectIncoming
      // 
      resources.ApplyResources(this.groupboxCollectIncoming, "groupboxCollectIncoming");
      this.groupboxCollectIncoming.Controls.Add(this.lb24hourFormat);
      this.groupboxCollectIncoming.Controls.Add(this.timepickRetryInterval);
      this.groupboxCollectIncoming.Controls.Add(this.lbRetryInterval);
      this.groupboxCollectIncoming.Controls.Add(this.lbRetryTimes);
      this.groupboxCollectIncoming.Controls.Add(this.numericMaxRetries);
      this.groupboxCollectIncoming.Controls.Add(this.chkRetryAfterError);
      this.groupboxCollectIncoming.Controls.Add(this.lbBetweenAnd);
      this.groupboxCollectIncoming.Controls.Add(this.timepickBetweenHi);
      this.groupboxCollectIncoming.Controls.Add(this.timepickBetweenLo);
      this.groupboxCollectIncoming.Controls.Add(this.timepickEvery);
      this.groupboxCollectIncoming.Controls.Add(this.lb00Interval);
      this.groupboxCollectIncoming.Controls.Add(this.chkEveryBetween);
      this.groupboxCollectIncoming.Controls.Add(this.cmdStartDownloadSession);
      this.groupboxCollectIncoming.Controls.Add(this.radioConnectManual);
      this.groupboxCollectIncoming.Controls.Add(this.radioConnectEvery);
      this.groupboxCollectIncoming.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupboxCollectIncoming.Name = "groupboxCollectIncoming";
      this.groupboxCollectIncoming.TabStop = false;
      this.groupboxCollectIncoming.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
      // 
      // lb24hourFormat
      // 
      resources.ApplyResources(this.lb24hourFormat, "lb24hourFormat");
      this.lb24hourFormat.Name = "lb24hourFormat";
      // 
      // timepickRetryInterval
      // 
      resources.ApplyResources(this.timepickRetryInterval, "timepickRetryInterval");
      this.timepickRetryInterval.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
      this.timepickRetryInterval.Name = "timepickRetryInterval";
      this.timepickRetryInterval.ShowUpDown = true;
      this.timepickRetryInterval.ValueChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // lbRetryInterval
      // 
      resources.ApplyResources(this.lbRetryInterval, "lbRetryInterval");
      this.lbRetryInterval.Name = "lbRetryInterval";
      // 
      // lbRetryTimes
      // 
      resources.ApplyResources(this.lbRetryTimes, "lbRetryTimes");
      this.lbRetryTimes.Name = "lbRetryTimes";
      // 
      // numericMaxRetries
      // 
      resources.ApplyResources(this.numericMaxRetries, "numericMaxRetries");
      this.numericMaxRetries.Maximum = new decimal(new int[] { 3, 0, 0, 0 });
      this.numericMaxRetries.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
      this.numericMaxRetries.Name = "numericMaxRetries";
      this.numericMaxRetries.Value = new decimal(new int[] { 1, 0, 0, 0 });
      this.numericMaxRetries.ValueChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkRetryAfterError
      // 
      resources.ApplyResources(this.chkRetryAfterError, "chkRetryAfterError");
      this.chkRetryAfterError.Name = "chkRetryAfterError";
      this.chkRetryAfterError.UseVisualStyleBackColor = true;
      this.chkRetryAfterError.CheckedChanged += new System.EventHandler(this.chkRetryAfterError_CheckedChanged);
      this.chkRetryAfterError.EnabledChanged += new System.EventHandler(this.chkRetryAfterError_CheckedChanged);
      // 
      // lbBetweenAnd
      // 
      resources.ApplyResources(this.lbBetweenAnd, "lbBetweenAnd");
      this.lbBetweenAnd.Name = "lbBetweenAnd";
      // 
      // timepickBetweenHi
      // 
      resources.ApplyResources(this.timepickBetweenHi, "timepickBetweenHi");
      this.timepickBetweenHi.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
      this.timepickBetweenHi.Name = "timepickBetweenHi";
      this.timepickBetweenHi.ShowUpDown = true;
      this.timepickBetweenHi.ValueChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // timepickBetweenLo
      // 
      resources.ApplyResources(this.timepickBetweenLo, "timepickBetweenLo");
      this.timepickBetweenLo.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
      this.timepickBetweenLo.Name = "timepickBetweenLo";
      this.timepickBetweenLo.ShowUpDown = true;
      this.timepickBetweenLo.ValueChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // timepickEvery
      // 
      resources.ApplyResources(this.timepickEvery, "timepickEvery");
      this.timepickEvery.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
      this.timepickEvery.Name = "timepickEvery";
      this.timepickEvery.ShowUpDown = true;
      this.timepickEvery.ValueChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // lb00Interval
      // 
      resources.ApplyResources(this.lb00Interval, "lb00Interval");
      this.lb00Interval.Name = "lb00Interval";
      // 
      // chkEveryBetween
      // 
      resources.ApplyResources(this.chkEveryBetween, "chkEveryBetween");
      this.chkEveryBetween.Name = "chkEveryBetween";
      this.chkEveryBetween.UseVisualStyleBackColor = true;
      this.chkEveryBetween.CheckedChanged += new System.EventHandler(this.chkEveryBetween_CheckedChanged);
      this.chkEveryBetween.EnabledChanged += new System.EventHandler(this.chkEveryBetween_CheckedChanged);
      // 
      // cmdStartDownloadSession
      // 
      resources.ApplyResources(this.cmdStartDownloadSession, "cmdStartDownloadSession");
      this.cmdStartDownloadSession.Name = "cmdStartDownloadSession";
      this.cmdStartDownloadSession.UseVisualStyleBackColor = true;
      this.cmdStartDownloadSession.Click += new System.EventHandler(this.cmdStartDownloadSession_Click);
      // 
      // radioConnectManual
      // 
      resources.ApplyResources(this.radioConnectManual, "radioConnectManual");
      this.radioConnectManual.Name = "radioConnectManual";
      this.radioConnectManual.TabStop = true;
      this.radioConnectManual.UseVisualStyleBackColor = true;
      this.radioConnectManual.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // radioConnectEvery
      // 
      resources.ApplyResources(this.radioConnectEvery, "radioConnectEvery");
      this.radioConnectEvery.Name = "radioConnectEvery";
      this.radioConnectEvery.TabStop = true;
      this.radioConnectEvery.UseVisualStyleBackColor = true;
      this.radioConnectEvery.CheckedChanged += new System.EventHandler(this.radioConnectEvery_CheckedChanged);
      // 
      // tabpageIncomingMail
      // 
      this.tabpageIncomingMail.BackColor = System.Drawing.Color.White;
      this.tabpageIncomingMail.Controls.Add(this.lbSwitchTab2);
      this.tabpageIncomingMail.Controls.Add(this.lbPop3Tasks);
      this.tabpageIncomingMail.Controls.Add(this.numericPop3Tasks);
      this.tabpageIncomingMail.Controls.Add(this.groupboxTempFolder);
      this.tabpageIncomingMail.Controls.Add(this.groupboxTemplates);
      resources.ApplyResources(this.tabpageIncomingMail, "tabpageIncomingMail");
      this.tabpageIncomingMail.Name = "tabpageIncomingMail";
      // 
      // lbSwitchTab2
      // 
      this.lbSwitchTab2.BackColor = System.Drawing.Color.Transparent;
      resources.ApplyResources(this.lbSwitchTab2, "lbSwitchTab2");
      this.lbSwitchTab2.Name = "lbSwitchTab2";
      // 
      // lbPop3Tasks
      // 
      resources.ApplyResources(this.lbPop3Tasks, "lbPop3Tasks");
      this.lbPop3Tasks.Name = "lbPop3Tasks";
      // 
      // tabpageLogging
      // 
      this.tabpageLogging.BackColor = System.Drawing.Color.White;
      this.tabpageLogging.Controls.Add(this.lbSwitchTab3);
      this.tabpageLogging.Controls.Add(this.groupBox3);
      this.tabpageLogging.Controls.Add(this.groupBox2);
      this.tabpageLogging.Controls.Add(this.groupBox1);
      resources.ApplyResources(this.tabpageLogging, "tabpageLogging");
      this.tabpageLogging.Name = "tabpageLogging";
      // 
      // lbSwitchTab3
      // 
      this.lbSwitchTab3.BackColor = System.Drawing.Color.Transparent;
      resources.ApplyResources(this.lbSwitchTab3, "lbSwitchTab3");
      this.lbSwitchTab3.Name = "lbSwitchTab3";
      // 
      // groupBox3
      // 
      resources.ApplyResources(this.groupBox3, "groupBox3");
      this.groupBox3.Controls.Add(this.chkSessionLogToDisk);
      this.groupBox3.Controls.Add(this.numericErrThresholdPop3Connect);
      this.groupBox3.Controls.Add(this.lbErrorCountThreshold);
      this.groupBox3.Controls.Add(this.chkSessionLogOnlyIfError);
      this.groupBox3.Controls.Add(this.txtSessionLog4Xtern);
      this.groupBox3.Controls.Add(this.lbSessionLog4Remote);
      this.groupBox3.Controls.Add(this.cmdListRecips4SessionLog);
      this.groupBox3.Controls.Add(this.lbSessionLog4Local);
      this.groupBox3.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupBox3.Name = "groupBox3";
      this.groupBox3.TabStop = false;
      this.groupBox3.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
      // 
      // chkSessionLogToDisk
      // 
      resources.ApplyResources(this.chkSessionLogToDisk, "chkSessionLogToDisk");
      this.chkSessionLogToDisk.Name = "chkSessionLogToDisk";
      this.chkSessionLogToDisk.UseVisualStyleBackColor = true;
      this.chkSessionLogToDisk.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // numericErrThresholdPop3Connect
      // 
      this.numericErrThresholdPop3Connect.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      resources.ApplyResources(this.numericErrThresholdPop3Connect, "numericErrThresholdPop3Connect");
      this.numericErrThresholdPop3Connect.Maximum = new decimal(new int[] { 10, 0, 0, 0 });
      this.numericErrThresholdPop3Connect.Name = "numericErrThresholdPop3Connect";
      this.numericErrThresholdPop3Connect.ValueChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // lbErrorCountThreshold
      // 
      resources.ApplyResources(this.lbErrorCountThreshold, "lbErrorCountThreshold");
      this.lbErrorCountThreshold.Name = "lbErrorCountThreshold";
      // 
      // chkSessionLogOnlyIfError
      // 
      resources.ApplyResources(this.chkSessionLogOnlyIfError, "chkSessionLogOnlyIfError");
      this.chkSessionLogOnlyIfError.Name = "chkSessionLogOnlyIfError";
      this.chkSessionLogOnlyIfError.UseVisualStyleBackColor = true;
      this.chkSessionLogOnlyIfError.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // txtSessionLog4Xtern
      // 
      resources.ApplyResources(this.txtSessionLog4Xtern, "txtSessionLog4Xtern");
      this.txtSessionLog4Xtern.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.txtSessionLog4Xtern.Name = "txtSessionLog4Xtern";
      this.txtSessionLog4Xtern.TextChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // lbSessionLog4Remote
      // 
      resources.ApplyResources(this.lbSessionLog4Remote, "lbSessionLog4Remote");
      this.lbSessionLog4Remote.Name = "lbSessionLog4Remote";
      // 
      // cmdListRecips4SessionLog
      // 
      resources.ApplyResources(this.cmdListRecips4SessionLog, "cmdListRecips4SessionLog");
      this.cmdListRecips4SessionLog.Name = "cmdListRecips4SessionLog";
      this.cmdListRecips4SessionLog.UseVisualStyleBackColor = true;
      this.cmdListRecips4SessionLog.Click += new System.EventHandler(this.cmdListRecips4SessionLog_Click);
      // 
      // lbSessionLog4Local
      // 
      resources.ApplyResources(this.lbSessionLog4Local, "lbSessionLog4Local");
      this.lbSessionLog4Local.Name = "lbSessionLog4Local";
      // 
      // groupBox2
      // 
      resources.ApplyResources(this.groupBox2, "groupBox2");
      this.groupBox2.Controls.Add(this.chkLogOutgSubject);
      this.groupBox2.Controls.Add(this.chkLogOutgTo);
      this.groupBox2.Controls.Add(this.chkLogOutgFrom);
      this.groupBox2.Controls.Add(this.chkLogIncOrigIP);
      this.groupBox2.Controls.Add(this.chkLogIncSubject);
      this.groupBox2.Controls.Add(this.chkLogIncTo);
      this.groupBox2.Controls.Add(this.chkLogIncFrom);
      this.groupBox2.Controls.Add(this.chkLogOutgDoIt);
      this.groupBox2.Controls.Add(this.chkLogIncDoIt);
      this.groupBox2.Controls.Add(this.chkLogConn);
      this.groupBox2.Controls.Add(this.radioLogMonthly);
      this.groupBox2.Controls.Add(this.radioLogDaily);
      this.groupBox2.Controls.Add(this.lbCreateLogFiles);
      this.groupBox2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupBox2.Name = "groupBox2";
      this.groupBox2.TabStop = false;
      this.groupBox2.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
      // 
      // chkLogOutgSubject
      // 
      resources.ApplyResources(this.chkLogOutgSubject, "chkLogOutgSubject");
      this.chkLogOutgSubject.Name = "chkLogOutgSubject";
      this.chkLogOutgSubject.UseVisualStyleBackColor = true;
      this.chkLogOutgSubject.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkLogOutgTo
      // 
      resources.ApplyResources(this.chkLogOutgTo, "chkLogOutgTo");
      this.chkLogOutgTo.Name = "chkLogOutgTo";
      this.chkLogOutgTo.UseVisualStyleBackColor = true;
      this.chkLogOutgTo.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkLogOutgFrom
      // 
      resources.ApplyResources(this.chkLogOutgFrom, "chkLogOutgFrom");
      this.chkLogOutgFrom.Name = "chkLogOutgFrom";
      this.chkLogOutgFrom.UseVisualStyleBackColor = true;
      this.chkLogOutgFrom.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkLogIncOrigIP
      // 
      resources.ApplyResources(this.chkLogIncOrigIP, "chkLogIncOrigIP");
      this.chkLogIncOrigIP.Name = "chkLogIncOrigIP";
      this.chkLogIncOrigIP.UseVisualStyleBackColor = true;
      this.chkLogIncOrigIP.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkLogIncSubject
      // 
      resources.ApplyResources(this.chkLogIncSubject, "chkLogIncSubject");
      this.chkLogIncSubject.Name = "chkLogIncSubject";
      this.chkLogIncSubject.UseVisualStyleBackColor = true;
      this.chkLogIncSubject.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkLogIncTo
      // 
      resources.ApplyResources(this.chkLogIncTo, "chkLogIncTo");
      this.chkLogIncTo.Name = "chkLogIncTo";
      this.chkLogIncTo.UseVisualStyleBackColor = true;
      this.chkLogIncTo.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkLogIncFrom
      // 
      resources.ApplyResources(this.chkLogIncFrom, "chkLogIncFrom");
      this.chkLogIncFrom.Name = "chkLogIncFrom";
      this.chkLogIncFrom.UseVisualStyleBackColor = true;
      this.chkLogIncFrom.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkLogOutgDoIt
      // 
      resources.ApplyResources(this.chkLogOutgDoIt, "chkLogOutgDoIt");
      this.chkLogOutgDoIt.Name = "chkLogOutgDoIt";
      this.chkLogOutgDoIt.UseVisualStyleBackColor = true;
      this.chkLogOutgDoIt.CheckedChanged += new System.EventHandler(this.chkLogOutgDoIt_CheckedChanged);
      // 
      // chkLogIncDoIt
      // 
      resources.ApplyResources(this.chkLogIncDoIt, "chkLogIncDoIt");
      this.chkLogIncDoIt.Name = "chkLogIncDoIt";
      this.chkLogIncDoIt.UseVisualStyleBackColor = true;
      this.chkLogIncDoIt.CheckedChanged += new System.EventHandler(this.chkLogIncDoIt_CheckedChanged);
      // 
      // chkLogConn
      // 
      resources.ApplyResources(this.chkLogConn, "chkLogConn");
      this.chkLogConn.Name = "chkLogConn";
      this.chkLogConn.UseVisualStyleBackColor = true;
      this.chkLogConn.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // radioLogMonthly
      // 
      resources.ApplyResources(this.radioLogMonthly, "radioLogMonthly");
      this.radioLogMonthly.Name = "radioLogMonthly";
      this.radioLogMonthly.TabStop = true;
      this.radioLogMonthly.UseVisualStyleBackColor = true;
      this.radioLogMonthly.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // radioLogDaily
      // 
      resources.ApplyResources(this.radioLogDaily, "radioLogDaily");
      this.radioLogDaily.Name = "radioLogDaily";
      this.radioLogDaily.TabStop = true;
      this.radioLogDaily.UseVisualStyleBackColor = true;
      this.radioLogDaily.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // lbCreateLogFiles
      // 
      resources.ApplyResources(this.lbCreateLogFiles, "lbCreateLogFiles");
      this.lbCreateLogFiles.Name = "lbCreateLogFiles";
      // 
      // groupBox1
      // 
      resources.ApplyResources(this.groupBox1, "groupBox1");
      this.groupBox1.Controls.Add(this.lbCriticalEvents);
      this.groupBox1.Controls.Add(this.chkEventlogConnErr);
      this.groupBox1.Controls.Add(this.chkEventlogConnOK);
      this.groupBox1.Controls.Add(this.chkEventlogStartConn);
      this.groupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupBox1.Name = "groupBox1";
      this.groupBox1.TabStop = false;
      this.groupBox1.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
      // 
      // lbCriticalEvents
      // 
      resources.ApplyResources(this.lbCriticalEvents, "lbCriticalEvents");
      this.lbCriticalEvents.Name = "lbCriticalEvents";
      // 
      // chkEventlogConnErr
      // 
      resources.ApplyResources(this.chkEventlogConnErr, "chkEventlogConnErr");
      this.chkEventlogConnErr.Name = "chkEventlogConnErr";
      this.chkEventlogConnErr.UseVisualStyleBackColor = true;
      this.chkEventlogConnErr.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkEventlogConnOK
      // 
      resources.ApplyResources(this.chkEventlogConnOK, "chkEventlogConnOK");
      this.chkEventlogConnOK.Name = "chkEventlogConnOK";
      this.chkEventlogConnOK.UseVisualStyleBackColor = true;
      this.chkEventlogConnOK.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // chkEventlogStartConn
      // 
      resources.ApplyResources(this.chkEventlogStartConn, "chkEventlogStartConn");
      this.chkEventlogStartConn.Name = "chkEventlogStartConn";
      this.chkEventlogStartConn.UseVisualStyleBackColor = true;
      this.chkEventlogStartConn.CheckedChanged += new System.EventHandler(this.Setdirty_call);
      // 
      // timDisconnectFromServ
      // 
      this.timDisconnectFromServ.Tick += new System.EventHandler(this.timDisconnectFromServ_Tick);
      // 
      // uctlServiceOptions
      // 
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.BackColor = System.Drawing.Color.White;
      this.Controls.Add(this.tabServiceOptions);
      this.Name = "uctlServiceOptions";
      ((System.ComponentModel.ISupportInitialize)(this.numericPop3Tasks)).EndInit();
      this.groupboxTemplates.ResumeLayout(false);
      this.groupboxTemplates.PerformLayout();
      this.groupboxTempFolder.ResumeLayout(false);
      this.groupboxTempFolder.PerformLayout();
      this.tabServiceOptions.ResumeLayout(false);
      this.tabpageSchedule.ResumeLayout(false);
      this.groupboxCoordination.ResumeLayout(false);
      this.groupboxOutgoingSend.ResumeLayout(false);
      this.groupboxOutgoingSend.PerformLayout();
      this.groupboxCollectIncoming.ResumeLayout(false);
      this.groupboxCollectIncoming.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.numericMaxRetries)).EndInit();
      this.tabpageIncomingMail.ResumeLayout(false);
      this.tabpageIncomingMail.PerformLayout();
      this.tabpageLogging.ResumeLayout(false);
      this.groupBox3.ResumeLayout(false);
      this.groupBox3.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.numericErrThresholdPop3Connect)).EndInit();
      this.groupBox2.ResumeLayout(false);
      this.groupBox2.PerformLayout();
      this.groupBox1.ResumeLayout(false);
      this.groupBox1.PerformLayout();
      this.ResumeLayout(false);

    }

    #endregion

    private System.Windows.Forms.NumericUpDown numericPop3Tasks;
    private System.Windows.Forms.GroupBox groupboxTemplates;
    private System.Windows.Forms.TextBox txtSendLogMsgFromAddress;
    private System.Windows.Forms.Label lbSenderAddressInside;
    private System.Windows.Forms.TextBox txtSenderBounceMsgs;
    private System.Windows.Forms.Label lbGoodIdeaPostmaster;
    private System.Windows.Forms.Label lbSenderForSystemMessages;
    private Lannetra.Config.Controls.uctlDragButton uctlEditTemplate;
    private System.Windows.Forms.Label lbTemplates;
    private System.Windows.Forms.ComboBox cmbTemplateToEdit;
    private System.Windows.Forms.GroupBox groupboxTempFolder;
    private System.Windows.Forms.Button cmdChooseTemp;
    private System.Windows.Forms.TextBox txtTempFolder;
    private System.Windows.Forms.Label lbTemporaryExtension;
    private System.Windows.Forms.RadioButton radioThisFolder;
    private System.Windows.Forms.RadioButton radioDefault;
    private System.Windows.Forms.ComboBox cmbResetStandardTemplates;
    private System.Windows.Forms.Label lbActivateTempatesLanguage;
    private System.Windows.Forms.TabControl tabServiceOptions;
    private System.Windows.Forms.TabPage tabpageIncomingMail;
    private System.Windows.Forms.TabPage tabpageSchedule;
    private System.Windows.Forms.GroupBox groupboxCoordination;
    private System.Windows.Forms.RadioButton radioOutQIndependent;
    private System.Windows.Forms.GroupBox groupboxOutgoingSend;
    private System.Windows.Forms.GroupBox groupboxCollectIncoming;
    private System.Windows.Forms.TabPage tabpageLogging;
    private System.Windows.Forms.RadioButton radioInOutQBoth;
    private System.Windows.Forms.Button cmdStartDownloadSession;
    private System.Windows.Forms.RadioButton radioConnectManual;
    private System.Windows.Forms.RadioButton radioConnectEvery;
    private System.Windows.Forms.CheckBox chkEveryBetween;
    private System.Windows.Forms.DateTimePicker timepickEvery;
    private System.Windows.Forms.Label lb00Interval;
    private System.Windows.Forms.Label lbBetweenAnd;
    private System.Windows.Forms.DateTimePicker timepickBetweenHi;
    private System.Windows.Forms.DateTimePicker timepickBetweenLo;
    private System.Windows.Forms.Label lbOgPriHigh;
    private System.Windows.Forms.Label lbOgPriNormal;
    private System.Windows.Forms.Label lbOgPriLow;
    private System.Windows.Forms.DateTimePicker timepickOgPriHigh;
    private System.Windows.Forms.DateTimePicker timepickOgPriNormal;
    private System.Windows.Forms.DateTimePicker timepickOgPriLow;
    private System.Windows.Forms.ComboBox cmbOgPriHigh;
    private System.Windows.Forms.ComboBox cmbOgPriNormal;
    private System.Windows.Forms.ComboBox cmbOgPriLow;
    private System.Windows.Forms.DateTimePicker timepickRetryInterval;
    private System.Windows.Forms.Label lbRetryInterval;
    private System.Windows.Forms.Label lbRetryTimes;
    private System.Windows.Forms.NumericUpDown numericMaxRetries;
    private System.Windows.Forms.CheckBox chkRetryAfterError;
    private System.Windows.Forms.Label lb24hourFormat;
    private System.Windows.Forms.GroupBox groupBox3;
    private System.Windows.Forms.NumericUpDown numericErrThresholdPop3Connect;
    private System.Windows.Forms.Label lbErrorCountThreshold;
    private System.Windows.Forms.CheckBox chkSessionLogOnlyIfError;
    private System.Windows.Forms.TextBox txtSessionLog4Xtern;
    private System.Windows.Forms.Label lbSessionLog4Remote;
    private System.Windows.Forms.Button cmdListRecips4SessionLog;
    private System.Windows.Forms.Label lbSessionLog4Local;
    private System.Windows.Forms.GroupBox groupBox2;
    private System.Windows.Forms.CheckBox chkLogOutgSubject;
    private System.Windows.Forms.CheckBox chkLogOutgTo;
    private System.Windows.Forms.CheckBox chkLogOutgFrom;
    private System.Windows.Forms.CheckBox chkLogIncOrigIP;
    private System.Windows.Forms.CheckBox chkLogIncSubject;
    private System.Windows.Forms.CheckBox chkLogIncTo;
    private System.Windows.Forms.CheckBox chkLogIncFrom;
    private System.Windows.Forms.CheckBox chkLogOutgDoIt;
    private System.Windows.Forms.CheckBox chkLogIncDoIt;
    private System.Windows.Forms.CheckBox chkLogConn;
    private System.Windows.Forms.RadioButton radioLogMonthly;
    private System.Windows.Forms.RadioButton radioLogDaily;
    private System.Windows.Forms.Label lbCreateLogFiles;
    private System.Windows.Forms.GroupBox groupBox1;
    private System.Windows.Forms.Label lbCriticalEvents;
    private System.Windows.Forms.CheckBox chkEventlogConnErr;
    private System.Windows.Forms.CheckBox chkEventlogConnOK;
    private System.Windows.Forms.CheckBox chkEventlogStartConn;
    private System.Windows.Forms.Label lbPop3Tasks;
    private System.Windows.Forms.Label lbOgNotEnabled;
    private System.Windows.Forms.CheckBox chkSessionLogToDisk;
    private System.Windows.Forms.Timer timDisconnectFromServ;
    private System.Windows.Forms.Label lbSwitchTab1;
    private System.Windows.Forms.Label lbSwitchTab2;
    private System.Windows.Forms.Label lbSwitchTab3;
  }
}
