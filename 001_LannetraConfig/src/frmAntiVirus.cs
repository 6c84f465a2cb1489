/*
 * Edits the rule set's virus check settings. The constructor builds the controls, fills both
 * forward combos and copies the settings in through M_DisplayConfig, which ends by clearing the
 * dirty state. Any edit marks the form dirty, which enables Save and turns Close into Cancel.
 * UpdateProps validates only when the mode is not Never, then writes every field back and sets
 * DialogResult to OK. Closing a dirty, unsaved form goes through the base form's save prompt, and
 * a failed validation keeps the form open.
 */
namespace Lannetra.Config
{
    using System;
    using System.Drawing;
    using System.IO;
    using System.Windows.Forms;
    using TalneFen;
    using RS = PmgResources.Properties.Resources;

    /// <summary>
    /// Form for the virus check settings (PRules.PVirusCheck): the folder the scanner watches,
    /// the file extension and size limit, and what to do with an infected message.
    /// OK means the settings were changed.
    /// </summary>
    public class frmAntiVirus : frmProp
    {
        private oclVirusCheck moVirusCheck;
        private oclConfig moConfig;
        private bool mfDirty, mfSaveClicked;

        /// <summary>
        /// Index i holds the button for oclVirusCheck.DoIt value i. Both directions cast between
        /// index and enum, so the button order is the enum order.
        /// </summary>
        private RadioButton[] marrDoIt = new RadioButton[3];
        private TextBox txtFolder, txtFileExt;
        private uctlSizelimit uctlSizelimit;
        private CheckBox chkSetErrFlag, chkNotifyRecips;
        private ComboBox cmbFwdTo, cmbFwdWhat;
        private Button cmdSave, cmdCancel;
        private HelpProvider helpProvider = new HelpProvider();

        public frmAntiVirus(oclPmgConfig oPmgConfig)
            : base()
        {
            moConfig = oPmgConfig.PConfig;
            moVirusCheck = oPmgConfig.PRules.PVirusCheck;
            InitializeComponent();

            FillRecipientCombo(cmbFwdTo, oPmgConfig.PRecipients, true);
            FillWhatToSend(cmbFwdWhat, null, true);
            // Without this licence every control except Cancel is disabled, so the settings can be
            // viewed but not saved.
            if (!oPmgConfig.PLicensePmg.P_AllowVCheck)
            {
                foreach (Control c in Controls) c.Enabled = c == cmdCancel;
            }
            moConfig.SetHelpProvider(helpProvider, this, Utility.oclHelpIDs.Hlp_VCheck);
            M_DisplayConfig();
        }

        private void M_DisplayConfig()
        {
            // Starts as Cancel, so closing without a save reports no change.
            DialogResult = DialogResult.Cancel;
            marrDoIt[(int)moVirusCheck.PDoVCheck].Checked = true;
            txtFolder.Text = moVirusCheck.PstrVCheckInFolder;
            txtFileExt.Text = moVirusCheck.PstrFileExt;
            uctlSizelimit.PValue = moVirusCheck.PintSizeLimit_kB;
            chkSetErrFlag.Checked = moVirusCheck.PfSetErrFlag;
            chkNotifyRecips.Checked = moVirusCheck.PfIntendedNotify;
            // Index 0 is the fallback when no forward address is stored.
            cmbFwdTo.SelectedIndex = 0;
            if (moVirusCheck.PFwdInfectedTo != null)
                cmbFwdTo.Text = moVirusCheck.PFwdInfectedTo.PSmtpAddress;
            // If no entry matches the stored value, SelectedItem is not changed here.
            foreach (CListWhatToSend o in cmbFwdWhat.Items)
                if (o.PWhatToSend == moVirusCheck.PFwdInfectedWhat) cmbFwdWhat.SelectedItem = o;
            // Filling the controls raises their change events and marks the form dirty, so this
            // reset has to stay last.
            SetDirtyState(false);
        }

