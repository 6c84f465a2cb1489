namespace Lannetra.Config
{
	partial class frmOutQ
	{
		private System.ComponentModel.IContainer components = null;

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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmOutQ));
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
			this.datagridOutQ = new System.Windows.Forms.DataGridView();
			this.COL_Queued = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.COL_From = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.COL_To = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.COL_Subject = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.COL_Size = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.groupSelectedMsg = new System.Windows.Forms.GroupBox();
			this.txtTempErr = new System.Windows.Forms.TextBox();
			this.lbTempErr = new System.Windows.Forms.Label();
			this.lbInProgress = new System.Windows.Forms.Label();
			this.txtSubject = new System.Windows.Forms.TextBox();
			this.txtTo = new System.Windows.Forms.TextBox();
			this.txtFrom = new System.Windows.Forms.TextBox();
			this.txtSize = new System.Windows.Forms.TextBox();
			this.txtFrozenUntil = new System.Windows.Forms.TextBox();
			this.txtQueued = new System.Windows.Forms.TextBox();
			this.lbSubject = new System.Windows.Forms.Label();
			this.lbTo = new System.Windows.Forms.Label();
			this.lbFrom = new System.Windows.Forms.Label();
			this.cmdFreeze = new System.Windows.Forms.Button();
			this.cmdDelete = new System.Windows.Forms.Button();
			this.lbMsgPriority = new System.Windows.Forms.Label();
			this.lbSize = new System.Windows.Forms.Label();
			this.lbFrozenUntil = new System.Windows.Forms.Label();
			this.lbQueued = new System.Windows.Forms.Label();
			this.cmdClose = new System.Windows.Forms.Button();
			this.cmdRefresh = new System.Windows.Forms.Button();
			this.statusStrip1 = new System.Windows.Forms.StatusStrip();
			this.toolStripStatusMessageCount = new System.Windows.Forms.ToolStripStatusLabel();
			this.toolStripStatusLabel2 = new System.Windows.Forms.ToolStripStatusLabel();
			this.toolStripStatusLabel1 = new System.Windows.Forms.ToolStripStatusLabel();
			this.toolStripStatusRefreshTime = new System.Windows.Forms.ToolStripStatusLabel();
			this.helpProvider = new System.Windows.Forms.HelpProvider();
			((System.ComponentModel.ISupportInitialize)(this.datagridOutQ)).BeginInit();
			this.groupSelectedMsg.SuspendLayout();
			this.statusStrip1.SuspendLayout();
			this.SuspendLayout();
			// 
			// datagridOutQ
			// 
			this.datagridOutQ.AllowUserToAddRows = false;
			this.datagridOutQ.AllowUserToDeleteRows = false;
			this.datagridOutQ.AllowUserToResizeRows = false;
			resources.ApplyResources(this.datagridOutQ, "datagridOutQ");
			this.datagridOutQ.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
			dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
			dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
			dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			this.datagridOutQ.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
			this.datagridOutQ.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.datagridOutQ.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
			this.COL_Queued,
			this.COL_From,
			this.COL_To,
			this.COL_Subject,
			this.COL_Size});
			dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
			dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
			dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			this.datagridOutQ.DefaultCellStyle = dataGridViewCellStyle2;
			this.datagridOutQ.Name = "datagridOutQ";
			this.datagridOutQ.ReadOnly = true;
			dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
			dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
			dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			this.datagridOutQ.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
			this.datagridOutQ.RowHeadersVisible = false;
			this.datagridOutQ.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
			this.datagridOutQ.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
			this.datagridOutQ.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.datagridOutQ_ColumnHeaderMouseClick);
			this.datagridOutQ.RowPostPaint += new System.Windows.Forms.DataGridViewRowPostPaintEventHandler(this.datagridOutQ_RowPostPaint);
			this.datagridOutQ.RowPrePaint += new System.Windows.Forms.DataGridViewRowPrePaintEventHandler(this.datagridOutQ_RowPrePaint);
			this.datagridOutQ.SelectionChanged += new System.EventHandler(this.datagridOutQ_SelectionChanged);
			// 
			// COL_Queued
			// 
			this.COL_Queued.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
			resources.ApplyResources(this.COL_Queued, "COL_Queued");
			this.COL_Queued.Name = "COL_Queued";
			this.COL_Queued.ReadOnly = true;
			// 
			// COL_From
			// 
			resources.ApplyResources(this.COL_From, "COL_From");
			this.COL_From.Name = "COL_From";
			this.COL_From.ReadOnly = true;
			// 
			// COL_To
			// 
			resources.ApplyResources(this.COL_To, "COL_To");
			this.COL_To.Name = "COL_To";
			this.COL_To.ReadOnly = true;
			// 
			// COL_Subject
			// 
			this.COL_Subject.FillWeight = 200F;
			resources.ApplyResources(this.COL_Subject, "COL_Subject");
			this.COL_Subject.Name = "COL_Subject";
			this.COL_Subject.ReadOnly = true;
			// 
			// COL_Size
			// 
			this.COL_Size.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
			resources.ApplyResources(this.COL_Size, "COL_Size");
			this.COL_Size.Name = "COL_Size";
			this.COL_Size.ReadOnly = true;
			// 
			// groupSelectedMsg
			// 
			resources.ApplyResources(this.groupSelectedMsg, "groupSelectedMsg");
			this.groupSelectedMsg.Controls.Add(this.txtTempErr);
			this.groupSelectedMsg.Controls.Add(this.lbTempErr);
			this.groupSelectedMsg.Controls.Add(this.lbInProgress);
			this.groupSelectedMsg.Controls.Add(this.txtSubject);
			this.groupSelectedMsg.Controls.Add(this.txtTo);
			this.groupSelectedMsg.Controls.Add(this.txtFrom);
			this.groupSelectedMsg.Controls.Add(this.txtSize);
			this.groupSelectedMsg.Controls.Add(this.txtFrozenUntil);
			this.groupSelectedMsg.Controls.Add(this.txtQueued);
			this.groupSelectedMsg.Controls.Add(this.lbSubject);
			this.groupSelectedMsg.Controls.Add(this.lbTo);
			this.groupSelectedMsg.Controls.Add(this.lbFrom);
			this.groupSelectedMsg.Controls.Add(this.cmdFreeze);
			this.groupSelectedMsg.Controls.Add(this.cmdDelete);
			this.groupSelectedMsg.Controls.Add(this.lbMsgPriority);
			this.groupSelectedMsg.Controls.Add(this.lbSize);
			this.groupSelectedMsg.Controls.Add(this.lbFrozenUntil);
			this.groupSelectedMsg.Controls.Add(this.lbQueued);
			this.groupSelectedMsg.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.groupSelectedMsg.Name = "groupSelectedMsg";
			this.groupSelectedMsg.TabStop = false;
			this.groupSelectedMsg.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
			// 
			// txtTempErr
			// 
			resources.ApplyResources(this.txtTempErr, "txtTempErr");
			this.txtTempErr.BackColor = System.Drawing.Color.LightGray;
			this.txtTempErr.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.txtTempErr.Name = "txtTempErr";
			this.txtTempErr.ReadOnly = true;
			this.helpProvider.SetShowHelp(this.txtTempErr, ((bool)(resources.GetObject("txtTempErr.ShowHelp"))));
			// 
			// lbTempErr
			// 
			resources.ApplyResources(this.lbTempErr, "lbTempErr");
			this.lbTempErr.Name = "lbTempErr";
			this.helpProvider.SetShowHelp(this.lbTempErr, ((bool)(resources.GetObject("lbTempErr.ShowHelp"))));
			// 
			// lbInProgress
			// 
			this.lbInProgress.ForeColor = System.Drawing.Color.Green;
			resources.ApplyResources(this.lbInProgress, "lbInProgress");
			this.lbInProgress.Name = "lbInProgress";
			// 
			// txtSubject
			// 
			resources.ApplyResources(this.txtSubject, "txtSubject");
			this.txtSubject.BackColor = System.Drawing.Color.LightGray;
			this.txtSubject.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.txtSubject.Name = "txtSubject";
			this.txtSubject.ReadOnly = true;
			// 
			// txtTo
			// 
			resources.ApplyResources(this.txtTo, "txtTo");
			this.txtTo.BackColor = System.Drawing.Color.LightGray;
			this.txtTo.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.txtTo.Name = "txtTo";
			this.txtTo.ReadOnly = true;
			// 
			// txtFrom
			// 
			resources.ApplyResources(this.txtFrom, "txtFrom");
			this.txtFrom.BackColor = System.Drawing.Color.LightGray;
			this.txtFrom.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.txtFrom.Name = "txtFrom";
			this.txtFrom.ReadOnly = true;
			// 
			// txtSize
			// 
			this.txtSize.BackColor = System.Drawing.Color.LightGray;
			this.txtSize.BorderStyle = System.Windows.Forms.BorderStyle.None;
			resources.ApplyResources(this.txtSize, "txtSize");
			this.txtSize.Name = "txtSize";
			this.txtSize.ReadOnly = true;
			// 
			// txtFrozenUntil
			// 
			this.txtFrozenUntil.BackColor = System.Drawing.Color.LightGray;
			this.txtFrozenUntil.BorderStyle = System.Windows.Forms.BorderStyle.None;
			resources.ApplyResources(this.txtFrozenUntil, "txtFrozenUntil");
			this.txtFrozenUntil.Name = "txtFrozenUntil";
			this.txtFrozenUntil.ReadOnly = true;
			// 
			// txtQueued
			// 
			this.txtQueued.BackColor = System.Drawing.Color.LightGray;
			this.txtQueued.BorderStyle = System.Windows.Forms.BorderStyle.None;
			resources.ApplyResources(this.txtQueued, "txtQueued");
			this.txtQueued.Name = "txtQueued";
			this.txtQueued.ReadOnly = true;
			// 
			// lbSubject
			// 
			resources.ApplyResources(this.lbSubject, "lbSubject");
			this.lbSubject.Name = "lbSubject";
			// 
			// lbTo
			// 
			resources.ApplyResources(this.lbTo, "lbTo");
			this.lbTo.Name = "lbTo";
			// 
			// lbFrom
			// 
			resources.ApplyResources(this.lbFrom, "lbFrom");
			this.lbFrom.Name = "lbFrom";
			// 
			// cmdFreeze
			// 
			resources.ApplyResources(this.cmdFreeze, "cmdFreeze");
			this.cmdFreeze.Name = "cmdFreeze";
			this.cmdFreeze.UseVisualStyleBackColor = true;
			this.cmdFreeze.Click += new System.EventHandler(this.cmdFreeze_Click);
			// 
			// cmdDelete
			// 
			resources.ApplyResources(this.cmdDelete, "cmdDelete");
			this.cmdDelete.Name = "cmdDelete";
			this.cmdDelete.UseVisualStyleBackColor = true;
			this.cmdDelete.Click += new System.EventHandler(this.cmdDelete_Click);
			// 
			// lbMsgPriority
			// 
			this.lbMsgPriority.BackColor = System.Drawing.Color.LightGray;
			resources.ApplyResources(this.lbMsgPriority, "lbMsgPriority");
			this.lbMsgPriority.Name = "lbMsgPriority";
			// 
			// lbSize
			// 
			resources.ApplyResources(this.lbSize, "lbSize");
			this.lbSize.Name = "lbSize";
			// 
			// lbFrozenUntil
			// 
			resources.ApplyResources(this.lbFrozenUntil, "lbFrozenUntil");
			this.lbFrozenUntil.Name = "lbFrozenUntil";
			// 
			// lbQueued
			// 
			resources.ApplyResources(this.lbQueued, "lbQueued");
			this.lbQueued.Name = "lbQueued";
			// 
			// cmdClose
			// 
			resources.ApplyResources(this.cmdClose, "cmdClose");
			this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdClose.Name = "cmdClose";
			this.cmdClose.UseVisualStyleBackColor = true;
			this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
			// 
			// cmdRefresh
			// 
			resources.ApplyResources(this.cmdRefresh, "cmdRefresh");
			this.cmdRefresh.Name = "cmdRefresh";
			this.cmdRefresh.UseVisualStyleBackColor = true;
			this.cmdRefresh.Click += new System.EventHandler(this.cmdRefresh_Click);
			// 
			// statusStrip1
			// 
			this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.toolStripStatusMessageCount,
			this.toolStripStatusLabel2,
			this.toolStripStatusLabel1,
			this.toolStripStatusRefreshTime});
			resources.ApplyResources(this.statusStrip1, "statusStrip1");
			this.statusStrip1.Name = "statusStrip1";
			// 
			// toolStripStatusMessageCount
			// 
			this.toolStripStatusMessageCount.Name = "toolStripStatusMessageCount";
			resources.ApplyResources(this.toolStripStatusMessageCount, "toolStripStatusMessageCount");
			// 
			// toolStripStatusLabel2
			// 
			this.toolStripStatusLabel2.Name = "toolStripStatusLabel2";
			resources.ApplyResources(this.toolStripStatusLabel2, "toolStripStatusLabel2");
			this.toolStripStatusLabel2.Spring = true;
			// 
			// toolStripStatusLabel1
			// 
			this.toolStripStatusLabel1.Name = "toolStripStatusLabel1";
			resources.ApplyResources(this.toolStripStatusLabel1, "toolStripStatusLabel1");
			// 
			// toolStripStatusRefreshTime
			// 
			this.toolStripStatusRefreshTime.Name = "toolStripStatusRefreshTime";
			resources.ApplyResources(this.toolStripStatusRefreshTime, "toolStripStatusRefreshTime");
			// 
			// frmOutQ
			// 
			this.AcceptButton = this.cmdClose;
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.CancelButton = this.cmdClose;
			this.Controls.Add(this.statusStrip1);
			this.Controls.Add(this.cmdRefresh);
			this.Controls.Add(this.cmdClose);
			this.Controls.Add(this.groupSelectedMsg);
			this.Controls.Add(this.datagridOutQ);
			this.Name = "frmOutQ";
			this.Load += new System.EventHandler(this.frmOutQ_Load);
			this.Shown += new System.EventHandler(this.frmOutQ_Shown);
			((System.ComponentModel.ISupportInitialize)(this.datagridOutQ)).EndInit();
			this.groupSelectedMsg.ResumeLayout(false);
			this.groupSelectedMsg.PerformLayout();
			this.statusStrip1.ResumeLayout(false);
			this.statusStrip1.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion

		private System.Windows.Forms.DataGridView datagridOutQ;
		private System.Windows.Forms.GroupBox groupSelectedMsg;
		private System.Windows.Forms.TextBox txtSubject;
		private System.Windows.Forms.TextBox txtTo;
		private System.Windows.Forms.TextBox txtFrom;
		private System.Windows.Forms.TextBox txtSize;
		private System.Windows.Forms.TextBox txtFrozenUntil;
		private System.Windows.Forms.TextBox txtQueued;
		private System.Windows.Forms.Label lbSubject;
		private System.Windows.Forms.Label lbTo;
		private System.Windows.Forms.Label lbFrom;
		private System.Windows.Forms.Button cmdFreeze;
		private System.Windows.Forms.Button cmdDelete;
		private System.Windows.Forms.Label lbMsgPriority;
		private System.Windows.Forms.Label lbSize;
		private System.Windows.Forms.Label lbFrozenUntil;
		private System.Windows.Forms.Label lbQueued;
		private System.Windows.Forms.Button cmdClose;
		private System.Windows.Forms.Button cmdRefresh;
		private System.Windows.Forms.DataGridViewTextBoxColumn COL_Queued;
		private System.Windows.Forms.DataGridViewTextBoxColumn COL_From;
		private System.Windows.Forms.DataGridViewTextBoxColumn COL_To;
		private System.Windows.Forms.DataGridViewTextBoxColumn COL_Subject;
		private System.Windows.Forms.DataGridViewTextBoxColumn COL_Size;
		private System.Windows.Forms.Label lbInProgress;
		private System.Windows.Forms.StatusStrip statusStrip1;
		private System.Windows.Forms.ToolStripStatusLabel toolStripStatusMessageCount;
		private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel2;
		private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel1;
		private System.Windows.Forms.ToolStripStatusLabel toolStripStatusRefreshTime;
		private System.Windows.Forms.HelpProvider helpProvider;
		private System.Windows.Forms.TextBox txtTempErr;
		private System.Windows.Forms.Label lbTempErr;
	}
}
