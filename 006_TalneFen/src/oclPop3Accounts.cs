/*
 * Loads and saves the POP3 account list together with download, bounce, routing and header-removal
 * options kept in the config INI file. The constructor and MRefresh read only the Options section.
 * MFromFile fills the account list separately, either from the INI's POP Accounts section or from
 * a file in the config folder when one is named. A reader on that file may stay open after a load,
 * tracked by mfFileLeftOpen, so that a later save or MTerminate closes it first. Saving writes the
 * accounts back to whichever store is in use, and a save to the file also clears the INI section.
 */
using System;
using System.Collections.Generic;
using System.IO;

using GenUtilB;
using GenUtilC;
using PmgResources;

namespace TalneFen
{
	// Classes for POP3 email retrieval (input)

	public class oclPop3Accounts
	{
		// List of POP3 accounts

		public const string FOLDER_Incoming = "Incoming";
		public const string PROPNAME_Server = "PPop3Server";
		public const string PROPNAME_Username = "PPop3UserName";
		public const string PROPNAME_Comment = "PstrComment";

		private oclConfig moConfig;
		/// <summary>
		/// Reader over the accounts file. MFromFile leaves it open when called with fClose false,
		/// and mfFileLeftOpen records that for mPop3AccountsToCsv and MTerminate.
		/// </summary>
		private TextReader mpop3accountFile;
		private bool mfFileLeftOpen;

		/// <summary>
		/// Only options are read here, so PList stays empty until MFromFile is called.
		/// </summary>
		public oclPop3Accounts(oclConfig oConfig)
		{
			moConfig = oConfig;
			MRefresh();
		}

		/// <summary>
		/// Re-reads options only and leaves the loaded account list as it is.
		/// </summary>
		public void MRefresh()
		{
			mOptionsFromIni();
		}


		public bool PCapaLoginDelayRespect { get; private set; }

		public int PintNbPop3Tasks { get; set; }
		public string PstrTempFolder { get; set; }
		/// <summary>
		/// Falls back to the system temp path when PstrTempFolder is null or empty.
		/// </summary>
		public string PstrTempFolderToBeUsed
		{
			get
			{
				if (!string.IsNullOrEmpty(PstrTempFolder))
				{
					return PstrTempFolder;
				}
				else
				{
					return System.IO.Path.GetTempPath();
				}
			}
		}

		public bool PfPop3PasswordClearText { get; set; }

		public string PstrBounceMsgSender { get; set; }
		public string PPrefixUnroutable { get; private set; }
		public string PPrefixUnknownInDomain { get; private set; }
		public string PPrefixLeftCompany { get; set; }

		public bool PDuplicateMessageDetection { get; private set; }
		public List<string> PlistDeleteHeaders { get; private set; }
		public bool PfUseResentToHeader { get; private set; }
		public bool PfUselocalSmtpAsRoutingCrit { get; private set; }

		private string mstrPop3AccountsFile;
		/// <summary>
		/// Returns the stored name joined to the config folder, or empty when no name is stored. An
		/// empty name means accounts live in the INI section. The setter stores the raw name and
		/// does not persist it.
		/// </summary>
		public string PPop3AccountsFile
		{
			get
			{
				if (!string.IsNullOrEmpty(mstrPop3AccountsFile))
				{
					return System.IO.Path.Combine(moConfig.PConfigFolder, mstrPop3AccountsFile);
				}
				else
					return string.Empty;
			}
			set
			{
				mstrPop3AccountsFile = value;
			}
		}

		/// <summary>
		/// Persists the new file name, then closes any open reader and deletes the old file.
		/// Returns true only if the INI write succeeds, an old path is given and the delete throws
		/// nothing. With an empty old path it returns false even though the name was written.
		/// </summary>
		public bool PPop3AccountsFileCommit(string strOldPop3AccountsFile)
		{
			if (new oclIniReader(moConfig.ConfigIniFile).Write("Options", INIPARM_AccountsFile, mstrPop3AccountsFile))
			{
				if (!string.IsNullOrEmpty(strOldPop3AccountsFile))
				{
					try
					{
						MTerminate();
						System.IO.File.Delete(strOldPop3AccountsFile);
						return true;
					}
					catch (Exception)
					{
						return false;
					}
				}
				else
					return false;
			}
			else
				return false;
		}


