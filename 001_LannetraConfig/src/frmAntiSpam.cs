/*
 * Edits anti-spam settings held in the rules object of an oclPmgConfig. One tab detects SMTP
 * rejections from the mail server's content filter, and the other controls SpamAssassin checking
 * and forwarding. The constructor maps radio buttons to enum values, fills the recipient combos
 * and applies the licence restriction, then calls M_DisplayConfig, which copies the stored values
 * into the controls and clears the dirty flag. Change handlers cascade enable states and mark the
 * form dirty through SetDirtyState. Saving goes through UpdateProps, which runs ValidateData first
 * and writes to moRules only when all checks pass; FormClosing can run the same path for unsaved
 * edits.
 */
namespace Lannetra.Config
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Form for Anti-Spam Configuration.
    /// </summary>
    public class frmAntiSpam : frmProp
    {
        /// <summary>
        /// Array to identify which radiobutton represents what VALUE
        /// </summary>
        private RadioButton[] marrUseSpamA = new RadioButton[3];

        /// <summary>
        /// Array to identify which radiobutton represents what VALUE
        /// </summary>
        private RadioButton[] marrFwd = new RadioButton[3];

        /// <summary>
        /// Array to identify which radiobutton represents what VALUE
        /// </summary>
        private RadioButton[] marrFwdHiLevel = new RadioButton[3];

        /// <summary>
        /// Max. value for the High Spam Level, also used when no level is set
        /// </summary>
        private int DEFAULT_HispamLimit = 15;

        /// <summary>
        /// Property moRules member
        /// </summary>
        private TalneFen.oclRules moRules;

        /// <summary>
        /// Property moPop3Accounts member
        /// </summary>
        private TalneFen.oclPop3Accounts moPop3Accounts;

        /// <summary>
        /// Property moConfig member
        /// </summary>
        private TalneFen.oclConfig moConfig;

        /// <summary>
        /// Is it asked to save the props, or do we show Close ?
        /// </summary>
        private bool mfDirty = false;

        /// <summary>
        /// Flag is the user clicked SAVE, in which case, close WITHOUT CONFIRMING
        /// </summary>
        private bool mfSaveClicked;

        private System.ComponentModel.IContainer components = null;
        private Button cmdSave;
        private Button cmdCancel;
        private GroupBox groupboxSpamACheck;
        private uctlSizelimit uctlSizelimitUpper;
        private CheckBox chkSizeLimit;
        private RadioButton radioCheckSome;
        private RadioButton radioCheckAlways;
        private RadioButton radioCheckNever;
        private TabControl tabAntiSpam;
        private TabPage tabPageExchAntispam;
        private Label lbSmtpErrorCodeTypical;
        private Label lbSmtpErrorCode;
        private TextBox txtRejectedAsspamSmtpErr;
        private Label lbSmtpErrorText;
        private TextBox txtRjectedAsSpamSmtpResponse;
        private Label lbMailSrvSpamFilterExplic;
        private TabPage tabPageSpamAssassin;
        private GroupBox groupboxSpamAForward;
        private Panel panelForwareHiLevel;
        private CheckBox chkForwardHiLevel;
        private NumericUpDown numericHighSpamLevel;
        private Label lbHiLevelSpamTo;
        private RadioButton radioFwdTo;
        private RadioButton radioFwdNever;
        private RadioButton radioFwdNormal;
        private GroupBox groupboxSpamAForwardHiLevel;
        private RadioButton radioFwdHiLevelTo;
        private RadioButton radioFwdHiLevelNone;
        private ComboBox cmbForwardSpamTo;
        private ComboBox cmbForwardHilevelTo;
        private GroupBox groupboxSpamADebugOutput;
        private Label lbSpamAssassinDebugOutput;
        private CheckBox chkDetectExchangeContentFilterRejection;
        private Label lbConfigProblem;
        private Panel panelExchangeAntispam;
        private TextBox txtSmtpErrorTextTypical;
        private HelpProvider helpProvider;
        private LinkLabel linkSeeAlso;
        private Label lbNotAllowed;
        private Panel panelGroupSpamAssassin;
        private Label lbSwitchTab;
        private TextBox txtSmtpErrorTextTypical2;
        private Label lbSmtpErrorText2;
        private TextBox txtRjectedAsSpamSmtpResponse2;
        private Label lbSmtpErrorCodeTypical2;
        private TextBox txtRejectedAsspamSmtpErr2;
        private Label lbSmtpErrorCode2;

        /// <summary>
        /// Form construct.
        /// </summary>
        /// <param name="oPmgConfig">To get props</param>
        public frmAntiSpam(oclPmgConfig oPmgConfig)
            : base()
        {
            //
            // Edit the properties
            //
            
            InitializeComponent();

            // The three objects are kept as references and written to directly by UpdateProps, so
            // a successful save changes the caller's oclPmgConfig in place rather than a copy held
            // by this form.
            this.moConfig = oPmgConfig.PConfig;
            this.moRules = oPmgConfig.PRules;
            this.moPop3Accounts = oPmgConfig.PPop3Accounts;

            // Both SMTP code boxes are passed by native handle to TextboxRestrictToNumbers;
            // ValidateData still parses and range-checks their text, so a save does not depend on
            // this restriction alone.
            GenUtilC.oclUtilC.TextboxRestrictToNumbers(this.txtRejectedAsspamSmtpErr.Handle);
            GenUtilC.oclUtilC.TextboxRestrictToNumbers(this.txtRejectedAsspamSmtpErr2.Handle);

            // The label's format placeholder is filled with 4, the same minimum that ValidateData
            // enforces on the response text (it must be longer than 4 characters).
            lbMailSrvSpamFilterExplic.Text = string.Format(this.lbMailSrvSpamFilterExplic.Text, 4);
            // Each array index equals the integer value of its enum member, so M_DisplayConfig can
            // check a button by casting the stored enum to int, and UpdateProps can cast the loop
            // index of the checked button back to the enum.
            this.marrUseSpamA[(int)TalneFen.oclRules.CSpamAssassin.SPAMASS_Use.Never] = this.radioCheckNever;
            this.marrUseSpamA[(int)TalneFen.oclRules.CSpamAssassin.SPAMASS_Use.WhenTagged] = this.radioCheckSome;
            this.marrUseSpamA[(int)TalneFen.oclRules.CSpamAssassin.SPAMASS_Use.Always] = this.radioCheckAlways;
            
            this.marrFwd[(int)TalneFen.oclRules.CSpamAssassin.SPAMASS_Fwd.Never] = this.radioFwdNever;
            this.marrFwd[(int)TalneFen.oclRules.CSpamAssassin.SPAMASS_Fwd.Normal] = this.radioFwdNormal;
            this.marrFwd[(int)TalneFen.oclRules.CSpamAssassin.SPAMASS_Fwd.To] = this.radioFwdTo;

            // The Normal slot of marrFwdHiLevel is left null; the loops in UpdateProps skip null
            // entries, so only Never and To can be saved for high-level spam.
            this.marrFwdHiLevel[(int)TalneFen.oclRules.CSpamAssassin.SPAMASS_Fwd.Never] = this.radioFwdHiLevelNone;
            this.marrFwdHiLevel[(int)TalneFen.oclRules.CSpamAssassin.SPAMASS_Fwd.To] = this.radioFwdHiLevelTo;

            // Set before M_DisplayConfig assigns Value, because NumericUpDown refuses a value
            // above its Maximum and the default of 15 has to fit.
            this.numericHighSpamLevel.Maximum = this.DEFAULT_HispamLimit;

            // The combos are filled before M_DisplayConfig runs, so assigning a stored SMTP
            // address to their Text can find a matching item in the list.
            frmProp.FillRecipientCombo(this.cmbForwardSpamTo, oPmgConfig.PRecipients, false);
            frmProp.FillRecipientCombo(this.cmbForwardHilevelTo, oPmgConfig.PRecipients, false);

			GenUtilC.oclUtilC.LinkLabelAddLink(this.linkSeeAlso, TalneFen.oclConfig.URL_Pmg + PmgResources.Properties.Resources.GEN_LangFolderURL + "/" + PmgResources.Properties.Resources.GEN_UrlSpamAssPage);

			// Without the rules licence, every direct child of the SpamAssassin tab is disabled;
			// that tab holds panelGroupSpamAssassin and lbConfigProblem, so all nested inputs
			// become inert.
			if (!oPmgConfig.PLicensePmg.P_AllowRules)
			{
				foreach (Control control in this.tabPageSpamAssassin.Controls)
				{
					control.Enabled = false;
				}
				// lbNotAllowed is designed inside groupboxSpamACheck, which sits in the panel just
				// disabled; a child reports Enabled false while its parent is disabled, so the
				// label is moved onto the tab page itself before it is shown and enabled.
				this.lbNotAllowed.Parent = this.tabPageSpamAssassin;
				this.lbNotAllowed.BringToFront();
				this.lbNotAllowed.Visible = true;
				this.lbNotAllowed.Enabled = true;
				this.lbNotAllowed.BackColor = frmConfigMain.COLOR_Alert;
			}
            
            //
            // Show "Alt+ accelerator"
            //
            frmProp.GetAltAcceleratorKey(this.tabAntiSpam);

            this.cmdCancel.Text = PmgResources.Properties.Resources.GEN_Cancel;
            this.cmdSave.Text = PmgResources.Properties.Resources.GEN_Save;
            this.lbSwitchTab.Text = PmgResources.Properties.Resources.GEN_SwitchTab;
            oPmgConfig.PConfig.SetHelpProvider(this.helpProvider, this, 746);

            // Runs last, after every control, array and combo has been set up, because loading
            // values fires the change handlers, which read all of them.
            this.M_DisplayConfig();
        }

        /// <summary>
        /// Load the existing params and populate GUI
        /// </summary>
        private void M_DisplayConfig()
        {
            // Cancel is the default result; only a successful UpdateProps switches it to OK.
            this.DialogResult = DialogResult.Cancel;

            // The detection box counts as on when either stored code is positive; a stored 0 is
            // shown as an empty box rather than "0".
            this.chkDetectExchangeContentFilterRejection.Checked = moRules.P_RejectedAsSpamSmtpErr > 0 || moRules.P_RejectedAsSpamSmtpErr2 > 0;
            this.txtRejectedAsspamSmtpErr.Text = moRules.P_RejectedAsSpamSmtpErr > 0 ? this.moRules.P_RejectedAsSpamSmtpErr.ToString() : string.Empty;

            this.txtRjectedAsSpamSmtpResponse.Text = moRules.P_RejectedAsSpamSmtpResponse;

            this.txtRejectedAsspamSmtpErr2.Text = this.moRules.P_RejectedAsSpamSmtpErr2 > 0 ? this.moRules.P_RejectedAsSpamSmtpErr2.ToString() : string.Empty;

            this.txtRjectedAsSpamSmtpResponse2.Text = this.moRules.P_RejectedAsSpamSmtpResponse2;

            // Placed before the SpamAssassin fields are loaded so that the panel is positioned by
            // the time it is filled.
            this.ShowConfigProblem();

            // Checking one radio button unchecks the others in its group and fires their
            // CheckedChanged handlers, which set the dependent enable states.
            this.marrUseSpamA[(int)moRules.PSpamAssassin.PUseSpamAssassin].Checked = true;

            // A stored limit of 0 means no size limit; the box then keeps its designer state and
            // the size control is seeded with 100 kB, so ticking the box starts from a usable
            // value instead of 0.
            if (moRules.PSpamAssassin.PSizeLimit_kB > 0)
            {
                this.chkSizeLimit.Checked = true;
                this.uctlSizelimitUpper.PValue = moRules.PSpamAssassin.PSizeLimit_kB;
            }
            else
            {
                this.uctlSizelimitUpper.PValue = 100;
            }

            this.marrFwd[(int)moRules.PSpamAssassin.PSpamFwd].Checked = true;
            // A missing recipient sets Text to null, which leaves the drop-down list without a
            // selection; ValidateData then rejects a "forward to" choice until one is picked.
            this.cmbForwardSpamTo.Text = moRules.PSpamAssassin.PSpamFwdToRecip == null ? null : moRules.PSpamAssassin.PSpamFwdToRecip.PSmtpAddress;

            this.chkForwardHiLevel.Checked = moRules.PSpamAssassin.PHiSpamFwdSpecial;
            // A stored level of 9999 is treated as "no level set" and shown as
            // DEFAULT_HispamLimit; for example, a stored 9999 displays as 15, and a later save
            // writes 15, because UpdateProps stores whatever the control shows.
            this.numericHighSpamLevel.Value = moRules.PSpamAssassin.PHiSpamLevel == 9999 ? this.DEFAULT_HispamLimit : moRules.PSpamAssassin.PHiSpamLevel;

            this.marrFwdHiLevel[(int)moRules.PSpamAssassin.PHiSpamFwd].Checked = true;
            this.cmbForwardHilevelTo.Text = moRules.PSpamAssassin.PHiSpamFwdToRecip == null ? null : moRules.PSpamAssassin.PHiSpamFwdToRecip.PSmtpAddress;

            string strDebugDir = moPop3Accounts.PstrTempFolderToBeUsed;

            bool isDebugFileAvail = false;

            // Looks for one log per POP3 task in the temp folder: with 3 tasks it checks
            // PmgSpamA0.log, PmgSpamA1.log and PmgSpamA2.log, and it stops at the first that
            // exists. With 0 tasks nothing is checked and the output is reported as unavailable.
            for (int i = 0; i < moPop3Accounts.PintNbPop3Tasks; i++)
            {
                isDebugFileAvail = System.IO.File.Exists(System.IO.Path.Combine(strDebugDir, string.Format("PmgSpamA{0}.log", i)));

                if (isDebugFileAvail)
                {
                    break;
                }
            }

            this.lbSpamAssassinDebugOutput.Text = isDebugFileAvail ? string.Format(PmgResources.Properties.Resources.SPAM_DebugOutputAvail, strDebugDir) : PmgResources.Properties.Resources.SPAM_DebugOutpugNotAvail;

            // Loading values above fired change handlers that marked the form dirty; this resets
            // it, so Save starts disabled and the cancel button reads Close.
            this.SetDirtyState(false);
        }

        /// <summary>
        /// If the SET-RULES returned an error, SHOW it
        /// </summary>
        private void ShowConfigProblem()
        {
            // With no problem text, the hidden label's position is handed to the panel so no empty
            // gap is left. Otherwise the panel is moved 20 pixels below the label: a label at Y 10
            // with height 40 puts the panel at Y 70. Both branches use only the label's own
            // position, so repeated calls give the same layout.
            if (string.IsNullOrEmpty(this.moRules.PSpamAssassin.PConfigProblem))
            {
                this.lbConfigProblem.Visible = false;
                this.panelGroupSpamAssassin.Location = this.lbConfigProblem.Location;
            }
            else
            {
                this.lbConfigProblem.Visible = true;
                this.lbConfigProblem.Text = this.moRules.PSpamAssassin.PConfigProblem;
                this.panelGroupSpamAssassin.Location = new Point(this.panelGroupSpamAssassin.Location.X, this.lbConfigProblem.Location.Y + this.lbConfigProblem.Height + 20);
            }
        }

        /// <summary>
        /// Validate the GUI data and update properties
        /// </summary>
        /// <returns>Returns true if Validation OK and properties updated</returns>
        private bool UpdateProps()
        {
            // Validation runs before any property is touched, so a rejected save leaves moRules
            // unchanged.
            if (!this.ValidateData())
            {
                return false;
            }

            // With detection off, both codes are stored as 0, the value M_DisplayConfig reads as
            // "off"; the response texts are saved either way.
            this.moRules.P_RejectedAsSpamSmtpErr = this.chkDetectExchangeContentFilterRejection.Checked ? GenUtilC.oclUtilC.ZeroForInvalid(this.txtRejectedAsspamSmtpErr.Text) : 0;
            this.moRules.P_RejectedAsSpamSmtpResponse = this.txtRjectedAsSpamSmtpResponse.Text;
            this.moRules.P_RejectedAsSpamSmtpErr2 = this.chkDetectExchangeContentFilterRejection.Checked ? GenUtilC.oclUtilC.ZeroForInvalid(this.txtRejectedAsspamSmtpErr2.Text) : 0;
            this.moRules.P_RejectedAsSpamSmtpResponse2 = this.txtRjectedAsSpamSmtpResponse2.Text;

            // The first checked, non-null button wins and its index is cast back to the enum,
            // which relies on the index mapping made in the constructor.
            for (int i = 0; i < this.marrUseSpamA.Length; i++)
            {
                if (this.marrUseSpamA[i] != null && this.marrUseSpamA[i].Checked)
                {
                    this.moRules.PSpamAssassin.PUseSpamAssassin = (TalneFen.oclRules.CSpamAssassin.SPAMASS_Use)i;
                    break;
                }
            }

            // 0 stands for "no limit", matching the test in M_DisplayConfig.
            moRules.PSpamAssassin.PSizeLimit_kB = this.chkSizeLimit.Checked ? this.uctlSizelimitUpper.PValue : 0;

            for (int i = 0; i < this.marrFwd.Length; i++)
            {
                if (this.marrFwd[i] != null && this.marrFwd[i].Checked)
                {
                    this.moRules.PSpamAssassin.PSpamFwd = (TalneFen.oclRules.CSpamAssassin.SPAMASS_Fwd)i;
                    break;
                }
            }

            // SelectedItem is cast to frmProp.CListRecip, the item type FillRecipientCombo is
            // expected to add; with nothing selected the recipient is cleared to null.
            this.moRules.PSpamAssassin.PSpamFwdToRecip = cmbForwardSpamTo.SelectedItem == null ? null : ((frmProp.CListRecip)this.cmbForwardSpamTo.SelectedItem).PRecipient;

            this.moRules.PSpamAssassin.PHiSpamFwdSpecial = this.chkForwardHiLevel.Checked;
            this.moRules.PSpamAssassin.PHiSpamLevel = decimal.ToInt32(this.numericHighSpamLevel.Value);

            for (int i = 0; i < this.marrFwdHiLevel.Length; i++)
            {
                if (this.marrFwdHiLevel[i] != null && this.marrFwdHiLevel[i].Checked)
                {
                    this.moRules.PSpamAssassin.PHiSpamFwd = (TalneFen.oclRules.CSpamAssassin.SPAMASS_Fwd)i;
                    break;
                }
            }

            this.moRules.PSpamAssassin.PHiSpamFwdToRecip = cmbForwardHilevelTo.SelectedItem == null ? null : ((frmProp.CListRecip)this.cmbForwardHilevelTo.SelectedItem).PRecipient;

            // Set here as well as in cmdSave_Click, because this method is also reached from
            // frmAntiSpam_FormClosing, where the flag must already be true.
            this.mfSaveClicked = true; this.DialogResult = DialogResult.OK;     // under Mono this closes the modal form at once, so FormClosing must see the save

            // We did a change, no error occured so far, wait for next config-check 
            // or error...
            this.moRules.PSpamAssassin.PConfigProblem = string.Empty;

            // Reaching this point means every field was written and the dialog result is OK.
            return true;
        }

        /// <summary>
        /// Validate user input.
        /// </summary>
        /// <returns>True only if User input OK.</returns>
        private bool ValidateData()
        {
            // The rejection fields are checked only when detection is on; an empty code box is
            // allowed and is saved as 0.
            if (this.chkDetectExchangeContentFilterRejection.Checked)
            {
                int errNb;

                if (!string.IsNullOrEmpty(this.txtRejectedAsspamSmtpErr.Text))
                {
                    // A code must parse and lie between 500 and 599 inclusive; for example 550
                    // passes, while 450 and "55x" are rejected.
                    if (!int.TryParse(this.txtRejectedAsspamSmtpErr.Text, out errNb) || errNb < 500 || errNb > 599)
                    {
                        MessageBox.Show(this, string.Format(PmgResources.Properties.Resources.SPAM_ExchangeSmtpErrNOK, string.Empty), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return false;
                    }

                    // The response text must be at least 5 characters long: "Spam" (4 characters)
                    // fails and "Spam!" passes.
                    if (this.txtRjectedAsSpamSmtpResponse.Text.Length <= 4)
                    {
                        MessageBox.Show(this, string.Format(PmgResources.Properties.Resources.SPAM_ExchangeSmtpErrTooShort, string.Empty, 4), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return false;
                    }
                }

                if (!string.IsNullOrEmpty(this.txtRejectedAsspamSmtpErr2.Text))
                {
                    if (!int.TryParse(this.txtRejectedAsspamSmtpErr2.Text, out errNb) || errNb < 500 || errNb > 599)
                    {
                        // The second pair uses the same rules; "#2 " is passed into the message
                        // format to name which pair failed.
                        MessageBox.Show(this, string.Format(PmgResources.Properties.Resources.SPAM_ExchangeSmtpErrNOK, "#2 "), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return false;
                    }

                    if (this.txtRjectedAsSpamSmtpResponse2.Text.Length <= 4)
                    {
                        MessageBox.Show(this, string.Format(PmgResources.Properties.Resources.SPAM_ExchangeSmtpErrTooShort, "#2 ", 4), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return false;
                    }
                }
            }

            // The SpamAssassin checks apply only when checking is Always or WhenTagged.
            if (!this.radioCheckNever.Checked)
            {
                if (this.radioFwdTo.Checked)
                {
                    if (this.cmbForwardSpamTo.SelectedItem == null)
                    {
                        MessageBox.Show(this, PmgResources.Properties.Resources.SPAM_NeedRecipForSpam, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return false;
                    }
                }

                // The high-level recipient is required only when both the special-handling box and
                // its "to" option are ticked, whatever their enabled state.
                if (this.chkForwardHiLevel.Checked && this.radioFwdHiLevelTo.Checked)
                {
                    if (this.cmbForwardHilevelTo.SelectedItem == null)
                    {
                        MessageBox.Show(this, PmgResources.Properties.Resources.SPAM_NeedRecipForHiLevelSpam, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return false;
                    }
                }

                // sa.cmd has to exist in the application folder before SpamAssassin use can be
                // saved.
                if (!System.IO.File.Exists(System.IO.Path.Combine(this.moConfig.AppPath(), "sa.cmd")))
                {
                    MessageBox.Show(this, string.Format(PmgResources.Properties.Resources.SPAM_NeedCmdFile, "sa.cmd"), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Set dirty state.
        /// </summary>
        /// <param name="pfDirty">True if dirty</param>
        private void SetDirtyState(bool pfDirty)
        {
            // Save is enabled only while there are unsaved edits, and the cancel button reads
            // Cancel or Close to match.
            this.mfDirty = pfDirty;
            this.cmdSave.Enabled = pfDirty;
            this.cmdCancel.Text = pfDirty ? PmgResources.Properties.Resources.GEN_Cancel : PmgResources.Properties.Resources.GEN_Close;
        }

        /// <summary>
        /// Common target for the change events of the inputs, either directly or at the end of a
        /// cascading handler.
        /// </summary>
        private void SetDirtySate_call(object sender, EventArgs e)
        {
            this.SetDirtyState(true);
        }

        private void cmdSave_Click(object sender, EventArgs e)
        {
            // The form closes only when UpdateProps succeeds; on a validation failure the message
            // has already been shown and the form stays open.
            if (this.UpdateProps())
            {
                this.mfSaveClicked = true;
                this.Close();
            }
        }

        /// <summary>
        /// Skips the rest when the base helper MCancelCloseAnyway returns true.
        /// </summary>
        private void frmAntiSpam_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (MCancelCloseAnyway(this.mfDirty, this.Text, e))
            {
                return;
            }

            // The && chain only asks MTrySaveBeforeClose when there are unsaved edits, no save has
            // already run and the user is closing the form. UpdateProps runs only if that call
            // returned true, and a failed validation cancels the close.
            if (this.mfDirty && !this.mfSaveClicked && e.CloseReason == CloseReason.UserClosing && frmProp.MTrySaveBeforeClose(this.Text, PmgResources.Properties.Resources.RULE_Update, e) && !this.UpdateProps())
            {
                e.Cancel = true;
            }
        }

        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            // Every group box whose Paint event is wired here is drawn with black border and text
            // over the form's back colour.
            GroupBox boxDraw = (GroupBox)sender;
            GenUtilC.oclUtilC.DrawGroupBox(base.BackColor, boxDraw, e.Graphics, Color.Black, Color.Black);
        }

        /// <summary>
        /// Needed later to restore from being "hidden" in Taskbar
        /// </summary>
        /// <param name="sender">As usual</param>
        /// <param name="e">as usual</param>
        private void frmAntiSpam_Shown(object sender, EventArgs e)
        {
            // Owner is dereferenced, so the form must be shown with an owner.
            this.Icon = this.Owner.Icon;
        }

        /// <summary>
        /// Also runs for radioCheckNever: selecting it unchecks the previously checked button,
        /// whose CheckedChanged lands here.
        /// </summary>
        private void radioUseSpamAssassin(object sender, EventArgs e)
        {
            bool isAlways = this.radioCheckAlways.Checked || this.radioCheckSome.Checked;

            this.groupboxSpamAForward.Enabled = isAlways;
            // The dependent handlers are called explicitly so the nested enable states are
            // recomputed from the new parent state.
            this.radioFwdToSomewhere_CheckedChanged(sender, e);

            this.groupboxSpamADebugOutput.Visible = isAlways;

            this.chkSizeLimit.Enabled = isAlways;
            this.chkSizeLimit_CheckedChanged(sender, e);

            this.SetDirtySate_call(sender, e);
        }

        /// <summary>
        /// Wired to radioFwdTo and radioFwdNormal; choosing Never reaches it through the button
        /// that becomes unchecked.
        /// </summary>
        private void radioFwdToSomewhere_CheckedChanged(object sender, EventArgs e)
        {
            this.cmbForwardSpamTo.Enabled = this.radioFwdTo.Checked;
            this.groupboxSpamAForwardHiLevel.Enabled = this.radioFwdTo.Checked;
            this.panelForwareHiLevel.Enabled = this.radioFwdNormal.Checked || this.radioFwdTo.Checked;
            // The high-level group's final state comes from this call, which overwrites the
            // assignment two lines above.
            this.chkForwardHiLevel_CheckedChanged(sender, e);
            this.SetDirtySate_call(sender, e);
        }

        private void radioFwdNormal_CheckedChanged(object sender, EventArgs e)
        {
            this.groupboxSpamAForwardHiLevel.Enabled = this.radioFwdNormal.Checked;
            this.SetDirtySate_call(sender, e);
        }

        private void chkSizeLimit_CheckedChanged(object sender, EventArgs e)
        {
            // Enabled on the check box reads false while a parent is disabled, so the size control
            // follows both the box and the SpamAssassin mode.
            this.uctlSizelimitUpper.Enabled = this.chkSizeLimit.Checked && this.chkSizeLimit.Enabled;
            this.SetDirtySate_call(sender, e);
        }

        private void chkForwardHiLevel_CheckedChanged(object sender, EventArgs e)
        {
            // chkForwardHiLevel.Enabled is false whenever panelForwareHiLevel or
            // groupboxSpamAForward is disabled, so the high-level group and level follow the whole
            // chain of parent states.
            this.groupboxSpamAForwardHiLevel.Enabled = this.chkForwardHiLevel.Checked && this.chkForwardHiLevel.Enabled;
            this.numericHighSpamLevel.Enabled = this.chkForwardHiLevel.Checked && this.chkForwardHiLevel.Enabled;
            this.SetDirtySate_call(sender, e);
        }

        private void radioFwdHiLevelTo_CheckedChanged(object sender, EventArgs e)
        {
            // The recipient list is usable only with "to"; ValidateData checks it under the same
            // condition.
            this.cmbForwardHilevelTo.Enabled = this.radioFwdHiLevelTo.Checked;
            this.SetDirtySate_call(sender, e);
        }

        private void chkDetectExchangeContentFilterRejection_CheckedChanged(object sender, EventArgs e)
        {
            // Disabling the panel greys out both code/text pairs; their contents stay and are
            // validated only when the box is ticked.
            this.panelExchangeAntispam.Enabled = this.chkDetectExchangeContentFilterRejection.Checked;
            this.SetDirtySate_call(sender, e);
        }

        private void tabAntiSpam_DrawItem(object sender, DrawItemEventArgs e)
        {
            GenUtilC.oclUtilC.TabControl_DrawItem(this.tabAntiSpam, e);
        }

        private void cmdCancel_Click_1(object sender, EventArgs e)
        {
            // cmdCancel also carries DialogResult.Cancel, and on a dirty form the closing path in
            // frmAntiSpam_FormClosing still applies.
            cmdCancel_Click(sender, e);
        }

        private void linkSeeAlso_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            GenUtilC.oclUtilC.LinkLabelOpenLink(e);
        }

        private void frmAntiSpam_KeyDown(object sender, KeyEventArgs e)
        {
            // Alt plus the key stored in tabAntiSpam.Tag moves focus to the tab control; Handled
            // stops further processing of the key.
            if (e.Alt && e.KeyCode == (Keys)this.tabAntiSpam.Tag)
            {
                this.tabAntiSpam.Focus();
                e.Handled = true;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed</param>
        protected override void Dispose(bool disposing)
        {
            // components is disposed only on an explicit Dispose, not from a finalizer.
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the designer layout, applies localized resources and wires events. Each input
        /// control reports changes to SetDirtySate_call, either directly or through a handler that
        /// first updates dependent enable states.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmAntiSpam));
            this.cmdCancel = new Button();
            this.tabAntiSpam = new TabControl();
            this.tabPageExchAntispam = new TabPage();
            this.lbSwitchTab = new Label();
            this.panelExchangeAntispam = new Panel();
            this.txtSmtpErrorTextTypical2 = new TextBox();
            this.lbSmtpErrorText2 = new Label();
            this.txtRjectedAsSpamSmtpResponse2 = new TextBox();
            this.lbSmtpErrorCodeTypical2 = new Label();
            this.txtRejectedAsspamSmtpErr2 = new TextBox();
            this.lbSmtpErrorCode2 = new Label();
            this.txtSmtpErrorTextTypical = new TextBox();
            this.lbMailSrvSpamFilterExplic = new Label();
            this.lbSmtpErrorText = new Label();
            this.txtRjectedAsSpamSmtpResponse = new TextBox();
            this.lbSmtpErrorCodeTypical = new Label();
            this.txtRejectedAsspamSmtpErr = new TextBox();
            this.lbSmtpErrorCode = new Label();
            this.chkDetectExchangeContentFilterRejection = new CheckBox();
            this.tabPageSpamAssassin = new TabPage();
            this.panelGroupSpamAssassin = new Panel();
            this.groupboxSpamACheck = new GroupBox();
            this.lbNotAllowed = new Label();
            this.uctlSizelimitUpper = new uctlSizelimit();
            this.chkSizeLimit = new CheckBox();
            this.radioCheckSome = new RadioButton();
            this.radioCheckAlways = new RadioButton();
            this.radioCheckNever = new RadioButton();
            this.groupboxSpamADebugOutput = new GroupBox();
            this.lbSpamAssassinDebugOutput = new Label();
            this.linkSeeAlso = new LinkLabel();
            this.groupboxSpamAForward = new GroupBox();
            this.cmbForwardSpamTo = new ComboBox();
            this.panelForwareHiLevel = new Panel();
            this.chkForwardHiLevel = new CheckBox();
            this.numericHighSpamLevel = new NumericUpDown();
            this.lbHiLevelSpamTo = new Label();
            this.radioFwdTo = new RadioButton();
            this.radioFwdNever = new RadioButton();
            this.radioFwdNormal = new RadioButton();
            this.groupboxSpamAForwardHiLevel = new GroupBox();
            this.cmbForwardHilevelTo = new ComboBox();
            this.radioFwdHiLevelTo = new RadioButton();
            this.radioFwdHiLevelNone = new RadioButton();
            this.lbConfigProblem = new Label();
            this.cmdSave = new Button();
            this.helpProvider = new HelpProvider();
            this.tabAntiSpam.SuspendLayout();
            this.tabPageExchAntispam.SuspendLayout();
            this.panelExchangeAntispam.SuspendLayout();
            this.tabPageSpamAssassin.SuspendLayout();
            this.panelGroupSpamAssassin.SuspendLayout();
            this.groupboxSpamACheck.SuspendLayout();
            this.groupboxSpamADebugOutput.SuspendLayout();
            this.groupboxSpamAForward.SuspendLayout();
            this.panelForwareHiLevel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.numericHighSpamLevel).BeginInit();
            this.groupboxSpamAForwardHiLevel.SuspendLayout();
            this.SuspendLayout();
            //
            // cmdCancel
            //
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.DialogResult = DialogResult.Cancel;
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new EventHandler(this.cmdCancel_Click_1);
            //
            // tabAntiSpam
            //
            resources.ApplyResources(this.tabAntiSpam, "tabAntiSpam");
            this.tabAntiSpam.Controls.Add(this.tabPageExchAntispam);
            this.tabAntiSpam.Controls.Add(this.tabPageSpamAssassin);
            this.tabAntiSpam.Name = "tabAntiSpam";
            this.tabAntiSpam.SelectedIndex = 0;
            //
            // tabPageExchAntispam
            //
            resources.ApplyResources(this.tabPageExchAntispam, "tabPageExchAntispam");
            this.tabPageExchAntispam.BackColor = Color.White;
            this.tabPageExchAntispam.Controls.Add(this.lbSwitchTab);
            this.tabPageExchAntispam.Controls.Add(this.panelExchangeAntispam);
            this.tabPageExchAntispam.Controls.Add(this.chkDetectExchangeContentFilterRejection);
            this.tabPageExchAntispam.Name = "tabPageExchAntispam";
            //
            // lbSwitchTab
            //
            this.lbSwitchTab.BackColor = Color.Transparent;
            resources.ApplyResources(this.lbSwitchTab, "lbSwitchTab");
            this.lbSwitchTab.Name = "lbSwitchTab";
            //
            // panelExchangeAntispam
            //
            resources.ApplyResources(this.panelExchangeAntispam, "panelExchangeAntispam");
            this.panelExchangeAntispam.Controls.Add(this.txtSmtpErrorTextTypical2);
            this.panelExchangeAntispam.Controls.Add(this.lbSmtpErrorText2);
            this.panelExchangeAntispam.Controls.Add(this.txtRjectedAsSpamSmtpResponse2);
            this.panelExchangeAntispam.Controls.Add(this.lbSmtpErrorCodeTypical2);
            this.panelExchangeAntispam.Controls.Add(this.txtRejectedAsspamSmtpErr2);
            this.panelExchangeAntispam.Controls.Add(this.lbSmtpErrorCode2);
            this.panelExchangeAntispam.Controls.Add(this.txtSmtpErrorTextTypical);
            this.panelExchangeAntispam.Controls.Add(this.lbMailSrvSpamFilterExplic);
            this.panelExchangeAntispam.Controls.Add(this.lbSmtpErrorText);
            this.panelExchangeAntispam.Controls.Add(this.txtRjectedAsSpamSmtpResponse);
            this.panelExchangeAntispam.Controls.Add(this.lbSmtpErrorCodeTypical);
            this.panelExchangeAntispam.Controls.Add(this.txtRejectedAsspamSmtpErr);
            this.panelExchangeAntispam.Controls.Add(this.lbSmtpErrorCode);
            this.panelExchangeAntispam.Name = "panelExchangeAntispam";
            //
            // txtSmtpErrorTextTypical2
            //
            resources.ApplyResources(this.txtSmtpErrorTextTypical2, "txtSmtpErrorTextTypical2");
            this.txtSmtpErrorTextTypical2.BackColor = SystemColors.Window;
            this.txtSmtpErrorTextTypical2.BorderStyle = BorderStyle.None;
            this.txtSmtpErrorTextTypical2.Name = "txtSmtpErrorTextTypical2";
            this.helpProvider.SetShowHelp(this.txtSmtpErrorTextTypical2, (bool)resources.GetObject("txtSmtpErrorTextTypical2.ShowHelp"));
            //
            // lbSmtpErrorText2
            //
            resources.ApplyResources(this.lbSmtpErrorText2, "lbSmtpErrorText2");
            this.lbSmtpErrorText2.Name = "lbSmtpErrorText2";
            this.helpProvider.SetShowHelp(this.lbSmtpErrorText2, (bool)resources.GetObject("lbSmtpErrorText2.ShowHelp"));
            //
            // txtRjectedAsSpamSmtpResponse2
            //
            resources.ApplyResources(this.txtRjectedAsSpamSmtpResponse2, "txtRjectedAsSpamSmtpResponse2");
            this.txtRjectedAsSpamSmtpResponse2.BorderStyle = BorderStyle.FixedSingle;
            this.txtRjectedAsSpamSmtpResponse2.Name = "txtRjectedAsSpamSmtpResponse2";
            this.helpProvider.SetShowHelp(this.txtRjectedAsSpamSmtpResponse2, (bool)resources.GetObject("txtRjectedAsSpamSmtpResponse2.ShowHelp"));
            this.txtRjectedAsSpamSmtpResponse2.TextChanged += new EventHandler(this.SetDirtySate_call);
            //
            // lbSmtpErrorCodeTypical2
            //
            resources.ApplyResources(this.lbSmtpErrorCodeTypical2, "lbSmtpErrorCodeTypical2");
            this.lbSmtpErrorCodeTypical2.Name = "lbSmtpErrorCodeTypical2";
            this.helpProvider.SetShowHelp(this.lbSmtpErrorCodeTypical2, (bool)resources.GetObject("lbSmtpErrorCodeTypical2.ShowHelp"));
            //
            // txtRejectedAsspamSmtpErr2
            //
            this.txtRejectedAsspamSmtpErr2.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtRejectedAsspamSmtpErr2, "txtRejectedAsspamSmtpErr2");
            this.txtRejectedAsspamSmtpErr2.Name = "txtRejectedAsspamSmtpErr2";
            this.helpProvider.SetShowHelp(this.txtRejectedAsspamSmtpErr2, (bool)resources.GetObject("txtRejectedAsspamSmtpErr2.ShowHelp"));
            this.txtRejectedAsspamSmtpErr2.TextChanged += new EventHandler(this.SetDirtySate_call);
            //
            // lbSmtpErrorCode2
            //
            resources.ApplyResources(this.lbSmtpErrorCode2, "lbSmtpErrorCode2");
            this.lbSmtpErrorCode2.Name = "lbSmtpErrorCode2";
            this.helpProvider.SetShowHelp(this.lbSmtpErrorCode2, (bool)resources.GetObject("lbSmtpErrorCode2.ShowHelp"));
            //
            // txtSmtpErrorTextTypical
            //
            resources.ApplyResources(this.txtSmtpErrorTextTypical, "txtSmtpErrorTextTypical");
            this.txtSmtpErrorTextTypical.BackColor = SystemColors.Window;
            this.txtSmtpErrorTextTypical.BorderStyle = BorderStyle.None;
            this.txtSmtpErrorTextTypical.Name = "txtSmtpErrorTextTypical";
            //
            // lbMailSrvSpamFilterExplic
            //
            resources.ApplyResources(this.lbMailSrvSpamFilterExplic, "lbMailSrvSpamFilterExplic");
            this.lbMailSrvSpamFilterExplic.Name = "lbMailSrvSpamFilterExplic";
            //
            // lbSmtpErrorText
            //
            resources.ApplyResources(this.lbSmtpErrorText, "lbSmtpErrorText");
            this.lbSmtpErrorText.Name = "lbSmtpErrorText";
            //
            // txtRjectedAsSpamSmtpResponse
            //
            resources.ApplyResources(this.txtRjectedAsSpamSmtpResponse, "txtRjectedAsSpamSmtpResponse");
            this.txtRjectedAsSpamSmtpResponse.BorderStyle = BorderStyle.FixedSingle;
            this.txtRjectedAsSpamSmtpResponse.Name = "txtRjectedAsSpamSmtpResponse";
            this.txtRjectedAsSpamSmtpResponse.TextChanged += new EventHandler(this.SetDirtySate_call);
            //
            // lbSmtpErrorCodeTypical
            //
            resources.ApplyResources(this.lbSmtpErrorCodeTypical, "lbSmtpErrorCodeTypical");
            this.lbSmtpErrorCodeTypical.Name = "lbSmtpErrorCodeTypical";
            //
            // txtRejectedAsspamSmtpErr
            //
            this.txtRejectedAsspamSmtpErr.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtRejectedAsspamSmtpErr, "txtRejectedAsspamSmtpErr");
            this.txtRejectedAsspamSmtpErr.Name = "txtRejectedAsspamSmtpErr";
            this.txtRejectedAsspamSmtpErr.TextChanged += new EventHandler(this.SetDirtySate_call);
            //
            // lbSmtpErrorCode
            //
            resources.ApplyResources(this.lbSmtpErrorCode, "lbSmtpErrorCode");
            this.lbSmtpErrorCode.Name = "lbSmtpErrorCode";
            //
            // chkDetectExchangeContentFilterRejection
            //
            resources.ApplyResources(this.chkDetectExchangeContentFilterRejection, "chkDetectExchangeContentFilterRejection");
            this.chkDetectExchangeContentFilterRejection.Name = "chkDetectExchangeContentFilterRejection";
            this.chkDetectExchangeContentFilterRejection.UseVisualStyleBackColor = true;
            this.chkDetectExchangeContentFilterRejection.CheckedChanged += new EventHandler(this.chkDetectExchangeContentFilterRejection_CheckedChanged);
            //
            // tabPageSpamAssassin
            //
            resources.ApplyResources(this.tabPageSpamAssassin, "tabPageSpamAssassin");
            this.tabPageSpamAssassin.BackColor = Color.White;
            this.tabPageSpamAssassin.Controls.Add(this.panelGroupSpamAssassin);
            this.tabPageSpamAssassin.Controls.Add(this.lbConfigProblem);
            this.tabPageSpamAssassin.Name = "tabPageSpamAssassin";
            //
            // panelGroupSpamAssassin
            //
            resources.ApplyResources(this.panelGroupSpamAssassin, "panelGroupSpamAssassin");
            this.panelGroupSpamAssassin.BackColor = Color.Transparent;
            this.panelGroupSpamAssassin.Controls.Add(this.groupboxSpamACheck);
            this.panelGroupSpamAssassin.Controls.Add(this.groupboxSpamADebugOutput);
            this.panelGroupSpamAssassin.Controls.Add(this.linkSeeAlso);
            this.panelGroupSpamAssassin.Controls.Add(this.groupboxSpamAForward);
            this.panelGroupSpamAssassin.Name = "panelGroupSpamAssassin";
            //
            // groupboxSpamACheck
            //
            resources.ApplyResources(this.groupboxSpamACheck, "groupboxSpamACheck");
            this.groupboxSpamACheck.Controls.Add(this.lbNotAllowed);
            this.groupboxSpamACheck.Controls.Add(this.uctlSizelimitUpper);
            this.groupboxSpamACheck.Controls.Add(this.chkSizeLimit);
            this.groupboxSpamACheck.Controls.Add(this.radioCheckSome);
            this.groupboxSpamACheck.Controls.Add(this.radioCheckAlways);
            this.groupboxSpamACheck.Controls.Add(this.radioCheckNever);
            this.groupboxSpamACheck.FlatStyle = FlatStyle.Flat;
            this.groupboxSpamACheck.Name = "groupboxSpamACheck";
            this.groupboxSpamACheck.TabStop = false;
            this.groupboxSpamACheck.Paint += new PaintEventHandler(this.groupbox_Paint);
            //
            // lbNotAllowed
            //
            resources.ApplyResources(this.lbNotAllowed, "lbNotAllowed");
            this.lbNotAllowed.BackColor = Color.Khaki;
            this.lbNotAllowed.BorderStyle = BorderStyle.FixedSingle;
            this.lbNotAllowed.Name = "lbNotAllowed";
            //
            // uctlSizelimitUpper
            //
            resources.ApplyResources(this.uctlSizelimitUpper, "uctlSizelimitUpper");
            this.uctlSizelimitUpper.Name = "uctlSizelimitUpper";
            this.uctlSizelimitUpper.PAllowEmpty = false;
            this.uctlSizelimitUpper.PUnit = "kB";
            this.uctlSizelimitUpper.PValue = 0;
            this.uctlSizelimitUpper.Value_Changed += new EventHandler(this.SetDirtySate_call);
            //
            // chkSizeLimit
            //
            resources.ApplyResources(this.chkSizeLimit, "chkSizeLimit");
            this.chkSizeLimit.Name = "chkSizeLimit";
            this.chkSizeLimit.UseVisualStyleBackColor = true;
            this.chkSizeLimit.CheckedChanged += new EventHandler(this.chkSizeLimit_CheckedChanged);
            //
            // radioCheckSome
            //
            resources.ApplyResources(this.radioCheckSome, "radioCheckSome");
            this.radioCheckSome.Name = "radioCheckSome";
            this.radioCheckSome.TabStop = true;
            this.radioCheckSome.UseVisualStyleBackColor = true;
            this.radioCheckSome.CheckedChanged += new EventHandler(this.radioUseSpamAssassin);
            //
            // radioCheckAlways
            //
            resources.ApplyResources(this.radioCheckAlways, "radioCheckAlways");
            this.radioCheckAlways.Name = "radioCheckAlways";
            this.radioCheckAlways.TabStop = true;
            this.radioCheckAlways.UseVisualStyleBackColor = true;
            this.radioCheckAlways.CheckedChanged += new EventHandler(this.radioUseSpamAssassin);
            //
            // radioCheckNever
            //
            resources.ApplyResources(this.radioCheckNever, "radioCheckNever");
            this.radioCheckNever.Name = "radioCheckNever";
            this.radioCheckNever.TabStop = true;
            this.radioCheckNever.UseVisualStyleBackColor = true;
            this.radioCheckNever.CheckedChanged += new EventHandler(this.SetDirtySate_call);
            //
            // groupboxSpamADebugOutput
            //
            resources.ApplyResources(this.groupboxSpamADebugOutput, "groupboxSpamADebugOutput");
            this.groupboxSpamADebugOutput.Controls.Add(this.lbSpamAssassinDebugOutput);
            this.groupboxSpamADebugOutput.Name = "groupboxSpamADebugOutput";
            this.groupboxSpamADebugOutput.TabStop = false;
            this.groupboxSpamADebugOutput.Paint += new PaintEventHandler(this.groupbox_Paint);
            //
            // lbSpamAssassinDebugOutput
            //
            resources.ApplyResources(this.lbSpamAssassinDebugOutput, "lbSpamAssassinDebugOutput");
            this.lbSpamAssassinDebugOutput.Name = "lbSpamAssassinDebugOutput";
            //
            // linkSeeAlso
            //
            resources.ApplyResources(this.linkSeeAlso, "linkSeeAlso");
            this.linkSeeAlso.Name = "linkSeeAlso";
            this.linkSeeAlso.TabStop = true;
            this.linkSeeAlso.LinkClicked += new LinkLabelLinkClickedEventHandler(this.linkSeeAlso_LinkClicked);
            //
            // groupboxSpamAForward
            //
            resources.ApplyResources(this.groupboxSpamAForward, "groupboxSpamAForward");
            this.groupboxSpamAForward.Controls.Add(this.cmbForwardSpamTo);
            this.groupboxSpamAForward.Controls.Add(this.panelForwareHiLevel);
            this.groupboxSpamAForward.Controls.Add(this.radioFwdTo);
            this.groupboxSpamAForward.Controls.Add(this.radioFwdNever);
            this.groupboxSpamAForward.Controls.Add(this.radioFwdNormal);
            this.groupboxSpamAForward.Controls.Add(this.groupboxSpamAForwardHiLevel);
            this.groupboxSpamAForward.FlatStyle = FlatStyle.Flat;
            this.groupboxSpamAForward.Name = "groupboxSpamAForward";
            this.groupboxSpamAForward.TabStop = false;
            this.groupboxSpamAForward.Paint += new PaintEventHandler(this.groupbox_Paint);
            //
            // cmbForwardSpamTo
            //
            resources.ApplyResources(this.cmbForwardSpamTo, "cmbForwardSpamTo");
            this.cmbForwardSpamTo.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbForwardSpamTo.FormattingEnabled = true;
            this.cmbForwardSpamTo.Name = "cmbForwardSpamTo";
            this.cmbForwardSpamTo.SelectedIndexChanged += new EventHandler(this.SetDirtySate_call);
            //
            // panelForwareHiLevel
            //
            this.panelForwareHiLevel.Controls.Add(this.chkForwardHiLevel);
            this.panelForwareHiLevel.Controls.Add(this.numericHighSpamLevel);
            this.panelForwareHiLevel.Controls.Add(this.lbHiLevelSpamTo);
            resources.ApplyResources(this.panelForwareHiLevel, "panelForwareHiLevel");
            this.panelForwareHiLevel.Name = "panelForwareHiLevel";
            //
            // chkForwardHiLevel
            //
            resources.ApplyResources(this.chkForwardHiLevel, "chkForwardHiLevel");
            this.chkForwardHiLevel.Name = "chkForwardHiLevel";
            this.chkForwardHiLevel.UseVisualStyleBackColor = true;
            this.chkForwardHiLevel.CheckedChanged += new EventHandler(this.chkForwardHiLevel_CheckedChanged);
            //
            // numericHighSpamLevel
            //
            this.numericHighSpamLevel.BackColor = Color.White;
            this.numericHighSpamLevel.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(this.numericHighSpamLevel, "numericHighSpamLevel");
            this.numericHighSpamLevel.Name = "numericHighSpamLevel";
            this.numericHighSpamLevel.ValueChanged += new EventHandler(this.SetDirtySate_call);
            //
            // lbHiLevelSpamTo
            //
            resources.ApplyResources(this.lbHiLevelSpamTo, "lbHiLevelSpamTo");
            this.lbHiLevelSpamTo.BackColor = Color.Transparent;
            this.lbHiLevelSpamTo.Name = "lbHiLevelSpamTo";
            //
            // radioFwdTo
            //
            resources.ApplyResources(this.radioFwdTo, "radioFwdTo");
            this.radioFwdTo.Name = "radioFwdTo";
            this.radioFwdTo.TabStop = true;
            this.radioFwdTo.UseVisualStyleBackColor = true;
            this.radioFwdTo.CheckedChanged += new EventHandler(this.radioFwdToSomewhere_CheckedChanged);
            //
            // radioFwdNever
            //
            resources.ApplyResources(this.radioFwdNever, "radioFwdNever");
            this.radioFwdNever.Name = "radioFwdNever";
            this.radioFwdNever.TabStop = true;
            this.radioFwdNever.UseVisualStyleBackColor = true;
            this.radioFwdNever.CheckedChanged += new EventHandler(this.SetDirtySate_call);
            //
            // radioFwdNormal
            //
            resources.ApplyResources(this.radioFwdNormal, "radioFwdNormal");
            this.radioFwdNormal.Name = "radioFwdNormal";
            this.radioFwdNormal.TabStop = true;
            this.radioFwdNormal.UseVisualStyleBackColor = true;
            this.radioFwdNormal.CheckedChanged += new EventHandler(this.radioFwdToSomewhere_CheckedChanged);
            //
            // groupboxSpamAForwardHiLevel
            //
            resources.ApplyResources(this.groupboxSpamAForwardHiLevel, "groupboxSpamAForwardHiLevel");
            this.groupboxSpamAForwardHiLevel.Controls.Add(this.cmbForwardHilevelTo);
            this.groupboxSpamAForwardHiLevel.Controls.Add(this.radioFwdHiLevelTo);
            this.groupboxSpamAForwardHiLevel.Controls.Add(this.radioFwdHiLevelNone);
            this.groupboxSpamAForwardHiLevel.FlatStyle = FlatStyle.Flat;
            this.groupboxSpamAForwardHiLevel.Name = "groupboxSpamAForwardHiLevel";
            this.groupboxSpamAForwardHiLevel.TabStop = false;
            this.groupboxSpamAForwardHiLevel.Paint += new PaintEventHandler(this.groupbox_Paint);
            //
            // cmbForwardHilevelTo
            //
            resources.ApplyResources(this.cmbForwardHilevelTo, "cmbForwardHilevelTo");
            this.cmbForwardHilevelTo.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbForwardHilevelTo.FormattingEnabled = true;
            this.cmbForwardHilevelTo.Name = "cmbForwardHilevelTo";
            this.cmbForwardHilevelTo.SelectedIndexChanged += new EventHandler(this.SetDirtySate_call);
            //
            // radioFwdHiLevelTo
            //
            resources.ApplyResources(this.radioFwdHiLevelTo, "radioFwdHiLevelTo");
            this.radioFwdHiLevelTo.Name = "radioFwdHiLevelTo";
            this.radioFwdHiLevelTo.TabStop = true;
            this.radioFwdHiLevelTo.UseVisualStyleBackColor = true;
            this.radioFwdHiLevelTo.CheckedChanged += new EventHandler(this.radioFwdHiLevelTo_CheckedChanged);
            //
            // radioFwdHiLevelNone
            //
            resources.ApplyResources(this.radioFwdHiLevelNone, "radioFwdHiLevelNone");
            this.radioFwdHiLevelNone.Name = "radioFwdHiLevelNone";
            this.radioFwdHiLevelNone.TabStop = true;
            this.radioFwdHiLevelNone.UseVisualStyleBackColor = true;
            this.radioFwdHiLevelNone.CheckedChanged += new EventHandler(this.SetDirtySate_call);
            //
            // lbConfigProblem
            //
            resources.ApplyResources(this.lbConfigProblem, "lbConfigProblem");
            this.lbConfigProblem.BackColor = Color.LightCoral;
            this.lbConfigProblem.Name = "lbConfigProblem";
            //
            // cmdSave
            //
            resources.ApplyResources(this.cmdSave, "cmdSave");
            this.cmdSave.Name = "cmdSave";
            this.cmdSave.UseVisualStyleBackColor = true;
            this.cmdSave.Click += new EventHandler(this.cmdSave_Click);
            //
            // frmAntiSpam
            //
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.White;
            this.CancelButton = this.cmdCancel;
            this.Controls.Add(this.tabAntiSpam);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdSave);
            this.helpProvider.SetHelpNavigator(this, (HelpNavigator)resources.GetObject("$this.HelpNavigator"));
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmAntiSpam";
            this.helpProvider.SetShowHelp(this, (bool)resources.GetObject("$this.ShowHelp"));
            this.ShowInTaskbar = false;
            this.FormClosing += new FormClosingEventHandler(this.frmAntiSpam_FormClosing);
            this.Shown += new EventHandler(this.frmAntiSpam_Shown);
            this.KeyDown += new KeyEventHandler(this.frmAntiSpam_KeyDown);
            this.tabAntiSpam.ResumeLayout(false);
            this.tabPageExchAntispam.ResumeLayout(false);
            this.tabPageExchAntispam.PerformLayout();
            this.panelExchangeAntispam.ResumeLayout(false);
            this.panelExchangeAntispam.PerformLayout();
            this.tabPageSpamAssassin.ResumeLayout(false);
            this.panelGroupSpamAssassin.ResumeLayout(false);
            this.panelGroupSpamAssassin.PerformLayout();
            this.groupboxSpamACheck.ResumeLayout(false);
            this.groupboxSpamACheck.PerformLayout();
            this.groupboxSpamADebugOutput.ResumeLayout(false);
            this.groupboxSpamAForward.ResumeLayout(false);
            this.groupboxSpamAForward.PerformLayout();
            this.panelForwareHiLevel.ResumeLayout(false);
            this.panelForwareHiLevel.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)this.numericHighSpamLevel).EndInit();
            this.groupboxSpamAForwardHiLevel.ResumeLayout(false);
            this.groupboxSpamAForwardHiLevel.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
