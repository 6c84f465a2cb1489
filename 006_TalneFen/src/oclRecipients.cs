using System;
using System.Collections.Generic;
using System.IO;
using GenUtilC;
using PmgResources.Properties;

namespace TalneFen
{
	/// <summary>
	/// class that reads some global options
	/// </summary>
	public class oclRecipients
	{
		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="oConfig">general configuration object</param>
		/// <param name="oPop3Accounts">POP3-accounts object</param>
		public oclRecipients(
			oclConfig oConfig,
			oclPop3Accounts oPop3Accounts
			)
		{
			moConfig = oConfig;
			moPop3Accounts = oPop3Accounts;
			mlistRecipients = new List<oclRecipient>();
			// Loads only the INI option for the file name; the recipients themselves are not read
			// until MFromFile.
			MRefresh();
		} //oclRecipients

		/// <summary>
		/// refresh from ini file
		/// </summary>
		public void MRefresh()
		{
			mOptionsFromIni();
		} //MRefresh

		/// <summary>
		/// use a list of recipients that already exists
		/// this means: don't load a new one
		/// </summary>
		/// <param name="listRecipients">list of recipients</param>
		public oclRecipients(
			List<oclRecipient> listRecipients
			)
		{
			// The list is used as given, not copied; moConfig and moPop3Accounts stay null, so
			// file methods cannot be used on this instance.
			mlistRecipients = listRecipients;
		} //oclRecipients

		/// <summary>
		/// recipient list empty?
		/// </summary>
		public bool PListEmpty
		{
			get
			{
				return mlistRecipients == null || mlistRecipients.Count == 0;
			}
		} //PListEmpty

		/// <summary>
		/// this is used to calculate the full path name from the INI-file name
		/// keep in mind that the INI-file may have moved since last configuration
		/// </summary>
		public string PRecipientsFile
		{
			get
			{
				// The stored name is relative, so the path follows the configuration folder if it
				// moves.
				return String.IsNullOrEmpty(mstrRecipientsFile) ?
					String.Empty :
					Path.Combine(moConfig.PConfigFolder, mstrRecipientsFile);
			}
			set
			{
				mstrRecipientsFile = value;
			}
		} //PRecipientsFile

		/// <summary>
		/// set new recipients file, maybe after delete old one
		/// </summary>
		/// <param name="strOldRecipientsFile">old file (with path)</param>
		/// <return>true on success</return>
		public bool PRecipientsFileCommit(string strOldRecipientsFile)
		{
			bool fRet = false;
			// The INI entry is written first; the old file is deleted only once the new name has
			// been stored.
			if (new oclIniReader(moConfig.ConfigIniFile).Write(INISECT_MAIN, INIPARM_RECIPFILE, mstrRecipientsFile))
			{   // new file name stored in ini
				// With no old file given, the result stays false even though the write succeeded.
				if (!string.IsNullOrEmpty(strOldRecipientsFile))
				{	// rename: delete old recipients file from old folder
					try
					{
						// The open reader must be closed first or deleting the file can fail.
						MTerminate();			// stop using the current file
						File.Delete(strOldRecipientsFile);
						fRet = true;
					}
					catch (Exception)
					{	// keep silent
						fRet = false;
					}
				}
			}
			else
				return false;

			return fRet;
		} //PRecipientsFileCommit

		/// <summary>
		/// list of recipients
		/// </summary>
		public List<oclRecipient> PList
		{
			get
			{
				return mlistRecipients;
			}
		} //PList

		/// <summary>
		/// list of recipient for a given POP3-account
		/// </summary>
		/// <param name="oPop3Account">the POP3-account</param>
		/// <returns>a list</returns>
		public List<oclRecipient> PlistRecipients4Pop3Account(oclPop3Account oPop3Account)
		{
			return
				mlistRecipients.FindAll(
				delegate(oclRecipient oRecipient)
				{
					return oRecipient.PPop3Account == oPop3Account;
				}
				);
		} //PlistRecipients4Pop3Account

