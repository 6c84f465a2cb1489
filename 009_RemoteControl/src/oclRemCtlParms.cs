using System;
using System.Net;
using System.Net.Sockets;
using Microsoft.Win32;

namespace Remote_Control {
	/// <summary>
	/// Parameters that are needed for the peer-to-peer connection of Remote
	/// Control, as well as some parameters for the GUI.
	/// </summary>
	public class oclRemCtlParms {

		// Datastructure on how we store the parameters in the registry:
		// HKEY_CURRENT_USER\Software\Belbedor\BELBEDOR MailGate
		//    +- Remotecontrol
		//       +- Communication Task running on
		//       +- Put icon in SysTray
		//       +- Close button minimizes
		//       +- MaxLinesPerPage
		//       +- UI Language


		/// <summary>Name of main key in the Registry, where parameters of Belbedor MailGate are stored.</summary>
		private const string SPECIALSECTION = "BELBEDOR MailGate";

		/// <summary>Path, relative to HKEY_CURRENT_USER+"Software\\Belbedor\\", of the PMailGate Registry Key.</summary>
		public const string PMG_REG_KEY = @"Software\Belbedor\" + SPECIALSECTION;

		/// <summary>Registry Key where Remote Control parameters are stored.</summary>
		private const string REMCONTROL_REG_KEY = PMG_REG_KEY + @"\Remotecontrol";

		private const string ONE  = "1";
		private const string ZERO = "0";

		/// <summary>Name of a value in Registry where the IP or DNS name of the machine running oclRemoteServer is stored.</summary>
		private const string REMCONTROL_MACHINE_VALUE = "Communication Task running on";

		/// <summary>Name of a value in Registry about placing an icon in the SysTray.</summary>
		private const string REMCONTROL_SysTray = "Put icon in SysTray";

		/// <summary>Name of a value in Registry where the depot language of Remote Control is stored.</summary>
		private const string REGPARM_UI_LangID = "UI Language";

		/// <summary>Name of a value in Registry about closing behavior of 'Close button'</summary>
		private const string REGPARM_CloseMinimizes = "Close button minimizes";

		/// <summary>Name of a value in Registry about how many lines the depot can retrieve from Worker</summary>
		private const string REGPARM_MaxLines = "MaxLinesPerPage";


		/// <summary>Constant for 'localhost'</summary>
		public const string LOCALHOST_Name = "localhost";

     	/// <summary>if strPmgServiceAddrFromCmdLine is null, then load from registry</summary>
        public oclRemCtlParms(string strPmgServiceAddrFromCmdLine, bool fStartSession, bool fExitAuto) {
            // Null and empty both fall back to the registry; a missing registry value leaves PHost
            // empty, which GetCorrectLocalhostAddress later treats like "localhost".
            if (string.IsNullOrEmpty(strPmgServiceAddrFromCmdLine))
                this.PHost = GetRegValue2x(REMCONTROL_MACHINE_VALUE, string.Empty);
            else {
				this.PHost = strPmgServiceAddrFromCmdLine;
				mfGotHostFromCmdLine = true;
			}

			this.PStartSession = fStartSession;
			this.PExitAuto = fExitAuto;
			// Fixed port; it is neither read from nor written to the registry.
			this.PPort = 31754;

			string strInTaskbar = GetRegValue2x(REMCONTROL_SysTray, string.Empty);

			// If nothing has ever been set in the registry and this is not a
			// commtask machine, show the preferences; 'put icon in task bar'
			// defaults to '1'.
			PShowPreferences = string.IsNullOrEmpty(strInTaskbar) && !GenUtilC.oclUtilC.RunsOnCommtaskMachine(string.Empty, "PMailGat.exe");

			// An unset value defaults to "1", so the tray icon is on until the user turns it off.
			if (string.IsNullOrEmpty(strInTaskbar)) strInTaskbar = ONE;
			this.PInTaskbar = string.Equals(ONE, strInTaskbar);
			
			this.PCloseMinimizes = string.Equals(ONE, GetRegValue2x(REGPARM_CloseMinimizes, ZERO));
			this.PMaxLines = GetRegValue2x(REGPARM_MaxLines, 2500);
			// Any stored value outside 2500..25000 is clamped, so a page holds at least 2500
			// lines; e.g. 40000 becomes 25000 and 100 becomes 2500.
			if (this.PMaxLines > 25000) this.PMaxLines = 25000; // deffensive
			if (this.PMaxLines < 2500) this.PMaxLines = 2500; // deffensive
			// An empty or unset value is passed to StringToLangId as it is; whatever it yields for
			// that becomes the language.
			this.oeLanguage = TalneFen.oclConfig.StringToLangId(GetRegValue2x(REGPARM_UI_LangID,string.Empty));
			this.PDebug = false;
		}

