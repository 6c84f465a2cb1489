/*
 * Dialog for editing a list of SMTP relay entries, each tying a domain to a server, port, SSL
 * option and login mode. When the form is shown, the relay list is sorted by domain and bound to
 * the grid. Selecting a row copies that relay into the edit controls through FillControls, and
 * Save writes the controls back into that object or appends a new one. Edit events go through
 * SetDirtyState, which locks the grid and the New button until the user saves or cancels. The
 * flags mfLoading, mfFillControlInProgress and mfLoadingRelay mute those reactions while the form
 * fills controls itself. On closing, pending edits can be saved; if anything was saved or deleted,
 * the edited list is assigned to the relay collection and the result is OK.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Lannetra.Config;
using GenUtilB;
using GenUtilC;
using TalneFen;

namespace Lannetra.Config
{
    public partial class frmSmtpRelays : Form 
    {
        /// <summary>
        /// Relay collection handed in by the caller; only its PList is read at display and replaced
        /// on closing.
        /// </summary>
        private oclSmtpRelays moSmtpRelays;
        private oclOptions moOptions;
        private oclRecipients moRecipients;
        /// <summary>
        /// Greeting name passed on unchanged to the connection test and the login check.
        /// </summary>
        private string mstrEHLO;
        /// <summary>
        /// Relay being edited; null means the controls describe a new, unsaved entry, which
        /// cmdUpdate_Click creates on save.
        /// </summary>
        private oclSmtpRelay moCurrSmtpRelay;
        /// <summary>
        /// True while the edit controls hold changes not yet saved; it drives the prompt in
        /// frmSmtpRelays_FormClosing.
        /// </summary>
        private bool mfDirty = false;
        /// <summary>
        /// Starts true so that SelectionChanged events raised while the grid is first bound are
        /// ignored; cleared at the end of frmSmtpRelays_Shown.
        /// </summary>
        private bool mfLoading = true;
        /// <summary>
        /// Set once any save or delete has changed the bound list; decides whether PList is
        /// replaced and whether the dialog result is OK.
        /// </summary>
        private bool mfDataSourceModified = false;
        /// <summary>
        /// Lets FormClosing treat a Close button click like a user close, whatever close reason the
        /// framework reports.
        /// </summary>
        private bool mfCloseClicked = false;
        /// <summary>
        /// While true, SetDirtyState does nothing, so text and check changes made by code do not
        /// mark the entry dirty.
        /// </summary>
        private bool mfFillControlInProgress = false;
        /// <summary>
        /// While a selected row is loaded, keeps chkUseSendersCreds_CheckedChanged from opening the
        /// credentials check dialog.
        /// </summary>
        private bool mfLoadingRelay = false;
        
        public frmSmtpRelays(oclSmtpRelays oSmtpRelays, oclOptions oOptions, oclRecipients oRecipients, string strEHLO, oclConfig oConfig)
        {
            InitializeComponent();
            moSmtpRelays = oSmtpRelays;
            moOptions = oOptions;
            moRecipients = oRecipients;
            mstrEHLO = strEHLO;
            chkLogin.Text = PmgResources.Properties.Resources.GEN_RequiresLogin;
            cmdAdd.Text = PmgResources.Properties.Resources.GEN_New_M;
            cmdClose.Text = PmgResources.Properties.Resources.GEN_Close;
            cmdDelete.Text = PmgResources.Properties.Resources.GEN_Delete;
            cmdTryConnection.Text = PmgResources.Properties.Resources.GEN_TryConnection;
            cmdUpdate.Text = PmgResources.Properties.Resources.GEN_Save;
            COL_DoLogin.HeaderText = PmgResources.Properties.Resources.GEN_RequiresLogin;
            COL_UserName.HeaderText = PmgResources.Properties.Resources.GEN_Username;
            lbUsername.Text = PmgResources.Properties.Resources.GEN_Username;
            lbPassword.Text = PmgResources.Properties.Resources.GEN_Password;
            oclUtilB.SetCueText(txtUsername, PmgResources.Properties.Resources.GEN_Username);
            oclUtilB.SetCueText(uctlPassword.txtPassword, PmgResources.Properties.Resources.GEN_Password);
            chkUseSendersCreds.Text = PmgResources.Properties.Resources.GEN_UseSendersCreds;
            cmdCheckCredsAvail.Text = PmgResources.Properties.Resources.GEN_CheckLoginCredsAvail;
            // Limits the port box to digits; any other text is still turned into zero by
            // ZeroForInvalid.
            oclUtilC.TextboxRestrictToNumbers(txtPort.Handle);
            // Only the designer's five columns are shown; their bindings are set in
            // M_DisplayConfig.
            dgridSmtpRelays.AutoGenerateColumns = false;
            oConfig.SetHelpProvider(helpProvider, this, 805);
        }

        /// <summary>
        /// Grid data source as the bound list; it is null until M_DisplayConfig has run, so callers
        /// depend on the form having been shown.
        /// </summary>
        private BindingList<oclSmtpRelay> datagridSmtpRelaysDataSource
        {
            get { return (BindingList<oclSmtpRelay>)dgridSmtpRelays.DataSource; }
        }

        public void M_DisplayConfig()
        {
            // These names must match property names on oclSmtpRelay, or the columns stay empty.
            COL_Domain.DataPropertyName = "P_Domain";
            COL_Server.DataPropertyName = "P_Server";
            COL_SSL.DataPropertyName = "P_SslToString";
            COL_DoLogin.DataPropertyName = "P_DoLoginColumn";
            COL_UserName.DataPropertyName = "P_LoginColumn";
            // Sorts the list in place by domain using CompareTo, before it is wrapped, so rows
            // appear in domain order; entries added later are appended at the end, not sorted.
            moSmtpRelays.PList.Sort(delegate(oclSmtpRelay x, oclSmtpRelay y) { return x.P_Domain.CompareTo(y.P_Domain); });
            dgridSmtpRelays.DataSource = new BindingList<oclSmtpRelay>(moSmtpRelays.PList);
            uctlSSL.PProtocol = oclConfig.oeMailProtocol.SMTP;
        }

        /// <summary>
        /// Enables or disables the whole edit area. The flag set here makes the dirty-state calls
        /// inside the two checkbox handlers no-ops.
        /// </summary>
        private void SmtpRelayEnableControls(bool fEnable)
        {
            mfFillControlInProgress = true;
            groupSelected.Enabled = fEnable;
            lbDomain.Enabled = fEnable;
            txtDomain.Enabled = fEnable;
            lbServer.Enabled = fEnable;
            txtServer.Enabled = fEnable;
            lbPort.Enabled = fEnable;
            txtPort.Enabled = fEnable;
            chkLogin.Enabled = fEnable;
            chkUseSendersCreds.Enabled = fEnable;
            cmdCheckCredsAvail.Enabled = fEnable;
            if (fEnable)
            {
                // Re-applies the login state: chkLogin_CheckedChanged sets
                // chkUseSendersCreds.Enabled to chkLogin.Checked, which overrides the true set
                // just above.
                chkLogin_CheckedChanged(null, null);
                chkUseSendersCreds_CheckedChanged(null, null);
            }
            else
            {
                // Unchecking here also hides the check button and shows the username and password
                // fields again before they are disabled.
                chkUseSendersCreds.Checked = false;
                chkUseSendersCreds_CheckedChanged(null, null);
                lbUsername.Enabled = false;
                txtUsername.Enabled = false;
                lbPassword.Enabled = false;
                uctlPassword.Enabled = false;
            }
            uctlSSL.Enabled  = fEnable;
            cmdTryConnection.Enabled = fEnable;
            // Delete needs an existing relay, so it stays disabled while a new entry is being
            // typed.
            cmdDelete.Enabled = fEnable && moCurrSmtpRelay != null;
            mfFillControlInProgress = false;
        }

        /// <summary>
        /// Copies a relay into the controls, or defaults when null, and makes it the current relay.
        /// Setting each control raises its change event, but the flag keeps those from marking the
        /// entry dirty.
        /// </summary>
        private void FillControls(oclSmtpRelay oSmtpRelay)
        {
            mfFillControlInProgress = true;
            if (oSmtpRelay == null)
            {
                txtDomain.Text = string.Empty;
                txtServer.Text = string.Empty;
                // A blank entry starts on port 25 with no SSL, and the SSL control is told the
                // same port.
                txtPort.Text = (25.ToString());
                chkLogin.Checked = false;
                chkUseSendersCreds.Checked = false;
                txtUsername.Text = string.Empty;
                uctlPassword.txtPassword.Text = string.Empty;
                uctlSSL.PSelectedOption = RenroLin.oclVBSmtpClient.SSLOption.NoSSL;
                uctlSSL.PCurrentPort = 25;
            }
            else
            {
                txtDomain.Text = oSmtpRelay.P_Domain;
                txtServer.Text = oSmtpRelay.P_Server;
                txtPort.Text = oSmtpRelay.P_Port.ToString();
                // The checkbox pair encodes the three DoLogin values: No clears both, Single
                // checks only login, WithSendersCreds checks both.
                chkLogin.Checked = oSmtpRelay.P_DoLogin != oclSmtpRelay.DoLogin.No;
                chkUseSendersCreds.Checked = oSmtpRelay.P_DoLogin == oclSmtpRelay.DoLogin.WithSendersCreds;
                txtUsername.Text = oSmtpRelay.P_Login;
                uctlPassword.txtPassword.Text = oSmtpRelay.P_Pwd;
                uctlSSL.PSelectedOption = oSmtpRelay.P_enumSslOption;
                uctlSSL.PCurrentPort = oSmtpRelay.P_Port;
            }
            moCurrSmtpRelay = oSmtpRelay;
            mfFillControlInProgress = false;
        }

        /// <summary>
        /// Username and password are required only when login is on and the relay uses its own
        /// credentials, not the sender's; the first missing one is reported and false returned.
        /// </summary>
        private bool ValidateAuthOptions()
        {
            if (chkLogin.Checked && !chkUseSendersCreds.Checked)
            {
                if (string.IsNullOrEmpty(txtUsername.Text))
                {
                    MessageBox.Show(PmgResources.Properties.Resources.SMTPRELAY_NeedUsername, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return false;
                }
                else if (string.IsNullOrEmpty(uctlPassword.txtPassword.Text))
                {
                    MessageBox.Show(PmgResources.Properties.Resources.SMTPRELAY_NeedPassword, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Trims the text fields in place, then checks in order domain, server, port, credentials
        /// and unique domain, stopping at the first failure with a message. Writing trimmed text
        /// back raises TextChanged, which marks the entry dirty.
        /// </summary>
        private bool ValidateCurrProps()
        {
            txtDomain.Text = txtDomain.Text.Trim();
            txtServer.Text = txtServer.Text.Trim();
            txtUsername.Text = txtUsername.Text.Trim();
            uctlPassword.txtPassword.Text = uctlPassword.txtPassword.Text.Trim();
            if (string.IsNullOrEmpty(txtDomain.Text))
            {
                MessageBox.Show(PmgResources.Properties.Resources.SMTPRELAY_NeedDomain, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return false;
            }
            else if (string.IsNullOrEmpty(txtServer.Text))
            {
                MessageBox.Show(PmgResources.Properties.Resources.SMTPRELAY_NeedServer, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return false;
            }
            else if (oclUtilC.ZeroForInvalid(txtPort.Text) == 0)
            {
                MessageBox.Show(PmgResources.Properties.Resources.SMTPRELAY_NeedSmtpPort, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return false;
            }
            else if (!ValidateAuthOptions())
            {
                return false;
            }

            // Domains must be unique regardless of case: with "Example.com" already listed, saving
            // a different entry as "example.com" is refused. The current relay is skipped by
            // reference so that saving it unchanged passes.
            foreach (oclSmtpRelay oSmtpRelay in datagridSmtpRelaysDataSource)
            {
                if (oSmtpRelay != moCurrSmtpRelay && 
                    string.Equals(oSmtpRelay.P_Domain, txtDomain.Text, System.StringComparison.InvariantCultureIgnoreCase))
                {
                    MessageBox.Show(string.Format(PmgResources.Properties.Resources.SMTPRELAY_Domain2x, oSmtpRelay.P_Domain), 
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Loads the chosen row into the controls and clears the dirty state; no selection disables
        /// the edit area.
        /// </summary>
        private void dgridSmtpRelays_SelectionChanged(object sender, EventArgs e)
        {
            if (mfLoading) return;
            if (dgridSmtpRelays.SelectedRows.Count > 0)
            {
                // Set around the load so that checking chkUseSendersCreds from stored data does
                // not pop up the credentials check.
                mfLoadingRelay = true;
                oclSmtpRelay oRelay = (oclSmtpRelay) dgridSmtpRelays.SelectedRows[0].DataBoundItem;
                FillControls(oRelay);
                SmtpRelayEnableControls(true);
                SetDirtyState(false);
                mfLoadingRelay = false;
            }
            else SmtpRelayEnableControls(false);
        }

        /// <summary>
        /// Owner.Icon is read directly, so the form must be shown with an owner or this throws.
        /// </summary>
        private void frmSmtpRelays_Shown(object sender, EventArgs e)
        {
            Icon = Owner.Icon;
            // Binding the grid may select a row, but mfLoading is still true, so that event is
            // ignored; selection is then cleared so the form opens on a blank new entry.
            M_DisplayConfig();
            FillControls(null);
            mfLoading = false;
            dgridSmtpRelays.ClearSelection();
        }

        /// <summary>
        /// Username, password and the sender-credentials option are usable only while login is
        /// required; the visibility step is re-run because it depends on
        /// chkUseSendersCreds.Enabled.
        /// </summary>
        private void chkLogin_CheckedChanged(object sender, EventArgs e)
        {
            lbUsername.Enabled = chkLogin.Checked;
            txtUsername.Enabled = chkLogin.Checked;
            lbPassword.Enabled = chkLogin.Checked;
            uctlPassword.Enabled = chkLogin.Checked;
            chkUseSendersCreds.Enabled = chkLogin.Checked;
            chkUseSendersCreds_CheckedChanged(null, null);
            SetDirtyState(true);
        }

        /// <summary>
        /// Sender credentials count only when the box is both enabled and checked; then the
        /// username, password and try-connection controls are hidden and the check button is shown
        /// in their place.
        /// </summary>
        private void chkUseSendersCreds_CheckedChanged(object sender, EventArgs e)
        {
            bool fUseSenderCreds = chkUseSendersCreds.Enabled && chkUseSendersCreds.Checked;
            lbUsername.Visible = ! fUseSenderCreds;
            txtUsername.Visible = ! fUseSenderCreds;
            lbPassword.Visible = ! fUseSenderCreds;
            uctlPassword.Visible = ! fUseSenderCreds;
            cmdCheckCredsAvail.Visible = fUseSenderCreds;
            cmdTryConnection.Visible = ! fUseSenderCreds;
            SetDirtyState(true);
            // When the user turns this option on, the availability check opens at once; during a
            // row load mfLoadingRelay prevents it.
            if (!mfLoadingRelay && fUseSenderCreds) cmdCheckCredsAvail_Click(null, null);
        }

        /// <summary>
        /// Starts a new entry: clearing selection and filling with null leaves moCurrSmtpRelay
        /// null, which cmdUpdate_Click reads as a new object.
        /// </summary>
        private void cmdAdd_Click(object sender, EventArgs e)
        {
            dgridSmtpRelays.ClearSelection();
            FillControls(null);
            SmtpRelayEnableControls(true);
            cmdCancel.Enabled = true;
        }

        /// <summary>
        /// Saves the controls into the current relay, or into a new one appended to the bound list.
        /// The login and password text are stored whatever the login mode is.
        /// </summary>
        private void cmdUpdate_Click(object sender, EventArgs e)
        {
            if (ValidateCurrProps())
            {
                bool fNewObject = (moCurrSmtpRelay == null);
                if (fNewObject) moCurrSmtpRelay = new oclSmtpRelay();

                moCurrSmtpRelay.P_Domain = txtDomain.Text;
                moCurrSmtpRelay.P_Server = txtServer.Text;
                moCurrSmtpRelay.P_Port = oclUtilC.ZeroForInvalid(txtPort.Text);
                moCurrSmtpRelay.P_enumSslOption = uctlSSL.PSelectedOption; 
                if (chkLogin.Checked)
                {
                    if (chkUseSendersCreds.Checked)
                    {
                        moCurrSmtpRelay.P_DoLogin = oclSmtpRelay.DoLogin.WithSendersCreds; // update flag for sender's user and password credentials
                    }
                    else moCurrSmtpRelay.P_DoLogin = oclSmtpRelay.DoLogin.Single;
                }
                else moCurrSmtpRelay.P_DoLogin = oclSmtpRelay.DoLogin.No;
                moCurrSmtpRelay.P_Login = txtUsername.Text;
                moCurrSmtpRelay.P_Pwd = uctlPassword.txtPassword.Text;

                if (fNewObject) 
                {
                    datagridSmtpRelaysDataSource.Add(moCurrSmtpRelay);
                    // The new row is last in the grid, so selecting it makes it the current relay
                    // for later edits and enables Delete.
                    dgridSmtpRelays.Rows[dgridSmtpRelays.Rows.Count - 1].Selected = true;  
                }
                else
                {
                    // An existing object was changed in place, so the grid is only redrawn to show
                    // the new values.
                    dgridSmtpRelays.Refresh();
                }
                SetDirtyState(false);
                mfDataSourceModified = true;
            }
        }

        /// <summary>
        /// While dirty, only Save and Cancel are available; the grid and New are disabled so the
        /// user cannot leave an entry with unsaved changes. Ignored while controls are being filled
        /// by code.
        /// </summary>
        private void SetDirtyState(bool fDirty)
        {
            if (mfFillControlInProgress) return;
            mfDirty = fDirty;
            cmdUpdate.Enabled = fDirty;
            cmdCancel.Enabled = fDirty;
            cmdAdd.Enabled = !fDirty;
            dgridSmtpRelays.Enabled = !fDirty;
        }

        private void SetDirtySate_call(object sender, EventArgs e)
        {
            SetDirtyState(true);
        }

        /// <summary>
        /// For a new entry the controls are reset to defaults. For an existing one, its row is
        /// deselected and reselected so SelectionChanged reloads the stored values over the edits.
        /// </summary>
        private void cmdCancel_Click(object sender, EventArgs e)
        {
            SetDirtyState(false);
            if (moCurrSmtpRelay == null)
            {
                FillControls(null);
                dgridSmtpRelays.ClearSelection();
            }
            else
            {
                DataGridViewRow row = dgridSmtpRelays.SelectedRows[0];
                dgridSmtpRelays.ClearSelection();
                row.Selected = true;
            }
        }

        /// <summary>
        /// A pending edit triggers a Yes/No/Cancel prompt defaulting to Cancel: Cancel keeps the
        /// form open, Yes saves if validation passes or else keeps it open, and No drops the edit.
        /// </summary>
        private void frmSmtpRelays_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing || mfCloseClicked)
            {
                if (mfDirty)
                {
                    switch (MessageBox.Show(PmgResources.Properties.Resources.SMTPRELAY_UpdateBeforeClose, Text, MessageBoxButtons.YesNoCancel, 
                           MessageBoxIcon.Question, MessageBoxDefaultButton.Button3))
                    {
                        case DialogResult.Cancel:
                            e.Cancel = true;
                            break;
                        case DialogResult.Yes:
                            if (ValidateCurrProps()) cmdUpdate_Click(null, null);
                            else e.Cancel = true;
                            break;
                    }
                    if (mfDataSourceModified)
                    {
                        moSmtpRelays.PList = new List<oclSmtpRelay>(datagridSmtpRelaysDataSource);
                    }
                    
                }
            }
            if (mfDataSourceModified) 
            {
                moSmtpRelays.PList = new List<oclSmtpRelay>(datagridSmtpRelaysDataSource);
            }
            // Overrides the Close button's OK result, so the caller sees OK only if the list
            // actually changed.
            DialogResult = mfDataSourceModified ? DialogResult.OK : DialogResult.Cancel;
        }

        private void cmdClose_Click(object sender, EventArgs e)
        {
            mfCloseClicked = true;
        }

        private void cmdDelete_Click(object sender, EventArgs e)
        {
            // The question defaults to No; on Yes the selected row's relay is removed and the
            // controls return to a blank new entry.
            if (MessageBox.Show(string.Format(PmgResources.Properties.Resources.SMTPRELAY_DeleteConfirm, moCurrSmtpRelay.P_Domain), Text, MessageBoxButtons.YesNo,
                MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
            {
                datagridSmtpRelaysDataSource.Remove((oclSmtpRelay) dgridSmtpRelays.SelectedRows[0].DataBoundItem);
                dgridSmtpRelays.ClearSelection();
                FillControls(null);
                mfDataSourceModified = true;
            }
        }

        /// <summary>
        /// The SSL control suggests a port when the SSL option changes. Writing it to the text box
        /// raises txtPort_TextChanged, which marks the entry dirty and passes the port back to the
        /// control.
        /// </summary>
        private void uctlSSL_Change_Port(object sender, EventArgs e)
        {
            Lannetra.Config.uctlSSL.oclEventArgsPortChange eEvent = (Lannetra.Config.uctlSSL.oclEventArgsPortChange) (object) e;
            txtPort.Text = eEvent.NewPort.ToString();
        }

        /// <summary>
        /// Keeps the SSL control aware of the typed port; invalid text reaches it as zero.
        /// </summary>
        private void txtPort_TextChanged(object sender, EventArgs e)
        {
            SetDirtyState(true);
            uctlSSL.PCurrentPort = oclUtilC.ZeroForInvalid(txtPort.Text);
        }

        /// <summary>
        /// Needs a server name and, for single-login relays, a username and password. The port, SSL
        /// option and login flag are read straight from the controls, whether or not they are
        /// saved.
        /// </summary>
        private void cmdTryConnection_Click(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(txtServer.Text) && ValidateAuthOptions())
            {
                Lannetra.Config.Utility.frmTryConnection fTryConn = new Lannetra.Config.Utility.frmTryConnection(this);
                fTryConn.MCheckStmpConnection(mstrEHLO, txtServer.Text, oclUtilC.ZeroForInvalid(txtPort.Text), uctlSSL.PSelectedOption, 
                    chkLogin.Checked, txtUsername.Text, uctlPassword.txtPassword.Text, moOptions, false, string.Empty);
            }
        }

        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            GroupBox groupbox = sender as GroupBox;
            if (groupbox != null)
            {
                oclUtilC.DrawGroupBox(BackColor, groupbox, e.Graphics, Color.Black, Color.Black);
            }
        }

        /// <summary>
        /// Packs the greeting name, server, port and SSL option currently shown into the parameter
        /// object used by the credentials check.
        /// </summary>
        private uctlOutgoing.oclCurrentParms SetCurrentParms()
        {
            return new uctlOutgoing.oclCurrentParms()
            {
                P_strHelo = mstrEHLO,
                P_strSendTo = txtServer.Text,
                P_SmtpPort = oclUtilC.ZeroForInvalid(txtPort.Text),
                P_SslOption = uctlSSL.PSelectedOption
            };
        }

        /// <summary>
        /// Opens a modal check of the recipient addresses for the typed domain, using the
        /// connection settings currently in the controls.
        /// </summary>
        private void cmdCheckCredsAvail_Click(object sender, EventArgs e)
        {
            oclSmtpAddresses oSmtpAddresses = new oclSmtpAddresses(moRecipients, null, true);
            frmCheckSmtpLogins fCheckSmtpLogins = new frmCheckSmtpLogins(moOptions, oSmtpAddresses, txtDomain.Text, SetCurrentParms());
            fCheckSmtpLogins.Icon = Icon;
            fCheckSmtpLogins.M_DisplayConfig();
            fCheckSmtpLogins.ShowDialog(this);
        }
    }
}