		/// <summary>
		/// find recipient data via SMTP address (recipients list identifies them by this)
		/// </summary>
		/// <param name="strSmtpAddress">address searched</param>
		/// <returns>recipient object or null if not found</returns>
		public oclRecipient FindBySmtpAddress(string strSmtpAddress)
		{
			return mlistRecipients.Find(delegate(oclRecipient oRecip)
					  { return String.Equals(oRecip.PSmtpAddress, strSmtpAddress, StringComparison.InvariantCultureIgnoreCase); });
		} //FindBySmtpAddress

		/// <summary>
		/// check if SMTP address is unique (UI validation)
		/// </summary>
		/// <param name="strSmtpAddress">address to check</param>
		/// <returns>unique?</returns>
		public bool MRecipientSmtpAddressUnique(string strSmtpAddress)
		{
			// True means the address is NOT unique: more than one entry matches, which includes
			// the entry being checked itself.
			return mlistRecipients.FindAll(delegate(oclRecipient oRecip)
					  { return String.Equals(oRecip.PSmtpAddress, strSmtpAddress, StringComparison.InvariantCultureIgnoreCase); }
					  ).Count > 1;
		} //MRecipientSmtpAddressUnique

		/// <summary>
		/// POP3-account to be deleted:
		/// set pointer to POP3 accounts in recipients to null
		/// </summary>
		/// <param name="oPop3Account">account to be deleted</param>
		/// <remarks>this prevents references to nonexisting POP3-account</remarks>
		public void MSetPop3AccountRefToNull(oclPop3Account oPop3Account)
		{
			foreach (oclRecipient oRecip in mlistRecipients)
			{	// recipient has to be set to null
				if (oRecip.PPop3Account == oPop3Account)
					oRecip.PPop3Account = null;
			}
		} //MSetPop3AccountRefToNull

		/// <summary>
		/// list recipient data that want to get a log message
		/// </summary>
		/// <returns></returns>
		public List<string> MGetRecips4SessionLog()
		{
			List<oclRecipient> listRecips =
				mlistRecipients.FindAll(delegate(oclRecipient oRecip) { return oRecip.PSendLogMessage; });

			// Returns null, not an empty list, when nobody wants the log.
			if (listRecips == null || listRecips.Count == 0)
				return null;

			List<string> listRet = new List<string>();
			foreach (oclRecipient oRecip in listRecips)
			{
				listRet.Add(oRecip.PSmtpAddress);
			}

			return listRet;
		} //MGetRecips4SessionLog

		private void mOptionsFromIni()
		{
			oclIniReader oIni = new oclIniReader(moConfig.ConfigIniFile);
			mstrRecipientsFile = oIni.ReadString(INISECT_MAIN, INIPARM_RECIPFILE, String.Empty);
		} //mOptionsFromIni

		/// <summary>
		/// read recipients from file
		/// </summary>
		/// <param name="fClose">not leaving file open</param>
		/// <param name="strMsg">stores details in error case</param>
		/// <returns>error code</returns>
		public oclConfig.FILEACCESSRESULT MFromFile(
			bool fClose,
			out string strMsg
			)
		{
			// The list and the "not all recipients" flag are reset before any read, so a failed
			// read leaves an empty list.
			mlistRecipients.Clear();
			moConfig.PfNotAllRecipients = false;

			if (String.IsNullOrEmpty(mstrRecipientsFile))
			{   // ini-setting empty: default
				strMsg = String.Empty;
				mFromIniFile();
				return oclConfig.FILEACCESSRESULT.OK;
			}

			oclConfig.FILEACCESSRESULT ret = mFromFileCSV(fClose, out strMsg);
			// A missing or empty CSV file falls back to the INI section and counts as success.
			if (ret == oclConfig.FILEACCESSRESULT.ERR_NOTFOUND)
			{
				strMsg = String.Empty;
				mFromIniFile();
				ret = oclConfig.FILEACCESSRESULT.OK;
			}

			return ret;
		} //MFromFile

