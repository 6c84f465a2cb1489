using System;
using System.Windows.Forms;

namespace GenUtilC
{
	/// <summary>Wait cursor for the span of a using block.</summary>
	public class CHourGlass : IDisposable
	{
		private static bool mfEnabled = true;
		private Cursor mcurSaved;
		private bool mfSet;

		/// <summary>
		/// Turns the wait cursor on or off at once and allows or stops the wait cursor of new
		/// instances.
		/// </summary>
		public static bool Enabled
		{
			get { return mfEnabled; }
			set
			{
				mfEnabled = value;
				Cursor.Current = value ? Cursors.WaitCursor : Cursors.Default;
			}
		}

		public CHourGlass(bool fSetMousePointer)
		{
			if (fSetMousePointer && mfEnabled)
			{
				mcurSaved = Cursor.Current;
				Cursor.Current = Cursors.WaitCursor;
				mfSet = true;
			}
		}

		public void Dispose()
		{
			if (mfSet)
			{
				Cursor.Current = mcurSaved ?? Cursors.Default;
				mfSet = false;
			}
		}
	}
}
