using System;
using System.IO;
using System.Collections.Generic;
using System.Drawing;

namespace TalneFen
{
    /// <summary>
    /// Holds the defintion of an object of type "rule"
    /// </summary>
    public class oclRule
    {

        // *** ATTRIBUTES ***

        // Reference to unique general configuration
        private oclConfig moConfig;

        // Settings file
        public const string PROPNAME_Enabled = "PfEnabled";
        public const string PROPNAME_Name = "PstrDisplayName";
        public const string PROPNAME_Type = "PstrFunction";


        // Headers from rule definition
        public const string HEADERPREFIX_ContentCheck = "X-Pmg-ContentCheck-";
        public const string HEADERLINE_PThrough = "Pass-Through-Rule";



        // Cached versions of the input files
        private string mstrKWforSubjectFromFile = null;
        private string mstrMaskAttFromFile = null;
        private string mstrKWforHtmlFromFile = null;
        private string mstrMailFromFromFile = null;

        private DateTime mdatKWforSubjectLastFileDate = DateTime.MinValue;
        private DateTime mdatMaskAttLastFileDate = DateTime.MinValue;
        private DateTime mdatKWforHtmlLastFileDate = DateTime.MinValue;
        private DateTime mdatMailFromLastFileDate = DateTime.MinValue;


        // *** METHODS ***

        /// <summary>
        /// Sets Config attribute (general configuration)
        /// </summary> 
        /// <returns>nothing</returns>
        /// 
        public oclRule(oclConfig oConfig)
        {
            // The configuration supplies the folder that relative list file names resolve against.
            // The file setters need it, so it must be set before any of them is assigned.
            moConfig = oConfig;
        }


        //*************** PROPERTIES  ***************/


        /// <summary>
        /// Property. Rule ID.
        /// </summary> 
        /// 
        public string PstrID
        {
            get;
            set;
        }


        /// <summary>
        /// Property. Checks wether it is enabled. 
        /// </summary> 
        /// <returns>true or false</returns>
        /// 
        public bool PfEnabled
        {
            get;
            set;

        }

        /// <summary>
        /// Property. Rule Function (ENUM). 
        /// </summary> 
        /// <returns>Value</returns>
        /// 
        public RuleFunction PFunction
        {
            get;
            set;
        }




        /// <summary>
        /// Property. Rule Function in a textual format, for setting files. 
        /// </summary> 
        /// <returns>Value</returns>
        /// 
        public string PstrFunction
        {
            get
            {
                // Function values with no text fall through to a fixed placeholder string instead
                // of throwing.
                switch (PFunction)
                {
                    case RuleFunction.Intercept:
                        return PmgResources.Properties.Resources.RULE_TypeIntercept;
                    case RuleFunction.PassThrough:
                        return PmgResources.Properties.Resources.RULE_TypePassThrough;
                }

                return "unsupported function value";
            }
        }



        /// <summary>
        /// Property. Rule Display Name. 
        /// </summary> 
        /// <returns>Value</returns>
        /// 
        public string PstrDisplayname
        {
            get;
            set;
        }


        /// <summary>
        /// Property. Set an error flag if sensors parameter file was invald (this information needs to be reflected in incoming validation/rule evaluation results). 
        /// </summary> 
        /// <returns>bool</returns>
        /// 
        public bool PfSetErrorFlag
        {
            get;
            set;
        }

        /// <summary>
        /// Property. Reference on another POP3 account coming from the settings file (lets you consider they were coming together in one single account). 
        /// </summary> 
        /// <returns>POP3 account</returns>
        /// 
        public oclPop3Account PThisPop3Account
        {
            get; 
            set;
        }



        /// <summary>
        /// Property. Expected mail from addresses. Returns an empty array if propoerty is undefined or file is empty. 
        /// </summary> 
        /// <returns>Keywords values</returns>
        /// 
        public string[] ParrMailFrom
        {
            get;
            set;
        }



        /// <summary>
        /// Property. Expected keywords for the message Subject. Returns an empty array if propoerty is undefined or file is empty. 
        /// </summary> 
        /// <returns>Keywords values</returns>
        /// 
        public string[] ParrKWforSubject
        {
            get;
            set;
        }


        /// <summary>
        /// Property. Expected keywords for the text of the message (HTML format). Returns an empty array if propoerty is undefined or file is empty. 
        /// </summary> 
        /// <returns>Keywords values</returns>
        /// 
        public string[] ParrKWforHtml
        {
            get;
            set;
        }


        /// <summary>
        /// Property. Expected file name masks for attached files. Returns an empty array if propoerty is undefined or file is empty. 
        /// </summary> 
        /// <returns>Keywords values</returns>
        /// 
        public string[] ParrMaskAttach
        {
            get;
            set;
        }




        /// <summary>
        /// Property. Expected header to be found in the message header. Returns empty string if propoerty is undefined or file is empty. 
        /// </summary> 
        /// <returns>Keywords values</returns>
        /// 
        public string PstrHeaderName
        {
            get;
            set;
        }


        /// <summary>
        /// Property. Expected header type. Returns "vbnull" if undefined. 
        /// </summary> 
        /// <returns>Keywords values</returns>
        /// 
        public HeaderType PHeaderType
        {
            get;
            set;
        }


        /// <summary>
        /// Property. Expected header parameter 1. Returns empty string if property is undefined or file is empty. 
        /// </summary> 
        /// <returns>Keywords values</returns>
        /// 
        public string PstrHeaderValue1
        {
            get;
            set;
        }


        /// <summary>
        /// Property. Expected header parameter 2. Returns empty string if property is undefined or file is empty. 
        /// </summary> 
        /// <returns>Keywords values</returns>
        /// 
        public string PstrHeaderValue2
        {
            get;
            set;
        }

        /// <summary>
        /// Property. Expected type of parameter 1. Returns "NotDefined" if is undefined or file is empty. 
        /// </summary> 
        /// <returns>Keywords values</returns>
        /// 
        public HeaderSearch PHeaderSearch
        {
            get;
            set;
        }



        /// <summary>
        /// Property. Destination reference 1. Return null if there are no mapping. 
        /// </summary> 
        /// <returns>Recipient name value</returns>
        /// 
        public oclRecipient PDest1
        {
            get;
            set;
        }



        /// <summary>
        /// Property. What to send in destination 1. 
        /// </summary> 
        /// <returns>Value</returns>
        /// 
        public WhatToSend PWhatToSendDest1
        {
            get;
            set;
        }



        /// <summary>
        /// Property. Destination reference 2. Return null if there are no mapping. 
        /// </summary> 
        /// <returns>Recipient name value</returns>
        /// 
        public oclRecipient PDest2
        {
            get;
            set;
        }



        /// <summary>
        /// Property. What to send in destination 2. 
        /// </summary> 
        /// <returns>Value</returns>
        /// 
        public WhatToSend PWhatToSendDest2
        {
            get;
            set;
        }



