using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;

namespace GenUtilC
{
	/// <summary>
	/// General helpers shared by the service, the configuration tool and the remote control.
	/// </summary>
	public static class oclUtilC
	{
		#region "strings"

		/// <summary>
		/// Returns the text before the first strSep and leaves the text after it in strLine. When
		/// strSep is absent the whole line is returned and strLine becomes empty. Ordinal match.
		/// </summary>
		public static string Token(ref string strLine, string strSep)
		{
			return TokenEx(ref strLine, strSep, StringComparison.Ordinal);
		}

		/// <summary>Token with a chosen comparison.</summary>
		public static string TokenEx(ref string strLine, string strSep, StringComparison cmp)
		{
			if (strLine == null)
			{
				strLine = string.Empty;
				return string.Empty;
			}
			int intPos = strLine.IndexOf(strSep ?? string.Empty, cmp);
			string strToken;
			if (intPos >= 0)
			{
				strToken = strLine.Substring(0, intPos);
				strLine = strLine.Substring(intPos + (strSep ?? string.Empty).Length);
			}
			else
			{
				strToken = strLine;
				strLine = string.Empty;
			}
			return strToken;
		}

		/// <summary>
		/// Visual Basic Like (* ? # [..] [!..]), case-insensitive. Throws ArgumentException on a
		/// malformed pattern; callers use that to validate user patterns.
		/// </summary>
		public static bool StringLike(string strText, string strPattern)
		{
			return LikeOperator.LikeString(strText ?? string.Empty, strPattern ?? string.Empty, CompareMethod.Text);
		}

		/// <summary>True if strText starts with strPrefix, which may hold Like wildcards.</summary>
		public static bool StringStartswithWCard(string strPrefix, string strText)
		{
			return StringLike(strText, strPrefix + "*");
		}

		/// <summary>Case-insensitive replace-all, also usable as an extension method.</summary>
		public static string ReplaceCaseInsensitive(this string strSrc, string strFind, string strRepl)
		{
			if (string.IsNullOrEmpty(strSrc) || string.IsNullOrEmpty(strFind)) return strSrc;
			strRepl = strRepl ?? string.Empty;
			var sb = new StringBuilder();
			int intStart = 0;
			int intPos;
			while ((intPos = strSrc.IndexOf(strFind, intStart, StringComparison.OrdinalIgnoreCase)) >= 0)
			{
				sb.Append(strSrc, intStart, intPos - intStart).Append(strRepl);
				intStart = intPos + strFind.Length;
			}
			sb.Append(strSrc, intStart, strSrc.Length - intStart);
			return sb.ToString();
		}

		/// <summary>Makes the text one line: CR LF, CR and LF each become one space. Null-safe.</summary>
		public static string RemoveAllCrLf(string strIn)
		{
			if (string.IsNullOrEmpty(strIn)) return strIn;
			return strIn.Replace("\r\n", " ").Replace('\r', ' ').Replace('\n', ' ');
		}

		public static string RemoveTrailingCrLf(string strIn)
		{
			if (string.IsNullOrEmpty(strIn)) return strIn;
			return strIn.TrimEnd('\r', '\n');
		}

		/// <summary>Replaces every control character (below 0x20) with strReplacement.</summary>
		public static string ReplaceNonPrinting(string strIn, string strReplacement)
		{
			if (string.IsNullOrEmpty(strIn)) return strIn;
			var sb = new StringBuilder(strIn.Length);
			foreach (char c in strIn)
			{
				if (c < ' ') sb.Append(strReplacement);
				else sb.Append(c);
			}
			return sb.ToString();
		}

		/// <summary>The last non-empty line of a multi-line text; "" for none.</summary>
		public static string LastLine(string strIn)
		{
			if (string.IsNullOrEmpty(strIn)) return string.Empty;
			string[] arrLines = strIn.Split(new[] { "\r\n", "\n", "\r" }, StringSplitOptions.RemoveEmptyEntries);
			for (int i = arrLines.Length - 1; i >= 0; i--)
			{
				if (arrLines[i].Trim().Length > 0) return arrLines[i];
			}
			return string.Empty;
		}

		public static string KeepOnlyLettersAndNumbers(string strIn)
		{
			if (string.IsNullOrEmpty(strIn)) return string.Empty;
			return new string(strIn.Where(char.IsLetterOrDigit).ToArray());
		}

