using System;
using System.Collections.Generic;
using System.IO;
using TalneFen;
using RenroLin;
using GenUtilC;
using PmgResources;
using PmgResources.Properties;

namespace TalneFen
{
    /// <summary>Holds one relay specification as it was configured by the user. This consists of the key (domainname)
    /// and the corresponding server, login, and password for the relay (SMTP smarthost).</summary>
    public class oclSmtpRelay
    {
        public string P_Domain { get; set; }
        public string P_Server { get; set; }
        public int P_Port { get; set; }
        public oclVBSmtpClient.SSLOption P_enumSslOption { get; set; }
        /// <summary>
        /// Stored as integers 0, 1, 2, so the member order must not change.
        /// </summary>
        public enum DoLogin { No, Single, WithSendersCreds } // uses integrals in file
        public DoLogin P_DoLogin { get; set; }
        public string P_Login { get; set; }
        public string P_Pwd { get; set; }

        public string P_SslToString { get { return oclConfig.SslOptionDisplay(P_enumSslOption); } }

        /// <summary>
        /// A line needs at least 8 tab-separated columns, and extra columns are ignored. A parse
        /// exception marks the line bad, with the fields possibly half filled.
        /// </summary>
        public bool MFromFileLine(string strLine)
        {
            //* <# name="SmtpRelays" type="CSVHF" folder="Main">
            //* <# column number="1" title="Domain">The recipient's email domain for which message with this 
            //* domain should be delivered via this relay.</#>
            //* <# column number="2" title="Server">The relay's TCP/IP name.</#>
            //* <# column number="3" title="Port">The relay's TCP/IP port.</#>
            //* <# column number="4" title="SSL" enumeration="SCOM.SslOption" fallbackvalue="TLS">The name of the SSL option to use with the SMTP relay.</#>
            //* <# column number="5" title="DoLogin" enumeration="SmtpRelay.DoLogin" fallbackvalue="No">The type of login to use with the SMTP relay (No, Single, WithSendersCreds).</#>
            //* <# column number="6" title="Login">The SMTP login, i.e. user name for SMTP authentication.</#>
            //* <# column number="7" title="PwdEncrypt" ref="BOOLSHORT">The password is encrypted when set to 1.</#>
            //* <# column number="8" title="Password">The SMTP password for SMTP authentication.</#>
            //* <#/csvhf>

            string[] arr = strLine.Split('\t');
            bool fLineOk = (arr.Length >= 8);
            if (fLineOk)
            {
                try
                {
                    P_Domain = arr[0];
                    P_Server = arr[1];
                    P_Port = int.Parse(arr[2]);
                    P_enumSslOption = oclConfig.StringToSslOption(arr[3], true);
                    P_DoLogin = StringToDologin(arr[4]);
                    P_Login = arr[5];
                    // Column 7 decides whether column 8 goes through Schluessel or is used as it
                    // stands.
                    if (oclConfig.StringToBool(arr[6])) P_Pwd = oclConfig.Schluessel(arr[7], false); else P_Pwd = arr[7];
                }
                catch (Exception)
                {
                    fLineOk = false;
                }
                // Valid only with a domain, a server and a positive port. Single login
                // additionally requires a login name.
                if (fLineOk == true) fLineOk = !string.IsNullOrEmpty(P_Domain) && !string.IsNullOrEmpty(P_Server) && P_Port > 0 && (P_DoLogin != DoLogin.Single || !string.IsNullOrEmpty(P_Login));
            }
            return fLineOk;
        }

        public string P_LoginColumn
        {
            get
            {
                switch (P_DoLogin)
                {
                    case DoLogin.Single: return P_Login;
                    case DoLogin.WithSendersCreds: return "(" + Resources.OUTGOING_SendersCreds + ")";
                    default: return string.Empty;
                }
            }
        }

        public bool P_DoLoginColumn
        {
            get
            {
                switch (P_DoLogin)
                {
                    case DoLogin.Single:
                    case DoLogin.WithSendersCreds: return true;
                    default: return false;
                }
            }
        }

        public string MToFileLine()
        {
            // The encrypt flag is always written as true and the password always passed through
            // Schluessel, so reading a saved file always takes the decoding branch.
            return P_Domain + '\t'
                  + P_Server + '\t'
                  + P_Port.ToString() + '\t'
                  //<#Dummy translation: Use csharp enumeration name here, not "CSCOM.SmtpTpe". #>
                  //<#Dummy translation: Use csharp enumeration name here, not "CSCOM.SslOption". #>
                  + oclConfig.SslOptionToString(P_enumSslOption, true) + '\t'
                  + ((int)P_DoLogin).ToString() + '\t' // a number not boolean
                  + P_Login + '\t'
                  + oclConfig.BoolToString(true) + '\t' // encrypted password
                  + oclConfig.Schluessel(P_Pwd, true) // true means encrypt
                ; // orig.password
        }

