namespace Lannetra.Config
{
    partial class uctlRules
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.DataGridView dgridRules;
        private System.Windows.Forms.Button cmdDelete;
        private System.Windows.Forms.BindingSource cRecipientsBindingSource;
        private System.Windows.Forms.Label lbSelectedRule;
        private System.Windows.Forms.Button cmdEdit;
        private System.Windows.Forms.Button cmdNew;
        private System.Windows.Forms.Button cmdMoveUp;
        private System.Windows.Forms.Button cmdMoveDown;
        private System.Windows.Forms.DataGridViewCheckBoxColumn COLEnabled;
        private System.Windows.Forms.DataGridViewTextBoxColumn COLName;
        private System.Windows.Forms.DataGridViewTextBoxColumn COLType;
        private System.Windows.Forms.Button cmdSpamDetection;
        private System.Windows.Forms.Button cmdVirusCheck;
        private System.Windows.Forms.ToolTip toolTip;
        private System.Windows.Forms.Label lbListHelp;
        private System.Windows.Forms.Label lbRulesProcessing;
        private System.Windows.Forms.Label lbNotAllowed;
        private System.Windows.Forms.Button cmdTryContentCheck;
        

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
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlRules));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            this.cRecipientsBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.cmdMoveDown = new System.Windows.Forms.Button();
            this.cmdMoveUp = new System.Windows.Forms.Button();
            this.lbRulesProcessing = new System.Windows.Forms.Label();
            this.lbListHelp = new System.Windows.Forms.Label();
            this.cmdVirusCheck = new System.Windows.Forms.Button();
            this.cmdSpamDetection = new System.Windows.Forms.Button();
            this.cmdNew = new System.Windows.Forms.Button();
            this.cmdEdit = new System.Windows.Forms.Button();
            this.lbSelectedRule = new System.Windows.Forms.Label();
            this.cmdDelete = new System.Windows.Forms.Button();
            this.dgridRules = new System.Windows.Forms.DataGridView();
            this.COLEnabled = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.COLName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COLType = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.lbNotAllowed = new System.Windows.Forms.Label();
            this.cmdTryContentCheck = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgridRules)).BeginInit();
            this.SuspendLayout();
            // 
            // cRecipientsBindingSource
            // 
            this.cRecipientsBindingSource.DataMember = "PList";
            this.cRecipientsBindingSource.DataSource = typeof(TalneFen.oclRecipients);
            // 
            // cmdMoveDown
            // 
            resources.ApplyResources(this.cmdMoveDown, "cmdMoveDown");
            this.cmdMoveDown.Name = "cmdMoveDown";
            this.toolTip.SetToolTip(this.cmdMoveDown, resources.GetString("cmdMoveDown.ToolTip"));
            this.cmdMoveDown.UseVisualStyleBackColor = true;
            this.cmdMoveDown.Click += new System.EventHandler(this.cmdMoveDown_Click);
            // 
            // cmdMoveUp
            // 
            resources.ApplyResources(this.cmdMoveUp, "cmdMoveUp");
            this.cmdMoveUp.Name = "cmdMoveUp";
            this.toolTip.SetToolTip(this.cmdMoveUp, resources.GetString("cmdMoveUp.ToolTip"));
            this.cmdMoveUp.UseVisualStyleBackColor = true;
            this.cmdMoveUp.Click += new System.EventHandler(this.cmdMoveUp_Click);
            // 
            // lbRulesProcessing
            // 
            resources.ApplyResources(this.lbRulesProcessing, "lbRulesProcessing");
            this.lbRulesProcessing.Name = "lbRulesProcessing";
            // 
            // lbListHelp
            // 
            resources.ApplyResources(this.lbListHelp, "lbListHelp");
            this.lbListHelp.Name = "lbListHelp";
            // 
            // cmdVirusCheck
            // 
            resources.ApplyResources(this.cmdVirusCheck, "cmdVirusCheck");
            this.cmdVirusCheck.Name = "cmdVirusCheck";
            this.cmdVirusCheck.UseVisualStyleBackColor = true;
            this.cmdVirusCheck.Click += new System.EventHandler(this.cmdVirusCheck_Click);
            // 
            // cmdSpamDetection
            // 
            resources.ApplyResources(this.cmdSpamDetection, "cmdSpamDetection");
            this.cmdSpamDetection.Name = "cmdSpamDetection";
            this.cmdSpamDetection.UseVisualStyleBackColor = true;
            this.cmdSpamDetection.Click += new System.EventHandler(this.cmdSpamDetection_Click);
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
            // lbSelectedRule
            // 
            resources.ApplyResources(this.lbSelectedRule, "lbSelectedRule");
            this.lbSelectedRule.Name = "lbSelectedRule";
            // 
            // cmdDelete
            // 
            resources.ApplyResources(this.cmdDelete, "cmdDelete");
            this.cmdDelete.Name = "cmdDelete";
            this.cmdDelete.UseVisualStyleBackColor = true;
            this.cmdDelete.Click += new System.EventHandler(this.cmdDelete_Click);
            // 
            // dgridRules
            // 
            this.dgridRules.AllowUserToAddRows = false;
            this.dgridRules.AllowUserToDeleteRows = false;
            this.dgridRules.AllowUserToResizeRows = false;
            resources.ApplyResources(this.dgridRules, "dgridRules");
            this.dgridRules.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridRules.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgridRules.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgridRules.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.COLEnabled,
            this.COLName,
            this.COLType});
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgridRules.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgridRules.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.dgridRules.MultiSelect = false;
            this.dgridRules.Name = "dgridRules";
            this.dgridRules.ReadOnly = true;
            this.dgridRules.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridRules.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
            this.dgridRules.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dgridRules.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgridRules.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgridRules_CellDoubleClick);
            this.dgridRules.SelectionChanged += new System.EventHandler(this.dgridRules_SelectionChanged);
            this.dgridRules.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dgridRules_KeyDown);
            this.dgridRules.PreviewKeyDown += new System.Windows.Forms.PreviewKeyDownEventHandler(this.dgridRules_PreviewKeyDown);
            // 
            // COLEnabled
            // 
            this.COLEnabled.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.COLEnabled.DataPropertyName = "PfEnabled";
            this.COLEnabled.DividerWidth = 2;
            this.COLEnabled.FillWeight = 1F;
            resources.ApplyResources(this.COLEnabled, "COLEnabled");
            this.COLEnabled.Name = "COLEnabled";
            this.COLEnabled.ReadOnly = true;
            this.COLEnabled.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.COLEnabled.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            // 
            // COLName
            // 
            this.COLName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.COLName.DataPropertyName = "PName";
            this.COLName.DividerWidth = 2;
            resources.ApplyResources(this.COLName, "COLName");
            this.COLName.Name = "COLName";
            this.COLName.ReadOnly = true;
            // 
            // COLType
            // 
            this.COLType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.COLType.DataPropertyName = "PType";
            this.COLType.DividerWidth = 2;
            this.COLType.FillWeight = 1F;
            resources.ApplyResources(this.COLType, "COLType");
            this.COLType.Name = "COLType";
            this.COLType.ReadOnly = true;
            // 
            // lbNotAllowed
            // 
            resources.ApplyResources(this.lbNotAllowed, "lbNotAllowed");
            this.lbNotAllowed.BackColor = System.Drawing.Color.Khaki;
            this.lbNotAllowed.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbNotAllowed.Name = "lbNotAllowed";
            // 
            // cmdTryContentCheck
            // 
            resources.ApplyResources(this.cmdTryContentCheck, "cmdTryContentCheck");
            this.cmdTryContentCheck.Name = "cmdTryContentCheck";
            this.cmdTryContentCheck.UseVisualStyleBackColor = true;
            this.cmdTryContentCheck.Click += new System.EventHandler(this.cmdTryContentCheck_Click);
            // 
            // uctlRules
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.cmdTryContentCheck);
            this.Controls.Add(this.lbNotAllowed);
            this.Controls.Add(this.lbRulesProcessing);
            this.Controls.Add(this.lbListHelp);
            this.Controls.Add(this.cmdVirusCheck);
            this.Controls.Add(this.cmdSpamDetection);
            this.Controls.Add(this.cmdMoveDown);
            this.Controls.Add(this.cmdMoveUp);
            this.Controls.Add(this.cmdNew);
            this.Controls.Add(this.cmdEdit);
            this.Controls.Add(this.lbSelectedRule);
            this.Controls.Add(this.cmdDelete);
            this.Controls.Add(this.dgridRules);
            this.MinimumSize = new System.Drawing.Size(568, 450);
            this.Name = "uctlRules";
            ((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgridRules)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

    }
}