		// Creates an oclPop3Accounts class with a single account
		public oclPop3Accounts(oclPop3Account oPop3Account)
		{
			// moConfig is not set and no options are read on this path, so option properties keep
			// their type defaults.
			mlistPop3Accounts.Add(oPop3Account);
		}

		public List<oclPop3Account> PList { get { return mlistPop3Accounts; } }
		private List<oclPop3Account> mlistPop3Accounts = new List<oclPop3Account>();

		public bool PListEmpty { get { return ((mlistPop3Accounts == null) || (mlistPop3Accounts.Count == 0)); } }

		public oclPop3Account FindByKey(string strKey)
		{
			// Compares keys ignoring case under the current culture and returns the first match,
			// or null if there is none.
			return mlistPop3Accounts.Find(delegate(oclPop3Account item) { return string.Equals(item.PstrKey, strKey, StringComparison.CurrentCultureIgnoreCase); });
		}





		// Read the Options section of pmgsrv.ini
		private void mOptionsFromIni()
		{
			// The Ini file reader
			oclIniReader oIniReader = new oclIniReader(moConfig.ConfigIniFile);
			mstrPop3AccountsFile = oIniReader.ReadString(INISECTION_Options, INIPARM_AccountsFile, string.Empty);

			// Defaults to one download task when the key is absent.
			PintNbPop3Tasks = oIniReader.ReadInteger(INISECTION_Options, INIPARM_POP3TASKS, 1);

			PstrTempFolder = oIniReader.ReadString(INISECTION_Options, INIPARM_TempFolder, string.Empty);

			PfPop3PasswordClearText = oIniReader.ReadBoolean(INISECTION_Options, INIPARM_Pop3PasswordClearText, false);

			PstrBounceMsgSender = oIniReader.ReadString(INISECTION_Options, INIPARM_BounceMsgSender, string.Empty);


			PCapaLoginDelayRespect = oIniReader.ReadCreateBoolean(INISECTION_Options, INIPARM_RespectPop3CapaLoginDelay, true);

			// routing
			PPrefixUnroutable = oIniReader.ReadCreateString(INISECTION_Options, INIPARM_PrefixUnroutable, "Man.Distr");
			// Defaults to whatever prefix was resolved for unroutable mail, so a custom unroutable
			// prefix also applies here when this key is missing.
			PPrefixUnknownInDomain = oIniReader.ReadCreateString(INISECTION_Options, INIPARM_PrefixUnknownInDomain, PPrefixUnroutable);
			PPrefixLeftCompany = oIniReader.ReadCreateString(INISECTION_Options, INIPARM_PrefixLeftCompany, "Left Org");

			PDuplicateMessageDetection = oIniReader.ReadCreateBoolean(INISECTION_Options, INIPARM_DuplicateMessageDetection, true);
			PfUseResentToHeader = oIniReader.ReadCreateBoolean(INISECTION_Options, INIPARM_UseResentToHeader, true);
			PfUselocalSmtpAsRoutingCrit = oIniReader.ReadCreateBoolean(INISECTION_Options, INIPARM_UseLocalSmtpAsRoutingCrit, true);

			// Example: "Received:, X-Spam ;" becomes "Received:; X-Spam ;", which splits into
			// "Received:", " X-Spam " and "". Colons are removed and each part is trimmed, giving
			// ["Received", "X-Spam"], and the empty part is dropped.
			string strHeaders = oIniReader.ReadCreateString(INISECTION_Options, INIPARM_DeleteHeaders, string.Empty);
			if (string.IsNullOrEmpty(strHeaders))
			{
				PlistDeleteHeaders = null;
			}
			else
			{
				PlistDeleteHeaders = new List<string>();
				// the separator was a comma until version 2._4_0
				// so convert to semicolons for all cases:
				strHeaders = strHeaders.Replace(',', ';');
				string[] theHeaders = strHeaders.Split(';');
				foreach (string oneHeader in theHeaders)
				{
					string oneHeaderCleanedUp = oneHeader.Replace(":", string.Empty).Trim();
					if (!string.IsNullOrEmpty(oneHeaderCleanedUp))
					{
						PlistDeleteHeaders.Add(oneHeaderCleanedUp);
					}
				}
				// A list that ends up empty becomes null, so callers only ever see null or a
				// non-empty list.
				if (PlistDeleteHeaders.Count == 0)
				{
					PlistDeleteHeaders = null;
				}
			}
		}



