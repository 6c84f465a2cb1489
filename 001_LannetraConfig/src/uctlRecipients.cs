/*
 * Shows and maintains the recipient list of the configuration tool in a read-only, single-select
 * grid, either for all recipients or for one POP3 account (the flag passed to the constructor).
 * M_DisplayConfig binds the grid once and applies the sort stored in the UI config; the New, Edit
 * and Delete buttons, double-click and the Enter, Insert and Delete keys all open
 * frmPropsRecipient or change the maintained list, then rebind, re-sort and call SetDirtyList.
 * SetDirtyList raises SettingsChanged and re-checks the licence limit that enables New.
 * MUpdateRecipients copies a per-account list back into the global recipient list.
 */
using System;
using System.Collections.Specialized;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using GenUtilB;
using TalneFen;
using Lannetra.Config.Utility;
using PmgResources.Properties;

namespace Lannetra.Config {
    public partial class uctlRecipients : uctlConfig {

        /// <summary>
        /// Raised with a null sender each time SetDirtyList marks the list dirty.
        /// </summary>
        public event EventHandler SettingsChanged;

        /// <summary>
        /// Grid column names, used to look up columns and as keys for the sort state and
        /// oclRecipSorter choice.
        /// </summary>
        const String COLUMN_SmtpAddress = "COLSmtpAddress";
        const String COLUMN_Pop3Server = "COLPop3Server";
        const String COLUMN_Pop3UserName = "COLPop3UserName";
        const String COLUMN_RoutingCrit = "COLRoutingCrit";

        oclDataGridViewColumnSelector mcs;
        oclPmgConfig moPmgConfig;
        /// <summary>
        /// List the grid edits; in POP3-account mode it holds only that account's recipients, and
        /// MUpdateRecipients merges it into moPmgConfig.PRecipients.
        /// </summary>
        oclRecipients moRecipients4Pop3Account;  // the list to maintain while the config is edited
        oclPop3Accounts moPop3Accounts4List;
        /// <summary>
        /// True when the control edits the recipients of the single POP3 account at index 0 of
        /// moPop3Accounts4List.
        /// </summary>
        bool mfRecipients4Pop3Account;
        bool mfSuggestDontDelete;
        /// <summary>
        /// Set by SetDirtyList after a change; M_Commit reports it.
        /// </summary>
        bool mfListDirty;
        /// <summary>
        /// Fore colour captured at construction so RowPrePaint can restore it on rows that are no
        /// longer red.
        /// </summary>
        Color dgridForeColorDefault;
        /// <summary>
        /// Maps column name to its current SortOrder; entries are added lazily by the
        /// SetOrderDirection and GetOrderDirection helpers.
        /// </summary>
        private ListDictionary sortOrderLD = new ListDictionary();
        /// <summary>
        /// Column and order last applied by SortList; stays null until M_DisplayConfig has bound
        /// the grid.
        /// </summary>
        oclSortBy mSortBy;

        public uctlRecipients( oclPmgConfig oPmgConfig, oclRecipients oRecipientsInList, oclPop3Accounts oPop3Accounts4List, bool fRecipients4Pop3Account, bool fSuggestDontDelete ) {
            InitializeComponent();
            moPmgConfig = oPmgConfig;
            moRecipients4Pop3Account = oRecipientsInList;
            moPop3Accounts4List = oPop3Accounts4List;
            mfRecipients4Pop3Account = fRecipients4Pop3Account;
            mfSuggestDontDelete = fSuggestDontDelete;
            dgridRecipients.AutoGenerateColumns = false;
            dgridForeColorDefault = dgridRecipients.DefaultCellStyle.ForeColor;

            // One account's recipients all share the same server and user, so those columns are
            // hidden.
            if( fRecipients4Pop3Account ) {
                dgridRecipients.Columns[COLUMN_Pop3Server].Visible = false;
                dgridRecipients.Columns[COLUMN_Pop3UserName].Visible = false;
            }
            mcs = new oclDataGridViewColumnSelector( dgridRecipients );
            mcs.MaxHeight = 200;
            mcs.Width = 110;

            // The SMTP address check is enabled only when the internal mail server has LDAP
            // settings.
            cmdCheckSmtpAddresses.Enabled = null != oPmgConfig.PInternalMailServer.PLdap;

            // Translate texts
            lbListHelp.Text = Resources.GEN_ListHelp;
            cmdDelete.Text = Resources.GEN_Delete;
            cmdEdit.Text = Resources.GEN_ViewEdit;
            cmdNew.Text = Resources.GEN_New_M;
            COLPop3UserName.HeaderText = Resources.GEN_Username;
        }

