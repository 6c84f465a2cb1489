using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using TalneFen;
using Lannetra.Config.Utility;

namespace Lannetra.Config.Wizard
{
	/// <summary>
	/// Wizard page for the first recipient address. It offers optional directory auto-complete and
	/// a test message sent through the internal mail server.
	/// </summary>
	public class uctl06Recipient : UserControl, IWizardPage
	{
		#region "Private"
		private WizardHost.CWizConfig moWizConfig;
		private string m_lbRecipientDefinition = null;
		private string mstrValidationMessage;
		#endregion

		#region "Parent Interface"
		public uctl06Recipient()
		{
			InitializeComponent();

			//preparing address textbox to be 'autocomplete' (but later: runtime setting)
			this.txtSmtpAddress.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
			this.txtSmtpAddress.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource;

			// Tag keeps the designer text as the format template. Text is overwritten with the
			// error later, so formatting must always start from Tag.
			this.lbLdapErrMsg.Tag = this.lbLdapErrMsg.Text;
		}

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

			//step header
			WizardHost.ControlTextSaveAndRestore(this.lbRecipientDefinition, ref m_lbRecipientDefinition);
			// The label text is a format string with the server name at {0}. It relies on the call
			// above to restore the placeholder on a repeat Load.
			this.lbRecipientDefinition.Text = string.Format(this.lbRecipientDefinition.Text,
				new oclInternalMailServer.CMailServerType(oWizConfig.PInternalMailServer.P_ServerType).PName);

			// The default is set only on the first visit. A choice made on an earlier visit is
			// kept.
			if (!moWizConfig.PSmtpAddressAutoComplete.HasValue) { moWizConfig.PSmtpAddressAutoComplete = frmProp.CanDirectoryAutoComplete(moWizConfig.PInternalMailServer); }
			// The directory check runs from a 10 ms timer so the page is shown before a possibly
			// slow directory connect.
			this.timerSetAutoComplete.Enabled = true; this.timerSetAutoComplete.Start();
		}

		///<summary>Save user's intermediary input and advance to next page</summary>
		public void Save()
		{
			// Created once, then only the address is overwritten on later saves.
			if (moWizConfig.PFirstRecipient == null) { moWizConfig.PFirstRecipient = new oclRecipient(moWizConfig.PConfig); }
			moWizConfig.PFirstRecipient.PSmtpAddress = this.txtSmtpAddress.Text;
		}

		///<summary>User presses Cancel--discard intermediary input made on form; </summary>
		public void Cancel() { throw new System.NotImplementedException(); }

		///<summary>Busy loading or saving?(don't show cursor if so) </summary>
		public bool IsBusy { get { throw new System.NotImplementedException(); } }

