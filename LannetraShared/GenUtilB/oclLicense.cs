using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;
using GenUtilC;

namespace GenUtilB
{
	/// <summary>
	/// The installed licence. The licence record (code, product section, company, activation
	/// marker) is kept in the registry under HKLM\SOFTWARE\Belbedor\BELBEDOR MailGate\License;
	/// M_UpdateLicenceReg stores it, M_Init and M_LicKeyValid read it. The key format is not part
	/// of this code base, so no key passes the verification: every key is reported as not valid,
	/// and with nothing valid installed no feature is allowed.
	/// </summary>
	public class oclLicense
	{
		public enum GetLicenseFrom { MailGateLicXML, CheckFiles, GiveMeOne, eFic, eChainCode }
		public enum EnumLicCompany { ePyT }
		public enum EnumLicErrCode { eOK, eNoLicense, eFileNotFnd, eSecNotFnd, eKeyInvalid }

		public const string CONST_NoLimit = "no limit";
		public const string CONST_Never = "never";
		/// <summary>P_NombreLicences when no licence is installed (0 would mean "no limit").</summary>
		public const int CONST_NoLicense = -1;

		protected const string LICENSE_RegKey = @"SOFTWARE\Belbedor\BELBEDOR MailGate\License";
		private const string REGVAL_Code = "LCode";
		private const string REGVAL_Section = "Section";
		private const string REGVAL_Company = "Company";
		protected const string REGVAL_ActVal = "ActVal";

		public const string MSG_NoLicense = "No licence is installed.";
		public const string MSG_KeyInvalid = "The licence key is not valid.";

		// Set only by a key that passed the verification in M_NichtMogeln.
		private bool mfPreviewVerified;

		public oclLicense()
		{
			M_ResetToNoLicense();
		}

		#region "properties"

		public string P_strLCode { get; set; }
		public string P_strSection { get; set; }
		public EnumLicCompany P_enumCompany { get; set; }
		public EnumLicErrCode P_enumErrCode { get; set; }
		public string P_Proprio { get; set; }
		/// <summary>Maximum number of POP3 accounts and of recipients; 0 = no limit.</summary>
		public int P_NombreLicences { get; set; }
		/// <summary>DateTime.MinValue = never.</summary>
		public DateTime P_datExpiration { get; set; }
		public bool P_Expires { get; set; }
		public bool P_AllowOutgoing { get; set; }
		public bool P_AllowRules { get; set; }
		public bool P_AllowSSL { get; set; }
		public bool P_AllowVCheck { get; set; }
		public bool P_AllowMultitask { get; set; }
		public string P_LicenseFingerPrintV2 { get; set; }
		public string P_LicenseFingerPrintV2_OnRemote { get; set; }
		public bool P_LicenseOK { get; set; }
		public string P_strErrMsg { get; set; }
		public bool PInitResult { get; set; }
		public string P_ShortLicKey { get; set; }

		/// <summary>Readable list of the allowed options.</summary>
		public string P_OptionsLabel
		{
			get
			{
				var lst = new List<string>();
				if (P_AllowOutgoing) lst.Add("Outgoing mail");
				if (P_AllowRules) lst.Add("Rules");
				if (P_AllowSSL) lst.Add("SSL/TLS");
				if (P_AllowVCheck) lst.Add("Virus check");
				if (P_AllowMultitask) lst.Add("Multitask");
				return lst.Count == 0 ? "none" : string.Join(", ", lst);
			}
		}

		#endregion "properties"

		#region "methods"

		/// <summary>
		/// Loads the installed licence from the licence record and fills every P_ member. Every
		/// source (MailGateLicXML, CheckFiles, GiveMeOne) reads the same record.
		/// </summary>
		public void M_Init(GetLicenseFrom enumFrom, bool fQuiet)
		{
			M_ResetToNoLicense();
			string strSection, strCompany;
			P_strLCode = M_ReadRecord(out strSection, out strCompany);
			if (!string.IsNullOrEmpty(strSection)) P_strSection = strSection;

			EnumLicErrCode enumErr;
			if (M_VerifyKey(P_strLCode, out enumErr))
			{
				P_LicenseOK = true;
			}
			P_enumErrCode = enumErr;
			P_strErrMsg = P_LicenseOK ? string.Empty : (enumErr == EnumLicErrCode.eNoLicense ? MSG_NoLicense : MSG_KeyInvalid);
			PInitResult = P_LicenseOK;
		}

		/// <summary>
		/// Reads a key for preview only (nothing is stored): from the file strFile, section
		/// strSection (eFic), or from P_strLCode (eChainCode). The outcome is in P_enumErrCode
		/// and P_strErrMsg.
		/// </summary>
		public void M_NichtMogeln(GetLicenseFrom enumFrom, string strFile, string strSection, int intProductCode, bool fQuiet)
		{
			string strCode = P_strLCode;
			M_ResetToNoLicense();
			mfPreviewVerified = false;
			P_strLCode = strCode;
			if (enumFrom == GetLicenseFrom.eFic)
			{
				P_strSection = strSection;
				if (string.IsNullOrEmpty(strFile) || !File.Exists(strFile))
				{
					P_enumErrCode = EnumLicErrCode.eFileNotFnd;
					P_strErrMsg = string.Format("The licence key file {0} was not found.", strFile);
					return;
				}
				var oIni = new oclIniReader(strFile);
				List<string> lstKeys = oIni.GetKeyNames(strSection);
				if (lstKeys.Count == 0)
				{
					P_enumErrCode = EnumLicErrCode.eSecNotFnd;
					P_strErrMsg = string.Format("The licence key file holds no section [{0}].", strSection);
					return;
				}
				// The key is the section's content.
				var lstLines = new List<string>();
				foreach (string strKey in lstKeys) lstLines.Add(strKey + "=" + oIni.ReadString(strSection, strKey, string.Empty));
				strCode = string.Join("\r\n", lstLines);
				P_strLCode = strCode;
			}
			EnumLicErrCode enumErr;
			mfPreviewVerified = M_VerifyKey(strCode, out enumErr);
			P_enumErrCode = enumErr;
			P_strErrMsg = mfPreviewVerified ? string.Empty : (enumErr == EnumLicErrCode.eNoLicense ? MSG_NoLicense : MSG_KeyInvalid);
		}