        /// <summary>
        /// Counts the maintained list, which in POP3-account mode is not the global recipient
        /// count.
        /// </summary>
        public Int32 PRecipientCount { get { return moRecipients4Pop3Account.PList.Count; } }

        /// <summary>
        /// Changes the "do not delete" default given to recipients created later by cmdNew_click.
        /// </summary>
        public Boolean PSuggestDontDelete { set { mfSuggestDontDelete = value; } }

        #region SortList


        /// <summary>
        /// Sets the order direction.
        /// </summary>
        /// <param name="column">The column.</param>
        /// <returns></returns>
        private SortOrder SetOrderDirection( String column ) {
            // Toggles on each header click: first click gives Ascending, the second Descending,
            // the third Ascending again.
            if( sortOrderLD.Contains( column ) ) {
                sortOrderLD[column] = (SortOrder)(((SortOrder)sortOrderLD[column] == SortOrder.Ascending) ? SortOrder.Descending : SortOrder.Ascending);
            } else {
                sortOrderLD.Add( column, SortOrder.Ascending );
            }

            return (SortOrder)sortOrderLD[column];
        }

        /// <summary>
        /// Sets the order direction.
        /// </summary>
        /// <param name="column">The column.</param>
        /// <param name="sortOrder">The sort order.</param>
        private void SetOrderDirection( String column, SortOrder sortOrder ) {
            // The toggle call only ensures the key exists; the given order then overwrites
            // whatever it produced.
            SetOrderDirection( column );
            sortOrderLD[column] = sortOrder;
        }

        /// <summary>
        /// Gets the order direction.
        /// </summary>
        /// <param name="column">The column.</param>
        /// <returns></returns>
        private SortOrder GetOrderDirection( String column ) {
            // An unknown column is registered as Ascending so the cast below always finds a value.
            if( !sortOrderLD.Contains( column ) ) {
                sortOrderLD.Add( column, SortOrder.Ascending );
            }

            return (SortOrder)sortOrderLD[column];
        }

        /// <summary>
        /// Sorts the list.
        /// </summary>
        /// <param name="column">The column.</param>
        /// <param name="sortOrder">The sort order.</param>
        private void SortList( String column, SortOrder sortOrder ) {
            // An unrecognised column name leaves comparer null, and the grid, glyphs and mSortBy
            // stay unchanged.
            oclRecipSorter comparer = null;
            if( column == COLUMN_SmtpAddress )
                comparer = new oclRecipSorter( oclRecipSorter.SortField.SmtpAddress, sortOrder );
            else if( column == COLUMN_Pop3Server )
                comparer = new oclRecipSorter( oclRecipSorter.SortField.Pop3Server, sortOrder );
            else if( column == COLUMN_Pop3UserName )
                comparer = new oclRecipSorter( oclRecipSorter.SortField.Pop3UserName, sortOrder );
            else if( column == COLUMN_RoutingCrit )
                comparer = new oclRecipSorter( oclRecipSorter.SortField.RoutingCrit, sortOrder );

            if( null != comparer ) {
                // Sorts a copy of the bound list, so after this the grid is bound to the sorted
                // copy rather than to moRecipients4Pop3Account.PList; callers that change that
                // list must rebind before sorting again.
                List<oclRecipient> temp = new List<oclRecipient>( dgridRecipients.DataSource as BindingList<oclRecipient> );
                temp.Sort( comparer );

                dgridRecipients.DataSource = new BindingList<oclRecipient>( temp );
                // Clears all glyphs first so only the sorted column shows an arrow.
                foreach( DataGridViewColumn oColumn in dgridRecipients.Columns ) {
                    oColumn.HeaderCell.SortGlyphDirection = SortOrder.None;
                }

                dgridRecipients.Columns[column].HeaderCell.SortGlyphDirection = sortOrder;
                // Remembered so that later rebinds after add or delete can reapply the same
                // column.
                mSortBy.PColumn = column;
                mSortBy.PSortOrder = sortOrder;
            }
        }
        #endregion SortList


        #region code pattern
        // required code pattern: START - Use exactly this code in every User Control used in the settings tool

