namespace Lannetra.Config
{
    partial class frmPop3ViewDelete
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
        ///  Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPop3ViewDelete));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            this.dgridMessages = new System.Windows.Forms.DataGridView();
            this.groupMessageProps = new System.Windows.Forms.GroupBox();
            this.cmdSaveAs = new System.Windows.Forms.Button();
            this.cmdViewMsgHeaders = new System.Windows.Forms.Button();
            this.txtSubject = new System.Windows.Forms.TextBox();
            this.lbSuject = new System.Windows.Forms.Label();
            this.txtTo = new System.Windows.Forms.TextBox();
            this.lbTo = new System.Windows.Forms.Label();
            this.txtFrom = new System.Windows.Forms.TextBox();
            this.lbFrom = new System.Windows.Forms.Label();
            this.cmdGetAllMsgHeaders = new System.Windows.Forms.Button();
            this.cmdClose = new System.Windows.Forms.Button();
            this.chkDeleteFlagged = new System.Windows.Forms.CheckBox();
            this.statusStrip = new System.Windows.Forms.StatusStrip();
            this.toolStripStatus = new System.Windows.Forms.ToolStripStatusLabel();
            this.timerCmd = new System.Windows.Forms.Timer(this.components);
            this.timerKeepAlive = new System.Windows.Forms.Timer(this.components);
            this.timerShowHeaders = new System.Windows.Forms.Timer(this.components);
            this.COL_Delete = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.COL_From = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COL_To = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COL_Subject = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COL_Size = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.contextMenuDataGrid = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.toolstripDeleteAll = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripDeleteNone = new System.Windows.Forms.ToolStripMenuItem();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.lbContextmenuHelp = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.dgridMessages)).BeginInit();
            this.contextMenuDataGrid.SuspendLayout();
            this.groupMessageProps.SuspendLayout();
            this.statusStrip.SuspendLayout();
            this.SuspendLayout();
            // 
            // dgridMessages
            // 
            this.dgridMessages.AllowUserToAddRows = false;
            this.dgridMessages.AllowUserToDeleteRows = false;
            this.dgridMessages.AllowUserToResizeRows = false;
            resources.ApplyResources(this.dgridMessages, "dgridMessages");
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridMessages.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgridMessages.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgridMessages.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.COL_Delete,
            this.COL_From,
            this.COL_To,
            this.COL_Subject,
            this.COL_Size});
            this.dgridMessages.ContextMenuStrip = this.contextMenuDataGrid;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgridMessages.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgridMessages.MultiSelect = false;
            this.dgridMessages.Name = "dgridMessages";
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridMessages.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
            this.dgridMessages.RowHeadersVisible = false;
            this.dgridMessages.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgridMessages.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dgridMessages_ColumnHeaderMouseClick);
            this.dgridMessages.SelectionChanged += new System.EventHandler(this.dgridMessages_SelectionChanged);
            this.dgridMessages.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dgridMessages_KeyDown);
            // 
            // groupMessageProps
            // 
            resources.ApplyResources(this.groupMessageProps, "groupMessageProps");
            this.groupMessageProps.BackColor = System.Drawing.Color.Transparent;
            this.groupMessageProps.Controls.Add(this.cmdSaveAs);
            this.groupMessageProps.Controls.Add(this.cmdViewMsgHeaders);
            this.groupMessageProps.Controls.Add(this.txtSubject);
            this.groupMessageProps.Controls.Add(this.lbSuject);
            this.groupMessageProps.Controls.Add(this.txtTo);
            this.groupMessageProps.Controls.Add(this.lbTo);
            this.groupMessageProps.Controls.Add(this.txtFrom);
            this.groupMessageProps.Controls.Add(this.lbFrom);
            this.groupMessageProps.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupMessageProps.Name = "groupMessageProps";
            this.groupMessageProps.TabStop = false;
            this.groupMessageProps.Paint += new System.Windows.Forms.PaintEventHandler(this.groupMessageProps_Paint);
            // 
            // cmdSaveAs
            // 
            resources.ApplyResources(this.cmdSaveAs, "cmdSaveAs");
            this.cmdSaveAs.Name = "cmdSaveAs";
            this.cmdSaveAs.UseVisualStyleBackColor = true;
            this.cmdSaveAs.Click += new System.EventHandler(this.cmdSaveAs_Click);
            // 
            // cmdViewMsgHeaders
            // 
            resources.ApplyResources(this.cmdViewMsgHeaders, "cmdViewMsgHeaders");
            this.cmdViewMsgHeaders.Name = "cmdViewMsgHeaders";
            this.cmdViewMsgHeaders.UseVisualStyleBackColor = true;
            this.cmdViewMsgHeaders.Click += new System.EventHandler(this.cmdViewMsgHeaders_Click);
            // 
            // txtSubject
            // 
            resources.ApplyResources(this.txtSubject, "txtSubject");
            this.txtSubject.BackColor = System.Drawing.Color.LightGray;
            this.txtSubject.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtSubject.Name = "txtSubject";
            // 
            // lbSuject
            // 
            resources.ApplyResources(this.lbSuject, "lbSuject");
            this.lbSuject.BackColor = System.Drawing.Color.Transparent;
            this.lbSuject.Name = "lbSuject";
            // 
            // txtTo
            // 
            resources.ApplyResources(this.txtTo, "txtTo");
            this.txtTo.BackColor = System.Drawing.Color.LightGray;
            this.txtTo.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtTo.Name = "txtTo";
            // 
            // lbTo
            // 
            resources.ApplyResources(this.lbTo, "lbTo");
            this.lbTo.BackColor = System.Drawing.Color.Transparent;
            this.lbTo.Name = "lbTo";
            // 
            // txtFrom
            // 
            resources.ApplyResources(this.txtFrom, "txtFrom");
            this.txtFrom.BackColor = System.Drawing.Color.LightGray;
            this.txtFrom.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtFrom.Name = "txtFrom";
            // 
            // lbFrom
            // 
            resources.ApplyResources(this.lbFrom, "lbFrom");
            this.lbFrom.BackColor = System.Drawing.Color.Transparent;
            this.lbFrom.Name = "lbFrom";
            // 
            // cmdGetAllMsgHeaders
            // 
            resources.ApplyResources(this.cmdGetAllMsgHeaders, "cmdGetAllMsgHeaders");
            this.cmdGetAllMsgHeaders.Name = "cmdGetAllMsgHeaders";
            this.cmdGetAllMsgHeaders.UseVisualStyleBackColor = true;
            this.cmdGetAllMsgHeaders.Click += new System.EventHandler(this.cmdGetAllMsgHeaders_Click);
            // 
            // cmdClose
            // 
            resources.ApplyResources(this.cmdClose, "cmdClose");
            this.cmdClose.Name = "cmdClose";
            this.cmdClose.UseVisualStyleBackColor = true;
            this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
            // 
            // chkDeleteFlagged
            // 
            resources.ApplyResources(this.chkDeleteFlagged, "chkDeleteFlagged");
            this.chkDeleteFlagged.Checked = true;
            this.chkDeleteFlagged.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkDeleteFlagged.Name = "chkDeleteFlagged";
            this.chkDeleteFlagged.UseVisualStyleBackColor = true;
            // 
            // statusStrip
            // 
            resources.ApplyResources(this.statusStrip, "statusStrip");
            this.statusStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripStatus});
            this.statusStrip.Name = "statusStrip";
            this.statusStrip.ShowItemToolTips = true;
            // 
            // toolStripStatus
            // 
            this.toolStripStatus.AutoToolTip = true;
            this.toolStripStatus.Name = "toolStripStatus";
            resources.ApplyResources(this.toolStripStatus, "toolStripStatus");
            this.toolStripStatus.Spring = true;
            // 
            // timerCmd
            // 
            this.timerCmd.Interval = 50;
            this.timerCmd.Tick += new System.EventHandler(this.timerCmd_Tick);
            // 
            // timerKeepAlive
            // 
            this.timerKeepAlive.Interval = 30000;
            this.timerKeepAlive.Tick += new System.EventHandler(this.timerKeepAlive_Tick);
            // 
            // timerShowHeaders
            // 
            this.timerShowHeaders.Tick += new System.EventHandler(this.timerShowHeaders_Tick);
            // 
            // COL_Delete
            // 
            this.COL_Delete.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.COL_Delete.DividerWidth = 1;
            resources.ApplyResources(this.COL_Delete, "COL_Delete");
            this.COL_Delete.Name = "COL_Delete";
            this.COL_Delete.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.COL_Delete.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            // 
            // COL_From
            // 
            this.COL_From.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.COL_From.DividerWidth = 1;
            this.COL_From.FillWeight = 50F;
            resources.ApplyResources(this.COL_From, "COL_From");
            this.COL_From.Name = "COL_From";
            this.COL_From.ReadOnly = true;
            // 
            // COL_To
            // 
            this.COL_To.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.COL_To.DividerWidth = 1;
            this.COL_To.FillWeight = 50F;
            resources.ApplyResources(this.COL_To, "COL_To");
            this.COL_To.Name = "COL_To";
            this.COL_To.ReadOnly = true;
            // 
            // COL_Subject
            // 
            this.COL_Subject.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.COL_Subject.DividerWidth = 1;
            resources.ApplyResources(this.COL_Subject, "COL_Subject");
            this.COL_Subject.Name = "COL_Subject";
            this.COL_Subject.ReadOnly = true;
            // 
            // COL_Size
            // 
            this.COL_Size.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.COL_Size.DividerWidth = 1;
            resources.ApplyResources(this.COL_Size, "COL_Size");
            this.COL_Size.Name = "COL_Size";
            this.COL_Size.ReadOnly = true;
            // 
            // contextMenuDataGrid
            // 
            this.contextMenuDataGrid.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolstripDeleteAll,
            this.toolStripDeleteNone});
            this.contextMenuDataGrid.Name = "contextMenuDataGrid";
            resources.ApplyResources(this.contextMenuDataGrid, "contextMenuDataGrid");
            // 
            // toolstripDeleteAll
            // 
            this.toolstripDeleteAll.Name = "toolstripDeleteAll";
            resources.ApplyResources(this.toolstripDeleteAll, "toolstripDeleteAll");
            this.toolstripDeleteAll.Click += new System.EventHandler(this.toolstripDeleteAll_Click);
            // 
            // toolStripDeleteNone
            // 
            this.toolStripDeleteNone.Name = "toolStripDeleteNone";
            resources.ApplyResources(this.toolStripDeleteNone, "toolStripDeleteNone");
            this.toolStripDeleteNone.Click += new System.EventHandler(this.toolStripDeleteNone_Click);
            // 
            // lbContextmenuHelp
            // 
            resources.ApplyResources(this.lbContextmenuHelp, "lbContextmenuHelp");
            this.lbContextmenuHelp.Name = "lbContextmenuHelp";
            // 
            // frmPop3ViewDelete
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            resources.ApplyResources(this, "$this");
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.lbContextmenuHelp);
            this.Controls.Add(this.statusStrip);
            this.Controls.Add(this.chkDeleteFlagged);
            this.Controls.Add(this.cmdClose);
            this.Controls.Add(this.cmdGetAllMsgHeaders);
            this.Controls.Add(this.groupMessageProps);
            this.Controls.Add(this.dgridMessages);
            this.helpProvider.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
            this.Name = "frmPop3ViewDelete";
            this.helpProvider.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmPop3ViewDelete_FormClosing);
            this.Shown += new System.EventHandler(this.frmPop3ViewDelete_Shown);
            ((System.ComponentModel.ISupportInitialize)(this.dgridMessages)).EndInit();
            this.contextMenuDataGrid.ResumeLayout(false);
            this.groupMessageProps.ResumeLayout(false);
            this.groupMessageProps.PerformLayout();
            this.statusStrip.ResumeLayout(false);
            this.statusStrip.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.DataGridView dgridMessages;
        private System.Windows.Forms.GroupBox groupMessageProps;
        private System.Windows.Forms.Button cmdViewMsgHeaders;
        private System.Windows.Forms.TextBox txtSubject;
        private System.Windows.Forms.Label lbSuject;
        private System.Windows.Forms.TextBox txtTo;
        private System.Windows.Forms.Label lbTo;
        private System.Windows.Forms.TextBox txtFrom;
        private System.Windows.Forms.Label lbFrom;
        private System.Windows.Forms.Button cmdGetAllMsgHeaders;
        private System.Windows.Forms.Button cmdClose;
        private System.Windows.Forms.CheckBox chkDeleteFlagged;
        private System.Windows.Forms.StatusStrip statusStrip;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatus;
        private System.Windows.Forms.Timer timerCmd;
        private System.Windows.Forms.Timer timerKeepAlive;
        private System.Windows.Forms.Timer timerShowHeaders;
        private System.Windows.Forms.Button cmdSaveAs;
        private System.Windows.Forms.DataGridViewCheckBoxColumn COL_Delete;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_From;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_To;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_Subject;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_Size;
        private System.Windows.Forms.ContextMenuStrip contextMenuDataGrid;
        private System.Windows.Forms.ToolStripMenuItem toolstripDeleteAll;
        private System.Windows.Forms.ToolStripMenuItem toolStripDeleteNone;
        private System.Windows.Forms.HelpProvider helpProvider;
        private System.Windows.Forms.Label lbContextmenuHelp;
    }
}
