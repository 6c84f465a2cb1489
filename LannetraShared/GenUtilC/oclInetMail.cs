using System;
using System.Globalization;
using System.Net;
using System.Net.NetworkInformation;
using System.Text;
using System.Text.RegularExpressions;

namespace GenUtilC
{
	/// <summary>Internet mail helpers: addresses, SMTP replies, dates, host names.</summary>
	public static class oclInetMail
	{
		/// <summary>
		/// The leading 3-digit SMTP reply code ("550 5.7.1 ..." gives 550), else the first such code
		/// in the text, else 0. fTransient is true for a 4xx code.
		/// </summary>
		public static int GetReplyCode(string strResponse, out bool fTransient)
		{
			fTransient = false;
			if (string.IsNullOrEmpty(strResponse)) return 0;
			Match m = Regex.Match(strResponse.Trim(), @"^([2-5]\d\d)(?!\d)");
			if (!m.Success) m = Regex.Match(strResponse, @"(?<![\d.])([2-5]\d\d)(?=[ -]|$)");
			if (!m.Success) return 0;
			int intCode = int.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture);
			fTransient = intCode >= 400 && intCode < 500;
			return intCode;
		}

		/// <summary>"&lt;addr&gt;", without doubling brackets already there.</summary>
		public static string PutSmtpAddressInBrackets(string strAddr)
		{
			return "<" + RemoveBrackets(strAddr ?? string.Empty) + ">";
		}

		public static string RemoveBrackets(string strAddr)
		{
			if (strAddr == null) return null;
			return strAddr.Trim().Trim('<', '>').Trim();
		}

		/// <summary>The domain after the last '@', "" if there is none.</summary>
		public static string GetDomainSuffix(string strSmtpAddr)
		{
			string strAddr = RemoveBrackets(strSmtpAddr) ?? string.Empty;
			int intAt = strAddr.LastIndexOf('@');
			return intAt < 0 ? string.Empty : strAddr.Substring(intAt + 1);
		}

		/// <summary>"\"name\" &lt;addr&gt;", or the bare address when the name is empty.</summary>
		public static string MakeRfc822Address(string strAddr, string strDisplayName)
		{
			strAddr = RemoveBrackets(strAddr) ?? string.Empty;
			if (string.IsNullOrEmpty(strDisplayName)) return strAddr;
			return "\"" + strDisplayName.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\" <" + strAddr + ">";
		}

		/// <summary>
		/// Takes the first address off a header list (separated by ',' or ';' outside quotes,
		/// brackets and comments) and leaves the rest in strList. Forms: name &lt;addr&gt;,
		/// "name" &lt;addr&gt;, addr (name), addr. False when the entry holds no address.
		/// </summary>
		public static bool ParseRFC822Address(ref string strList, out string strAddress, out string strDisplayName)
		{
			strAddress = string.Empty;
			strDisplayName = string.Empty;
			if (string.IsNullOrEmpty(strList)) return false;

			// Cut the first entry.
			bool fQuote = false;
			int intAngle = 0, intParen = 0, intStart = 0, i;
			for (i = 0; i < strList.Length; i++)
			{
				char c = strList[i];
				if (c == '\\' && (fQuote || intParen > 0)) { i++; continue; }
				if (c == '"' && intParen == 0) fQuote = !fQuote;
				else if (fQuote) continue;
				else if (c == '(') intParen++;
				else if (c == ')' && intParen > 0) intParen--;
				else if (intParen > 0) continue;
				else if (c == '<') intAngle++;
				else if (c == '>' && intAngle > 0) intAngle--;
				else if (c == ':' && intAngle == 0) intStart = i + 1;	// group name "name: a, b;"
				else if ((c == ',' || c == ';') && intAngle == 0) break;
			}
			string strEntry = strList.Substring(intStart, Math.Min(i, strList.Length) - intStart);
			strList = i < strList.Length ? strList.Substring(i + 1).TrimStart() : string.Empty;

			// Split the entry into phrase, address and comment.
			var sbPhrase = new StringBuilder();
			var sbComment = new StringBuilder();
			var sbAngle = new StringBuilder();
			bool fInAngle = false, fHadAngle = false;
			fQuote = false; intParen = 0;
			for (i = 0; i < strEntry.Length; i++)
			{
				char c = strEntry[i];
				if (c == '\\' && (fQuote || intParen > 0) && i + 1 < strEntry.Length)
				{
					c = strEntry[++i];
					(intParen > 0 ? sbComment : fInAngle ? sbAngle : sbPhrase).Append(c);
					continue;
				}
				if (intParen > 0)
				{
					if (c == '(') intParen++;
					else if (c == ')') intParen--;
					if (intParen > 0) sbComment.Append(c);
					continue;
				}
				if (c == '"' && !fInAngle) { fQuote = !fQuote; continue; }
				if (!fQuote && c == '(') { intParen = 1; if (sbComment.Length > 0) sbComment.Append(' '); continue; }
				if (!fQuote && c == '<') { fInAngle = true; fHadAngle = true; continue; }
				if (!fQuote && c == '>' && fInAngle) { fInAngle = false; continue; }
				(fInAngle ? sbAngle : sbPhrase).Append(c);
			}

			string strPhrase = Regex.Replace(sbPhrase.ToString(), @"\s+", " ").Trim();
			string strComment = sbComment.ToString().Trim();
			if (fHadAngle)
			{
				strAddress = sbAngle.ToString().Trim();
				strDisplayName = strPhrase.Length > 0 ? strPhrase : strComment;
			}
			else
			{
				strAddress = strPhrase;
				strDisplayName = strComment;
			}
			return strAddress.Length > 0;
		}