        private bool UpdateProps()
        {
            oclVirusCheck.DoIt doIt = oclVirusCheck.DoIt.Never;
            // With no button checked, the mode stays Never.
            for (int i = 0; i < marrDoIt.Length; i++)
                if (marrDoIt[i].Checked) doIt = (oclVirusCheck.DoIt)i;

            string strReason;
            // The scanner must watch an existing folder in which the gateway may write and delete.
            if (doIt != oclVirusCheck.DoIt.Never)
            {
                // The checks stop at the first failure and focus that control. With Never chosen
                // nothing is checked, so an empty folder can be saved.
                if (!Directory.Exists(txtFolder.Text))
                    return Refuse(string.Format("The folder \"{0}\" does not exist.", txtFolder.Text), txtFolder);
                if (!oclVirusCheck.M_CheckRwPermsInFolder(moConfig, txtFolder.Text, out strReason))
                    return Refuse(strReason, txtFolder);
                if (txtFileExt.Text.Trim().Length == 0)
                    return Refuse("A file extension is needed.", txtFileExt);
                if (!uctlSizelimit.PIsValid)
                    return Refuse(RS.UCTLSIZELIMIT_InvalidOrMissing, uctlSizelimit);
            }

            moVirusCheck.PDoVCheck = doIt;
            moVirusCheck.PstrVCheckInFolder = txtFolder.Text.Trim();
            // Leading dots are dropped, so ".eml" is stored as "eml".
            moVirusCheck.PstrFileExt = txtFileExt.Text.Trim().TrimStart('.');
            // An empty or invalid size box (-1) stores the default. With Never chosen the box was
            // not checked, so this is where a blank is replaced.
            moVirusCheck.PintSizeLimit_kB = uctlSizelimit.PValue < 0 ? oclVirusCheck.DEFAULT_VCheck_SizeLimit_kB : uctlSizelimit.PValue;
            moVirusCheck.PfSetErrFlag = chkSetErrFlag.Checked;
            moVirusCheck.PfIntendedNotify = chkNotifyRecips.Checked;
            // No selected entry clears the forward address.
            moVirusCheck.PFwdInfectedTo = cmbFwdTo.SelectedItem == null ? null : ((CListRecip)cmbFwdTo.SelectedItem).PRecipient;
            if (cmbFwdWhat.SelectedItem != null)
                moVirusCheck.PFwdInfectedWhat = ((CListWhatToSend)cmbFwdWhat.SelectedItem).PWhatToSend;
            mfSaveClicked = true; DialogResult = DialogResult.OK;     // under Mono this closes the modal form at once, so FormClosing must see the save
            return true;
        }

