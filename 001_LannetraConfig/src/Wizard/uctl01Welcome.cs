/*
 * Welcome page of the configuration wizard. It implements IWizardPage so the host form can show
 * it, and its only live control is a display-language combo box. Load fills the combo through
 * oclTemplateSwitchLanguage. When the user picks another language, the handler asks the hosting
 * WizardHost to close via M_CloseByTimer, passing the new language ID. Save, Cancel and the
 * validation members do nothing, so this page never blocks moving on.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using TalneFen;
using System.Windows.Forms;

namespace Lannetra.Config.Wizard
{
    public class uctl01Welcome : UserControl, IWizardPage
    {
        #region constructor
        public uctl01Welcome()
        {
            InitializeComponent();
        }
        #endregion

        #region properties
        public System.Windows.Forms.UserControl Content
        {
            get {
                return this;
            }
        }
        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            // The combo is filled on each Load; it is the only work this page does when shown.
            Lannetra.Templates.oclTemplateSwitchLanguage.AddItemsToCombobox(cmbDisplayLanguage);
        }
        public void Save()
        {
            return;
        }
        public void Cancel()
        {
        }
        public bool IsBusy
        {
            get
            {
                return false;
            }
        }
        public bool PageValid
        {
            get {
                // Always valid, so ValidationMessage stays empty and the host never has a reason
                // to stop here.
                return true;
            }
        }
        public string ValidationMessage
        {
            get
            {
                return String.Empty;
            }
        }
        public int Step { get; set; }

        public string StepLabel
        {
            get {
                return String.Empty;
            }
        }

        /// <summary>
        /// Not set or read anywhere in this class.
        /// </summary>
        public List<oclInternalMailServer.SmtpServerType> RelevantForServerType
        {
            get;
            set;
        }
        #endregion

        #region event handlers
        private void cmbDisplayLanguage_SelectedIndexChanged(object sender, EventArgs e)
        {
            var oNewLang = ((Lannetra.Templates.oclTemplateSwitchLanguage)cmbDisplayLanguage.SelectedItem).PLangID;
            // Requires the page to sit on a WizardHost form: FindForm gives null when unparented,
            // and the cast throws on any other form type.
            WizardHost wizHost = (WizardHost)this.FindForm();
            // Reselecting the language already in use does nothing, so the wizard only closes on a
            // real change.
            if(oNewLang!=wizHost.PUI_Lang)
                wizHost.M_CloseByTimer(oNewLang);
        }
        #endregion

        #region Dispose
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl01Welcome));
            this.lbWelcome = new System.Windows.Forms.Label();
            this.lbGuide = new System.Windows.Forms.Label();
            this.lbWalking = new System.Windows.Forms.Label();
            this.lbMayHang = new System.Windows.Forms.Label();
            this.cmbDisplayLanguage = new System.Windows.Forms.ComboBox();
            this.lbLanguage = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lbWelcome
            // 
            resources.ApplyResources(this.lbWelcome, "lbWelcome");
            this.lbWelcome.Name = "lbWelcome";
            // 
            // lbGuide
            // 
            resources.ApplyResources(this.lbGuide, "lbGuide");
            this.lbGuide.Name = "lbGuide";
            // 
            // lbWalking
            // 
            resources.ApplyResources(this.lbWalking, "lbWalking");
            this.lbWalking.Name = "lbWalking";
            // 
            // lbMayHang
            // 
            resources.ApplyResources(this.lbMayHang, "lbMayHang");
            this.lbMayHang.Name = "lbMayHang";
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
            // uctl01Welcome
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Controls.Add(this.cmbDisplayLanguage);
            this.Controls.Add(this.lbLanguage);
            this.Controls.Add(this.lbMayHang);
            this.Controls.Add(this.lbWalking);
            this.Controls.Add(this.lbGuide);
            this.Controls.Add(this.lbWelcome);
            this.Name = "uctl01Welcome";
            this.ResumeLayout(false);

        }
        #endregion

        #region member variables&methods
        private IContainer components;
        private Label lbWelcome;
        private Label lbGuide;
        private Label lbWalking;
        private Label lbMayHang;
        private ComboBox cmbDisplayLanguage;
        private Label lbLanguage;
        #endregion
    }
}
