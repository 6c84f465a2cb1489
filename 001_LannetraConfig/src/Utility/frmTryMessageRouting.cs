/*
 * Tests where the routing logic would send a message arriving at one POP3 account, given its
 * header text typed in or loaded from an email file. The constructor stores the configuration and
 * the account and subscribes to the error event of moPop3ClientWithMsg, which holds the message
 * under test. cmdTry_Click first has the owning account form apply pending edits. It then rebuilds
 * the message from the headers unless the message-from-file box is checked, runs
 * CalcExchDestination and turns its outputs into result text and three warning labels. Reading a
 * file fills the header box, checks the box and runs the test. Editing the headers unchecks the
 * box.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Lannetra.Config.Utility
{
	public class frmTryMessageRouting : Lannetra.Config.frmProp
	{

		#region Constants

		private const bool POP3AccountRebex_MsgHeaders = false;

		#endregion

		#region Variables

		private TalneFen.oclPop3Account	moPop3Account;
		private oclPmgConfig				moLannetraConfig;
		/// <summary>
		/// Holds the message under test. MakeTestMessage and cmdReadMsgFromFile_Click both replace
		/// it, and the routing call and the bounce lookup read from it.
		/// </summary>
		private RenroLin.oclVBPop3AccountRebex moPop3ClientWithMsg = new RenroLin.oclVBPop3AccountRebex();
		/// <summary>
		/// Captured on the thread that creates the form. The error handler copies it onto the
		/// thread that raises the error.
		/// </summary>
		private System.Globalization.CultureInfo mcurrCult = System.Threading.Thread.CurrentThread.CurrentUICulture;	// save for cross-thread

		#endregion

		#region Windows Form Designer generated code
		private Button cmdTry;
		private GroupBox groupMessageContents;
		private TextBox txtMessageHeaders;
		private Button cmdReadMsgFromFile;
		private Button cmdClose;
		private TextBox txtResult;
		private Label lbResultColor;
		private CheckBox chkMsgFromFile;
		private Label lbMessageHeaders;
		private Label lbCannotBeRouted;
		private Label lbWillNotBeDeleted;
		private Label lbTooMany;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		#endregion

		public frmTryMessageRouting( oclPmgConfig oLannetraConfig, TalneFen.oclPop3Account oPop3Account )
		{
			InitializeComponent();

			moLannetraConfig = oLannetraConfig;
			moPop3Account = oPop3Account;
			// The title from the resources serves as a format string, and the account label fills
			// its {0}.
			this.Text = string.Format( this.Text, oPop3Account.PstrLabel );

			cmdClose.Text = PmgResources.Properties.Resources.GEN_Close;
			// Each run formats from this template; formatting Text itself would lose the {0} after
			// the first run. For example, iRecipCount 57 shows 57, and a later run with 12 still
			// starts from the template.
			lbTooMany.Tag = lbTooMany.Text;	// to save text and inject arg1

			moPop3ClientWithMsg.EUnexpectedError += new RenroLin.oclVBPop3AccountRebex.EUnexpectedErrorEventHandler( moPop3Client_EUnexpectedError );

		}

		private void cmdTry_Click( object sender, System.EventArgs e )
		{
			// The owner must be a frmPropsPop3Account. If it reports that pending account edits
			// could not be applied, the test is abandoned.
			if( ! ( ( frmPropsPop3Account ) Owner ).MCheckIfDirtyAndUpdate( Text ) )
			{
				return;
			}

			ClearResult();

			bool fGo = true;

			// An unchecked box makes the header text the source, so the message is rebuilt from
			// it. The box is then disabled until a file is read again.
			if( !chkMsgFromFile.Checked )
			{
				fGo = MakeTestMessage();
				chkMsgFromFile.Enabled = false;
			}

			if( fGo )
			{
				// The routing criteria are rebuilt from the current recipients on every run. With
				// none, only a notice is shown and no routing is tried.
				moPop3Account.M_MakeRoutingAtomList( moLannetraConfig.PRecipients );

				if( moPop3Account.ParrRoutingCrit == null || moPop3Account.ParrRoutingCrit.Count == 0 )
				{
					txtResult.Text = PmgResources.Properties.Resources.TRYMSGROUT_NoRoutingCrit;
				}
				else
				{
					string	strLeftCompanyList;
					moPop3Account.M_GetLeftCompanyList( moLannetraConfig.PConfig, out strLeftCompanyList );

					List<string>	sl;
					string			strSrvr, strListSrvr;
					int				iCrit;
					bool			fMsgLost, fUndeliverable;
					List<string>	slUnknownRecip = null;
					List<string>	slLeftCompanyRecip = null;
					bool	fTooManyRecips;
					int		iRecipCount;
					string	strCharSepRecips;

					string	strConsoleOut = string.Empty;

					// Called with the configured options, recipients and accounts and the subject
					// of the loaded message. It also receives 0 recipients already done, an empty
					// sender IP and null for both DejaVu callbacks.
					TalneFen.oclRoutingLogic.CalcExchDestination( 0,
						moLannetraConfig.POptions, moLannetraConfig.PRecipients, moPop3Account, moLannetraConfig.PPop3Accounts,
						moPop3ClientWithMsg,
						false,	// fXAutoRespond
						moPop3ClientWithMsg.get_PIncSubject( false ),
						0,			// int				iRecipsAlreadyDone
						out strSrvr,		// out:		strSrvr
						out strListSrvr,	// out:		strListSrvr
						out slUnknownRecip, out slLeftCompanyRecip,
						out iCrit,		// out:		iCrit
						out fMsgLost,	// out:		fMsgLost
						out sl,		// out:			slLostDuplicateRecips
						string.Empty,	// string			strSenderIp
						out strCharSepRecips,
						out fTooManyRecips,		// out:		fTooManyRecips
						out iRecipCount,		// out:		iRecipCount
						out fUndeliverable,		// out:		fUndeliverable
						(TalneFen.oclRoutingLogic.DejaVuGet) null,					// original DejaVu routine
						(TalneFen.oclRoutingLogic.DejaVuAdd) null					// original DejaVu routine
						);

					// An empty server name means no destination, so the routed-to line is left
					// out. Otherwise the line names the server and the list server.
					if( ! string.IsNullOrEmpty( strSrvr ) )
					{
						strConsoleOut += string.Format( PmgResources.Properties.Resources.TRYMSGROUT_RoutedTo + "\r\n", strSrvr, strListSrvr );
					}

					// With fMsgLost true the debug line reads "will not be deleted", and with
					// false it reads "will be deleted".
					if( moLannetraConfig.POptions.PfDebug )
					{
						strConsoleOut += string.Format( "*** debug *** The  message will {0}be deleted.\r\n", ( fMsgLost ? "not " : string.Empty ) );
					}

					// Taken from the message, this address fills both notification lines below.
					string	strToRecip = TalneFen.oclRoutingLogic.BounceMsgGetDestination( moPop3ClientWithMsg, false );

					// A line is added whenever a list exists, even an empty one. The left-company
					// line also names the rules' list label.
					if( slUnknownRecip != null )
					{
						strConsoleOut += string.Format( PmgResources.Properties.Resources.TRYMSGROUT_NotifBackToSenderUnknown + "\r\n", strToRecip, string.Join( ", ", slUnknownRecip.ToArray() ) );
					}
					if( slLeftCompanyRecip != null )
					{
						strConsoleOut += string.Format( PmgResources.Properties.Resources.TRYMSGROUT_NotifBackToSenderLeftCompany + "\r\n",
							strToRecip, moLannetraConfig.PRules.P_LabelLeftOrgList, string.Join( ", ", slLeftCompanyRecip.ToArray() ) );
					}

					// A successful run replaces the text and leaves the color marker transparent.
					// The warning labels are then set from the returned flags.
					ShowResult( strConsoleOut, true );

					lbWillNotBeDeleted.Visible = fMsgLost;
					lbCannotBeRouted.Visible = fUndeliverable;

					// optional info
					lbTooMany.Visible = fTooManyRecips;
					// The text is refreshed only when the label is shown, filling the template
					// from Tag with the recipient count.
					if( fTooManyRecips ) lbTooMany.Text = string.Format( ( string ) lbTooMany.Tag, iRecipCount );
				}
			}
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
						moPop3ClientWithMsg.M_IncReadMsg( false, dlg.FileName );
						txtMessageHeaders.Text = moPop3ClientWithMsg.get_PIncMsgHeaderText( false );
						// Must follow setting the header text, whose TextChanged unchecks the box.
						// Otherwise cmdTry_Click would rebuild the message from the text box.
						chkMsgFromFile.Checked = true;
						chkMsgFromFile.Enabled = true;

						cmdTry_Click( null, null );
					}
					catch( Exception x )
					{
						MessageBox.Show( this, string.Format( "Error reading message file: {0}", x.Message ), Text, MessageBoxButtons.OK, MessageBoxIcon.Error );
					}
				}
			}
		}

		private bool MakeTestMessage()
		{
			// Two line breaks end the header block with an empty line, so the text is read as the
			// headers of a message with an empty body.
			string strHeaders = txtMessageHeaders.Text + System.Environment.NewLine + System.Environment.NewLine;

			try
			{
				// A false result stops cmdTry_Click without any message. An exception is shown in
				// the result box with the red marker.
				bool fOk = moPop3ClientWithMsg.M_ConstructMessage( false, strHeaders );
				return fOk;
			}
			catch( Exception x )
			{
				ShowResult( string.Format( "There seems to be a problem in the format of the message headers: {0}", x.Message ), false );
				return false;
			}
		}

		// cross-thread error occurred => need invoke => need save of culture
		private void moPop3Client_EUnexpectedError( RenroLin.oclVBPop3AccountRebex.Pop3State enumState, string strErrMsg )
		{
			System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
			SetControlText( txtResult, strErrMsg );	// inject text
		}
		
		private delegate void SetTextCallBack( Control contr, string str );
		
		/// <summary>
		/// Off the UI thread it re-invokes itself through Invoke. Text boxes get the string
		/// appended and scroll to the end, while other controls have their text replaced.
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

		/// <summary>
		/// fSuccess picks the marker: transparent for a routing result, red for a header format
		/// error.
		/// </summary>
		private void ShowResult( string strResult, bool fSuccess )
		{
			txtResult.ForeColor = SystemColors.WindowText;
			txtResult.Text = strResult;
			lbResultColor.BackColor = fSuccess ? Color.Transparent : Color.Red;
		}

		/// <summary>
		/// Resets the text, the marker and all three warning labels, so nothing from a previous run
		/// remains.
		/// </summary>
		private void ClearResult()
		{
			txtResult.Text = string.Empty;
			lbResultColor.BackColor = Color.Transparent;
			lbCannotBeRouted.Visible = false;
			lbWillNotBeDeleted.Visible = false;
			lbTooMany.Visible = false;
		}

		private void cmdClose_Click( object sender, System.EventArgs e )
		{
			Close();
		}

		private void frmTryMessageRouting_Shown( object sender, EventArgs e )
		{
			this.Icon = Owner.Icon;
		}

		#region Dirty Flags

		/// <summary>
		/// Switching between file and typed headers clears the old result.
		/// </summary>
		private void chkMsgFromFile_CheckedChanged( object sender, EventArgs e )
		{
			ClearResult();
		}

		/// <summary>
		/// Wired to TextChanged of the header box, so any edit leaves file mode.
		/// </summary>
		private void DisableMsgFromFile( object sender, EventArgs e )
		{
			chkMsgFromFile.Checked = false;
		}

		#endregion

		#region Events

		/// <summary>
		/// The owner must be a frmPropsPop3Account. Its reference to this form is cleared on close.
		/// </summary>
		private void frmTryMessageRouting_FormClosed( object sender, FormClosedEventArgs e )
		{
			( ( frmPropsPop3Account ) Owner ).PfrmMessageRouting = null;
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmTryMessageRouting));
			this.cmdTry = new System.Windows.Forms.Button();
			this.groupMessageContents = new System.Windows.Forms.GroupBox();
			this.txtMessageHeaders = new System.Windows.Forms.TextBox();
			this.lbMessageHeaders = new System.Windows.Forms.Label();
			this.cmdReadMsgFromFile = new System.Windows.Forms.Button();
			this.cmdClose = new System.Windows.Forms.Button();
			this.txtResult = new System.Windows.Forms.TextBox();
			this.lbResultColor = new System.Windows.Forms.Label();
			this.chkMsgFromFile = new System.Windows.Forms.CheckBox();
			this.lbCannotBeRouted = new System.Windows.Forms.Label();
			this.lbWillNotBeDeleted = new System.Windows.Forms.Label();
			this.lbTooMany = new System.Windows.Forms.Label();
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
			// groupMessageContents
			// 
			resources.ApplyResources(this.groupMessageContents, "groupMessageContents");
			this.groupMessageContents.Controls.Add(this.txtMessageHeaders);
			this.groupMessageContents.Controls.Add(this.lbMessageHeaders);
			this.groupMessageContents.Name = "groupMessageContents";
			this.groupMessageContents.TabStop = false;
			// 
			// txtMessageHeaders
			// 
			resources.ApplyResources(this.txtMessageHeaders, "txtMessageHeaders");
			this.txtMessageHeaders.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtMessageHeaders.Name = "txtMessageHeaders";
			this.txtMessageHeaders.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// lbMessageHeaders
			// 
			resources.ApplyResources(this.lbMessageHeaders, "lbMessageHeaders");
			this.lbMessageHeaders.Name = "lbMessageHeaders";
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
			// lbCannotBeRouted
			// 
			resources.ApplyResources(this.lbCannotBeRouted, "lbCannotBeRouted");
			this.lbCannotBeRouted.BackColor = System.Drawing.SystemColors.Info;
			this.lbCannotBeRouted.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbCannotBeRouted.Name = "lbCannotBeRouted";
			// 
			// lbWillNotBeDeleted
			// 
			resources.ApplyResources(this.lbWillNotBeDeleted, "lbWillNotBeDeleted");
			this.lbWillNotBeDeleted.BackColor = System.Drawing.SystemColors.Info;
			this.lbWillNotBeDeleted.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbWillNotBeDeleted.Name = "lbWillNotBeDeleted";
			// 
			// lbTooMany
			// 
			resources.ApplyResources(this.lbTooMany, "lbTooMany");
			this.lbTooMany.BackColor = System.Drawing.SystemColors.Info;
			this.lbTooMany.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbTooMany.Name = "lbTooMany";
			// 
			// frmTryMessageRouting
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.CancelButton = this.cmdClose;
			this.Controls.Add(this.lbTooMany);
			this.Controls.Add(this.lbWillNotBeDeleted);
			this.Controls.Add(this.lbCannotBeRouted);
			this.Controls.Add(this.chkMsgFromFile);
			this.Controls.Add(this.groupMessageContents);
			this.Controls.Add(this.txtResult);
			this.Controls.Add(this.cmdClose);
			this.Controls.Add(this.cmdTry);
			this.Controls.Add(this.lbResultColor);
			this.Controls.Add(this.cmdReadMsgFromFile);
			this.Name = "frmTryMessageRouting";
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmTryMessageRouting_FormClosed);
			this.Shown += new System.EventHandler(this.frmTryMessageRouting_Shown);
			this.groupMessageContents.ResumeLayout(false);
			this.groupMessageContents.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