		/// <summary>
		/// Splits at chSep, trims the parts and drops empty ones at the start (fLeading), at the
		/// end (fTrailing) and in between (fDoubled). " a ; b ;;c " gives "a;b;c".
		/// </summary>
		public static string RemovePattern(string strIn, char chSep, bool fLeading, bool fTrailing, bool fDoubled)
		{
			if (string.IsNullOrEmpty(strIn)) return strIn;
			var lstParts = strIn.Split(chSep).Select(s => s.Trim()).ToList();
			while (fLeading && lstParts.Count > 0 && lstParts[0].Length == 0) lstParts.RemoveAt(0);
			while (fTrailing && lstParts.Count > 0 && lstParts[lstParts.Count - 1].Length == 0) lstParts.RemoveAt(lstParts.Count - 1);
			if (fDoubled) lstParts = lstParts.Where(s => s.Length > 0).ToList();
			return string.Join(chSep.ToString(), lstParts);
		}

		/// <summary>Human-readable size, e.g. "512 bytes", "1.2 KB", "3.4 MB".</summary>
		public static string ShowSize(long lngBytes)
		{
			string[] arrUnits = { "KB", "MB", "GB", "TB" };
			if (Math.Abs(lngBytes) < 1024) return lngBytes.ToString() + " bytes";
			double dbl = lngBytes;
			int i = -1;
			do
			{
				dbl /= 1024;
				i++;
			} while (Math.Abs(dbl) >= 1024 && i < arrUnits.Length - 1);
			return dbl.ToString("0.#") + " " + arrUnits[i];
		}

		/// <summary>Parses an integer; -1 if the text is not one.</summary>
		public static int ConvertValue(string strValue)
		{
			int intValue;
			return int.TryParse((strValue ?? string.Empty).Trim(), out intValue) ? intValue : -1;
		}

		/// <summary>Parses an integer; 0 if the text is not one.</summary>
		public static int ZeroForInvalid(string strValue)
		{
			int intValue;
			return int.TryParse((strValue ?? string.Empty).Trim(), out intValue) ? intValue : 0;
		}

		/// <summary>Removes empty and duplicate (case-insensitive) entries; null when none is left.</summary>
		public static string[] CleanUpArray(string[] arrIn)
		{
			if (arrIn == null) return null;
			var lst = new List<string>();
			foreach (string str in arrIn)
			{
				if (string.IsNullOrEmpty(str)) continue;
				if (!lst.Contains(str, StringComparer.OrdinalIgnoreCase)) lst.Add(str);
			}
			return lst.Count == 0 ? null : lst.ToArray();
		}

		public static List<string> AddToListIfNotInIt(List<string> lst, string strValue)
		{
			bool fAdded;
			return AddToListIfNotInIt(lst, strValue, out fAdded);
		}

		/// <summary>
		/// Adds strValue unless the list already holds it (case-insensitive). A null list is
		/// replaced by a new one; a given list is changed in place.
		/// </summary>
		public static List<string> AddToListIfNotInIt(List<string> lst, string strValue, out bool fAdded)
		{
			if (lst == null) lst = new List<string>();
			fAdded = !lst.Contains(strValue, StringComparer.OrdinalIgnoreCase);
			if (fAdded) lst.Add(strValue);
			return lst;
		}

		/// <summary>Removes every case-insensitive match; a null list is left alone.</summary>
		public static void RemoveValueFromList(List<string> lst, string strValue)
		{
			if (lst == null) return;
			lst.RemoveAll(s => string.Equals(s, strValue, StringComparison.OrdinalIgnoreCase));
		}

		/// <summary>
		/// The key of the character after a single '&amp;' (None if there is none). The '&amp;' is
		/// taken out of the text, "&amp;&amp;" becomes "&amp;".
		/// </summary>
		public static Keys AltAccelerator(ref string strText)
		{
			Keys key = Keys.None;
			if (string.IsNullOrEmpty(strText)) return key;
			var sb = new StringBuilder();
			for (int i = 0; i < strText.Length; i++)
			{
				char c = strText[i];
				if (c == '&' && i + 1 < strText.Length)
				{
					char cNext = strText[++i];
					sb.Append(cNext);
					if (cNext != '&' && key == Keys.None)
					{
						char cUp = char.ToUpperInvariant(cNext);
						if (cUp >= 'A' && cUp <= 'Z') key = Keys.A + (cUp - 'A');
						else if (cUp >= '0' && cUp <= '9') key = Keys.D0 + (cUp - '0');
					}
				}
				else sb.Append(c);
			}
			strText = sb.ToString();
			return key;
		}

