namespace Lannetra.Config {
    partial class uctlRecipients {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlRecipients));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            this.cRecipientsBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.lbListHelp = new System.Windows.Forms.Label();
            this.cmdNew = new System.Windows.Forms.Button();
            this.cmdEdit = new System.Windows.Forms.Button();
            this.lbSelectedRecipient = new System.Windows.Forms.Label();
            this.cmdDelete = new System.Windows.Forms.Button();
            this.dgridRecipients = new System.Windows.Forms.DataGridView();
            this.COLSmtpAddress = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COLPop3Server = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COLPop3UserName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COLRoutingCrit = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.cmdCheckSmtpAddresses = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgridRecipients)).BeginInit();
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
            // lbSelectedRecipient
            // 
            resources.ApplyResources(this.lbSelectedRecipient, "lbSelectedRecipient");
            this.lbSelectedRecipient.Name = "lbSelectedRecipient";
            // 
            // cmdDelete
            // 
            resources.ApplyResources(this.cmdDelete, "cmdDelete");
            this.cmdDelete.Name = "cmdDelete";
            this.cmdDelete.UseVisualStyleBackColor = true;
            this.cmdDelete.Click += new System.EventHandler(this.cmdDelete_Click);
            // 
            // dgridRecipients
            // 
            resources.ApplyResources(this.dgridRecipients, "dgridRecipients");
            this.dgridRecipients.AllowUserToAddRows = false;
            this.dgridRecipients.AllowUserToDeleteRows = false;
            this.dgridRecipients.AllowUserToResizeRows = false;
            this.dgridRecipients.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridRecipients.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgridRecipients.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgridRecipients.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.COLSmtpAddress,
            this.COLPop3Server,
            this.COLPop3UserName,
            this.COLRoutingCrit});
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgridRecipients.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgridRecipients.MultiSelect = false;
            this.dgridRecipients.Name = "dgridRecipients";
            this.dgridRecipients.ReadOnly = true;
            this.dgridRecipients.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridRecipients.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
            this.dgridRecipients.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dgridRecipients.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgridRecipients.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgridRecipients_CellDoubleClick);
            this.dgridRecipients.CellMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dgridRecipients_CellMouseClick);
            this.dgridRecipients.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dgridRecipients_ColumnHeaderMouseClick);
            this.dgridRecipients.DataError += new System.Windows.Forms.DataGridViewDataErrorEventHandler(this.dgridRecipients_DataError);
            this.dgridRecipients.RowPrePaint += new System.Windows.Forms.DataGridViewRowPrePaintEventHandler(this.dgridRecipients_RowPrePaint);
            this.dgridRecipients.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dgridRecipients_KeyDown);
            // 
            // COLSmtpAddress
            // 
            this.COLSmtpAddress.DataPropertyName = "PSmtpAddress";
            resources.ApplyResources(this.COLSmtpAddress, "COLSmtpAddress");
            this.COLSmtpAddress.Name = "COLSmtpAddress";
            this.COLSmtpAddress.ReadOnly = true;
            // 
            // COLPop3Server
            // 
            this.COLPop3Server.DataPropertyName = "PPop3Server";
            resources.ApplyResources(this.COLPop3Server, "COLPop3Server");
            this.COLPop3Server.Name = "COLPop3Server";
            this.COLPop3Server.ReadOnly = true;
            // 
            // COLPop3UserName
            // 
            this.COLPop3UserName.DataPropertyName = "PPop3UserName";
            resources.ApplyResources(this.COLPop3UserName, "COLPop3UserName");
            this.COLPop3UserName.Name = "COLPop3UserName";
            this.COLPop3UserName.ReadOnly = true;
            // 
            // COLRoutingCrit
            // 
            resources.ApplyResources(this.COLRoutingCrit, "COLRoutingCrit");
            this.COLRoutingCrit.Name = "COLRoutingCrit";
            this.COLRoutingCrit.ReadOnly = true;
            // 
            // cmdCheckSmtpAddresses
            // 
            resources.ApplyResources(this.cmdCheckSmtpAddresses, "cmdCheckSmtpAddresses");
            this.cmdCheckSmtpAddresses.Name = "cmdCheckSmtpAddresses";
            this.cmdCheckSmtpAddresses.UseVisualStyleBackColor = true;
            this.cmdCheckSmtpAddresses.Click += new System.EventHandler(this.cmdCheckSmtpAddresses_Click);
            // 
            // uctlRecipients
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.cmdCheckSmtpAddresses);
            this.Controls.Add(this.lbListHelp);
            this.Controls.Add(this.cmdNew);
            this.Controls.Add(this.cmdEdit);
            this.Controls.Add(this.lbSelectedRecipient);
            this.Controls.Add(this.cmdDelete);
            this.Controls.Add(this.dgridRecipients);
            this.MinimumSize = new System.Drawing.Size(500, 100);
            this.Name = "uctlRecipients";
            ((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgridRecipients)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.DataGridView dgridRecipients;
        private System.Windows.Forms.Button cmdDelete;
        private System.Windows.Forms.BindingSource cRecipientsBindingSource;
        private System.Windows.Forms.Label lbSelectedRecipient;
        private System.Windows.Forms.Button cmdEdit;
        private System.Windows.Forms.Button cmdNew;
        private System.Windows.Forms.DataGridViewTextBoxColumn COLSmtpAddress;
        private System.Windows.Forms.DataGridViewTextBoxColumn COLPop3Server;
        private System.Windows.Forms.DataGridViewTextBoxColumn COLPop3UserName;
        private System.Windows.Forms.DataGridViewTextBoxColumn COLRoutingCrit;
        private System.Windows.Forms.Label lbListHelp;
        private System.Windows.Forms.Button cmdCheckSmtpAddresses;
    }
}