        public override void M_DisplayConfig() {
            // requirements
            // ===================================================================
            // Any control list to be refreshed when disaplaying the configuration
            // as part of clicking the tree view node must do so in DisplayConfig.
            // For example: the Rule list needing a redrwe when the Rule node is selected
            // or the working directory list when the Working Directory node is selected.
            // ===================================================================
            // By a convention, controls maintaining a list of settings must be suffixed:
            // "...List", for example: MessageClassesList
            // This convention makes it easier to identify a list control.
            // ===================================================================

            if( dgridRecipients.DataSource == null ) {
                // The routing column is bound here to PRoutingCritToString, which the designer
                // leaves unset.
                dgridRecipients.Columns[COLUMN_SmtpAddress].DataPropertyName = "PSmtpAddress";
                dgridRecipients.Columns[COLUMN_Pop3Server].DataPropertyName = "PPop3Server";
                dgridRecipients.Columns[COLUMN_Pop3UserName].DataPropertyName = "PPop3UserName";
                dgridRecipients.Columns[COLUMN_RoutingCrit].DataPropertyName = "PRoutingCritToString";
                // Runs only the first time, while the grid has no data source; later calls leave
                // the current binding and sort alone.
                dgridRecipients.DataSource = new BindingList<oclRecipient>( moRecipients4Pop3Account.PList );

                CheckNumber();

                // Sort
                mSortBy = moPmgConfig.PUiConfig.PSortOrders.MGetFor( oclUIConfig.UIElement.Recipients, new oclSortBy( COLUMN_SmtpAddress, SortOrder.Ascending ) );
                // Seeds sortOrderLD with the stored direction so the next header click on that
                // column toggles from it.
                SetOrderDirection( mSortBy.PColumn, mSortBy.PSortOrder );
                SortList( mSortBy.PColumn, mSortBy.PSortOrder );
            }
        }

        /// <summary>
        /// Returns true only when the list has changed since construction; nothing here clears the
        /// flag.
        /// </summary>
        public override Boolean M_Commit() {
            if( !mfListDirty )
                return false;

            return true;
        }

        #endregion code pattern

        private void SetDirtyList( Boolean fDirty ) {
            mfListDirty = fDirty;
            // The event fires only when the list becomes dirty, not when it is cleared.
            if( fDirty && ( null != SettingsChanged ) ) {
                SettingsChanged( null, new EventArgs() );
            }
            // Adding or deleting recipients changes the count, so the New button's state is
            // rechecked.
            CheckNumber();
        }

        private void CheckNumber() {
            // A licence count of 0 allows unlimited recipients; otherwise, with 5 licences, New is
            // enabled at 4 global recipients and disabled at 5.
            cmdNew.Enabled = ( ( ( oclLicense )moPmgConfig.PLicensePmg ).P_NombreLicences == 0 )
                || ( moPmgConfig.PRecipients.PList.Count
                < ( ( oclLicense )moPmgConfig.PLicensePmg ).P_NombreLicences );
        }

        /// <summary>
        /// Each header click flips that column's direction and re-sorts the grid.
        /// </summary>
        void dgridRecipients_ColumnHeaderMouseClick( object sender, DataGridViewCellMouseEventArgs e ) {
            String column = dgridRecipients.Columns[e.ColumnIndex].Name;
            SortOrder sortOrder = this.SetOrderDirection( column );
            this.SortList( column, sortOrder );
        }

        void dgridRecipients_CellMouseClick( object sender, DataGridViewCellMouseEventArgs e ) {
        }

        /// <summary>
        /// MultiSelect is off, so the first selected row is the only one; null when nothing is
        /// selected.
        /// </summary>
        oclRecipient pSelectedRecipient {
            get {
                if( dgridRecipients.SelectedRows.Count > 0 )
                    return( oclRecipient )dgridRecipients.SelectedRows[0].DataBoundItem;
                return null;
            }
        }

        /// <summary>
        /// The dialog edits the recipient object in place, so on OK only the grid needs a repaint
        /// and the list is marked dirty.
        /// </summary>
        private void RecipientEdit( oclRecipient oSelectedRecip ) {
            frmPropsRecipient frmPropsRecipient = new frmPropsRecipient( moPmgConfig, oSelectedRecip, moPop3Accounts4List, mfRecipients4Pop3Account );
            if( frmPropsRecipient.ShowDialog( this ) == DialogResult.OK ) {
                SetDirtyList( true );
                dgridRecipients.Refresh();
            }
        }

