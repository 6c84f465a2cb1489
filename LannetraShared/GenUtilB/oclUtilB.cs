using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace GenUtilB
{
	/// <summary>Helpers for protected ini values and a few dialog details.</summary>
	public static class oclUtilB
	{
		/// <summary>
		/// XOR of each character with the key, repeated over the text. Applying it twice with the
		/// same key gives the original text back, so one call encodes and decodes.
		/// </summary>
		public static void Encrypt(ref string strData, string strKey)
		{
			if (string.IsNullOrEmpty(strData) || string.IsNullOrEmpty(strKey)) return;
			var arrChars = strData.ToCharArray();
			for (int i = 0; i < arrChars.Length; i++)
				arrChars[i] = (char)(arrChars[i] ^ strKey[i % strKey.Length]);
			strData = new string(arrChars);
		}

		/// <summary>The text as hex digits of its UTF-8 bytes (two per ASCII character).</summary>
		public static string StrToHex(string strIn)
		{
			if (string.IsNullOrEmpty(strIn)) return string.Empty;
			var sb = new StringBuilder();
			foreach (byte b in Encoding.UTF8.GetBytes(strIn)) sb.Append(b.ToString("X2"));
			return sb.ToString();
		}

		/// <summary>Reverse of StrToHex.</summary>
		public static string HextoStr(string strHex)
		{
			if (string.IsNullOrEmpty(strHex)) return string.Empty;
			var arrBytes = new byte[strHex.Length / 2];
			for (int i = 0; i < arrBytes.Length; i++)
				arrBytes[i] = Convert.ToByte(strHex.Substring(2 * i, 2), 16);
			return Encoding.UTF8.GetString(arrBytes);
		}

		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		private static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, string lParam);
		private const int EM_SETCUEBANNER = 0x1501;

		/// <summary>Grey placeholder text (Windows only; Mono's TextBox has none, so nothing is shown there).</summary>
		public static void SetCueText(TextBox tb, string strCue)
		{
			if (Environment.OSVersion.Platform != PlatformID.Win32NT) return;
			SendMessage(tb.Handle, EM_SETCUEBANNER, IntPtr.Zero, strCue);
		}

		/// <summary>Modal input box (title first, then prompt); "" on cancel.</summary>
		public static string VbInputbox(string strTitle, string strPrompt)
		{
			return Interaction.InputBox(strPrompt, strTitle, string.Empty, -1, -1);
		}
	}
}