		///<summary> .. pertinent only with pageValid=False </summary>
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
				// Trims the text box. On failure, focus is not moved, unlike the POP3 page.
				this.txtSmtpAddress.Text = this.txtSmtpAddress.Text.Trim();
				bool IsEx;
				if (!GenUtilC.oclInetMail.ValidSmtpAddr(this.txtSmtpAddress.Text, out IsEx))
				{
					this.mstrValidationMessage = PmgResources.Properties.Resources.RECIP_SmtpAddrNonValid;
					return false;
				}
				return true;
			}
		}
		#endregion
		#endregion

		#region  Event handler
		/// <summary>
		/// User has changed the property (auto-complete true or false). Store in wizard configuration
		/// </summary>
		private void chkAutoComplete_CheckedChanged(object sender, EventArgs e)
		{
			// Acts only while the box is enabled. While it is disabled, the timer can change
			// Checked without touching the configuration.
			if (this.chkAutoComplete.Enabled)
			{
				if (this.chkAutoComplete.Checked)
				{
					//do the action properly
					if (frmProp.TextboxSetDirectoryAutoComplete(moWizConfig.PInternalMailServer, this.txtSmtpAddress, true))
					{
						this.lbLdapErrMsg.Visible = false;
					}
					else
					{
						//message to the user
						this.lbLdapErrMsg.Text = string.Format((string)this.lbLdapErrMsg.Tag,
							moWizConfig.PInternalMailServer.PLdap.PErrMessage == null
							? "additional information not available"
							: string.Join(Environment.NewLine, moWizConfig.PInternalMailServer.PLdap.PErrMessage.ToArray()).Trim());
						this.lbLdapErrMsg.Visible = true;
						// Unchecking re-enters this handler in the else branch, which turns
						// suggestions off and stores false. The line below then stores false
						// again.
						this.chkAutoComplete.Checked = false;
					}

					moWizConfig.PSmtpAddressAutoComplete = this.chkAutoComplete.Checked;
				}
				else
				{
					this.txtSmtpAddress.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None;
					moWizConfig.PSmtpAddressAutoComplete = false;
				}
			}
		}

		/// <summary>
		/// Tests selected recipient e-mail to see if the route to it is valid
		/// </summary>
		private void cmdSendTestMessage_Click(object sender, EventArgs e)
		{
			if (this.PageValid)
			{
				frmTryConnection myParent = new frmTryConnection(this.FindForm());
				// The message goes through the internal server's delivery host, port, SSL option
				// and SMTP login to the typed address.
				myParent.MSendTestMessage(null,
					moWizConfig.PInternalMailServer.P_strSendIncomingTo,
					moWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig,
					moWizConfig.PInternalMailServer.P_enumUseSSL,
					moWizConfig.PInternalMailServer.P_strSmtpLogin,
					moWizConfig.PInternalMailServer.P_strSmtpPwd,
					moWizConfig.PInternalMailServer.P_enumSmtpAuth,
					this.txtSmtpAddress.Text);
			}
			else 
			{
				MessageBox.Show(this.FindForm(), this.mstrValidationMessage, this.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
		}

		/// <summary>
		/// Just a moment: this time to ensure we're not paralyzed by a verylong 
		/// ldapconnect time attempt. after loading form
		/// </summary>
		private void timerSetAutoComplete_Tick(object sender, EventArgs e)
		{
			//as it's one time action
			this.timerSetAutoComplete.Enabled = false;
			// Directory availability is checked again on every visit. If it is unavailable, the
			// box shows unchecked.
			this.chkAutoComplete.Enabled = frmProp.CanDirectoryAutoComplete(moWizConfig.PInternalMailServer);
			// Read before the next line: setting Checked to false may run the handler, which
			// stores false. The value is written back right after, with null becoming false.
			bool blnAutoComp = (moWizConfig.PSmtpAddressAutoComplete != null && moWizConfig.PSmtpAddressAutoComplete == true);
			this.chkAutoComplete.Checked = false; 
			moWizConfig.PSmtpAddressAutoComplete = blnAutoComp;

			if (this.chkAutoComplete.Enabled)
			{
				// Checked was forced to false above, so true here always raises CheckedChanged and
				// runs the directory setup, even on a repeat visit.
				this.chkAutoComplete.Checked = moWizConfig.PSmtpAddressAutoComplete.Value;
			}
			else
			{
				this.chkAutoComplete.Checked = false;
			}
		}
		#endregion
		#region "System.ComponentModel support"
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.Label lbStep;
		private System.Windows.Forms.Label lbRecipientDefinition;
		private System.Windows.Forms.Label lbAddressExplication;
		private System.Windows.Forms.Label lbSmtpAddress;
		private System.Windows.Forms.TextBox txtSmtpAddress;
		private System.Windows.Forms.Button cmdSendTestMessage;
		private System.Windows.Forms.CheckBox chkAutoComplete;
		private System.Windows.Forms.Timer timerSetAutoComplete;
		private System.Windows.Forms.Label lbTryRecommend;
		private System.Windows.Forms.Label lbLdapErrMsg;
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
			this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl06Recipient));
			this.lbStep = new System.Windows.Forms.Label();
			this.lbRecipientDefinition = new System.Windows.Forms.Label();
			this.lbAddressExplication = new System.Windows.Forms.Label();
			this.lbSmtpAddress = new System.Windows.Forms.Label();
			this.txtSmtpAddress = new System.Windows.Forms.TextBox();
			this.cmdSendTestMessage = new System.Windows.Forms.Button();
			this.chkAutoComplete = new System.Windows.Forms.CheckBox();
			this.timerSetAutoComplete = new System.Windows.Forms.Timer(this.components);
			this.lbTryRecommend = new System.Windows.Forms.Label();
			this.lbLdapErrMsg = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// lbStep
			// 
			resources.ApplyResources(this.lbStep, "lbStep");
			this.lbStep.Name = "lbStep";
			// 
			// lbRecipientDefinition
			// 
			resources.ApplyResources(this.lbRecipientDefinition, "lbRecipientDefinition");
			this.lbRecipientDefinition.Name = "lbRecipientDefinition";
			// 
			// lbAddressExplication
			// 
			resources.ApplyResources(this.lbAddressExplication, "lbAddressExplication");
			this.lbAddressExplication.Name = "lbAddressExplication";
			// 
			// lbSmtpAddress
			// 
			resources.ApplyResources(this.lbSmtpAddress, "lbSmtpAddress");
			this.lbSmtpAddress.Name = "lbSmtpAddress";
			// 
			// txtSmtpAddress
			// 
			resources.ApplyResources(this.txtSmtpAddress, "txtSmtpAddress");
			this.txtSmtpAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtSmtpAddress.Name = "txtSmtpAddress";
			// 
			// cmdSendTestMessage
			// 
			resources.ApplyResources(this.cmdSendTestMessage, "cmdSendTestMessage");
			this.cmdSendTestMessage.Name = "cmdSendTestMessage";
			this.cmdSendTestMessage.UseVisualStyleBackColor = true;
			this.cmdSendTestMessage.Click += new System.EventHandler(this.cmdSendTestMessage_Click);
			// 
			// chkAutoComplete
			// 
			resources.ApplyResources(this.chkAutoComplete, "chkAutoComplete");
			this.chkAutoComplete.Name = "chkAutoComplete";
			this.chkAutoComplete.UseVisualStyleBackColor = true;
			this.chkAutoComplete.CheckedChanged += new System.EventHandler(this.chkAutoComplete_CheckedChanged);
			// 
			// timerSetAutoComplete
			// 
			this.timerSetAutoComplete.Interval = 10;
			this.timerSetAutoComplete.Tick += new System.EventHandler(this.timerSetAutoComplete_Tick);
			// 
			// lbTryRecommend
			// 
			resources.ApplyResources(this.lbTryRecommend, "lbTryRecommend");
			this.lbTryRecommend.Name = "lbTryRecommend";
			// 
			// lbLdapErrMsg
			// 
			resources.ApplyResources(this.lbLdapErrMsg, "lbLdapErrMsg");
			this.lbLdapErrMsg.BackColor = System.Drawing.SystemColors.Info;
			this.lbLdapErrMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbLdapErrMsg.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.lbLdapErrMsg.Name = "lbLdapErrMsg";
			// 
			// uctl06Recipient
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.lbLdapErrMsg);
			this.Controls.Add(this.lbTryRecommend);
			this.Controls.Add(this.chkAutoComplete);
			this.Controls.Add(this.cmdSendTestMessage);
			this.Controls.Add(this.lbSmtpAddress);
			this.Controls.Add(this.txtSmtpAddress);
			this.Controls.Add(this.lbAddressExplication);
			this.Controls.Add(this.lbRecipientDefinition);
			this.Controls.Add(this.lbStep);
			this.Name = "uctl06Recipient";
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
		#endregion
	}
}