		// Read Pop3 account definitions from the file
		public oclConfig.FILEACCESSRESULT MFromFile(bool fClose, out string strMsg)
		{
			// Clearing first makes a reload replace the accounts instead of appending to them.
			mlistPop3Accounts.Clear();
			moConfig.PfNotAllPop3Accounts = false;

			if (string.IsNullOrEmpty(mstrPop3AccountsFile))
			{
				strMsg = string.Empty;
				mFromIniFile();
				return oclConfig.FILEACCESSRESULT.OK;
			}

			oclConfig.FILEACCESSRESULT Res = mFromFileCSV(fClose, out strMsg);

			// ERR_NOTFOUND, which includes a file with no lines at all, falls back to the INI
			// section and is reported as OK with an empty message.
			if (Res == oclConfig.FILEACCESSRESULT.ERR_NOTFOUND)
			{
				strMsg = string.Empty;
				mFromIniFile();
				Res = oclConfig.FILEACCESSRESULT.OK;
			}

			return Res;
		}

		private void mFromIniFile()
		{
			// The Ini file reader
			oclIniReader oIniReader = new oclIniReader(moConfig.ConfigIniFile);

			// Warnings are shown only when not running as a service. BadLineWarning's return value
			// can switch off further prompts for the rest of the load.
			bool fMsgBoxMmaybe = !moConfig.PfRunningAsService;

			List<string> listLines = oIniReader.GetKeyNames(INISECTION_PopAccounts);

			// Counts entries in key order from 1 for the warning text. The INI key names
			// themselves are not used as numbers.
			int intLine = 0;
			foreach (string strKey in listLines)
			{
				string strLine = oIniReader.ReadString(INISECTION_PopAccounts, strKey, string.Empty);
				intLine++;

				oclPop3Account oPop3Account = new oclPop3Account();
				if (oPop3Account.MFromIniLine(strLine, moConfig, PfPop3PasswordClearText))
				{
					mlistPop3Accounts.Add(oPop3Account);
				}
				else
				{
					// A bad entry is skipped and flagged, but loading continues with the next key.
					moConfig.PfNotAllPop3Accounts = true;
					if (fMsgBoxMmaybe)
					{
						fMsgBoxMmaybe = oclConfig.BadLineWarning(fMsgBoxMmaybe, strLine, intLine, PmgResources.Properties.Resources.POP3ACCNT_TitleErrorReadingLine, PmgResources.Properties.Resources.POP3ACCNT_ErrorReadingLine);
					}
				}
			}
		}

		private oclConfig.FILEACCESSRESULT mFromFileCSV(bool fClose, out string strMsg)
		{
			bool fMsgBoxMmaybe = !moConfig.PfRunningAsService;

			strMsg = string.Empty;
			// Reset before opening, so that a failed open leaves no stale open state.
			mfFileLeftOpen = false;
			try
			{
				System.IO.FileStream oFilestreamCsv = oclConfig.GetFileStreamReadCsv(this.PPop3AccountsFile);
				mpop3accountFile = new System.IO.StreamReader(oFilestreamCsv);
			}
			catch (Exception eTemp)
			{
				return oclConfig.HandleCsvReadException(eTemp, out strMsg);
			}

			try
			{
				string strLine = string.Empty;

				// Toss away the first line
				if ((strLine = mpop3accountFile.ReadLine()) == null)
				{
					return oclConfig.FILEACCESSRESULT.ERR_NOTFOUND;
				}

				int intLine = 1;
				while ((strLine = mpop3accountFile.ReadLine()) != null)
				{
					intLine++;
					oclPop3Account oPop3Account = new oclPop3Account();
					if (oPop3Account.MFromFileLine(strLine, moConfig, PfPop3PasswordClearText))
					{
						mlistPop3Accounts.Add(oPop3Account);
					}
					else
					{
						moConfig.PfNotAllPop3Accounts = true;
						if (fMsgBoxMmaybe)
						{
							fMsgBoxMmaybe = oclConfig.BadLineWarning(fMsgBoxMmaybe, strLine, intLine, PmgResources.Properties.Resources.POP3ACCNT_TitleErrorReadingLine, PmgResources.Properties.Resources.POP3ACCNT_ErrorReadingLine);
						}
					}
				}
				return oclConfig.FILEACCESSRESULT.OK;
			}
			catch (Exception Reason)
			{
				// Accounts read before the failure stay in the list, but the flag marks the list
				// as incomplete.
				moConfig.PfNotAllPop3Accounts = true;
				strMsg = Reason.Message;
				return oclConfig.FILEACCESSRESULT.ERR_UNKNOWN;
			}
			finally
			{
				// Runs on every path after a successful open. With fClose false the reader stays
				// open, positioned after the last line read.
				if (fClose)
				{
					mpop3accountFile.Close();
				}
				mfFileLeftOpen = !fClose;
			}
		}