    	/// <summary>Start remote control session (without showing (startup GUI)) on start; otherwise a "give control" session must be initated</summary>
        public bool PStartSession {
            get;
            set;
        }
        
        /// <summary>Close Remote Control Application automatically if Connection goes down</summary>
        public bool PExitAuto {
            get;
            private set;
        }
        
		/// <summary>Host name of machine running oclRemoteServer. This is
		/// the name that shold appear in 'Remote Control Preferences'.</summary>
		public string PHost {
			get;
			set;
		}

		/// <summary>Port on which oclRemoteServer is listening</summary>
		public int PPort {
			get;
			set;
		}

		/// <summary>If true, then an icon for Remote Control is placed in the Systray after program start.</summary>
        public bool PInTaskbar {
            get;
            set;
        }

		/// <summary>If true, then pressing of the [Close] button will minimize the window (and will not close it)</summary>
        public bool PCloseMinimizes {
            get;
            set;
        }

		/// <summary>Limit to number of lines that Remote Control asks for in a pagefull of lines.</summary>
        public int PMaxLines {
            get;
            set;
        }
		
        /// <summary>Depot texts are in this language</summary>
        public TalneFen.oclConfig.oeLangID oeLanguage {
            get;
            set;
        }

        /// <summary>Diagnostic level. Currently 'debug' or 'not debug'</summary>
        public bool PDebug {
            get;
            private set;
        }

        /// <summary>Show preferences after startup</summary>
        public bool PShowPreferences {
            get;
            set;
        }

        bool mfGotHostFromCmdLine;

		/// <summary>Write current parameter values to Registry</summary>
		/// <param name="fAlert">If true, then send alert if writing to registry is impossible</param>
		public void MParmsToReg(bool fAlert) {
			// A host given on the command line is never persisted, so a one-off override does not
			// replace the stored preference.
			if (!mfGotHostFromCmdLine)
              SetRegValue2x(REMCONTROL_MACHINE_VALUE, this.PHost, string.Empty, ref fAlert);
            SetRegValue2x(REMCONTROL_SysTray, this.PInTaskbar ? ONE : ZERO, ONE, ref fAlert);

			SetRegValue2x(REGPARM_CloseMinimizes, this.PCloseMinimizes ? ONE : ZERO, ZERO, ref fAlert);
			// A default of 0 means a missing value never equals PMaxLines (always at least 2500
			// here), so the value gets written on the first save.
			SetRegValue2x(REGPARM_MaxLines, this.PMaxLines, 0, ref fAlert);
			SetRegValue2x(REGPARM_UI_LangID, TalneFen.oclConfig.LangIdToString(oeLanguage), string.Empty, ref fAlert);
		}


		/// <summary>Read the address under which our oclRemoteServer is listening for connection from the PMailGate configuration.</summary>
		public static string GetRemctlListenAddr() {
			// The configuration is looked up through the main registry key; an empty result means
			// no listen address is configured.
			GenUtilC.oclIniReader ofIniReader = new GenUtilC.oclIniReader(new TalneFen.oclConfig(String.Empty, String.Empty, PMG_REG_KEY, false).ConfigIniFile);
			return ofIniReader.ReadString("Options", "Listen for Remote Control on", string.Empty);
		}


		///<summary>Is guaranteed to return an IPv4 address (* * * or die)</summary>
		public static System.Net.IPAddress GetIpAddressForHost(string strHost, string errDnsResolutionError, string errNoIpv4) {
			// An empty host or "localhost" is replaced by the configured listen address, if one
			// exists, before resolving.
			strHost = GetCorrectLocalhostAddress(strHost);

			System.Net.IPAddress[] aaIpAddress;
			try {
				aaIpAddress = System.Net.Dns.GetHostAddresses(strHost);
			} catch (Exception eExc) {
				// The resolver's message is put into errDnsResolutionError as {0}; the caller's
				// format string decides the final text.
				throw new Exception(string.Format(errDnsResolutionError, eExc.Message));
			}

			System.Net.IPAddress ofInt1Addr = null;
			// The first IPv4 address in resolver order wins; IPv6 entries are skipped, so a host
			// with only IPv6 addresses ends in the errNoIpv4 exception, with the host name as {0}.
			foreach (System.Net.IPAddress ofAddr in aaIpAddress) {

				if (ofAddr.AddressFamily != System.Net.Sockets.AddressFamily.InterNetwork) continue;

				ofInt1Addr = ofAddr;
				break;
			}

			if (ofInt1Addr == null)
				throw new Exception(string.Format(errNoIpv4, strHost));

			return ofInt1Addr;			
		}

