/*
 * Offers a drop-down of three security modes, where each index maps onto an entry of maOptions.
 * Setting PSelectedOption splits the value into a mode and extra flag bits, selects the mode under
 * the mfLoading guard, and keeps the flags so the getter can OR them back in. A user change of
 * mode raises Change_Port with the new mode's default port when the current port was 0 or the old
 * mode's default. SettingsChanged is raised after that.
 */
using System;
using System.Windows.Forms;
using RenroLin;
using TalneFen;

namespace Lannetra.Config
{
    /// <summary>
    /// Choice of the connection security. A change of choice proposes the new default port
    /// (Change_Port) when the current port was the default of the old choice.
    /// </summary>
    public class uctlSSL : UserControl
    {
        public class oclEventArgsPortChange : EventArgs
        {
            public oclEventArgsPortChange(int newPort) { NewPort = newPort; }
            public int NewPort { get; private set; }
        }

        /// <summary>
        /// The order must match the three texts added in the constructor, because combo index 0, 1
        /// and 2 is turned into these entries.
        /// </summary>
        private static readonly oclVBSmtpClient.SSLOption[] maOptions = {
            oclVBSmtpClient.SSLOption.NoSSL, oclVBSmtpClient.SSLOption.SSLImplicit, oclVBSmtpClient.SSLOption.SSLExplicit };
        private ComboBox mcmbOption;
        private oclVBSmtpClient.SSLOption mFlags;   // bits kept beside the mode, e.g. no certificate check
        /// <summary>
        /// While this is true, SelectedIndexChanged only records the mode and raises no events.
        /// </summary>
        private bool mfLoading;

        public event EventHandler SettingsChanged;
        public event EventHandler Change_Port;

        public uctlSSL()
        {
            mcmbOption = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Top };
            mcmbOption.Items.AddRange(new object[] { "No encryption", "SSL/TLS (implicit)", "STARTTLS (explicit)" });
            mcmbOption.SelectedIndex = 0;
            mcmbOption.SelectedIndexChanged += mcmbOption_SelectedIndexChanged;
            Controls.Add(mcmbOption);
            Height = mcmbOption.Height;
        }

        public oclConfig.oeMailProtocol PProtocol { get; set; }

        public int PCurrentPort { get; set; }

        public bool PfNotSelected
        {
            get { return mcmbOption.SelectedIndex < 0; }
            // Setting false does nothing. The guard keeps the cleared selection from proposing a
            // port or raising SettingsChanged.
            set { if (value) { mfLoading = true; mcmbOption.SelectedIndex = -1; mfLoading = false; } }
        }

        public oclVBSmtpClient.SSLOption PSelectedOption
        {
            // With no selection, only the kept flag bits are returned.
            get { return mcmbOption.SelectedIndex < 0 ? mFlags : maOptions[mcmbOption.SelectedIndex] | mFlags; }
            set
            {
                // The returned mode is stripped from value, and the remaining bits are kept in
                // mFlags for the getter.
                oclVBSmtpClient.SSLOption mode = oclConfig.SslOptionWithoutCertifValidation(value);
                mFlags = value & ~mode;
                mfLoading = true;
                // A mode that is not in maOptions gives IndexOf -1 and falls back to index 0, no
                // encryption.
                mcmbOption.SelectedIndex = Math.Max(0, Array.IndexOf(maOptions, mode));
                mfLoading = false;
            }
        }

        public int PDefaultPortForSelectedOption
        {
            get { return oclConfig.DefaultPort(PSelectedOption, PProtocol); }
        }

        private oclVBSmtpClient.SSLOption mPrevious = oclVBSmtpClient.SSLOption.NoSSL;
        private void mcmbOption_SelectedIndexChanged(object sender, EventArgs e)
        {
            oclVBSmtpClient.SSLOption previous = mPrevious;
            // mPrevious is updated even while loading, so the next user change compares against
            // the mode that code set.
            mPrevious = PSelectedOption;
            if (mfLoading) return;
            int iOldDefault = oclConfig.DefaultPort(previous, PProtocol);
            // A port the user typed is left alone. The port is replaced only when it was unset (0)
            // or still the old mode's default, and only if a Change_Port handler is attached.
            if ((PCurrentPort == 0 || PCurrentPort == iOldDefault) && Change_Port != null)
            {
                PCurrentPort = PDefaultPortForSelectedOption;
                Change_Port(this, new oclEventArgsPortChange(PCurrentPort));
            }
            // Raised on every user change, whether or not the port was replaced.
            if (SettingsChanged != null) SettingsChanged(this, EventArgs.Empty);
        }
    }
}
