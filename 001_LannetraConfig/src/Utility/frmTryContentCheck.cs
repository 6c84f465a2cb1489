/*
 * Tests the content-check rules against one message, built either from the sender, header,
 * subject, HTML and attachment fields or loaded from an email file. The constructor takes the
 * rules and POP3 accounts from the configuration and subscribes to the error event of
 * moPop3Client, which holds the message under test. cmdTry_Click rebuilds that message from the
 * fields unless the message-from-file box is checked, asks the rules which one applies and passes
 * the verdict to ShowResult. Reading a file fills the fields, checks the box and runs the test at
 * once. Editing any field unchecks the box again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Lannetra.Config.Utility
{
	public class frmTryContentCheck : Lannetra.Config.frmProp
	{
		#region Windows Form Designer generated code
		private Button cmdTry;
		private ComboBox cmbPop3Account;
		private Label lbPop3Account;
		private GroupBox groupMessageContents;
		private TextBox txtSubject;
		private TextBox txtHeaderValue;
		private TextBox txtHtml;
		private TextBox txtAttachments;
		private TextBox txtHeaderName;
		private TextBox txtSenderAddress;
		private Label lbHeaderValue;
		private Label lbAttachments;
		private Label lbHtmlText;
		private Label lbHeaderName;
		private Label lbSubject;
		private Label lbSenderAddress;
		private Button cmdReadMsgFromFile;
		private Button cmdClose;
		private TextBox txtResult;
		private Label lbResultColor;
		private TalneFen.oclRules moRules;
		/// <summary>
		/// Holds the message under test. MakeTestMessage and cmdReadMsgFromFile_Click both replace
		/// it, so whichever ran last decides what the rule check sees.
		/// </summary>
		private RenroLin.oclVBPop3AccountRebex moPop3Client = new RenroLin.oclVBPop3AccountRebex();
		private CheckBox chkMsgFromFile;
		/// <summary>
		/// Captured on the thread that creates the form. moPop3Client_EUnexpectedError copies it
		/// onto the thread that raises the error.
		/// </summary>
		private System.Globalization.CultureInfo mcurrCult = System.Threading.Thread.CurrentThread.CurrentUICulture;	// save for cross-thread

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		#endregion

		public frmTryContentCheck( oclPmgConfig oLannetraConfig )
		{
			InitializeComponent();

			moRules = oLannetraConfig.PRules;
			FillPop3Combo( cmbPop3Account, oLannetraConfig.PPop3Accounts );

			cmdClose.Text = PmgResources.Properties.Resources.GEN_Close;

			moPop3Client.EUnexpectedError += new RenroLin.oclVBPop3AccountRebex.EUnexpectedErrorEventHandler( moPop3Client_EUnexpectedError );
		}

		private void cmdTry_Click( object sender, System.EventArgs e )
		{
			List<string>	slMsgs;

			// Refreshes the rules' file-based data before the check runs.
			moRules.M_UpdFileDataAndCheck( out slMsgs );

			txtResult.Text = string.Empty;

			TalneFen.oclPop3Account	oPop3Account;

			oPop3Account = SelectedPop3Account();

			bool	fGo = true;

			// An unchecked box makes the fields the source, so the message is rebuilt from them.
			// The box is then disabled, since only reading a file can put a file message back into
			// the client.
			if( ! chkMsgFromFile.Checked )
			{
				fGo = MakeTestMessage();
				chkMsgFromFile.Enabled = false;
			}

			if( fGo )
			{
				TalneFen.oclRule oActiveRule = null;
				string strReason;

				// True yields the deciding rule and its reason. On false the reason is dropped and
				// ShowResult reports that the message is not intercepted.
				if( moRules.M_ContentCheckWithPriority( txtSubject.Text, moPop3Client, oPop3Account, out oActiveRule, out strReason ) )
				{
					ShowResult( oActiveRule, strReason, oPop3Account );
				}
				else
				{
					ShowResult( null, string.Empty, oPop3Account );
				}
			}
		}

		/// <summary>
		/// Returns null when nothing is selected in the combo.
		/// </summary>
		private TalneFen.oclPop3Account SelectedPop3Account()
		{
			TalneFen.oclPop3Account	oPop3Account = null;
			CListPop3	oListPop3 = (CListPop3) cmbPop3Account.SelectedItem;
			
			if( oListPop3 != null )
			{
				oPop3Account = oListPop3.PPop3Account;
			}

			return oPop3Account;
		}

		private bool MakeTestMessage()
		{
			try
			{
				// Any exception is reported and yields false, which stops cmdTry_Click before the
				// rule check.
				moPop3Client.M_ConstructContentcheckMsg(
					txtSenderAddress.Text,
					txtHeaderName.Text,
					txtHeaderValue.Text,
					txtSubject.Text,
					txtHtml.Text,
					txtAttachments.Text.Trim() );
				return true;
			}
			catch( Exception x )
			{
				MessageBox.Show( this, string.Format( "Error making test message. Avoid using wildcards in file names. ({0})", x.Message ), Text, MessageBoxButtons.OK, MessageBoxIcon.Error );
				return false;
			}
		}

		private void EnableControls( bool fEnable )
		{
		}

		private void cmdReadMsgFromFile_Click( object sender, System.EventArgs e )
		{
			using( OpenFileDialog dlg = new OpenFileDialog() )
			{
				dlg.Filter = PmgResources.Properties.Resources.GEN_FileMaskEmail;
				dlg.FilterIndex = 0;
				dlg.CheckFileExists = true;
				dlg.CheckPathExists = true;
				dlg.AddExtension = true;
				dlg.Title = PmgResources.Properties.Resources.TRYCONTENTCHECK_SelectFileWithMessage;

				if( dlg.ShowDialog() == DialogResult.OK )
				{
					try
					{
						moPop3Client.M_IncReadMsg( false, dlg.FileName );
						EnableControls( false );
						txtSenderAddress.Text = moPop3Client.get_PIncFrom( false, 0, RenroLin.oclVBPop3AccountRebex.MailAddressField.Address );
						txtSubject.Text = moPop3Client.get_PIncSubject( false );
						txtHtml.Text = moPop3Client.PIncHtmlText;
						List<string> sl = TalneFen.oclRule.GetListOfAttachments( moPop3Client );
						txtAttachments.Text = String.Join( "; ", sl.ToArray() );
						// Must follow the field assignments. Each of them fires DisableMsgFromFile
						// and unchecks the box, and an unchecked box would make cmdTry_Click
						// rebuild the message from the fields instead of using the file.
						chkMsgFromFile.Checked = true;
						chkMsgFromFile.Enabled = true;

						// Tests the loaded message at once. Passing nulls works because
						// cmdTry_Click does not read its arguments.
						cmdTry_Click( null, null );
					}
					catch( Exception x )
					{
						MessageBox.Show( this, string.Format( "Error reading message file: {0}", x.Message ), Text, MessageBoxButtons.OK, MessageBoxIcon.Error );
					}
				}
			}
		}

		private void moPop3Client_EUnexpectedError( RenroLin.oclVBPop3AccountRebex.Pop3State enumState, string strErrMsg )
		{
			// cross-thread error occurred => need invoke => need save of culture
			System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
			SetControlText( txtResult, strErrMsg );
		}

		private delegate void SetTextCallBack( Control contr, string str );

		/// <summary>
		/// Off the UI thread it re-invokes itself through Invoke. Text boxes get the string
		/// appended and scroll to the end, so repeated errors accumulate; other controls have their
		/// text replaced.
		/// </summary>
		private void SetControlText( Control contr, string str )
		{
			if( this.InvokeRequired )
			{
				SetTextCallBack d = new SetTextCallBack( SetControlText );
				this.Invoke( d, new object[] { contr, str } );
			}
			else
			{
				if( contr is TextBox )
				{
					contr.Text += str;
					TextBox tb = ( TextBox )contr;
					tb.SelectionStart = contr.Text.Length;
					tb.ScrollToCaret();
				}
				else
				{
					contr.Text = str;
				}
			}
		}

		private void ShowResult( TalneFen.oclRule oActiveRule, string strReason, TalneFen.oclPop3Account oPop3Account )
		{
			string	strPop3SensitiveWarning = string.Empty;

			// The account-sensitive warning is appended only when some rules are
			// POP3-account-selective and no account is selected.
			if( moRules.P_fWeHavePop3AccountSelectiveRules && oPop3Account == null )
			{
				strPop3SensitiveWarning = PmgResources.Properties.Resources.TRYCCHECK_Pop3SensitiveWarning;
			}

			if( oActiveRule == null )
			{
				txtResult.ForeColor = SystemColors.WindowText;
				txtResult.Text = PmgResources.Properties.Resources.TRYCCHECK_NotIntercepted + "\r\n" + strReason + strPop3SensitiveWarning;
				lbResultColor.BackColor = Color.Transparent;
			}
			else
			{
				// Only Intercept and PassThrough set the text. Any other function leaves it as
				// cmdTry_Click cleared it, though the color label still takes the rule's display
				// color.
				switch( oActiveRule.PFunction )
				{
					case TalneFen.oclRule.RuleFunction.Intercept:
						txtResult.Text = PmgResources.Properties.Resources.TRYCCHECK_Intercepted + "\r\n" + strReason + strPop3SensitiveWarning;
						break;
					case TalneFen.oclRule.RuleFunction.PassThrough:
						txtResult.Text = PmgResources.Properties.Resources.TRYCCHECK_PassThrough + "\r\n" + strReason + strPop3SensitiveWarning;
						break;
				}
				lbResultColor.BackColor = oActiveRule.PDisplayColor;
			}
		}

		private void cmdClose_Click( object sender, System.EventArgs e )
		{
			Close();
		}

		private void frmTryContentCheck_Shown( object sender, EventArgs e )
		{
			// Copies the owner's icon, so the form must be shown with an owner.
			this.Icon = Owner.Icon;
		}

		/// <summary>
		/// The owner must be a frmConfigMain. Its reference to this form is cleared on close.
		/// </summary>
		private void frmTryContentCheck_FormClosed( object sender, FormClosedEventArgs e )
		{
			( ( frmConfigMain )Owner ).PfrmTryContentCheck = null;
		}

		#region Dirty Flags

		/// <summary>
		/// Switching source clears the result, since it described the other message.
		/// </summary>
		private void chkMsgFromFile_CheckedChanged( object sender, EventArgs e )
		{
			txtResult.Text = string.Empty;
		}

		/// <summary>
		/// Wired to TextChanged of every message field, so any edit leaves file mode.
		/// </summary>
		private void DisableMsgFromFile( object sender, EventArgs e )
		{
			chkMsgFromFile.Checked = false;
		}

		#endregion

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if( components != null )
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// This method is required by the Forms Designer.
		/// Do not modify the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmTryContentCheck));
			this.cmdTry = new System.Windows.Forms.Button();
			this.cmbPop3Account = new System.Windows.Forms.ComboBox();
			this.lbPop3Account = new System.Windows.Forms.Label();
			this.groupMessageContents = new System.Windows.Forms.GroupBox();
			this.txtSubject = new System.Windows.Forms.TextBox();
			this.txtHeaderValue = new System.Windows.Forms.TextBox();
			this.txtHtml = new System.Windows.Forms.TextBox();
			this.txtAttachments = new System.Windows.Forms.TextBox();
			this.txtHeaderName = new System.Windows.Forms.TextBox();
			this.txtSenderAddress = new System.Windows.Forms.TextBox();
			this.lbHeaderValue = new System.Windows.Forms.Label();
			this.lbAttachments = new System.Windows.Forms.Label();
			this.lbHtmlText = new System.Windows.Forms.Label();
			this.lbHeaderName = new System.Windows.Forms.Label();
			this.lbSubject = new System.Windows.Forms.Label();
			this.lbSenderAddress = new System.Windows.Forms.Label();
			this.cmdReadMsgFromFile = new System.Windows.Forms.Button();
			this.cmdClose = new System.Windows.Forms.Button();
			this.txtResult = new System.Windows.Forms.TextBox();
			this.lbResultColor = new System.Windows.Forms.Label();
			this.chkMsgFromFile = new System.Windows.Forms.CheckBox();
			this.groupMessageContents.SuspendLayout();
			this.SuspendLayout();
			// 
			// cmdTry
			// 
			resources.ApplyResources(this.cmdTry, "cmdTry");
			this.cmdTry.Name = "cmdTry";
			this.cmdTry.UseVisualStyleBackColor = true;
			this.cmdTry.Click += new System.EventHandler(this.cmdTry_Click);
			// 
			// cmbPop3Account
			// 
			resources.ApplyResources(this.cmbPop3Account, "cmbPop3Account");
			this.cmbPop3Account.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbPop3Account.FormattingEnabled = true;
			this.cmbPop3Account.Name = "cmbPop3Account";
			// 
			// lbPop3Account
			// 
			resources.ApplyResources(this.lbPop3Account, "lbPop3Account");
			this.lbPop3Account.Name = "lbPop3Account";
			// 
			// groupMessageContents
			// 
			resources.ApplyResources(this.groupMessageContents, "groupMessageContents");
			this.groupMessageContents.Controls.Add(this.txtSubject);
			this.groupMessageContents.Controls.Add(this.txtHeaderValue);
			this.groupMessageContents.Controls.Add(this.txtHtml);
			this.groupMessageContents.Controls.Add(this.txtAttachments);
			this.groupMessageContents.Controls.Add(this.txtHeaderName);
			this.groupMessageContents.Controls.Add(this.txtSenderAddress);
			this.groupMessageContents.Controls.Add(this.lbHeaderValue);
			this.groupMessageContents.Controls.Add(this.lbAttachments);
			this.groupMessageContents.Controls.Add(this.lbHtmlText);
			this.groupMessageContents.Controls.Add(this.lbHeaderName);
			this.groupMessageContents.Controls.Add(this.lbSubject);
			this.groupMessageContents.Controls.Add(this.lbSenderAddress);
			this.groupMessageContents.Name = "groupMessageContents";
			this.groupMessageContents.TabStop = false;
			// 
			// txtSubject
			// 
			resources.ApplyResources(this.txtSubject, "txtSubject");
			this.txtSubject.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtSubject.Name = "txtSubject";
			this.txtSubject.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtHeaderValue
			// 
			resources.ApplyResources(this.txtHeaderValue, "txtHeaderValue");
			this.txtHeaderValue.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtHeaderValue.Name = "txtHeaderValue";
			this.txtHeaderValue.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtHtml
			// 
			resources.ApplyResources(this.txtHtml, "txtHtml");
			this.txtHtml.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtHtml.Name = "txtHtml";
			this.txtHtml.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtAttachments
			// 
			resources.ApplyResources(this.txtAttachments, "txtAttachments");
			this.txtAttachments.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtAttachments.Name = "txtAttachments";
			this.txtAttachments.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtHeaderName
			// 
			this.txtHeaderName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			resources.ApplyResources(this.txtHeaderName, "txtHeaderName");
			this.txtHeaderName.Name = "txtHeaderName";
			this.txtHeaderName.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtSenderAddress
			// 
			resources.ApplyResources(this.txtSenderAddress, "txtSenderAddress");
			this.txtSenderAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtSenderAddress.Name = "txtSenderAddress";
			this.txtSenderAddress.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// lbHeaderValue
			// 
			resources.ApplyResources(this.lbHeaderValue, "lbHeaderValue");
			this.lbHeaderValue.Name = "lbHeaderValue";
			// 
			// lbAttachments
			// 
			resources.ApplyResources(this.lbAttachments, "lbAttachments");
			this.lbAttachments.Name = "lbAttachments";
			// 
			// lbHtmlText
			// 
			resources.ApplyResources(this.lbHtmlText, "lbHtmlText");
			this.lbHtmlText.Name = "lbHtmlText";
			// 
			// lbHeaderName
			// 
			resources.ApplyResources(this.lbHeaderName, "lbHeaderName");
			this.lbHeaderName.Name = "lbHeaderName";
			// 
			// lbSubject
			// 
			resources.ApplyResources(this.lbSubject, "lbSubject");
			this.lbSubject.Name = "lbSubject";
			// 
			// lbSenderAddress
			// 
			resources.ApplyResources(this.lbSenderAddress, "lbSenderAddress");
			this.lbSenderAddress.Name = "lbSenderAddress";
			// 
			// cmdReadMsgFromFile
			// 
			resources.ApplyResources(this.cmdReadMsgFromFile, "cmdReadMsgFromFile");
			this.cmdReadMsgFromFile.Name = "cmdReadMsgFromFile";
			this.cmdReadMsgFromFile.UseVisualStyleBackColor = true;
			this.cmdReadMsgFromFile.Click += new System.EventHandler(this.cmdReadMsgFromFile_Click);
			// 
			// cmdClose
			// 
			resources.ApplyResources(this.cmdClose, "cmdClose");
			this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdClose.Name = "cmdClose";
			this.cmdClose.UseVisualStyleBackColor = true;
			this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
			// 
			// txtResult
			// 
			resources.ApplyResources(this.txtResult, "txtResult");
			this.txtResult.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtResult.Name = "txtResult";
			this.txtResult.ReadOnly = true;
			// 
			// lbResultColor
			// 
			resources.ApplyResources(this.lbResultColor, "lbResultColor");
			this.lbResultColor.BackColor = System.Drawing.Color.DimGray;
			this.lbResultColor.Name = "lbResultColor";
			// 
			// chkMsgFromFile
			// 
			resources.ApplyResources(this.chkMsgFromFile, "chkMsgFromFile");
			this.chkMsgFromFile.Name = "chkMsgFromFile";
			this.chkMsgFromFile.UseVisualStyleBackColor = true;
			this.chkMsgFromFile.CheckedChanged += new System.EventHandler(this.chkMsgFromFile_CheckedChanged);
			// 
			// frmTryContentCheck
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.CancelButton = this.cmdClose;
			this.Controls.Add(this.chkMsgFromFile);
			this.Controls.Add(this.groupMessageContents);
			this.Controls.Add(this.lbPop3Account);
			this.Controls.Add(this.txtResult);
			this.Controls.Add(this.cmbPop3Account);
			this.Controls.Add(this.cmdClose);
			this.Controls.Add(this.cmdTry);
			this.Controls.Add(this.lbResultColor);
			this.Controls.Add(this.cmdReadMsgFromFile);
			this.Name = "frmTryContentCheck";
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmTryContentCheck_FormClosed);
			this.Shown += new System.EventHandler(this.frmTryContentCheck_Shown);
			this.groupMessageContents.ResumeLayout(false);
			this.groupMessageContents.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
