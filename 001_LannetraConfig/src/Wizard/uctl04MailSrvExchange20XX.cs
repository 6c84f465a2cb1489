using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using TalneFen;
using Lannetra.Config.Wizard;

namespace Lannetra.Config.Wizard
{
	/// <summary>
	/// Wizard page shown for Exchange 2007, 2010 or 2013. It links to the guide page for that
	/// version and passes the outgoing relay address and port as query parameters. There is no
	/// input, so the page is always valid.
	/// </summary>
	public class uctl04MailSrvExchange20XX : UserControl, IWizardPage
	{
		private string m_lbStep = string.Empty;
		private string m_linklabelSeeWeb = string.Empty;

		#region "Parent Interface"
		public uctl04MailSrvExchange20XX() { InitializeComponent(); }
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
			((WizardHost)this.FindForm()).CheckAndSetOutgoingListenPort();

			//step header
			WizardHost.ControlTextSaveAndRestore(this.lbStep, ref m_lbStep);
			// The label text is a format string with the server version at {0}. The call above,
			// with m_lbStep, must leave the unformatted text in place so a repeat Load still finds
			// the placeholder.
			this.lbStep.Text = string.Format(this.lbStep.Text, new oclInternalMailServer.CMailServerType(oWizConfig.PInternalMailServer.P_ServerType).PVersion);

			WizardHost.ControlTextSaveAndRestore(this.linklabelSeeWeb, ref m_linklabelSeeWeb);
			string strFilePrefix;
			string strFileName;
			switch (oWizConfig.PInternalMailServer.P_ServerType)
			{
				case oclInternalMailServer.SmtpServerType.Exch2k7: strFilePrefix = "msexchange2007.asp"; break;
				case oclInternalMailServer.SmtpServerType.Exch2k10: strFilePrefix = "msexchange2010.asp"; break;
				case oclInternalMailServer.SmtpServerType.Exch2k13: strFilePrefix = "msexchange2013.asp"; break;
				// Only these three Exchange types have a guide page. Any other server type
				// reaching this page throws, so RelevantForServerType must keep other types away.
				default:
					throw new System.ComponentModel.InvalidEnumArgumentException("Exchange 20XX page: wizard routing problem");
			}
			strFileName = oclConfig.URL_Pmg + strFilePrefix;

			string strParams = "?" + string.Format("Lang={0}", PmgResources.Properties.Resources.GEN_LangFolderURL);
			if (oWizConfig.POutgoing.P_TakeCareOf)
			{
				// A remote mail server gets this machine's address, a local server gets 127.0.0.1.
				// Both get the real listen port.
				strParams += string.Format("&Outgoing=1&OgIpAddr={0}&OgPort={1}",
					Uri.EscapeUriString(oWizConfig.PInternalMailServer.P_IsLocal ? "127.0.0.1" : WizardHost.ThisMachineIpAddr(string.Empty)),
					oWizConfig.POutgoing.P_intListenOnPort);
			}
			else
			{
				strParams += "&Outgoing=0";
			}

			// The bare page address and the address with the query string are passed separately.
			GenUtilC.oclUtilC.LinkLabelAddLink(this.linklabelSeeWeb, strFileName, strFileName + strParams, string.Empty, string.Empty);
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
		#region  Event handler
		private void linklabelSeeWeb_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) { GenUtilC.oclUtilC.LinkLabelOpenLink(e); }
		#endregion
		#region "System.ComponentModel support"
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.Label lbStep;
		private System.Windows.Forms.LinkLabel linklabelSeeWeb;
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl04MailSrvExchange20XX));
			this.lbStep = new System.Windows.Forms.Label();
			this.linklabelSeeWeb = new System.Windows.Forms.LinkLabel();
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
			this.linklabelSeeWeb.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linklabelSeeWeb_LinkClicked);
			// 
			// uctl04MailSrvExchange20XX
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.linklabelSeeWeb);
			this.Controls.Add(this.lbStep);
			this.Name = "uctl04MailSrvExchange20XX";
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion
	}
}
