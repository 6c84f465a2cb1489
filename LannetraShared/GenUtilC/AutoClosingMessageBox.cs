/*
 * Builds a modal dialog in code with an optional system icon, a wrapping label and an OK button,
 * then closes it when a timer fires. IconFor maps the icon choice to a system icon, or to none.
 * The Windows Forms timer ticks on the UI thread while ShowDialog runs its message loop, so its
 * handler can close the form directly.
 */
using System.Drawing;
using System.Windows.Forms;

namespace GenUtilC
{
	/// <summary>Modal message box that closes itself after a timeout.</summary>
	public static class AutoClosingMessageBox
	{
		/// <summary>
		/// intTimeout is in milliseconds; a value below 1000 is taken as seconds (some callers
		/// pass 30).
		/// </summary>
		public static void Show(string strText, string strCaption, MessageBoxIcon icon, int intTimeout)
		{
			// 30 becomes 30000 ms and 1500 stays 1500; zero or negative input stays zero or
			// negative here.
			int intMs = intTimeout < 1000 ? intTimeout * 1000 : intTimeout;
			using (var frm = new Form())
			using (var timer = new Timer())
			{
				frm.Text = strCaption;
				frm.FormBorderStyle = FormBorderStyle.FixedDialog;
				frm.StartPosition = FormStartPosition.CenterScreen;
				frm.MinimizeBox = false;
				frm.MaximizeBox = false;
				frm.ShowInTaskbar = false;
				frm.AutoSize = true;
				frm.AutoSizeMode = AutoSizeMode.GrowAndShrink;
				frm.Padding = new Padding(12);

				var pnl = new FlowLayoutPanel { AutoSize = true, FlowDirection = FlowDirection.TopDown, Dock = DockStyle.Fill };
				var row = new FlowLayoutPanel { AutoSize = true, FlowDirection = FlowDirection.LeftToRight };
				Icon ico = IconFor(icon);
				if (ico != null) row.Controls.Add(new PictureBox { Image = ico.ToBitmap(), SizeMode = PictureBoxSizeMode.AutoSize });
				// A maximum width of 480 with height 0 wraps long text and lets the label grow
				// downward.
				row.Controls.Add(new Label { Text = strText, AutoSize = true, MaximumSize = new Size(480, 0), Padding = new Padding(6) });
				var btn = new Button { Text = "OK", DialogResult = DialogResult.OK, Anchor = AnchorStyles.Right };
				pnl.Controls.Add(row);
				pnl.Controls.Add(btn);
				frm.Controls.Add(pnl);
				frm.AcceptButton = btn;

				// Timer.Interval rejects values below 1, so a zero or negative timeout closes the
				// box on the first tick.
				timer.Interval = intMs > 0 ? intMs : 1;
				timer.Tick += (s, e) => { timer.Stop(); frm.Close(); };
				timer.Start();
				frm.ShowDialog();
			}
		}

		private static Icon IconFor(MessageBoxIcon icon)
		{
			switch (icon)
			{
				case MessageBoxIcon.Error: return SystemIcons.Error;           // also Hand, Stop
				case MessageBoxIcon.Warning: return SystemIcons.Warning;       // also Exclamation
				case MessageBoxIcon.Information: return SystemIcons.Information; // also Asterisk
				case MessageBoxIcon.Question: return SystemIcons.Question;
				// MessageBoxIcon.None lands here, so no picture is added.
				default: return null;
			}
		}
	}
}