        private void cmdEdit_click( object sender, EventArgs e ) {
            // Find selected recipient, if any
            oclRecipient oSelectedRecip = pSelectedRecipient;

            // Edit does nothing without a selection.
            if( oSelectedRecip != null ) {
                RecipientEdit( oSelectedRecip );
            }
        }

        private void cmdNew_click( object sender, EventArgs e ) {
            // A prefilled sample passed to the dialog so its controls start with these defaults.
            oclRecipient oSampleRecip = new oclRecipient( moPmgConfig.PConfig );

            // set up the sample recipient to be a recipient on the POP3 acccount requested
            // set the default for "do not delete" as requested (thus have the form check the ckbox accordingly)
            if( mfRecipients4Pop3Account ) {
                // In POP3-account mode the new recipient is attached to the single account at
                // index 0.
                oSampleRecip.PPop3Account = moPop3Accounts4List.PList[0];
            }
            oSampleRecip.PDontDelete = mfSuggestDontDelete;

            // Create a new recipient and pass it to the frmPropsRecipient
            frmPropsRecipient frmPropsRecipient = new frmPropsRecipient( moPmgConfig, oSampleRecip, moPop3Accounts4List, mfRecipients4Pop3Account );

            // On Cancel nothing is added and the list stays as it was.
            if( frmPropsRecipient.ShowDialog( this ) == DialogResult.OK ) {
                // user has changed the list
                moRecipients4Pop3Account.PList.Add( frmPropsRecipient.PRecipient );
                // Rebinds to the real list so the new item is included, then re-sorts with the
                // direction already stored for the current sort column.
                dgridRecipients.DataSource = new BindingList<oclRecipient>( moRecipients4Pop3Account.PList );
                SetDirtyList( true );

                SortList( mSortBy.PColumn, GetOrderDirection( mSortBy.PColumn ) );

                // Select row just created
                foreach( DataGridViewRow oRow in dgridRecipients.Rows ) {
                    if( ( oRow.DataBoundItem as oclRecipient ) == frmPropsRecipient.PRecipient ) {
                        oRow.Selected = true;
                        break;
                    }
                }
                if( ( 0 < dgridRecipients.SelectedRows.Count ) && ( null != dgridRecipients.SelectedRows[0] ) ) {
                    dgridRecipients.FirstDisplayedScrollingRowIndex = dgridRecipients.SelectedRows[0].Index;
                }
            }
        }

        /// <summary>
        /// Any binding or formatting error in the grid only shows a plain message box.
        /// </summary>
        private void dgridRecipients_DataError( object sender, DataGridViewDataErrorEventArgs e ) {
            MessageBox.Show( "data error" );
        }

        /// <summary>
        /// stored recipients are POP3-account-specific, so in order for all sorts of validation checks work, the moPmgConfig.PRecipients has
        /// to be updated with the temporarily stored ones.
        /// Removed all global recipients (on this POP3 account) and add the global, tmp stored ones
        /// </summary>
        public void MUpdateRecipients() {
            // Removing before adding keeps the account's recipients from appearing twice in the
            // global list; outside POP3-account mode nothing happens.
            if( mfRecipients4Pop3Account ) {
                moPmgConfig.PRecipients.PList.RemoveAll( oRecip => oRecip.PPop3Account == moPop3Accounts4List.PList[0] );
                moRecipients4Pop3Account.PList.ForEach( oRecip => moPmgConfig.PRecipients.PList.Add( oRecip ) );
            }
        }

