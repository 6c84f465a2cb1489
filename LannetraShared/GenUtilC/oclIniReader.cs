using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace GenUtilC
{
	/// <summary>
	/// Reads and writes an ini file the way the Windows profile functions do: section and key
	/// names are case-insensitive, values are trimmed and lose enclosing quotes, the first
	/// matching section and key count, a bool is written as "1"/"0". The file is read on every
	/// call (the service and the configuration tool share it), kept in its code page (1252
	/// unless it has a byte order mark) with CRLF line ends, and each write replaces the whole
	/// file at once through a temporary file.
	/// </summary>
	public class oclIniReader
	{
		private static readonly object mobjLock = new object();
		private readonly string mstrIniFile;

		public oclIniReader(string strIniFile)
		{
			mstrIniFile = strIniFile;
		}

		#region "read"

		public string ReadString(string strSection, string strKey, string strDefault)
		{
			string strValue;
			return TryRead(strSection, strKey, out strValue) ? strValue : strDefault;
		}

		/// <summary>strDefault when the key is missing or its value is not a whole number.</summary>
		public int ReadInteger(string strSection, string strKey, int intDefault)
		{
			string strValue;
			int intValue;
			if (TryRead(strSection, strKey, out strValue) && int.TryParse(strValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out intValue))
				return intValue;
			return intDefault;
		}

		/// <summary>Accepts "1"/"0" (any whole number, not 0 is true) and "true"/"false".</summary>
		public bool ReadBoolean(string strSection, string strKey, bool fDefault)
		{
			string strValue;
			if (!TryRead(strSection, strKey, out strValue)) return fDefault;
			int intValue;
			if (int.TryParse(strValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out intValue)) return intValue != 0;
			bool fValue;
			if (bool.TryParse(strValue, out fValue)) return fValue;
			return fDefault;
		}

		/// <summary>ReadString; a missing key is written with the default.</summary>
		public string ReadCreateString(string strSection, string strKey, string strDefault)
		{
			string strValue;
			if (TryRead(strSection, strKey, out strValue)) return strValue;
			Write(strSection, strKey, strDefault);
			return strDefault;
		}

		public int ReadCreateInteger(string strSection, string strKey, int intDefault)
		{
			string strValue;
			if (!TryRead(strSection, strKey, out strValue)) Write(strSection, strKey, intDefault);
			return ReadInteger(strSection, strKey, intDefault);
		}

		public bool ReadCreateBoolean(string strSection, string strKey, bool fDefault)
		{
			string strValue;
			if (!TryRead(strSection, strKey, out strValue)) Write(strSection, strKey, fDefault);
			return ReadBoolean(strSection, strKey, fDefault);
		}

		/// <summary>Key names of the section in file order; empty if there is no such section.</summary>
		public List<string> GetKeyNames(string strSection)
		{
			var lstKeys = new List<string>();
			List<string> lstLines = Load();
			int intSect = FindSection(lstLines, strSection);
			if (intSect < 0) return lstKeys;
			for (int i = intSect + 1; i < lstLines.Count && !IsSectionLine(lstLines[i]); i++)
			{
				string strKey, strValue;
				if (SplitKeyLine(lstLines[i], out strKey, out strValue) && !lstKeys.Contains(strKey, StringComparer.OrdinalIgnoreCase))
					lstKeys.Add(strKey);
			}
			return lstKeys;
		}

		#endregion "read"

		#region "write"

		public bool Write(string strSection, string strKey, int intValue)
		{
			return Write(strSection, strKey, intValue.ToString(CultureInfo.InvariantCulture));
		}

		public bool Write(string strSection, string strKey, bool fValue)
		{
			return Write(strSection, strKey, fValue ? "1" : "0");
		}

		/// <summary>Writes key=value, adding the section at the end if needed. A null value deletes the key.</summary>
		public bool Write(string strSection, string strKey, string strValue)
		{
			if (strValue == null) return DeleteKey(strSection, strKey);
			lock (mobjLock)
			{
				try
				{
					Encoding enc;
					List<string> lstLines = Load(out enc);
					string strNewLine = strKey + "=" + strValue;
					int intSect = FindSection(lstLines, strSection);
					if (intSect < 0)
					{
						if (lstLines.Count > 0 && lstLines[lstLines.Count - 1].Trim().Length > 0) lstLines.Add(string.Empty);
						lstLines.Add("[" + strSection + "]");
						lstLines.Add(strNewLine);
					}
					else
					{
						int intKey = FindKey(lstLines, intSect, strKey);
						if (intKey >= 0) lstLines[intKey] = strNewLine;
						else
						{
							// After the section's last key line, before trailing blank lines.
							int intIns = intSect + 1;
							for (int i = intSect + 1; i < lstLines.Count && !IsSectionLine(lstLines[i]); i++)
								if (lstLines[i].Trim().Length > 0) intIns = i + 1;
							lstLines.Insert(intIns, strNewLine);
						}
					}
					Save(lstLines, enc);
					return true;
				}
				catch (Exception)
				{
					return false;
				}
			}
		}

		/// <summary>Deletes the key; a null key deletes the whole section. True also when there was nothing to delete.</summary>
		public bool DeleteKey(string strSection, string strKey)
		{
			lock (mobjLock)
			{
				try
				{
					if (!File.Exists(mstrIniFile)) return true;
					Encoding enc;
					List<string> lstLines = Load(out enc);
					int intSect = FindSection(lstLines, strSection);
					if (intSect < 0) return true;
					if (strKey == null)
					{
						int intEnd = intSect + 1;
						while (intEnd < lstLines.Count && !IsSectionLine(lstLines[intEnd])) intEnd++;
						lstLines.RemoveRange(intSect, intEnd - intSect);
					}
					else
					{
						int intKey = FindKey(lstLines, intSect, strKey);
						if (intKey < 0) return true;
						lstLines.RemoveAt(intKey);
					}
					Save(lstLines, enc);
					return true;
				}
				catch (Exception)
				{
					return false;
				}
			}
		}

		#endregion "write"

		#region "file"

		private bool TryRead(string strSection, string strKey, out string strValue)
		{
			strValue = null;
			List<string> lstLines = Load();
			int intSect = FindSection(lstLines, strSection);
			if (intSect < 0) return false;
			int intKey = FindKey(lstLines, intSect, strKey);
			if (intKey < 0) return false;
			string strName;
			SplitKeyLine(lstLines[intKey], out strName, out strValue);
			if (strValue.Length >= 2 && (strValue[0] == '"' || strValue[0] == '\'') && strValue[strValue.Length - 1] == strValue[0])
				strValue = strValue.Substring(1, strValue.Length - 2);
			return true;
		}

		private List<string> Load()
		{
			Encoding enc;
			return Load(out enc);
		}

		private List<string> Load(out Encoding enc)
		{
			enc = oclUtilC.AnsiEncoding;
			var lstLines = new List<string>();
			if (string.IsNullOrEmpty(mstrIniFile) || !File.Exists(mstrIniFile)) return lstLines;
			using (var fs = new FileStream(mstrIniFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
			using (var sr = new StreamReader(fs, oclUtilC.AnsiEncoding, true))
			{
				string strLine;
				while ((strLine = sr.ReadLine()) != null) lstLines.Add(strLine);
				enc = sr.CurrentEncoding;
			}
			return lstLines;
		}

		private void Save(List<string> lstLines, Encoding enc)
		{
			string strTmp = mstrIniFile + "." + System.Diagnostics.Process.GetCurrentProcess().Id + ".tmp";
			var sb = new StringBuilder();
			foreach (string strLine in lstLines) sb.Append(strLine).Append("\r\n");
			File.WriteAllText(strTmp, sb.ToString(), enc);
			try
			{
				if (File.Exists(mstrIniFile)) File.Replace(strTmp, mstrIniFile, null);
				else File.Move(strTmp, mstrIniFile);
			}
			finally
			{
				if (File.Exists(strTmp)) File.Delete(strTmp);
			}
		}

		private static bool IsSectionLine(string strLine)
		{
			return strLine.TrimStart().StartsWith("[", StringComparison.Ordinal);
		}

		private static int FindSection(List<string> lstLines, string strSection)
		{
			for (int i = 0; i < lstLines.Count; i++)
			{
				string strLine = lstLines[i].Trim();
				if (!strLine.StartsWith("[", StringComparison.Ordinal)) continue;
				int intEnd = strLine.IndexOf(']');
				string strName = intEnd < 0 ? strLine.Substring(1) : strLine.Substring(1, intEnd - 1);
				if (string.Equals(strName.Trim(), (strSection ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase)) return i;
			}
			return -1;
		}

		private static int FindKey(List<string> lstLines, int intSect, string strKey)
		{
			for (int i = intSect + 1; i < lstLines.Count && !IsSectionLine(lstLines[i]); i++)
			{
				string strName, strValue;
				if (SplitKeyLine(lstLines[i], out strName, out strValue) &&
					string.Equals(strName, (strKey ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase))
					return i;
			}
			return -1;
		}

		private static bool SplitKeyLine(string strLine, out string strKey, out string strValue)
		{
			int intEq = strLine.IndexOf('=');
			if (intEq < 0)
			{
				strKey = strValue = null;
				return false;
			}
			strKey = strLine.Substring(0, intEq).Trim();
			strValue = strLine.Substring(intEq + 1).Trim();
			return strKey.Length > 0;
		}

		#endregion "file"
	}
}
