/*
 * Edits one mail rule in a modal dialog. The constructor fills the pick lists and calls
 * DisplayProps, which copies the rule into the controls, or shows defaults when the rule is null.
 * While the user edits, change handlers keep the tab flags, the enabled states and the dirty flag
 * in step. Each of the four match lists is either typed as semicolon-separated text or read from a
 * file; ValuesOrFile and SwitchSourceForValues switch a text box between those two modes, and
 * mfNoSwitchValuesRecursion keeps checkbox events from re-entering them. On save, or on a
 * confirmed close, UpdateRule runs ValidateRuleData and then writes the controls back into moRule,
 * creating the rule first when it is new.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using TalneFen;
using GenUtilB;
using GenUtilC;
using Lannetra.Config.Utility;


namespace Lannetra.Config
{
    /// <summary>
    /// Properties dialog for rules.
    /// </summary>
    public partial class frmPropsRule : frmProp
    {
        #region Data members

        //Parameter objects
        private oclPop3Accounts moPop3Accounts;
        private oclRecipients moRecipients;
        private oclLicensePmg moLicensePmg;
        private oclConfig moConfig;
        private oclOptions moOptions;
        /// <summary>
        /// The rule being edited. Null means a new rule: UpdateRule creates it on the first
        /// successful save, and PRule then returns it.
        /// </summary>
        private oclRule moRule;

        // Bounce message customization (template items do not belong to this dialog any more)
        private string mstrBounceMsgSubjectPrefix = String.Empty;
        /// <summary>
        /// The bounce subject prefix and text live here between template edits and reach the rule
        /// only through UpdateRule. When both are empty, the template editor fills them from the
        /// default template first.
        /// </summary>
        private string mstrBounceMsgText = String.Empty;

        //State
        private bool mfInitializing = true;
        /// <summary>
        /// SetDirtyState sets this on any edit, and the end of DisplayProps clears it. That way the
        /// change events raised while the rule is being loaded don't count as user edits.
        /// </summary>
        private bool mfDirty;
        /// <summary>
        /// Set once UpdateRule succeeds, so FormClosing doesn't offer to save a second time.
        /// </summary>
        private bool mfSaveClicked;

        // Controls: Tabpage headline labels - collect them in array for ease of coding
        private Label[] marrLbWhatToCheck;
        private string mstrAttachmentCaption;
        /// <summary>
        /// True while code, rather than the user, changes a from-file checkbox. While it is set,
        /// SwitchSourceForValues returns at once, so neither the confirmation nor the file dialog
        /// opens.
        /// </summary>
        private bool mfNoSwitchValuesRecursion;

        #endregion

        #region Constructor
        /// <summary>
        /// Constructor.
        /// </summary>
        public frmPropsRule(oclRule oRule, oclPmgConfig oPmgConfig)
        {
            // Runs first so every control and its event wiring exist before anything below touches
            // them. Handlers such as radioFunc_CheckedChanged can fire as soon as DisplayProps
            // sets a control.
            this.InitializeComponent();

            //Save passed parameters
            moPop3Accounts = oPmgConfig.PPop3Accounts;
            moRecipients = oPmgConfig.PRecipients;
            moLicensePmg = oPmgConfig.PLicensePmg;
            moConfig = oPmgConfig.PConfig;
            moOptions = oPmgConfig.POptions;
            moRule = oRule;

            // Tab headings
            marrLbWhatToCheck = new Label[] { this.lbAttachmentsExpl };
            foreach (Label lb in marrLbWhatToCheck)
                lb.Tag = lb.Text; // sort of define format

            // Fill comboboxes in edit fields
            FillPop3Combo(this.cmbPop3Account, moPop3Accounts);
            // The lists are filled before DisplayProps because it selects entries by setting each
            // combo's Text. In a drop-down list that can only pick an item that is already
            // present.
            FillRecipientCombo(this.cmbRecip1, moRecipients, true); // include none
            FillRecipientCombo(this.cmbRecip2, moRecipients, true); // include none
            FillWhatToSend(this.cmbSendWhat1, null, true); // include none
            FillWhatToSend(this.cmbSendWhat2, null, true); // include none
            FillWhatToSend(this.cmbSendWhatIntended, null, true); // include none

            //Display properties
            DisplayProps(oRule);
            // Read after DisplayProps, so it holds the attachments explanation after any
            // formatting by the function radio handler.
            this.mstrAttachmentCaption = lbAttachmentsExpl.Text;

            //Dialog result is cancel
            this.DialogResult = DialogResult.Cancel;

            // Get accelerator key for tab control
            GetAltAcceleratorKey(this.tabWhatToCheck);

            // Buttons and other static text
            this.chkAttMasksFromFile.Text = PmgResources.Properties.Resources.GEN_GetFromSeparateFile;
            this.chkKwFromFile.Text = PmgResources.Properties.Resources.GEN_GetFromSeparateFile;
            this.chkKwHtmlFromFile.Text = PmgResources.Properties.Resources.GEN_GetFromSeparateFile;
            this.chkSendersAddrFromFile.Text = PmgResources.Properties.Resources.GEN_GetFromSeparateFile;
            // Starts as Close. SetDirtyState relabels it Cancel as soon as anything changes.
            this.cmdCancel.Text = PmgResources.Properties.Resources.GEN_Close;
            this.cmdSave.Text = PmgResources.Properties.Resources.GEN_Save;
            this.dragbuttonAttMasksEdit.PstrButtonText = PmgResources.Properties.Resources.GEN_ListEdit;
            this.dragbuttonAttMasksEdit.PstrToolTip = PmgResources.Properties.Resources.GEN_ListEditTooltip;
            this.dragbuttonKwEdit.PstrButtonText = PmgResources.Properties.Resources.GEN_ListEdit;
            this.dragbuttonKwEdit.PstrToolTip = PmgResources.Properties.Resources.GEN_ListEditTooltip;
            this.dragbuttonKwHtmlEdit.PstrButtonText = PmgResources.Properties.Resources.GEN_ListEdit;
            this.dragbuttonKwHtmlEdit.PstrToolTip = PmgResources.Properties.Resources.GEN_ListEditTooltip;
            this.dragbuttonSendersAddrEdit.PstrButtonText = PmgResources.Properties.Resources.GEN_ListEdit;
            this.dragbuttonSendersAddrEdit.PstrToolTip = PmgResources.Properties.Resources.GEN_ListEditTooltip;
        }
        #endregion

        #region Public properties

        /// <summary>
        /// The Rule being edited.
        /// </summary>
        public oclRule PRule
        {
            get
            {
                // For a dialog opened with a null rule, this returns the newly created rule after
                // a successful save and stays null otherwise.
                return moRule;
            }
        }
        #endregion

        #region Display props

        /// <summary>
        /// Copies the rule into the controls. For null it only checks Enabled and hides the whole
        /// action frame until a function is chosen. Setting each control fires its change handler,
        /// so the end of the method resets the dirty flag, the Save button and the close caption,
        /// and only then clears mfInitializing.
        /// </summary>
        private void DisplayProps(oclRule oRule)
        {
            if (oRule == null)
            {
                chkEnabled.Checked = true;
                WhatToDoFrame(true);
            }
            else
            {
                this.txtDisplayname.Text = oRule.PstrDisplayname;
                // The function of an existing rule can't be changed here: the radio for the other
                // function is hidden. Any value other than Intercept is shown as pass-through.
                switch (oRule.PFunction)
                {
                    case oclRule.RuleFunction.Intercept:
                        this.radioFuncIntercept.Checked = true;
                        this.radioFuncPassThrough.Visible = false;
                        break;
                    case oclRule.RuleFunction.PassThrough:
                    default:
                        this.radioFuncIntercept.Visible = false;
                        this.radioFuncPassThrough.Checked = true;
                        break;
                }

                this.chkEnabled.Checked = oRule.PfEnabled;

                //Pop3 account
                this.cmbPop3Account.Text = oRule.PThisPop3Account == null ? 
                    PmgResources.Properties.Resources.LABEL_NONE : oRule.PThisPop3Account.PstrLabel;

                // =====================
                // Text based properties
                // =====================
                
                //Senders address
                if (!String.IsNullOrEmpty(oRule.PstrMailFromFromFile))
                {
                    oRule.PstrMailFromFromFile = oRule.PstrMailFromFromFile;
                }
                // Raised so that the checkbox changes made inside ValuesOrFile for all four lists
                // don't start the file-switch prompts in SwitchSourceForValues.
                mfNoSwitchValuesRecursion = true;
                ValuesOrFile(this.txtSendersAddr, oRule.PstrMailFromFromFile, oRule.ParrMailFrom,
                    oRule.PstrMailFromFileHasErrs, this.chkSendersAddrFromFile, this.dragbuttonSendersAddrEdit);

                // For subject
                if (!String.IsNullOrEmpty(oRule.PstrKWforSubjectFromFile))
                {
                    oRule.PstrKWforSubjectFromFile = oRule.PstrKWforSubjectFromFile;
                }
                ValuesOrFile(this.txtKwSubject, oRule.PstrKWforSubjectFromFile, oRule.ParrKWforSubject,
                    oRule.PstrKWforSubjectFileHasErrs, this.chkKwFromFile, this.dragbuttonKwEdit);

                // For html text
                if (!String.IsNullOrEmpty(oRule.PstrKWforHtmlFromFile))
                {
                    oRule.PstrKWforHtmlFromFile = oRule.PstrKWforHtmlFromFile;
                }
                ValuesOrFile(this.txtKwHtml, oRule.PstrKWforHtmlFromFile, oRule.ParrKWforHtml,
                    oRule.PstrKWforHtmlFileHasErrs, this.chkKwHtmlFromFile, this.dragbuttonKwHtmlEdit);

                //For masks
                if (!String.IsNullOrEmpty(oRule.PstrMaskAttFromFile))
                {
                    oRule.PstrMaskAttFromFile = oRule.PstrMaskAttFromFile;
                }
                ValuesOrFile(this.txtAttachments, oRule.PstrMaskAttFromFile, oRule.ParrMaskAttach,
                    oRule.PstrMaskAttFileHasErrs, this.chkAttMasksFromFile, this.dragbuttonAttMasksEdit);
                mfNoSwitchValuesRecursion = false;

                //header
                this.txtHeaderName.Text = oRule.PstrHeaderName;
                this.txtHeaderValue.Text = oRule.PstrHeaderValue1;
                // If no search type is stored, neither radio is checked. CheckSmtpHeaderOptions
                // then demands a choice only when a header name is given.
                switch (oRule.PHeaderSearch)
                {
                    case oclRule.HeaderSearch.Exact:
                        this.radioHeaderMachExact.Checked = true;
                        break;
                    case oclRule.HeaderSearch.Wildcard:
                        this.radioHeaderMatchWCard.Checked = true;
                        break;
                    // default: none checked
                }

                // ==========
                // What to do
                // ==========

                // What to do without any recipient
                this.chkDontDownload.Checked = oRule.PfDontDownload;

                // Bounce message
                this.chkNotifySender.Checked = oRule.PfSendBounceMsg;
                // Kept aside for the template editor. Checking chkNotifySender just above doesn't
                // open the editor, because mfInitializing is still true.
                mstrBounceMsgSubjectPrefix = oRule.PstrBounceMsgSubjectPrefix;
                mstrBounceMsgText = oRule.PstrBounceMsg;

                // What to do with recipients
                this.cmbRecip1.Text = oRule.PDest1 == null ? PmgResources.Properties.Resources.LABEL_NONE : oRule.PDest1.PSmtpAddress;
                // Recipients are shown by SMTP address and send options by the text from
                // WhatToSendToString. A combo entry is selected only if it displays that same
                // string.
                this.cmbSendWhat1.Text = oclRule.WhatToSendToString(oRule.PWhatToSendDest1);
                this.cmbRecip2.Text = oRule.PDest2 == null ? PmgResources.Properties.Resources.LABEL_NONE : oRule.PDest2.PSmtpAddress;
                this.cmbSendWhat2.Text = oclRule.WhatToSendToString(oRule.PWhatToSendDest2);
                this.chkForwardToRecips.Checked = oRule.PfForwardToRecips;
                this.cmbSendWhatIntended.Text = oclRule.WhatToSendToString(oRule.PWhatToSendRecips);

                // Called after every action control is set, so the frame is shown according to the
                // function radio checked above.
                WhatToDoFrame(false);

                // For passed rules
                this.chkSetSessionLogErrFlag.Checked = oRule.PfSetErrorFlag;
            }
            // Flags each criteria tab that holds data and brings the first such tab to the front.
            TabShowSelectedCrits(true);
            // Loading raised TextChanged and CheckedChanged events that marked the dialog dirty.
            // This undoes that, so an unchanged rule closes without a save prompt.
            mfDirty = false;
            this.cmdSave.Enabled = false;
            this.cmdCancel.Text = PmgResources.Properties.Resources.GEN_Close;

            // Final step
            mfInitializing = false;
        }

        /// <summary>
        /// Display 'What to do' frame dependent on rule 'function'
        /// </summary>
        /// <param name="fHideAll"></param>
        private void WhatToDoFrame(bool fHideAll)
        {
            // Intercept shows every action control except lbWhatToDoAsUsual, and pass-through
            // shows only that label. fHideAll hides them all, as for a new rule before a function
            // is picked.
            bool fIntercept = this.radioFuncIntercept.Checked;
            foreach (Control ctlWithin in groupWhatToDo.Controls)
            {
                if (ctlWithin == lbWhatToDoAsUsual)
                    ctlWithin.Visible = !fHideAll && !fIntercept;
                else
                    ctlWithin.Visible = !fHideAll && fIntercept;
            }
        }

        /// <summary>
        /// Do the values visibility & file support thingies
        /// </summary>
        /// <param name="txtBox">
        /// Text box to show 
        /// </param>
        /// <param name="strFromFile">
        /// String containing filename with values optionally
        /// </param>
        /// <param name="arrVals">
        /// Array with values to show in text box
        /// </param>
        /// <param name="strFileHasErrs">
        /// Error text for the file, if any
        /// </param>
        /// <param name="chkFromFile">
        /// The checkbox to set accordingly
        /// </param>
        private void ValuesOrFile(TextBox txtBox, string strFromFile, string[] arrVals, string strFileHasErrs,
            CheckBox chkFromFile, Lannetra.Config.Controls.uctlDragButton dragbuttonEdit)
        {
            //
            // From values
            //
            if (String.IsNullOrEmpty(strFromFile))
            {
                // Display list of accepted items in test box
                txtBox.Text = JoinArray(arrVals);
                // Typed mode: for example, values {"a","b"} show as "a; b" in normal, editable
                // text, with an empty Tag and the edit button disabled.
                txtBox.ForeColor = SystemColors.WindowText;
                txtBox.Font = new Font(txtBox.Font, FontStyle.Regular);
                txtBox.Tag = String.Empty;
                txtBox.ReadOnly = false;
                // Set checkbox accordingly
                if (chkFromFile.Checked)
                    chkFromFile.Checked = false;
                // Edit button not enabled
                dragbuttonEdit.Enabled = false;
                return;
            }

            //
            // From file
            //
            string strErrors = strFileHasErrs;
            // File mode without errors: a file kw.txt giving a and b shows "From File:kw.txt" with
            // "a; b" on the next line in grey. With error text, the second line holds the errors
            // in bold red instead.
            if (String.IsNullOrEmpty(strErrors))
            {
                // Display list of accepted items in test box prefixed with filename
                string strValues = JoinArray(arrVals);
                txtBox.Text = string.Format("From File:{0}\r\n{1}", strFromFile, strValues);
                txtBox.ForeColor = SystemColors.GrayText;
                txtBox.Font = new Font(txtBox.Font, FontStyle.Regular);
            }
            else
            {
                // Display error information in red text
                txtBox.Text = string.Format("From File:{0}\r\n{1}", strFromFile, strErrors);
                txtBox.ForeColor = Color.Red;
                txtBox.Font = new Font(txtBox.Font, FontStyle.Bold);
            }
            // Tag holds filename, used if choice changes once more
            txtBox.Tag = strFromFile;
            // Read-only because in this mode the values come from the file, not from typing.
            txtBox.ReadOnly = true;
            // Set checkbox accordingly, do not change its value as the calling sub shall be a recursive sub
            if (!chkFromFile.Checked)
                chkFromFile.Checked = true;
            // Edit button owns the text box ...
            dragbuttonEdit.Enabled = true;
            // The edit button receives the full path resolved from the stored file name.
            // UpdateRule reads the file name back from the button, not from the text box Tag.
            dragbuttonEdit.PstrPathToFileToEdit = oclRule.CompleteFilenameFromURL(strFromFile, moConfig);
        }



        /// <summary>
        /// Join an array with text elements to the form text1; text2; text3
        /// </summary>
        /// <param name="arrVals"></param>
        /// <returns></returns>
        private string JoinArray(string[] arrVals)
        {
            // Null or empty gives an empty string, and {"a","b","c"} gives "a; b; c". That is the
            // separator GetArrayFromString splits on, so the two round-trip.
            if (arrVals == null || arrVals.Length == 0) return string.Empty;
            return String.Join("; ", arrVals);
        }

        #endregion

        #region Processing tabs

        /// <summary>
        /// Turns the box text into a list. For example, " a; ;b ;" trims to "a; ;b ;", splits on
        /// semicolons into "a", " " and "b ", and trimming each gives "a", "" and "b" before
        /// CleanUpArray. Text that is empty after trimming gives null, which every caller treats as
        /// no criterion.
        /// </summary>
        private string[] GetArrayFromString(string strText)
        {
            // Remove non-printing characters, as control characters would cause the IMSS not to
            // work with this config!
            strText = oclUtilC.ReplaceNonPrinting(strText, string.Empty);

            strText = strText.Trim();
            if (String.IsNullOrEmpty(strText))
                return null;
            // RemoveEmptyEntries drops only zero-length pieces. Whitespace-only pieces survive the
            // split and become empty strings in the trim loop below.
            string[] strrArray = strText.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            if (strrArray != null)
            {
                for (int i = 0; i < strrArray.Length; i++)
                    strrArray[i] = strrArray[i].Trim();
                strrArray = oclUtilC.CleanUpArray(strrArray);
            }
            return strrArray;
        }

        /// <summary>
        /// Adds or removes the "[x] " prefix on a tab caption and does nothing if the caption is
        /// already in the wanted state, so repeated calls never stack prefixes. For example,
        /// "Header" becomes "[x] Header" and back.
        /// </summary>
        private void TabFlag(TabPage tabPage, bool fAdd)
        {
            const string FlagText = "[x] ";

            if (fAdd)
            {
                // Update header link
                if (!tabPage.Text.StartsWith(FlagText))
                    tabPage.Text = FlagText + tabPage.Text;
            }
            else
            {
                // Remove header link
                if (tabPage.Text.StartsWith(FlagText))
                    tabPage.Text = tabPage.Text.Substring(FlagText.Length);
            }
        }

        /// <summary>
        /// Show selected criterions on top level tabs
        /// </summary>
        private void TabShowSelectedCrits(bool fGogoFirst)
        {
            // Remembers the first tab holding a criterion, in the order the tabs are checked
            // below: account, sender, subject, HTML, attachments, header.
            TabPage tabPageGogo = null;

            // Pop3 account tab
            TabFlag(this.tabPagePop3Account, (this.cmbPop3Account.SelectedIndex > 0));
            // Index 0 of the account list counts as no account.
            if (cmbPop3Account.SelectedIndex > 0 && tabPageGogo == null) tabPageGogo = tabPagePop3Account;

            // Senders address tab
            string[] strrArray = GetArrayFromString(this.txtSendersAddr.Text);
            TabFlag(this.tabPageSenderAddr, (strrArray != null));
            if (strrArray != null && tabPageGogo == null) tabPageGogo = tabPageSenderAddr;

            // Keyword in subject tab
            strrArray = GetArrayFromString(this.txtKwSubject.Text);
            TabFlag(this.tabPageKwSubject, (strrArray != null));
            if (strrArray != null && tabPageGogo == null) tabPageGogo = tabPageKwSubject;

            // Keyword in html text tab
            strrArray = GetArrayFromString(this.txtKwHtml.Text);
            TabFlag(this.tabPageKwHtml, (strrArray != null));
            if (strrArray != null && tabPageGogo == null) tabPageGogo = tabPageKwHtml;

            // Attachments tab
            strrArray = GetArrayFromString(this.txtAttachments.Text);
            TabFlag(this.tabPageAttachments, (strrArray != null));
            if (strrArray != null && tabPageGogo == null) tabPageGogo = tabPageAttachments;

            // Header tab
            bool fHeader = (!String.IsNullOrEmpty(this.txtHeaderName.Text));
            // The header tab counts as set by the header name alone; the header value isn't looked
            // at.
            TabFlag(this.tabPageHeader, fHeader);
            if (fHeader && tabPageGogo == null) tabPageGogo = tabPageHeader;

            //
            // Anything should be visible
            //
            if (fGogoFirst)
            {
                // The selection moves only when fGogoFirst is true, as during loading: to the
                // first flagged tab, or to the first tab if none is flagged. Edit handlers pass
                // false, so the tab the user is on stays selected.
                if (tabPageGogo == null)
                    this.tabWhatToCheck.SelectTab(0);
                else
                    this.tabWhatToCheck.SelectTab(tabPageGogo);
            }
        }

        #endregion

        #region Validation & Update

        /// <summary>
        /// Every edit handler ends here: it marks the dialog dirty, enables Save and relabels the
        /// close button Cancel.
        /// </summary>
        private void SetDirtyState()
        {
            mfDirty = true;
            cmdSave.Enabled = true;
            this.cmdCancel.Text = PmgResources.Properties.Resources.GEN_Cancel;
        }

        /// <summary>
        /// Checks each sender entry in three nested stages: splitting it into display and address
        /// parts, testing the address part as a pattern, then testing the display part. It stops at
        /// the first failure with a warning naming the part that failed. Null means no entries and
        /// passes.
        /// </summary>
        private bool CheckFromPatternArray(string[] arrFrom)
        {
            if (arrFrom == null) return true;
            foreach (string strFrom in arrFrom)
            {
                try
                {
                    string strAddrPart, strDisplayPart;
                    oclRule.CheckMailFromSeparate(strFrom, out strDisplayPart, out strAddrPart, true);
                    try
                    {
                        // The match result is ignored. StringLike is called on a fixed test string
                        // only to find out whether the pattern throws.
                        oclUtilC.StringLike("ily.vbs", strAddrPart);
                        try
                        {
                            oclUtilC.StringLike("ily.vbs", strDisplayPart);
                        }
                        catch (Exception)
                        {
                            MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.RULE_ErrPatternFromAddr, strDisplayPart,
                                String.Format(PmgResources.Properties.Resources.RULE_ErrPatternFromAddrPart, PmgResources.Properties.Resources.RULE_ErrPatternFromAddrPartComment)),
                                this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            return false;
                        }
                    }
                    catch (Exception)
                    {
                        MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.RULE_ErrPatternFromAddr, strAddrPart,
                            String.Format(PmgResources.Properties.Resources.RULE_ErrPatternFromAddrPart, PmgResources.Properties.Resources.RULE_ErrPatternFromAddrPartAddress)),
                            this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return false;
                    }
                }
                catch (Exception exc)
                {
                    MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.RULE_ErrPatternFromAddr, strFrom,
                        String.Format(PmgResources.Properties.Resources.RULE_ErrPatternFromAddrInvalid, exc.Message)),
                        this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Applies the same throw test to each pattern. The first failure shows a warning naming
        /// strDisplayName and the pattern, and returns false.
        /// </summary>
        private bool CheckPatternArray(string[] arrPatt, string strDisplayName)
        {
            if (arrPatt == null) return true;
            foreach (string strPatt in arrPatt)
            {
                try
                {
                    oclUtilC.StringLike("ily.vbs", strPatt);
                }
                catch (Exception)
                {
                    MessageBox.Show(this, String.Format(PmgResources.Properties.Resources.RULE_ErrPattern, strDisplayName, strPatt), this.Text,
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Trims both header boxes and writes the result back, which raises TextChanged and so can
        /// mark the dialog dirty. Name and value must be both empty or both filled, and a match
        /// type must be chosen whenever a name is given.
        /// </summary>
        private bool CheckSmtpHeaderOptions()
        {
            // Trim items
            txtHeaderName.Text = txtHeaderName.Text.Trim();
            txtHeaderValue.Text = txtHeaderValue.Text.Trim();
            // Check value and name available
            if ((
                ((txtHeaderValue.Text.Length > 0) && (txtHeaderName.Text.Length == 0))
                ||
                ((txtHeaderValue.Text.Length == 0) && (txtHeaderName.Text.Length > 0))
                ))
            {
                //No
                MessageBox.Show(this, PmgResources.Properties.Resources.RULE_HeaderNameMissing, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }

            // Check matching type selected if header given
            if ((txtHeaderName.Text.Length > 0) && !(radioHeaderMachExact.Checked || radioHeaderMatchWCard.Checked))
            {
                MessageBox.Show(this, PmgResources.Properties.Resources.RULE_HeaderMatchtypeMissing, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }

            // ok
            return true;
        }

        /// <summary>
        /// Runs the checks in form order and stops at the first failure, showing a warning and, for
        /// most checks, focusing the box concerned.
        /// </summary>
        private bool ValidateRuleData()
        {
            if (String.IsNullOrEmpty(this.txtDisplayname.Text))
            {
                MessageBox.Show(PmgResources.Properties.Resources.RULE_NoDisplayName, this.Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                this.txtDisplayname.Focus();
                return false;
            }

            if (!this.radioFuncIntercept.Checked && !this.radioFuncPassThrough.Checked)
            {
                MessageBox.Show(PmgResources.Properties.Resources.RULE_FunctionMissing, this.Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }

            // Check senders address pattern
            if (!this.chkSendersAddrFromFile.Checked)
            {
                // Only typed lists are pattern-checked. In file mode the box holds the "From
                // File:" display text, not patterns.
                string[] strFromArray = GetArrayFromString(this.txtSendersAddr.Text);
                if (!CheckFromPatternArray(strFromArray))
                {
                    this.txtSendersAddr.Focus();
                    return false;
                }
            }

            // Check masks pattern
            if (!this.chkAttMasksFromFile.Checked)
            {
                string[] strAttMasksArray = GetArrayFromString(this.txtAttachments.Text);
                if (!CheckPatternArray(strAttMasksArray, PmgResources.Properties.Resources.RULE_PatternAttachmentFilename))
                {
                    this.txtAttachments.Focus();
                    return false;
                }
            }
            
            // Check for SMTP-header entries
            if (!CheckSmtpHeaderOptions())
            {
                this.txtHeaderName.Focus();
                return false;
            }

            // Check action
            if (this.radioFuncIntercept.Checked &&  // only relevant for intercept, pointless for pass-through
                ((frmProp.CListRecip)cmbRecip1.SelectedItem).PRecipient == null &&
                ((frmProp.CListRecip)cmbRecip2.SelectedItem).PRecipient == null &&
                !this.chkDontDownload.Checked &&
                !this.chkForwardToRecips.Checked)
            {
                // An intercept rule needs at least one action: a first or second recipient, Don't
                // download, or forwarding to the intended recipients. Pass-through rules skip this
                // check.
                MessageBox.Show(this, PmgResources.Properties.Resources.RULE_NoActionGiven, this.Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }

            //Everything is ok
            return true;
        }

        /// <summary>
        /// Validates, then copies every control into moRule, creating the rule first when the
        /// dialog was opened for a new one. If validation fails, it returns false and leaves the
        /// rule untouched. On success it sets mfSaveClicked and DialogResult OK.
        /// </summary>
        private bool UpdateRule()
        {
            //Validate
            if (!ValidateRuleData()) return false;

            //Create new rule if necessary
            if (moRule == null)
            {
                // The function is written only when the rule is created. An existing rule keeps
                // its function, which matches the hidden radio in DisplayProps.
                moRule = new oclRule(moConfig);
                moRule.PFunction = this.radioFuncIntercept.Checked ? 
                    oclRule.RuleFunction.Intercept : 
                    oclRule.RuleFunction.PassThrough;
            }

            //Properties, Condition tab
            moRule.PfEnabled = this.chkEnabled.Checked;
            moRule.PstrDisplayname = this.txtDisplayname.Text;
            // With no selection the account is cleared; otherwise the selected list entry supplies
            // the account object.
            moRule.PThisPop3Account = cmbPop3Account.SelectedItem == null ? null :
                    ((frmProp.CListPop3)cmbPop3Account.SelectedItem).PPop3Account;

            // Senders address
            if (this.chkSendersAddrFromFile.Checked)
            {
                // In file mode only the file name is written, and the rule's stored value array is
                // left as it was.
                moRule.PstrMailFromFromFile = PrepFilenameForProperty(this.dragbuttonSendersAddrEdit.PstrPathToFileToEdit);
            }
            else
            {
                // When typed values are used, the array is written here and the from-file
                // property is cleared.
                moRule.PstrMailFromFromFile = String.Empty;
                moRule.ParrMailFrom = GetArrayFromString(this.txtSendersAddr.Text);
            }

            // For subject
            if (this.chkKwFromFile.Checked)
            {
                moRule.PstrKWforSubjectFromFile = PrepFilenameForProperty(this.dragbuttonKwEdit.PstrPathToFileToEdit);
            }
            else
            {
                moRule.PstrKWforSubjectFromFile = String.Empty;
                moRule.ParrKWforSubject = GetArrayFromString(this.txtKwSubject.Text);
            }

            // For html text
            if (this.chkKwHtmlFromFile.Checked)
            {
                moRule.PstrKWforHtmlFromFile = PrepFilenameForProperty(this.dragbuttonKwHtmlEdit.PstrPathToFileToEdit);
            }
            else
            {
                moRule.PstrKWforHtmlFromFile = String.Empty;
                moRule.ParrKWforHtml = GetArrayFromString(this.txtKwHtml.Text);
            }

            //For masks
            if (this.chkAttMasksFromFile.Checked)
            {
                moRule.PstrMaskAttFromFile = PrepFilenameForProperty(this.dragbuttonAttMasksEdit.PstrPathToFileToEdit);
            }
            else
            {
                moRule.PstrMaskAttFromFile = String.Empty;
                moRule.ParrMaskAttach = GetArrayFromString(this.txtAttachments.Text);
            }


            //header
            moRule.PstrHeaderName = this.txtHeaderName.Text;
            moRule.PstrHeaderValue1 = this.txtHeaderValue.Text;
            moRule.PHeaderType = oclRule.HeaderType.vbstring; //imss provides fixed setting
            // Anything other than an exact match is stored as Wildcard. That includes the
            // no-header case, where neither radio is checked.
            moRule.PHeaderSearch = this.radioHeaderMachExact.Checked ? oclRule.HeaderSearch.Exact : oclRule.HeaderSearch.Wildcard;

            //Properties, What to do
            moRule.PfSendBounceMsg = this.chkNotifySender.Checked;
            // Taken from the fields, so template edits become part of the rule only through this
            // save.
            moRule.PstrBounceMsgSubjectPrefix = mstrBounceMsgSubjectPrefix;
            moRule.PstrBounceMsg = mstrBounceMsgText;
            // Each combo's selected entry carries the object to store. A null PRecipient means no
            // recipient, as ValidateRuleData also assumes.
            moRule.PDest1 = ((frmProp.CListRecip)cmbRecip1.SelectedItem).PRecipient;
            moRule.PWhatToSendDest1 = ((frmProp.CListWhatToSend)cmbSendWhat1.SelectedItem).PWhatToSend;
            moRule.PDest2 = ((frmProp.CListRecip)cmbRecip2.SelectedItem).PRecipient;
            moRule.PWhatToSendDest2 = ((frmProp.CListWhatToSend)cmbSendWhat2.SelectedItem).PWhatToSend;
            moRule.PfForwardToRecips = this.chkForwardToRecips.Checked;
            moRule.PWhatToSendRecips = ((frmProp.CListWhatToSend)cmbSendWhatIntended.SelectedItem).PWhatToSend;
            moRule.PfDontDownload = this.chkDontDownload.Checked;

            // For passed rules
            moRule.PfSetErrorFlag = this.chkSetSessionLogErrFlag.Checked;

            // Success
            mfSaveClicked = true; this.DialogResult = DialogResult.OK;     // under Mono this closes the modal form at once, so FormClosing must see the save
            return true;
        }
        #endregion

        #region Form event handlers

        /// <summary>
        /// Closes only when UpdateRule succeeds. Otherwise the dialog stays open, and the
        /// validation warning has already been shown.
        /// </summary>
        private void cmdSave_Click(object sender, EventArgs e)
        {
            if (UpdateRule()) // validates, too
            {
                mfSaveClicked = true; //So form_closing event doesn't ask if changes should be saved.
                Close();
            }
        }

        /// <summary>
        /// The send option for a recipient is usable only while the recipient combo is enabled and
        /// an entry past index 0 is selected. SetWhatToDoEnabledStatus calls this with null
        /// arguments to refresh that state.
        /// </summary>
        private void cmbRecip1_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Enable cmbActions for first recipient only if 'recipient' selected
            cmbSendWhat1.Enabled = cmbRecip1.Enabled && cmbRecip1.SelectedIndex > 0;
            this.SetDirtyState();
        }

        private void cmbRecip2_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Enable cmbActions for second recipient only if 'recipient' selected
            cmbSendWhat2.Enabled = cmbRecip2.Enabled && cmbRecip2.SelectedIndex > 0;
            this.SetDirtyState();
        }

        /// <summary>
        /// Also called directly by SetWhatToDoEnabledStatus, so Don't download can disable the send
        /// option for intended recipients too.
        /// </summary>
        private void chkForwardToRecips_CheckedChanged(object sender, EventArgs e)
        {
            // Enable cmbActionsIntended only if 'ForwardToRecipients' checked
            this.cmbSendWhatIntended.Enabled = chkForwardToRecips.Enabled && chkForwardToRecips.Checked;
            this.SetDirtyState();
        }

        /// <summary>
        /// Each criteria edit re-evaluates all the tab flags without moving the selected tab.
        /// </summary>
        private void cmbPop3Account_SelectedIndexChanged(object sender, EventArgs e)
        {
            TabShowSelectedCrits(false);
            this.SetDirtyState();
        }

        private void txtSendersAddr_TextChanged(object sender, EventArgs e)
        {
            TabShowSelectedCrits(false);
            this.SetDirtyState();
        }
        
        private void txtKwSubject_TextChanged(object sender, EventArgs e)
        {
            TabShowSelectedCrits(false);
            this.SetDirtyState();
        }

        private void txtKwHtml_TextChanged(object sender, EventArgs e)
        {
            TabShowSelectedCrits(false);
            this.SetDirtyState();
        }

        private void txtAttachments_TextChanged(object sender, EventArgs e)
        {
            TabShowSelectedCrits(false);
            this.SetDirtyState();
        }

        private void txtHeaderName_TextChanged(object sender, EventArgs e)
        {
            TabShowSelectedCrits(false);
            this.SetDirtyState();
        }

        private void frmPropsRule_Shown(object sender, EventArgs e)
        {
            //Use same icon as owner form uses
            this.Icon = this.Owner.Icon;
            // Remove default selection
            this.txtDisplayname.SelectionLength = 0;
        }



        /// <summary>
        /// Handles a change to a from-file checkbox. Checking it first asks whether the current
        /// text may be discarded (unless the box is empty), then asks for a file; DataFromFile
        /// loads the values, and ValuesOrFile shows them together with any errors from
        /// DataFromFileErrs. Unchecking returns the box to an empty typed list. If either prompt is
        /// cancelled, the checkbox is unchecked again and the text is kept.
        /// </summary>
        private void SwitchSourceForValues(CheckBox chkBox, TextBox txtBox, string strDialogTitle, Lannetra.Config.Controls.uctlDragButton dragbuttonEdit)
        {
            // Do nothing if being called recursively
            if (mfNoSwitchValuesRecursion) return;
            bool fCancelReached = false;

            if (chkBox.Checked)
            {
                fCancelReached = false;
                // all values are from file
                //
                // Show dialog associed with text box asking if existing content may be lost if from-file is checked
                if (string.IsNullOrEmpty(txtBox.Text) ||
                    DialogResult.OK == MessageBox.Show(PmgResources.Properties.Resources.SelectFile_LoseCurrentValues,
                        strDialogTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2))
                {
                    string strFilename;
                    // Get filename and store in text box's tag
                    if (frmProp.SelectFile(moConfig, strDialogTitle, out strFilename))
                    {
                        // Save button array in crit array and display values from file as read from file
                        bool fInUse;
                        string[] strValsFromFile;
                        DateTime dtLoad = DateTime.MinValue;
                        oclRule.DataFromFile(moConfig, strFilename, ref dtLoad, out fInUse, out strValsFromFile);
                        // PrepFilenameForProperty gives the name form that is stored on the rule.
                        // ValuesOrFile resolves it back to a full path for the edit button.
                        ValuesOrFile(txtBox, PrepFilenameForProperty(strFilename), strValsFromFile,
                            oclRule.DataFromFileErrs(strFilename, strValsFromFile), chkBox, dragbuttonEdit);
                    }
                    else
                        fCancelReached = true;
                }
                else
                    fCancelReached = true;
            }
            else
                ValuesOrFile(txtBox, string.Empty, null, string.Empty, chkBox, dragbuttonEdit);

            // Uncheck backside checkbox if cancel has been reached
            if (fCancelReached)
            {
                // Unchecking here raises CheckedChanged again. The guard makes that nested call
                // return without any dialog, and the outer handler still marks the dialog dirty
                // afterwards.
                this.mfNoSwitchValuesRecursion = true;
                chkBox.Checked = false;
                this.mfNoSwitchValuesRecursion = false;
            }
        }

        /// <summary>
        /// The four from-file handlers differ only in the checkbox, text box, dialog title and edit
        /// button they pass on.
        /// </summary>
        private void chkSendersAddrFromFile_CheckedChanged(object sender, EventArgs e)
        {
            SwitchSourceForValues(this.chkSendersAddrFromFile, this.txtSendersAddr, 
                PmgResources.Properties.Resources.RULE_SendersAddressMatches, this.dragbuttonSendersAddrEdit);
            this.SetDirtyState();
        }

        private void chkKwFromFile_CheckedChanged(object sender, EventArgs e)
        {
            SwitchSourceForValues(this.chkKwFromFile, this.txtKwSubject, 
                PmgResources.Properties.Resources.RULE_KwSubjectMatches, this.dragbuttonKwEdit);
            this.SetDirtyState();
        }

        private void chkKwHtmlFromFile_CheckedChanged(object sender, EventArgs e)
        {
            SwitchSourceForValues(this.chkKwHtmlFromFile, this.txtKwHtml, 
                PmgResources.Properties.Resources.RULE_KwHtmlMatches, this.dragbuttonKwHtmlEdit);
            this.SetDirtyState();
        }

        private void chkAttMasksFromFile_CheckedChanged(object sender, EventArgs e)
        {
            SwitchSourceForValues(this.chkAttMasksFromFile, this.txtAttachments, 
                PmgResources.Properties.Resources.RULE_AttNameMatches, this.dragbuttonAttMasksEdit);
            this.SetDirtyState();
        }

        /// <summary>
        /// The edit button follows the checkbox. Checking the box by hand opens the editor at once,
        /// while during loading mfInitializing keeps it closed.
        /// </summary>
        private void chkNotifySender_CheckedChanged(object sender, EventArgs e)
        {
            // Bounce message editing stuff
            this.cmdNotifySenderEditTemplate.Enabled = this.chkNotifySender.Checked;
            this.SetDirtyState();

            // Edit bounce message when user checks 'Notify Sender'
            if (!mfInitializing && this.chkNotifySender.Checked)
                cmdNotifySenderEditTemplate_Click(null, null);
        }

        /// <summary>
        /// When both parts are empty, they are seeded from the InterceptedBounce template before
        /// the editor opens. Edits are taken over only when the editor returns DialogResult.Yes,
        /// and they then mark the dialog dirty.
        /// </summary>
        private void cmdNotifySenderEditTemplate_Click(object sender, EventArgs e)
        {
            // Open text body interface
            if (String.IsNullOrEmpty(mstrBounceMsgSubjectPrefix) && String.IsNullOrEmpty(mstrBounceMsgText))
            {
                oclTemplate tpl = new oclTemplate(moConfig, oclTemplate.TemplateType.InterceptedBounce);
                mstrBounceMsgSubjectPrefix = tpl.PSubjectPrefix;
                mstrBounceMsgText = tpl.PText;
            }

            frmTextEdit tf = new frmTextEdit(moConfig, String.Format("{0} - Notification template", this.Text), mstrBounceMsgSubjectPrefix, mstrBounceMsgText, 731);
            if (tf.ShowDialog(this) == DialogResult.Yes)
            {
                mstrBounceMsgSubjectPrefix = tf.PSubjectPrefix;
                mstrBounceMsgText = tf.PText;
                SetDirtyState();
            }
        }

        /// <summary>
        /// Both function radios share this handler, so one switch runs it twice, and each run reads
        /// the radios' current state. Each explanation label is rebuilt from the format string in
        /// its Tag, using the phrase for the chosen function.
        /// </summary>
        private void radioFunc_CheckedChanged(object sender, EventArgs e)
        {
            // Dependent on the rule's function what to do forms different output
            WhatToDoFrame(false);

            if (this.radioFuncIntercept.Checked)
            {// Rule type is intercept
                foreach (Label lb in marrLbWhatToCheck)
                    lb.Text = String.Format((string)lb.Tag,
                        PmgResources.Properties.Resources.RULE_AttachmentHitAtLeastOne);
            }
            if (this.radioFuncPassThrough.Checked)
            {// Rule type is passthrough
                foreach (Label lb in marrLbWhatToCheck)
                    lb.Text = String.Format((string)lb.Tag, 
                        PmgResources.Properties.Resources.RULE_AttachmentHitEach);
            }

            // Show the explanation labels
            foreach (Label lb in marrLbWhatToCheck)
                lb.Visible = true;

            this.SetDirtyState();
        }

        /// <summary>
        /// Shared handler for controls whose edits only need to mark the dialog dirty.
        /// </summary>
        private void SetDirtySate_call(object sender, EventArgs e)
        {
            SetDirtyState();
        }

        /// <summary>
        /// MCancelCloseAnyway is asked first, and the handler ends when it returns true. Otherwise
        /// a dirty, unsaved dialog closed by the user is offered a save. If MTrySaveBeforeClose
        /// returns true and UpdateRule then fails validation, the close is cancelled so the warning
        /// can be acted on.
        /// </summary>
        private void frmPropsRule_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (MCancelCloseAnyway(mfDirty, this.Text, e))
                return;

            //Dirty check
            if (mfDirty && !mfSaveClicked && e.CloseReason == CloseReason.UserClosing)
            {
                if (MTrySaveBeforeClose(this.Text, PmgResources.Properties.Resources.RULE_Update, e))
                {
                    if (!UpdateRule())
                        e.Cancel = true;
                }
            }
        }

        /// <summary>
        /// Set whatToDo frame's content's enabled status dependent on 'Don't download' flag
        /// </summary>
        /// <param name="fDontDownload"></param>
        private void SetWhatToDoEnabledStatus(bool fDontDownload)
        {
            // Don't download disables the recipient and forwarding controls. The dependent
            // handlers are called directly so their send-option combos follow the new enabled
            // state; this also marks the dialog dirty.
            cmbRecip1.Enabled = !fDontDownload;
            cmbRecip1_SelectedIndexChanged(null, null);
            cmbRecip2.Enabled = !fDontDownload;
            cmbRecip2_SelectedIndexChanged(null, null);
            chkForwardToRecips.Enabled = !fDontDownload;
            chkForwardToRecips_CheckedChanged(null, null);
            lbSendTo.Enabled = !fDontDownload;
            lbWhatToSend.Enabled = !fDontDownload;
        }

        private void chkDontDownload_CheckedChanged(object sender, EventArgs e)
        {
            // Enable/disable recipients stuff
            SetWhatToDoEnabledStatus(chkDontDownload.Checked);

            this.SetDirtyState();
        }

        #endregion

        /// <summary>
        /// Shared Paint handler of the four group boxes. It draws each one through DrawGroupBox
        /// with the form's back colour and black for both colour arguments.
        /// </summary>
        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            GroupBox gb = (GroupBox)sender;
            oclUtilC.DrawGroupBox(this.BackColor, gb, e.Graphics, Color.Black, Color.Black);
        }

        private void cmdCancel_Click_1(object sender, EventArgs e)
        {

            // Forwards to the base form's cmdCancel_Click. The button also carries
            // DialogResult.Cancel from the designer.
            cmdCancel_Click(sender, e);
        }

        private void frmPropsRule_KeyDown(object sender, KeyEventArgs e)
        {
            // KeyPreview lets the form see keys before the focused control does. The tab control's
            // Tag is read as a Keys value, and Alt plus that key moves focus to the tab control.
            if (e.Alt && (e.KeyCode == (Keys)this.tabWhatToCheck.Tag))
            {
                this.tabWhatToCheck.Focus();
                e.Handled = true;
            }
        }
    }
}
