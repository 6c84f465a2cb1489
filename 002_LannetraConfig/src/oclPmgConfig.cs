/*
 * Loads a mail gateway's configuration into section objects (license, options, POP3 accounts,
 * recipients, rules, outgoing mail, SMTP addresses, service data), all built over one shared
 * TalneFen.oclConfig, and writes them back. The constructor creates that shared config and then
 * calls ReadConfig, which creates each section on its first run and refreshes the existing object
 * on later runs via MRefreshConfig. The order is fixed because later sections are built from
 * earlier ones. Errors gather in a list that is returned as null when empty. Small UI classes keep
 * per-element sort orders and autocomplete modes, storing a default on first lookup.
 */
using System;
using System.Collections.Generic;
using Lannetra.Service.Tasks;
namespace Lannetra.Config
{
    #region "pmgconfig has classes to make manipulation of a config possible
    /// <summary>
    /// provides config data.
    /// </summary>
    public class oclPmgConfig
    {
        /// <summary>
        /// Created once in ReadConfig and then reused; its P_AllowRules, P_AllowOutgoing and
        /// P_NombreLicences values gate the rules, outgoing mail and account-count warnings there.
        /// </summary>
        public GenUtilB.oclLicensePmg PLicensePmg;
        public TalneFen.oclConfig PConfig;
        public TalneFen.oclOptions POptions;
        public TalneFen.oclInternalMailServer PInternalMailServer;
        public TalneFen.oclPop3Accounts PPop3Accounts;
        public TalneFen.oclRecipients PRecipients;
        public TalneFen.oclRules PRules;
        public TalneFen.oclOutgoing POutgoing;
        /// <summary>
        /// Set only by the constructor, in service mode, after a successful read; otherwise null,
        /// and MRefreshConfig never rebuilds it.
        /// </summary>
        public Lannetra.Service.Tasks.oclServiceData PServiceData;
        /// <summary>
        /// Built or refreshed only when running as a service.
        /// </summary>
        public TalneFen.oclSmtpAddresses PSmtpAddresses;
        public oclUIConfig PUiConfig;

        /// <summary>
        /// Picks the file-reading mode in ReadConfig: a service reads license data from XML and
        /// skips the install check, any other caller does the reverse.
        /// </summary>
        private bool ovRunningAsService;
        /// <summary>
        /// Fixed at construction, so every ReadConfig call, refreshes included, takes the same
        /// license branch.
        /// </summary>
        private bool mfSlashI;
        /// <summary>
        /// creator.
        /// </summary>
        /// <param name="strConfigPath">path to the config files</param>
        /// <param name="strAppPath">application path</param>
        /// <param name="fSlashI">when True, a new license fingerprint will be determined</param>
        /// <param name="fSuccess">when true, the config files were successfully read.</param>
        /// <param name="listErrMsgs">Issues that need to be shown to the user.</param>
        /// <param name="ovRunningAsService">When True, us from service. When False, use from outside of progrma.</param>
        public oclPmgConfig(string strConfigPath, string strAppPath, bool fSlashI, out bool fSuccess, out string strLogMsgIdSource, out List<string> listErrMsgs, bool ovRunningAsService)
        {
            // Created before anything that can fail, so it exists even when the shared config
            // cannot be built.
            PUiConfig = new oclUIConfig();
            this.ovRunningAsService = ovRunningAsService;
            this.mfSlashI = fSlashI;
            strLogMsgIdSource = string.Empty;
            try
            {
                // If this throws, its message becomes the only error and the constructor returns
                // at once, leaving every section field except PUiConfig null.
                PConfig = new TalneFen.oclConfig(strConfigPath, strAppPath, @"SOFTWARE\Belbedor\BELBEDOR MailGate", ovRunningAsService);
            }
            catch (Exception ex)
            {
                listErrMsgs = new List<string>();
                listErrMsgs.Add(ex.Message);
                fSuccess = false;
                return;
            }
            // Because ReadConfig returns null when it has nothing to report, listErrMsgs may be
            // null from here on.
            ReadConfig(out fSuccess, out listErrMsgs);
            if (ovRunningAsService)
            {
                if (fSuccess)
                {
                    // Starts a fresh list, so in this case only the service-data messages below
                    // are returned; messages from ReadConfig are not carried over.
                    listErrMsgs = new List<string>();
                    string strErrs;
                    // Uses POutgoing, which exists here because ReadConfig reported success.
                    PServiceData = new oclServiceData(POutgoing, out strErrs);
                    if (!String.IsNullOrEmpty(strErrs))
                        listErrMsgs.Add(String.Format("Service data: {0}\r\n", strErrs));


                    // Needs the shared config and the loaded POP3 accounts; strLogMsgIdSource is
                    // handed straight back to the caller.
                    PServiceData.MMsgIDsFromFile(PConfig, PPop3Accounts, out strLogMsgIdSource, out strErrs);
                    if (!String.IsNullOrEmpty(strErrs))
                        listErrMsgs.Add(String.Format("Message IDs from file: {0}\r\n", strErrs));

                    //If List<string> is empty, return null
                    if (listErrMsgs.Count == 0)
                        listErrMsgs = null;
                }
            }
        }