		private void mFromIniFile()
		{
			// Warnings are shown only when not running as a service; BadLineWarning's result can
			// turn off further warnings.
			bool fErrorReported = !moConfig.PfRunningAsService;
			oclIniReader oIni = new oclIniReader(moConfig.ConfigIniFile);

			List<string> arrayEntries = oIni.GetKeyNames(INISECTION_Recipients);
			int iLine = 0;

			foreach (string strNr in arrayEntries)
			{
				string strRecip = oIni.ReadString(INISECTION_Recipients, strNr, String.Empty);
				++iLine;

				oclRecipient oRecipient = new oclRecipient(moConfig);
				if (oRecipient.MFromIniLine(strRecip, moPop3Accounts))
				{
					mlistRecipients.Add(oRecipient);
				}
				else
				{
					moConfig.PfNotAllRecipients = true;
					if (fErrorReported)
						fErrorReported = oclConfig.BadLineWarning(
							fErrorReported,
							strRecip,
							iLine,
							Resources.RECIP_TitleErrorReadingLine,
							Resources.RECIP_ErrorReadingLine);
				}
			}
		} //mFromIniFile

		private oclConfig.FILEACCESSRESULT mFromFileCSV(
			bool fClose,
			out string strMsg)
		{
			bool fErrorReported = !moConfig.PfRunningAsService;
			strMsg = String.Empty;

			mfFileLeftOpen = false;

			try
			{
				FileStream fStream = oclConfig.GetFileStreamReadCsv(PRecipientsFile);
				mrecipFile = new StreamReader(fStream);
			}
			catch (Exception e)
			{
				return oclConfig.HandleCsvReadException(e, out strMsg);
			}

			try
			{
                string strLine = String.Empty;

				// The first line is the legend written by mRecipientsToCsv and is skipped; a file
				// with no lines counts as not found.
				if ((strLine = mrecipFile.ReadLine()) == null) // read legend line
					return oclConfig.FILEACCESSRESULT.ERR_NOTFOUND;

				// Counting starts at 1 for the legend, so reported line numbers match the file.
				int iLine = 1;
				while ((strLine = mrecipFile.ReadLine()) != null)
				{
					++iLine;
					oclRecipient oRecipient = new oclRecipient(moConfig);

					if (oRecipient.MFromFileLine(strLine, moPop3Accounts))
					{
						mlistRecipients.Add(oRecipient);
					}
					else
					{
						moConfig.PfNotAllRecipients = true;
						if (fErrorReported)
							fErrorReported = oclConfig.BadLineWarning(
								fErrorReported,
								strLine,
								iLine,
								Resources.RECIP_TitleErrorReadingLine,
								Resources.RECIP_ErrorReadingLine);
					}
				}
			}
			catch (Exception e)
			{
				moConfig.PfNotAllRecipients = true;
                strMsg = e.Message;
				return oclConfig.FILEACCESSRESULT.ERR_UNKNOWN;
			}
			finally
			{
				if (fClose)
                    mrecipFile.Close();

				// With fClose false the reader stays open until MTerminate or the next save.
				mfFileLeftOpen = !fClose;
			} //try

			return oclConfig.FILEACCESSRESULT.OK;
		} //mFromFileCSV

		/// <summary>
		/// write in file
		/// </summary>
		/// <returns>true if OK</returns>
		public bool MToFile()
		{
			if (String.IsNullOrEmpty(mstrRecipientsFile))
				return mRecipientsToIni();

			return mRecipientsToCsv() == oclConfig.FILEACCESSRESULT.OK;
		} //MToFile

		private bool mRecipientsToIni()
		{
			oclIniReader oIni = new oclIniReader(moConfig.ConfigIniFile);
			// The whole section is removed first so entries left from a longer earlier list do not
			// remain.
			bool ret = oIni.DeleteKey(INISECTION_Recipients, null);

			int iLine = 0;
			foreach (oclRecipient oRecipient in mlistRecipients)
			{
				++iLine;
				string strValue = oRecipient.MToFileLineIni();
				// Keys are renumbered from 1; ret is false if any write failed, but the remaining
				// writes still run.
				ret &= oIni.Write(INISECTION_Recipients, iLine.ToString(), strValue);
			}
			return ret;
		} //mRecipientsToIni

