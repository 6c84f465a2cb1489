/*
 * Shows a right-aligned number box with a unit label docked beside it. PValue reads a non-negative
 * integer, or -1 for empty or unparsable text. PIsValid accepts -1 only for an empty box with
 * PAllowEmpty set. MCheckSizeLimits builds a range message that also gives the limits in bytes.
 */
using System;
using System.Windows.Forms;

namespace Lannetra.Config
{
    /// <summary>
    /// Number box for a size limit with its unit beside it. An empty box is the value -1.
    /// </summary>
    public class uctlSizelimit : UserControl
    {
        private TextBox mtxtValue;
        private Label mlbUnit;

        public event EventHandler Value_Changed;

        public uctlSizelimit()
        {
            mtxtValue = new TextBox { BorderStyle = BorderStyle.FixedSingle, Dock = DockStyle.Fill, TextAlign = HorizontalAlignment.Right };
            mlbUnit = new Label { Dock = DockStyle.Right, Width = 30, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
            // Control characters such as backspace still pass. Pasted text is not filtered here,
            // so PValue has to cope with any text.
            mtxtValue.KeyPress += (s, e) => e.Handled = !char.IsDigit(e.KeyChar) && !char.IsControl(e.KeyChar);
            mtxtValue.TextChanged += (s, e) => { if (Value_Changed != null) Value_Changed(this, e); };
            Controls.Add(mtxtValue);
            Controls.Add(mlbUnit);
            Height = mtxtValue.PreferredHeight;
        }

        public bool PAllowEmpty { get; set; }

        public string PUnit
        {
            get { return mlbUnit.Text; }
            set { mlbUnit.Text = value; }
        }

        public int PValue
        {
            get
            {
                int i;
                // Text too large for an int fails TryParse and reads as -1, the same as an empty
                // box.
                return int.TryParse(mtxtValue.Text, out i) && i >= 0 ? i : -1;
            }
            set { mtxtValue.Text = value < 0 ? string.Empty : value.ToString(); }
        }

        public bool PIsValid
        {
            // Non-digit or overflowing text is never valid; an empty box is valid only when
            // PAllowEmpty is set.
            get { return PValue >= 0 || (PAllowEmpty && mtxtValue.Text.Length == 0); }
        }

        /// <summary>
        /// min and max are in the shown unit; factor turns one unit into bytes for the message.
        /// </summary>
        public bool MCheckSizeLimits(int min, int max, int factor, out string strErr)
        {
            strErr = string.Empty;
            int i = PValue;
            if (i >= min && i <= max) return true;
            // The byte figures are computed as long, so max times factor cannot overflow an int.
            // For example, min 1, max 2097151, factor 1024 and unit kB give "1 - 2097151 kB (1,024
            // - 2,147,482,624 bytes)" under an English culture.
            strErr = string.Format("{0} - {1} {2} ({3:N0} - {4:N0} bytes)", min, max, PUnit, (long)min * factor, (long)max * factor);
            return false;
        }
    }
}