        /// <summary>
        /// Reads the config and determines if the config-file access was all right.
        /// </summary>
        /// <param name="listErrMsgs"></param>
        public bool MRefreshConfig(out List<string> listErrMsgs)
        {
            bool fSuccess;
            // Runs the refresh branches of ReadConfig on the existing section objects instead of
            // creating new ones.
            ReadConfig(out fSuccess, out listErrMsgs);
            return fSuccess;
        }

        /// <summary>
        /// Reads the config:
        /// POP3Accounts, Recipients, Routing Rules, Outgoing Mail Servers.
        /// </summary>
        /// <param name="fSuccess"></param>
        /// <param name="listErrMsgs"></param>
        private void ReadConfig(out bool fSuccess, out List<string> listErrMsgs)
        {
            bool ovUseXmlForLicense;
            bool ovCheckProperInstall;

            // Two opposite flags: XML license reading is used only in service mode, and the
            // proper-install check only outside it.
            if (ovRunningAsService)
            {
                ovUseXmlForLicense = true;
                ovCheckProperInstall = false;
            }
            else
            {
                ovUseXmlForLicense = false;
                ovCheckProperInstall = true;
            }
            // Only a POP3 or recipients file failure, or a fatal outgoing error, sets this to
            // false, and each returns at once; all other problems just add messages.
            fSuccess = true;
            listErrMsgs = new List<string>();

            #region "License"
            if (PLicensePmg == null)
            {
                PLicensePmg = new GenUtilB.oclLicensePmg();
            }

            //A fingerprint is only received on slash=i
            //And the Remote machine name must come from the registry
            if (mfSlashI)
            { //Get the machine name from the registry
                bool fExpires;
                DateTime? datExpiration;
                string strName;
                int iLicenses;
                bool fAllowOutgoing, fAllowRules, fAllowSSL, fAllowVCheck, fAllowMultitask;
                string strLicenseFingerPrintV2;
                string[] arrLastLicenseFPsV2;
                // With the slash-i option, license values and the remote machine name come from
                // Get_Localmachine rather than from the license file.
                PConfig.P_RemoteMachineName = PConfig.Get_Localmachine(out fExpires, out datExpiration, out strName, out iLicenses, out fAllowOutgoing, out fAllowRules, out fAllowSSL, out fAllowVCheck, out fAllowMultitask, out strLicenseFingerPrintV2, out arrLastLicenseFPsV2);
                // The expiration is copied only when one is returned, so an earlier value on the
                // reused license object stays otherwise.
                if (datExpiration.HasValue)
                    PLicensePmg.P_datExpiration = datExpiration.Value;
                PLicensePmg.P_Proprio = strName;
                PLicensePmg.P_NombreLicences = iLicenses;
                PLicensePmg.P_AllowOutgoing = fAllowOutgoing;
                PLicensePmg.P_AllowRules = fAllowRules;
                PLicensePmg.P_AllowSSL = fAllowSSL;
                PLicensePmg.P_AllowVCheck = fAllowVCheck;
                PLicensePmg.P_AllowMultitask = fAllowMultitask;
                PLicensePmg.P_LicenseFingerPrintV2_OnRemote = strLicenseFingerPrintV2;
            }
            else
            {
                // Without the slash-i option, the license is read from the license XML source.
                PLicensePmg.M_Init(GenUtilB.oclLicense.GetLicenseFrom.MailGateLicXML, false);
            }
            #endregion "License"

            #region Options
            if (POptions == null)
            {
                POptions = new TalneFen.oclOptions(PConfig);
            }
            else
            {
                POptions.MRefresh();
            }

            // Set right after the options load, so resource strings used in the messages below
            // come out in the chosen UI language.
            SetUiLanguage(POptions, PConfig);
            #endregion Options

            #region Load POP3 Accounts
            string strReturn = string.Empty;
            if (PPop3Accounts == null)
            {
                PPop3Accounts = new TalneFen.oclPop3Accounts(PConfig);
            }
            else
            {
                PPop3Accounts.MRefresh();
            }
            // A failure here returns before recipients, rules and outgoing mail are read, so on a
            // refresh those keep their previous state.
            if (PPop3Accounts.MFromFile(ovUseXmlForLicense, out strReturn) != TalneFen.oclConfig.FILEACCESSRESULT.OK)
            {
                listErrMsgs.Add(string.Format(PmgResources.Properties.Resources.MAIN_Pop3AccountsProblem, strReturn));
                fSuccess = false;
                return;
            }

            //Are we at or above the License number?
            if ((PLicensePmg.P_NombreLicences > 0) && (PPop3Accounts.PList.Count > PLicensePmg.P_NombreLicences))
            {
                // A license count of zero skips the check; with 5 licenses and 6 accounts a
                // warning is added, but fSuccess stays true.
                listErrMsgs.Add(string.Format(PmgResources.Properties.Resources.MAIN_TooMany, PmgResources.Properties.Resources.GEN_Pop3Accounts, PPop3Accounts.PList.Count, PLicensePmg.P_NombreLicences));
            }
            #endregion Load POP3 Accounts

            #region Load Recipients
            if (PRecipients == null)
            {
                // Recipients are built with the POP3 accounts, so the accounts must be loaded
                // first.
                PRecipients = new TalneFen.oclRecipients(PConfig, PPop3Accounts);
            }
            else
            {
                PRecipients.MRefresh();
            }
            if (PRecipients.MFromFile(ovUseXmlForLicense, out strReturn) != TalneFen.oclConfig.FILEACCESSRESULT.OK)
            {
                listErrMsgs.Add(string.Format(PmgResources.Properties.Resources.MAIN_RecipientsProblem,
                       strReturn));
                fSuccess = false;
                return;
            }

            //Are we at or above the License number?
            if ((PLicensePmg.P_NombreLicences > 0) && (PRecipients.PList.Count > PLicensePmg.P_NombreLicences))
            {
                listErrMsgs.Add(string.Format(PmgResources.Properties.Resources.MAIN_TooMany, PmgResources.Properties.Resources.GEN_Recipients, PRecipients.PList.Count, PLicensePmg.P_NombreLicences));
            }
            #endregion Load Recipients

            // Read before the outgoing section, which is built from it.
            if (PInternalMailServer == null)
            {
                PInternalMailServer = new TalneFen.oclInternalMailServer(PConfig);
            }
            else
            {
                PInternalMailServer.MRefresh();
            }

            string strErrMsg;
            if (PRules == null)
            {
                // The rules get the license's rules flag both on creation and on refresh; rules
                // read errors below are reported but never stop the read.
                PRules = new TalneFen.oclRules(PConfig, PLicensePmg.P_AllowRules, PPop3Accounts, PRecipients);
            }
            else
            {
                PRules.MRefresh(PLicensePmg.P_AllowRules);
            }
            // The install check runs only outside service mode.
            PRules.M_FromXML(out strErrMsg, ovCheckProperInstall);
            if (!string.IsNullOrEmpty(strErrMsg))
            {
                listErrMsgs.Add(string.Format(PmgResources.Properties.Resources.MAIN_RulesProblem,
                       strErrMsg));
            }

            bool fFatalError;
            if (POutgoing == null)
            {
                // Creation reports a fatal error through an out parameter, while a refresh returns
                // false on one; both end up in fFatalError.
                POutgoing = new TalneFen.oclOutgoing(PConfig, PInternalMailServer, PRecipients, ovUseXmlForLicense, out strErrMsg, out fFatalError);
            }
            else
            {
                fFatalError = !POutgoing.MRefresh(ovUseXmlForLicense, out strErrMsg);
            }

            if (!string.IsNullOrEmpty(strErrMsg))
            {
                //IF this is not critical, then don't call us off.
                listErrMsgs.Add(string.Format(PmgResources.Properties.Resources.MAIN_OutgoingMailProblem, strErrMsg));
                // The fatal flag is acted on only inside this block, that is, only when an error
                // message was also returned.
                if (fFatalError)
                {
                    fSuccess = false;
                    return;
                }
            }

            //Is outgoing mail allowed?
            POutgoing.P_fLic = PLicensePmg.P_AllowOutgoing;
            // True only when the outgoing section does not take care of delivery and the license
            // allows outgoing mail; with P_TakeCareOf false and P_fLic true it is true, and any
            // other pair gives false.
            POutgoing.PAllowSendingOnly = ((!POutgoing.P_TakeCareOf) && (POutgoing.P_fLic));


            if (ovRunningAsService)
            {
                if (fSuccess)
                {
                    if (PSmtpAddresses == null)
                    {
                        // Built from recipients and outgoing settings; a refresh passes only the
                        // recipients.
                        PSmtpAddresses = new TalneFen.oclSmtpAddresses(PRecipients, POutgoing, false);
                    }
                    else
                    {
                        PSmtpAddresses.MRefresh(PRecipients, false);
                    }

                    // Each account's routing atoms are built from the recipients loaded above,
                    // before the account list sets its leave-unroutable status.
                    foreach (TalneFen.oclPop3Account oPop3 in PPop3Accounts.PList)
                    {
                        oPop3.M_MakeRoutingAtomList(PRecipients);
                    }
                    PPop3Accounts.MSetLeaveUnroutableOnServerStatus(PRecipients);
                }
            }
            //If List<string> is empty, return null
            if (listErrMsgs.Count == 0)
                listErrMsgs = null;
        }


