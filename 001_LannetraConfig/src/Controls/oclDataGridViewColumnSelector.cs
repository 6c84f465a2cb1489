/*
 * Adds a right-click menu to a grid's column headers that lists every column, with a tick for each
 * one that is visible. Each right click rebuilds the list from the grid's columns. Ticking or
 * unticking an item shows or hides the column at the same index.
 */
using System;
using System.Windows.Forms;
using UtilForms;

namespace Lannetra.Config
{
    /// <summary>
    /// A right click on the grid's column headers opens a list of its columns; unticking one hides it.
    /// </summary>
    public class oclDataGridViewColumnSelector
    {
        private DataGridView mGrid;
        private oclCheckedListPopup mPopup = new oclCheckedListPopup();

        public oclDataGridViewColumnSelector(DataGridView grid)
        {
            MaxHeight = 300;
            Width = 200;
            mGrid = grid;
            mGrid.CellMouseClick += mGrid_CellMouseClick;
            // ItemCheck fires before the tick changes, so NewValue carries the choice. e.Index
            // matches the column index because the list is filled in column order.
            mPopup.PList.ItemCheck += (s, e) => mGrid.Columns[e.Index].Visible = e.NewValue == CheckState.Checked;
        }

        public int MaxHeight { get; set; }
        public int Width { get; set; }

        private void mGrid_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            // RowIndex -1 is the header row, so clicks on data cells and clicks with other buttons
            // are ignored.
            if (e.Button != MouseButtons.Right || e.RowIndex != -1) return;
            CheckedListBox list = mPopup.PList;
            list.Items.Clear();
            foreach (DataGridViewColumn col in mGrid.Columns)
                list.Items.Add(col.HeaderText, col.Visible);
            // The height fits all items plus 8 pixels, capped at MaxHeight. For example, 10 items
            // of 15 pixels give 158, while 30 items would give 458 and are cut to 300.
            mPopup.MSetSize(Width, Math.Min(MaxHeight, list.ItemHeight * list.Items.Count + 8));
            mPopup.Show(mGrid, mGrid.PointToClient(Control.MousePosition));
        }
    }
}
