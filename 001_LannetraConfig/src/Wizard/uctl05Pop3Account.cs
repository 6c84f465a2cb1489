/*
 * Collects the first POP3 account for the wizard: server host, SSL option, user name, password and
 * a don't-delete choice. Load keeps the shared wizard configuration and sets up the controls.
 * PageValid checks the input and records a message for the caller. Save copies the input into that
 * configuration. The Try Connection button runs the same validation before it tests the server, so
 * the host calls Load first, then PageValid, then Save.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Lannetra.Config.Utility;
using TalneFen;
using Lannetra.Config.Wizard;
using RenroLin;
using PmgResources;

namespace Lannetra.Config.Wizard
{
	public class uctl05Pop3Account : UserControl, IWizardPage
	{
		#region "Private"
		/// <summary>
		/// Set only by Load and read by Save and the test handlers, so Save before any Load would
		/// dereference null.
		/// </summary>
		private WizardHost.CWizConfig moWizConfig;
		/// <summary>
		/// Written only when a check fails and never cleared, so it keeps the last failure's text
		/// after a later success.
		/// </summary>
		private string mstrValidationMessage;
		#endregion

		#region "Parent Interface"
		public uctl05Pop3Account() { InitializeComponent(); }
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
			moWizConfig = oWizConfig;

			// Without the SSL licence the SSL option control is disabled, so the user can't change
			// the option it holds.
			this.uctlSslOption.Enabled = oWizConfig.PLicensePmg.P_AllowSSL;

			this.lbUsername.Text = PmgResources.Properties.Resources.GEN_Username;
			this.lbPassword.Text = PmgResources.Properties.Resources.GEN_Password;
			this.cmdTryConnection.Text = PmgResources.Properties.Resources.GEN_TryConnection;
		}

		/// <summary>
		/// Save user's intermediary input and advance to next page
		/// </summary>
		public void Save()
		{
			// The account object is created once and reused, so each later Save overwrites the
			// same account's fields instead of replacing it.
			if (moWizConfig.PFirstPop3Account == null)
			{
				moWizConfig.PFirstPop3Account = new TalneFen.oclPop3Account();
			}
			moWizConfig.PFirstPop3Account.PPop3Server = this.txtPop3Server.Text;
			// The stored port is always the default for the chosen SSL option; this page has no
			// separate port entry.
			moWizConfig.PFirstPop3Account.PintPop3Port = this.uctlSslOption.PDefaultPortForSelectedOption;
			moWizConfig.PFirstPop3Account.PSslOption = this.uctlSslOption.PSelectedOption;
			moWizConfig.PFirstPop3Account.PPop3UserName = this.txtUsername.Text;
			moWizConfig.PFirstPop3Account.PPop3Password = this.uctlPop3Password.txtPassword.Text;
            // Unlike the other values, this choice goes on the wizard configuration itself rather
            // than on the account object.
            moWizConfig.PFirstPop3AccountDontDelete = this.chkDontDelete.Checked;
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
		/// .. pertinent only with pageValid=False
		/// </summary>
		public string ValidationMessage { get { return this.mstrValidationMessage; } }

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
		/// Page valid for Save() or e.g Sendtest. If false, caller may show user ValidationMessage.
		/// </summary>
		public bool PageValid
		{
			get
			{
				// The getter has side effects: it writes the trimmed text back into the box, e.g.
				// "  pop.host.local " becomes "pop.host.local", and moves focus to the first
				// failing field.
				this.txtPop3Server.Text = this.txtPop3Server.Text.Trim();
				if (string.IsNullOrEmpty(this.txtPop3Server.Text))
				{
					this.mstrValidationMessage = PmgResources.Properties.Resources.POP3ACCNT_NeedHostName;
					this.txtPop3Server.Focus();
					return false;
				}
				string strMsg;
				// The DNS-name check supplies its own message in strMsg, which becomes the
				// validation message as it is.
				if (!GenUtilC.oclInetMail.ValidDnsName(this.txtPop3Server.Text, true, out strMsg))
				{
					this.mstrValidationMessage = strMsg;
					this.txtPop3Server.Focus();
					return false;
				}
				
				this.txtUsername.Text = this.txtUsername.Text.Trim();
				// Only the user name is trimmed; the password is checked as typed, so a password
				// made only of spaces passes.
				if (string.IsNullOrEmpty(this.txtUsername.Text) || string.IsNullOrEmpty(this.uctlPop3Password.txtPassword.Text))
				{
					this.mstrValidationMessage = PmgResources.Properties.Resources.POP3ACCNT_MissingCredentials;
					this.txtUsername.Focus();
					return false;
				}
				return true;
			}
		}
		#endregion
		#endregion

		#region  Event handler
		/// <summary>
		/// Test POP3 connection with the server and credentials above
		/// </summary>
		private void cmdTryConnection_Click(object sender, EventArgs e)
		{
			// Validation runs first, so the test uses the same trimmed server and user name that
			// Save would store.
			if (this.PageValid)
			{
				frmTryConnection myParent
					= new frmTryConnection(this.FindForm());
				// These options, which allow every SSL cipher suite and version, are built just
				// for this test and are not written to the wizard configuration.
				oclOptions oOpt = new oclOptions();
				oOpt.PAllowAllSslCipherSuites = true;
				oOpt.PAllowAllSslVersions = true;
				myParent.MCheckPop3Connection(this.txtPop3Server.Text, this.uctlSslOption.PSelectedOption,
					this.uctlSslOption.PDefaultPortForSelectedOption, this.txtUsername.Text,
					this.uctlPop3Password.txtPassword.Text, oOpt, false);
			}
			else
			{
				// Shows the message set by the failed PageValid call just above, with the hosting
				// form's title as caption.
				MessageBox.Show(this.FindForm(), this.mstrValidationMessage, this.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
		}
		#endregion
		#region "System.ComponentModel support"
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.Label lbStep;
		private System.Windows.Forms.Label lbIncoming;
		private System.Windows.Forms.Label lbSmtpAddress;
		private System.Windows.Forms.TextBox txtUsername;
		private uctlSSL uctlSslOption;
		private System.Windows.Forms.Label lbUsername;
		private System.Windows.Forms.Label lbPassword;
		private System.Windows.Forms.TextBox txtPop3Server;
		private System.Windows.Forms.Button cmdTryConnection;
		private uctlPassword uctlPop3Password;
		private System.Windows.Forms.CheckBox chkDontDelete;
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl05Pop3Account));
			this.lbStep = new System.Windows.Forms.Label();
			this.lbIncoming = new System.Windows.Forms.Label();
			this.lbSmtpAddress = new System.Windows.Forms.Label();
			this.txtUsername = new System.Windows.Forms.TextBox();
			this.lbUsername = new System.Windows.Forms.Label();
			this.lbPassword = new System.Windows.Forms.Label();
			this.txtPop3Server = new System.Windows.Forms.TextBox();
			this.cmdTryConnection = new System.Windows.Forms.Button();
			this.uctlSslOption = new Lannetra.Config.uctlSSL();
			this.uctlPop3Password = new Lannetra.Config.uctlPassword();
			this.chkDontDelete = new System.Windows.Forms.CheckBox();
			this.SuspendLayout();
			// 
			// lbStep
			// 
			resources.ApplyResources(this.lbStep, "lbStep");
			this.lbStep.Name = "lbStep";
			// 
			// lbIncoming
			// 
			resources.ApplyResources(this.lbIncoming, "lbIncoming");
			this.lbIncoming.Name = "lbIncoming";
			// 
			// lbSmtpAddress
			// 
			resources.ApplyResources(this.lbSmtpAddress, "lbSmtpAddress");
			this.lbSmtpAddress.Name = "lbSmtpAddress";
			// 
			// txtUsername
			// 
			resources.ApplyResources(this.txtUsername, "txtUsername");
			this.txtUsername.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtUsername.Name = "txtUsername";
			// 
			// lbUsername
			// 
			resources.ApplyResources(this.lbUsername, "lbUsername");
			this.lbUsername.Name = "lbUsername";
			// 
			// lbPassword
			// 
			resources.ApplyResources(this.lbPassword, "lbPassword");
			this.lbPassword.Name = "lbPassword";
			// 
			// txtPop3Server
			// 
			resources.ApplyResources(this.txtPop3Server, "txtPop3Server");
			this.txtPop3Server.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtPop3Server.Name = "txtPop3Server";
			// 
			// cmdTryConnection
			// 
			resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
			this.cmdTryConnection.Name = "cmdTryConnection";
			this.cmdTryConnection.UseVisualStyleBackColor = true;
			this.cmdTryConnection.Click += new System.EventHandler(this.cmdTryConnection_Click);
			// 
			// uctlSslOption
			// 
			this.uctlSslOption.BackColor = System.Drawing.Color.White;
			resources.ApplyResources(this.uctlSslOption, "uctlSslOption");
			this.uctlSslOption.Name = "uctlSslOption";
			this.uctlSslOption.PCurrentPort = 0;
			this.uctlSslOption.PfNotSelected = false;
			this.uctlSslOption.PProtocol = default(TalneFen.oclConfig.oeMailProtocol);
			this.uctlSslOption.PSelectedOption = default(RenroLin.oclVBSmtpClient.SSLOption);
			// 
			// uctlPop3Password
			// 
			resources.ApplyResources(this.uctlPop3Password, "uctlPop3Password");
			this.uctlPop3Password.BackColor = System.Drawing.Color.White;
			this.uctlPop3Password.Name = "uctlPop3Password";
			// 
			// chkDontDelete
			// 
			resources.ApplyResources(this.chkDontDelete, "chkDontDelete");
			this.chkDontDelete.Name = "chkDontDelete";
			this.chkDontDelete.UseVisualStyleBackColor = true;
			// 
			// uctl05Pop3Account
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.chkDontDelete);
			this.Controls.Add(this.lbSmtpAddress);
			this.Controls.Add(this.txtUsername);
			this.Controls.Add(this.uctlSslOption);
			this.Controls.Add(this.lbUsername);
			this.Controls.Add(this.lbPassword);
			this.Controls.Add(this.txtPop3Server);
			this.Controls.Add(this.cmdTryConnection);
			this.Controls.Add(this.uctlPop3Password);
			this.Controls.Add(this.lbIncoming);
			this.Controls.Add(this.lbStep);
			this.Name = "uctl05Pop3Account";
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
		#endregion
	}
}
