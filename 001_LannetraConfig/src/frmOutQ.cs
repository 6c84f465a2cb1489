using System;
using System.Collections.Specialized;
using System.Windows.Forms;
using System.Collections.Generic;
using TalneFen;
using GenUtilB;
using GenUtilC;
using PmgResources.Properties;
using System.Threading;
using System.ComponentModel;

namespace Lannetra.Config
{
	public partial class frmOutQ : Form
	{
		#region Member variables
		private oclOutgoing moOutgoing = null;
		private oclQedSmtpMsgs moQedSmtpMsgs = null;
		private oclConfig moConfig = null;

		private ListDictionary sortOrderLD = new ListDictionary();
		private string mgroupSelectedMessageText;
		private bool mfMakeShortCut;
		private DataGridViewColumn mCurrentSortColumn;
		private int mintCurrentSortColumnIndex;
		#endregion

		/// <summary>
		/// Initializes an instance of frmOutQ.
		/// </summary>
		public frmOutQ(oclOutgoing oOutgoing, oclConfig oConfig, bool fMakeShortCut)
		{
			InitializeComponent();
			// Only the five designer columns appear, and each binds through the DataPropertyName
			// set below.
			datagridOutQ.AutoGenerateColumns = false;

			// This keeps the designer text as a format string whose {0} takes the file key. It
			// must be captured before anything formats the group text.
			mgroupSelectedMessageText = groupSelectedMsg.Text;

			COL_Queued.DataPropertyName = "P_DateQueued";
			COL_From.DataPropertyName = "P_MailFromClean";
			COL_To.DataPropertyName = "P_RcptToToString";
			COL_Subject.DataPropertyName = "P_MessageSubject";
			COL_Size.DataPropertyName = "P_SizeToString";

			cmdClose.Text = Resources.GEN_Close;

			oConfig.SetHelpProvider(helpProvider, this, Lannetra.Config.Utility.oclHelpIDs.Hlp_Outbound_Queue_Management);

			moOutgoing = oOutgoing;
			moConfig = oConfig;
			mfMakeShortCut = fMakeShortCut;
		}

		public void M_DisplayConfig()
		{
			groupSelectedMsg.Text = string.Format(mgroupSelectedMessageText, string.Empty);
			oclMsgsToDeleteFreeze oMsgsToDeleteFreeze = new oclMsgsToDeleteFreeze(moOutgoing);

			// Read in the current outgoing queue and retry if we hit a problem.
			if (this.GetOutQWithRetries(out moQedSmtpMsgs, oMsgsToDeleteFreeze, false) == false)
			{
				this.Close();
				return;
			}

			var oBindingList = new BindingList<oclQedSmtpMsg>(moQedSmtpMsgs.P_List);
			datagridOutQ.DataSource = oBindingList;
			CurrencyManager cm = (CurrencyManager)BindingContext[datagridOutQ.DataSource];
			// Hiding a row that the currency manager holds as its current position throws, so
			// binding is suspended while rows are hidden and resumed once the loop ends.
			cm.SuspendBinding();

			var iNumberClearingMessages = 0;
			for (int rowIndex = 0; rowIndex < datagridOutQ.Rows.Count; rowIndex++)
			{
				oclQedSmtpMsg oQedSmtpMsg = (oclQedSmtpMsg)datagridOutQ.Rows[rowIndex].DataBoundItem;
				oclMsgToDelete oMsgToDelete = new oclMsgToDelete();
				oMsgToDelete.P_FileKey = oQedSmtpMsg.P_FileKey;
				// Messages already recorded for deletion or freezing are hidden, so they are not
				// shown as still waiting. The probe carries only the file key.
				if (oMsgsToDeleteFreeze.FindItem(oMsgToDelete) != null)
				{
					HideRow(cm, datagridOutQ.Rows[rowIndex]);
					continue;
				}
				if (oQedSmtpMsg.P_Done)
				{
					HideRow(cm, datagridOutQ.Rows[rowIndex]);
					continue;
				}
				if (oQedSmtpMsg.P_BeingSent)
				{
					datagridOutQ.Rows[rowIndex].DefaultCellStyle.ForeColor = System.Drawing.Color.Green;
				}
				else if (oQedSmtpMsg.P_IsFrozen)
				{
					datagridOutQ.Rows[rowIndex].DefaultCellStyle.ForeColor = System.Drawing.Color.Blue;
				}
				// Only rows left visible are counted, so the status bar excludes pending deletions
				// and finished messages.
				iNumberClearingMessages += 1;
			}
			cm.ResumeBinding();

			/* Clear and disable fields/buttons in Edit area */
			NoSelection();

			toolStripStatusMessageCount.Text = iNumberClearingMessages.ToString();
			// "T" is the current culture's long time pattern.
			toolStripStatusRefreshTime.Text = string.Format("{0:T}", DateTime.Now);
		}