        /// <summary>
        /// Property. Wether it should forward the message to the message recipients defined in it's TO field. 
        /// </summary> 
        /// <returns>bool</returns>
        /// 
        public bool PfForwardToRecips
        {
            get;
            set;
        }



        /// <summary>
        /// Property. What to send to message recipients. 
        /// </summary> 
        /// <returns>Value</returns>
        /// 
        public WhatToSend PWhatToSendRecips
        {
            get;
            set;
        }



        /// <summary>
        /// Property. Prefix for bounce message subject line. 
        /// </summary> 
        /// <returns>Value</returns>
        /// 
        public string PstrBounceMsgSubjectPrefix
        {
            get;
            set;
        }



        /// <summary>
        /// Property. Optional bounce message, that will be sent to the original message recipients. 
        /// </summary> 
        /// <returns>Value</returns>
        /// 
        public string PstrBounceMsg
        {
            get;
            set;
        }




        /// <summary>
        /// Property. Sends bounce message. 
        /// </summary> 
        /// <returns>bool</returns>
        /// 
        public bool PfSendBounceMsg
        {
            get;
            set;
        }




        /// <summary>
        /// Property. Wether the message should not be downloaded. 
        /// </summary> 
        /// <returns>bool</returns>
        /// 
        public bool PfDontDownload
        {
            get;
            set;
        }




        /// <summary>
        /// Property. priority of this rule 
        /// </summary> 
        /// <returns>int</returns>
        /// 
        public int PintPriority
        {
            get;
            set;
        }




        /// <summary>
        /// Property. Display color, used with GUI lists. 
        /// </summary> 
        /// <returns>Color</returns>
        /// 
        public Color PDisplayColor
        {
            get{
                // Intercept shows red and PassThrough green. Any other value is transparent.
                switch (PFunction)
                {
                    case RuleFunction.Intercept:
                        return Color.Red;
                   case RuleFunction.PassThrough:
                        return Color.Green;
                }

                return Color.Transparent;
            }
        }





        /// <summary>
        /// Read-Write Domain property. Reads or writes keyword subject file parameter.
        /// Property.  
        /// </summary> 
        public string PstrKWforSubjectFromFile
        {
            get
            {
                return this.mstrKWforSubjectFromFile;
            }
            set
            {
                // The file name is stored even when loading fails. The list is replaced only when
                // the file was newly read, so a failed read keeps the previous list.
                this.mstrKWforSubjectFromFile = value;
                string[] arrVals;
                bool fNewFileLoaded;
                oclRule.DataFromFile(moConfig, value, ref mdatKWforSubjectLastFileDate, out fNewFileLoaded, out arrVals);
                if (fNewFileLoaded)
                {
                    this.ParrKWforSubject = arrVals;
                }
            }
        }



        /// <summary>
        /// Read-only Domain property. Returns string error, in case the keyword subject file loaded
        /// has an error.
        /// </summary> 
        public string PstrKWforSubjectFileHasErrs
        {
            get
            {
                // Reports the error text only while the list follows the error convention of
                // DataFromFile.
                return oclRule.DataFromFileErrs(this.PstrKWforSubjectFromFile, this.ParrKWforSubject);
            }
        }



        /// <summary>
        /// Read-Write Domain property. Reads or writes Mask Attachment file parameter.
        /// Property.  
        /// </summary> 
        public string PstrMaskAttFromFile
        {
            get
            {
                return this.mstrMaskAttFromFile;
            }
            set
            {
                // Same load rules as the subject keyword file, using its own cached date.
                this.mstrMaskAttFromFile = value;
                string[] arrVals;
                bool fNewFileLoaded;
                oclRule.DataFromFile(moConfig, value, ref mdatMaskAttLastFileDate, out fNewFileLoaded, out arrVals);
                if (fNewFileLoaded)
                {
                    this.ParrMaskAttach = arrVals;
                }
            }
        }



        /// <summary>
        /// Read-only Domain property. Returns string error, in case the Mask Attachmentsfile loaded
        /// has an error.
        /// </summary> 
        public string PstrMaskAttFileHasErrs
        {
            get
            {
                return oclRule.DataFromFileErrs(this.PstrMaskAttFromFile, this.ParrMaskAttach);
            }
        }




        /// <summary>
        /// Read-Write Domain property. Reads or writes keywords for HTML parameter file.
        /// Property.  
        /// </summary> 
        public string PstrKWforHtmlFromFile
        {
            get
            {
                return this.mstrKWforHtmlFromFile;
            }
            set
            {
                // Same load rules as the subject keyword file, using its own cached date.
                this.mstrKWforHtmlFromFile = value;
                string[] arrVals;
                bool fNewFileLoaded;
                oclRule.DataFromFile(moConfig, value, ref mdatKWforHtmlLastFileDate, out fNewFileLoaded, out arrVals);
                if (fNewFileLoaded)
                {
                    this.ParrKWforHtml = arrVals;
                }
            }
        }



        /// <summary>
        /// Read-only Domain property. Returns string error, in case the HTML or TEXT message file loaded
        /// has an error.
        /// </summary> 
        public string PstrKWforHtmlFileHasErrs
        {
            get
            {
                return oclRule.DataFromFileErrs(this.PstrKWforHtmlFromFile, this.ParrKWforHtml);
            }
        }



        /// <summary>
        /// Read-Write Domain property. Reads or writes MailFrom file parameter.
        /// Property.  
        /// </summary> 
        public string PstrMailFromFromFile
        {
            get
            {
                return this.mstrMailFromFromFile;
            }
            set
            {
                // Same load rules as the subject keyword file, using its own cached date.
                this.mstrMailFromFromFile = value;
                string[] arrVals;
                bool fNewFileLoaded;
                oclRule.DataFromFile(moConfig, value, ref mdatMailFromLastFileDate, out fNewFileLoaded, out arrVals);
                if(fNewFileLoaded)
                {
                    this.ParrMailFrom = arrVals;
                }
            }
        }




        /// <summary>
        /// Read-only Domain property. Returns string error, in case the mail from file loaded
        /// has an error.
        /// </summary> 
        public string PstrMailFromFileHasErrs
        {
            get
            {
                return oclRule.DataFromFileErrs(this.PstrMailFromFromFile, this.ParrMailFrom);
            }
        }




        /// <summary>
        /// Method. Parses the value of Parameter type into a more readble form. 
        /// </summary> 
        /// <returns> nothing</returns>
        /// 