		// Write Pop3 account definitions and options to the file
		public bool M_Pop3AccountsToFile(oclRecipients oRecipients)
		{
			// The store is chosen the same way MFromFile chooses it: a file name means the file,
			// otherwise the INI section.
			if (string.IsNullOrEmpty(mstrPop3AccountsFile))
			{ // no external CSV file
				return mPop3AccountsToIni();
			}
			// else
			return (mPop3AccountsToCsv() == oclConfig.FILEACCESSRESULT.OK);
		}

		public void MSetLeaveUnroutableOnServerStatus(oclRecipients oRecipients)
		{
			// Hands the recipients to every loaded account, and each account sets its own status.
			foreach (oclPop3Account oPop3Account in this.PList)
			{
				oPop3Account.MSetLeaveUnroutableOnServerStatus(oRecipients);
			}
		}

		// write accounts only to ini file
		private bool mPop3AccountsToIni()
		{
			// A null key deletes the whole section, and the accounts are then rewritten as keys
			// "1", "2" and so on. Because &= does not short-circuit, every write is attempted and
			// the result is true only if all of them succeed.
			oclIniReader oIniReader = new oclIniReader(this.moConfig.ConfigIniFile);
			// Delete the whole  [POP Accounts]
			bool rethis = oIniReader.DeleteKey(INISECTION_PopAccounts, null);

			// Then, for each antry in the list, write a numbered and new line
			int intLine = 0;
			foreach (oclPop3Account oPop3Account in this.mlistPop3Accounts)
			{
				intLine++;
				string strLine = oPop3Account.MToFileLineIni(this.PfPop3PasswordClearText);
				rethis &= oIniReader.Write(INISECTION_PopAccounts, intLine.ToString(), strLine);
			}
			return rethis;
		}

		/// <summary>
		/// Filled only by the exception handlers in mPop3AccountsToCsv, and not cleared when a save
		/// succeeds.
		/// </summary>
		private string mstrSaveCSVErrMsg = string.Empty;
		public string PSaveCSVErrMsg { get { return mstrSaveCSVErrMsg; } }