        private string mstrSaveCSVErrMsg = String.Empty;

        /// <summary>
        /// if something goes wrong when accessing the CSV file, return details here
        /// </summary>
        public string PSaveCSVErrMsg
        {
            get { return mstrSaveCSVErrMsg; }
        }

		private oclConfig.FILEACCESSRESULT mRecipientsToCsv()
		{
            const string LEGEND_1 =
"local smtp address\tPOP3 account\trouting info\tsend unroutable\tsend log\tdon't retrieve\tdon't delete\tmax.MsgSize\t";

			// Remembers whether a reader was open so it can be reopened on the new contents after
			// writing.
			bool fLeave = mfFileLeftOpen;
			if (mfFileLeftOpen)
			{	// reading is handled in another thread
				try
				{	// don't allow reading during writing
					mrecipFile.Close();
					mfFileLeftOpen = false;
				}
				catch (Exception)
				{	//something wrong but keep going
				}
			}

			TextWriter fout;
			try
			{	// overwrite file mode
                FileStream fStream = oclConfig.GetFileStreamWriteCsv(PRecipientsFile);
                fout = new StreamWriter(fStream);
			}
			catch (Exception e)
			{
                return oclConfig.HandleCsvWriteException(e, out mstrSaveCSVErrMsg);
			}
			//write legend
			fout.WriteLine(LEGEND_1);
			//write items
			foreach (oclRecipient oRecipient in mlistRecipients)
			{
				fout.WriteLine(oRecipient.MToFileLineCsv()); ;
			}
			fout.Close();

			if (fLeave)
			{
				try
				{	//restart reading
                    FileStream fStream = oclConfig.GetFileStreamReadCsv(PRecipientsFile);
                    mrecipFile = new StreamReader(fStream);
					mfFileLeftOpen = true;
				}
				catch (Exception e)
				{
					return oclConfig.HandleCsvReadException(e, out mstrSaveCSVErrMsg);
				}
			}
			//clean up INI
			oclIniReader oIni = new oclIniReader(moConfig.ConfigIniFile);
			// After a successful CSV save, the INI copy is removed so the two sources cannot
			// disagree.
			oIni.DeleteKey(INISECTION_Recipients, null);

			return oclConfig.FILEACCESSRESULT.OK;
		} //mRecipientsToCsv

		/// <summary>
		/// reading from CSV-file, tidy finally
		/// </summary>
		public void MTerminate()
		{
			// The flag is not cleared, so calling this twice closes the reader twice.
			if (mfFileLeftOpen)
			{
				try
				{
					mrecipFile.Close();
				}
				catch (Exception)
				{	// keep silent
				}
			}
		} //MTerminate

		private oclConfig moConfig;			// general configuration object
		private oclPop3Accounts moPop3Accounts;	// POP3-accounts object
		private string mstrRecipientsFile;	// file where recipient data are stored
		private const string INISECT_MAIN = "Options";
		private const string INIPARM_RECIPFILE = "Keep recipients in file";
		private const string INISECTION_Recipients = "Recipients";
		private List<oclRecipient> mlistRecipients;//pool of recipients
		private TextReader mrecipFile;		// opened recipient file
		private bool mfFileLeftOpen;		// file open though event call ended

        /// <summary>
        /// Property names matching the recipient members, used for binding; renaming those
        /// properties requires changing these too.
        /// </summary>
        public const string PROPNAME_SmtpAddress = "PSmtpAddress";
        public const string PROPNAME_Pop3Server = "PPop3Server";
        public const string PROPNAME_Pop3UserName = "PPop3UserName";
        public const string PROPNAME_RoutingCrit = "PRoutingCritToString";
	} //oclRecipients
} //namespace