        private bool Refuse(string strMsg, Control ctl)
        {
            // Focus is set before the message box, so that control is active once the box closes.
            ctl.Focus();
            MessageBox.Show(this, strMsg, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            return false;
        }

        private void SetDirtyState(bool fDirty)
        {
            mfDirty = fDirty;
            cmdSave.Enabled = fDirty;
            // Save is enabled only while there are unsaved edits, and the other button then reads
            // Cancel instead of Close.
            cmdCancel.Text = fDirty ? RS.GEN_Cancel : RS.GEN_Close;
        }

        private void SetDirtySate_call(object sender, EventArgs e)
        {
            SetDirtyState(true);
        }

        private void cmdSave_Click(object sender, EventArgs e)
        {
            if (UpdateProps())
            {
                // This keeps FormClosing from offering to save again.
                mfSaveClicked = true;
                Close();
            }
        }

        private void frmAntiVirus_FormClosing(object sender, FormClosingEventArgs e)
        {
            // When the base form's MCancelCloseAnyway returns true, this handler does nothing
            // further.
            if (MCancelCloseAnyway(mfDirty, Text, e)) return;
            // Only a user close of a dirty, unsaved form offers to save. If MTrySaveBeforeClose
            // returns true and UpdateProps refuses the input, the close is cancelled so the user
            // can correct it.
            if (mfDirty && !mfSaveClicked && e.CloseReason == CloseReason.UserClosing && MTrySaveBeforeClose(Text, RS.RULE_Update, e) && !UpdateProps())
                e.Cancel = true;
        }

        private void cmdBrowse_Click(object sender, EventArgs e)
        {
            // The browser opens at the current folder text, and cancelling it leaves the text as
            // it was.
            using (FolderBrowserDialog dlg = new FolderBrowserDialog { SelectedPath = txtFolder.Text })
                if (dlg.ShowDialog(this) == DialogResult.OK) txtFolder.Text = dlg.SelectedPath;
        }

        /// <summary>
        /// Every input is wired to SetDirtySate_call, so any edit enables Save. The captions of the
        /// three mode buttons follow the DoIt order that marrDoIt relies on.
        /// </summary>
        private void InitializeComponent()
        {
            Text = "Virus check";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(470, 360);

            GroupBox groupDoIt = new GroupBox { Text = "Check incoming messages for viruses", Location = new Point(12, 8), Size = new Size(446, 96) };
            string[] aDoIt = { "Never", "Only messages marked for a check", "Always" };
            for (int i = 0; i < marrDoIt.Length; i++)
            {
                marrDoIt[i] = new RadioButton { Text = aDoIt[i], Location = new Point(12, 20 + 24 * i), AutoSize = true };
                marrDoIt[i].CheckedChanged += SetDirtySate_call;
                groupDoIt.Controls.Add(marrDoIt[i]);
            }

            Label lbFolder = new Label { Text = "Folder watched by the virus scanner:", Location = new Point(12, 114), AutoSize = true };
            txtFolder = new TextBox { Location = new Point(12, 134), Width = 360 };
            Button cmdBrowse = new Button { Text = "...", Location = new Point(380, 133), Width = 40 };
            cmdBrowse.Click += cmdBrowse_Click;
            Label lbFileExt = new Label { Text = "File extension:", Location = new Point(12, 168), AutoSize = true };
            txtFileExt = new TextBox { Location = new Point(150, 165), Width = 80 };
            Label lbSize = new Label { Text = "Check messages up to:", Location = new Point(12, 196), AutoSize = true };
            uctlSizelimit = new uctlSizelimit { Location = new Point(150, 193), Width = 120, PUnit = "kB" };
            chkSetErrFlag = new CheckBox { Text = "Flag the session log as failed when a virus is found", Location = new Point(12, 222), AutoSize = true };
            chkNotifyRecips = new CheckBox { Text = "Notify the intended recipients", Location = new Point(12, 246), AutoSize = true };
            Label lbFwd = new Label { Text = "Forward infected messages to:", Location = new Point(12, 276), AutoSize = true };
            cmbFwdTo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Location = new Point(12, 294), Width = 250 };
            cmbFwdWhat = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Location = new Point(270, 294), Width = 188 };
            cmdSave = new Button { Text = RS.GEN_Save, Location = new Point(302, 326) };
            cmdCancel = new Button { Text = RS.GEN_Close, Location = new Point(383, 326), DialogResult = DialogResult.Cancel };
            cmdSave.Click += cmdSave_Click;
            cmdCancel.Click += cmdCancel_Click;
            foreach (Control c in new Control[] { txtFolder, txtFileExt, cmbFwdTo, cmbFwdWhat })
                c.TextChanged += SetDirtySate_call;
            foreach (CheckBox c in new[] { chkSetErrFlag, chkNotifyRecips })
                c.CheckedChanged += SetDirtySate_call;
            uctlSizelimit.Value_Changed += SetDirtySate_call;

            Controls.AddRange(new Control[] { groupDoIt, lbFolder, txtFolder, cmdBrowse, lbFileExt, txtFileExt, lbSize, uctlSizelimit,
                chkSetErrFlag, chkNotifyRecips, lbFwd, cmbFwdTo, cmbFwdWhat, cmdSave, cmdCancel });
            FormClosing += frmAntiVirus_FormClosing;
            Shown += (s, e) => { if (Owner != null) Icon = Owner.Icon; };
        }
    }
}