		#endregion "strings"

		#region "files, paths, system"

		/// <summary>Code page of the Windows ini and text files (1252, or Latin-1 if missing).</summary>
		internal static Encoding AnsiEncoding
		{
			get
			{
				if (mEncAnsi == null)
				{
					try { mEncAnsi = Encoding.GetEncoding(1252); }
					catch (Exception) { mEncAnsi = Encoding.GetEncoding(28591); }
				}
				return mEncAnsi;
			}
		}
		private static Encoding mEncAnsi;

		/// <summary>Folder of the running program, without a trailing separator.</summary>
		public static string AppPath()
		{
			return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
		}

		/// <summary>Full path of the running program.</summary>
		public static string ExeFullPath()
		{
			Assembly asm = Assembly.GetEntryAssembly();
			if (asm != null) return asm.Location;
			return Process.GetCurrentProcess().MainModule.FileName;
		}

		/// <summary>Version of the running program, "major.minor.build".</summary>
		public static string ConstructAppVersionNumber()
		{
			Version ver = (Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly()).GetName().Version;
			return string.Format("{0}.{1}.{2}", ver.Major, ver.Minor, ver.Build);
		}

		/// <summary>Reads the whole file; throws when it is locked or access is denied.</summary>
		public static string FileToString(string strPath)
		{
			return File.ReadAllText(strPath, AnsiEncoding);
		}

		public static bool CheckCreateFolder(string strFolder, out string strErrMsg)
		{
			strErrMsg = string.Empty;
			try
			{
				if (!Directory.Exists(strFolder)) Directory.CreateDirectory(strFolder);
				return true;
			}
			catch (Exception ex)
			{
				strErrMsg = ex.Message;
				return false;
			}
		}

		public static bool IsUncPath(string strPath)
		{
			return !string.IsNullOrEmpty(strPath) && strPath.StartsWith(@"\\", StringComparison.Ordinal);
		}

		/// <summary>True on Windows Vista / Server 2008 or later; false on any other system.</summary>
		public static bool IsWindows2k8()
		{
			return Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
		}

