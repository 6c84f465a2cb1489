/*
 * Shows the POP3 accounts of a shared oclPmgConfig in a read-only grid and lets the user add, edit
 * and delete them through dialogs; additions and removals go straight into the config's account
 * list, and M_Commit only reports whether anything changed. M_DisplayConfig must run before the
 * other methods. It binds the grid, restores the saved sort and assigns mSortBy, which SortList
 * and the add and delete handlers use. Sorting rebinds the grid to a sorted copy of the current
 * rows, while each column's direction is kept in sortOrderLD and flips on each header click.
 * Before an account is removed, its references are cleared from recipients and rules, and the
 * license count decides whether New is enabled.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using Lannetra.Config;

using TalneFen;
using GenUtilB;
using UtilForms;
using PmgResources.Properties;


namespace Lannetra.Config
{
    /// <summary>
    /// User control to configure the POP3 accounts list.
    /// </summary>
    public partial class uctlPop3Accounts : uctlConfig
    {
        /// <summary>
        /// Event invoked when the current user control config changes.
        /// </summary>
        public event EventHandler SettingsChanged;
		/// <summary>
		/// Event invoked when the list of recipients change.
		/// </summary>
		public event EventHandler RecipientsChanged;

        //===================================================================
        #region Constants

        private const string COLUMN_Server = "COLServer";
        /// <summary>
        /// These match the column Names set in InitializeComponent, because SortList compares the
        /// clicked column's Name against them and indexes Columns by them.
        /// </summary>
        private const string COLUMN_Username = "COLUsername";
        private const string COLUMN_Comment = "COLComment";

        #endregion

        //===================================================================
        //===================================================================
        #region Initialize

        private oclDataGridViewColumnSelector mcs;

        /// <summary>
        /// The caller's configuration object, read and changed in place by the handlers.
        /// </summary>
        private oclPmgConfig moLannetraConfig;
        /// <summary>
        /// Set only through SetDirtyList and never reset here, so once any change happens M_Commit
        /// keeps returning true.
        /// </summary>
        private bool mfPop3AccountListDirty;
        private bool mfDirtyRecipients;
        /// <summary>
        /// Captured in the constructor and used by RowPrePaint to paint rows of enabled accounts.
        /// </summary>
        private Color dgridForeColorDefault;
        /// <summary>
        /// Stays null until M_DisplayConfig assigns it, and SortList and the add and delete
        /// handlers dereference it.
        /// </summary>
        private oclSortBy mSortBy;
        /// <summary>
        /// Maps a column name to its current SortOrder, with one entry per column that has been
        /// clicked or restored.
        /// </summary>
        private ListDictionary sortOrderLD = new ListDictionary();

        /// <summary>
        /// Constructor.
        /// </summary>
        public uctlPop3Accounts(oclPmgConfig oLannetraConfig)
        {
            
            moLannetraConfig = oLannetraConfig;

            InitializeComponent();

            // Only the three designer columns are shown, each bound through its DataPropertyName.
            this.dgridPop3Accounts.AutoGenerateColumns=false;

            // Read after InitializeComponent, so it holds the designer's cell color rather than a
            // control default.
            this.dgridForeColorDefault = this.dgridPop3Accounts.DefaultCellStyle.ForeColor;

            this.mcs = new oclDataGridViewColumnSelector(this.dgridPop3Accounts);
            this.mcs.MaxHeight = 200;
            this.mcs.Width = 110;

            // Textes des boutons
            this.cmdDelete.Text = Resources.GEN_Delete;
            this.cmdEdit.Text = Resources.GEN_ViewEdit;
            this.cmdNew.Text = Resources.GEN_New_N;
            this.lbListHelp.Text = Resources.GEN_ListHelp;

            this.COLUsername.HeaderText = Resources.GEN_Username;
        }

        /// <summary>
        /// Toggles and returns the direction for a column. Example: the first click on COLServer
        /// stores Ascending, a second flips it to Descending and a third back to Ascending.
        /// </summary>
        private SortOrder SetOrderDirection(string column)
        {
            if (this.sortOrderLD.Contains(column))
            {
                this.sortOrderLD[column] = (SortOrder)this.sortOrderLD[column] == SortOrder.Ascending ? SortOrder.Descending : SortOrder.Ascending;
            }
            else
            {
                this.sortOrderLD.Add(column, SortOrder.Ascending);
            }
            return (SortOrder)this.sortOrderLD[column];
        }
        /// <summary>
        /// Calls the toggling overload only to make sure the key exists, then overwrites it. This
        /// way the next header click flips from the restored direction.
        /// </summary>
        private void SetOrderDirection(string column, SortOrder sortOrder)
        {
            SetOrderDirection(column);
            this.sortOrderLD[column] = sortOrder;
        }
        /// <summary>
        /// Reads the direction without toggling it, and stores Ascending for a column not seen
        /// before.
        /// </summary>
        private SortOrder GetOrderDirection(string column)
        {
            if (!this.sortOrderLD.Contains(column))
            {
                this.sortOrderLD.Add(column, SortOrder.Ascending);
            }
            return (SortOrder)this.sortOrderLD[column];
        }


        /// <summary>
        /// Tri de la liste selon la colonne demandée.
        /// </summary>
        /// <param name="strColumnName">Colonne au nom de strColumnName</param>
        /// <param name="sortOrder">Order</param>
        private void SortList(string strColumnName, SortOrder sortOrder)
        {
            // An unknown column name leaves cs null, so nothing is sorted and mSortBy stays
            // unchanged.
            oclPop3AccountSorter cs = null;
            if (strColumnName == COLUMN_Server)
            {
                cs = new oclPop3AccountSorter(oclPop3AccountSorter.SortField.Pop3Server, sortOrder);
            }
            else if (strColumnName == COLUMN_Username)
            {
                cs = new oclPop3AccountSorter(oclPop3AccountSorter.SortField.Pop3UserName, sortOrder);
            }
            else if (strColumnName == COLUMN_Comment)
            {
                cs = new oclPop3AccountSorter(oclPop3AccountSorter.SortField.Comment, sortOrder);
            }

            if (cs != null)
            {
                // Copies the bound rows into a new List and sorts that copy, so the sort never
                // reorders the config's own list; the grid is then rebound to the sorted copy.
                List<oclPop3Account> listOfSortValues = new List<oclPop3Account>((dgridPop3Accounts.DataSource) as BindingList<oclPop3Account>);
                listOfSortValues.Sort(cs);
                dgridPop3Accounts.DataSource = new BindingList<oclPop3Account>(listOfSortValues);

                //sorting the icon
                foreach (DataGridViewColumn r in this.dgridPop3Accounts.Columns)
                {
                    // Clears every glyph so only the sorted column shows an arrow.
                    r.HeaderCell.SortGlyphDirection = SortOrder.None;
                }
                this.dgridPop3Accounts.Columns[strColumnName].HeaderCell.SortGlyphDirection = sortOrder;


                // Remembered so that adding or deleting an account re-sorts by the same column.
                mSortBy.PColumn = strColumnName;
                mSortBy.PSortOrder = sortOrder;
            }
        }


        /// <summary>
        /// Affichage
        /// </summary>
        public override void M_DisplayConfig()
        {
            // These names replace the DataPropertyName values set in InitializeComponent, so the
            // columns bind to oclPop3Account's properties.
            this.COLServer.DataPropertyName = "PPop3Server";
            this.COLUsername.DataPropertyName = "PPop3UserName";
            this.COLComment.DataPropertyName = "PstrComment";
            // BindingList wraps the config list instead of copying it, so until the first sort the
            // grid shows PList itself.
            this.dgridPop3Accounts.DataSource = new BindingList<oclPop3Account>(moLannetraConfig.PPop3Accounts.PList);
            this.CheckNumber();

            // Restores the stored sort for this list, or Server ascending when none is stored.
            this.mSortBy = (oclSortBy)moLannetraConfig.PUiConfig.PSortOrders.MGetFor(oclUIConfig.UIElement.Pop3Accounts, new oclSortBy(COLUMN_Server, SortOrder.Ascending));
            // Seeds sortOrderLD so a later header click continues from the restored direction.
            SetOrderDirection(this.mSortBy.PColumn, this.mSortBy.PSortOrder);
            this.SortList(this.mSortBy.PColumn, this.mSortBy.PSortOrder);
            
        }

        #endregion

        //===================================================================
        //===================================================================
        #region Read and Commit

        /// <summary>
        /// Commit
        /// </summary>
        public override bool M_Commit(out bool fDirtyRecipients)
        {
            // The out value is set before the early return, so it is assigned on both paths.
            fDirtyRecipients = this.mfDirtyRecipients;

            if (!this.mfPop3AccountListDirty)
            {
                // Only tells the caller whether something changed. Every edit has already been
                // applied to moLannetraConfig by the handlers.
                return false;
            }
            
            // On ne commit pas ici, tout est directement commité par les méthodes.
            return true;
        }

        /// <summary>
        /// Mise a l'état dirty.
        /// </summary>
        private void SetDirtyList(bool fDirtyPop3Accounts)
        {
            // The OR makes the flag sticky: a false argument never clears an earlier true.
            this.mfPop3AccountListDirty = this.mfPop3AccountListDirty || fDirtyPop3Accounts;
            if (fDirtyPop3Accounts && SettingsChanged != null)
            {
                SettingsChanged(null, new EventArgs());
            }
            
            // Rechecked after every add or delete, because the account count drives the license
            // limit.
            this.CheckNumber();
        }

        #endregion
        //===================================================================



        //===================================================================
        #region Handlers

		/// <summary>
		/// Nombre de licences ou non.
		/// </summary>
		private void CheckNumber()
		{
            // Zero licences means no limit. Otherwise New is enabled only while accounts number
            // fewer than licences; for example, 5 licences and 5 accounts disable it.
            this.cmdNew.Enabled =
                ((oclLicense)this.moLannetraConfig.PLicensePmg).P_NombreLicences == 0 ||
                this.moLannetraConfig.PPop3Accounts.PList.Count < ((oclLicense)this.moLannetraConfig.PLicensePmg).P_NombreLicences;
		}


        private void dgridPop3Accounts_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            string strColumnName = this.dgridPop3Accounts.Columns[e.ColumnIndex].Name;
            // Toggles before sorting, so the first click on a column sorts it ascending and a
            // second click on it sorts descending.
            SortOrder sortOrder = SetOrderDirection(strColumnName);
            SortList(strColumnName, sortOrder);
        }

        private void dgridPop3Accounts_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {

        }


        private void cmdEdit_click(object sender, EventArgs e)
        {
            // With no selected row, the button does nothing.
            if (this.dgridPop3Accounts.SelectedRows.Count > 0)
            {
                oclPop3Account pop3 = (oclPop3Account)this.dgridPop3Accounts.SelectedRows[0].DataBoundItem;
                this.Pop3AccountEdit(pop3);
            }
        }

        private void RecipientsListChanged(object sender, EventArgs e)
        {
            if (this.RecipientsChanged != null)
            {
                this.RecipientsChanged(null, null);
            }
        }


        /// <summary>
        /// Edit
        /// </summary>
        private void Pop3AccountEdit(oclPop3Account oSelectedPop3Account)
        {
            if (oSelectedPop3Account != null)
            {
                frmPropsPop3Account frmProps = new frmPropsPop3Account(this.moLannetraConfig, oSelectedPop3Account);
                // Forwards the dialog's recipients notification to this control's own
                // RecipientsChanged subscribers.
                frmProps.RecipientsChanged += new EventHandler(RecipientsListChanged);
                if (frmProps.ShowDialog(this) == DialogResult.OK)
                {
                    // Only redraws the rows; the list is not re-sorted after an edit, even if the
                    // sorted field changed.
                    this.dgridPop3Accounts.Refresh();
                    this.SetDirtyList(true);
                }
            }
        }

        private void cmdNew_click(object sender, EventArgs e)
        {
            // Opens the dialog with no account; on OK the new account is read back from
            // PPop3Account.
            frmPropsPop3Account frm = new frmPropsPop3Account(this.moLannetraConfig, null);

            // An exception thrown while the dialog runs or while the grid is rebound is caught and
            // ignored, leaving the grid as far as it got.
            try
            {
                if (frm.ShowDialog(this) == DialogResult.OK)
                {
                    // The account goes into the config list first, then the grid is rebound to a
                    // fresh wrapper of that list so the new row appears.
                    this.moLannetraConfig.PPop3Accounts.PList.Add(frm.PPop3Account);
                    this.dgridPop3Accounts.DataSource = new BindingList<oclPop3Account>(moLannetraConfig.PPop3Accounts.PList);
                    this.SetDirtyList(true);

                    // GetOrderDirection reads without toggling, so the current sort direction is
                    // kept.
                    SortList(this.mSortBy.PColumn, GetOrderDirection(this.mSortBy.PColumn));

                    // Finds the new account's row by reference after sorting and selects it.
                    foreach (DataGridViewRow r in this.dgridPop3Accounts.Rows)
                    {
                        object o = r.DataBoundItem;
                        if (o == frm.PPop3Account)
                        {
                            r.Selected = true;
                            break;
                        }
                    }

                    if (this.dgridPop3Accounts.SelectedRows.Count > 0 && this.dgridPop3Accounts.SelectedRows[0] != null)
                    {
                        // Scrolls so the selected new row is the first one shown.
                        this.dgridPop3Accounts.FirstDisplayedScrollingRowIndex = this.dgridPop3Accounts.SelectedRows[0].Index;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private void cmdDelete_Click(object sender, EventArgs e)
        {
            if (this.dgridPop3Accounts.SelectedRows.Count > 0 && this.dgridPop3Accounts.SelectedRows[0] != null)
            {
                oclPop3Account pop3 = (oclPop3Account)this.dgridPop3Accounts.SelectedRows[0].DataBoundItem;

                int numOthers;
                bool obsolete;
                // Counts the recipients and rules that point at this account, so the confirmation
                // message can report them.
                int numRecs = pop3.MGetNumberOfRelatedRecipients(this.moLannetraConfig.PRecipients, out numOthers, out obsolete);
                string strOutgoingRules;
                int numRules = pop3.MGetNumberOfRelatedRules(this.moLannetraConfig.PRules, out strOutgoingRules);
                // The rule warning is added on its own line only when at least one rule refers to
                // the account.
                strOutgoingRules = numRules == 0 ? string.Empty : "\r\n" + string.Format(Resources.POP3ACCNT_DeleteWarningForRule, strOutgoingRules);
                // Cancel is the default button, so pressing Enter on the prompt keeps the account.
                if (MessageBox.Show(this.FindForm(),
                    string.Format(Resources.POP3ACCNT_Delete, numRecs, strOutgoingRules), 
                    this.FindForm().Text,
                    MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Question,
                    MessageBoxDefaultButton.Button2)
                    == DialogResult.OK)
                {

                    // References are cleared before the removal, so no recipient or rule keeps
                    // pointing at an account no longer in the list.
                    if (numRecs != 0)
                    {
                        this.moLannetraConfig.PRecipients.MSetPop3AccountRefToNull(pop3);
						this.RecipientsListChanged(null, null);
                    }
                    if (numRules != 0)
                    {
                        this.moLannetraConfig.PRules.MSetPop3AccountRefToNull(pop3);
                        this.SettingsChanged(null, null);
                    }
                    // pSelectedPop3Account reads the current selection again, which is the same
                    // row pop3 came from.
                    this.moLannetraConfig.PPop3Accounts.PList.Remove(this.pSelectedPop3Account);
                    this.dgridPop3Accounts.DataSource = new BindingList<oclPop3Account>(moLannetraConfig.PPop3Accounts.PList);
                    // After rebinding to the unsorted config list, the sort by the remembered
                    // column is reapplied.
                    SortList(this.mSortBy.PColumn, GetOrderDirection(this.mSortBy.PColumn));
                    this.SetDirtyList(true);
                }
            }
        }


        /// <summary>
        /// Returns the bound account of the first selected row, or null when nothing is selected.
        /// </summary>
        private oclPop3Account pSelectedPop3Account
        {
            get
            {
                if (this.dgridPop3Accounts.SelectedRows.Count > 0)
                {
                    return (oclPop3Account)this.dgridPop3Accounts.SelectedRows[0].DataBoundItem;
                }
                return null;
            }
        }
        

        private void dgridPop3Accounts_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // A RowIndex of -1 means the column header was double-clicked, which does not open an
            // edit.
            if (e.RowIndex >= 0)
            {
                oclPop3Account pop3 = (oclPop3Account)this.dgridPop3Accounts.Rows[e.RowIndex].DataBoundItem;
                this.Pop3AccountEdit(pop3);
            }
        }

        private void dgridPop3Accounts_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.KeyCode)
            {
                // Enter, Insert and Delete run the same code as the Edit, New and Delete buttons.
                // Setting Handled stops the grid from also processing the key, for example moving
                // down a row on Enter.
                case Keys.Enter:
                    this.cmdEdit_click(null, null);
                    e.Handled = true;
                    break;
                case Keys.Insert:
                    this.cmdNew_click(null, null);
                    e.Handled = true;
                    break;
                case Keys.Delete:
                    this.cmdDelete_Click(null, null);
                    e.Handled = true;
                    break;
            }
        }

        private void dgridPop3Accounts_RowPrePaint(object sender, DataGridViewRowPrePaintEventArgs e)
        {
            oclPop3Account item = (oclPop3Account)this.dgridPop3Accounts.Rows[e.RowIndex].DataBoundItem;
            // The else branch puts the default color back, so a row whose account is not disabled
            // is not left red from an earlier paint.
            Color newColor = item != null && item.PfDisable ? Color.Red : dgridForeColorDefault;
            this.dgridPop3Accounts.Rows[e.RowIndex].DefaultCellStyle.ForeColor = newColor;
        }

        #endregion
    }
}