        /// <summary>
        /// Saves the current state of the config to files.
        /// </summary>
        /// <param name="strErrMsg">set to the error from the non-successful saves</param>
        /// <returns>True, when the save was successful.</returns>
        /// <remarks>We always try to save all the config files. 
        /// But this routine gives an error immediately if any one save fails.</remarks>
        public bool MSave(out string strErrMsg)
        {
            // All four checked saves are tried even after one fails; each failure appends a line,
            // so failures in recipients and rules give two lines and a false result.
            bool fSuccess = true;
            strErrMsg = string.Empty;
            if (!PPop3Accounts.M_Pop3AccountsToFile(PRecipients))
            {
                strErrMsg += string.Format("Error message when saving POP3 Accounts: {0}\r\n", PPop3Accounts.PSaveCSVErrMsg);
                fSuccess = false;
            }

            if (!PRecipients.MToFile())
            {
                strErrMsg += string.Format("Error message when saving Recipients: {0}\r\n", PRecipients.PSaveCSVErrMsg);
                fSuccess = false;
            }

            if (!PRules.MToXml())
            {
                strErrMsg += string.Format("Error message when saving Content-Checking Rules: {0}\r\n", PRules.PSaveErrMsg);
                fSuccess = false;
            }

            if (!POutgoing.M_ToFile())
            {
                strErrMsg += string.Format("Error message when saving Outgoiong mail parameters: {0}\r\n", POutgoing.PSaveErrMsg);
                fSuccess = false;
            }

            // The results of these saves are not checked and do not change the return value.
            PInternalMailServer.M_ToFile();
            PPop3Accounts.M_OptionsToFile();
            POptions.PLogging.M_ToFile();
            POptions.PSchedule.M_ToFile();
            POptions.M_ToFile();

            PRules.M_ToFileMailSrvAntiSpam();
            PRules.PSpamAssassin.M_ToFile();
            PRules.PVirusCheck.M_ToFile();

            // Called after all saves, whether or not any failed.
            PConfig.ParmsChanged();

            return fSuccess;
        }