		private static string GetCorrectLocalhostAddress(string strHost) {
			// This function tries to come up with what the user meant
			// by specifing 'localhost' or nothing at all.
			if (string.IsNullOrEmpty(strHost) || string.Equals(strHost, LOCALHOST_Name, StringComparison.InvariantCultureIgnoreCase)) {
				string strWorkerIpAddr = GetRemctlListenAddr();

				// If a listen address is configured, use it.
				if (!string.IsNullOrEmpty(strWorkerIpAddr))
					return strWorkerIpAddr;

				// With no listen address configured, "localhost" itself is resolved by DNS.
				return LOCALHOST_Name;
			}

			return strHost; // they specified a host, do NOT change it        
		}

		private string GetRegValue(RegistryKey hkey, string strSubkey, string strValueName, string strDefault) {
			RegistryKey hkeyOpen = hkey.OpenSubKey(strSubkey, false);
			if (hkeyOpen == null) return strDefault;
			// A value stored with a non-string kind yields null here rather than the default.
			return hkeyOpen.GetValue(strValueName, strDefault) as string;
		}

		private int GetRegValue(RegistryKey hkey, string strSubkey, string strValueName, int intDefault) {
			RegistryKey hkeyOpen = hkey.OpenSubKey(strSubkey, false);
			if (hkeyOpen == null) return intDefault;
			// The cast assumes a DWORD value; a value stored as a string makes the cast throw.
			return (int)hkeyOpen.GetValue(strValueName, intDefault);
		}

		// HKEY_CURRENT_USER
		private string GetRegValue2x(string strValueName, string strDefault) {
			return GetRegValue(Microsoft.Win32.Registry.CurrentUser, REMCONTROL_REG_KEY, strValueName, strDefault);
		}
		// HKEY_CURRENT_USER
		private int GetRegValue2x(string strValueName, int intDefault) {
			return GetRegValue(Microsoft.Win32.Registry.CurrentUser, REMCONTROL_REG_KEY, strValueName, intDefault);
		}

		private bool SetRegValue(RegistryKey hkey, string strSubkey, string strValueName, string strValue) {
			RegistryKey hkeyOpen;
			try {
				hkeyOpen = hkey.OpenSubKey(strSubkey, true);
				// CreateSubKey also creates any missing parent keys, so the first save works on a
				// machine where nothing has been stored yet.
				if (hkeyOpen == null)
					hkeyOpen = hkey.CreateSubKey(strSubkey);
			} catch (Exception) {
				return false;
			}
			try {
				hkeyOpen.SetValue(strValueName, strValue);
				return true;
			} catch (Exception) {
				return false;
			}
		}
		private bool SetRegValue(RegistryKey hkey, string strSubkey, string strValueName, int intValue) {
			RegistryKey hkeyOpen;
			try {
				hkeyOpen = hkey.OpenSubKey(strSubkey, true);
				if (hkeyOpen == null)
					hkeyOpen = hkey.CreateSubKey(strSubkey);
			} catch (Exception) {
				return false;
			}
			try {
				hkeyOpen.SetValue(strValueName, intValue, RegistryValueKind.DWord);
				return true;
			} catch (Exception) {
				return false;
			}
		}
		private void SetRegValue2x(string strValueName, string strValue, string strDefault, ref bool fAlert) {
			bool fSuccess = false;
			// Skips the write when the registry already holds this value; the default counts as
			// the stored value, so an unset entry equal to its default is not created.
			if (string.Equals(this.GetRegValue2x(strValueName, strDefault), strValue))
				fSuccess = true;
			else fSuccess = SetRegValue(Microsoft.Win32.Registry.CurrentUser, REMCONTROL_REG_KEY, strValueName, strValue);

			if (!fSuccess && fAlert) {
				GenUtilC.AutoClosingMessageBox.Show("Error writing paramter value to registry: HKCU/" + strValueName,
					"Save parameters", System.Windows.Forms.MessageBoxIcon.Hand, 30);
				// Cleared through the ref parameter so that one save shows at most one message
				// box, even when several values fail.
				fAlert = false;
			}
		}
		private void SetRegValue2x(string strValueName, int intValue, int intDefault, ref bool fAlert) {
			bool fSuccess = false;
			if ((int)this.GetRegValue2x(strValueName, intDefault) == intValue)
				fSuccess = true;
			else
				fSuccess = SetRegValue(Microsoft.Win32.Registry.CurrentUser, REMCONTROL_REG_KEY, strValueName, intValue);

			if (!fSuccess && fAlert) {
				GenUtilC.AutoClosingMessageBox.Show("Error writing paramter value to registry: HKCU/" + strValueName,
					"Save parameters", System.Windows.Forms.MessageBoxIcon.Hand, 30);
				fAlert = false;
			}
		}

	}

}
