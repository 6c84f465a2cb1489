/*
 * Edits one mail recipient in a modal properties dialog. The constructor fills the POP3 combo,
 * then `DisplayProps` copies the recipient, or defaults for a new one, into the controls and
 * clears the dirty flag. Edit events set `mfDirty` and enable Save. `UpdateRecipient` validates
 * the input, rebuilds the `';'`-joined routing string and writes every field back to
 * `moRecipient`, creating it if it is null. `FORM_Closing` uses `mfDirty` and `mfSaveClicked` to
 * decide whether to offer saving before the dialog goes away.
 */
using TalneFen;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using GenUtilB;
using GenUtilC;
using PmgResources.Properties;
using System.Linq;
using Lannetra.Config.Utility;

namespace Lannetra.Config
{
    public partial class frmPropsRecipient : frmProp
    {
        /// <summary>
        /// Set when the user toggles the outgoing checkbox. `UpdateRecipient` then copies the size
        /// limit to every recipient that shares this address.
        /// </summary>
        bool mfOutgoingSizeTouched;
        /// <summary>
        /// Display separator for list boxes; `CleanRInfo` turns `"; "` back into `";"`, so
        /// displayed text round-trips into the stored form.
        /// </summary>
        string SEP = "; ";
        oclPmgConfig moPmgConfig;
        oclRecipient moRecipient;
        /// <summary>
        /// For a new recipient with modification locked, `DisplayProps` takes entry 0 of this list,
        /// so the list must not be empty in that case.
        /// </summary>
        oclPop3Accounts moPop3AccountsForList;
        bool mfNoPop3AccountModfification;
        /// <summary>
        /// True after any edit. `DisplayProps` resets it because filling the controls fires the
        /// same change handlers.
        /// </summary>
        bool mfDirty;
        /// <summary>
        /// Set by a successful save so `FORM_Closing` does not ask to save a second time.
        /// </summary>
        bool mfSaveClicked;

        public frmPropsRecipient(oclPmgConfig oPmgConfig, oclRecipient oRecipient, oclPop3Accounts oPop3AccountsForList, bool fNoPop3AccountModification)
        {
            // The combo must be filled before `DisplayProps`, which reads the selected account to
            // build the label comments.
            InitializeComponent();
            moRecipient = oRecipient;
            moPop3AccountsForList = oPop3AccountsForList;
            moPmgConfig = oPmgConfig;
            mfNoPop3AccountModfification = fNoPop3AccountModification;
            FillPop3Combo(cmbPop3Account, moPop3AccountsForList);
            DisplayProps();
            // Setting a radio here fires its `CheckedChanged` handler, which loads the matching
            // suggestion source but does not mark the form dirty. `None` leaves the designer
            // default (`radioSuggestNothing`) as it is.
            switch (oPmgConfig.PUiConfig.PAutoCompleteModes.MGetFor(oclUIConfig.UIElement.SecondAddressField, oclAutoCompleteModes.AutocompleteMode.None))
            {
                case oclAutoCompleteModes.AutocompleteMode.DirectorySmtpAddresses:
                    radioSuggestExisting.Checked = true;
                    break;
                case oclAutoCompleteModes.AutocompleteMode.ExistingSmtpAddresses:
                    this.radioSuggestOtherRecip.Checked = true;
                    break;
                default:
                    break;
            }

            txtSmtpAddress.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest ;
            txtSmtpAddress.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource;
            radioSuggestExisting.Enabled = CanDirectoryAutoComplete(oPmgConfig.PInternalMailServer);
            cmdCancel.Text = Resources.GEN_Close;
            cmdSave.Text = Resources.GEN_Save;
            oPmgConfig.PConfig.SetHelpProvider(this.helpProvider, this, 430);
        }

        /// <summary>
        /// `UpdateRecipient` creates the recipient when none was passed in, so callers read the new
        /// object here after the dialog returns OK.
        /// </summary>
        public oclRecipient PRecipient { get { return moRecipient; } }