        /// <summary>
        /// Changes only the current thread's UI culture; a language other than the three handled
        /// leaves the culture unchanged. Static, so it can run before or without a full config.
        /// </summary>
        public static void SetUiLanguage(TalneFen.oclOptions oOptions, TalneFen.oclConfig oConfig)
        {
            switch (oOptions.P_UI_Language)
            {
                case TalneFen.oclConfig.oeLangID.English:
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("en");
                    break;
                case TalneFen.oclConfig.oeLangID.French:
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("fr");
                    break;
                case TalneFen.oclConfig.oeLangID.German:
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("de");
                    break;
            }

            if (oConfig != null)
            {
                // Read after the culture switch, so the "none" label is taken in the newly chosen
                // language.
                oConfig.PLabelNotSelected = PmgResources.Properties.Resources.LABEL_NONE;
            }
        }
    }

    /// <summary>
    /// keeps sort order information that can be persisted between sessions
    /// </summary>
    public class oclUIConfig
    {
        /// <summary>
        /// Keys under which sort orders and autocomplete modes are stored.
        /// </summary>
        public enum UIElement
        {
            Pop3Accounts,
            Recipients,
            SecondAddressField
        }

        /// <summary>
        /// Both collections start empty and fill only through their lookup methods.
        /// </summary>
        public oclUIConfig()
        {
            PSortOrders = new oclSortOrders();
            PAutoCompleteModes = new oclAutoCompleteModes();
        }
        
