/*
 * Wizard page for a generic mail server that only displays instructions and saves nothing. Load
 * first asks the host form to settle the outgoing listen port. When the shared configuration
 * handles outgoing mail, it then fills the forwarding label with the host and port the mail server
 * should send outgoing mail to; otherwise that label is hidden.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using PmgResources.Properties;
using TalneFen;

namespace Lannetra.Config.Wizard
{
    public class uctl04MailServerGeneric : UserControl, IWizardPage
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

        /// <summary>
        /// Holds lbForwardToHost's text for WizardHost.ControlTextSaveAndRestore, which is called
        /// before the text is formatted.
        /// </summary>
        string m_lbForwardToHost = string.Empty;

        public uctl04MailServerGeneric()
        {
            InitializeComponent();
        }

        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            // Needs the page to be on the WizardHost form already, since FindForm supplies it; the
            // port check runs even when the forwarding label stays hidden.
            WizardHost oWizForm = (WizardHost)(object)FindForm();
            oWizForm.CheckAndSetOutgoingListenPort();

            lbForwardToHost.Visible = oWizConfig.POutgoing.P_TakeCareOf;
            if (lbForwardToHost.Visible)
                {
                WizardHost.ControlTextSaveAndRestore(lbForwardToHost, ref m_lbForwardToHost);
                // Loopback when the internal server is local, otherwise this machine's address,
                // with WIZ_ThisMachine passed to ThisMachineIpAddr.
                string strOutgoingServer = oWizConfig.PInternalMailServer.P_IsLocal ? "127.0.0.1" : WizardHost.ThisMachineIpAddr(Resources.WIZ_ThisMachine);
                lbForwardToHost.Text = string.Format(lbForwardToHost.Text, strOutgoingServer, oWizConfig.POutgoing.P_intListenOnPort);
                }
        }

        public void Save()
        {
            // we don't save any settings on this panel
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
        /// Always true; ValidationMessage accordingly returns an empty string.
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

    #region Component Designer generated code

        private System.ComponentModel.IContainer components;
        private Label lbStep;
        private Label lbForwardToHost;
        private Label lbIncoming;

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl04MailServerGeneric));
            this.lbStep = new Label();
            this.lbForwardToHost = new Label();
            this.lbIncoming = new Label();
            this.SuspendLayout();
            // 
            // lbStep
            // 
            resources.ApplyResources(this.lbStep, "lbStep");
            this.lbStep.Name = "lbStep";
            // 
            // lbForwardToHost
            // 
            resources.ApplyResources(this.lbForwardToHost, "lbForwardToHost");
            this.lbForwardToHost.Name = "lbForwardToHost";
            // 
            // lbIncoming
            // 
            resources.ApplyResources(this.lbIncoming, "lbIncoming");
            this.lbIncoming.Name = "lbIncoming";
            // 
            // uctl04MailServerGeneric
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.White;
            this.Controls.Add(this.lbIncoming);
            this.Controls.Add(this.lbForwardToHost);
            this.Controls.Add(this.lbStep);
            this.Name = "uctl04MailServerGeneric";
            this.ResumeLayout(false);
        }

    #endregion

    }
}
