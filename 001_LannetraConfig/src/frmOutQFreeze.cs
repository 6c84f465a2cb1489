/*
 * Asks, as a modal dialog, whether to freeze queued messages until a date and time or to unfreeze
 * them, and whether to apply this to the selected messages or to all. After an OK result the
 * caller reads the choice from P_Freeze, P_FreezeUntil and P_AllMsg. The constructor's two flags
 * only decide which operation starts checked.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Lannetra.Config
{
    /// <summary>
    /// Asks whether the queued messages are to be frozen (and until when) or released, and
    /// whether this applies to the selected messages or to all.
    /// </summary>
    public class frmOutQFreeze : Form
    {
        private RadioButton radioFreeze, radioUnfreeze, radioSelected, radioAll;
        private DateTimePicker timepickUntil;

        public frmOutQFreeze(bool fFreezeOperationIsUnfreeze, bool fFreezeOperationIsFreeze)
        {
            Text = "Freeze messages";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(330, 210);

            GroupBox groupWhat = new GroupBox { Text = "Operation", Location = new Point(12, 8), Size = new Size(306, 80) };
            radioFreeze = new RadioButton { Text = "Freeze until", Location = new Point(12, 20), AutoSize = true };
            // The picker defaults to this time tomorrow and shows minutes only. The seconds of the
            // current time stay in Value, because only the display is trimmed.
            timepickUntil = new DateTimePicker { Location = new Point(130, 18), Width = 165, Format = DateTimePickerFormat.Custom,
                CustomFormat = "yyyy-MM-dd HH:mm", Value = DateTime.Now.AddDays(1) };
            radioUnfreeze = new RadioButton { Text = "Unfreeze", Location = new Point(12, 48), AutoSize = true };
            groupWhat.Controls.AddRange(new Control[] { radioFreeze, timepickUntil, radioUnfreeze });

            GroupBox groupWhich = new GroupBox { Text = "Messages", Location = new Point(12, 94), Size = new Size(306, 70) };
            radioSelected = new RadioButton { Text = "Selected messages", Location = new Point(12, 20), AutoSize = true, Checked = true };
            radioAll = new RadioButton { Text = "All messages in the queue", Location = new Point(12, 44), AutoSize = true };
            groupWhich.Controls.AddRange(new Control[] { radioSelected, radioAll });

            // Both buttons close the dialog through their DialogResult, and AcceptButton and
            // CancelButton map Enter and Escape to them.
            Button cmdOK = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(162, 174) };
            Button cmdCancel = new Button { Text = PmgResources.Properties.Resources.GEN_Cancel, DialogResult = DialogResult.Cancel, Location = new Point(243, 174) };
            Controls.AddRange(new Control[] { groupWhat, groupWhich, cmdOK, cmdCancel });
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;

            // All selected messages frozen: releasing them is proposed; otherwise freezing.
            radioUnfreeze.Checked = fFreezeOperationIsUnfreeze && !fFreezeOperationIsFreeze;
            // Flags (true, false) check Unfreeze; any other pair checks Freeze. Exactly one of the
            // two ends up checked.
            radioFreeze.Checked = !radioUnfreeze.Checked;
            // CheckedChanged fires when radioFreeze is both checked and unchecked, so the picker
            // follows either radio.
            radioFreeze.CheckedChanged += (s, e) => timepickUntil.Enabled = radioFreeze.Checked;
            // Set once by hand, because the radios were checked before the handler was attached.
            timepickUntil.Enabled = radioFreeze.Checked;
        }

        public bool P_Freeze { get { return radioFreeze.Checked; } }
        /// <summary>
        /// The picker value is returned whatever the operation, but it only applies when P_Freeze
        /// is true.
        /// </summary>
        public DateTime P_FreezeUntil { get { return timepickUntil.Value; } }
        /// <summary>
        /// False means the selected messages, which is the default choice.
        /// </summary>
        public bool P_AllMsg { get { return radioAll.Checked; } }
    }
}
