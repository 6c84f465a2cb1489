/*
 * Shows text in a read-only, monospaced, unwrapped box with both scroll bars, inside a sizable
 * tool window centred on its parent, so long lines keep their layout.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Lannetra.Config.Utility
{
    /// <summary>
    /// Read-only viewer for plain text (frmRtfRead shows RTF). Escape closes it.
    /// </summary>
    public class frmTextRead : Form
    {
        public frmTextRead(string strTitle, string strText)
        {
            TextBox txt = new TextBox {
                Multiline = true, ReadOnly = true, WordWrap = false, ScrollBars = ScrollBars.Both, Dock = DockStyle.Fill,
                BackColor = Color.White, Font = new Font(FontFamily.GenericMonospace, 9f), Text = strText };
            Controls.Add(txt);
            Text = strTitle;
            ClientSize = new Size(640, 480);
            FormBorderStyle = FormBorderStyle.SizableToolWindow;
            ShowInTaskbar = false;
            // KeyPreview lets the form's KeyDown see Escape even while the text box has focus.
            KeyPreview = true;
            StartPosition = FormStartPosition.CenterParent;
            KeyDown += (s, e) => { if (e.KeyCode == Keys.Escape) Close(); };
            // Placing the caret at the start on show leaves no text selected and the view at the
            // top.
            Shown += (s, e) => txt.Select(0, 0);
        }
    }
}