        public void HeaderTypeParse(string strVal)
        {
            int intVal;
            // Only the numeric value 8, the value of HeaderType.vbstring, selects the string type.
            // Other numbers and non-numeric text give vbnull, which PstrHeaderCheckHasErrs reports
            // once a header name is set.
            if (int.TryParse(strVal, out intVal))
            {
                if (intVal == 8)
                {
                    this.PHeaderType = oclRule.HeaderType.vbstring;

                }
                else
                {
                    this.PHeaderType = oclRule.HeaderType.vbnull;
                }
            }
            else
            {
                this.PHeaderType = oclRule.HeaderType.vbnull;
            }
        }


        /// <summary>
        /// Method. Parses the value of Parameter Search into a more readble form. 
        /// </summary> 
        /// <returns> nothing</returns>
        /// 

        public void HeaderSearchParse(string strVal)
        {
            int intVal;
            // The numbers 1 and 2 map to the HeaderSearch values of the same number. Anything
            // else, including non-numeric text, gives NotDefined.
            if (int.TryParse(strVal, out intVal))
            {
                switch (intVal)
                {
                    case 1:
                        this.PHeaderSearch = oclRule.HeaderSearch.Exact;
                        break;
                    case 2:
                        this.PHeaderSearch = oclRule.HeaderSearch.Wildcard;
                        break;
                    default:
                        this.PHeaderSearch = oclRule.HeaderSearch.NotDefined;
                        break;

                }
            }
            else
            {
                this.PHeaderSearch = oclRule.HeaderSearch.NotDefined;
            }
        }





        /// <summary>
        /// Property.  Returns a string error when there is inconsistent data 
        /// in the header setting (i.e. a header name is defined, but 
        /// not a header search parameter). 
        /// </summary> 
        /// 
        public string PstrHeaderCheckHasErrs
        {
            get
            {
                // An empty result means consistent. With a header name set, both messages can be
                // appended one after the other when type and search are both undefined.
                string strRetval = string.Empty;

                // No header name means no header check, so there is nothing to report.
                if (string.IsNullOrEmpty(this.PstrHeaderName))
                {
                    return string.Empty;
                }

                if (this.PHeaderType == oclRule.HeaderType.vbnull)
                {
                    strRetval += "Inconsistent data for message header check: Parameter type /";
                }

                if (this.PHeaderSearch == oclRule.HeaderSearch.NotDefined)
                {
                    strRetval += "Inconsistent data for message header check: Search type /";
                }

                // If all OK, return an empty string
                return strRetval;

            }
        }




        // New Property: Rule Works on Message Headers only
        public bool PWorksOnMsgHeadersOnly
        {
            // True only when the HTML keyword list and the attachment mask list are both null and
            // no action needs the message body. An action needs no body when it is not
            // downloading, or when each destination, and forwarding to recipients, is either unset
            // or sends only a notification with headers.
            get
            {
                // If any content checking is defined, return the answer:
                bool fContentChecking = ((this.ParrKWforHtml == null) && (this.ParrMaskAttach == null));

                // If any action other that "NotifyAndHdrs" is defined, we need to download the body, continue...
                bool fActions = this.PfDontDownload || ((this.PDest1 == null || this.PWhatToSendDest1 == WhatToSend.NotifyAndHdrs) &&
                    (this.PDest2 == null || this.PWhatToSendDest2 == WhatToSend.NotifyAndHdrs) && (!this.PfForwardToRecips || this.PWhatToSendRecips == WhatToSend.NotifyAndHdrs));

                return fContentChecking && fActions;


            }

        }



        // New Property: Rule has at least one action defined
        public bool PAtLeastOneAction
        {
            get
            {
                // If there is any action, return it. 
                return (this.PfDontDownload || this.PDest1 != null || this.PDest2 != null || this.PfForwardToRecips);
            } 
        }



        /// <summary>
        /// Method.  Read and parse a keyword file. The following rules apply:
        /// - Empty lines are skipped.
        /// - Values are trimmed and duplicates removed.
        /// 
        /// On access errors, arrVals holds an empty first element and the error text as second element.
        /// </summary> 
        /// <returns>true if file read was ok, false if file couldn't be accessed</returns>
        /// 
        /// 
        public static bool DataFromFile(oclConfig oConfig, string strFilename, ref DateTime dtimeFileLastDate, out bool fNewVals, out string[] arrVals)
        {

            // Outputs start as "no change". A blank file name returns true with no values and
            // keeps the cached date, so the caller keeps its current list.
            fNewVals = false;
            arrVals = null;

            // Blank filenames will be OK...
            if (string.IsNullOrEmpty(strFilename))
            {
                return true;
            }

            // Find the complete path: 
            string strFN = oclRule.CompleteFilenameFromURL(strFilename, oConfig);

            try
            {
                // We cache the file content att global level, in order to save PDP: meaning we'll check for creation/last access date
                DateTime dtimeLastModified = System.IO.File.GetLastWriteTime(strFN);

                // We ONLY read the file if there is something new

                if (dtimeLastModified != dtimeFileLastDate)
                {
                    // The date is stored before reading. If reading throws, the catch below
                    // overwrites it.
                    dtimeFileLastDate = dtimeLastModified;

                    string strFileMaterial;
                    strFileMaterial = GenUtilC.oclUtilC.FileToString(strFN);

                    fNewVals = true;

                    // An empty file yields null values with fNewVals true, so a setter replaces a
                    // previous list with null and the related test becomes unconfigured.
                    if (string.IsNullOrEmpty(strFileMaterial))
                    {
                        arrVals = null;

                    }
                    else
                    {
                        // Lines are split on CRLF only, and empty lines are dropped before
                        // trimming. A line holding only spaces is still kept as an empty string
                        // after the trim. Example: "a\r\n\r\n b \r\n" gives "a" and "b".
                        arrVals = strFileMaterial.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                        if (arrVals != null)
                        {
                            for (int i = 0; i < arrVals.Length; i++)
                            {
                                arrVals[i] = arrVals[i].Trim();

                            }

                            // Removes possible duplicated values in a one-dimension string-only array
                            arrVals = GenUtilC.oclUtilC.CleanUpArray(arrVals);

                        }
                    }// If existe file with material
                }// If there is something new with file...

                return true;

            }
            catch (System.Exception ex)
            {
                // If file was not accessible,
                arrVals = new string[2] { string.Empty, string.Format("Error accessing file: {0}, {1}", strFN, ex.Message) };
                // Storing the current time as the cached date makes the next call see a different
                // write time and try the file again. fNewVals stays false on this path.
                dtimeFileLastDate = DateTime.Now;
                return false;

            }

        }



