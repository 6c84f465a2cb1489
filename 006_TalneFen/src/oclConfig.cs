/*
 * Locates and holds the program's configuration and supplies static helpers that read and write
 * the values stored in it. The constructor picks the config folder through IniFilePath, from a
 * command-line path, a Registry ConfigPath value or the application or common data folder, and
 * then primes the change tag with ParmsChangedGet. Every ini access (ConfigIniFile, ParmsChanged,
 * Get_Localmachine, Set_Localmachine) works on the same folder and file name chosen at
 * construction. The static helpers convert between stored text and typed values: booleans,
 * dd/mm/yyyy dates, SSL options, comma-safe text and XML entities. Get_Localmachine parses the
 * comma-separated LocalMachine entry in the field order that Set_Localmachine writes.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Security.Permissions;
using System.Globalization;

using Microsoft.Win32;

using GenUtilB;
using GenUtilC;

using PmgResources;
using RenroLin;

namespace TalneFen
{
    //
    // Holds the configured data.
    //
    public class oclConfig
    {
        #region "constructors"

        public static string URL_Pmg = "http://www.belbedor.com/pmg/";

        /// <summary>
        /// Tab separates the columns of CSV lines; BadLineWarning shows it as " | ".
        /// </summary>
        public const char SEP_CSVFILE = '\t';
        public const char SEP_MULTIVALUE = ',';
        public const char SEP_MULTIVALUE_FORDISPLAY = ';';
        public const char SEP_List = ';';

        /// <summary>
        /// Encoding label that oclIncMsgIDs replaces with the default encoding's name before
        /// loading an XML file.
        /// </summary>
        public const string XMLHEADER_Unknown8bit = "unknown-8bit";

        public const string PMG_ServiceName = "BELBEDOR.MailGate";
        public const string PMG_ServiceDisplayName = "BELBEDOR MailGate";
        public const string PMG_ProductDisplayName = "BELBEDOR MailGate";
        public const string PMG_ServiceDescription = "Worker process for BELBEDOR MailGate: POP3/SMTP Gateway for Microsoft Exchange, Lotus Domino.";
        public const string PMG_ServiceExe = "PMailGat.exe";

        /// <summary>
        /// Subfolder created under the common application data folder when neither the application
        /// folder nor the Registry supplies the ini file.
        /// </summary>
        private const string PMGFOLDER = @"BELBEDOR\BelbedorMailgate";

        private const string CONFIG_IniFileName = "PMailGat.ini";
        private const string PMG_Help = "PMailGat.chm";
        private const string PMG_RemoteControlExe = "PMGateRm.exe";
        public const string RemControlCmd_Connect = "/connect";
        public const string RemControlCmd_Exit = "/exit";

        private bool mfNotAllRecipients;
        private bool mfNotAllPop3Accounts;
        private bool mfRunningAsService;

        public const long SIZELIMIT_WARN_ConfigFile = 50000L;

        /// <summary>
        /// Booleans can be stored as "Y"/"N" or as "1"/"0"; StringToBool accepts "1" and "Y" as
        /// true, case-sensitively.
        /// </summary>
        private const string BOOL_Yes = "Y";
        private const string BOOL_No = "N";
        /// <summary>
        /// Separators used by InternationalDateRead and InternationalDateWrite: day/month/year,
        /// then a blank before the time.
        /// </summary>
        private const char DATESEP = '/';
        private const char DATE_TIME_SEP = ' ';

        /// <summary>
        /// Result of HandleCsvReadException and HandleCsvWriteException: a missing file maps to
        /// ERR_NOTFOUND, access or I/O failures to ERR_LOCKED, and anything else to ERR_UNKNOWN.
        /// </summary>
        public enum FILEACCESSRESULT
        {
            OK = 0,
            ERR_NOTFOUND,
            ERR_LOCKED,
            ERR_UNKNOWN
        }

        private string mstrConfigFolder = String.Empty;
        private string mstrAppFolder = String.Empty;
        /// <summary>
        /// Set only when the command line names a specific ini file; while it is empty,
        /// ConfigIniFile uses the default ini name.
        /// </summary>
        private string mstrSpecialConfigFileName = String.Empty;
        /// <summary>
        /// Last ParmsChanged value that ParmsChangedGet has seen; comparing against it tells
        /// whether the ini changed since the last check.
        /// </summary>
        private string mstrLastConfigModifiedTag = String.Empty;

        /// <summary>
        /// The non-negative values are Windows locale identifiers; UseTemplate and Default have no
        /// string form in LangIdToString.
        /// </summary>
        public enum oeLangID
        {
            UseTemplate = -1,
            Default = 0,
            English = 1033,
            French = 1036,
            German = 1031
        }

        public enum oeMailProtocol
        {
            POP3,
            SMTP
        }

        /// <summary>
        /// Returns an empty string for UseTemplate, Default and any unlisted value.
        /// </summary>
        public static string LangIdToString(oeLangID enuLangID)
        {
            switch (enuLangID)
            {
                case oeLangID.English: return "En";
                case oeLangID.French: return "Fr";
                case oeLangID.German: return "De";
                default: return String.Empty;
            }
        }

        /// <summary>
        /// "fr" and "DE" match in any case; null or empty gives Default, and any other text,
        /// including "En" or "xx", falls through to English.
        /// </summary>
        public static oeLangID StringToLangId(string strLangID)
        {
            if (String.Equals(strLangID, LangIdToString(oeLangID.French), StringComparison.InvariantCultureIgnoreCase))
                return oeLangID.French;
            if (String.Equals(strLangID, LangIdToString(oeLangID.German), StringComparison.InvariantCultureIgnoreCase))
                return oeLangID.German;
            if (String.IsNullOrEmpty(strLangID))
                return oeLangID.Default;
            return oeLangID.English;
        }

        /// <summary>
        /// Names of the Windows services the worker service depends on; a new array is built on
        /// each call, so callers may change it freely.
        /// </summary>
        public static string[] PMG_ServiceDependencies()
        {
            return new string[] { "EventLog", "RpcSs", "Tcpip" };
        }

        public string PConfigFolder
        {
            get
            {
                return mstrConfigFolder;
            }
        }

        public bool PfRunningAsService
        {
            get
            {
                return mfRunningAsService;
            }
        }

        public bool PfNotAllRecipients
        {
            get
            {
                return mfNotAllRecipients;
            }
            set
            {
                mfNotAllRecipients = value;
            }
        }

        public bool PfNotAllPop3Accounts
        {
            get
            {
                return mfNotAllPop3Accounts;
            }
            set
            {
                mfNotAllPop3Accounts = value;
            }
        }

        public int PintLastIncomingSizeLimit_kB { get; set; }

        public string PLabelNotSelected { get; set; }

        /// <summary>
        /// Initialisation order matters: the folder and ini file are fixed first, and only then can
        /// ParmsChangedGet read the ini.
        /// </summary>
        public oclConfig(String strConfigFolder, String strAppFolder, String strRegKey, Boolean fRunningAsService)
        {
            try
            {
                ConfigConstructor(strConfigFolder, strAppFolder, strRegKey);
                mfRunningAsService = fRunningAsService;
                PLabelNotSelected = "<not selected>";
                // Its result is discarded; the call only stores the current ParmsChanged tag, so
                // the next ParmsChangedGet returns true only if the ini was rewritten after
                // construction.
                this.ParmsChangedGet();
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        private void ConfigConstructor(String strConfigFolder, String strAppFolder, String strRegKey)
        {
            try
            {
                // Can throw IOException when a named config file is missing or a config folder
                // cannot be created.
                mstrConfigFolder = IniFilePath(strConfigFolder, strRegKey);
            }
            catch (Exception e)
            {
                throw e;
            }
            // mstrAppFolder is assigned only after IniFilePath has returned, so the AppPath()
            // calls made inside IniFilePath fall back to oclUtilC.AppPath().
            mstrAppFolder = strAppFolder;
            P_RemoteMachineName = String.Empty;
        }

        public Boolean PConfigFolderFromCommandLine { get; private set; }
        public Boolean PClusterMode { get; private set; }

        /// <summary>
        /// Example: with folder C:\Cfg and no special name this gives C:\Cfg\PMailGat.ini; with a
        /// special name it gives that name in the same folder.
        /// </summary>
        public String ConfigIniFile
        {
            get
            {
                return System.IO.Path.Combine(mstrConfigFolder, String.IsNullOrEmpty(mstrSpecialConfigFileName) ? CONFIG_IniFileName : mstrSpecialConfigFileName);
            }
        }

        /// <summary>
        /// FileInfo.Length throws FileNotFoundException if the ini file does not exist.
        /// </summary>
        public long ConfigIniFileSize
        {
            get
            {
                return (new FileInfo(ConfigIniFile)).Length;
            }
        }

        // Folder of the ini file: from the command line, from the Registry (cluster mode), or the application/data folder
        private String IniFilePath(String strConfigFolderFromCmdLine, String strRegKey)
        {
            // Both flags are reset here so that each call reflects only the source chosen in that
            // call.
            PClusterMode = false;
            PConfigFolderFromCommandLine = false;
            if (!String.IsNullOrEmpty(strConfigFolderFromCmdLine))
            {
                // A trailing backslash marks a folder; otherwise the argument is the full path of
                // the ini file itself. The string is known to be non-empty at this point.
                bool fFolderOnly = strConfigFolderFromCmdLine[strConfigFolderFromCmdLine.Length - 1] == '\\';
                string strFilePath = strConfigFolderFromCmdLine;
                if (fFolderOnly)
                    strFilePath = System.IO.Path.Combine(strConfigFolderFromCmdLine, CONFIG_IniFileName);
                if (System.IO.File.Exists(strFilePath))
                {
                    // In the folder form the folder is returned as given, trailing backslash
                    // included, and PConfigFolderFromCommandLine stays false; only the file form
                    // sets it.
                    if (fFolderOnly)
                        return strConfigFolderFromCmdLine;
                    // Example: "D:\cfg\site.ini" stores "site.ini" as the special name and returns
                    // "D:\cfg".
                    mstrSpecialConfigFileName = System.IO.Path.GetFileName(strConfigFolderFromCmdLine);
                    PConfigFolderFromCommandLine = true;
                    return System.IO.Path.GetDirectoryName(strConfigFolderFromCmdLine);
                }
                else
                    throw new IOException(String.Format("The configuration file specified on the command line ({0}) does not exist", strFilePath));
            }

            // An empty ConfigPath value under HKEY_LOCAL_MACHINE falls through to the application
            // or data folder below.
            string strConfigDirectoryName = oclUtilC.GetRegValue(Registry.LocalMachine, strRegKey, "ConfigPath", string.Empty);
            string strCannotCreateConfigFolderMsg = PmgResources.Properties.Resources.CONFIG_CannotCreateConfigFolder;
            if (!String.IsNullOrEmpty(strConfigDirectoryName))
            {
                if (!System.IO.Directory.Exists(strConfigDirectoryName))
                {
                    try
                    {
                        System.IO.Directory.CreateDirectory(strConfigDirectoryName);
                    }
                    catch (Exception e)
                    {
                        throw new IOException(String.Format(strCannotCreateConfigFolderMsg, strConfigDirectoryName, e.Message));
                    }
                }
                // Cluster mode is set only by a Registry-supplied folder, and only after that
                // folder exists or has been created.
                PClusterMode = true;
                return strConfigDirectoryName;
            }

            // On this branch an ini file already in the application folder takes precedence over
            // the common data folder.
            if (oclUtilC.IsWindows2k8())
            {
                // Running as a service requires full access to the config file folder.
                if (File.Exists(System.IO.Path.Combine(AppPath(), CONFIG_IniFileName)))
                    return AppPath();
                // The data folder is returned after it is created, even though it may not yet
                // contain an ini file.
                string strDataDirectoryName = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), PMGFOLDER);
                if (!System.IO.Directory.Exists(strDataDirectoryName))
                {
                    try
                    {
                        System.IO.Directory.CreateDirectory(strDataDirectoryName);
                    }
                    catch (Exception e)
                    {
                        throw new IOException(String.Format(strCannotCreateConfigFolderMsg, strDataDirectoryName, e.Message));

                    }
                }
                return strDataDirectoryName;
            }
            // On other systems the application folder is used without checking whether the ini
            // exists there.
            return AppPath();
        }

        #endregion "constructors"

        #region "config file, folders"

        /// <summary>
        /// The folder passed to the constructor wins; when it is empty, the folder comes from
        /// oclUtilC.AppPath().
        /// </summary>
        public String AppPath()
        {
            if (!String.IsNullOrEmpty(mstrAppFolder))
                return mstrAppFolder;
            return oclUtilC.AppPath();
        }

        public String RemoteControlPath()
        {
            return System.IO.Path.Combine(AppPath(), PMG_RemoteControlExe);
        }

        public String HelpFile()
        {
            return System.IO.Path.Combine(AppPath(), PMG_Help);
        }

        /// <summary>
        /// The help file is opened at a numeric topic ID, which is passed as its string form
        /// because SetHelpKeyword takes text.
        /// </summary>
        public void SetHelpProvider(HelpProvider helpProvider, Control control, int topic)
        {
            helpProvider.HelpNamespace = HelpFile();
            helpProvider.SetHelpNavigator(control, HelpNavigator.TopicId);
            helpProvider.SetHelpKeyword(control, topic.ToString());
        }

        // Check for existence, create if needed. Directory name in strDirPath.
        // Return false if error, with the error message in strDirPath.
        public bool MCheckCreateLogDir(out string strDirPath)
        {
            // The log folder always lives under the config folder, so it follows the command-line
            // or Registry choice.
            strDirPath = System.IO.Path.Combine(PConfigFolder, "Log");
            try
            {
                if (!System.IO.Directory.Exists(strDirPath))
                    System.IO.Directory.CreateDirectory(strDirPath);
                return true;
            }
            catch (Exception e)
            {
                // On failure the out parameter holds the error message rather than a path; callers
                // must test the return value before using it as a folder.
                strDirPath = "Exception in CheckCreateLogDir: " + e.Message;
                return false;
            }
        }

        // NO MORE ANYTHING TO DO NOW THAT WE PURGE IN MAIN APP!
        public void Terminate()
        {
        }

        #endregion "config file, folders"


        // utility functions on strings, bools ands ints, dates

        #region "bool to string, string to bool, enum to string, string to enum"

        public static String NoQuotes(String strIn)
        {
            // Null and empty are returned unchanged. Trimming runs blanks, then every leading and
            // trailing quote, then blanks again, so ' " x " ' becomes "x".
            if (String.IsNullOrEmpty(strIn))
                return strIn;
            return strIn.Trim().Trim('"').Trim();
        }

        public static bool StringToBool(String strBool)
        {
            if (String.IsNullOrEmpty(strBool))
                return false;
            // Example: "\"Y\"" is true after NoQuotes, while "y", "yes" and "0" are false.
            return ((String.Equals(NoQuotes(strBool), 1.ToString())) || (String.Equals(NoQuotes(strBool), BOOL_Yes)));
        }

        public static bool StringToBool(Char charBool)
        {
            // Character overload used on single flag characters, such as those in the LocalMachine
            // licence field.
            return ((String.Equals(charBool.ToString(), 1.ToString())) || (String.Equals(charBool.ToString(), BOOL_Yes)));
        }

        public static String BoolToString(bool fVal)
        {
            // Writes "0" or "1", which StringToBool reads back.
            if (!fVal) return 0.ToString();

            return 1.ToString();
        }

        public static String BoolToStringYN(bool fVal)
        {
            if (!fVal) return BOOL_No;

            return BOOL_Yes;
        }

        /// <summary>
        /// The span is added to DateTime.MinValue and printed as a time of day: 1 h 2 min 3 s gives
        /// "01:02:03", and whole days are dropped, so 25 hours gives "01:00:00". A negative span
        /// would fall below MinValue, and DateTime.Add throws.
        /// </summary>
        public static String TimeSpanToString(TimeSpan timSpan)
        {
            string strTemp = "{0:HH:mm:ss}";
            DateTime dateTemp = DateTime.MinValue;
            return String.Format(strTemp, dateTemp.Add(timSpan));
        }


        #endregion "bool to string, string to bool, enum to string, string to enum"

        #region "Int, date utility"
            
        /// <summary>
        /// Parses day/month/year with an optional time. Null, empty, too few parts, non-numeric
        /// parts or an impossible date (day 31 in month 2) all return datetimeDefault.
        /// </summary>
        public static DateTime InternationalDateRead(string strDate, bool fWithTime, DateTime datetimeDefault)
        // dd/mm/yyyy
        // time:   HH:mm:ss
        {
            bool fOk = true;
            if (String.IsNullOrEmpty(strDate)) 
                return datetimeDefault;
            string strDatePart = string.Empty;
            string strTimePart = string.Empty;

            if (fWithTime)
            {
                // Splits only at the first blank, so the whole rest of the text is treated as the
                // time.
                string[] arrDateTime = strDate.Split(new char[] { DATE_TIME_SEP }, 2, StringSplitOptions.RemoveEmptyEntries);
                if (arrDateTime.Length >= 1)
                    strDatePart = arrDateTime[0];
                if (arrDateTime.Length >= 2)
                    strTimePart = arrDateTime[1];
            }
            else
                strDatePart = strDate;

            // With a limit of 3, any extra slashes stay inside the year part, which then fails to
            // parse and gives the default.
            string[] arrParts = strDatePart.Split(new char[] { DATESEP }, 3, StringSplitOptions.RemoveEmptyEntries);
            if (arrParts.Length >= 3)
            {
                int iDay;
                int iMon;
                int iYear;

                if (fOk && Int32.TryParse(arrParts[0], out iDay) && Int32.TryParse(arrParts[1], out iMon) && Int32.TryParse(arrParts[2], out iYear))
                {
                    try
                    {
                        // This is built only to test that the parts form a valid date; the
                        // constructor's exception is the signal.
                        DateTime datetime = new DateTime(iYear, iMon, iDay);
                    }
                    catch (Exception)
                    {
                        return datetimeDefault;
                    }
                }
                else
                {
                    return datetimeDefault;
                }

                DateTime dateTime;
                if (fWithTime)
                {
                    // NoCurrentDateDefault lets a bare time parse without today's date. Only
                    // hours, minutes and seconds are kept, and an unparseable time gives the date
                    // at midnight rather than the default.
                    if (DateTime.TryParse(strTimePart, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.NoCurrentDateDefault, out dateTime))
                        return new DateTime(iYear, iMon, iDay, dateTime.Hour, dateTime.Minute, dateTime.Second);
                    else
                        return new DateTime(iYear, iMon, iDay);
                }
                return new DateTime(iYear, iMon, iDay);
            }
            else
            {
                return datetimeDefault;
            }
        }


        public static string InternationalDateWrite(DateTime datetimeDate, bool fWithTime)
        {
            // Writes two-digit day and month and four-digit year, such as "05/03/0999" for day 5,
            // month 3, year 999, matching what InternationalDateRead expects.
            string strDate = string.Format("{1:00}{0}{2:00}{0}{3:0000}", DATESEP, datetimeDate.Day, datetimeDate.Month, datetimeDate.Year);
            if (!fWithTime)
                return strDate;
            else
                return string.Format("{0}{1}{2:00}:{3:00}:{4:00}", strDate, DATE_TIME_SEP, datetimeDate.Hour, datetimeDate.Minute, datetimeDate.Second);
        }

        /// <summary>
        /// fEncodeDecodeBar chooses the direction: true turns commas into XML_Comma, false turns
        /// XML_Comma back into commas. When fEncodeComma is false the text is returned unchanged.
        /// </summary>
        public static string XML_Encode(string strText, bool fEncodeComma, bool fEncodeDecodeBar)
        {
            if (fEncodeDecodeBar)
            {
                if (fEncodeComma)
                    strText = strText.Replace(",", XML_Comma);
            }
            else
            {
                if (fEncodeComma)
                    strText = strText.Replace(XML_Comma, ",");
            }
            return strText;
        }

        public const string XML_Comma = "&comma;";
        private const string XML_NBSpace = "&nbsp;";

        public static string DecodeFromIni(string strText, int iPhase)
        {
            // Decoding runs in two phases. Phase 1 maps XML_Comma to a comma and &nbsp; to a
            // placeholder. Phase 2 turns the placeholder into a blank. Any other phase number
            // throws.
            string strNBSpaceReplacement = "|/|"; // XML removes &nbspace; sequences! => trick for read encoding/decoding
            switch (iPhase)
            {
                case 1: return strText.Replace(XML_Comma, ",").Replace(XML_NBSpace, strNBSpaceReplacement);
                case 2: return strText.Replace(strNBSpaceReplacement, " ");
                default: throw new Exception("DecodeFromIni: invalid call");
            }
        }


        // Convert String value to Int value
        //   Return default value if impossible to convert
        public static Int32 StringToInt(string strInt, Int32 intDefault)
        {
            if (String.IsNullOrEmpty(strInt))
                return intDefault;
            Int32 intOut;
            // Surrounding quotes and blanks are removed before parsing, so "\"42\"" gives 42,
            // while "4x" or an out-of-range number gives intDefault.
            if (Int32.TryParse(NoQuotes(strInt), out intOut))
                return intOut;
            else
                return intDefault;
        }
        #endregion "Int, date utility"

        #region "file access"

        public static FileStream GetFileStreamReadCsv(string strFileName)
        {
            // Opens the file read-only while still letting other readers open it. The call throws
            // if the file is missing or locked; HandleCsvReadException classifies the result.
            return new FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.Read);
        }

        public static FILEACCESSRESULT HandleCsvReadException(Exception ex, out string strMsg)
        {
            strMsg = string.Empty;
            // Order matters: FileNotFoundException and DirectoryNotFoundException derive from
            // IOException, so they must be tested before it or they would be reported as
            // ERR_LOCKED.
            if (ex is FileNotFoundException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_NOTFOUND;
            }
            else if (ex is DirectoryNotFoundException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_NOTFOUND;
            }
            else if (ex is UnauthorizedAccessException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_LOCKED;
            }
            else if (ex is IOException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_LOCKED;
            }
            else
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_UNKNOWN;
            }
        }

        public static FileStream GetFileStreamWriteCsv(string strFileName)
        {
            // FileMode.Create truncates or creates the file, and FileShare.None keeps everyone
            // else out until the stream is closed.
            return new FileStream(strFileName, FileMode.Create, FileAccess.Write, FileShare.None);
        }

        /// <summary>
        /// Unlike the read handler, a DirectoryNotFoundException here is caught by the IOException
        /// branch and reported as ERR_LOCKED.
        /// </summary>
        public static FILEACCESSRESULT HandleCsvWriteException(Exception ex, out string strMsg)
        {
            strMsg = string.Empty;
            if (ex is FileNotFoundException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_NOTFOUND;
            }
            else if (ex is UnauthorizedAccessException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_LOCKED;
            }
            else if (ex is IOException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_LOCKED;
            }
            else
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_UNKNOWN;
            }
        }

        public static bool BadLineWarning(bool fWarnings, string strLine, int intLineNb, string strTitle, string strMsgModel)
        {
            // Tabs are shown as " | " so the columns of the bad line stay readable in the dialog.
            strLine = strLine.Replace(SEP_CSVFILE.ToString(), " | ");
            // strMsgModel receives the line number as {0} and the line as {1}. The method returns
            // true when the user answers Yes.
            fWarnings = (System.Windows.Forms.MessageBox.Show(string.Format(strMsgModel, intLineNb, strLine), strTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly) == DialogResult.Yes);
            return fWarnings;
        }

        #endregion "file access"

        #region "encode/decode for loops and paths"

        public static string Schluessel(string strIn, bool fEncode)
        {
            string strSchluessel = "<ENCRYPTION_KEY>";
            if (fEncode)
            {
                // Encoding applies oclUtilB.Encrypt in place and returns the result as hex text,
                // so it can be stored in a text file.
                string x = strIn;
                oclUtilB.Encrypt(ref x, strSchluessel);
                return oclUtilB.StrToHex(x);
            }
            else
            {
                // Decoding first turns the hex back into a string, then applies the same Encrypt
                // call with the same key.
                string x = oclUtilB.HextoStr(strIn);
                oclUtilB.Encrypt(ref x, strSchluessel);
                return x;
            }
        }

        #endregion "encode/docode for loops and paths"

        #region "ssl options"

        /// <summary>
        /// Example: a value of 10 gives "A" in hex form and "10" in decimal form; StringToSslOption
        /// must be called with the same fInHexFormat to read it back.
        /// </summary>
        public static string SslOptionToString(oclVBSmtpClient.SSLOption sslOption, bool fInHexFormat)
        {
            if (fInHexFormat)
                return string.Format("{0:X}", (int)sslOption);
            else
                return string.Format("{0}", (int)sslOption);
        }

        public static oclVBSmtpClient.SSLOption StringToSslOption(string strSslOption, bool fInHexFormat)
        {
            if (string.IsNullOrEmpty(strSslOption))
                return oclVBSmtpClient.SSLOption.NO_SSL;
            try
            {
                // Text that is not a valid number in the chosen base falls back to NO_SSL, just
                // like empty input.
                return (oclVBSmtpClient.SSLOption)(Convert.ToInt32(strSslOption, fInHexFormat ? 16 : 10));
            }
            catch (System.Exception)
            {
                return oclVBSmtpClient.SSLOption.NO_SSL;
            }
        }

        public static oclVBSmtpClient.SSLOption SslOptionWithoutCertifValidation(oclVBSmtpClient.SSLOption sslOptionWith)
        {
            // Clears the AUTH_NO_CERTIF_VALIDATION flag so that callers can compare against the
            // plain modes NO_SSL, USE_SSL and USE_STARTTLS.
            return sslOptionWith & ~oclVBSmtpClient.SSLOption.AUTH_NO_CERTIF_VALIDATION;
        }


        /// <summary>
        /// Certificate validation is ignored for display, so USE_SSL with or without that flag
        /// shows as "SSL".
        /// </summary>
        public static string SslOptionDisplay(oclVBSmtpClient.SSLOption enuSslOption)
        {
            oclVBSmtpClient.SSLOption enuSslOptionNoCertificateValidation = SslOptionWithoutCertifValidation(enuSslOption);
            switch (enuSslOptionNoCertificateValidation)
            {
                case oclVBSmtpClient.SSLOption.USE_SSL: return "SSL";
                case oclVBSmtpClient.SSLOption.USE_STARTTLS: return "TLS";
                default: return "-";
            }
        }

        /// <summary>
        /// STARTTLS starts on the plain ports (POP3 110, SMTP 25); implicit SSL uses 995 or 465.
        /// Any other combination of flags returns 0.
        /// </summary>
        public static int DefaultPort(oclVBSmtpClient.SSLOption sslOption, oclConfig.oeMailProtocol proto)
        {
            int ipDefault = 0;
            switch (SslOptionWithoutCertifValidation(sslOption))
            {
                case oclVBSmtpClient.SSLOption.NO_SSL:
                case oclVBSmtpClient.SSLOption.USE_STARTTLS:
                    ipDefault = (proto == oclConfig.oeMailProtocol.POP3 ? 110 : 25);
                    break;
                case  oclVBSmtpClient.SSLOption.USE_SSL:
                    ipDefault = (proto == oclConfig.oeMailProtocol.POP3 ? 995 : 465);
                    break;
            }
            return ipDefault;
        }

        public static bool SmtpAuthToBool(oclVBSmtpClient.LannetraSmtpAuthentication smtpAuth)
        {
            return (smtpAuth != oclVBSmtpClient.LannetraSmtpAuthentication.None);
        }

        /// <summary>
        /// fAuth false gives None. An explicit false for fUseCramMd5IfAvail gives Login, while null
        /// or true gives CramMD5.
        /// </summary>
        public static oclVBSmtpClient.LannetraSmtpAuthentication BoolToSmtpAuth(bool fAuth, bool? fUseCramMd5IfAvail = null)
        {
            if (!fAuth)
                return oclVBSmtpClient.LannetraSmtpAuthentication.None;
            if ((fUseCramMd5IfAvail.HasValue) && (!fUseCramMd5IfAvail.Value))
                return oclVBSmtpClient.LannetraSmtpAuthentication.Login;
            return oclVBSmtpClient.LannetraSmtpAuthentication.CramMD5;
        }
        #endregion "ssl options"

        #region "safe comma"
        public static string SafeCommaSep(string strIn, bool fEncode)
        {
            if (String.IsNullOrEmpty(strIn))
                return String.Empty;
            // Ampersands are encoded first so that text already containing "&H2C" survives: "&H2C"
            // becomes "&H26H2C" and decodes back to "&H2C". Decoding reverses the order, so "a,b"
            // becomes "a&H2Cb" and back.
            if (fEncode)
                return strIn.Replace("&", "&H26").Replace(",", "&H2C");
            else
                return strIn.Replace("&H2C", ",").Replace("&H26", "&");
        }
        #endregion "safe comma"

        #region "Get/Set Last Rules Modified"

        /// <summary>
        /// Stamps the ini with the current tick count so that every ParmsChangedGet caller sees a
        /// new tag.
        /// </summary>
        public void ParmsChanged()
        {
            GenUtilC.oclIniReader myReader = new GenUtilC.oclIniReader(ConfigIniFile);
            myReader.Write("Options", oclConfig.INIPARM_PARMSCHANGED, System.DateTime.Now.Ticks.ToString());
        }

        /// <summary>
        /// Returns true once per new tag and remembers it. If the entry is missing, the empty value
        /// matches the initial empty tag and the result is false.
        /// </summary>
        public bool ParmsChangedGet()
        {
            GenUtilC.oclIniReader myReader = new GenUtilC.oclIniReader(ConfigIniFile);
            String strValue = myReader.ReadString("Options", oclConfig.INIPARM_PARMSCHANGED, String.Empty);
            if (String.Equals(strValue, mstrLastConfigModifiedTag))
                return false;
            mstrLastConfigModifiedTag = strValue;
            return true;
        }
        #endregion "Get/Set Last Rules Modified"

        #region "remote service"

        private const string INIPARM_PARMSCHANGED = "ParmsChanged";
        private const string INIPARM_LOCALMACHINE = "LocalMachine";

        private const string SERVICETAG = "S"; // marks the local machine entry when the server runs as a service

        /// <summary>
        /// Set to empty by the constructor; it is kept here for callers and is not used by the ini
        /// access in this class.
        /// </summary>
        public String P_RemoteMachineName { get; set; }

        /// <summary>
        /// The LocalMachine entry holds, comma-separated and in this order: machine name, licence
        /// count, service tag, ';'-separated IP addresses, licence flag characters, key
        /// fingerprint, expiration date and licensee. It returns the machine name, or empty if the
        /// entry is missing.
        /// </summary>
        public String Get_Localmachine(out bool fAlreadyAsService, out DateTime? datExpiration, out string strLicensee, out int intNbLicences, out bool fAllowOutgoing, out bool fAllowRules, out bool fAllowSSL, out bool fAllowAV, out bool fAllowMultitask, out string strLicKeyFingerprint, out string[] arrIpAddresses)
        {
            GenUtilC.oclIniReader myReader = new GenUtilC.oclIniReader(ConfigIniFile);
            String strValue = myReader.ReadString("Options", oclConfig.INIPARM_LOCALMACHINE, String.Empty);
            // Defaults are set first, so an empty entry, or one with only a machine name, returns
            // every feature allowed, no licences and no expiration.
            fAlreadyAsService = false;
            datExpiration = null;
            strLicensee = string.Empty;
            intNbLicences = 0;
            fAllowOutgoing = true;
            fAllowRules = true;
            fAllowSSL = true;
            fAllowAV = true;
            fAllowMultitask = true;
            strLicKeyFingerprint = string.Empty;
            arrIpAddresses = null;
            if (String.IsNullOrEmpty(strValue))
                return String.Empty;

            // Fields are taken off the front of strValue one after another, so they must be read
            // in the same order Set_Localmachine writes them.
            string strMachineName = oclUtilC.Token(ref strValue, SEP_MULTIVALUE.ToString());
            if (!String.IsNullOrEmpty(strValue))
            {
                if (!Int32.TryParse(oclUtilC.Token(ref strValue, SEP_MULTIVALUE.ToString()), out intNbLicences))
                    intNbLicences = 0;
                // Only the text "S", in any case, counts as already running as a service.
                fAlreadyAsService = string.Equals(SERVICETAG, oclUtilC.Token(ref strValue, SEP_MULTIVALUE.ToString()), StringComparison.InvariantCultureIgnoreCase);

                string strIpAdrs = oclUtilC.Token(ref strValue, SEP_MULTIVALUE.ToString());
                // Split keeps empty items, so an empty IP field gives an array with one empty
                // string rather than null.
                arrIpAddresses = strIpAdrs.Split(new char[] { oclConfig.SEP_List });

                string strLicParms = oclUtilC.Token(ref strValue, SEP_MULTIVALUE.ToString());
                // An empty flag field turns every feature off, unlike a missing entry, which turns
                // every feature on.
                if (String.IsNullOrEmpty(strLicParms))
                {
                    fAllowOutgoing = false;
                    fAllowRules = false;
                    fAllowSSL = false;
                    fAllowAV = false;
                    fAllowMultitask = false;
                }
                else
                {
                    fAllowOutgoing = StringToBool(strLicParms[0]);
                    // Each flag is read by position. A missing second flag turns rules off, while
                    // missing third to fifth flags leave SSL, AV and multitasking allowed; "10"
                    // means outgoing on and rules off, with the others on.
                    if (strLicParms.Length >= 2)
                        fAllowRules = StringToBool(strLicParms[1]);
                    else
                        fAllowRules = false;
                    if (strLicParms.Length >= 3)
                        fAllowSSL = StringToBool(strLicParms[2]);
                    else
                        fAllowSSL = true;
                    if (strLicParms.Length >= 4)
                        fAllowAV = StringToBool(strLicParms[3]);
                    else
                        fAllowAV = true;
                    if (strLicParms.Length >= 5)
                        fAllowMultitask = StringToBool(strLicParms[4]);
                    else
                        fAllowMultitask = true;
                }

                strLicKeyFingerprint = oclUtilC.Token(ref strValue, SEP_MULTIVALUE.ToString());

                string strDatExpiration = oclUtilC.Token(ref strValue, SEP_MULTIVALUE.ToString());
                // An empty field gives no expiration, while an unparseable date gives
                // DateTime.MaxValue.
                if (string.IsNullOrEmpty(strDatExpiration))
                    datExpiration = null;
                else
                    datExpiration = oclConfig.InternationalDateRead(strDatExpiration, false, DateTime.MaxValue);
                // Restores the commas that Set_Localmachine encoded as XML_Comma so that they
                // would not split the field.
                strLicensee = oclUtilC.Token(ref strValue, SEP_MULTIVALUE.ToString()).Replace(oclConfig.XML_Comma, SEP_MULTIVALUE.ToString());
            }

            return strMachineName;
        }

        public void Set_Localmachine(DateTime? datExpiration, string strLicensee, int intNbLicences, bool fAllowOutgoing, bool fAllowRules, bool fAllowSSL, bool fAllowAV, bool fAllowMultitask, string strLicKeyFingerprint)
        {
            // The machine name and the service tag "S" are always written, whatever the caller
            // passes.
            String strValue = System.Environment.MachineName + SEP_MULTIVALUE.ToString() + intNbLicences.ToString() + SEP_MULTIVALUE.ToString() + SERVICETAG;
            string[] arrIpHostAdrs = oclUtilC.IpAddressesForLocalMachine(true, false);

            string strIpAdrs = string.Join(SEP_List.ToString(), arrIpHostAdrs);
            strValue += SEP_MULTIVALUE.ToString() + strIpAdrs;

            // The five flags become one "0"/"1" string, such as "11101" when only AV is off, which
            // Get_Localmachine reads character by character.
            strValue += SEP_MULTIVALUE.ToString() + BoolToString(fAllowOutgoing) + BoolToString(fAllowRules) + BoolToString(fAllowSSL) + BoolToString(fAllowAV) + BoolToString(fAllowMultitask);
            strValue += SEP_MULTIVALUE.ToString() + strLicKeyFingerprint;

            strValue += SEP_MULTIVALUE.ToString() + (datExpiration.HasValue ? oclConfig.InternationalDateWrite(datExpiration.Value, false) : string.Empty);
            // Commas in the licensee are encoded so that the field stays the last single token of
            // the entry.
            strValue += SEP_MULTIVALUE.ToString() + strLicensee.Replace(SEP_MULTIVALUE.ToString(), XML_Comma);
            GenUtilC.oclIniReader myWriter = new GenUtilC.oclIniReader(ConfigIniFile);
            myWriter.Write("Options", oclConfig.INIPARM_LOCALMACHINE, strValue);
        }
        #endregion "remote service"

        //		end of module oclConfig		
    }
}