		/// <summary>
		/// Mono's grid will not hide the row at the currency manager's position even while binding is suspended: the
		/// position first moves to another visible, unselected row (with none left, the row stays shown there).
		/// </summary>
		private void HideRow(CurrencyManager cm, DataGridViewRow oRow)
		{
			foreach (DataGridViewRow oOther in datagridOutQ.Rows)
				if (cm.Position == oRow.Index && oOther != oRow && oOther.Visible && !oOther.Selected) cm.Position = oOther.Index;
			try { oRow.Visible = false; } catch (InvalidOperationException) { }
		}

		private void NoSelection()
		{
			datagridOutQ.ClearSelection();
			// Clearing the current cell as well as the selection leaves no row highlighted. The
			// action buttons stay disabled until a row is chosen.
			datagridOutQ.CurrentCell = null;
			cmdFreeze.Enabled = false;
			cmdDelete.Enabled = false;
			datagridOutQ.Focus();
		}

		/// <summary>
		/// Reads the outgoing queue, retrying a few times before reporting the problem to the user.
		/// </summary>
		private bool GetOutQWithRetries(out oclQedSmtpMsgs oSmtpMsgs, oclMsgsToDeleteFreeze oMsgsToDeleteFreeze, bool fSetMousePointer)
		{
			var oCsr = Cursor.Current;
			string sException = string.Empty;
			const int iNum = 4;
			oSmtpMsgs = null;
			// Success is judged by an empty error string, not by an exception. After each failed
			// attempt the wait grows by 100 ms (100, 200, 300, 400), so a reader that never
			// succeeds waits about 1 s before the message box appears.
			for (int iI = 1; iI <= iNum; iI++)
			{
				using (var oChg1 = new CHourGlass(fSetMousePointer))
				{
					oSmtpMsgs = new oclQedSmtpMsgs(moOutgoing, oMsgsToDeleteFreeze, out sException);
				}
				if (string.IsNullOrEmpty(sException))
				{
					return true;
				}
				using (var oChg2 = new CHourGlass(fSetMousePointer))
				{
					Thread.Sleep(iI * 100);
				}
			}
			MessageBox.Show(this,
			string.Format("Encountered problem reading list of outgoing messages. Seems to be in an inconsistent state. Please try again later. Error message: {0}", sException),
			Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			return false;
		}

		private void cmdRefresh_Click(object sender, EventArgs e)
		{
			// The grid is detached first, so rows are rebuilt from the fresh read rather than
			// keeping the old rows' hidden state and colors.
			datagridOutQ.DataSource = null;
			M_DisplayConfig();
			// Sort again
			if (mCurrentSortColumn != null)
			{
				SortMessageList(mCurrentSortColumn, mintCurrentSortColumnIndex, true);
			}
			datagridOutQ.Focus();
		}

		private void frmOutQ_Load(object sender, EventArgs e)
		{
			if (Owner != null)
			{
				Icon = Owner.Icon;
			}
		}

		private void frmOutQ_Shown(object sender, EventArgs e)
		{
			M_DisplayConfig();

			if (mfMakeShortCut)
			{
				string sTitle, sPrompt;

				/* Display confirmation messagebox */
				sTitle = Resources.PROGRAM_Title;
				sPrompt = Resources.CONFIG_CreateShortcut;

				if (MessageBox.Show(this, sPrompt, sTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
				{
					// The desktop shortcut starts this executable with /i followed by the quoted
					// config file path, and is named after the window title.
					CShellLink.MakeShortCut(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), oclUtilC.ExeFullPath(), "/i \"" + moConfig.ConfigIniFile + "\"", Text);
				}
			}
		}

		/// <summary>
		/// Returns the last transient error stored with the message if there is one. Otherwise
		/// returns the first temporary error from the message's SMTP results.
		/// </summary>
		private string GetTempErr(oclQedSmtpMsg oQuedMsg)
		{
			// A stored transient error wins over the SMTP results. An empty result hides the error
			// fields.
			if (string.IsNullOrEmpty(oQuedMsg.P_LastTransientError))
			{
				/* Get the list of results from QuedMsg, and then check if we have any temp errors. */
				return (oQuedMsg.MSmtpResults_GetFirstTempError(true));
			}
			return (oQuedMsg.P_LastTransientError);
		}

		private void datagridOutQ_SelectionChanged(object sender, EventArgs e)
		{
			if (datagridOutQ.SelectedRows.Count > 0)
			{
				oclQedSmtpMsg oQuedMsg = (oclQedSmtpMsg)datagridOutQ.SelectedRows[0].DataBoundItem;

				groupSelectedMsg.Text = string.Format(mgroupSelectedMessageText, oQuedMsg.P_FileKey);
				txtQueued.Text = oQuedMsg.P_DateQueued.ToString();
				lbFrozenUntil.Visible = oQuedMsg.P_IsFrozen;
				txtFrozenUntil.Visible = lbFrozenUntil.Visible;
				if (lbFrozenUntil.Visible)
				{
					// A frozen message without an end time shows an empty field. Otherwise the
					// value is formatted with the current culture's short date and long time
					// patterns.
					txtFrozenUntil.Text = (oQuedMsg.P_FreezeUntil != null)
					? oQuedMsg.P_FreezeUntil.Value.ToString(System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern + " " +
						System.Globalization.DateTimeFormatInfo.CurrentInfo.LongTimePattern) : string.Empty;
				}
				txtSize.Text = oQuedMsg.P_SizeToString;
				txtFrom.Text = oQuedMsg.P_MailFromClean;
				txtTo.Text = oQuedMsg.P_RcptToToString;
				txtSubject.Text = oQuedMsg.P_MessageSubject;
				string sTempErr = GetTempErr(oQuedMsg);
				lbTempErr.Visible = !string.IsNullOrEmpty(sTempErr);
				txtTempErr.Visible = lbTempErr.Visible;
				txtTempErr.Text = sTempErr;
				lbMsgPriority.Text = oQuedMsg.P_MsgPriorityLabel;
				lbMsgPriority.Visible = true;
				lbInProgress.Visible = oQuedMsg.P_BeingSent;
				cmdDelete.Enabled = true;
				cmdFreeze.Enabled = true;
			}
			else
			{
				groupSelectedMsg.Text = string.Format(mgroupSelectedMessageText, string.Empty);
				txtQueued.Text = string.Empty;
				lbFrozenUntil.Visible = false;
				txtFrozenUntil.Visible = lbFrozenUntil.Visible;
				txtSize.Text = string.Empty;
				txtFrom.Text = string.Empty;
				txtTo.Text = string.Empty;
				txtSubject.Text = string.Empty;
				lbTempErr.Visible = false;
				txtTempErr.Visible = false;
				txtTempErr.Text = string.Empty;
				lbMsgPriority.Visible = false;
				lbInProgress.Visible = false;
				cmdDelete.Enabled = false;
				cmdFreeze.Enabled = false;
			}
		}

		private void datagridOutQ_RowPrePaint(object sender, DataGridViewRowPrePaintEventArgs e)
		{
		}

		private void cmdDelete_Click(object sender, EventArgs e)
		{
			string promptConfirm = Resources.OUTQ_ConfirmDelete;
			string promptNotEx = Resources.OUTQ_NoLongerInQueue;

			if (MessageBox.Show(this,
			string.Format(promptConfirm, datagridOutQ.SelectedRows.Count),
			Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.No)
				return;

			oclMsgsToDeleteFreeze oMsgsToDeleteFreeze = new oclMsgsToDeleteFreeze(moOutgoing);
			oclQedSmtpMsgs oSmtpMsgs;
			// The queue is read again so that messages sent since the grid was filled can be
			// caught before they are marked for deletion.
			if (GetOutQWithRetries(out oSmtpMsgs, oMsgsToDeleteFreeze, true))
			{
				CurrencyManager cm = (CurrencyManager)BindingContext[datagridOutQ.DataSource];
				cm.SuspendBinding();
				foreach (DataGridViewRow oRow in datagridOutQ.SelectedRows)
				{
					var oMsgToDelete = new oclMsgToDelete();
					oclQedSmtpMsg oQedSmtpMsg = (oclQedSmtpMsg)oRow.DataBoundItem;
					/* Check if file's still in the outgoing folder (it may have succeeded
					 * if use clicked on it right before it's being sent) */
					if (oSmtpMsgs.FindItem(oQedSmtpMsg) == null)
					{
						MessageBox.Show(this,
						string.Format(promptNotEx, oQedSmtpMsg.P_FileKey), Text,
						MessageBoxButtons.OK, MessageBoxIcon.Warning);
						continue;
					}
					oMsgToDelete.P_FileKey = oQedSmtpMsg.P_FileKey;
					// This records who deleted the message, as "<user> on <machine>".
					oMsgToDelete.P_Admin = string.Format("{0} on {1}", Environment.UserName, Environment.MachineName);
					oMsgsToDeleteFreeze.AddToList(oMsgToDelete);
					// The row is hidden but not removed, so it stays in the list until the next
					// refresh.
					HideRow(cm, oRow);
				}
				string sException;
				// The collected deletions are written out in one call after the loop. An error is
				// shown but does not undo the hidden rows.
				oMsgsToDeleteFreeze.M_ToXML(out sException);
				if (string.IsNullOrEmpty(sException) == false)
				{
					MessageBox.Show(this, sException, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				cm.ResumeBinding();

				NoSelection();
			}
		}

		private void datagridOutQ_RowPostPaint(object sender, DataGridViewRowPostPaintEventArgs e)
		{
		}

		/// <summary>
		/// Handles "Set frozen" and "Unfreeze" button events.
		/// </summary>
		private void cmdFreeze_Click(object sender, EventArgs e)
		{
			if (datagridOutQ.SelectedRows.Count == 0)
				return;

			/* Check if the selected message's checkbox is checked. We iterate through all the messages
			 * in case the user did an Ctrl+A, Select All (can also do this by SelectAll method). */
			bool fFreezeOperationIsUnfreeze = true;
			bool fFreezeOperationIsFreeze = true;
			foreach (DataGridViewRow oRow in datagridOutQ.SelectedRows)
			{
				var oQedSmtpMsg = (oclQedSmtpMsg)oRow.DataBoundItem;
				/* Skip rows that are hidden. */
				if (oRow.Visible == false)
				{
					continue;
				}
				fFreezeOperationIsUnfreeze &= oQedSmtpMsg.P_IsFrozen;
				fFreezeOperationIsFreeze &= !oQedSmtpMsg.P_IsFrozen;
			}

			frmOutQFreeze frmFreeze = new frmOutQFreeze(fFreezeOperationIsUnfreeze, fFreezeOperationIsFreeze);
			if (frmFreeze.ShowDialog(this) == DialogResult.OK)
			{
				/* Freeze until the chosen time, or use the minimum value to unfreeze. */
				DateTime datFreeze = frmFreeze.P_Freeze ? frmFreeze.P_FreezeUntil : DateTime.MinValue;
				oclMsgsToDeleteFreeze oMsgsToDeleteFreeze = new oclMsgsToDeleteFreeze(moOutgoing);

				/* Only update rows that are visible */
				if (frmFreeze.P_AllMsg == true)
				{
					// Hidden rows are pending deletion or already done, so they are skipped even
					// when every message is targeted.
					foreach (DataGridViewRow oRow in datagridOutQ.Rows)
					{
						if (oRow.Visible == true)
						{
							UpdateFreeze(oMsgsToDeleteFreeze, oRow, datFreeze);
						}
					}
				}
				else
				{
					foreach (DataGridViewRow oRow in datagridOutQ.SelectedRows)
					{
						if (oRow.Visible == true)
						{
							UpdateFreeze(oMsgsToDeleteFreeze, oRow, datFreeze);
						}
					}
				}
				/* Update list of freeze/unfreeze files */
				string sException;
				oMsgsToDeleteFreeze.M_ToXML(out sException);
				if (string.IsNullOrEmpty(sException) == false)
				{
					MessageBox.Show(this, sException, Text, MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				datagridOutQ_SelectionChanged(null, null);
			}

			NoSelection();
		}

		private void UpdateFreeze(oclMsgsToDeleteFreeze oMsgsToDeleteFreeze, DataGridViewRow row, DateTime datFreeze)
		{
			// Set the freeze time in the file list and update the display
			var oQuedSmtpMsg = (oclQedSmtpMsg)row.DataBoundItem;
			// DateTime.MinValue in the entry means unfreeze.
			oMsgsToDeleteFreeze.AddToList(new oclMsgToFreeze(oQuedSmtpMsg.P_FileKey, datFreeze));
			// Updating the in-memory message lets the detail panel show the new state without
			// reloading the queue.
			oQuedSmtpMsg.P_FreezeUntil = datFreeze;
			// Black for unfrozen and blue for frozen match the colors set when the queue is
			// loaded.
			row.DefaultCellStyle.ForeColor = datFreeze == DateTime.MinValue ? System.Drawing.Color.Black : System.Drawing.Color.Blue;
		}

		/// <summary>
		/// Checks if the sort order was already specified for the specified column
		/// and changes the order to the reverse of the current order. If the order
		/// has not been specified, declares a new column in the ListDictionary.
		/// </summary>
		private SortOrder SetOrderDirection(string column)
		{
			// The first click on a column sorts ascending, and each later click toggles. Every
			// column keeps its own last direction.
			if (sortOrderLD.Contains(column))
				sortOrderLD[column] = ((SortOrder)sortOrderLD[column] == SortOrder.Ascending) ? SortOrder.Descending : SortOrder.Ascending;
			else
				sortOrderLD.Add(column, SortOrder.Ascending);

			return (SortOrder)sortOrderLD[column];
		}

		/// <summary>
		/// Executes the sort.
		/// </summary>
		private void SortMessageList(DataGridViewColumn column, int intColumnIndex, bool keepSortOrder)
		{
			MessageSorter oSorter = null;
			// A refresh passes keepSortOrder so the stored direction is reused rather than
			// flipped. That path runs only after a header click, so the column already has an
			// entry in sortOrderLD.
			SortOrder order = keepSortOrder ? (SortOrder)sortOrderLD[column.Name] : SetOrderDirection(column.Name); ;

			/*
						 * Sorts by QueuedDate
						 */
			if (column == COL_Queued)
			{
				oSorter = new MessageSorter(MessageSorter.SortField.DateQueued, order);
			}

			/*
						 * Sorts by Sender
						 */
			else if (column == COL_From)
			{
				oSorter = new MessageSorter(MessageSorter.SortField.From, order);
			}

			/*
						 * Sorts by Recipient
						 */
			else if (column == COL_To)
			{
				oSorter = new MessageSorter(MessageSorter.SortField.To, order);
			}

			/*
						 * Sorts by Subject
						 */
			else if (column == COL_Subject)
			{
				oSorter = new MessageSorter(MessageSorter.SortField.Subject, order);
			}

			/*
						 * Sorts by Size
						 */
			else if (column == COL_Size)
			{
				oSorter = new MessageSorter(MessageSorter.SortField.Size, order);
			}

			if (oSorter != null)
			{
				// The BindingList wraps this same list, so sorting it in place and calling Refresh
				// redraws the grid in the new order.
				var list = moQedSmtpMsgs.P_List;
				// Hidden state and colors belong to the message, so they are carried over to
				// the row that holds each message after the sort.
				var oHidden = new Dictionary<oclQedSmtpMsg, bool>();
				var oColors = new Dictionary<oclQedSmtpMsg, System.Drawing.Color>();
				foreach (DataGridViewRow oRow in datagridOutQ.Rows)
				{
					var oMsg = (oclQedSmtpMsg)oRow.DataBoundItem;
					if (oMsg != null)
					{
						oHidden[oMsg] = !oRow.Visible;
						oColors[oMsg] = oRow.DefaultCellStyle.ForeColor;
					}
				}
				list.Sort(oSorter);

				CurrencyManager cm = (CurrencyManager)BindingContext[datagridOutQ.DataSource];
				cm.SuspendBinding();
				foreach (DataGridViewRow oRow in datagridOutQ.Rows)
				{
					var oMsg = (oclQedSmtpMsg)oRow.DataBoundItem;
					if (oMsg != null && oHidden.ContainsKey(oMsg))
					{
						if (oHidden[oMsg]) { HideRow(cm, oRow); } else { oRow.Visible = true; }
						oRow.DefaultCellStyle.ForeColor = oColors[oMsg];
					}
				}
				cm.ResumeBinding();

				datagridOutQ.Refresh();

				/* clear glyphs */
				foreach (var oCol in datagridOutQ.Columns)
				{
					((DataGridViewColumn)oCol).HeaderCell.SortGlyphDirection = SortOrder.None;
				}
				/* display glyph */
				datagridOutQ.Columns[intColumnIndex].HeaderCell.SortGlyphDirection = order;
				// After the sort the selected row index may hold a different message, so the
				// detail panel is rebuilt.
				datagridOutQ_SelectionChanged(null, null); /* trigger display of selected row */
			}
		}

		/// <summary>
		/// Handles events that occur when the user clicks the header.
		/// </summary>
		private void datagridOutQ_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
		{
			DataGridViewColumn clickedColumn = datagridOutQ.Columns[e.ColumnIndex];
			SortMessageList(clickedColumn, e.ColumnIndex, false);
			mCurrentSortColumn = clickedColumn;
			mintCurrentSortColumnIndex = e.ColumnIndex;
		}

		private void groupbox_Paint(object sender, PaintEventArgs e)
		{
			var oGroup = (GroupBox)sender;
			oclUtilC.DrawGroupBox(this.BackColor, oGroup, e.Graphics, System.Drawing.Color.Black, System.Drawing.Color.Black);
		}

		private void cmdClose_Click(object sender, EventArgs e)
		{
			Close();
		}
		/// <summary>
		/// Orders queued messages by one column field in the given direction, for use with
		/// List.Sort.
		/// </summary>
		private class MessageSorter : IComparer<oclQedSmtpMsg>
		{
			public enum SortField
			{
				DateQueued = 0,
				From,
				To,
				Subject,
				Size
			} ;
			#region Member Variables
			private SortField mSortField;
			private SortOrder mSortOrder;
			#endregion
			public MessageSorter(SortField field, SortOrder order)
			{
				this.mSortField = field;
				this.mSortOrder = order;
			}

			/// <summary>
			/// Checks for nulls.
			/// </summary>
			private int SafeStringCompare(string x, string y)
			{
				// A null string sorts before any non-null one, and two nulls are equal. Non-null
				// strings use string.CompareTo, which is culture-sensitive.
				if (x == null)
					if (y == null)
						return 0;
					else
						return -1;
				else
				if (y == null)
					return 1;
				else
					return x.CompareTo(y);
			}

			/// <summary>
			/// Compares two oclQedSmtpMsg objects by a specified ordering (passed in through the constructor).
			/// </summary>
			public int Compare(oclQedSmtpMsg x, oclQedSmtpMsg y)
			{
				// Swapping the operands reverses every field comparison below, so descending order
				// needs no separate branches.
				if (this.mSortOrder == SortOrder.Descending)
				{
					oclQedSmtpMsg tmpMsg = x;
					x = y;
					y = tmpMsg;
				}

				if (x == null || y == null)
					return 0;

				switch (mSortField)
				{
					case SortField.DateQueued:
						return x.P_DateQueued.CompareTo(y.P_DateQueued);

					case SortField.From:
						// This sorts by P_MailFrom, not by the P_MailFromClean text shown in the
						// column, so the order can differ from what is displayed.
						return SafeStringCompare(x.P_MailFrom, y.P_MailFrom);

					case SortField.To:
						// A null recipient list sorts before any non-null one; otherwise the lists
						// are compared as one comma-joined string, e.g. ["a@x","b@y"] becomes
						// "a@x,b@y".
						if (x.P_RcptTo == null)
							if (y.P_RcptTo == null)
								return 0;
							else
								return -1;
						else
						if (y.P_RcptTo == null)
							return 1;
						else
							return string.Join(",", x.P_RcptTo.ToArray()).CompareTo(string.Join(",", y.P_RcptTo.ToArray()));

					case SortField.Subject:
						return SafeStringCompare(x.P_MessageSubject, y.P_MessageSubject);

					case SortField.Size:
						// Size sorts by the numeric P_Size, not by the P_SizeToString display
						// text.
						return x.P_Size.CompareTo(y.P_Size);
				}

				return 0;
			}

		}
	}
}
