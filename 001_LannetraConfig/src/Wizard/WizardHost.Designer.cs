namespace Lannetra.Config.Wizard
{
    partial class WizardHost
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(WizardHost));
            this.tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.btnPrevious = new System.Windows.Forms.Button();
            this.btnNext = new System.Windows.Forms.Button();
            this.btnFinish = new System.Windows.Forms.Button();
            this.contentPanel = new System.Windows.Forms.Panel();
            this.panelPmgService = new System.Windows.Forms.Panel();
            this.lbPmgServiceOperations = new System.Windows.Forms.Label();
            this.lbTitle = new System.Windows.Forms.Label();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.timerClose = new System.Windows.Forms.Timer(this.components);
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.timStartService = new System.Windows.Forms.Timer(this.components);
            this.tableLayoutPanel.SuspendLayout();
            this.contentPanel.SuspendLayout();
            this.panelPmgService.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanel
            // 
            resources.ApplyResources(this.tableLayoutPanel, "tableLayoutPanel");
            this.tableLayoutPanel.Controls.Add(this.btnPrevious, 1, 2);
            this.tableLayoutPanel.Controls.Add(this.btnNext, 2, 2);
            this.tableLayoutPanel.Controls.Add(this.btnFinish, 3, 2);
            this.tableLayoutPanel.Controls.Add(this.contentPanel, 0, 1);
            this.tableLayoutPanel.Controls.Add(this.progressBar, 0, 0);
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            // 
            // btnPrevious
            // 
            resources.ApplyResources(this.btnPrevious, "btnPrevious");
            this.btnPrevious.Name = "btnPrevious";
            this.btnPrevious.UseVisualStyleBackColor = true;
            this.btnPrevious.Click += new System.EventHandler(this.btnPrevious_Click);
            // 
            // btnNext
            // 
            resources.ApplyResources(this.btnNext, "btnNext");
            this.btnNext.Name = "btnNext";
            this.btnNext.UseVisualStyleBackColor = true;
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            // 
            // btnFinish
            // 
            resources.ApplyResources(this.btnFinish, "btnFinish");
            this.btnFinish.Name = "btnFinish";
            this.btnFinish.UseVisualStyleBackColor = true;
            this.btnFinish.Click += new System.EventHandler(this.btnFinish_Click);
            // 
            // contentPanel
            // 
            this.tableLayoutPanel.SetColumnSpan(this.contentPanel, 4);
            this.contentPanel.Controls.Add(this.panelPmgService);
            resources.ApplyResources(this.contentPanel, "contentPanel");
            this.contentPanel.Name = "contentPanel";
            // 
            // panelPmgService
            // 
            resources.ApplyResources(this.panelPmgService, "panelPmgService");
            this.panelPmgService.BackColor = System.Drawing.SystemColors.Info;
            this.panelPmgService.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panelPmgService.Controls.Add(this.lbPmgServiceOperations);
            this.panelPmgService.Controls.Add(this.lbTitle);
            this.panelPmgService.Name = "panelPmgService";
            // 
            // lbPmgServiceOperations
            // 
            resources.ApplyResources(this.lbPmgServiceOperations, "lbPmgServiceOperations");
            this.lbPmgServiceOperations.Name = "lbPmgServiceOperations";
            // 
            // lbTitle
            // 
            resources.ApplyResources(this.lbTitle, "lbTitle");
            this.lbTitle.Name = "lbTitle";
            // 
            // progressBar
            // 
            this.tableLayoutPanel.SetColumnSpan(this.progressBar, 4);
            resources.ApplyResources(this.progressBar, "progressBar");
            this.progressBar.Name = "progressBar";
            // 
            // timerClose
            // 
            this.timerClose.Tick += new System.EventHandler(this.timerClose_Tick);
            // 
            // timStartService
            // 
            this.timStartService.Interval = 1000;
            this.timStartService.Tick += new System.EventHandler(this.timStartService_Tick);
            // 
            // WizardHost
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tableLayoutPanel);
            this.Name = "WizardHost";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.WizardHost_FormClosing);
            this.tableLayoutPanel.ResumeLayout(false);
            this.contentPanel.ResumeLayout(false);
            this.panelPmgService.ResumeLayout(false);
            this.panelPmgService.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel;
        private System.Windows.Forms.Button btnPrevious;
        private System.Windows.Forms.Button btnNext;
        private System.Windows.Forms.Button btnFinish;
        private System.Windows.Forms.Panel contentPanel;
        private System.Windows.Forms.ProgressBar progressBar;
        private System.Windows.Forms.Timer timerClose;
        private System.Windows.Forms.HelpProvider helpProvider;
        private System.Windows.Forms.Panel panelPmgService;
        private System.Windows.Forms.Label lbPmgServiceOperations;
        private System.Windows.Forms.Label lbTitle;
        private System.Windows.Forms.Timer timStartService;
    }
}