        void DisplayProps()
        {
            // A recipient object with an empty address also counts as new, and its routing info is
            // overwritten with `"*"`, which displays as the all-messages mode.
            if (pIsNewRecipient)
            {
                if (mfNoPop3AccountModfification) { cmbPop3Account.Text = moPop3AccountsForList.PList[0].PstrLabel; }
                MakeKeywordComment();
                MakeOtherSmtpComments();
                if (moRecipient != null)
                {
                    moRecipient.PRoutingInfo = "*";
                    RoutingInfoSetControls();
                    chkDontDelete.Checked = moRecipient.PDontDelete;
                    // 0 checks the allow-outgoing box, so new recipients start with outgoing mail
                    // allowed.
                    SetMaxOutgoingMsgSize(0);
                }
            }
            else
            {
                txtSmtpAddress.Text = moRecipient.PSmtpAddress;
                // With no POP3 account, the combo shows the NONE label instead of an account.
                cmbPop3Account.Text = moRecipient.PPop3Account != null ? moRecipient.PPop3Account.PstrLabel : Resources.LABEL_NONE;
                RoutingInfoSetControls();
                chkDontDelete.Checked = moRecipient.PDontDelete;
                chkSendNonDeliverable.Checked = moRecipient.PSendUnroutable;
                chkSessionLog.Checked = moRecipient.PSendLogMessage;
                SetMaxOutgoingMsgSize(moRecipient.PMaxMessageSize);
            }
            cmbPop3Account.Enabled = !mfNoPop3AccountModfification;
            Pop3AccountEditButtons();
            txtSmtpAddress.SelectionLength = 0;
            txtSmtpAddress.SelectionStart = 0;
            // Filling the controls above fired `SetDirtySate_call` and the combo handler, so the
            // dirty state is cleared only at the end.
            mfDirty = false;
            cmdSave.Enabled = false;
            cmdCancel.Text = Resources.GEN_Close;
            // The test button is off only when the config folder came from the command line and
            // incoming mail goes to the loopback address; either condition alone keeps it on.
            cmdSendTestMessage.Enabled = !this.moPmgConfig.PConfig.PConfigFolderFromCommandLine || !string.Equals(moPmgConfig.PInternalMailServer.P_strSendIncomingTo, "127.0.0.1");
        }

        #region helper functions

        bool pIsNewRecipient
        {
            get
            {
                // A null recipient or a blank address both mean new.
                return moRecipient == null || String.IsNullOrEmpty(moRecipient.PSmtpAddress);
            }
        }


        void Pop3AccountEditButtons()
        {
            // Props also needs a selected account; both buttons stay disabled while account
            // modification is locked.
            cmdPop3AccountProps.Enabled = !mfNoPop3AccountModfification && SelectedPop3Account() != null ;
            cmdPop3AccountAdd.Enabled = !mfNoPop3AccountModfification;
        }

        void RoutingInfoSetControls()
        {
            bool chkAll;
            List<string> routingInfo, listSmtpAddr;
            bool fsmtpLoginTag;

            // The stored routing string is split into the all-messages flag, keyword list,
            // other-address list and login tag. Keywords are shown joined, e.g. `["sales","info"]`
            // becomes `"sales; info"`.
            moRecipient.MDispatchRoutingInfo(out chkAll, out routingInfo, out listSmtpAddr, out fsmtpLoginTag);
            chkAllMessages.Checked = chkAll;
            this.txtRoutingInfo.Text = null == routingInfo ? string.Empty : String.Join(SEP, routingInfo.ToArray());
            this.txtOtherSmtpAddresses.Text = FormatOtherSmtpAddr(listSmtpAddr, fsmtpLoginTag);
        }