        // 
        // This function will receive a URL and determine if it is a fully qualified URL
        // or a relative URL. The relative URL, is relative to the configuration folder, 
        // and is marked with a leading ".\" (not a leading "\", that is a UNC network path).
        // 
        // Args:    string    strURL:   URL or filename (partial or complete) we want to analyze
        //          oclConfig oConfig:  configuration needed to build complete filepaths.
        // Returns: 
        //          string strFilename: the complete, real filepath 
        // 
        // 
        public static string CompleteFilenameFromURL(string strURL, oclConfig oConfig)
        {
            // Resolves a configured file reference. Forward slashes become backslashes, UNC paths
            // are returned as given, and anything else is combined with the configuration folder.
            // Example: ".\kw.txt" becomes "<config folder>\.\kw.txt". Path.Combine returns the
            // second argument unchanged when it is already rooted, such as "C:\lists\kw.txt".
            if (string.IsNullOrEmpty(strURL))
            {
                return string.Empty;
            }

            // We replace special Javascript characteres -- :( --
            strURL = strURL.Replace('/', '\\');

            // In case we are using a UNC path, do nothing
            if (GenUtilC.oclUtilC.IsUncPath(strURL))
            {
                return strURL;
            }


            // When PstrURL == (".\file.ext")
            return System.IO.Path.Combine(oConfig.PConfigFolder, strURL);
        }




        /// <summary>
        /// Method. Receives an array of strings that came from a file and test wether
        /// the file was empty or had errors. 
        /// </summary> 
        /// <returns>string (errors or empty string)</returns>
        /// 
        public static string DataFromFileErrs(string strFile, string[] arrData)
        {
            // Returns the error text only for arrays shaped by the error convention of
            // DataFromFile. A null list or a blank file name reports no error. Example: { "",
            // "Error accessing file: ..." } returns the second element.
            if (arrData == null)
            {
                return string.Empty;
            }

            if (string.IsNullOrEmpty(strFile))
            {
                return string.Empty;
            }

            if (arrData.Length >= 2 && string.IsNullOrEmpty(arrData[0]))
            {
                // Typical escenario where there is a file with errors
                return arrData[1];
            }

            // Empty or new string array 
            return string.Empty;
        }




        /// <summary>
        /// Method. Translates enums defined in this class to text. 
        /// </summary> 
        /// <returns>string</returns>
        /// 
        public static string WhatToSendToString(WhatToSend enuWhatToSend)
        {
            // Any value other than the two notification kinds is shown with the plain-message
            // text.
            switch (enuWhatToSend)
            {
                case WhatToSend.NotifyAndHdrs:
                    return PmgResources.Properties.Resources.RULE_WhatToSend_NotifyHdrs;
                case WhatToSend.NotifyAndMsg:
                    return PmgResources.Properties.Resources.RULE_WhatToSend_NotifyMsg;
                default:
                    return PmgResources.Properties.Resources.RULE_WhatToSend_PlainMsg;

            }
        }




        /// <summary>
        /// Method. Evaluates if a rule can be applied to a message. The message information
        /// ("oPop3WithMsg" parameter) can be MIME or header
        /// information. 
        /// </summary> 
        /// <returns>strbool true or false</returns>
        /// 
        public bool M_ContentCheck(string strCleanSubject, RenroLin.oclVBPop3AccountRebex oPop3WithMsg, bool fFromHdrs, oclPop3Account oPop3AccountMsgCameFrom, ref string strReason, bool fCheckInAllMimeTypes)
        {

            // The reason text is saved so that lines appended by tests that passed are discarded
            // when the rule as a whole does not apply.
            string strReasonOld = strReason;

            // Step 1: Precondition check

            //      1.a: Checking if rule is enabled.
            bool fContainsErrors = this.PfEnabled;

            //      1.b: Before initiating any content check, see if source files referenced            
            //          by rule are errorless
            if (fContainsErrors)
            {
                // A source counts as configured only when its list is non-null and non-empty. An
                // empty or missing keyword file therefore disables that test instead of failing
                // the rule.
                if (this.ParrMailFrom != null && this.ParrMailFrom.Length != 0)
                {
                    fContainsErrors &= string.IsNullOrEmpty(this.PstrMailFromFileHasErrs);
                }

                if (this.ParrKWforSubject != null && this.ParrKWforSubject.Length != 0)
                {
                    fContainsErrors &= string.IsNullOrEmpty(this.PstrKWforSubjectFileHasErrs);
                }

                if (this.ParrKWforHtml != null && this.ParrKWforHtml.Length != 0)
                {
                    fContainsErrors &= string.IsNullOrEmpty(this.PstrKWforHtmlFileHasErrs);
                }

                if (this.ParrMaskAttach != null && this.ParrMaskAttach.Length != 0)
                {
                    fContainsErrors &= string.IsNullOrEmpty(this.PstrMaskAttFileHasErrs);
                }

                if (!string.IsNullOrEmpty(this.PstrHeaderName))
                {
                    fContainsErrors &= string.IsNullOrEmpty(this.PstrHeaderCheckHasErrs);
                }

            }

            // Step 2: Rule application strategy. If any test succeded, positive
            bool fReturn = true;
            bool fAtLeastOneTestWasConducted = false;

            if (fContainsErrors)
            {

                // Step 2.a: Pre-check if we are evaluating a rule for another account
                if (fReturn && (this.PThisPop3Account != null))
                {
                    fReturn = CheckFromThisPop3Account(oPop3AccountMsgCameFrom, ref strReason);
                    fAtLeastOneTestWasConducted = true;
                }


                // Step 2.b: If any test succeded, positive

                if (fReturn && (this.ParrKWforSubject != null && this.ParrKWforSubject.Length != 0))
                {
                    fReturn = CheckSubject(strCleanSubject, ref strReason);
                    fAtLeastOneTestWasConducted = true;
                }


                if (fReturn && (this.ParrKWforHtml != null && this.ParrKWforHtml.Length != 0))
                {
                    fReturn = CheckHtml(oPop3WithMsg, ref strReason);
                    fAtLeastOneTestWasConducted = true;
                }


                if (fReturn && (this.ParrMaskAttach != null && this.ParrMaskAttach.Length != 0))
                {
                    fReturn = CheckAttachments(oPop3WithMsg, fCheckInAllMimeTypes, ref strReason);
                    fAtLeastOneTestWasConducted = true;
                }


                if (fReturn && (this.ParrMailFrom != null && this.ParrMailFrom.Length != 0))
                {
                    fReturn = CheckMailFrom(oPop3WithMsg, fFromHdrs, ref strReason);
                    fAtLeastOneTestWasConducted = true;
                }

                if (fReturn && !string.IsNullOrEmpty(this.PstrHeaderName))
                {
                    fReturn = CheckHeader(oPop3WithMsg, fFromHdrs, ref strReason);
                    fAtLeastOneTestWasConducted = true;

                }

            }

            // Evaluate if the outcome was positive

            if (fReturn && fAtLeastOneTestWasConducted)
            {
                return true;
            }

            strReason = strReasonOld;
            return false;

        }



