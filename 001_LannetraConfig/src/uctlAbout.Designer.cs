namespace Lannetra.Config
{
    partial class uctlAbout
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
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlAbout));
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.lbRecipientsFile = new System.Windows.Forms.Label();
            this.cmbDisplayLanguage = new System.Windows.Forms.ComboBox();
            this.lbLanguage = new System.Windows.Forms.Label();
            this.lbVerTag = new System.Windows.Forms.Label();
            this.lbVersion = new System.Windows.Forms.Label();
            this.lbConfigFile = new System.Windows.Forms.Label();
            this.txtEmailSupport = new System.Windows.Forms.TextBox();
            this.linkHttpBelbedor = new System.Windows.Forms.LinkLabel();
            this.pictureBelbedor = new System.Windows.Forms.PictureBox();
            this.groupboxSupport = new System.Windows.Forms.GroupBox();
            this.cmdImportSuppID = new System.Windows.Forms.Button();
            this.lbSupportContractExpires = new System.Windows.Forms.Label();
            this.txtSupportContractID = new System.Windows.Forms.TextBox();
            this.lbContractID = new System.Windows.Forms.Label();
            this.linkCheckforUpgrade = new System.Windows.Forms.LinkLabel();
            this.groupboxLicenseKey = new System.Windows.Forms.GroupBox();
            this.cmdLicenseAgreement = new System.Windows.Forms.Button();
            this.cmdActivateLicKey = new System.Windows.Forms.Button();
            this.txtFingerprint = new System.Windows.Forms.TextBox();
            this.lbLicensekeyFingerprint = new System.Windows.Forms.Label();
            this.lbLicenseOptions = new System.Windows.Forms.Label();
            this.lbExpires = new System.Windows.Forms.Label();
            this.lbNumberPop3Accounts = new System.Windows.Forms.Label();
            this.lbLicensee = new System.Windows.Forms.Label();
            this.lbAccountsFile = new System.Windows.Forms.Label();
            this.cmdStartWizard = new System.Windows.Forms.Button();
            this.timerCloseForLangChange = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBelbedor)).BeginInit();
            this.groupboxSupport.SuspendLayout();
            this.groupboxLicenseKey.SuspendLayout();
            this.SuspendLayout();
            // 
            // lbRecipientsFile
            // 
            resources.ApplyResources(this.lbRecipientsFile, "lbRecipientsFile");
            this.lbRecipientsFile.Name = "lbRecipientsFile";
            this.lbRecipientsFile.DoubleClick += new System.EventHandler(this.lbRecipientsFile_DoubleClick);
            // 
            // cmbDisplayLanguage
            // 
            this.cmbDisplayLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDisplayLanguage.FormattingEnabled = true;
            resources.ApplyResources(this.cmbDisplayLanguage, "cmbDisplayLanguage");
            this.cmbDisplayLanguage.Name = "cmbDisplayLanguage";
            this.cmbDisplayLanguage.SelectedIndexChanged += new System.EventHandler(this.cmbDisplayLanguage_SelectedIndexChanged);
            // 
            // lbLanguage
            // 
            resources.ApplyResources(this.lbLanguage, "lbLanguage");
            this.lbLanguage.Name = "lbLanguage";
            // 
            // lbVerTag
            // 
            resources.ApplyResources(this.lbVerTag, "lbVerTag");
            this.lbVerTag.BackColor = System.Drawing.Color.Transparent;
            this.lbVerTag.Name = "lbVerTag";
            // 
            // lbVersion
            // 
            resources.ApplyResources(this.lbVersion, "lbVersion");
            this.lbVersion.Name = "lbVersion";
            // 
            // lbConfigFile
            // 
            resources.ApplyResources(this.lbConfigFile, "lbConfigFile");
            this.lbConfigFile.Name = "lbConfigFile";
            // 
            // txtEmailSupport
            // 
            this.txtEmailSupport.BackColor = System.Drawing.Color.White;
            this.txtEmailSupport.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.txtEmailSupport, "txtEmailSupport");
            this.txtEmailSupport.Name = "txtEmailSupport";
            this.txtEmailSupport.ReadOnly = true;
            // 
            // linkHttpBelbedor
            // 
            resources.ApplyResources(this.linkHttpBelbedor, "linkHttpBelbedor");
            this.linkHttpBelbedor.Name = "linkHttpBelbedor";
            this.linkHttpBelbedor.TabStop = true;
            this.linkHttpBelbedor.VisitedLinkColor = System.Drawing.Color.Blue;
            this.linkHttpBelbedor.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkHttpBelbedor_LinkClicked);
            // 
            // pictureBelbedor
            // 
            resources.ApplyResources(this.pictureBelbedor, "pictureBelbedor");
            this.pictureBelbedor.Name = "pictureBelbedor";
            this.pictureBelbedor.TabStop = false;
            // 
            // groupboxSupport
            // 
            resources.ApplyResources(this.groupboxSupport, "groupboxSupport");
            this.groupboxSupport.Controls.Add(this.cmdImportSuppID);
            this.groupboxSupport.Controls.Add(this.lbSupportContractExpires);
            this.groupboxSupport.Controls.Add(this.txtSupportContractID);
            this.groupboxSupport.Controls.Add(this.lbContractID);
            this.groupboxSupport.Controls.Add(this.linkCheckforUpgrade);
            this.groupboxSupport.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxSupport.Name = "groupboxSupport";
            this.groupboxSupport.TabStop = false;
            this.groupboxSupport.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // cmdImportSuppID
            // 
            resources.ApplyResources(this.cmdImportSuppID, "cmdImportSuppID");
            this.cmdImportSuppID.Name = "cmdImportSuppID";
            this.cmdImportSuppID.UseVisualStyleBackColor = true;
            this.cmdImportSuppID.Click += new System.EventHandler(this.cmdImportSuppID_Click);
            // 
            // lbSupportContractExpires
            // 
            resources.ApplyResources(this.lbSupportContractExpires, "lbSupportContractExpires");
            this.lbSupportContractExpires.Name = "lbSupportContractExpires";
            // 
            // txtSupportContractID
            // 
            resources.ApplyResources(this.txtSupportContractID, "txtSupportContractID");
            this.txtSupportContractID.BackColor = System.Drawing.Color.White;
            this.txtSupportContractID.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtSupportContractID.Name = "txtSupportContractID";
            this.txtSupportContractID.ReadOnly = true;
            // 
            // lbContractID
            // 
            resources.ApplyResources(this.lbContractID, "lbContractID");
            this.lbContractID.Name = "lbContractID";
            // 
            // linkCheckforUpgrade
            // 
            resources.ApplyResources(this.linkCheckforUpgrade, "linkCheckforUpgrade");
            this.linkCheckforUpgrade.Name = "linkCheckforUpgrade";
            this.linkCheckforUpgrade.TabStop = true;
            this.linkCheckforUpgrade.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkCheckforUpgrade_LinkClicked);
            // 
            // groupboxLicenseKey
            // 
            resources.ApplyResources(this.groupboxLicenseKey, "groupboxLicenseKey");
            this.groupboxLicenseKey.Controls.Add(this.cmdLicenseAgreement);
            this.groupboxLicenseKey.Controls.Add(this.cmdActivateLicKey);
            this.groupboxLicenseKey.Controls.Add(this.txtFingerprint);
            this.groupboxLicenseKey.Controls.Add(this.lbLicensekeyFingerprint);
            this.groupboxLicenseKey.Controls.Add(this.lbLicenseOptions);
            this.groupboxLicenseKey.Controls.Add(this.lbExpires);
            this.groupboxLicenseKey.Controls.Add(this.lbNumberPop3Accounts);
            this.groupboxLicenseKey.Controls.Add(this.lbLicensee);
            this.groupboxLicenseKey.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxLicenseKey.Name = "groupboxLicenseKey";
            this.groupboxLicenseKey.TabStop = false;
            this.groupboxLicenseKey.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // cmdLicenseAgreement
            // 
            resources.ApplyResources(this.cmdLicenseAgreement, "cmdLicenseAgreement");
            this.cmdLicenseAgreement.Name = "cmdLicenseAgreement";
            this.cmdLicenseAgreement.UseVisualStyleBackColor = true;
            this.cmdLicenseAgreement.Click += new System.EventHandler(this.cmdLicenseAgreement_Click);
            // 
            // cmdActivateLicKey
            // 
            resources.ApplyResources(this.cmdActivateLicKey, "cmdActivateLicKey");
            this.cmdActivateLicKey.Name = "cmdActivateLicKey";
            this.cmdActivateLicKey.UseVisualStyleBackColor = true;
            this.cmdActivateLicKey.Click += new System.EventHandler(this.cmdActivateLicKey_Click);
            // 
            // txtFingerprint
            // 
            this.txtFingerprint.BackColor = System.Drawing.Color.White;
            this.txtFingerprint.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.txtFingerprint, "txtFingerprint");
            this.txtFingerprint.Name = "txtFingerprint";
            this.txtFingerprint.ReadOnly = true;
            // 
            // lbLicensekeyFingerprint
            // 
            resources.ApplyResources(this.lbLicensekeyFingerprint, "lbLicensekeyFingerprint");
            this.lbLicensekeyFingerprint.Name = "lbLicensekeyFingerprint";
            // 
            // lbLicenseOptions
            // 
            resources.ApplyResources(this.lbLicenseOptions, "lbLicenseOptions");
            this.lbLicenseOptions.Name = "lbLicenseOptions";
            // 
            // lbExpires
            // 
            resources.ApplyResources(this.lbExpires, "lbExpires");
            this.lbExpires.BackColor = System.Drawing.Color.Transparent;
            this.lbExpires.Name = "lbExpires";
            // 
            // lbNumberPop3Accounts
            // 
            resources.ApplyResources(this.lbNumberPop3Accounts, "lbNumberPop3Accounts");
            this.lbNumberPop3Accounts.Name = "lbNumberPop3Accounts";
            // 
            // lbLicensee
            // 
            resources.ApplyResources(this.lbLicensee, "lbLicensee");
            this.lbLicensee.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbLicensee.Name = "lbLicensee";
            // 
            // lbAccountsFile
            // 
            resources.ApplyResources(this.lbAccountsFile, "lbAccountsFile");
            this.lbAccountsFile.Name = "lbAccountsFile";
            this.lbAccountsFile.DoubleClick += new System.EventHandler(this.lbAccountsFile_DoubleClick);
            // 
            // cmdStartWizard
            // 
            resources.ApplyResources(this.cmdStartWizard, "cmdStartWizard");
            this.cmdStartWizard.Name = "cmdStartWizard";
            this.cmdStartWizard.UseVisualStyleBackColor = true;
            this.cmdStartWizard.Click += new System.EventHandler(this.cmdStartWizard_Click);
            // 
            // timerCloseForLangChange
            // 
            this.timerCloseForLangChange.Tick += new System.EventHandler(this.timerCloseForLangChange_Tick);
            // 
            // uctlAbout
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.cmdStartWizard);
            this.Controls.Add(this.lbRecipientsFile);
            this.Controls.Add(this.lbAccountsFile);
            this.Controls.Add(this.cmbDisplayLanguage);
            this.Controls.Add(this.lbLanguage);
            this.Controls.Add(this.lbVerTag);
            this.Controls.Add(this.lbVersion);
            this.Controls.Add(this.lbConfigFile);
            this.Controls.Add(this.txtEmailSupport);
            this.Controls.Add(this.linkHttpBelbedor);
            this.Controls.Add(this.pictureBelbedor);
            this.Controls.Add(this.groupboxSupport);
            this.Controls.Add(this.groupboxLicenseKey);
            this.Name = "uctlAbout";
            ((System.ComponentModel.ISupportInitialize)(this.pictureBelbedor)).EndInit();
            this.groupboxSupport.ResumeLayout(false);
            this.groupboxSupport.PerformLayout();
            this.groupboxLicenseKey.ResumeLayout(false);
            this.groupboxLicenseKey.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.GroupBox groupboxLicenseKey;
        private System.Windows.Forms.GroupBox groupboxSupport;
        private System.Windows.Forms.LinkLabel linkCheckforUpgrade;
        private System.Windows.Forms.TextBox txtFingerprint;
        private System.Windows.Forms.Label lbLicensekeyFingerprint;
        private System.Windows.Forms.Label lbLicenseOptions;
        private System.Windows.Forms.Label lbExpires;
        private System.Windows.Forms.Label lbNumberPop3Accounts;
        private System.Windows.Forms.Label lbLicensee;
        private System.Windows.Forms.PictureBox pictureBelbedor;
        private System.Windows.Forms.LinkLabel linkHttpBelbedor;
        private System.Windows.Forms.TextBox txtEmailSupport;
        private System.Windows.Forms.Label lbConfigFile;
        private System.Windows.Forms.Button cmdActivateLicKey;
        private System.Windows.Forms.TextBox txtSupportContractID;
        private System.Windows.Forms.Label lbContractID;
        private System.Windows.Forms.Label lbSupportContractExpires;
        private System.Windows.Forms.Button cmdLicenseAgreement;
        private System.Windows.Forms.Label lbVersion;
        private System.Windows.Forms.Button cmdImportSuppID;
        private System.Windows.Forms.Label lbVerTag;
        private System.Windows.Forms.ToolTip toolTip;
        private System.Windows.Forms.Label lbLanguage;
        private System.Windows.Forms.ComboBox cmbDisplayLanguage;
        private System.Windows.Forms.Label lbAccountsFile;
        private System.Windows.Forms.Label lbRecipientsFile;
        private System.Windows.Forms.Button cmdStartWizard;

        private System.Windows.Forms.Timer timerCloseForLangChange;
    }
}