        /// <summary>
        /// Blank, non-numeric and unknown codes all fall back to No, matching the file's fallback
        /// value.
        /// </summary>
        private static DoLogin StringToDologin(string strPiece)
        {
            strPiece = strPiece.Trim();
            if (string.IsNullOrEmpty(strPiece)) return DoLogin.No;
            int lngCod;
            if (int.TryParse(strPiece, out lngCod))
            {
                switch (lngCod)
                {
                    case 1: return DoLogin.Single;
                    case 2: return DoLogin.WithSendersCreds;
                    default: return DoLogin.No;
                }
            }
            return DoLogin.No;
        }

    } // end of oclSmtpRelay

    /// <summary>
    /// Can read in the csv file and determine corresponding ip address for a recipient smtp address.
    /// </summary>
    public class oclSmtpRelays
    {
        public const string PROPNAME_Domain = "P_Domain";
        public const string PROPNAME_Server = "P_Server";
        public const string PROPNAME_SSL = "P_SslToString";
        public const string PROPNAME_DoLogin = "P_DoLoginColumn";
        public const string PROPNAME_SmtpUser = "P_LoginColumn";
        const string FILENAME = "SmtpRelays.txt";

        private List<oclSmtpRelay> mlistSmtpRelays;
        private oclConfig moConfig;
        private TextReader mSmtpRelaysFile;
        private bool mfFileLeftOpen = false;
        private string mstrSaveCSVErrMsg = string.Empty;

        // -----------------------------------------------

        public oclSmtpRelays(oclConfig oConfig)
        {
            moConfig = oConfig;
            mlistSmtpRelays = new List<oclSmtpRelay>();
        }

        public List<oclSmtpRelay> PList { get { return mlistSmtpRelays; } set { mlistSmtpRelays = value; } }
 
        /// <summary>
        /// Accepts a host name or a full address. Suffixes are tried longest first, stopping before
        /// the last label. Example: "a.sub.example.org" tries a.sub.example.org, sub.example.org
        /// and example.org, never "org". A single label returns null.
        /// </summary>
        public oclSmtpRelay M_GetRelay(string strDomain)
        //--------------------------------------------------------------------
        {
            if (strDomain.Contains("@"))
            { // we are given a whole email address, not a host name
                strDomain = oclQedSmtpMsg.MCleanAddr(strDomain);
                strDomain = oclInetMail.RemoveBrackets(strDomain);
                string strLocalPart = oclUtilC.Token(ref strDomain, "@");
                // If nothing follows the "@", the local part is used as the domain.
                if (string.IsNullOrEmpty(strDomain)) strDomain = strLocalPart; // hmm.
            }

            string[] arrSds = strDomain.Split('.');
            if (arrSds.Length >= 2)
            {
                for (int i = 0; i < arrSds.Length - 1; i++)
                {
                    string strSubDomain = string.Join(".", arrSds, i, arrSds.Length - i);

                    oclSmtpRelay oRelay = mlistSmtpRelays.Find(oRelayPre => string.Equals(oRelayPre.P_Domain, strSubDomain, StringComparison.InvariantCultureIgnoreCase));
                    if (oRelay != null) return oRelay;
                }
                return null;
            }
            else return null;
        } // end of CSmtpRelays.GetRelay

