namespace Lannetra.Config.Utility
{
    partial class frmTryConnection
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmTryConnection));
            this.txtLog = new System.Windows.Forms.TextBox();
            this.cmdClose = new System.Windows.Forms.Button();
            this.lbGoodNews = new System.Windows.Forms.Label();
            this.lbColorFrame = new System.Windows.Forms.Label();
            this.lbInstructions = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // txtLog
            // 
            resources.ApplyResources(this.txtLog, "txtLog");
            this.txtLog.BackColor = System.Drawing.Color.White;
            this.txtLog.Name = "txtLog";
            this.txtLog.ReadOnly = true;
            // 
            // cmdClose
            // 
            resources.ApplyResources(this.cmdClose, "cmdClose");
            this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdClose.Name = "cmdClose";
            this.cmdClose.UseVisualStyleBackColor = true;
            this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
            // 
            // lbGoodNews
            // 
            resources.ApplyResources(this.lbGoodNews, "lbGoodNews");
            this.lbGoodNews.Name = "lbGoodNews";
            // 
            // lbColorFrame
            // 
            resources.ApplyResources(this.lbColorFrame, "lbColorFrame");
            this.lbColorFrame.BackColor = System.Drawing.Color.ForestGreen;
            this.lbColorFrame.Name = "lbColorFrame";
            // 
            // lbInstructions
            // 
            resources.ApplyResources(this.lbInstructions, "lbInstructions");
            this.lbInstructions.Name = "lbInstructions";
            // 
            // frmTryConnection
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdClose;
            this.Controls.Add(this.lbInstructions);
            this.Controls.Add(this.lbGoodNews);
            this.Controls.Add(this.lbColorFrame);
            this.Controls.Add(this.cmdClose);
            this.Controls.Add(this.txtLog);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmTryConnection";
            this.ShowInTaskbar = false;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmTryConnection_FormClosing);
            this.Shown += new System.EventHandler(this.frmTryConnection_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TextBox txtLog;
        private System.Windows.Forms.Button cmdClose;
        private System.Windows.Forms.Label lbGoodNews;
        private System.Windows.Forms.Label lbColorFrame;
        private System.Windows.Forms.Label lbInstructions;
    }
}
