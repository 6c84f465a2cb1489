using System;
using System.Windows.Forms;

namespace UtilForms
{
    /// <summary>
    /// Drop-down that holds a checked list, e.g. to pick the columns a grid shows.
    /// </summary>
    public class oclCheckedListPopup : ToolStripDropDown
    {
        public CheckedListBox PList { get; private set; }

        public oclCheckedListPopup()
        {
            PList = new CheckedListBox { CheckOnClick = true, BorderStyle = BorderStyle.None, IntegralHeight = false };
            Padding = Margin = Padding.Empty;
            Items.Add(new ToolStripControlHost(PList) { Padding = Padding.Empty, Margin = Padding.Empty, AutoSize = false });
        }

        public void MSetSize(int width, int height)
        {
            ToolStripItem host = Items[0];
            host.Size = PList.Size = new System.Drawing.Size(width, height);
        }
    }
}