        /// <summary>
        /// Example: `["a@x","b@y"]` with the tag gives `"a@x; b@y; LOGIN@SMTP"`. An empty list with
        /// the tag gives just the tag, and a null list without it gives `""`.
        /// </summary>
        string FormatOtherSmtpAddr(List<string> listSmtpAddr, bool fsmtpLoginTag)
        {
            var strLoginTag = fsmtpLoginTag ? "LOGIN@SMTP" : string.Empty;
            if (listSmtpAddr == null) { return strLoginTag; }
            return String.Join(SEP, listSmtpAddr.ToArray()) + (fsmtpLoginTag && listSmtpAddr.Count > 0 ? SEP : string.Empty) + strLoginTag ;
        }

        /// <summary>
        /// Parses the other-address box twice through a throwaway recipient: once with an empty own
        /// address, then with the typed one. If the second pass yields fewer addresses, the typed
        /// address is taken to be among them. Example: other `"a@x;me@y"` with own `"me@y"` gives 2
        /// then 1, so the message appears and the method returns false.
        /// </summary>
        bool  CheckForLocalSmtpInOther()
        {
            bool fCharsRemoved;
            var oRecip = new oclRecipient(moPmgConfig.PConfig);
            oRecip.PSmtpAddress = string.Empty;
            oRecip.PRoutingInfo = CleanRInfo(this.txtOtherSmtpAddresses.Text, out fCharsRemoved);
            List<string> routingInfo, listSmtpAddr, listSmtpAddr2;
            bool chkAll, fsmtpLoginTag, fsmtpLoginTag2;
            oRecip.MDispatchRoutingInfo(out chkAll, out routingInfo, out listSmtpAddr, out fsmtpLoginTag);
            oRecip.PSmtpAddress = this.txtSmtpAddress.Text ;
            oRecip.MDispatchRoutingInfo(out chkAll, out routingInfo, out listSmtpAddr2, out fsmtpLoginTag2);
            var flg = false;
            if (listSmtpAddr == null || listSmtpAddr.Count == 0) 
            {
                flg = false;
            }
            else if (listSmtpAddr2 == null || listSmtpAddr2.Count == 0) 
            {
                flg = true;
            }
            else
            {
                flg = listSmtpAddr2.Count < listSmtpAddr.Count;
            }
            if (flg)
            {
                MessageBox.Show(Resources.RECIP_SmtpAddrDontIncludeInOther , this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            return ! flg;
        }
            


        /// <summary>
        /// Builds the string stored in `PRoutingInfo`. With all messages checked, the keywords are
        /// ignored and `fHaveInfo` is always true. For example, other `"a@x, b@y"` becomes
        /// `"*;a@x;b@y"`. Otherwise keywords `"sales; info"` plus other `"a@x"` give
        /// `"sales;info;a@x"`, and the joining `';'` appears only when both parts are non-empty.
        /// </summary>
        string RoutingInfoCollect(out bool fCharsRemoved, out bool fHaveInfo)
        {
            string str;
            if (chkAllMessages.Checked)
            {
                str = CleanRInfo(this.txtOtherSmtpAddresses.Text, out fCharsRemoved);
                fHaveInfo = true;
                return "*" + (String.IsNullOrEmpty(str) ? string.Empty : ";") + str;
            }
            str = CleanRInfo(this.txtRoutingInfo.Text, out fCharsRemoved);
            fHaveInfo = !String.IsNullOrEmpty(str);

            CheckForLocalSmtpInOther();
            // `fCharsRemoved` is reused as the next out argument, so the keyword result is kept
            // here and OR-ed back in afterwards.
            bool fCharsRemoved2 = fCharsRemoved;
            var strOther = CleanRInfo(this.txtOtherSmtpAddresses.Text, out fCharsRemoved);
            fCharsRemoved = fCharsRemoved || fCharsRemoved2;
            return str + (( ! String.IsNullOrEmpty(str) && ! String.IsNullOrEmpty(strOther)) ? ";" : string.Empty ) + strOther;

        }


        bool ValidateEmailAddress(string strAddr)
        {
            // The address is trimmed before the check; on failure the warning is shown here, and
            // callers only move the focus.
            strAddr = strAddr.Trim();
            bool fLocal;
            if (GenUtilC.oclInetMail.ValidSmtpAddr(strAddr, out fLocal)) { return true; }
            MessageBox.Show(Resources.RECIP_SmtpAddrNonValid, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            return false;
        }

        /// <summary>
        /// Normalizes a list typed by the user: commas become `';'` and spaces beside separators
        /// go. A single pass of the `";;"` replacement turns `";;;"` into `";;"`, not `";"`.
        /// </summary>
        string CleanRInfo(string strRInfo, out bool fCharsRemoved)
        {
            strRInfo = strRInfo.Trim();
            strRInfo = strRInfo.Replace(',', ';');
            strRInfo = strRInfo.Replace(" ;", ";");
            strRInfo = strRInfo.Replace("; ", ";");
            strRInfo = strRInfo.Replace(";;", ";");
            strRInfo = oclUtilC.ReplaceNonPrinting(strRInfo, string.Empty);
            strRInfo = oclUtilC.RemovePattern(strRInfo, ';', true, true, true);
             // The length is measured only after normalizing, so `fCharsRemoved` reports just the
             // removal of the forbidden characters. Example: `"<a@x>, b@y"` gives `"a@x;b@y"` with
             // the flag true.
             var iLenOld = strRInfo.Length;
            const string strForbiddenCharacters = "()<>";
            for (int iChr = 0; iChr < strForbiddenCharacters.Length; iChr++)
            {
                strRInfo = strRInfo.Replace(strForbiddenCharacters[iChr].ToString(), "");
             }
            fCharsRemoved = ( strRInfo.Length != iLenOld );
            return strRInfo;
        }

        /// <summary>
        /// An empty box passes. Otherwise each `';'`-separated entry must be a valid SMTP address,
        /// and the first bad one fails the whole check, e.g. `"a@x;bad"`.
        /// </summary>
        bool ValidateSmtpAddresses()
        {
            bool fCharsRemoved;
            var strClean = CleanRInfo(this.txtOtherSmtpAddresses.Text, out fCharsRemoved);
            if (String.IsNullOrEmpty(strClean)) { return true; }
            foreach (var strAddr in strClean.Split( ';' ))
            {
                bool fLocal;
                if (! oclInetMail.ValidSmtpAddr(strAddr, out fLocal)) { return false; }
            }
            return true;
        }

        oclPop3Account SelectedPop3Account()
        {
            // Returns null when nothing is selected, which callers use as "no account".
            frmProp.CListPop3 item = (frmProp.CListPop3)cmbPop3Account.SelectedItem;
            return item == null ? null : item.PPop3Account;
        }


        bool ValidateRecipientData()
        {
            if (!ValidateEmailAddress(txtSmtpAddress.Text))
            {
                txtSmtpAddress.Focus();
                return false;
            }
            // Keywords count as not needed unless an account is selected outside all-messages
            // mode. For such an account they are also not needed when its envelope header is
            // `"Received"`, or when a header is set but not in keyword mode.
            var fNoRoutingCrit = true;
            bool fCharsRemoved;
            if (!chkAllMessages.Checked && SelectedPop3Account() != null)
            {
                var oPop3Account = ((CListPop3)cmbPop3Account.SelectedItem).PPop3Account;
                var strHdr = oPop3Account.PstrEnvelopeInfoHeader;
                fNoRoutingCrit = string.Equals(strHdr, "Received", StringComparison.CurrentCultureIgnoreCase)
                                 || (!string.IsNullOrEmpty(strHdr) && !oPop3Account.PfEnvelopeHeaderKW); //no KW
            }
            // A missing keyword only produces a warning; validation continues.
            if (String.IsNullOrEmpty(CleanRInfo(txtRoutingInfo.Text, out fCharsRemoved)) &&
                !fNoRoutingCrit)
            {
                MessageBox.Show(Resources.RECIP_NoRoutingCrit, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            // The raw keyword text is checked, so any `'@'` blocks the save; addresses belong in
            // the other-address box.
            if (this.txtRoutingInfo.Text.IndexOf('@') >= 0)
            {
                MessageBox.Show(Resources.RECIP_RoutingCritNoAt, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                this.txtRoutingInfo.Focus();
                return false;
            }

            if (!ValidateSmtpAddresses())
            {
                MessageBox.Show(Resources.RECIP_OtherSmtpAddrNOK, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                this.txtOtherSmtpAddresses.Focus();
                return false;
            }


            return true;
        }



        bool UpdateRecipient()
        {
            // Nothing is written to the recipient unless every check passes, so a failed save
            // leaves the object as it was.
            if (!ValidateRecipientData()) { return false; }

            if (moRecipient == null)
            {
                moRecipient = new oclRecipient(this.moPmgConfig.PConfig);
            }
            moRecipient.PSmtpAddress = txtSmtpAddress.Text;
            moRecipient.PPop3Account = SelectedPop3Account();
            bool fCharsRemoved, fHaveInfo;
            moRecipient.PRoutingInfo = RoutingInfoCollect(out fCharsRemoved, out fHaveInfo);
            var fSendUnroutableWas = moRecipient.PSendUnroutable;
            moRecipient.PSendUnroutable = chkSendNonDeliverable.Checked;
            var fLogReset = moRecipient.PSendLogMessage && !chkSessionLog.Checked;
            moRecipient.PSendLogMessage = chkSessionLog.Checked;
            moRecipient.PDontDelete = this.chkDontDelete.Checked;

            // 0 means outgoing allowed and -1 blocked, matching `SetMaxOutgoingMsgSize`, which
            // treats only -1 as blocked.
            if (chkAllowOutgoing.Checked)
            {
                moRecipient.PMaxMessageSize = 0;
            }
            else
            {
                moRecipient.PMaxMessageSize = -1;
            }
            // Keeps the limit the same across all recipient entries whose address matches this
            // one, ignoring case.
            if (mfOutgoingSizeTouched)
            {
                moPmgConfig.PRecipients.PList.ForEach(oRecip =>
                    {
                        if (string.Compare(oRecip.PSmtpAddress, moRecipient.PSmtpAddress, ignoreCase: true) == 0)
                        {
                            oRecip.PMaxMessageSize = moRecipient.PMaxMessageSize;
                        }
                    });
            }

            // Only a change from sending unroutable mail to not sending it triggers the
            // unroutable-destination check for the selected account.
            if (fSendUnroutableWas && !moRecipient.PSendUnroutable)
            {
                frmPropsPop3Account.M_Check4UnroutableDest(this, SelectedPop3Account(), this.moPmgConfig.PRecipients, fInitital: false, fAlwaysDoIt: true);
            }

            mfSaveClicked = true; DialogResult = DialogResult.OK ;     // under Mono this closes the modal form at once, so FormClosing must see the save
            return true;
        }


        void MakeKeywordComment()
        {
            // The designer text is cached in `Tag` on the first call, so each later call rebuilds
            // from that base instead of appending again.
            if (lbKeywords.Tag == null) { lbKeywords.Tag = lbKeywords.Text; }
            string comment;
            if (SelectedPop3Account() == null)
            {
                comment = string.Empty;
                lbPop3AccntComments.Text = string.Empty;
            }
            else
            {
                comment = (string)lbKeywords.Tag;
                // A header note is added only for a keyword-mode header other than `"Received"`.
                // The SMTP-name note is added when there is no header or the header is not
                // exclusive, so both notes can appear together.
                if (!string.IsNullOrEmpty(SelectedPop3Account().PstrEnvelopeInfoHeader)
                    && SelectedPop3Account().PfEnvelopeHeaderKW
                    && !string.Equals(SelectedPop3Account().PstrEnvelopeInfoHeader, "Received", StringComparison.InvariantCultureIgnoreCase))
                {
                    comment += Environment.NewLine + string.Format(Resources.RECIP_Routing_InHeader, SelectedPop3Account().PstrEnvelopeInfoHeader);
                }
                if  ( string.IsNullOrEmpty(SelectedPop3Account().PstrEnvelopeInfoHeader)
                        ||  !SelectedPop3Account().PfEnvelopeHeaderExclusive )
                {
                    comment += Environment.NewLine + Resources.RECIP_Routing_SmtpName;
                }
                lbPop3AccntComments.Text = SelectedPop3Account().PstrComment;
            }
            this.lbKeywords.Text = comment;
        }

        void MakeOtherSmtpComments()
        {
            // Uses the same `Tag` caching as `MakeKeywordComment`. The header note here covers the
            // case where the header is set but not in keyword mode, the counterpart of the keyword
            // comment.
            if (lbOtherSmtpAddresses.Tag == null) { lbOtherSmtpAddresses.Tag = lbOtherSmtpAddresses.Text; }
            string comment = (string)lbOtherSmtpAddresses.Tag;
            if  (    SelectedPop3Account()      != null
                    && !string.IsNullOrEmpty(SelectedPop3Account().PstrEnvelopeInfoHeader)
                    && !SelectedPop3Account().PfEnvelopeHeaderKW)
            {
                comment += Environment.NewLine + string.Format(Resources.RECIP_Routing_InHeader, SelectedPop3Account().PstrEnvelopeInfoHeader);
            }
            lbOtherSmtpAddresses.Text = comment;
        }

        #endregion

        #region events

        private void cmdSave_click(object sender, EventArgs e)
        {
            // `UpdateRecipient` has already set `DialogResult` and the save flag, so
            // `FORM_Closing` lets `Close` through without asking again.
            if (UpdateRecipient())
            {
                mfSaveClicked = true;
                this.Close();
            }
        }

        private void txtSmtpAddress_Leave(object sender, EventArgs e)
        {
            if (String.IsNullOrEmpty(txtSmtpAddress.Text)) { return; }
            // The first recipient with the same address, ignoring case, supplies the outgoing
            // setting. If that changes the checkbox, its handler marks the size as touched and the
            // form as dirty.
            oclRecipient oRecip = moPmgConfig.PRecipients.PList.Find(oR => string.Equals(oR.PSmtpAddress, this.txtSmtpAddress.Text, StringComparison.CurrentCultureIgnoreCase));
            if (oRecip != null)
            {
                SetMaxOutgoingMsgSize(oRecip.PMaxMessageSize);
            }
        }

        void SetMaxOutgoingMsgSize(int intMaxMsgSize)
        {
            // Only -1 clears the box; 0 or any positive size checks it. The box can be changed
            // only when outgoing handling is switched on in the config.
            chkAllowOutgoing.Checked = !(intMaxMsgSize == -1); 
            chkAllowOutgoing.Enabled = moPmgConfig.POutgoing.P_TakeCareOf;
        }

        private void Form_Load(object sender, EventArgs e)
        {
            // This is set on Load, after the constructor has already set the combo text through
            // `DisplayProps`.
            cmbPop3Account.DropDownStyle = ComboBoxStyle.DropDownList;
        }

        private void FORM_Closing(object sender, FormClosingEventArgs e)
        {
            if (MCancelCloseAnyway(mfDirty, Text, e)) { return; }
            // The save prompt appears only for a user close of a dirty form that was not saved. If
            // the user chooses to save and validation fails, the close is cancelled so the edits
            // stay on screen.
            if (mfDirty && !mfSaveClicked && e.CloseReason == CloseReason.UserClosing)
            {
                if (MTrySaveBeforeClose(Text, Resources.RECIP_Update, e))
                {
                    if (! UpdateRecipient())
                    {
                        e.Cancel = true;
                    }
                }
            }
        }

        
        #endregion

        private void chkAllowOutgoing_CheckedChanged(object sender, EventArgs e)
        {
            // Marks the size as touched so the save copies it to recipients that share this
            // address.
            mfOutgoingSizeTouched = true;
            SetDirtyState();
        }

        /// <summary>
        /// Sends a chosen message file, rather than a generated test message, through the internal
        /// mail server settings to the typed address on the given port.
        /// </summary>
        void SelectFileAndSend(int intPort)
        {
            using (System.Windows.Forms.OpenFileDialog dlgOpen = new OpenFileDialog())
            {
                dlgOpen.Filter = Resources.GEN_FileMaskEmail;
                dlgOpen.FilterIndex = 0;
                dlgOpen.CheckFileExists = true;
                dlgOpen.CheckPathExists = true;
                dlgOpen.AddExtension = true;
                dlgOpen.Title = Resources.RECIP_SelectFileWithMessage;
                if (dlgOpen.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    var frmConn = new frmTryConnection(this);
                    frmConn.MSendFile(moPmgConfig.POptions
                                , moPmgConfig.PInternalMailServer.P_strSendIncomingTo
                                , intPort
                                , moPmgConfig.PInternalMailServer.P_enumUseSSL
                                , moPmgConfig.PInternalMailServer.P_strSmtpLogin
                                , moPmgConfig.PInternalMailServer.P_strSmtpPwd
                                , moPmgConfig.PInternalMailServer.P_enumSmtpAuth
                                , txtSmtpAddress.Text
                                , dlgOpen.FileName
                            );
                }
            }
        }

        private void cmdSendTestMessage_Click(object sender, EventArgs e)
        {
            if (!ValidateEmailAddress(this.txtSmtpAddress.Text))
            {
                MessageBox.Show("Please enter a valid SMTP address first.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            else if ( string.IsNullOrEmpty(  moPmgConfig.PInternalMailServer.P_strSendIncomingTo ) )
            {
                MessageBox.Show("Mail server configuration incomplete.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            else
            {
                // A configured port of 0 means the default SMTP port for the current SSL setting.
                var intPortToTest = moPmgConfig.PInternalMailServer.P_intSendIncomingToPortForConfig == 0
                                    ? oclConfig.DefaultPort(this.moPmgConfig.PInternalMailServer.P_enumUseSSL, oclConfig.oeMailProtocol.SMTP)
                                    : this.moPmgConfig.PInternalMailServer.P_intSendIncomingToPortForConfig;
                // Holding Shift switches to sending a user-chosen file; otherwise a confirmation
                // appears first, with No as the default button.
                if (oclUtilC.ShiftKeyPressed())
                {
                    SelectFileAndSend(intPortToTest);
                }
                else if (MessageBox.Show(Resources.RECIP_SendTestMessageQu, this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                            MessageBoxDefaultButton.Button2) == System.Windows.Forms.DialogResult.Yes)
                {
                    var frmConn = new frmTryConnection(this);
                    frmConn.MSendTestMessage(moPmgConfig.POptions
                            , moPmgConfig.PInternalMailServer.P_strSendIncomingTo
                            , intPortToTest
                            , moPmgConfig.PInternalMailServer.P_enumUseSSL
                            , moPmgConfig.PInternalMailServer.P_strSmtpLogin
                            , moPmgConfig.PInternalMailServer.P_strSmtpPwd
                            , moPmgConfig.PInternalMailServer.P_enumSmtpAuth
                            , txtSmtpAddress.Text
                        );
                }
            }
        }

        /// <summary>
        /// Enables Save and relabels Close as Cancel; `DisplayProps` restores both.
        /// </summary>
        private void SetDirtyState()
        {
            mfDirty = true;
            cmdSave.Enabled = true;
            cmdCancel.Text = Resources.GEN_Cancel;
        }

        private void SetDirtySate_call(object sender, EventArgs e)
        {
            SetDirtyState();
        }

        private void radioSuggestNothing_CheckedChanged(object sender, EventArgs e)
        {
            // This handler has no `Checked` test, so it writes `None` both when the radio gains
            // the check and when it loses it.
            this.txtSmtpAddress.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None;
            moPmgConfig.PUiConfig.PAutoCompleteModes.MSetFor(oclUIConfig.UIElement.SecondAddressField, oclAutoCompleteModes.AutocompleteMode.None);
        }

        private void radioSuggestExisting_CheckedChanged(object sender, EventArgs e)
        {
            if (this.radioSuggestExisting.Checked)
            {
                moPmgConfig.PUiConfig.PAutoCompleteModes.MSetFor(oclUIConfig.UIElement.SecondAddressField, oclAutoCompleteModes.AutocompleteMode.DirectorySmtpAddresses);
                // If directory suggestions cannot be set up, the handler falls back to the
                // no-suggestion radio, which stores `None`.
                if (!TextboxSetDirectoryAutoComplete(this.moPmgConfig.PInternalMailServer, this.txtSmtpAddress, fAlwaysRefresh: false))
                {
                    radioSuggestNothing.Checked = true;
                }
            }
        }

        private void radioSuggestOtherRecip_CheckedChanged(object sender, EventArgs e)
        {
            if (radioSuggestOtherRecip.Checked)
            {
                moPmgConfig.PUiConfig.PAutoCompleteModes.MSetFor(oclUIConfig.UIElement.SecondAddressField, oclAutoCompleteModes.AutocompleteMode.ExistingSmtpAddresses);
                // The suggestions are a snapshot of the recipient addresses at the moment the
                // radio is checked.
                var oSrc = new AutoCompleteStringCollection();
                foreach (var oRecip in this.moPmgConfig.PRecipients.PList)
                {
                    oSrc.Add(oRecip.PSmtpAddress);
                }
                txtSmtpAddress.AutoCompleteCustomSource = oSrc;
                txtSmtpAddress.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
            }
        }


        private void cmdPop3AccountProps_Click(object sender, EventArgs e)
        {
        }

        private void cmbPop3Account_SelectedIndexChanged(object sender, EventArgs e)
        {
            // A new account changes which buttons apply and which routing notes the labels show,
            // and it counts as an edit.
            Pop3AccountEditButtons();
            MakeKeywordComment();
            MakeOtherSmtpComments();
            SetDirtySate_call(null, null);
        }

        private void frmPropsRecipient_Shown(object sender, EventArgs e)
        {
            // Reads `Owner`, so the dialog expects to be shown with an owner form.
            this.Icon = Owner.Icon ;
        }

        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            GroupBox box = (GroupBox)sender;
            // Both group boxes use this handler to draw their frame in black on the form's
            // background colour.
            GenUtilC.oclUtilC.DrawGroupBox(BackColor, box, e.Graphics, Color.Black, Color.Black);
        }

        private void cmdCancel_Click_1(object sender, EventArgs e)
        {
            this.cmdCancel_Click(sender, e);
        }

        private void chkAllMessages_CheckedChanged(object sender, EventArgs e)
        {
            // In all-messages mode `RoutingInfoCollect` ignores the keywords, so the keyword box
            // and the unroutable option are disabled.
            txtRoutingInfo.Enabled = !chkAllMessages.Checked;
            lbKeywords.Enabled = txtRoutingInfo.Enabled;
            chkSendNonDeliverable.Enabled = !chkAllMessages.Checked;
            
            SetDirtyState();
        }

        private void frmPropsRecipient_Resize(object sender, EventArgs e)
        {

        }



    }
}