		[DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
		private static extern int GetShortPathName(string lpszLongPath, StringBuilder lpszShortPath, int cchBuffer);

		/// <summary>The 8.3 short path on Windows; the path unchanged on other systems.</summary>
		public static string ShortPathName(string strPath)
		{
			if (Environment.OSVersion.Platform != PlatformID.Win32NT || string.IsNullOrEmpty(strPath)) return strPath;
			var sb = new StringBuilder(1024);
			int intLen = GetShortPathName(strPath, sb, sb.Capacity);
			return intLen > 0 && intLen < sb.Capacity ? sb.ToString() : strPath;
		}

		/// <summary>True if strServiceExe exists in strAppPath, or in AppPath() when strAppPath is empty.</summary>
		public static bool RunsOnCommtaskMachine(string strAppPath, string strServiceExe)
		{
			string strFolder = string.IsNullOrEmpty(strAppPath) ? AppPath() : strAppPath;
			return File.Exists(Path.Combine(strFolder, strServiceExe));
		}

		/// <summary>Reads a string value; strDefault if the key or value is missing.</summary>
		public static string GetRegValue(RegistryKey hkey, string strSubkey, string strValueName, string strDefault)
		{
			try
			{
				RegistryKey hkeyOpen = hkey.OpenSubKey(strSubkey, false);
				if (hkeyOpen == null) return strDefault;
				// A value stored with a non-string kind yields null here rather than the default.
				return hkeyOpen.GetValue(strValueName, strDefault) as string;
			}
			catch (Exception)
			{
				return strDefault;
			}
		}

		/// <summary>
		/// Configuration tool arguments: /i "ini file or folder" (install mode with that config),
		/// /app "folder" (application folder), /wizard, /touch (flag the config changed, no UI),
		/// /stop (stop the service, no UI). Case-insensitive.
		/// </summary>
		public static void CommandLineArgs(string[] args, out bool fSlashI, out string strConfigPath, out string strAppPath,
			out bool fTagg, out bool fTouch, out bool fStop)
		{
			fSlashI = false; strConfigPath = string.Empty; strAppPath = string.Empty;
			fTagg = false; fTouch = false; fStop = false;
			if (args == null) return;
			for (int i = 0; i < args.Length; i++)
			{
				string strArg = args[i].Trim();
				if (string.Equals(strArg, "/i", StringComparison.InvariantCultureIgnoreCase))
				{
					fSlashI = true;
					if (i + 1 < args.Length) strConfigPath = args[++i].Trim().Trim('"');
				}
				else if (string.Equals(strArg, "/app", StringComparison.InvariantCultureIgnoreCase))
				{
					if (i + 1 < args.Length) strAppPath = args[++i].Trim().Trim('"');
				}
				else if (string.Equals(strArg, "/wizard", StringComparison.InvariantCultureIgnoreCase)) fTagg = true;
				else if (string.Equals(strArg, "/touch", StringComparison.InvariantCultureIgnoreCase)) fTouch = true;
				else if (string.Equals(strArg, "/stop", StringComparison.InvariantCultureIgnoreCase)) fStop = true;
			}
		}

		/// <summary>
		/// True if another process already runs under strName. A Mono named mutex is not shared
		/// between processes, so a locked file in the temp folder is the cross-process check; the
		/// mutex is handed out for the caller to keep until Main ends.
		/// </summary>
		public static bool PrevInstanceIsRunning(string strName, out Mutex objMutex)
		{
			bool fCreatedNew;
			objMutex = new Mutex(true, KeepOnlyLettersAndNumbers(strName), out fCreatedNew);
			return !fCreatedNew || !CApplicationRunningHelper.TakeLockFile(strName);
		}

		/// <summary>Local IP addresses (IPv4 only if fIPv4Only; loopback only if fIncludeLoopback).</summary>
		public static string[] IpAddressesForLocalMachine(bool fIPv4Only, bool fIncludeLoopback)
		{
			var lst = new List<string>();
			foreach (NetworkInterface ni in NetworkInterface.GetAllNetworkInterfaces())
			{
				if (ni.OperationalStatus != OperationalStatus.Up && ni.NetworkInterfaceType != NetworkInterfaceType.Loopback) continue;
				foreach (UnicastIPAddressInformation ua in ni.GetIPProperties().UnicastAddresses)
				{
					if (fIPv4Only && ua.Address.AddressFamily != AddressFamily.InterNetwork) continue;
					if (!fIncludeLoopback && System.Net.IPAddress.IsLoopback(ua.Address)) continue;
					string strIp = ua.Address.ToString();
					if (!lst.Contains(strIp)) lst.Add(strIp);
				}
			}
			return lst.ToArray();
		}

		#endregion "files, paths, system"

		#region "windows forms"

		public static bool ShiftKeyPressed()
		{
			return (Control.ModifierKeys & Keys.Shift) == Keys.Shift;
		}

		public static bool RectangleIsOnScreen(Rectangle rect)
		{
			return Screen.AllScreens.Any(s => s.WorkingArea.IntersectsWith(rect));
		}

		public static bool BrowseForIni(string strTitle, out string strIniPath)
		{
			strIniPath = string.Empty;
			using (var ofd = new OpenFileDialog())
			{
				ofd.Title = strTitle;
				ofd.Filter = "Configuration (*.ini)|*.ini|All files (*.*)|*.*";
				ofd.CheckFileExists = true;
				if (ofd.ShowDialog() != DialogResult.OK) return false;
				strIniPath = ofd.FileName;
				return true;
			}
		}

		/// <summary>Makes the TextBox behind the handle accept digits (and editing keys) only.</summary>
		public static void TextboxRestrictToNumbers(IntPtr hWndTextBox)
		{
			var tb = Control.FromHandle(hWndTextBox) as TextBoxBase;
			if (tb == null) return;
			tb.KeyPress -= DigitsOnly_KeyPress;
			tb.KeyPress += DigitsOnly_KeyPress;
		}

		private static void DigitsOnly_KeyPress(object sender, KeyPressEventArgs e)
		{
			if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar)) e.Handled = true;
		}

		/// <summary>Draws the caption and the border of a GroupBox in its Paint handler.</summary>
		public static void DrawGroupBox(Color clrBack, GroupBox gb, Graphics g, Color clrText, Color clrBorder)
		{
			g.Clear(clrBack);
			SizeF sizeText = g.MeasureString(gb.Text, gb.Font);
			int intTop = (int)(sizeText.Height / 2);
			var rect = new Rectangle(0, intTop, gb.Width - 1, gb.Height - intTop - 1);
			using (var pen = new Pen(clrBorder))
			{
				g.DrawLine(pen, rect.Left, rect.Top, rect.Left + 6, rect.Top);
				g.DrawLine(pen, rect.Left + 8 + (int)sizeText.Width, rect.Top, rect.Right, rect.Top);
				g.DrawLine(pen, rect.Left, rect.Top, rect.Left, rect.Bottom);
				g.DrawLine(pen, rect.Right, rect.Top, rect.Right, rect.Bottom);
				g.DrawLine(pen, rect.Left, rect.Bottom, rect.Right, rect.Bottom);
			}
			using (var brush = new SolidBrush(gb.Enabled ? clrText : SystemColors.GrayText))
			{
				g.DrawString(gb.Text, gb.Font, brush, 7, 0);
			}
		}

