namespace Lannetra.Config
{
    partial class frmPropsRecipient
    {
        private System.ComponentModel.IContainer components;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPropsRecipient));
            this.splitProps = new System.Windows.Forms.SplitContainer();
            this.lbPop3AccntComments = new System.Windows.Forms.Label();
            this.groupSuggest = new System.Windows.Forms.GroupBox();
            this.radioSuggestOtherRecip = new System.Windows.Forms.RadioButton();
            this.radioSuggestExisting = new System.Windows.Forms.RadioButton();
            this.radioSuggestNothing = new System.Windows.Forms.RadioButton();
            this.chkAllowOutgoing = new System.Windows.Forms.CheckBox();
            this.cmdSendTestMessage = new System.Windows.Forms.Button();
            this.chkSessionLog = new System.Windows.Forms.CheckBox();
            this.chkDontDelete = new System.Windows.Forms.CheckBox();
            this.chkSendNonDeliverable = new System.Windows.Forms.CheckBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.txtOtherSmtpAddresses = new System.Windows.Forms.TextBox();
            this.lbOtherSmtpAddresses = new System.Windows.Forms.Label();
            this.txtRoutingInfo = new System.Windows.Forms.TextBox();
            this.lbKeywords = new System.Windows.Forms.Label();
            this.chkAllMessages = new System.Windows.Forms.CheckBox();
            this.cmdPop3AccountAdd = new System.Windows.Forms.Button();
            this.cmdPop3AccountProps = new System.Windows.Forms.Button();
            this.lbPop3Account = new System.Windows.Forms.Label();
            this.cmbPop3Account = new System.Windows.Forms.ComboBox();
            this.lbSmtpAddress = new System.Windows.Forms.Label();
            this.txtSmtpAddress = new System.Windows.Forms.TextBox();
            this.cmdSave = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.splitProps.Panel1.SuspendLayout();
            this.splitProps.Panel2.SuspendLayout();
            this.splitProps.SuspendLayout();
            this.groupSuggest.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitProps
            // 
            resources.ApplyResources(this.splitProps, "splitProps");
            this.splitProps.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitProps.Name = "splitProps";
            // 
            // splitProps.Panel1
            // 
            resources.ApplyResources(this.splitProps.Panel1, "splitProps.Panel1");
            this.splitProps.Panel1.BackColor = System.Drawing.Color.Transparent;
            this.splitProps.Panel1.Controls.Add(this.lbPop3AccntComments);
            this.splitProps.Panel1.Controls.Add(this.groupSuggest);
            this.splitProps.Panel1.Controls.Add(this.chkAllowOutgoing);
            this.splitProps.Panel1.Controls.Add(this.cmdSendTestMessage);
            this.splitProps.Panel1.Controls.Add(this.chkSessionLog);
            this.splitProps.Panel1.Controls.Add(this.chkDontDelete);
            this.splitProps.Panel1.Controls.Add(this.chkSendNonDeliverable);
            this.splitProps.Panel1.Controls.Add(this.groupBox1);
            this.splitProps.Panel1.Controls.Add(this.cmdPop3AccountAdd);
            this.splitProps.Panel1.Controls.Add(this.cmdPop3AccountProps);
            this.splitProps.Panel1.Controls.Add(this.lbPop3Account);
            this.splitProps.Panel1.Controls.Add(this.cmbPop3Account);
            this.splitProps.Panel1.Controls.Add(this.lbSmtpAddress);
            this.splitProps.Panel1.Controls.Add(this.txtSmtpAddress);
            // 
            // splitProps.Panel2
            // 
            this.splitProps.Panel2.BackColor = System.Drawing.Color.Transparent;
            this.splitProps.Panel2.Controls.Add(this.cmdSave);
            this.splitProps.Panel2.Controls.Add(this.cmdCancel);
            // 
            // lbPop3AccntComments
            // 
            resources.ApplyResources(this.lbPop3AccntComments, "lbPop3AccntComments");
            this.lbPop3AccntComments.Name = "lbPop3AccntComments";
            // 
            // groupSuggest
            // 
            resources.ApplyResources(this.groupSuggest, "groupSuggest");
            this.groupSuggest.Controls.Add(this.radioSuggestOtherRecip);
            this.groupSuggest.Controls.Add(this.radioSuggestExisting);
            this.groupSuggest.Controls.Add(this.radioSuggestNothing);
            this.groupSuggest.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupSuggest.Name = "groupSuggest";
            this.groupSuggest.TabStop = false;
            this.groupSuggest.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // radioSuggestOtherRecip
            // 
            resources.ApplyResources(this.radioSuggestOtherRecip, "radioSuggestOtherRecip");
            this.radioSuggestOtherRecip.Name = "radioSuggestOtherRecip";
            this.radioSuggestOtherRecip.UseVisualStyleBackColor = true;
            this.radioSuggestOtherRecip.CheckedChanged += new System.EventHandler(this.radioSuggestOtherRecip_CheckedChanged);
            // 
            // radioSuggestExisting
            // 
            resources.ApplyResources(this.radioSuggestExisting, "radioSuggestExisting");
            this.radioSuggestExisting.Name = "radioSuggestExisting";
            this.radioSuggestExisting.UseVisualStyleBackColor = true;
            this.radioSuggestExisting.CheckedChanged += new System.EventHandler(this.radioSuggestExisting_CheckedChanged);
            // 
            // radioSuggestNothing
            // 
            resources.ApplyResources(this.radioSuggestNothing, "radioSuggestNothing");
            this.radioSuggestNothing.Checked = true;
            this.radioSuggestNothing.Name = "radioSuggestNothing";
            this.radioSuggestNothing.TabStop = true;
            this.radioSuggestNothing.UseVisualStyleBackColor = true;
            this.radioSuggestNothing.CheckedChanged += new System.EventHandler(this.radioSuggestNothing_CheckedChanged);
            // 
            // chkAllowOutgoing
            // 
            resources.ApplyResources(this.chkAllowOutgoing, "chkAllowOutgoing");
            this.chkAllowOutgoing.Name = "chkAllowOutgoing";
            this.chkAllowOutgoing.UseVisualStyleBackColor = true;
            this.chkAllowOutgoing.CheckedChanged += new System.EventHandler(this.chkAllowOutgoing_CheckedChanged);
            // 
            // cmdSendTestMessage
            // 
            resources.ApplyResources(this.cmdSendTestMessage, "cmdSendTestMessage");
            this.cmdSendTestMessage.Name = "cmdSendTestMessage";
            this.toolTip1.SetToolTip(this.cmdSendTestMessage, resources.GetString("cmdSendTestMessage.ToolTip"));
            this.cmdSendTestMessage.UseVisualStyleBackColor = true;
            this.cmdSendTestMessage.Click += new System.EventHandler(this.cmdSendTestMessage_Click);
            // 
            // chkSessionLog
            // 
            resources.ApplyResources(this.chkSessionLog, "chkSessionLog");
            this.chkSessionLog.Name = "chkSessionLog";
            this.chkSessionLog.UseVisualStyleBackColor = true;
            this.chkSessionLog.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkDontDelete
            // 
            resources.ApplyResources(this.chkDontDelete, "chkDontDelete");
            this.chkDontDelete.Name = "chkDontDelete";
            this.chkDontDelete.UseVisualStyleBackColor = true;
            this.chkDontDelete.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkSendNonDeliverable
            // 
            resources.ApplyResources(this.chkSendNonDeliverable, "chkSendNonDeliverable");
            this.chkSendNonDeliverable.Name = "chkSendNonDeliverable";
            this.chkSendNonDeliverable.UseVisualStyleBackColor = true;
            this.chkSendNonDeliverable.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // groupBox1
            // 
            resources.ApplyResources(this.groupBox1, "groupBox1");
            this.groupBox1.Controls.Add(this.txtOtherSmtpAddresses);
            this.groupBox1.Controls.Add(this.lbOtherSmtpAddresses);
            this.groupBox1.Controls.Add(this.txtRoutingInfo);
            this.groupBox1.Controls.Add(this.lbKeywords);
            this.groupBox1.Controls.Add(this.chkAllMessages);
            this.groupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.TabStop = false;
            this.groupBox1.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // txtOtherSmtpAddresses
            // 
            resources.ApplyResources(this.txtOtherSmtpAddresses, "txtOtherSmtpAddresses");
            this.txtOtherSmtpAddresses.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtOtherSmtpAddresses.Name = "txtOtherSmtpAddresses";
            this.txtOtherSmtpAddresses.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // lbOtherSmtpAddresses
            // 
            resources.ApplyResources(this.lbOtherSmtpAddresses, "lbOtherSmtpAddresses");
            this.lbOtherSmtpAddresses.Name = "lbOtherSmtpAddresses";
            // 
            // txtRoutingInfo
            // 
            resources.ApplyResources(this.txtRoutingInfo, "txtRoutingInfo");
            this.txtRoutingInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtRoutingInfo.Name = "txtRoutingInfo";
            this.txtRoutingInfo.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // lbKeywords
            // 
            resources.ApplyResources(this.lbKeywords, "lbKeywords");
            this.lbKeywords.Name = "lbKeywords";
            // 
            // chkAllMessages
            // 
            resources.ApplyResources(this.chkAllMessages, "chkAllMessages");
            this.chkAllMessages.Name = "chkAllMessages";
            this.chkAllMessages.UseVisualStyleBackColor = true;
            this.chkAllMessages.CheckedChanged += new System.EventHandler(this.chkAllMessages_CheckedChanged);
            // 
            // cmdPop3AccountAdd
            // 
            resources.ApplyResources(this.cmdPop3AccountAdd, "cmdPop3AccountAdd");
            this.cmdPop3AccountAdd.Name = "cmdPop3AccountAdd";
            this.cmdPop3AccountAdd.UseVisualStyleBackColor = true;
            // 
            // cmdPop3AccountProps
            // 
            resources.ApplyResources(this.cmdPop3AccountProps, "cmdPop3AccountProps");
            this.cmdPop3AccountProps.Name = "cmdPop3AccountProps";
            this.cmdPop3AccountProps.UseVisualStyleBackColor = true;
            this.cmdPop3AccountProps.Click += new System.EventHandler(this.cmdPop3AccountProps_Click);
            // 
            // lbPop3Account
            // 
            resources.ApplyResources(this.lbPop3Account, "lbPop3Account");
            this.lbPop3Account.Name = "lbPop3Account";
            // 
            // cmbPop3Account
            // 
            resources.ApplyResources(this.cmbPop3Account, "cmbPop3Account");
            this.cmbPop3Account.Name = "cmbPop3Account";
            this.cmbPop3Account.SelectedIndexChanged += new System.EventHandler(this.cmbPop3Account_SelectedIndexChanged);
            // 
            // lbSmtpAddress
            // 
            resources.ApplyResources(this.lbSmtpAddress, "lbSmtpAddress");
            this.lbSmtpAddress.Name = "lbSmtpAddress";
            // 
            // txtSmtpAddress
            // 
            resources.ApplyResources(this.txtSmtpAddress, "txtSmtpAddress");
            this.txtSmtpAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtSmtpAddress.Name = "txtSmtpAddress";
            this.txtSmtpAddress.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            this.txtSmtpAddress.Leave += new System.EventHandler(this.txtSmtpAddress_Leave);
            // 
            // cmdSave
            // 
            resources.ApplyResources(this.cmdSave, "cmdSave");
            this.cmdSave.Name = "cmdSave";
            this.cmdSave.UseVisualStyleBackColor = true;
            this.cmdSave.Click += new System.EventHandler(this.cmdSave_click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.CausesValidation = false;
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click_1);
            // 
            // frmPropsRecipient
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdCancel;
            this.Controls.Add(this.splitProps);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmPropsRecipient";
            this.ShowInTaskbar = false;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FORM_Closing);
            this.Load += new System.EventHandler(this.Form_Load);
            this.Shown += new System.EventHandler(this.frmPropsRecipient_Shown);
            this.Resize += new System.EventHandler(this.frmPropsRecipient_Resize);
            this.splitProps.Panel1.ResumeLayout(false);
            this.splitProps.Panel1.PerformLayout();
            this.splitProps.Panel2.ResumeLayout(false);
            this.splitProps.ResumeLayout(false);
            this.groupSuggest.ResumeLayout(false);
            this.groupSuggest.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.SplitContainer splitProps;
        private System.Windows.Forms.Button cmdSave;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.Label lbSmtpAddress;
        private System.Windows.Forms.TextBox txtSmtpAddress;
        private System.Windows.Forms.Button cmdPop3AccountAdd;
        private System.Windows.Forms.Button cmdPop3AccountProps;
        private System.Windows.Forms.Label lbPop3Account;
        private System.Windows.Forms.ComboBox cmbPop3Account;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.TextBox txtOtherSmtpAddresses;
        private System.Windows.Forms.Label lbOtherSmtpAddresses;
        private System.Windows.Forms.TextBox txtRoutingInfo;
        private System.Windows.Forms.Label lbKeywords;
        private System.Windows.Forms.CheckBox chkAllMessages;
        private System.Windows.Forms.CheckBox chkSessionLog;
        private System.Windows.Forms.CheckBox chkDontDelete;
        private System.Windows.Forms.CheckBox chkSendNonDeliverable;
        private System.Windows.Forms.Button cmdSendTestMessage;
        private System.Windows.Forms.CheckBox chkAllowOutgoing;
        private System.Windows.Forms.GroupBox groupSuggest;
        private System.Windows.Forms.RadioButton radioSuggestOtherRecip;
        private System.Windows.Forms.RadioButton radioSuggestExisting;
        private System.Windows.Forms.RadioButton radioSuggestNothing;
        private System.Windows.Forms.Label lbPop3AccntComments;
        private System.Windows.Forms.HelpProvider helpProvider;
        private System.Windows.Forms.ToolTip toolTip1;
    }
}