        public oclSortOrders PSortOrders { get; private set; }

        public oclAutoCompleteModes PAutoCompleteModes { get; private set; }
    }

    /// <summary>
    /// represents on sort column
    /// </summary>
    public class oclSortBy
    {
        /// <summary>
        /// Mutable, so a caller can change the object returned by oclSortOrders.MGetFor and the
        /// change stays stored.
        /// </summary>
        public oclSortBy(string strColumn, System.Windows.Forms.SortOrder sortOrder)
        {
            PColumn = strColumn;
            PSortOrder = sortOrder;
        }

        public string PColumn { get; set; }
        public System.Windows.Forms.SortOrder PSortOrder { get; set; }
    }

    /// <summary>
    /// represents sort orders of all the sortable UI elements
    /// </summary>
    public class oclSortOrders
    {
        /// <summary>
        /// Holds one sort setting per UI element, added on first lookup.
        /// </summary>
        private Dictionary<oclUIConfig.UIElement, oclSortBy> mSortSorders = 
                new Dictionary<oclUIConfig.UIElement, oclSortBy>();

        /// <summary>
        /// The first call for an element stores the given default and later calls ignore their
        /// default: after a call with ("Name", Ascending), a call with ("Date", Descending) still
        /// returns the stored Name setting.
        /// </summary>
        public oclSortBy MGetFor(oclUIConfig.UIElement uiElement, oclSortBy sortbyDefault)
        {
            if (!mSortSorders.ContainsKey(uiElement))
                mSortSorders.Add(uiElement, sortbyDefault);
            return mSortSorders[uiElement];
        }
    }
   
    /// <summary>
    /// Keeps the autocomplete mode per UI element, stored in memory like the sort orders.
    /// </summary>
    public class oclAutoCompleteModes
    {
        public enum AutocompleteMode
        {
            None,
            DirectorySmtpAddresses,
            ExistingSmtpAddresses
        }

        private Dictionary<oclUIConfig.UIElement, AutocompleteMode> mAutoCompleteModes =
            new Dictionary<oclUIConfig.UIElement, AutocompleteMode>();

        /// <summary>
        /// Same first-call rule as oclSortOrders.MGetFor, but the mode is an enum value, so
        /// changing it needs MSetFor.
        /// </summary>
        public AutocompleteMode MGetFor(oclUIConfig.UIElement uiElement, AutocompleteMode defaultMode)
        {
            if (!mAutoCompleteModes.ContainsKey(uiElement))
                mAutoCompleteModes.Add(uiElement, defaultMode);
            return mAutoCompleteModes[uiElement];
        }

        /// <summary>
        /// Overwrites an existing mode or adds a new one, so it works whether or not MGetFor was
        /// called first.
        /// </summary>
        public void MSetFor(oclUIConfig.UIElement uiElement, AutocompleteMode thisMode)
        {
            if (mAutoCompleteModes.ContainsKey(uiElement))
                mAutoCompleteModes[uiElement] = thisMode;
            else
                mAutoCompleteModes.Add(uiElement, thisMode);
        } 
    }
    #endregion
}
