using System;
using Microsoft.Win32;
using GenUtilC;

namespace GenUtilB
{
	/// <summary>
	/// Support contract ID, stored in the registry (HKLM\SOFTWARE\Belbedor\&lt;product&gt;, value
	/// SupportID). The ID format (and the expiry date it carries) is not part of this code base,
	/// so no ID is found valid: P_IsValid stays false and no expiry date is known.
	/// </summary>
	public class oclProductSupport
	{
		private const string REGVAL_SupportID = "SupportID";
		private const string PREFIX_Display = "PMG-";
		private readonly string mstrProduct;
		private readonly string mstrRegKey;

		public oclProductSupport(string strProductName)
		{
			mstrProduct = strProductName;
			mstrRegKey = @"SOFTWARE\Belbedor\" + strProductName;
			P_strProductSupportIdFromReg = string.Empty;
			P_datSupportExpiration = DateTime.MinValue;
		}

		public bool P_IsValid { get; private set; }
		public bool P_IsExpired { get; private set; }
		public DateTime P_datSupportExpiration { get; private set; }
		/// <summary>The raw stored ID.</summary>
		public string P_strProductSupportIdFromReg { get; private set; }

		/// <summary>The expiry date for display; "" when there is none.</summary>
		public string P_ExpirationLabel
		{
			get { return P_datSupportExpiration == DateTime.MinValue ? string.Empty : P_datSupportExpiration.ToShortDateString(); }
		}

		/// <summary>The stored ID for display, with its "PMG-" prefix; "" when none is stored.</summary>
		public string P_ShowContractSupportID
		{
			get { return string.IsNullOrEmpty(P_strProductSupportIdFromReg) ? string.Empty : PREFIX_Display + P_strProductSupportIdFromReg; }
		}

		/// <summary>Loads the stored ID and works out validity and expiry.</summary>
		public void M_AboutSupport()
		{
			P_strProductSupportIdFromReg = oclUtilC.GetRegValue(Registry.LocalMachine, mstrRegKey, REGVAL_SupportID, string.Empty) ?? string.Empty;
			M_CheckSupportID(P_strProductSupportIdFromReg);
		}

		/// <summary>Checks an ID (upper case, without "PMG-"). No ID format is known, so none is valid.</summary>
		public void M_CheckSupportID(string strId)
		{
			P_IsValid = false;
			P_IsExpired = false;
			P_datSupportExpiration = DateTime.MinValue;
		}

		/// <summary>Stores the ID and reloads.</summary>
		public void M_UpdateAboutSupport(string strId)
		{
			try
			{
				using (RegistryKey key = Registry.LocalMachine.CreateSubKey(mstrRegKey))
				{
					key.SetValue(REGVAL_SupportID, strId ?? string.Empty);
				}
			}
			catch (Exception)
			{
			}
			M_AboutSupport();
		}

		/// <summary>The support ID in the licence key file ([product] SupportID), or "".</summary>
		public string M_GetCodeFromIniFile(string strKeyFile)
		{
			if (string.IsNullOrEmpty(strKeyFile) || !System.IO.File.Exists(strKeyFile)) return string.Empty;
			return new oclIniReader(strKeyFile).ReadString(mstrProduct, REGVAL_SupportID, string.Empty);
		}
	}
}