        /// <summary>Read the whole csv file and parse it into an internal list of SmtpRelay objects.</summary>
        /// <param name="fClose">True, if file has to be closed after reading, false, if it should be left open and
        ///  then MTerminate decides when file gets closed.</param>
        public oclConfig.FILEACCESSRESULT MFromFile(bool fClose, out string strMsg)
        {
            // Bad-line warnings are shown only when not running as a service. BadLineWarning may
            // switch further warnings off.
            bool fWarnings = !moConfig.PfRunningAsService;

            mlistSmtpRelays.Clear();
            strMsg = string.Empty;
            mfFileLeftOpen = false;

            try
            {
                FileStream fstreamSmtpRelays = oclConfig.GetFileStreamReadCsv(this.PSmtpRelaysFile);
                this.mSmtpRelaysFile = new StreamReader(fstreamSmtpRelays);
            }
            catch (Exception exc)
            {
                return oclConfig.HandleCsvReadException(exc, out strMsg);
            }

            // Now read file and fill in data.
            try
            {
                string strRead = string.Empty;
                // The first line is the header and is skipped. An empty file gives ERR_NOTFOUND.
                // Line numbers count the header as line 1.
                if ((strRead = this.mSmtpRelaysFile.ReadLine()) == null) { return oclConfig.FILEACCESSRESULT.ERR_NOTFOUND; }
                int lngLineNo = 1;

                while ((strRead = this.mSmtpRelaysFile.ReadLine()) != null)
                {
                    lngLineNo++;

                    oclSmtpRelay oLineData = new oclSmtpRelay(); bool fLineOk = oLineData.MFromFileLine(strRead);
                    if (fLineOk)
                    {
                        mlistSmtpRelays.Add(oLineData);
                    }
                    else if (fWarnings)
                    {
                        fWarnings = oclConfig.BadLineWarning(fWarnings, strRead, lngLineNo, Resources.SMTPRELAY_TitleErrorReadingLine, Resources.SMTPRELAY_ErrorReadingLine);
                    }
                }
                return oclConfig.FILEACCESSRESULT.OK;
            }
            catch (Exception ex)
            {
                strMsg = ex.Message;
                return oclConfig.FILEACCESSRESULT.ERR_UNKNOWN;
            }
            finally
            {
                // Runs on every return, including the missing-header one. A reader left open must
                // be closed later by MToFile or MTerminate.
                if (fClose) this.mSmtpRelaysFile.Close();
                this.mfFileLeftOpen = !fClose;
            }
        }

        public string PSaveCSVErrMsg { get { return mstrSaveCSVErrMsg; } }

        public oclConfig.FILEACCESSRESULT MToFile()
        {
            // An empty list deletes the file instead of writing only a header. A reader left open
            // is closed first, since the open handle could block the delete.
            if (mlistSmtpRelays == null || mlistSmtpRelays.Count == 0)
            {
                try
                {
                    if (mfFileLeftOpen)
                    {
                        mSmtpRelaysFile.Close();
                        mfFileLeftOpen = false;
                    }
                    File.Delete(PSmtpRelaysFile);
                    return oclConfig.FILEACCESSRESULT.OK;
                }
                catch (Exception ex)
                {
                    return oclConfig.HandleCsvReadException(ex, out mstrSaveCSVErrMsg);
                }
            }

            // Now write the file, if not in use we write it.
            string strHeadline = "Domain\tServer\tPort\tSslOption\tDoLogin\tLogin\tPwdEncrypt\tPassword";

            // Remembers whether a reader was open, so it can be reopened after writing and the
            // state matches what MFromFile left.
            bool fReopen = mfFileLeftOpen;
            if (mfFileLeftOpen) // Close csv file if it is open, has been opened read-only for setup dialog.
            {
                try
                {
                    mSmtpRelaysFile.Close();
                    mfFileLeftOpen = false;
                }
                catch (Exception) { } // Simply continue, must be ok.
            }

            TextWriter twrSmtpRelaysFile;
            try
            {
                twrSmtpRelaysFile = new StreamWriter(oclConfig.GetFileStreamWriteCsv(this.PSmtpRelaysFile));
            }
            catch (Exception exc)
            {
                return oclConfig.HandleCsvWriteException(exc, out mstrSaveCSVErrMsg);
            }
            // The header must stay first, because MFromFile skips line 1 unread.
            twrSmtpRelaysFile.WriteLine(strHeadline);

            foreach (var oSmtpRelay in mlistSmtpRelays)
            {
                string strOutRec = oSmtpRelay.MToFileLine();
                twrSmtpRelaysFile.WriteLine(strOutRec);
            }

            twrSmtpRelaysFile.Close();

            if (fReopen)
            {
                try
                {
                    FileStream fstreamSmtpRelays = oclConfig.GetFileStreamReadCsv(PSmtpRelaysFile);
                    mSmtpRelaysFile = new StreamReader(fstreamSmtpRelays);
                    mfFileLeftOpen = true;
                }
                catch (Exception exc)
                {
                    return oclConfig.HandleCsvReadException(exc, out mstrSaveCSVErrMsg);
                }
            }

            return oclConfig.FILEACCESSRESULT.OK;

        } // end of CSmtpRelays.ToFile

        private string PSmtpRelaysFile { get { return Path.Combine(moConfig.PConfigFolder, FILENAME); } }

        /// <summary>
        /// Only closes the reader. mfFileLeftOpen is left unchanged.
        /// </summary>
        public void MTerminate()
        {
            if (mfFileLeftOpen)
            { // if we left the file open then close it here in editing
                try
                {
                    mSmtpRelaysFile.Close();
                }
                catch (Exception) { }
            }
        }

    }
}