        private void cmdDelete_Click( object sender, EventArgs e ) {
            // Find the *one* Selected recipient
            // The list selection is set to single selection by default.

            if( null != pSelectedRecipient ) {
                // Collects one warning line per place that still refers to the recipient, for the
                // confirmation text.
                String afectedComponents = String.Empty;
                //Rules
                Int32 rulesCount = pSelectedRecipient.MGetNumberOfRelatedRules( moPmgConfig.PRules, out afectedComponents );
                        if( 0 != rulesCount ) {
                            afectedComponents = String.Format( "\r\n" + Resources.RECIP_DeleteWarningForRule, afectedComponents );
                        }

                        //OutGoing
                if( pSelectedRecipient == moPmgConfig.POutgoing.PArchiveToRecipient ) {
                    afectedComponents = afectedComponents + "\r\n" + Resources.RECIP_DeleteWarningOgArchive;
                }

                //Spam
                if( pSelectedRecipient == moPmgConfig.PRules.PSpamAssassin.PSpamFwdToRecip
                    || pSelectedRecipient == moPmgConfig.PRules.PSpamAssassin.PHiSpamFwdToRecip ) {
                    afectedComponents = afectedComponents + "\r\n" + Resources.RECIP_DeleteWarningSpam;
                }

                //Antivirus
                if( pSelectedRecipient == moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo ) {
                    afectedComponents = afectedComponents + "\r\n" + Resources.RECIP_DeleteWarningAV;
                }

                // The second button (Cancel) is the default, so pressing Enter does not delete.
                if( MessageBox.Show( this, String.Format( Resources.RECIP_Delete, afectedComponents ), this.ParentForm.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2 ) == DialogResult.OK ) {
                    // if there's an active rule for this recipient, delete thatt reference
                    if( rulesCount != 0 ) {
                        moPmgConfig.PRules.MSetRecipientRefsToNull( pSelectedRecipient );
                    }

                    //Outgoing
                    if( pSelectedRecipient == moPmgConfig.POutgoing.PArchiveToRecipient ) {
                        moPmgConfig.POutgoing.PArchiveToRecipient = null;
                    }

                    //Spam
                    if( pSelectedRecipient == moPmgConfig.PRules.PSpamAssassin.PSpamFwdToRecip ) {
                        moPmgConfig.PRules.PSpamAssassin.PSpamFwdToRecip = null;
                    }
                    if( pSelectedRecipient == moPmgConfig.PRules.PSpamAssassin.PHiSpamFwdToRecip ) {
                        moPmgConfig.PRules.PSpamAssassin.PHiSpamFwdToRecip = null;
                    }

                    //Antivirus
                    if( pSelectedRecipient == moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo ) {
                        moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo = null;
                    }

                    // Removes from the maintained list, then rebinds and reapplies the current
                    // sort because the grid may be bound to a sorted copy.
                    moRecipients4Pop3Account.PList.Remove( pSelectedRecipient );
                    dgridRecipients.DataSource = new BindingList<oclRecipient>( moRecipients4Pop3Account.PList );
                    SortList( mSortBy.PColumn, GetOrderDirection( mSortBy.PColumn ) );
                    SetDirtyList( true );
                }
            }
        }

        /// <summary>
        /// A row index below zero is the header row, which is ignored.
        /// </summary>
        private void dgridRecipients_CellDoubleClick( object sender, DataGridViewCellEventArgs e ) {
            // Edit the recipient where the doubleclick takes place
            if( e.RowIndex >= 0 ) {
                oclRecipient oSelectedRecip = ( oclRecipient )dgridRecipients.Rows[e.RowIndex].DataBoundItem;
                RecipientEdit( oSelectedRecip );
            }
        }

        private void cmdCheckSmtpAddresses_Click( Object sender, EventArgs e ) {
            // Always checks the global recipient list, even when this control edits one POP3
            // account.
            frmCheckSmtpAddresses form = new frmCheckSmtpAddresses( moPmgConfig.PRecipients, moPmgConfig.PInternalMailServer, moPmgConfig.POutgoing );
            form.ShowDialog( this.FindForm() );
        }

        /// <summary>
        /// Enter, Insert and Delete map to Edit, New and Delete; the handlers ignore their sender
        /// and args, so null is passed, and only these three keys are marked handled.
        /// </summary>
        private void dgridRecipients_KeyDown( object sender, KeyEventArgs e ) {
            switch( e.KeyCode ) {
                case Keys.Enter:
                    cmdEdit_click( null, null );
                    e.Handled = true;
                    break;
                case Keys.Insert:
                    cmdNew_click( null, null );
                    e.Handled = true;
                    break;
                case Keys.Delete:
                    cmdDelete_Click( null, null );
                    e.Handled = true;
                    break;
                default:
                    break;
            }
        }

        private void dgridRecipients_RowPrePaint( object sender, DataGridViewRowPrePaintEventArgs e ) {
            // Set fore color for rows pertaining a disabled POP3 account
            oclRecipient oRecipient = ( oclRecipient )dgridRecipients.Rows[e.RowIndex].DataBoundItem;
            // Rows whose recipient's POP3 account is disabled turn red; other rows get the default
            // colour back, since the row style set here persists between paints.
            Color fDisabledRow = ( null != oRecipient && null != oRecipient.PPop3Account && oRecipient.PPop3Account.PfDisable )
                ? System.Drawing.Color.Red
                : this.dgridForeColorDefault;

            dgridRecipients.Rows[e.RowIndex].DefaultCellStyle.ForeColor = fDisabledRow;
        }
    }
}