        /// <summary>
        /// Method. Checks if a message is coming from a given Pop3 account. This happens
        /// when a pop3 account is grabbing messages from another Pop3 account. 
        /// </summary> 
        /// <returns>bool</returns>
        /// 
        private bool CheckFromThisPop3Account(oclPop3Account oPop3AccountMsgCameFrom, ref string strReason)
        {

            // Reference comparison through object: the rule matches only the very same account
            // instance, not an equal-looking one. A null source account never matches a non-null
            // PThisPop3Account.
            bool fReturn = ((object)oPop3AccountMsgCameFrom == (object)this.PThisPop3Account);


            if (fReturn)
            {
                strReason += string.Format("\r\n" + PmgResources.Properties.Resources.RULE_CCHECK_Pop3Account + "\r\n", oPop3AccountMsgCameFrom.PstrLabel);

            }
            return fReturn;
        }


        /// <summary>
        /// Method. Evaluates if a rule can be applied to a message based on string 
        /// keyword search in its subject line. 
        /// </summary> 
        /// <returns>bool</returns>
        /// 
        private bool CheckSubject(string strCleanSubject, ref string strReason)
        {


            bool fReturn = false;
            string strReasonX = string.Empty;

            foreach (string str in this.ParrKWforSubject)
            {
                // Case-insensitive substring search, and the first keyword found wins. An empty
                // keyword is found at position 0 of any subject, so it matches everything.
                if (strCleanSubject.IndexOf(str, StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    fReturn = true;
                    strReasonX = str;
                    break;
                }
            }


            if (fReturn)
            {
                strReason += string.Format("\r\n" + PmgResources.Properties.Resources.RULE_CCHECK_Subject + "\r\n", strReasonX);
            }
            return fReturn;
        }


        /// <summary>
        /// Method. Evaluates if a rule can be applied to a message based on the HTML portion of the message.
        /// <returns>bool</returns>
        /// 
        private bool CheckHtml(RenroLin.oclVBPop3AccountRebex oPop3WithMsg, ref string strReason)
        {

            bool fReturn = false;
            string strReasonX = string.Empty;

            string strHtmlText = oPop3WithMsg.PIncHtmlText;

            // A message without HTML text never matches the body keywords.
            if (!string.IsNullOrEmpty(strHtmlText))
            {
                foreach (string str in this.ParrKWforHtml)
                {
                    if (strHtmlText.IndexOf(str, StringComparison.InvariantCultureIgnoreCase) >= 0)
                    {
                        fReturn = true;
                        strReasonX = str;
                        break;
                    }
                }
            }

            if (fReturn)
            {
                strReason += string.Format("\r\n" + PmgResources.Properties.Resources.RULE_CCHECK_Html + "\r\n", strReasonX);
            }
            return fReturn;
        }


        /// <summary>
        /// Method. Tells us wether the file name is significant, according to our rules. 
        /// </summary> 
        /// <returns>bool</returns>
        /// 
        private bool FileNameSignificant(string strContentType, bool fCheckInAllMimeTypes)
        {

            // With fCheckInAllMimeTypes every part is significant. Otherwise a part counts only
            // when the value passed equals "application", ignoring case.
            if (fCheckInAllMimeTypes)
            {
                return true;
            }
            else
            {
                return (string.Equals(strContentType, "application", StringComparison.InvariantCultureIgnoreCase));
            }

        }


        /// <summary>
        /// Method. Evaluates if a rule can be applied to a message based on the ATTACHMENTS
        /// that are associated with that message.
        /// <returns>bool</returns>
        /// 
        private bool CheckAttachmentsCheckFilename(string strFName, out string strCurrentMask)
        {

            bool fReturn = false;

            strCurrentMask = string.Empty;
            try
            {
                // The first mask that matches is returned for the reason text. A failure inside
                // the matcher counts as no match rather than failing the whole attachment check.
                foreach (string str in this.ParrMaskAttach)
                {
                    if (GenUtilC.oclUtilC.StringLike(strFName, str))
                    {
                        strCurrentMask = str;
                        fReturn = true;
                        break;
                    }
                }
            }
            catch (System.Exception)
            {
                fReturn = false;
            }

            return fReturn;
        }


        /// <summary>
        /// Method. Combines an attachment hit with the running result and tells
        /// wether the attachment evaluation can stop.
        /// <returns>bool</returns>
        /// 
        private bool AttachmentCanExit(bool fHit, ref bool fPositive)
        {
            // Folds one attachment hit into the running result and returns true when the outcome
            // can no longer change. For Intercept the result is OR-ed and is final once true. For
            // PassThrough it is AND-ed and is final once false. Any other function value stops
            // evaluation at once.
            switch (this.PFunction)
            {
                case RuleFunction.Intercept:
                    {
                        fPositive = (fPositive || fHit);

                        if (fPositive)
                        {
                            return true;
                        }
                        return false;
                    }
                case RuleFunction.PassThrough:
                    {
                        fPositive = (fPositive && fHit);

                        if (!fPositive)
                        {
                            return true;
                        }
                        return false;
                    }
            }

            return true;

        }




        /// <summary>
        /// Method. Reads all Pop3 or Imap4 attachments.
        /// </summary> 
        /// <returns>bool</returns>
        /// 
        private bool CheckAttachments(RenroLin.oclVBPop3AccountRebex oPop3WithMsg, bool fCheckInAllMimeTypes, ref string strReason)
        {


            // Attachment check for one rule. An Intercept rule is positive when any significant
            // attachment name matches a mask. A PassThrough rule is positive only when every
            // significant attachment name matches and at least one was evaluated. Example: a
            // PassThrough rule with mask "*.pdf" and attachments a.pdf and b.doc gives a hit, then
            // a miss, and ends false at b.doc.
            bool fReturn = false;
            bool fReturnx = false;

            // start by value...
            bool fReturnPassThroughRule = false;
            bool fAnyAttachmentEvaluated = false;

            
            
            
            // The running result starts at the neutral value of its combining operation: false for
            // the OR used by Intercept, true for the AND used by PassThrough. Starting PassThrough
            // at false would make it fail before any attachment is seen.
            switch(this.PFunction)
            {
                case RuleFunction.Intercept:
                    {
                        fReturnPassThroughRule = false;
                        break;
                    }
                case RuleFunction.PassThrough:
                    {
                        fReturnPassThroughRule = true;
                        break;
                    }
            }




            string strReasonX = string.Empty;



            // Use output lists

            System.Collections.Generic.List<string> arrTempAtt2;
            System.Collections.Generic.List<string> arrTempRes2;

            arrTempAtt2 = new List<string>();
            arrTempRes2 = new List<string>();

            //
            // Check all attachments and MIME contents of this message
            // 


            try
            {


                for (int j = 0; j < oPop3WithMsg.PIncAttachmentCount; j++)
                {

                    // The per-attachment hit is reset to the same neutral value. A part that is
                    // skipped as not significant, or that has no original name, then leaves the
                    // running result unchanged when it is folded in below.
                    switch (this.PFunction)
                    {
                        case RuleFunction.Intercept:
                            {
                                fReturn = false;
                                break;
                            }
                        case RuleFunction.PassThrough:
                            {
                                fReturn = true;
                                break;
                            }
                    }
                        

                    try
                    {
                        // Parts whose MIME type is "message" are embedded messages. Their own
                        // attachments and resources are walked one level deep instead of checking
                        // the part's name.
                        if (string.Equals(oPop3WithMsg.get_PIncAttachmentData(j, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.maletSMIMEType), "message", StringComparison.InvariantCultureIgnoreCase))
                        {

                            try
                            {
                                for (int k = 0; k < oPop3WithMsg.get_PIncAttachmentCount4Msg(j); k++)
                                {
                                    // We gathered attachment file name from different Headers, that's why we are using MailAttachmenField enum here, and not in other places

                                    if (this.FileNameSignificant(oPop3WithMsg.get_PIncAttachmentData4Msg(j, k, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.maletFilename), fCheckInAllMimeTypes))
                                    {

                                        string strFName = oPop3WithMsg.get_PIncAttachmentData4Msg(j, k, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.malOriginalName);
                                        bool fHit = false;
                                        if (!string.IsNullOrEmpty(strFName))
                                        {
                                            fHit = this.CheckAttachmentsCheckFilename(strFName, out strReasonX);
                                            this.AttachmentCanExit(fHit, ref fReturn);
                                        }

                                        if (fHit)
                                        {
                                            arrTempAtt2.Add(strReasonX);
                                            arrTempRes2.Add(strFName);
                                        }

                                        // At least one attachment was evaluated
                                        fAnyAttachmentEvaluated = true;

                                    }// < if the file name is important
                                }// >  for loop wich takes care of all attachmnent on the mail

                            }
                            catch (System.Exception)
                            {
                                // A failure while walking the embedded attachments skips the
                                // embedded resources of this part. The hit gathered so far is
                                // still folded in just above.
                                fReturnx = true;
                            }


                            // Folding happens after the embedded attachments and again after the
                            // embedded resources. Each fold receives the hits of all names
                            // evaluated in that loop, combined.
                            if (this.AttachmentCanExit(fReturn, ref fReturnPassThroughRule))
                            {
                                break;
                            }

                            if (!fReturnx)
                            {

                                for (int k = 0; k < oPop3WithMsg.get_PIncResourceCount4Msg(j); k++)
                                {
                                    // We gathered attachment file name from different Headers, that's why we are using MailAttachmenField enum here, and not in other places
                                    // NEW SINCE v3.25: We can look into all Mime types, not only application/

                                    if (this.FileNameSignificant(oPop3WithMsg.get_PIncResourceData4Msg(j, k, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.maletFilename), fCheckInAllMimeTypes))
                                    {

                                        string strFName = oPop3WithMsg.get_PIncResourceData4Msg(j, k, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.malOriginalName);
                                        bool fHit = false;
                                        if (!string.IsNullOrEmpty(strFName))
                                        {
                                            fHit = this.CheckAttachmentsCheckFilename(strFName, out strReasonX);
                                            this.AttachmentCanExit(fHit, ref fReturn);
                                        }
                                        if (fHit)
                                        {
                                            arrTempAtt2.Add(strReasonX);
                                            arrTempRes2.Add(strFName);
                                        }

                                        
                                        // At least one attachment was evaluated
                                        fAnyAttachmentEvaluated = true;


                                    }// < if the file name is important
                                }// <for loop that controls all resources on a message atachment...

                                if (this.AttachmentCanExit(fReturn, ref fReturnPassThroughRule))
                                {
                                    break;
                                }
                            }


                        } // < if message evaluation
                        else
                        {
                            // We gathered attachment file name from different Headers, that's why we are using MailAttachmenField enum here, and not in other places
                            // NEW SINCE v3.25: We can look into all Mime types, not only application/

                            if (this.FileNameSignificant(oPop3WithMsg.get_PIncAttachmentData(j, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.maletFilename), fCheckInAllMimeTypes))
                            {

                                string strFName = oPop3WithMsg.get_PIncAttachmentData(j, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.malOriginalName);
                                if (!string.IsNullOrEmpty(strFName))
                                {
                                    fReturn = this.CheckAttachmentsCheckFilename(strFName, out strReasonX);
                                }

                                if (fReturn)
                                {
                                    arrTempAtt2.Add(strReasonX);
                                    arrTempRes2.Add(strFName);
                                }

                                // At least one attachment was evaluated
                                fAnyAttachmentEvaluated = true;

                            }// < if the file name is significnat
                        }// < if message or attached file
                    
                    
                        // Leaving the loop here also skips the top-level resource loop below for
                        // the Intercept early exit. The outer try lets the break go straight to
                        // the result handling.
                        if (this.AttachmentCanExit(fReturn, ref fReturnPassThroughRule))
                        {
                            break;
                        }

                    
                    } // try
                    catch (System.Exception)
                    {
                        // Intentionally empty
                    }
                    

                }// for loop for all regular atachments



                try
                {



                    // Top-level resources (inline parts) are evaluated with the same reset, fold
                    // and early-exit rules as attachments.
                    for (int j = 0; j < oPop3WithMsg.PIncResourceCount; j++)
                    {

                        switch (this.PFunction)
                        {
                            case RuleFunction.Intercept:
                                {
                                    fReturn = false;
                                    break;
                                }
                            case RuleFunction.PassThrough:
                                {
                                    fReturn = true;
                                    break;
                                }
                        }
                        

                        // We gathered attachment file name from different Headers, that's why we are using MailAttachmenField enum here, and not in other places
                        // NEW SINCE v3.25: We can look into all Mime types, not only application/

                        if (this.FileNameSignificant(oPop3WithMsg.get_PIncResourceData(j, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.maletFilename), fCheckInAllMimeTypes))
                        {

                            string strFName = oPop3WithMsg.get_PIncResourceData(j, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.malOriginalName);
                            if (!string.IsNullOrEmpty(strFName))
                            {
                                fReturn = this.CheckAttachmentsCheckFilename(strFName, out strReasonX);
                            }

                            if (fReturn)
                            {
                                arrTempAtt2.Add(strReasonX);
                                arrTempRes2.Add(strFName);
                            }

                            // At least one attachment was evaluated
                            fAnyAttachmentEvaluated = true;

                        }// < if the file name is important
                        
                        
                        if (this.AttachmentCanExit(fReturn, ref fReturnPassThroughRule))
                        {
                            break;
                        }

                    }// < for
                    

                }
                catch (System.Exception)
                {
                    // Itnentionally empty.
                }
            }
            catch (System.Exception)
            {
                // Intentionally empty
            }


            // Cover dumb x-pmg-rules behaviour: if NONE of
            // the attachmentsh were evaluated
            if (this.PFunction == RuleFunction.PassThrough)
            {
                // Without this, a PassThrough rule on a message with no significant attachments
                // would keep its starting value of true and pass.
                fReturnPassThroughRule &= fAnyAttachmentEvaluated;
            }


            if (fReturnPassThroughRule)
            {
                // Reason lines are written only for a positive outcome. The two lists stay
                // index-aligned, mask and file name, because every hit adds to both.
                strReason += string.Format("\r\n" + PmgResources.Properties.Resources.RULE_CCHECK_Att1 + "\r\n");
                for (int i = 0; i < arrTempAtt2.Count; i++)
                {
                    strReason += "  " + string.Format(PmgResources.Properties.Resources.RULE_CCHECK_Att2 + "\r\n", arrTempRes2[i], arrTempAtt2[i]);
                }

                strReason += "\r\n";
            }
            return fReturnPassThroughRule;
        }





        /// <summary>
        /// Method. Evaluates if a rule can be applied to a message based on the from 
        /// information that is associated with that message.
        /// <returns>bool</returns>
        /// 
        private bool CheckMailFrom(RenroLin.oclVBPop3AccountRebex oPop3WithMsg, bool fFromHdrs, ref string strReason)
        {

            bool fReturn = false;
            string strReasonX = string.Empty;

            try
            {
                // Only the first From address of the message, index 0, is compared. Whether
                // headers or the full message are read depends on fFromHdrs.
                if (oPop3WithMsg.get_PIncFromCount(fFromHdrs) > 0)
                {

                    foreach (string str in this.ParrMailFrom)
                    {

                        string strCommentParam;
                        string strAddrParam;

                        // Each list entry may hold a display name, an address, or both. The
                        // display name is compared only when the entry has one, and likewise the
                        // address. Both use the wildcard matcher. Example: the entry "\"Sales\"
                        // <*@example.com>" needs a comment like "Sales" and an address ending in
                        // @example.com.
                        oclRule.CheckMailFromSeparate(str, out strCommentParam, out strAddrParam, false);
                        // Spaces and double quotes are trimmed so that a quoted display name in
                        // the file compares against the bare name of the message.
                        strCommentParam = strCommentParam.Trim('\u0020', '\u0022');
                        strAddrParam = strAddrParam.Trim();

                        // An entry that parses to neither a name nor an address starts unresolved,
                        // so it can never match.
                        bool fSpaceResolved = !(string.IsNullOrEmpty(strCommentParam) && string.IsNullOrEmpty(strAddrParam));

                        // for using the common Boolean operations, and resolving the situation which
                        // may occur when one of this properties is an empty string, we start by value: 

                        bool fCommentResolved = fSpaceResolved;
                        bool fAddrResolved = fSpaceResolved;

                        // Compare comments if we have to...
                        if (!string.IsNullOrEmpty(strCommentParam))
                        {
                            string strCommentMsg = oPop3WithMsg.get_PIncFrom(fFromHdrs, 0, RenroLin.oclVBPop3AccountRebex.MailAddressField.mafComment);

                            // When the entry asks for a name or an address and the message has
                            // none, that entry fails.
                            if (string.IsNullOrEmpty(strCommentMsg))
                            {
                                fCommentResolved = false;
                            }
                            else
                            {
                                fCommentResolved = GenUtilC.oclUtilC.StringLike(strCommentMsg, strCommentParam);
                            }
                        }


                        // Compare addresses is we have to...
                        if (!string.IsNullOrEmpty(strAddrParam))
                        {
                            string strAddrMsg = oPop3WithMsg.get_PIncFrom(fFromHdrs, 0, RenroLin.oclVBPop3AccountRebex.MailAddressField.mafAddress).Trim();

                            if (string.IsNullOrEmpty(strAddrMsg))
                            {
                                fAddrResolved = false;
                            }
                            else
                            {
                                fAddrResolved = GenUtilC.oclUtilC.StringLike(strAddrMsg, strAddrParam);
                            }
                        }


                        // The first entry that matches wins, and its text is quoted in the reason.
                        if ((fAddrResolved && fCommentResolved))
                        {
                            strReasonX = str;
                            fReturn = true;
                            break;
                        }



                    }// for 
                }// if
            }
            catch (System.Exception)
            {
                // Intentionally empty
            }

            if (fReturn)
            {
                strReason += string.Format("\r\n" + PmgResources.Properties.Resources.RULE_CCHECK_MailFrom + "\r\n", GenUtilC.oclInetMail.MakeRfc822Address(oPop3WithMsg.get_PIncFrom(fFromHdrs, 0, RenroLin.oclVBPop3AccountRebex.MailAddressField.mafAddress), oPop3WithMsg.get_PIncFrom(fFromHdrs, 0, RenroLin.oclVBPop3AccountRebex.MailAddressField.mafComment)), strReasonX);
            }

            return fReturn;

        }



        /// <summary>
        /// Method. Parses strings like "Name1" <email1>, "Name2" <email2>, "Name3" <email3>,... 
        /// </summary> 
        /// <returns>void</returns>
        /// 
        public static void CheckMailFromSeparate(string strFrom, out string strFromComment, out string strFromAddr, bool fThrowError)
        {

            // Outputs are reset first, so callers always get non-null strings. With fThrowError
            // false this method never throws, and a failed parse just leaves the outputs as the
            // parser set them.
            strFromComment = string.Empty;
            strFromAddr = string.Empty;

            if (new RenroLin.oclVBAddressParserRebex().M_Parse(strFrom, ref strFromAddr, ref strFromComment))
            {

                // If we rinc over here, it means, that M_Parse worked...

                if (fThrowError && !string.IsNullOrEmpty(strFrom.Trim()) && string.IsNullOrEmpty(strFromAddr))
                {

                    // but the SMTP address was cero...
                    throw new Exception("Address parser could not analyze SMTP address");
                }
            }
            else
            {
                if (fThrowError)
                {
                    // On a failed parse the comment output is used as the exception text.
                    throw new Exception(strFromComment);
                }
            }

        }




        /// <summary>
        /// Method. Evaluates if a rule can be applied to a message based on the HEADERS
        /// that are associated with that message.
        /// <returns>bool</returns>
        /// 
        private bool CheckHeader(RenroLin.oclVBPop3AccountRebex oPop3WithMsg, bool fFromHdrs, ref string strReason)
        {

            bool fReturn = false;
            bool fReturnx = false;
            string strReasonX = string.Empty;

            // for speed...
            string sKey = this.PstrHeaderName;

            // The header is looked up by name in headers or in the full message, following
            // fFromHdrs. A missing or empty header value never matches.
            string strHit = oPop3WithMsg.get_PIncMsgHeaderValue(fFromHdrs, sKey);

            if (!string.IsNullOrEmpty(strHit))
            {

                // Only the string parameter type is evaluated. Any other type leaves the test
                // false, as does an undefined search type. Only PstrHeaderValue1 is compared.
                if (this.PHeaderType == HeaderType.vbstring)
                {

                    switch (this.PHeaderSearch)
                    {
                        case HeaderSearch.NotDefined:
                            {
                                break;
                            }
                        case HeaderSearch.Exact:
                            {
                                // Exact compares the whole header value, ignoring case. Wildcard
                                // uses the same pattern matcher as attachment masks and senders.
                                fReturnx = (string.Equals(strHit, this.PstrHeaderValue1, StringComparison.InvariantCultureIgnoreCase));
                                break;
                            }
                        case HeaderSearch.Wildcard:
                            {
                                fReturnx = GenUtilC.oclUtilC.StringLike(strHit, this.PstrHeaderValue1);
                                break;
                            }

                    }
                }
            }


            // Set output variables
            if (fReturnx)
            {
                fReturn = true;
            }


            if (fReturn)
            {
                strReason += string.Format("\r\n" + PmgResources.Properties.Resources.RULE_CCHECK_Header + "\r\n", this.PstrHeaderName, strHit);
            }

            return fReturn;
        }




        /// <summary>
        /// Method. Lists all attachments and sub-attachments in an incoming message. 
        /// </summary> 
        /// <returns>List(Of string)</returns>
        /// 
        public static List<string> GetListOfAttachments(RenroLin.oclVBPop3AccountRebex oPop3WithMsg)
        {

            // Lists every attachment and resource name, including one level inside embedded
            // messages. Failures add marker lines starting with "***" to the list instead of
            // throwing, so callers get a partial list together with the error text.
            System.Collections.Generic.List<string> arrAttachments = new List<string>();
            // Once an embedded message fails while listing its attachments, this flag stays set.
            // From then on the embedded resources of every later message part are skipped.
            bool fEmbeddedListingFailed = false;

            try
            {

                for (int j = 0; j < oPop3WithMsg.PIncAttachmentCount; j++)
                {

                    if (string.Equals(oPop3WithMsg.get_PIncAttachmentData(j, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.maletSMIMEType), "message", StringComparison.InvariantCultureIgnoreCase))
                    {




                        for (int k = 0; k < oPop3WithMsg.get_PIncAttachmentCount4Msg(j); k++)
                        {
                            try
                            {
                                string strFName = oPop3WithMsg.get_PIncAttachmentData4Msg(j, k, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.malOriginalName);
                                if (!string.IsNullOrEmpty(strFName))
                                {
                                    arrAttachments.Add(strFName);
                                }
                            }
                            catch (System.Exception exc)
                            {
                                fEmbeddedListingFailed = true;
                                arrAttachments.Add(string.Format("*** Err_Analyze_Msg_AttCount4Msg *** ({0}", exc.Message));
                                // This break ends only the inner loop. The embedded resources are
                                // then skipped through the flag.
                                break;

                            }
                        }


                        if (!fEmbeddedListingFailed)
                        {

                            try
                            {
                                for (int k = 0; k < oPop3WithMsg.get_PIncResourceCount4Msg(j); k++)
                                {

                                    // We gathered attachment file name from different Headers, that's why we are using MailAttachmenField enum here, and not in other places
                                    string strFName = oPop3WithMsg.get_PIncResourceData4Msg(j, k, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.malOriginalName);
                                    if (!string.IsNullOrEmpty(strFName))
                                    {
                                        arrAttachments.Add(strFName);
                                    }

                                }// For...
                            }
                            catch (System.Exception exc)
                            {
                                arrAttachments.Add(string.Format("*** Err_Analyze_Msg_ResCount4Msg *** ({0}", exc.Message));
                                // Here the break leaves the outer attachment loop, so later
                                // attachments are not listed. Top-level resources are still listed
                                // below.
                                break;

                            }

                        }



                    }// If of it is a MIME=> Messgae type msg...
                    else
                    {
                        try
                        {

                            // We gathered attachment file name from different Headers, that's why we are using MailAttachmenField enum here, and not in other places
                            string strFName = oPop3WithMsg.get_PIncAttachmentData(j, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.malOriginalName);
                            if (!string.IsNullOrEmpty(strFName))
                            {
                                arrAttachments.Add(strFName);
                            }

                        }
                        catch (System.Exception exc)
                        {
                            arrAttachments.Add(string.Format("*** Err_Analyze_Msg_Att *** ({0}", exc.Message));
                            // This break leaves the attachment loop. The top-level resource loop
                            // below still runs.
                            break;

                        }
                    }

                }

            }
            catch (System.Exception exc)
            {
                arrAttachments.Add(string.Format("*** Err_Analyze_Msg_AttCount_or_ResCount4AttMsg *** ({0}", exc.Message));
            }


            try
            {

                for (int j = 0; j < oPop3WithMsg.PIncResourceCount; j++)
                {

                    // We gathered attachment file name from different Headers, that's why we are using MailAttachmenField enum here, and not in other places
                    string strFName = oPop3WithMsg.get_PIncResourceData(j, RenroLin.oclVBPop3AccountRebex.MailAttachmenField.malOriginalName);
                    if (!string.IsNullOrEmpty(strFName))
                    {
                        arrAttachments.Add(strFName);
                    }


                }
            }
            catch (System.Exception exc)
            {
               
                arrAttachments.Add(string.Format("*** Err_Analyze_Msg_ResCount *** ({0}", exc.Message));
            }

            return arrAttachments;

        }


        #region Enums and other stuff



        /// <summary>
        /// Enum. Types of rule function.
        /// </summary> 
        /// 
        public enum RuleFunction
        {
            /// <summary>
            /// The order of the members matters. CheckAttachments and AttachmentCanExit branch on
            /// these values, and any other value makes AttachmentCanExit stop at once.
            /// </summary>
            Intercept,
            PassThrough
        }




        /// <summary>
        /// Enum. Types of header check parameter. 
        /// </summary> 
        /// 
        public enum HeaderType
        {
            /// <summary>
            /// The numbers match the values that HeaderTypeParse reads from settings.
            /// </summary>
            vbnull = 0,
            vbstring = 8
        }



        /// <summary>
        /// Enum. Types of header search. 
        /// </summary> 
        /// 
        public enum HeaderSearch
        {
            /// <summary>
            /// The numbers match the values that HeaderSearchParse reads from settings.
            /// </summary>
            NotDefined = 0,
            Exact = 1,
            Wildcard = 2
        }


        /// <summary>
        /// Enum. Types of outgoing message.
        /// </summary> 
        /// 
        public enum WhatToSend
        {
            NotifyAndMsg,
            NotifyAndHdrs,
            PlainMsg
        }


        #endregion





    }
}