		private oclConfig.FILEACCESSRESULT mPop3AccountsToCsv()
		{
			// Assemble the first line
			string theLine = "Server\tUsername\tPassword\tTop supported\tPort\tdisabled\tSize limit (kB)\tAddr valid.\tAddr valid. with SMTP addr\tSearch in Subject\tSearch in Human Readable part\tSearch in header\tUse header only\tLeave unroutable\tDelete after days\tComment\tBounce for unknown\tBounce for specified\tbounce for specified list filename (relative or UNC)\tSSL\tBounce for oversized msg";

			// close the reader while writing, reopen it afterwards
			bool fWasLeftOpen = this.mfFileLeftOpen;
			// The open reader is closed before the file is rewritten and reopened afterwards, so
			// the state MFromFile left behind is restored. Errors while closing are ignored.
			if (this.mfFileLeftOpen)
			{
				try
				{
					this.mpop3accountFile.Close();
					this.mfFileLeftOpen = false;
				}
				catch (Exception)
				{
				}
			}

			System.IO.TextWriter oMyStreamWriter;
			try
			{
				System.IO.FileStream oFSteamCsvRW = oclConfig.GetFileStreamWriteCsv(this.PPop3AccountsFile);
				oMyStreamWriter = new System.IO.StreamWriter(oFSteamCsvRW);
			}
			catch (Exception Reason)
			{
				// If the write stream cannot be opened, the method returns before touching the INI
				// section, so the old INI accounts stay in place.
				return oclConfig.HandleCsvWriteException(Reason, out this.mstrSaveCSVErrMsg);
			}

			// write to file
			oMyStreamWriter.WriteLine(theLine);
			foreach (oclPop3Account oPop3Account in this.mlistPop3Accounts)
			{
				oMyStreamWriter.WriteLine(oPop3Account.MToFileLineCsv(this.PfPop3PasswordClearText));
			}
			oMyStreamWriter.Close();

			// The new reader starts at the top of the rewritten file, not where the old reader
			// stopped.
			if (fWasLeftOpen)
			{
				try
				{
					System.IO.FileStream oFStreamCsvR = oclConfig.GetFileStreamReadCsv(this.PPop3AccountsFile);
					this.mpop3accountFile = new System.IO.StreamReader(oFStreamCsvR);
					this.mfFileLeftOpen = true;
				}
				catch (Exception Reason)
				{
					return oclConfig.HandleCsvReadException(Reason, out mstrSaveCSVErrMsg);
				}
			}

			// delete old entries in the inifile; don't write them explicitly, though, as this might result in duplicate accounts on next start
			oclIniReader oIniReader = new oclIniReader(this.moConfig.ConfigIniFile);
			// Delete the whole  [POP Accounts]
			oIniReader.DeleteKey(INISECTION_PopAccounts, null);

			return oclConfig.FILEACCESSRESULT.OK;
		}


		/// <summary>
		/// Writes back only the task count, temp folder and bounce sender. The other options read
		/// in mOptionsFromIni are not written here. The non-short-circuit &amp; ensures every write
		/// is attempted.
		/// </summary>
		public bool M_OptionsToFile()
		{
			bool rethis = true;

			// The Ini file reader
			oclIniReader oIniReader = new oclIniReader(this.moConfig.ConfigIniFile);

			rethis = rethis & oIniReader.Write(INISECTION_Options, INIPARM_POP3TASKS, this.PintNbPop3Tasks);
			rethis = rethis & oIniReader.Write(INISECTION_Options, INIPARM_TempFolder, this.PstrTempFolder);

			rethis = rethis & oIniReader.Write(INISECTION_Options, INIPARM_BounceMsgSender, this.PstrBounceMsgSender);

			// Write options
			return rethis;
		}

		/// <summary>
		/// Closes a reader left open by MFromFile and ignores close errors. mfFileLeftOpen keeps
		/// its value.
		/// </summary>
		public void MTerminate()
		{
			if (mfFileLeftOpen)
			{
				try
				{
					mpop3accountFile.Close();
				}
				catch (Exception)
				{
				}
			}
		}





		// Ini file parameters
		private const string INIPARM_RespectPop3CapaLoginDelay = "POP3 CAPA LOGIN-DELAY Respect";
		/// <summary>
		/// Key names in the INI Options section. Changing a value breaks reading settings already
		/// saved under the old name.
		/// </summary>
		private const string INIPARM_POP3TASKS = "POP3 Download Tasks";
		private const string INIPARM_TempFolder = "Temp Folder";
		private const string INIPARM_Pop3PasswordClearText = "POP3 Password not encrypted";
		private const string INIPARM_BounceMsgSender = "Sender address for bounce messages";
		private const string INIPARM_PrefixUnroutable = "Prefix subject of non routable mail";
		private const string INIPARM_PrefixUnknownInDomain = "Prefix subject of mail for Unknown in Domain";
		private const string INIPARM_PrefixLeftCompany = "Prefix subject of mail for Left Company";
		private const string INIPARM_DuplicateMessageDetection = "Duplicate message detection";
		private const string INIPARM_DeleteHeaders = "Delete message headers";
		private const string INIPARM_UseLocalSmtpAsRoutingCrit = "Use local SMTP address as routing criterion";
		private const string INIPARM_UseResentToHeader = "Use Resent-to header";
		private const string INIPARM_AccountsFile = "Keep POP3 accounts in file";

		// options section of pmgsrv.ini file
		private const string INISECTION_Options = "Options";

		// provider data section of pmgsrv.ini file
		private const string INISECTION_PopAccounts = "POP Accounts";
	}
}
