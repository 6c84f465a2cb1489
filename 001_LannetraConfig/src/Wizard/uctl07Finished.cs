using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using OclRtb=Lannetra.Controls.Specials.oclRtbWithEdit;
using TalneFen;

namespace Lannetra.Config.Wizard
{
    /// <summary>
    /// Last wizard page. It links to the getting-started guide and the FAQ in the current language.
    /// There is no input, so it is always valid and saves nothing.
    /// </summary>
    public class uctl07Finished : UserControl, IWizardPage
    {
        #region "Private"
        private string m_lbGettingStarted = null;
        #endregion

        #region "Parent Interface"
        public uctl07Finished()        { InitializeComponent(); }
        #region IWizardPage Members
        /// <summary>
        /// One wizard page - hosted by form WizardHost
        /// </summary>
        public UserControl Content { get { return this; } }

        /// <summary>
        /// Fill the page from the wizard configuration
        /// </summary>
        /// <param name="oWizConfig"></param>
        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            // Runs before the links are added on each Load, with m_lbGettingStarted holding the
            // label text between visits. Both addresses put the language folder in the path. For a
            // language folder "en", the guide is URL_Pmg + "en/getstarted.asp", while the
            // Exchange page passes the language as a query parameter instead.
            WizardHost.ControlTextSaveAndRestore(this.lblinkGettingStarted, ref m_lbGettingStarted);
            
            //Getting Started guide and FAQ links
            GenUtilC.oclUtilC.LinkLabelAddLink(this.lblinkGettingStarted,
                TalneFen.oclConfig.URL_Pmg + PmgResources.Properties.Resources.GEN_LangFolderURL + "/getstarted.asp",
                TalneFen.oclConfig.URL_Pmg + PmgResources.Properties.Resources.GEN_LangFolderURL + "/faq.asp");
        }

        /// <summary>
        /// Save user's intermediary input and advance to next page
        /// </summary>
        public void Save()
        {
            //Nothing to save
        }

        /// <summary>
        /// User presses Cancel--discard intermediary input made on form; 
        /// </summary>
        public void Cancel()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Busy loading or saving? (don't show cursor if so)
        /// </summary>
        public bool IsBusy { get { throw new System.NotImplementedException(); } }

        /// <summary>
        /// Convention: Each consecutive parent call to page.Load(wizConfig) sets an incrementing page number
        /// </summary>
        public int Step { get; set; }

        /// <summary>
        /// Step header to show user
        /// </summary>
        public string StepLabel { get { return this.lbStep.Text; } }

        /// <summary>
        /// This page supports which type of mail server?
        /// </summary>
        public System.Collections.Generic.List<oclInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }

        /// <summary>
        /// Nothing to validate
        /// </summary>
        public bool PageValid { get { return true; } }

        /// <summary>
        /// .. pertinent only with pageValid=False
        /// </summary>
        public string ValidationMessage { get { throw new System.NotImplementedException(); } }
        #endregion
        #endregion
        #region "System.ComponentModel and event support"
        /// <summary>
        /// Opens whichever of the two links was clicked.
        /// </summary>
        private void lblinkGettingStarted_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) { GenUtilC.oclUtilC.LinkLabelOpenLink(e); }
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lbStep;
        private System.Windows.Forms.Label lbGuide;
        private System.Windows.Forms.Label lbLearnMore;
        private Lannetra.Controls.Specials.oclRtbWithEdit rtfWhatNext;
        private System.Windows.Forms.LinkLabel lblinkGettingStarted;
        #region Component Designer generated code
        /// <summary>
        /// Release unmanaged resources and optionally managed resources.
        /// </summary>
        /// <param name="disposing">true to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) components.Dispose();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl07Finished));
            this.lbStep = new System.Windows.Forms.Label();
            this.lbGuide = new System.Windows.Forms.Label();
            this.lbLearnMore = new System.Windows.Forms.Label();
            this.lblinkGettingStarted = new System.Windows.Forms.LinkLabel();
            this.rtfWhatNext = new Lannetra.Controls.Specials.oclRtbWithEdit();
            this.SuspendLayout();
            // 
            // lbStep
            // 
            resources.ApplyResources(this.lbStep, "lbStep");
            this.lbStep.Name = "lbStep";
            // 
            // lbGuide
            // 
            resources.ApplyResources(this.lbGuide, "lbGuide");
            this.lbGuide.Name = "lbGuide";
            // 
            // lbLearnMore
            // 
            resources.ApplyResources(this.lbLearnMore, "lbLearnMore");
            this.lbLearnMore.Name = "lbLearnMore";
            // 
            // lblinkGettingStarted
            // 
            resources.ApplyResources(this.lblinkGettingStarted, "lblinkGettingStarted");
            this.lblinkGettingStarted.Name = "lblinkGettingStarted";
            this.lblinkGettingStarted.TabStop = true;
            this.lblinkGettingStarted.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lblinkGettingStarted_LinkClicked);
            // 
            // rtfWhatNext
            // 
            resources.ApplyResources(this.rtfWhatNext, "rtfWhatNext");
            this.rtfWhatNext.BackColor = System.Drawing.Color.White;
            this.rtfWhatNext.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.rtfWhatNext.Name = "rtfWhatNext";
            this.rtfWhatNext.ReadOnly = true;
            this.rtfWhatNext.TabStop = false;
            this.rtfWhatNext.zRichText = resources.GetString("rtfWhatNext.zRichText");
            // 
            // uctl07Finished
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.lblinkGettingStarted);
            this.Controls.Add(this.rtfWhatNext);
            this.Controls.Add(this.lbLearnMore);
            this.Controls.Add(this.lbGuide);
            this.Controls.Add(this.lbStep);
            this.Name = "uctl07Finished";
            this.ResumeLayout(false);

        }
        #endregion
        #endregion
    }
}
