using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Lannetra.Config
{
    partial class frmPropsRule
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        Label lbDisplayname;
        TextBox txtDisplayname;
        CheckBox chkEnabled;
        GroupBox groupFunction;
        RadioButton radioFuncPassThrough;
        RadioButton radioFuncIntercept;
        GroupBox groupWhatToCheck;
        TabControl tabWhatToCheck;
        TabPage tabPageKwHtml;
        TabPage tabPageAttachments;
        TabPage tabPageHeader;
        TabPage tabPagePop3Account;
        TabPage tabPageSenderAddr;
        TabPage tabPageKwSubject;
        ComboBox cmbPop3Account;
        Label lbPop3AccountExpl;
        Label lbSendersAddrExpl;
        GroupBox groupWhatToDo;
        CheckBox chkSetSessionLogErrFlag;
        ComboBox cmbSendWhatIntended;
        CheckBox chkForwardToRecips;
        ComboBox cmbSendWhat2;
        ComboBox cmbRecip2;
        ComboBox cmbSendWhat1;
        ComboBox cmbRecip1;
        Label lbWhatToSend;
        Label lbSendTo;
        Button cmdNotifySenderEditTemplate;
        CheckBox chkNotifySender;
        CheckBox chkDontDownload;
        Button cmdSave;
        Button cmdCancel;
        Label lbKeywSubjExpl;
        Label lbKwHtmlExpl;
        Label lbAttachmentsExpl;
        TextBox txtHeaderName;
        TextBox txtHeaderValue;
        Label lbHeaderValue;
        GroupBox groupBox2;
        RadioButton radioHeaderMatchWCard;
        RadioButton radioHeaderMachExact;
        Label lbHeaderExpl;
        Label lbHeaderMatch;
        Label lbHeaderName;
        TextBox txtSendersAddr;
        TextBox txtKwSubject;
        TextBox txtKwHtml;
        TextBox txtAttachments;
        CheckBox chkSendersAddrFromFile;
        CheckBox chkAttMasksFromFile;
        private Lannetra.Config.Controls.uctlDragButton dragbuttonAttMasksEdit;
        private Lannetra.Config.Controls.uctlDragButton dragbuttonSendersAddrEdit;
        private Lannetra.Config.Controls.uctlDragButton dragbuttonKwEdit;
        CheckBox chkKwFromFile;
        private Lannetra.Config.Controls.uctlDragButton dragbuttonKwHtmlEdit;
        CheckBox chkKwHtmlFromFile;
        private Label lbWhatToDoAsUsual;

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPropsRule));
            this.lbDisplayname = new System.Windows.Forms.Label();
            this.txtDisplayname = new System.Windows.Forms.TextBox();
            this.chkEnabled = new System.Windows.Forms.CheckBox();
            this.groupFunction = new System.Windows.Forms.GroupBox();
            this.radioFuncPassThrough = new System.Windows.Forms.RadioButton();
            this.radioFuncIntercept = new System.Windows.Forms.RadioButton();
            this.groupWhatToCheck = new System.Windows.Forms.GroupBox();
            this.tabWhatToCheck = new System.Windows.Forms.TabControl();
            this.tabPagePop3Account = new System.Windows.Forms.TabPage();
            this.cmbPop3Account = new System.Windows.Forms.ComboBox();
            this.lbPop3AccountExpl = new System.Windows.Forms.Label();
            this.tabPageSenderAddr = new System.Windows.Forms.TabPage();
            this.dragbuttonSendersAddrEdit = new Lannetra.Config.Controls.uctlDragButton();
            this.chkSendersAddrFromFile = new System.Windows.Forms.CheckBox();
            this.txtSendersAddr = new System.Windows.Forms.TextBox();
            this.lbSendersAddrExpl = new System.Windows.Forms.Label();
            this.tabPageKwSubject = new System.Windows.Forms.TabPage();
            this.dragbuttonKwEdit = new Lannetra.Config.Controls.uctlDragButton();
            this.chkKwFromFile = new System.Windows.Forms.CheckBox();
            this.txtKwSubject = new System.Windows.Forms.TextBox();
            this.lbKeywSubjExpl = new System.Windows.Forms.Label();
            this.tabPageKwHtml = new System.Windows.Forms.TabPage();
            this.dragbuttonKwHtmlEdit = new Lannetra.Config.Controls.uctlDragButton();
            this.chkKwHtmlFromFile = new System.Windows.Forms.CheckBox();
            this.txtKwHtml = new System.Windows.Forms.TextBox();
            this.lbKwHtmlExpl = new System.Windows.Forms.Label();
            this.tabPageAttachments = new System.Windows.Forms.TabPage();
            this.dragbuttonAttMasksEdit = new Lannetra.Config.Controls.uctlDragButton();
            this.chkAttMasksFromFile = new System.Windows.Forms.CheckBox();
            this.txtAttachments = new System.Windows.Forms.TextBox();
            this.lbAttachmentsExpl = new System.Windows.Forms.Label();
            this.tabPageHeader = new System.Windows.Forms.TabPage();
            this.txtHeaderName = new System.Windows.Forms.TextBox();
            this.txtHeaderValue = new System.Windows.Forms.TextBox();
            this.lbHeaderValue = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.radioHeaderMatchWCard = new System.Windows.Forms.RadioButton();
            this.radioHeaderMachExact = new System.Windows.Forms.RadioButton();
            this.lbHeaderExpl = new System.Windows.Forms.Label();
            this.lbHeaderMatch = new System.Windows.Forms.Label();
            this.lbHeaderName = new System.Windows.Forms.Label();
            this.groupWhatToDo = new System.Windows.Forms.GroupBox();
            this.cmbSendWhatIntended = new System.Windows.Forms.ComboBox();
            this.chkForwardToRecips = new System.Windows.Forms.CheckBox();
            this.chkSetSessionLogErrFlag = new System.Windows.Forms.CheckBox();
            this.cmbSendWhat2 = new System.Windows.Forms.ComboBox();
            this.cmbRecip2 = new System.Windows.Forms.ComboBox();
            this.cmbSendWhat1 = new System.Windows.Forms.ComboBox();
            this.cmbRecip1 = new System.Windows.Forms.ComboBox();
            this.lbWhatToSend = new System.Windows.Forms.Label();
            this.lbSendTo = new System.Windows.Forms.Label();
            this.cmdNotifySenderEditTemplate = new System.Windows.Forms.Button();
            this.chkNotifySender = new System.Windows.Forms.CheckBox();
            this.chkDontDownload = new System.Windows.Forms.CheckBox();
            this.lbWhatToDoAsUsual = new System.Windows.Forms.Label();
            this.cmdSave = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.groupFunction.SuspendLayout();
            this.groupWhatToCheck.SuspendLayout();
            this.tabWhatToCheck.SuspendLayout();
            this.tabPagePop3Account.SuspendLayout();
            this.tabPageSenderAddr.SuspendLayout();
            this.tabPageKwSubject.SuspendLayout();
            this.tabPageKwHtml.SuspendLayout();
            this.tabPageAttachments.SuspendLayout();
            this.tabPageHeader.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupWhatToDo.SuspendLayout();
            this.SuspendLayout();
            // 
            // lbDisplayname
            // 
            resources.ApplyResources(this.lbDisplayname, "lbDisplayname");
            this.lbDisplayname.Name = "lbDisplayname";
            // 
            // txtDisplayname
            // 
            resources.ApplyResources(this.txtDisplayname, "txtDisplayname");
            this.txtDisplayname.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtDisplayname.Name = "txtDisplayname";
            this.txtDisplayname.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkEnabled
            // 
            resources.ApplyResources(this.chkEnabled, "chkEnabled");
            this.chkEnabled.Name = "chkEnabled";
            this.chkEnabled.UseVisualStyleBackColor = true;
            this.chkEnabled.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // groupFunction
            // 
            resources.ApplyResources(this.groupFunction, "groupFunction");
            this.groupFunction.Controls.Add(this.radioFuncPassThrough);
            this.groupFunction.Controls.Add(this.radioFuncIntercept);
            this.groupFunction.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupFunction.Name = "groupFunction";
            this.groupFunction.TabStop = false;
            this.groupFunction.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // radioFuncPassThrough
            // 
            resources.ApplyResources(this.radioFuncPassThrough, "radioFuncPassThrough");
            this.radioFuncPassThrough.Name = "radioFuncPassThrough";
            this.radioFuncPassThrough.TabStop = true;
            this.radioFuncPassThrough.UseVisualStyleBackColor = true;
            this.radioFuncPassThrough.CheckedChanged += new System.EventHandler(this.radioFunc_CheckedChanged);
            // 
            // radioFuncIntercept
            // 
            resources.ApplyResources(this.radioFuncIntercept, "radioFuncIntercept");
            this.radioFuncIntercept.Name = "radioFuncIntercept";
            this.radioFuncIntercept.TabStop = true;
            this.radioFuncIntercept.UseVisualStyleBackColor = true;
            this.radioFuncIntercept.CheckedChanged += new System.EventHandler(this.radioFunc_CheckedChanged);
            // 
            // groupWhatToCheck
            // 
            resources.ApplyResources(this.groupWhatToCheck, "groupWhatToCheck");
            this.groupWhatToCheck.Controls.Add(this.tabWhatToCheck);
            this.groupWhatToCheck.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupWhatToCheck.Name = "groupWhatToCheck";
            this.groupWhatToCheck.TabStop = false;
            this.groupWhatToCheck.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // tabWhatToCheck
            // 
            this.tabWhatToCheck.Controls.Add(this.tabPagePop3Account);
            this.tabWhatToCheck.Controls.Add(this.tabPageSenderAddr);
            this.tabWhatToCheck.Controls.Add(this.tabPageKwSubject);
            this.tabWhatToCheck.Controls.Add(this.tabPageKwHtml);
            this.tabWhatToCheck.Controls.Add(this.tabPageAttachments);
            this.tabWhatToCheck.Controls.Add(this.tabPageHeader);
            resources.ApplyResources(this.tabWhatToCheck, "tabWhatToCheck");
            this.tabWhatToCheck.Multiline = true;
            this.tabWhatToCheck.Name = "tabWhatToCheck";
            this.tabWhatToCheck.SelectedIndex = 0;
            // 
            // tabPagePop3Account
            // 
            this.tabPagePop3Account.BackColor = System.Drawing.Color.White;
            this.tabPagePop3Account.Controls.Add(this.cmbPop3Account);
            this.tabPagePop3Account.Controls.Add(this.lbPop3AccountExpl);
            resources.ApplyResources(this.tabPagePop3Account, "tabPagePop3Account");
            this.tabPagePop3Account.ForeColor = System.Drawing.Color.White;
            this.tabPagePop3Account.Name = "tabPagePop3Account";
            // 
            // cmbPop3Account
            // 
            resources.ApplyResources(this.cmbPop3Account, "cmbPop3Account");
            this.cmbPop3Account.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbPop3Account.FormattingEnabled = true;
            this.cmbPop3Account.Name = "cmbPop3Account";
            this.cmbPop3Account.SelectedIndexChanged += new System.EventHandler(this.cmbPop3Account_SelectedIndexChanged);
            // 
            // lbPop3AccountExpl
            // 
            this.lbPop3AccountExpl.BackColor = System.Drawing.SystemColors.Info;
            resources.ApplyResources(this.lbPop3AccountExpl, "lbPop3AccountExpl");
            this.lbPop3AccountExpl.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lbPop3AccountExpl.Name = "lbPop3AccountExpl";
            // 
            // tabPageSenderAddr
            // 
            this.tabPageSenderAddr.BackColor = System.Drawing.Color.White;
            this.tabPageSenderAddr.Controls.Add(this.dragbuttonSendersAddrEdit);
            this.tabPageSenderAddr.Controls.Add(this.chkSendersAddrFromFile);
            this.tabPageSenderAddr.Controls.Add(this.txtSendersAddr);
            this.tabPageSenderAddr.Controls.Add(this.lbSendersAddrExpl);
            resources.ApplyResources(this.tabPageSenderAddr, "tabPageSenderAddr");
            this.tabPageSenderAddr.Name = "tabPageSenderAddr";
            // 
            // dragbuttonSendersAddrEdit
            // 
            resources.ApplyResources(this.dragbuttonSendersAddrEdit, "dragbuttonSendersAddrEdit");
            this.dragbuttonSendersAddrEdit.Name = "dragbuttonSendersAddrEdit";
            this.dragbuttonSendersAddrEdit.PfAlwaysUseTxtAssociation = false;
            this.dragbuttonSendersAddrEdit.PstrPathToFileToEdit = null;
            this.dragbuttonSendersAddrEdit.PstrToolTip = "";
            // 
            // chkSendersAddrFromFile
            // 
            resources.ApplyResources(this.chkSendersAddrFromFile, "chkSendersAddrFromFile");
            this.chkSendersAddrFromFile.Name = "chkSendersAddrFromFile";
            this.chkSendersAddrFromFile.UseVisualStyleBackColor = true;
            this.chkSendersAddrFromFile.CheckedChanged += new System.EventHandler(this.chkSendersAddrFromFile_CheckedChanged);
            // 
            // txtSendersAddr
            // 
            resources.ApplyResources(this.txtSendersAddr, "txtSendersAddr");
            this.txtSendersAddr.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtSendersAddr.Name = "txtSendersAddr";
            this.txtSendersAddr.TextChanged += new System.EventHandler(this.txtSendersAddr_TextChanged);
            // 
            // lbSendersAddrExpl
            // 
            this.lbSendersAddrExpl.BackColor = System.Drawing.SystemColors.Info;
            resources.ApplyResources(this.lbSendersAddrExpl, "lbSendersAddrExpl");
            this.lbSendersAddrExpl.Name = "lbSendersAddrExpl";
            // 
            // tabPageKwSubject
            // 
            this.tabPageKwSubject.BackColor = System.Drawing.Color.White;
            this.tabPageKwSubject.Controls.Add(this.dragbuttonKwEdit);
            this.tabPageKwSubject.Controls.Add(this.chkKwFromFile);
            this.tabPageKwSubject.Controls.Add(this.txtKwSubject);
            this.tabPageKwSubject.Controls.Add(this.lbKeywSubjExpl);
            resources.ApplyResources(this.tabPageKwSubject, "tabPageKwSubject");
            this.tabPageKwSubject.Name = "tabPageKwSubject";
            // 
            // dragbuttonKwEdit
            // 
            resources.ApplyResources(this.dragbuttonKwEdit, "dragbuttonKwEdit");
            this.dragbuttonKwEdit.Name = "dragbuttonKwEdit";
            this.dragbuttonKwEdit.PfAlwaysUseTxtAssociation = false;
            this.dragbuttonKwEdit.PstrPathToFileToEdit = null;
            this.dragbuttonKwEdit.PstrToolTip = "";
            // 
            // chkKwFromFile
            // 
            resources.ApplyResources(this.chkKwFromFile, "chkKwFromFile");
            this.chkKwFromFile.Name = "chkKwFromFile";
            this.chkKwFromFile.UseVisualStyleBackColor = true;
            this.chkKwFromFile.CheckedChanged += new System.EventHandler(this.chkKwFromFile_CheckedChanged);
            // 
            // txtKwSubject
            // 
            resources.ApplyResources(this.txtKwSubject, "txtKwSubject");
            this.txtKwSubject.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtKwSubject.Name = "txtKwSubject";
            this.txtKwSubject.TextChanged += new System.EventHandler(this.txtKwSubject_TextChanged);
            // 
            // lbKeywSubjExpl
            // 
            this.lbKeywSubjExpl.BackColor = System.Drawing.SystemColors.Info;
            resources.ApplyResources(this.lbKeywSubjExpl, "lbKeywSubjExpl");
            this.lbKeywSubjExpl.Name = "lbKeywSubjExpl";
            // 
            // tabPageKwHtml
            // 
            this.tabPageKwHtml.BackColor = System.Drawing.Color.White;
            this.tabPageKwHtml.Controls.Add(this.dragbuttonKwHtmlEdit);
            this.tabPageKwHtml.Controls.Add(this.chkKwHtmlFromFile);
            this.tabPageKwHtml.Controls.Add(this.txtKwHtml);
            this.tabPageKwHtml.Controls.Add(this.lbKwHtmlExpl);
            resources.ApplyResources(this.tabPageKwHtml, "tabPageKwHtml");
            this.tabPageKwHtml.Name = "tabPageKwHtml";
            // 
            // dragbuttonKwHtmlEdit
            // 
            resources.ApplyResources(this.dragbuttonKwHtmlEdit, "dragbuttonKwHtmlEdit");
            this.dragbuttonKwHtmlEdit.Name = "dragbuttonKwHtmlEdit";
            this.dragbuttonKwHtmlEdit.PfAlwaysUseTxtAssociation = false;
            this.dragbuttonKwHtmlEdit.PstrPathToFileToEdit = null;
            this.dragbuttonKwHtmlEdit.PstrToolTip = "";
            // 
            // chkKwHtmlFromFile
            // 
            resources.ApplyResources(this.chkKwHtmlFromFile, "chkKwHtmlFromFile");
            this.chkKwHtmlFromFile.Name = "chkKwHtmlFromFile";
            this.chkKwHtmlFromFile.UseVisualStyleBackColor = true;
            this.chkKwHtmlFromFile.CheckedChanged += new System.EventHandler(this.chkKwHtmlFromFile_CheckedChanged);
            // 
            // txtKwHtml
            // 
            resources.ApplyResources(this.txtKwHtml, "txtKwHtml");
            this.txtKwHtml.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtKwHtml.Name = "txtKwHtml";
            this.txtKwHtml.TextChanged += new System.EventHandler(this.txtKwHtml_TextChanged);
            // 
            // lbKwHtmlExpl
            // 
            this.lbKwHtmlExpl.BackColor = System.Drawing.SystemColors.Info;
            resources.ApplyResources(this.lbKwHtmlExpl, "lbKwHtmlExpl");
            this.lbKwHtmlExpl.Name = "lbKwHtmlExpl";
            // 
            // tabPageAttachments
            // 
            this.tabPageAttachments.BackColor = System.Drawing.Color.White;
            this.tabPageAttachments.Controls.Add(this.dragbuttonAttMasksEdit);
            this.tabPageAttachments.Controls.Add(this.chkAttMasksFromFile);
            this.tabPageAttachments.Controls.Add(this.txtAttachments);
            this.tabPageAttachments.Controls.Add(this.lbAttachmentsExpl);
            resources.ApplyResources(this.tabPageAttachments, "tabPageAttachments");
            this.tabPageAttachments.Name = "tabPageAttachments";
            // 
            // dragbuttonAttMasksEdit
            // 
            resources.ApplyResources(this.dragbuttonAttMasksEdit, "dragbuttonAttMasksEdit");
            this.dragbuttonAttMasksEdit.Name = "dragbuttonAttMasksEdit";
            this.dragbuttonAttMasksEdit.PfAlwaysUseTxtAssociation = false;
            this.dragbuttonAttMasksEdit.PstrPathToFileToEdit = null;
            this.dragbuttonAttMasksEdit.PstrToolTip = "";
            // 
            // chkAttMasksFromFile
            // 
            resources.ApplyResources(this.chkAttMasksFromFile, "chkAttMasksFromFile");
            this.chkAttMasksFromFile.Name = "chkAttMasksFromFile";
            this.chkAttMasksFromFile.UseVisualStyleBackColor = true;
            this.chkAttMasksFromFile.CheckedChanged += new System.EventHandler(this.chkAttMasksFromFile_CheckedChanged);
            // 
            // txtAttachments
            // 
            resources.ApplyResources(this.txtAttachments, "txtAttachments");
            this.txtAttachments.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtAttachments.Name = "txtAttachments";
            this.txtAttachments.TextChanged += new System.EventHandler(this.txtAttachments_TextChanged);
            // 
            // lbAttachmentsExpl
            // 
            this.lbAttachmentsExpl.BackColor = System.Drawing.SystemColors.Info;
            resources.ApplyResources(this.lbAttachmentsExpl, "lbAttachmentsExpl");
            this.lbAttachmentsExpl.Name = "lbAttachmentsExpl";
            // 
            // tabPageHeader
            // 
            this.tabPageHeader.BackColor = System.Drawing.Color.White;
            this.tabPageHeader.Controls.Add(this.txtHeaderName);
            this.tabPageHeader.Controls.Add(this.txtHeaderValue);
            this.tabPageHeader.Controls.Add(this.lbHeaderValue);
            this.tabPageHeader.Controls.Add(this.groupBox2);
            this.tabPageHeader.Controls.Add(this.lbHeaderExpl);
            this.tabPageHeader.Controls.Add(this.lbHeaderMatch);
            this.tabPageHeader.Controls.Add(this.lbHeaderName);
            resources.ApplyResources(this.tabPageHeader, "tabPageHeader");
            this.tabPageHeader.Name = "tabPageHeader";
            // 
            // txtHeaderName
            // 
            this.txtHeaderName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtHeaderName, "txtHeaderName");
            this.txtHeaderName.Name = "txtHeaderName";
            this.txtHeaderName.TextChanged += new System.EventHandler(this.txtHeaderName_TextChanged);
            // 
            // txtHeaderValue
            // 
            resources.ApplyResources(this.txtHeaderValue, "txtHeaderValue");
            this.txtHeaderValue.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtHeaderValue.Name = "txtHeaderValue";
            this.txtHeaderValue.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // lbHeaderValue
            // 
            resources.ApplyResources(this.lbHeaderValue, "lbHeaderValue");
            this.lbHeaderValue.Name = "lbHeaderValue";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.radioHeaderMatchWCard);
            this.groupBox2.Controls.Add(this.radioHeaderMachExact);
            this.groupBox2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            resources.ApplyResources(this.groupBox2, "groupBox2");
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.TabStop = false;
            this.groupBox2.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // radioHeaderMatchWCard
            // 
            resources.ApplyResources(this.radioHeaderMatchWCard, "radioHeaderMatchWCard");
            this.radioHeaderMatchWCard.Name = "radioHeaderMatchWCard";
            this.radioHeaderMatchWCard.TabStop = true;
            this.radioHeaderMatchWCard.UseVisualStyleBackColor = true;
            this.radioHeaderMatchWCard.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // radioHeaderMachExact
            // 
            resources.ApplyResources(this.radioHeaderMachExact, "radioHeaderMachExact");
            this.radioHeaderMachExact.Name = "radioHeaderMachExact";
            this.radioHeaderMachExact.TabStop = true;
            this.radioHeaderMachExact.UseVisualStyleBackColor = true;
            this.radioHeaderMachExact.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // lbHeaderExpl
            // 
            this.lbHeaderExpl.BackColor = System.Drawing.SystemColors.Info;
            resources.ApplyResources(this.lbHeaderExpl, "lbHeaderExpl");
            this.lbHeaderExpl.Name = "lbHeaderExpl";
            // 
            // lbHeaderMatch
            // 
            resources.ApplyResources(this.lbHeaderMatch, "lbHeaderMatch");
            this.lbHeaderMatch.Name = "lbHeaderMatch";
            // 
            // lbHeaderName
            // 
            resources.ApplyResources(this.lbHeaderName, "lbHeaderName");
            this.lbHeaderName.Name = "lbHeaderName";
            // 
            // groupWhatToDo
            // 
            resources.ApplyResources(this.groupWhatToDo, "groupWhatToDo");
            this.groupWhatToDo.BackColor = System.Drawing.Color.Transparent;
            this.groupWhatToDo.Controls.Add(this.cmbSendWhatIntended);
            this.groupWhatToDo.Controls.Add(this.chkForwardToRecips);
            this.groupWhatToDo.Controls.Add(this.chkSetSessionLogErrFlag);
            this.groupWhatToDo.Controls.Add(this.cmbSendWhat2);
            this.groupWhatToDo.Controls.Add(this.cmbRecip2);
            this.groupWhatToDo.Controls.Add(this.cmbSendWhat1);
            this.groupWhatToDo.Controls.Add(this.cmbRecip1);
            this.groupWhatToDo.Controls.Add(this.lbWhatToSend);
            this.groupWhatToDo.Controls.Add(this.lbSendTo);
            this.groupWhatToDo.Controls.Add(this.cmdNotifySenderEditTemplate);
            this.groupWhatToDo.Controls.Add(this.chkNotifySender);
            this.groupWhatToDo.Controls.Add(this.chkDontDownload);
            this.groupWhatToDo.Controls.Add(this.lbWhatToDoAsUsual);
            this.groupWhatToDo.Name = "groupWhatToDo";
            this.groupWhatToDo.TabStop = false;
            this.groupWhatToDo.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // cmbSendWhatIntended
            // 
            resources.ApplyResources(this.cmbSendWhatIntended, "cmbSendWhatIntended");
            this.cmbSendWhatIntended.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbSendWhatIntended.Name = "cmbSendWhatIntended";
            this.cmbSendWhatIntended.SelectedIndexChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkForwardToRecips
            // 
            resources.ApplyResources(this.chkForwardToRecips, "chkForwardToRecips");
            this.chkForwardToRecips.Name = "chkForwardToRecips";
            this.chkForwardToRecips.UseVisualStyleBackColor = true;
            this.chkForwardToRecips.CheckedChanged += new System.EventHandler(this.chkForwardToRecips_CheckedChanged);
            // 
            // chkSetSessionLogErrFlag
            // 
            resources.ApplyResources(this.chkSetSessionLogErrFlag, "chkSetSessionLogErrFlag");
            this.chkSetSessionLogErrFlag.Name = "chkSetSessionLogErrFlag";
            this.chkSetSessionLogErrFlag.UseVisualStyleBackColor = true;
            this.chkSetSessionLogErrFlag.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // cmbSendWhat2
            // 
            resources.ApplyResources(this.cmbSendWhat2, "cmbSendWhat2");
            this.cmbSendWhat2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbSendWhat2.Name = "cmbSendWhat2";
            this.cmbSendWhat2.SelectedIndexChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // cmbRecip2
            // 
            resources.ApplyResources(this.cmbRecip2, "cmbRecip2");
            this.cmbRecip2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbRecip2.Name = "cmbRecip2";
            this.cmbRecip2.SelectedIndexChanged += new System.EventHandler(this.cmbRecip2_SelectedIndexChanged);
            // 
            // cmbSendWhat1
            // 
            resources.ApplyResources(this.cmbSendWhat1, "cmbSendWhat1");
            this.cmbSendWhat1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbSendWhat1.Name = "cmbSendWhat1";
            this.cmbSendWhat1.SelectedIndexChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // cmbRecip1
            // 
            resources.ApplyResources(this.cmbRecip1, "cmbRecip1");
            this.cmbRecip1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbRecip1.Name = "cmbRecip1";
            this.cmbRecip1.SelectedIndexChanged += new System.EventHandler(this.cmbRecip1_SelectedIndexChanged);
            // 
            // lbWhatToSend
            // 
            resources.ApplyResources(this.lbWhatToSend, "lbWhatToSend");
            this.lbWhatToSend.Name = "lbWhatToSend";
            // 
            // lbSendTo
            // 
            resources.ApplyResources(this.lbSendTo, "lbSendTo");
            this.lbSendTo.Name = "lbSendTo";
            // 
            // cmdNotifySenderEditTemplate
            // 
            resources.ApplyResources(this.cmdNotifySenderEditTemplate, "cmdNotifySenderEditTemplate");
            this.cmdNotifySenderEditTemplate.Name = "cmdNotifySenderEditTemplate";
            this.cmdNotifySenderEditTemplate.UseVisualStyleBackColor = true;
            this.cmdNotifySenderEditTemplate.Click += new System.EventHandler(this.cmdNotifySenderEditTemplate_Click);
            // 
            // chkNotifySender
            // 
            resources.ApplyResources(this.chkNotifySender, "chkNotifySender");
            this.chkNotifySender.Name = "chkNotifySender";
            this.chkNotifySender.UseVisualStyleBackColor = true;
            this.chkNotifySender.CheckedChanged += new System.EventHandler(this.chkNotifySender_CheckedChanged);
            // 
            // chkDontDownload
            // 
            resources.ApplyResources(this.chkDontDownload, "chkDontDownload");
            this.chkDontDownload.Name = "chkDontDownload";
            this.chkDontDownload.UseVisualStyleBackColor = true;
            this.chkDontDownload.CheckedChanged += new System.EventHandler(this.chkDontDownload_CheckedChanged);
            // 
            // lbWhatToDoAsUsual
            // 
            resources.ApplyResources(this.lbWhatToDoAsUsual, "lbWhatToDoAsUsual");
            this.lbWhatToDoAsUsual.AutoEllipsis = true;
            this.lbWhatToDoAsUsual.Name = "lbWhatToDoAsUsual";
            // 
            // cmdSave
            // 
            resources.ApplyResources(this.cmdSave, "cmdSave");
            this.cmdSave.Name = "cmdSave";
            this.cmdSave.UseVisualStyleBackColor = true;
            this.cmdSave.Click += new System.EventHandler(this.cmdSave_Click);
            // 
            // cmdCancel
            // 
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click_1);
            // 
            // frmPropsRule
            // 
            this.AcceptButton = this.cmdSave;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdCancel;
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdSave);
            this.Controls.Add(this.groupWhatToDo);
            this.Controls.Add(this.groupWhatToCheck);
            this.Controls.Add(this.groupFunction);
            this.Controls.Add(this.chkEnabled);
            this.Controls.Add(this.txtDisplayname);
            this.Controls.Add(this.lbDisplayname);
            this.KeyPreview = true;
            this.MinimizeBox = false;
            this.Name = "frmPropsRule";
            this.ShowInTaskbar = false;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmPropsRule_FormClosing);
            this.Shown += new System.EventHandler(this.frmPropsRule_Shown);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmPropsRule_KeyDown);
            this.groupFunction.ResumeLayout(false);
            this.groupFunction.PerformLayout();
            this.groupWhatToCheck.ResumeLayout(false);
            this.tabWhatToCheck.ResumeLayout(false);
            this.tabPagePop3Account.ResumeLayout(false);
            this.tabPageSenderAddr.ResumeLayout(false);
            this.tabPageSenderAddr.PerformLayout();
            this.tabPageKwSubject.ResumeLayout(false);
            this.tabPageKwSubject.PerformLayout();
            this.tabPageKwHtml.ResumeLayout(false);
            this.tabPageKwHtml.PerformLayout();
            this.tabPageAttachments.ResumeLayout(false);
            this.tabPageAttachments.PerformLayout();
            this.tabPageHeader.ResumeLayout(false);
            this.tabPageHeader.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupWhatToDo.ResumeLayout(false);
            this.groupWhatToDo.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion


    }
}
