namespace Lannetra.Config
{
    partial class uctlPop3Accounts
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

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlPop3Accounts));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            this.cRecipientsBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.lbListHelp = new System.Windows.Forms.Label();
            this.cmdNew = new System.Windows.Forms.Button();
            this.cmdEdit = new System.Windows.Forms.Button();
            this.lbSelectedPop3Account = new System.Windows.Forms.Label();
            this.cmdDelete = new System.Windows.Forms.Button();
            this.dgridPop3Accounts = new System.Windows.Forms.DataGridView();
            this.COLServer = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COLUsername = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COLComment = new System.Windows.Forms.DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgridPop3Accounts)).BeginInit();
            this.SuspendLayout();
            // 
            // cRecipientsBindingSource
            // 
            this.cRecipientsBindingSource.DataMember = "PList";
            this.cRecipientsBindingSource.DataSource = typeof(TalneFen.oclRecipients);
            // 
            // lbListHelp
            // 
            resources.ApplyResources(this.lbListHelp, "lbListHelp");
            this.lbListHelp.Name = "lbListHelp";
            // 
            // cmdNew
            // 
            resources.ApplyResources(this.cmdNew, "cmdNew");
            this.cmdNew.Name = "cmdNew";
            this.cmdNew.UseVisualStyleBackColor = true;
            this.cmdNew.Click += new System.EventHandler(this.cmdNew_click);
            // 
            // cmdEdit
            // 
            resources.ApplyResources(this.cmdEdit, "cmdEdit");
            this.cmdEdit.Name = "cmdEdit";
            this.cmdEdit.UseVisualStyleBackColor = true;
            this.cmdEdit.Click += new System.EventHandler(this.cmdEdit_click);
            // 
            // lbSelectedPop3Account
            // 
            resources.ApplyResources(this.lbSelectedPop3Account, "lbSelectedPop3Account");
            this.lbSelectedPop3Account.Name = "lbSelectedPop3Account";
            // 
            // cmdDelete
            // 
            resources.ApplyResources(this.cmdDelete, "cmdDelete");
            this.cmdDelete.Name = "cmdDelete";
            this.cmdDelete.UseVisualStyleBackColor = true;
            this.cmdDelete.Click += new System.EventHandler(this.cmdDelete_Click);
            // 
            // dgridPop3Accounts
            // 
            this.dgridPop3Accounts.AllowUserToAddRows = false;
            this.dgridPop3Accounts.AllowUserToDeleteRows = false;
            this.dgridPop3Accounts.AllowUserToResizeRows = false;
            resources.ApplyResources(this.dgridPop3Accounts, "dgridPop3Accounts");
            this.dgridPop3Accounts.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridPop3Accounts.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgridPop3Accounts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgridPop3Accounts.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.COLServer,
            this.COLUsername,
            this.COLComment});
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgridPop3Accounts.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgridPop3Accounts.MultiSelect = false;
            this.dgridPop3Accounts.Name = "dgridPop3Accounts";
            this.dgridPop3Accounts.ReadOnly = true;
            this.dgridPop3Accounts.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridPop3Accounts.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
            this.dgridPop3Accounts.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dgridPop3Accounts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgridPop3Accounts.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgridPop3Accounts_CellDoubleClick);
            this.dgridPop3Accounts.CellMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dgridPop3Accounts_CellMouseClick);
            this.dgridPop3Accounts.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dgridPop3Accounts_ColumnHeaderMouseClick);
            this.dgridPop3Accounts.RowPrePaint += new System.Windows.Forms.DataGridViewRowPrePaintEventHandler(this.dgridPop3Accounts_RowPrePaint);
            this.dgridPop3Accounts.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dgridPop3Accounts_KeyDown);
            // 
            // COLServer
            // 
            this.COLServer.DataPropertyName = "PServer";
            resources.ApplyResources(this.COLServer, "COLServer");
            this.COLServer.Name = "COLServer";
            this.COLServer.ReadOnly = true;
            // 
            // COLUsername
            // 
            this.COLUsername.DataPropertyName = "PUsername";
            resources.ApplyResources(this.COLUsername, "COLUsername");
            this.COLUsername.Name = "COLUsername";
            this.COLUsername.ReadOnly = true;
            // 
            // COLComment
            // 
            this.COLComment.DataPropertyName = "PComment";
            resources.ApplyResources(this.COLComment, "COLComment");
            this.COLComment.Name = "COLComment";
            this.COLComment.ReadOnly = true;
            // 
            // uctlPop3Accounts
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.lbListHelp);
            this.Controls.Add(this.cmdNew);
            this.Controls.Add(this.cmdEdit);
            this.Controls.Add(this.lbSelectedPop3Account);
            this.Controls.Add(this.cmdDelete);
            this.Controls.Add(this.dgridPop3Accounts);
            this.MinimumSize = new System.Drawing.Size(568, 450);
            this.Name = "uctlPop3Accounts";
            ((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgridPop3Accounts)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.DataGridView dgridPop3Accounts;
        private System.Windows.Forms.Button cmdDelete;
        private System.Windows.Forms.BindingSource cRecipientsBindingSource;
        private System.Windows.Forms.Label lbSelectedPop3Account;
        private System.Windows.Forms.Button cmdEdit;
        private System.Windows.Forms.Button cmdNew;
        private System.Windows.Forms.DataGridViewTextBoxColumn COLServer;
        private System.Windows.Forms.DataGridViewTextBoxColumn COLUsername;
        private System.Windows.Forms.DataGridViewTextBoxColumn COLComment;
        private System.Windows.Forms.Label lbListHelp;
    }
}
