namespace Lannetra.Config.Utility {
    partial class frmRtfRead {
        private System.ComponentModel.IContainer components;
        private Lannetra.Controls.Specials.oclRtbWithEdit rtbLicenseAgreement;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmRtfRead));
            this.rtbLicenseAgreement = new Lannetra.Controls.Specials.oclRtbWithEdit();
            this.SuspendLayout();
            // 
            // rtbLicenseAgreement
            // 
            this.rtbLicenseAgreement.BackColor = System.Drawing.Color.White;
            this.rtbLicenseAgreement.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.rtbLicenseAgreement, "rtbLicenseAgreement");
            this.rtbLicenseAgreement.Name = "rtbLicenseAgreement";
            this.rtbLicenseAgreement.ReadOnly = true;
            this.rtbLicenseAgreement.zRichText = resources.GetString("rtbLicenseAgreement.zRichText");
            // 
            // frmRtfRead
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.rtbLicenseAgreement);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmRtfRead";
            this.ShowInTaskbar = false;
            this.Shown += new System.EventHandler(this.frmTextRead_Shown);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmRtfRead_KeyDown);
            this.ResumeLayout(false);
        }
    }
}
