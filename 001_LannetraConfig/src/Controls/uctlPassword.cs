/*
 * Pairs a masked password box with a small button: the text shows in clear while the mouse is held
 * on the button and is masked again on release. Text changes are passed on through Text_Changed
 * with the control as sender.
 */
using System;
using System.Windows.Forms;

namespace Lannetra.Config
{
    /// <summary>
    /// Password box with a button that shows the typed text while it is held down.
    /// </summary>
    public class uctlPassword : UserControl
    {
        public TextBox txtPassword;
        public Button cmdShow;

        public event EventHandler Text_Changed;

        public uctlPassword()
        {
            txtPassword = new TextBox { UseSystemPasswordChar = true, BorderStyle = BorderStyle.FixedSingle, Dock = DockStyle.Fill };
            // TabStop false lets the Tab key skip the button and move on to the next field.
            cmdShow = new Button { Text = "abc", Width = 40, Dock = DockStyle.Right, TabStop = false, Padding = Padding.Empty, Font = new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 6.5f) };
            txtPassword.TextChanged += (s, e) => { if (Text_Changed != null) Text_Changed(this, e); };
            cmdShow.MouseDown += (s, e) => txtPassword.UseSystemPasswordChar = false;
            cmdShow.MouseUp += (s, e) => txtPassword.UseSystemPasswordChar = true;
            Controls.Add(txtPassword);
            Controls.Add(cmdShow);
            // The control takes the text box's preferred height, so the button docked on the right
            // lines up with it.
            Height = txtPassword.PreferredHeight;
        }
    }
}