		/// <summary>
		/// Checks the syntax local@domain. fReturnPathEmpty is true when the address is empty or
		/// "&lt;&gt;".
		/// </summary>
		public static bool ValidSmtpAddr(string strAddr, out bool fReturnPathEmpty)
		{
			string strBare = RemoveBrackets(strAddr) ?? string.Empty;
			fReturnPathEmpty = strBare.Length == 0;
			if (fReturnPathEmpty) return false;
			int intAt = strBare.LastIndexOf('@');
			if (intAt <= 0 || intAt == strBare.Length - 1) return false;
			string strLocal = strBare.Substring(0, intAt);
			string strDomain = strBare.Substring(intAt + 1);
			if (!Regex.IsMatch(strLocal, @"^(""[^""\r\n]+""|[^\s<>()\[\],;:@""]+)$")) return false;
			if (strDomain.StartsWith("[") && strDomain.EndsWith("]"))
			{
				IPAddress ip;
				return IPAddress.TryParse(strDomain.Substring(1, strDomain.Length - 2).Replace("IPv6:", string.Empty), out ip);
			}
			string strErr;
			return ValidDnsName(strDomain, false, out strErr);
		}

		/// <summary>
		/// Checks and normalises an address typed by the user: a bare address, or name and
		/// address, which is written back as "name" &lt;addr&gt;.
		/// </summary>
		public static bool ValidSmtpAddr(ref string strAddr)
		{
			string strList = (strAddr ?? string.Empty).Trim();
			string strAddress, strName;
			if (!ParseRFC822Address(ref strList, out strAddress, out strName) || strList.Length > 0) return false;
			bool fEmpty;
			if (!ValidSmtpAddr(strAddress, out fEmpty)) return false;
			strAddr = MakeRfc822Address(strAddress, strName);
			return true;
		}

		/// <summary>Host name syntax: labels of letters, digits, '-' and '_', 1..63 long, 253 in all.</summary>
		public static bool ValidDnsName(string strHost, bool fAllowTrailingDot, out string strErrMsg)
		{
			strErrMsg = string.Empty;
			string strName = (strHost ?? string.Empty).Trim();
			if (fAllowTrailingDot && strName.EndsWith(".")) strName = strName.Substring(0, strName.Length - 1);
			if (strName.Length == 0)
			{
				strErrMsg = "The host name is empty.";
				return false;
			}
			if (strName.Length > 253)
			{
				strErrMsg = "The host name is longer than 253 characters.";
				return false;
			}
			foreach (string strLabel in strName.Split('.'))
			{
				if (strLabel.Length == 0 || strLabel.Length > 63)
				{
					strErrMsg = string.Format("The host name \"{0}\" has an empty or too long part.", strHost);
					return false;
				}
				if (!Regex.IsMatch(strLabel, @"^[A-Za-z0-9_]([A-Za-z0-9_-]*[A-Za-z0-9_])?$"))
				{
					strErrMsg = string.Format("The host name \"{0}\" contains a character that is not allowed ({1}).", strHost, strLabel);
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Strips the unique tag and what follows it in the local part ("john__x@dom" gives
		/// "john@dom"); true if the address carried the tag.
		/// </summary>
		public static bool CheckMakeUniqueTag(string strTag, ref string strAddr)
		{
			if (string.IsNullOrEmpty(strTag) || string.IsNullOrEmpty(strAddr)) return false;
			int intAt = strAddr.LastIndexOf('@');
			string strLocal = intAt < 0 ? strAddr : strAddr.Substring(0, intAt);
			int intTag = strLocal.IndexOf(strTag, StringComparison.OrdinalIgnoreCase);
			if (intTag <= 0) return false;
			strAddr = strLocal.Substring(0, intTag) + (intAt < 0 ? string.Empty : strAddr.Substring(intAt));
			return true;
		}

		/// <summary>The sender IP of a Received header value (the first [a.b.c.d] part), or "".</summary>
		public static string GetIpFromReceivedHeader(string strReceived)
		{
			if (string.IsNullOrEmpty(strReceived)) return string.Empty;
			foreach (Match m in Regex.Matches(strReceived, @"\[(?:IPv6:)?([0-9A-Fa-f:.]+)\]"))
			{
				IPAddress ip;
				if (IPAddress.TryParse(m.Groups[1].Value, out ip)) return ip.ToString();
			}
			return string.Empty;
		}

		/// <summary>RFC 822 date, e.g. "Mon, 02 Jan 2006 15:04:05 +0100".</summary>
		public static string DateRFC822(DateTime dat)
		{
			TimeSpan tsOffset = dat.Kind == DateTimeKind.Utc ? TimeSpan.Zero : TimeZoneInfo.Local.GetUtcOffset(dat);
			string strOffset = (tsOffset < TimeSpan.Zero ? "-" : "+") + tsOffset.Duration().ToString("hhmm", CultureInfo.InvariantCulture);
			return dat.ToString("ddd, dd MMM yyyy HH:mm:ss ", CultureInfo.InvariantCulture) + strOffset;
		}

		/// <summary>Fully qualified name of this host.</summary>
		public static string GetFQDN()
		{
			try
			{
				IPGlobalProperties props = IPGlobalProperties.GetIPGlobalProperties();
				string strHost = props.HostName;
				string strDomain = props.DomainName;
				// Mono reports a host without NIS domain as "(none)".
				if (!string.IsNullOrEmpty(strDomain) && strDomain != "(none)" && !strHost.EndsWith("." + strDomain, StringComparison.OrdinalIgnoreCase))
					strHost += "." + strDomain;
				if (strHost.IndexOf('.') < 0)
				{
					string strDns = Dns.GetHostEntry(strHost).HostName;
					if (!string.IsNullOrEmpty(strDns)) strHost = strDns;
				}
				return strHost;
			}
			catch (Exception)
			{
				return Environment.MachineName;
			}
		}
	}
}