		/// <summary>Fills the option flags from the previewed key; a key that was not verified has none.</summary>
		public void M_AnalyzeExtra()
		{
			if (!mfPreviewVerified)
			{
				P_AllowOutgoing = P_AllowRules = P_AllowSSL = P_AllowVCheck = P_AllowMultitask = false;
			}
		}

		/// <summary>Stores the previewed licence in the licence record; false unless the preview was verified.</summary>
		public bool M_UpdateLicenceReg()
		{
			if (!mfPreviewVerified)
			{
				if (string.IsNullOrEmpty(P_strErrMsg)) P_strErrMsg = MSG_KeyInvalid;
				return false;
			}
			try
			{
				using (RegistryKey key = Registry.LocalMachine.CreateSubKey(LICENSE_RegKey))
				{
					key.SetValue(REGVAL_Code, P_strLCode ?? string.Empty);
					key.SetValue(REGVAL_Section, P_strSection ?? string.Empty);
					key.SetValue(REGVAL_Company, P_enumCompany.ToString());
				}
				return true;
			}
			catch (Exception ex)
			{
				P_strErrMsg = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// True only if the installed licence key is valid for this version and not expired.
		/// </summary>
		public bool M_LicKeyValid()
		{
			string strSection, strCompany;
			EnumLicErrCode enumErr;
			if (!M_VerifyKey(M_ReadRecord(out strSection, out strCompany), out enumErr)) return false;
			return !P_Expires || P_datExpiration >= DateTime.Today;
		}

		#endregion "methods"

		#region "record and verification"

		/// <summary>
		/// Verifies a licence key. The key format is not part of this code base, so no key can be
		/// verified here: an empty key means no licence, any other key is not valid.
		/// </summary>
		private static bool M_VerifyKey(string strKey, out EnumLicErrCode enumErr)
		{
			enumErr = string.IsNullOrEmpty(strKey) ? EnumLicErrCode.eNoLicense : EnumLicErrCode.eKeyInvalid;
			return false;
		}

		/// <summary>The stored licence code ("" if none is stored or the registry cannot be read).</summary>
		private static string M_ReadRecord(out string strSection, out string strCompany)
		{
			strSection = strCompany = string.Empty;
			try
			{
				using (RegistryKey key = Registry.LocalMachine.OpenSubKey(LICENSE_RegKey, false))
				{
					if (key == null) return string.Empty;
					strSection = key.GetValue(REGVAL_Section, string.Empty) as string ?? string.Empty;
					strCompany = key.GetValue(REGVAL_Company, string.Empty) as string ?? string.Empty;
					return key.GetValue(REGVAL_Code, string.Empty) as string ?? string.Empty;
				}
			}
			catch (Exception)
			{
				return string.Empty;
			}
		}

		/// <summary>No licence: nothing allowed, no licensee, no count, no expiry.</summary>
		private void M_ResetToNoLicense()
		{
			P_strLCode = string.Empty;
			P_strSection = string.Empty;
			P_enumErrCode = EnumLicErrCode.eNoLicense;
			P_Proprio = string.Empty;
			P_NombreLicences = CONST_NoLicense;
			P_datExpiration = DateTime.MinValue;
			P_Expires = false;
			P_AllowOutgoing = P_AllowRules = P_AllowSSL = P_AllowVCheck = P_AllowMultitask = false;
			P_LicenseFingerPrintV2 = string.Empty;
			P_ShortLicKey = string.Empty;
			P_LicenseOK = false;
			PInitResult = false;
			P_strErrMsg = MSG_NoLicense;
		}

		#endregion "record and verification"
	}

	/// <summary>Licence of the gateway.</summary>
	public class oclLicenseLannetra : oclLicense
	{
		/// <summary>
		/// Send-only mode (sending without taking care of outgoing mail) is allowed when the
		/// licence allows outgoing mail or when log messages go to an external address.
		/// </summary>
		public bool P_AllowSendingOnly(bool fSendLogMsgXtern)
		{
			return P_AllowOutgoing || fSendLogMsgXtern;
		}
	}

	/// <summary>Licence of the gateway product, with the trial and activation steps.</summary>
	public class oclLicensePmg : oclLicenseLannetra
	{
		/// <summary>
		/// Sets up a trial licence. No trial key can be issued here (the key format is not part of
		/// this code base), so the request is refused and strWhy says why.
		/// </summary>
		public static bool EinbauZumAusprob(string strProduct, int intProductCode, ref string strWhy)
		{
			strWhy = string.Format("A trial licence for {0} cannot be installed: this installation cannot issue licence keys. Please install a licence key.", strProduct);
			return false;
		}

		/// <summary>Writes the activation marker into the licence record.</summary>
		public static void M_SchrActVal(bool fValue)
		{
			try
			{
				using (RegistryKey key = Registry.LocalMachine.CreateSubKey(LICENSE_RegKey))
				{
					key.SetValue(REGVAL_ActVal, fValue ? 1 : 0, RegistryValueKind.DWord);
				}
			}
			catch (Exception)
			{
			}
		}
	}
}
