/*
 * Wizard page that only shows Domino setup instructions built from the shared configuration; it
 * saves nothing and always passes validation. Load has the host form settle the outgoing listen
 * port. It then fills placeholders in the explanation labels with the incoming port, the outgoing
 * listen port and the address Domino should send outgoing mail to. The outgoing parts appear only
 * when POutgoing.P_TakeCareOf is set.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using TalneFen;
using PmgResources.Properties;
using GenUtilC;

namespace Lannetra.Config.Wizard
{
    public class uctl04MailServerDomino : UserControl, IWizardPage
    {

    #region Interface to WizardHost
        public UserControl Content
        {
            get
            {
                return this;
            }
        }
    #endregion

    #region IWizardPage members

        private WizardHost.CWizConfig moWizConfig;
        /// <summary>
        /// Each label whose text gets formatted has its own field for
        /// WizardHost.ControlTextSaveAndRestore.
        /// </summary>
        string m_linklabelSeeWeb = string.Empty;
        string m_lbCurrentServerDocExpl = string.Empty;
        string m_lbConfigSettingsExpl = string.Empty;

        public uctl04MailServerDomino()
        {
            InitializeComponent();
        }

        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            moWizConfig = oWizConfig;
            // FindForm supplies the host, so this page must already sit on the WizardHost form
            // when Load runs; otherwise the call below fails on null.
            WizardHost oWizForm = (WizardHost)(object)FindForm();
            // Runs before P_intListenOnPort is read below, so the text shows the port as settled
            // by this call.
            oWizForm.CheckAndSetOutgoingListenPort();

            WizardHost.ControlTextSaveAndRestore(linklabelSeeWeb, ref m_linklabelSeeWeb);
            oclUtilC.LinkLabelAddLink(linklabelSeeWeb, oclConfig.URL_Pmg + Resources.GEN_LangFolderURL + "/dominor5.asp");

            WizardHost.ControlTextSaveAndRestore(lbCurrentServerDocExpl, ref m_lbCurrentServerDocExpl);
            // The {0} placeholder in the label text receives PIncomingPort.
            lbCurrentServerDocExpl.Text = string.Format(lbCurrentServerDocExpl.Text, oWizConfig.PIncomingPort);
            if (oWizConfig.POutgoing.P_TakeCareOf)
                {
                // Outgoing instructions go on a new line, with the listen port filled into the
                // WIZ_Domino_Outgoing resource.
                string str = Environment.NewLine + string.Format(Resources.WIZ_Domino_Outgoing, oWizConfig.POutgoing.P_intListenOnPort);
                lbCurrentServerDocExpl.Text += str;
                }

            bool fIsOutgoing = oWizConfig.POutgoing.P_TakeCareOf;
            lbConfigSettings.Visible = fIsOutgoing;
            lbConfigSettingsExpl.Visible = fIsOutgoing;

            // Called whether or not the label is visible, and before its text is formatted with
            // the server address.
            WizardHost.ControlTextSaveAndRestore(lbConfigSettingsExpl, ref m_lbConfigSettingsExpl);
            if (lbConfigSettingsExpl.Visible)
                {
                string strOutgoingServer = oWizConfig.PInternalMailServer.P_IsLocal ? "127.0.0.1" : WizardHost.ThisMachineIpAddr(Resources.WIZ_IpAddrOfThisMach);
                lbConfigSettingsExpl.Text = string.Format(lbConfigSettingsExpl.Text, strOutgoingServer);
                }
        }

        public void Save()
        {
            // we don't save any settings on this page
        }

        public void Cancel()
        {
        }

        public bool IsBusy
        {
            get { return false; }
        }

        public int Step
        { get; set; }

        public string StepLabel
        {
            get { return lbStep.Text; }
        }

        public List<oclInternalMailServer.SmtpServerType> RelevantForServerType
        { get; set; }

        /// <summary>
        /// The page has no input, so it never blocks the wizard.
        /// </summary>
        public bool PageValid
        {
            get { return true; }
        }

        public string ValidationMessage
        {
            get { return string.Empty; }
        }

        #endregion

        private void linklabelSeeWeb_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            GenUtilC.oclUtilC.LinkLabelOpenLink(e);
        }

    #region Component Designer generated code

        private System.ComponentModel.IContainer components;
        private Label lbStep;
        private LinkLabel linklabelSeeWeb;
        private TableLayoutPanel tablelayoutExpl;
        private Label lbGlobalDomainDocExpl;
        private Label lbConfigSettingsExpl;
        private Label lbGlobalDomainDoc;
        private Label lbConfigSettings;
        private Label lbCurrentServerDocExpl;
        private Label lbCurrentServerDoc;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl04MailServerDomino));
            this.lbStep = new Label();
            this.linklabelSeeWeb = new LinkLabel();
            this.tablelayoutExpl = new TableLayoutPanel();
            this.lbGlobalDomainDocExpl = new Label();
            this.lbConfigSettingsExpl = new Label();
            this.lbGlobalDomainDoc = new Label();
            this.lbCurrentServerDocExpl = new Label();
            this.lbConfigSettings = new Label();
            this.lbCurrentServerDoc = new Label();
            this.tablelayoutExpl.SuspendLayout();
            this.SuspendLayout();
            // 
            // lbStep
            // 
            resources.ApplyResources(this.lbStep, "lbStep");
            this.lbStep.Name = "lbStep";
            // 
            // linklabelSeeWeb
            // 
            resources.ApplyResources(this.linklabelSeeWeb, "linklabelSeeWeb");
            this.linklabelSeeWeb.Name = "linklabelSeeWeb";
            this.linklabelSeeWeb.LinkClicked += new LinkLabelLinkClickedEventHandler(this.linklabelSeeWeb_LinkClicked);
            // 
            // tablelayoutExpl
            // 
            resources.ApplyResources(this.tablelayoutExpl, "tablelayoutExpl");
            this.tablelayoutExpl.Controls.Add(this.lbGlobalDomainDocExpl, 1, 2);
            this.tablelayoutExpl.Controls.Add(this.lbConfigSettingsExpl, 1, 1);
            this.tablelayoutExpl.Controls.Add(this.lbGlobalDomainDoc, 0, 2);
            this.tablelayoutExpl.Controls.Add(this.lbCurrentServerDocExpl, 1, 0);
            this.tablelayoutExpl.Controls.Add(this.lbConfigSettings, 0, 1);
            this.tablelayoutExpl.Controls.Add(this.lbCurrentServerDoc, 0, 0);
            this.tablelayoutExpl.Name = "tablelayoutExpl";
            // 
            // lbGlobalDomainDocExpl
            // 
            resources.ApplyResources(this.lbGlobalDomainDocExpl, "lbGlobalDomainDocExpl");
            this.lbGlobalDomainDocExpl.Name = "lbGlobalDomainDocExpl";
            this.lbGlobalDomainDocExpl.Tag = "- in the 'Mail (SMTP Outbound)' column, we need:  {0}.";
            // 
            // lbConfigSettingsExpl
            // 
            resources.ApplyResources(this.lbConfigSettingsExpl, "lbConfigSettingsExpl");
            this.lbConfigSettingsExpl.Name = "lbConfigSettingsExpl";
            this.lbConfigSettingsExpl.Tag = "";
            // 
            // lbGlobalDomainDoc
            // 
            resources.ApplyResources(this.lbGlobalDomainDoc, "lbGlobalDomainDoc");
            this.lbGlobalDomainDoc.Name = "lbGlobalDomainDoc";
            // 
            // lbCurrentServerDocExpl
            // 
            resources.ApplyResources(this.lbCurrentServerDocExpl, "lbCurrentServerDocExpl");
            this.lbCurrentServerDocExpl.Name = "lbCurrentServerDocExpl";
            this.lbCurrentServerDocExpl.Tag = "- in the 'Mail (SMTP Outbound)' column, we need:  {0}.";
            // 
            // lbConfigSettings
            // 
            resources.ApplyResources(this.lbConfigSettings, "lbConfigSettings");
            this.lbConfigSettings.Name = "lbConfigSettings";
            // 
            // lbCurrentServerDoc
            // 
            resources.ApplyResources(this.lbCurrentServerDoc, "lbCurrentServerDoc");
            this.lbCurrentServerDoc.FlatStyle = FlatStyle.Flat;
            this.lbCurrentServerDoc.Name = "lbCurrentServerDoc";
            // 
            // uctl04MailServerDomino
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.White;
            this.Controls.Add(this.tablelayoutExpl);
            this.Controls.Add(this.linklabelSeeWeb);
            this.Controls.Add(this.lbStep);
            this.Name = "uctl04MailServerDomino";
            this.tablelayoutExpl.ResumeLayout(false);
            this.tablelayoutExpl.PerformLayout();
            this.ResumeLayout(false);
        }

    #endregion
    }
}
