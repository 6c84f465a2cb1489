/*
 * Shows the config's rule list in a grid and lets the user add, edit, delete and reorder rules,
 * and open the anti-spam, anti-virus and content-check windows. Each list change is made directly
 * on moLannetraConfig.PRules.PList. The grid is then rebound to a new BindingList over that list,
 * and EnableMoveUpDown re-evaluates the move buttons. Two dirty flags, one for the rule list and
 * one for the anti-spam/anti-virus dialogs, raise SettingsChanged when set and together form the
 * result of M_Commit. Grid keys reuse the button handlers, and the grid has no data until
 * M_DisplayConfig binds it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using TalneFen;
using Lannetra.Config.Utility;
using PmgResources;

namespace Lannetra.Config
{
    public partial class uctlRules : uctlConfig
    {
        /// <summary>
        /// Raised with a null sender each time SetDirtyList or SetDirty is called with true.
        /// </summary>
        public event EventHandler SettingsChanged;
        //columns
        private const string COLUMN_Enabled = "COLEnabled";
        /// <summary>
        /// These match the Name of the designer's columns, so the Columns[...] lookups in
        /// M_DisplayConfig find them.
        /// </summary>
        private const string COLUMN_Name = "COLName";
        private const string COLUMN_Type = "COLType";
        /// <summary>
        /// Column selector attached to the grid in the constructor, limited to 200 high and 110
        /// wide.
        /// </summary>
        private oclDataGridViewColumnSelector mcs;
        private oclPmgConfig moLannetraConfig;
        /// <summary>
        /// Set by add, edit, delete and move of rules.
        /// </summary>
        private bool mfListDirty = false;
        /// <summary>
        /// Set only when the anti-spam or anti-virus dialog closes with OK.
        /// </summary>
        private bool mfDirty = false;

        public uctlRules(oclPmgConfig oLannetraConfig)
        {
            InitializeComponent();

            moLannetraConfig = oLannetraConfig;
            // Keeps the grid to its three designer columns instead of one per rule property.
            dgridRules.AutoGenerateColumns = false;
            mcs = new oclDataGridViewColumnSelector(dgridRules);
            mcs.MaxHeight = 200;
            mcs.Width = 110;
            this.lbListHelp.Text = PmgResources.Properties.Resources.GEN_ListHelp;
            this.cmdDelete.Text = PmgResources.Properties.Resources.GEN_Delete;
            this.cmdEdit.Text = PmgResources.Properties.Resources.GEN_ViewEdit;
            this.cmdNew.Text = PmgResources.Properties.Resources.GEN_New_F;
        }

        public override void M_DisplayConfig()
        {
            // Replaces the property names set in the designer with the ones the rule objects are
            // bound by.
            dgridRules.Columns[COLUMN_Enabled].DataPropertyName = "PfEnabled";
            dgridRules.Columns[COLUMN_Name].DataPropertyName = "PstrDisplayName";
            dgridRules.Columns[COLUMN_Type].DataPropertyName = "PstrFunction";
            dgridRules.DataSource = new BindingList<oclRule>(moLannetraConfig.PRules.PList);

            EnableMoveUpDown();

            // When rules are not licensed, the grid is disabled, which also stops its key
            // shortcuts, and the alert label is brought over it.
            bool fAllow = moLannetraConfig.PLicensePmg.P_AllowRules;
            dgridRules.Enabled = fAllow;

            if (!fAllow)
            {
                dgridRules.ClearSelection();
                lbNotAllowed.BringToFront();
                lbNotAllowed.Visible = true;
                lbNotAllowed.BackColor = frmConfigMain.COLOR_Alert;
            }
            cmdDelete.Enabled = fAllow;
            cmdNew.Enabled = fAllow;
            cmdEdit.Enabled = fAllow;
        }

        public override bool M_Commit()
        {
            // Only reports whether anything changed since construction; nothing is written here.
            return mfListDirty || mfDirty;
        }

        #region Rule Management

        private void RuleEdit(oclRule oSelectedRule)
        {
            // A null rule, for example from an empty selection, is ignored.
            if (oSelectedRule != null)
            {
                frmPropsRule frm = new frmPropsRule(oSelectedRule, moLannetraConfig);
                if (frm.ShowDialog(this) == DialogResult.OK)
                {
                    // Only repaints, since no rule is added or moved, so the current selection is
                    // kept.
                    dgridRules.Refresh();
                    SetDirtyList(true);
                }
            }
        }

        /// <summary>
        /// Passing false clears the flag without raising the event.
        /// </summary>
        private void SetDirtyList(bool fDirty)
        {
            mfListDirty = fDirty;
            if (fDirty && SettingsChanged != null)
            {
                SettingsChanged(null, new EventArgs());
            }
        }

        private void SetDirty(bool fDirty)
        {
            mfDirty = fDirty;
            if (fDirty && SettingsChanged != null)
            {
                SettingsChanged(null, new EventArgs());
            }
        }

        #endregion Rule Management

        #region Grid Events

        private void cmdEdit_click(object sender, EventArgs e)
        {
            // With MultiSelect off, at most one row can be selected, so SelectedRows[0] is the
            // only selection.
            if (dgridRules.SelectedRows.Count > 0)
            {
                oclRule oSelectedRule = (oclRule)dgridRules.SelectedRows[0].DataBoundItem;
                RuleEdit(oSelectedRule);
            }
        }

        private void cmdNew_click(object sender, EventArgs e)
        {
            frmPropsRule frm = new frmPropsRule(null, moLannetraConfig);
            if (frm.ShowDialog(this) == DialogResult.OK)
            {
                // With three rules, a new Intercept rule is appended at index 3 and row 3 is
                // selected; any other function goes to index 0 and row 0 is selected.
                if (frm.PRule.PFunction == oclRule.RuleFunction.Intercept)
                {
                    moLannetraConfig.PRules.PList.Add(frm.PRule);
                    dgridRules.DataSource = new BindingList<oclRule>(moLannetraConfig.PRules.PList);
                    // Setting CurrentCell too moves the keyboard focus row, not just the
                    // highlight.
                    dgridRules.Rows[dgridRules.RowCount - 1].Selected = true;
                    dgridRules.CurrentCell = dgridRules.Rows[dgridRules.RowCount - 1].Cells[0];
                }
                else //insert before all ACTION rules
                {
                    moLannetraConfig.PRules.PList.Insert(0, frm.PRule);
                    dgridRules.DataSource = new BindingList<oclRule>(moLannetraConfig.PRules.PList);
                    dgridRules.Rows[0].Selected = true;
                    dgridRules.CurrentCell = dgridRules.Rows[0].Cells[0];
                }
                // Called after rebinding so the buttons match the new row count and selection.
                EnableMoveUpDown();
                SetDirtyList(true);
            }
        }

        private void dgridRules_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // RowIndex is -1 for a header double-click, which opens nothing.
            if (e.RowIndex >= 0)
            {
                oclRule oSelectedRule = (oclRule)dgridRules.Rows[e.RowIndex].DataBoundItem;
                RuleEdit(oSelectedRule);
            }
        }

        private void cmdMoveUp_Click(object sender, EventArgs e)
        {
            int index = dgridRules.SelectedRows[0].Index;
            // Up is allowed only below the first row; for example, index 2 reverses elements 1 and
            // 2, which swaps them, and row 1 is selected.
            if (dgridRules.SelectedRows.Count > 0 && index > 0)
            {
                List<oclRule> list = moLannetraConfig.PRules.PList;     // the rules in the order shown, so the move is saved
                list.Reverse(dgridRules.SelectedRows[0].Index - 1, 2);
                dgridRules.DataSource = new BindingList<oclRule>(list);
                dgridRules.Rows[index - 1].Selected = true;
                dgridRules.CurrentCell = dgridRules.Rows[index - 1].Cells[0];
                SetDirtyList(true);
                EnableMoveUpDown();
            }
        }

        private void cmdMoveDown_Click(object sender, EventArgs e)
        {
            int index = dgridRules.SelectedRows[0].Index;
            // Down is allowed only above the last row; for example, index 0 of three reverses
            // elements 0 and 1, and row 1 is selected.
            if (dgridRules.SelectedRows.Count > 0 && index < dgridRules.RowCount - 1)
            {
                List<oclRule> list = moLannetraConfig.PRules.PList;     // the rules in the order shown, so the move is saved
                list.Reverse(dgridRules.SelectedRows[0].Index, 2);
                dgridRules.DataSource = new BindingList<oclRule>(list);
                dgridRules.Rows[index + 1].Selected = true;
                dgridRules.CurrentCell = dgridRules.Rows[index + 1].Cells[0];
                SetDirtyList(true);
                EnableMoveUpDown();
            }
        }

        private void EnableMoveUpDown()
        {
            // Both buttons are off without the licence, with zero or one rule, or with nothing
            // selected.
            if (!moLannetraConfig.PLicensePmg.P_AllowRules || dgridRules.RowCount <= 1 || dgridRules.SelectedRows.Count == 0)
            {
                cmdMoveUp.Enabled = false;
                cmdMoveDown.Enabled = false;
            }
            else
            {
                // With three rows, selecting row 0 enables only Down, row 2 only Up, and row 1
                // both.
                cmdMoveUp.Enabled = dgridRules.SelectedRows[0].Index > 0;
                cmdMoveDown.Enabled = dgridRules.SelectedRows[0].Index < dgridRules.RowCount - 1;
            }
        }

        private void cmdDelete_Click(object sender, EventArgs e)
        {
            if (dgridRules.SelectedRows.Count > 0)
            {
                if (dgridRules.SelectedRows[0] != null)
                {
                    oclRule oDeleteRule = (oclRule)dgridRules.SelectedRows[0].DataBoundItem;

                    // Button2 is the default, so Enter on the message box cancels the delete.
                    if (MessageBox.Show(this, PmgResources.Properties.Resources.RULE_Delete, this.Parent.Text,
                                MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.OK)
                    {
                        // The rule bound to the selected row is read again through pSelectedRule
                        // and removed from the config list.
                        moLannetraConfig.PRules.PList.Remove(pSelectedRule);
                        dgridRules.DataSource = new BindingList<oclRule>(moLannetraConfig.PRules.PList);
                        SetDirtyList(true);
                        EnableMoveUpDown();
                    }
                }
            }
        }

        /// <summary>
        /// Bound rule of the selected row, or null when nothing is selected.
        /// </summary>
        private oclRule pSelectedRule
        {
            get
            {
                if (dgridRules.SelectedRows.Count > 0)
                {
                    return (oclRule)dgridRules.SelectedRows[0].DataBoundItem;
                }
                return null;
            }
        }
        private void dgridRules_SelectionChanged(object sender, EventArgs e)
        {
            // Keeps the move buttons in step with every selection change, including those caused
            // by rebinding.
            EnableMoveUpDown();
        }

        #endregion Grid Events

        private void dgridRules_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter edits, Insert adds, and Delete removes, each through the same handler as its
            // button, with null arguments.
            switch (e.KeyCode)
            {
                case Keys.Return:
                    cmdEdit_click(null, null);
                    e.Handled = true;
                    break;

                case Keys.Insert:
                    cmdNew_click(null, null);
                    e.Handled = true;
                    break;

                case Keys.Delete:
                    cmdDelete_Click(null, null);
                    e.Handled = true;
                    break;

                case Keys.Up:
                    // Ctrl or Shift with Up moves the rule only when the button is enabled; a
                    // plain arrow falls through and moves the selection as usual.
                    if (cmdMoveUp.Enabled && (e.Modifiers == Keys.Control || e.Modifiers == Keys.Shift))  //added shift for laptops
                    {
                        e.Handled = true;
                        cmdMoveUp_Click(null, null);
                    }
                    break;

                case Keys.Down:
                    if (cmdMoveDown.Enabled && (e.Modifiers == Keys.Control || e.Modifiers == Keys.Shift))  //added shift for laptops
                    {
                        e.Handled = true;
                        cmdMoveDown_Click(null, null);
                    }
                    break;

                default:
                    break;
            }
        }

        private void cmdSpamDetection_Click(object sender, EventArgs e)
        {
            frmAntiSpam frm = new frmAntiSpam(moLannetraConfig);
            if (frm.ShowDialog(this.FindForm()) == DialogResult.OK)
            {
                SetDirty(true);
            }
        }

        private void cmdVirusCheck_Click(object sender, EventArgs e)
        {
            frmAntiVirus frm = new frmAntiVirus(moLannetraConfig);
            if (frm.ShowDialog(this.FindForm()) == DialogResult.OK)
            {
                SetDirty(true);
            }
        }

        private void dgridRules_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            switch (e.KeyCode)
            {
                case Keys.Up:
                    // Marking the key as an input key makes the grid deliver this combination to
                    // dgridRules_KeyDown.
                    if (cmdMoveUp.Enabled && (e.Modifiers == Keys.Control || e.Modifiers == Keys.Shift))  //added shift for laptops
                    {
                        e.IsInputKey = true; //allows key to be passed to the form if needed
                    }
                    break;

                case Keys.Down:
                    if (cmdMoveDown.Enabled && (e.Modifiers == Keys.Control || e.Modifiers == Keys.Shift))  //added shift for laptops
                    {
                        e.IsInputKey = true;  //allows key to be passed to the form if needed
                    }
                    break;

                default:
                    break;
            }
        }

        private void cmdTryContentCheck_Click(object sender, EventArgs e)
        {
            // The cast requires the control to be hosted in frmConfigMain, which keeps the single
            // content-check window.
            frmConfigMain frmCreating = (frmConfigMain)this.FindForm();
            frmTryContentCheck frm = frmCreating.PfrmTryContentCheck;

            //if the form doesn't exist, create and open a new form
            if (frm == null)
            {
                // Stored on the main form, so a later click reuses this window instead of opening
                // another.
                frm = new frmTryContentCheck(moLannetraConfig);
                frmCreating.PfrmTryContentCheck = frm;
                frm.Show(this.FindForm());
            }
            else //else display already existing form
            {
                // Any exception while restoring or focusing the existing window is ignored.
                try
                {
                    if (frm.WindowState == FormWindowState.Minimized) frm.WindowState = FormWindowState.Normal;
                    frm.Focus();
                }
                catch (Exception) { }
            }
        }
    }
}