		/// <summary>Owner-draws one tab header (selected tab in bold).</summary>
		public static void TabControl_DrawItem(TabControl tc, DrawItemEventArgs e)
		{
			TabPage tp = tc.TabPages[e.Index];
			bool fSelected = e.Index == tc.SelectedIndex;
			using (var brush = new SolidBrush(fSelected ? SystemColors.Window : SystemColors.Control))
			{
				e.Graphics.FillRectangle(brush, e.Bounds);
			}
			using (var font = new Font(e.Font ?? tc.Font, fSelected ? FontStyle.Bold : FontStyle.Regular))
			{
				TextRenderer.DrawText(e.Graphics, tp.Text, font, e.Bounds, tp.ForeColor,
					TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
			}
		}

		/// <summary>One link per URL: the whole label text, or the [bracketed] parts in order.</summary>
		public static void LinkLabelAddLink(LinkLabel lbl, params string[] arrUrls)
		{
			lbl.Links.Clear();
			string strText = lbl.Text ?? string.Empty;
			if (strText.IndexOf('[') < 0)
			{
				if (arrUrls.Length > 0 && !string.IsNullOrEmpty(arrUrls[0])) lbl.Links.Add(0, strText.Length, arrUrls[0]);
				return;
			}
			var sb = new StringBuilder();
			var lstRegions = new List<int[]>();
			int intOpen = -1;
			foreach (char c in strText)
			{
				if (c == '[') intOpen = sb.Length;
				else if (c == ']' && intOpen >= 0)
				{
					lstRegions.Add(new[] { intOpen, sb.Length - intOpen });
					intOpen = -1;
				}
				else sb.Append(c);
			}
			lbl.Text = sb.ToString();
			for (int i = 0; i < lstRegions.Count && i < arrUrls.Length; i++)
			{
				if (!string.IsNullOrEmpty(arrUrls[i])) lbl.Links.Add(lstRegions[i][0], lstRegions[i][1], arrUrls[i]);
			}
		}

		/// <summary>
		/// Two display text / URL pairs. "{0}" and "{1}" in the label text stand for the texts;
		/// without them the texts are appended. An empty pair gives no link.
		/// </summary>
		public static void LinkLabelAddLink(LinkLabel lbl, string strText1, string strUrl1, string strText2, string strUrl2)
		{
			lbl.Links.Clear();
			string strLabel = lbl.Text ?? string.Empty;
			string[] arrTexts = { strText1 ?? string.Empty, strText2 ?? string.Empty };
			string[] arrUrls = { strUrl1, strUrl2 };
			var lstLinks = new List<int[]>();
			for (int i = 0; i < 2; i++)
			{
				if (arrTexts[i].Length == 0) continue;
				string strPlace = "{" + i + "}";
				int intPos = strLabel.IndexOf(strPlace, StringComparison.Ordinal);
				if (intPos >= 0) strLabel = strLabel.Remove(intPos, strPlace.Length).Insert(intPos, arrTexts[i]);
				else
				{
					if (strLabel.Length > 0) strLabel += " ";
					intPos = strLabel.Length;
					strLabel += arrTexts[i];
				}
				if (!string.IsNullOrEmpty(arrUrls[i])) lstLinks.Add(new[] { intPos, arrTexts[i].Length, i });
			}
			lbl.Text = strLabel;
			foreach (int[] link in lstLinks) lbl.Links.Add(link[0], link[1], arrUrls[link[2]]);
		}

		/// <summary>Opens the URL in the clicked link's LinkData with the shell.</summary>
		public static void LinkLabelOpenLink(LinkLabelLinkClickedEventArgs e)
		{
			string strUrl = e.Link.LinkData as string;
			if (string.IsNullOrEmpty(strUrl)) return;
			e.Link.Visited = true;
			Process.Start(new ProcessStartInfo(strUrl) { UseShellExecute = true });
		}

		#endregion "windows forms"
	}
}
