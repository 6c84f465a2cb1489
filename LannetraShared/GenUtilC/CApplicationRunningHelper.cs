using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace GenUtilC
{
	/// <summary>
	/// Single instance per program. Window messages broadcast to another process are not
	/// available under Mono, so the running instance is found through a locked file in the temp
	/// folder (a record lock, released when the process ends) and is not asked to show itself.
	/// </summary>
	public static class CApplicationRunningHelper
	{
		private static string mstrAppName = string.Empty;
		// Lock files held until the process ends, by name.
		private static readonly Dictionary<string, FileStream> mdicLocks = new Dictionary<string, FileStream>(StringComparer.OrdinalIgnoreCase);

		/// <summary>Takes the identity of this program (its entry assembly name).</summary>
		public static void DoRegisterWindowMessage()
		{
			Assembly asm = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
			mstrAppName = asm.GetName().Name;
		}

		/// <summary>True if another process of this program already runs (the caller then exits).</summary>
		public static bool AlreadyRunning()
		{
			if (string.IsNullOrEmpty(mstrAppName)) DoRegisterWindowMessage();
			return !TakeLockFile(mstrAppName);
		}

		/// <summary>
		/// Locks the file "&lt;name&gt;.lock" in the temp folder for this process. False if another
		/// process holds it.
		/// </summary>
		internal static bool TakeLockFile(string strName)
		{
			string strKey = oclUtilC.KeepOnlyLettersAndNumbers(strName);
			lock (mdicLocks)
			{
				if (mdicLocks.ContainsKey(strKey)) return true;
				FileStream fs = null;
				try
				{
					fs = new FileStream(Path.Combine(Path.GetTempPath(), strKey + ".lock"), FileMode.OpenOrCreate,
						FileAccess.ReadWrite, FileShare.ReadWrite | FileShare.Delete);
					fs.Lock(0, 1);
					mdicLocks[strKey] = fs;
					return true;
				}
				catch (IOException)
				{
					if (fs != null) fs.Dispose();
					return false;
				}
			}
		}

		/// <summary>No other instance can post its "show yourself" message under Mono.</summary>
		public static bool IsShowFirstInstanceMessage(Message m)
		{
			return false;
		}

		public static void ShowWindowToFront(IntPtr hWnd)
		{
			var frm = Control.FromHandle(hWnd) as Form;
			if (frm == null) return;
			frm.BringToFront();
			frm.Activate();
		}
	}
}
