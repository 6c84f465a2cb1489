/*
 * Loads, stores and applies the incoming-mail rules and the related anti-spam settings. Rules live
 * in an XML file in the configuration folder: M_FromXML rebuilds the rule list from it, and MToXml
 * writes the whole list back in the same format. The SMTP rejection codes come from the rules
 * section of the ini file, as do the spam-checker settings held by the nested CSpamAssassin class.
 * MRefresh reloads only those ini values and the spam-checker and virus-check objects, so the rule
 * list stays null until M_FromXML runs or PList is set. The content-check methods walk the list in
 * order, and the first rule that reports a match becomes the active rule.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using GenUtilC;
using System.Windows.Forms;
using System.Xml.Schema;
using PmgResources.Properties;
namespace TalneFen
{
    /// <summary>
    /// Manages list of oclRule objects.
    /// </summary>
    public class oclRules
    {
        #region constants for XML definitions
        /// <summary>
        /// Name of the rules file; the constructor combines it with the configuration folder to get
        /// the full path that both MToXml and M_FromXML use.
        /// </summary>
        private const string XMLFILE_Root = "PmgRules.xml"; 
        /// <summary>
        /// Prefix that marks a list element's text as a file path rather than a comma-separated
        /// list, e.g. "File:C:\lists\kw.txt".
        /// </summary>
        private const string URL_File = "File:";
        private const string XML_Root = "Incoming_Msg_Rules_Root";
        private const string XML_Rule = "Rule";
            private const string XML_Attr_Name = "Name";
            private const string XML_Attr_Enabled = "Enabled";
            private const string XML_Attr_Function = "Function";
            private const string XML_Attr_ErrFlag = "ErrFlag";

        /// <summary>
        /// Names of the child elements inside each rule element; M_FromXML matches them exactly in
        /// a switch, so renaming one here breaks reading of files already saved.
        /// </summary>
        private const string XML_KW_MsgSubject = "KW_MsgSubject";
        private const string XML_KW_HTML = "KW_HTML";
        private const string XML_MaskAtt = "Attachment_Filters";
        private const string XML_ThisPop3Account = "POP3_Account";
        private const string XML_FilterMailFrom = "Mail_From_Filters";
        private const string XML_HeaderCheck = "Header_check";
            private const string XML_Attr_Header_Name = "Name";
            private const string XML_Attr_Header_Type = "Type";
                private const string XML_Attr_Header_Type_String = "string";
                private const string XML_Attr_Header_Type_Number = "number";
            private const string XML_Attr_Header_Value1 = "Value1";
            private const string XML_Attr_Header_Value2 = "Value2";
            private const string XML_Attr_Header_Search = "Search";
        private const string XML_Forward1 = "Forward_1";
        private const string XML_Forward2 = "Forward_2";
        private const string XML_ForwardRecips = "Forward_Recips";
        private const string XML_BounceMsgSend = "BounceMsg_Send";
        private const string XML_BounceMsgSubjectPrefix = "BounceMsg_Subject";
        private const string XML_BounceMsgText = "BounceMsg_Text";
        private const string XML_DontDownload = "DontDownload";
        #endregion

        #region constants for ini file
        private const string SECTION_Rules = "Rules";
        private const string INIPARM_CheckInAllMimeTypes = "Check attachments for all MIME Types";
        private const string INIPARM_RejectedAsSpamSmtpErr = "Rejected as spam SMTP error code";
        private const string INIPARM_RejectedAsSpamSmtpResponse = "Rejected as spam SMTP response";
        private const string INIPARM_RejectedAsSpamSmtpErr2 = "Rejected as spam SMTP error code 2";
        private const string INIPARM_RejectedAsSpamSmtpResponse2 = "Rejected as spam SMTP response 2";
        /// <summary>
        /// Minimum length a rejection response text must have; m_FromFile zeroes the matching error
        /// code when the text is shorter.
        /// </summary>
        public const int SMTPERR_MinLength = 4;
        #endregion

        #region class data
        /// <summary>
        /// List formerly known as 'filters'
        /// </summary>
        private List<oclRule> mlistRules;
        /// <summary>
        /// Full path of the rules XML file, fixed at construction and used for every read and
        /// write.
        /// </summary>
        private string mstrXmlFile;

        // the one and only
        private oclConfig moConfig;
        private oclPop3Accounts moPop3Accounts;
        private oclRecipients moRecipients;
        
        /// <summary>
        /// Collects save errors; MToXml appends to it on each failed write instead of replacing it.
        /// </summary>
        private string mstrSaveErrMsg = string.Empty;
        /// <summary>
        /// Set by M_FromXML when any rule, enabled or not, has an attachment-filter element.
        /// </summary>
        private bool mfWeHaveAttCheck;

        #endregion

        #region constructor
        public oclRules(oclConfig oConfig, bool fLicenseAllowRules, 
            oclPop3Accounts oPop3Accounts, oclRecipients oRecipients)
        {
            // Only the path is set up here; no rules are read until M_FromXML is called.
            mstrXmlFile = Path.Combine(oConfig.PConfigFolder, XMLFILE_Root);
            moConfig = oConfig;

            moPop3Accounts = oPop3Accounts;
            moRecipients = oRecipients;
            // Loads the ini values and creates the spam-checker and virus-check objects; it does
            // not fill the rule list.
            MRefresh(fLicenseAllowRules);
        }

        public void MRefresh(bool fLicenseAllowRules)
        {
            // Reads the rules-section ini values first, so the SMTP reject settings are current
            // before the sub-objects refresh.
            m_FromFile();
            // On the first call the sub-objects are created; later calls refresh the existing
            // instances, so references other code holds to them stay valid.
            if (PSpamAssassin == null)
            {
                PSpamAssassin = new CSpamAssassin(moConfig, fLicenseAllowRules, moRecipients);/*// null the first time around ...*/
            }
            else
            {
                PSpamAssassin.MRefresh(fLicenseAllowRules);
            }

            if (PVirusCheck == null)
            {
                PVirusCheck = new oclVirusCheck(moConfig, fLicenseAllowRules, moRecipients);/*// null the first time around ...*/
            }
            else
            {
                PVirusCheck.MRefresh(fLicenseAllowRules);
            }
        }
        #endregion

        #region properties
        /// <summary>
        /// Direct access to the rule list; its order is the priority order the content-check
        /// methods use.
        /// </summary>
        public List<oclRule> PList
        {
            get { return mlistRules; }
            set { mlistRules = value; }
        }

        public oclRules.CSpamAssassin PSpamAssassin
        {
            get;
            set;
        }
        #endregion

        #region public methods
        //-----------------------------------------------------------------------------------------
        public oclVirusCheck PVirusCheck
        {
            get;
            set;
        }

        /// <summary>
        /// SEts the Pop3Account reference to null and disables the rules based on that pop3 account
        /// </summary>
        /// <param name="oPop3Account"></param>
        public void MSetPop3AccountRefToNull(oclPop3Account oPop3Account)
        {
            // Needs a filled rule list; with the list still null the foreach throws.
            foreach (oclRule oRule in mlistRules)
            {
                // Identity comparison: only rules holding this exact account object are affected,
                // not ones holding an equal-valued copy.
                if (ReferenceEquals(oRule.PThisPop3Account, oPop3Account))
                {
                    oRule.PThisPop3Account = null;
                    // The rule is switched off as well, so a rule that lost its account is not
                    // left enabled.
                    oRule.PfEnabled = false;
                }
            }
        }

        /// <summary>
        /// Sets Dest1 and Dest2 references to null and disables rules based on that recipient
        /// </summary>
        /// <param name="oRecipient"></param>
        public void MSetRecipientRefsToNull(oclRecipient oRecipient)
        {
            foreach (oclRule oRule in mlistRules)
            {
                if (ReferenceEquals(oRule.PDest1, oRecipient))
                {
                    oRule.PDest1 = null;
                    oRule.PfEnabled = false;
                }
                // Checked separately from Dest1, so a rule that uses the same recipient for both
                // destinations has both cleared.
                if (ReferenceEquals(oRule.PDest2, oRecipient))
                {
                    oRule.PDest2 = null;
                    oRule.PfEnabled = false;
                }
            }
        }

        public string PSaveErrMsg
        {
            get { return mstrSaveErrMsg; }
        }

        public bool PWeHaveAttCheck
        {
            get { return mfWeHaveAttCheck; }
        }

        /// <summary>
        /// Writes entire list to an xml file
        /// </summary>
        public bool MToXml()
        {
            // A fresh document is built each time, so the file always holds exactly the current
            // list.
            XmlDocument oXmlDoc = new XmlDocument();
            XmlNode oParentNode = oXmlDoc.CreateElement(XML_Root);
            oXmlDoc.AppendChild(oParentNode);

            foreach (oclRule oRule in mlistRules)
            {
                XmlNode oRuleNode = oXmlDoc.CreateElement(XML_Rule);

                XmlAttribute attr = oXmlDoc.CreateAttribute(XML_Attr_Name);
                attr.Value = oRule.PstrDisplayname;
                oRuleNode.Attributes.Append(attr);

                attr = oXmlDoc.CreateAttribute(XML_Attr_Enabled);
                // Boolean and enum values are stored as text through the config helpers, so
                // M_FromXML must read them back with the matching StringToBool and StringToInt.
                attr.Value = oclConfig.BoolToString(oRule.PfEnabled);
                oRuleNode.Attributes.Append(attr);

                attr = oXmlDoc.CreateAttribute(XML_Attr_Function);
                // The function is stored as its integer value, e.g. enum value 3 becomes "3";
                // M_FromXML casts it back with 0 as the default.
                attr.Value = ((int)(oRule.PFunction)).ToString();
                oRuleNode.Attributes.Append(attr);

                attr = oXmlDoc.CreateAttribute(XML_Attr_ErrFlag);
                attr.Value = oclConfig.BoolToString(oRule.PfSetErrorFlag);
                oRuleNode.Attributes.Append(attr);

                XmlNode oSubNode;
                // whether nonexistent or string array or semicolon-spearated file path/name, write it as one string
                if (oRule.ParrKWforSubject != null || (string.IsNullOrEmpty(oRule.PstrKWforSubjectFromFile) == false))
                {
                    oSubNode = oXmlDoc.CreateElement(XML_KW_MsgSubject);
                    // Either a list such as {"free","win"} becomes "free,win" (entries encoded),
                    // or a set file name wins and becomes "File:" plus the path.
                    oSubNode.InnerText = ArrayOrFilename(oRule.ParrKWforSubject, oRule.PstrKWforSubjectFromFile);
                    oRuleNode.AppendChild(oSubNode);
                }

                if (oRule.ParrKWforHtml != null || (string.IsNullOrEmpty(oRule.PstrKWforHtmlFromFile) == false))
                {
                    oSubNode = oXmlDoc.CreateElement(XML_KW_HTML);
                    oSubNode.InnerText = ArrayOrFilename(oRule.ParrKWforHtml, oRule.PstrKWforHtmlFromFile);
                    oRuleNode.AppendChild(oSubNode);
                }

                if (oRule.ParrMaskAttach != null || (string.IsNullOrEmpty(oRule.PstrMaskAttFromFile) == false))
                {
                    oSubNode = oXmlDoc.CreateElement(XML_MaskAtt);
                    oSubNode.InnerText = ArrayOrFilename(oRule.ParrMaskAttach, oRule.PstrMaskAttFromFile);
                    oRuleNode.AppendChild(oSubNode);
                }

                // The account is stored by key; on load it is looked up again with FindByKey among
                // the current accounts.
                if (oRule.PThisPop3Account != null)
                {
                    oSubNode = oXmlDoc.CreateElement(XML_ThisPop3Account);
                    oSubNode.InnerText = oRule.PThisPop3Account.PstrKey;
                    oRuleNode.AppendChild(oSubNode);
                }

                if (oRule.ParrMailFrom != null || (string.IsNullOrEmpty(oRule.PstrMailFromFromFile) == false))
                {
                    oSubNode = oXmlDoc.CreateElement(XML_FilterMailFrom);
                    oSubNode.InnerText = ArrayOrFilename(oRule.ParrMailFrom, oRule.PstrMailFromFromFile);
                    oRuleNode.AppendChild(oSubNode);
                }

                if (string.IsNullOrEmpty(oRule.PstrHeaderName) == false)
                {
                    oSubNode = oXmlDoc.CreateElement(XML_HeaderCheck);
                        attr = oXmlDoc.CreateAttribute(XML_Attr_Header_Name);
                        attr.Value = oRule.PstrHeaderName;
                        oSubNode.Attributes.Append(attr);
                        attr = oXmlDoc.CreateAttribute(XML_Attr_Header_Type);
                        // Header type and search mode are stored as their integer values, like the
                        // rule function.
                        attr.Value = ((int)oRule.PHeaderType).ToString();
                        oSubNode.Attributes.Append(attr);

                        attr = oXmlDoc.CreateAttribute(XML_Attr_Header_Value1);
                        attr.Value = oRule.PstrHeaderValue1;
                        oSubNode.Attributes.Append(attr);
                        attr = oXmlDoc.CreateAttribute(XML_Attr_Header_Value2);
                        attr.Value = oRule.PstrHeaderValue2;
                        oSubNode.Attributes.Append(attr);
                        attr = oXmlDoc.CreateAttribute(XML_Attr_Header_Search);
                        attr.Value = ((int)oRule.PHeaderSearch).ToString();
                        oSubNode.Attributes.Append(attr);

                        oSubNode.InnerText = ArrayOrFilename(oRule.ParrMailFrom, oRule.PstrMailFromFromFile);
                    oRuleNode.AppendChild(oSubNode);
                }

                if (oRule.PDest1 != null)
                {
                    oSubNode = oXmlDoc.CreateElement(XML_Forward1);
                    oSubNode.InnerText = SetSmtpFromRecip(oRule.PDest1, oRule.PWhatToSendDest1);
                    oRuleNode.AppendChild(oSubNode);
                }
                if (oRule.PDest2 != null)
                {
                    oSubNode = oXmlDoc.CreateElement(XML_Forward2);
                    oSubNode.InnerText = SetSmtpFromRecip(oRule.PDest2, oRule.PWhatToSendDest2);
                    oRuleNode.AppendChild(oSubNode);
                }

                // Always written, even when forwarding is off, as "flag,number" so
                // ParseForRecipient finds two parts.
                oSubNode = oXmlDoc.CreateElement(XML_ForwardRecips);
                oSubNode.InnerText = oclConfig.BoolToString(oRule.PfForwardToRecips) 
                    + "," + ((int)(oRule.PWhatToSendRecips)).ToString();
                oRuleNode.AppendChild(oSubNode);

                // Written only when true; when the element is absent M_FromXML leaves the property
                // as the new rule object holds it.
                if (oRule.PfDontDownload)
                {
                    oSubNode = oXmlDoc.CreateElement(XML_DontDownload);
                    oSubNode.InnerText = oclConfig.BoolToString(oRule.PfDontDownload);
                    oRuleNode.AppendChild(oSubNode);
                }
                if (oRule.PfSendBounceMsg)
                {
                    oSubNode = oXmlDoc.CreateElement(XML_BounceMsgSend);
                    oSubNode.InnerText = oclConfig.BoolToString(oRule.PfSendBounceMsg);
                    oRuleNode.AppendChild(oSubNode);
                }
                if (string.IsNullOrEmpty(oRule.PstrBounceMsgSubjectPrefix) == false)
                {
                    oSubNode = oXmlDoc.CreateElement(XML_BounceMsgSubjectPrefix);
                    oSubNode.InnerText = oRule.PstrBounceMsgSubjectPrefix;
                    oRuleNode.AppendChild(oSubNode);
                }
                if (string.IsNullOrEmpty(oRule.PstrBounceMsg) == false)
                {
                    oSubNode = oXmlDoc.CreateElement(XML_BounceMsgText);
                    // A newline is put in front of the encoded text; M_FromXML strips this leading
                    // newline again when reading.
                    oSubNode.InnerText = Environment.NewLine + oclConfig.XML_Encode(oRule.PstrBounceMsg, /*fBig = */false, /*fTab2=*/true);
                    oRuleNode.AppendChild(oSubNode);
                }

                // Rules are appended in list order, so the file keeps the priority order.
                oParentNode.AppendChild(oRuleNode);
            } // end foreach

            try
            {
                // The file is overwritten (append false) in UTF-8.
                using (StreamWriter sw = new StreamWriter(mstrXmlFile, false, System.Text.Encoding.UTF8))
                {
                    oXmlDoc.Save(sw);
                    // Returning inside the using block still disposes the writer, which flushes
                    // it; any exception there is caught below.
                    return true;
                }
            }
            catch (Exception ex)
            {
                // The file name only, not the full path, goes into the message.
                mstrSaveErrMsg += string.Format("Error writing Rules to XML file ({0}): {1}", Path.GetFileName(mstrXmlFile), ex.Message);
                return false;
            }
        } // end MToXml

        /// <summary>
        /// Reads the list back from the xml file written by MToXml. A missing file gives an empty
        /// list. With fCheckProperInstall the list files of the enabled rules are checked too.
        /// </summary>
        public bool M_FromXML(out string strErrMsg, bool fCheckProperInstall)
        {
            strErrMsg = string.Empty;
            // The list and the attachment flag are reset before the file is checked, so a missing
            // file leaves an empty list and reports success.
            mlistRules = new List<oclRule>();
            mfWeHaveAttCheck = false;
            if (!File.Exists(mstrXmlFile))
                return true;
            try
            {
                XmlDocument oXmlDoc = new XmlDocument();
                oXmlDoc.Load(mstrXmlFile);
                // Only direct Rule children of the root element are read; other elements are
                // ignored.
                foreach (XmlNode oRuleNode in oXmlDoc.DocumentElement.SelectNodes(XML_Rule))
                {
                    oclRule oRule = new oclRule(moConfig);
                    oRule.PstrDisplayname = GetAttr(oRuleNode, XML_Attr_Name);
                    oRule.PfEnabled = oclConfig.StringToBool(GetAttr(oRuleNode, XML_Attr_Enabled));
                    // A missing or non-numeric Function attribute gives 0.
                    oRule.PFunction = (oclRule.RuleFunction)oclConfig.StringToInt(GetAttr(oRuleNode, XML_Attr_Function), 0);
                    oRule.PfSetErrorFlag = oclConfig.StringToBool(GetAttr(oRuleNode, XML_Attr_ErrFlag));
                    // Set explicitly so that a rule without a Forward_Recips element does not
                    // forward to recipients.
                    oRule.PfForwardToRecips = false;
                    foreach (XmlNode oSubNode in oRuleNode.ChildNodes)
                    {
                        string strVal = oSubNode.InnerText;
                        string strFileName;
                        oclRule.WhatToSend what;
                        // Element names that match no case are skipped without error.
                        switch (oSubNode.Name)
                        {
                            case XML_KW_MsgSubject:
                                oRule.ParrKWforSubject = GetFileOrArrayFromVal(strVal, out strFileName);
                                // The file name is kept only when the text had the "File:" prefix;
                                // in that case the array is null.
                                if (strFileName.Length > 0) oRule.PstrKWforSubjectFromFile = strFileName;
                                break;
                            case XML_KW_HTML:
                                oRule.ParrKWforHtml = GetFileOrArrayFromVal(strVal, out strFileName);
                                if (strFileName.Length > 0) oRule.PstrKWforHtmlFromFile = strFileName;
                                break;
                            case XML_MaskAtt:
                                oRule.ParrMaskAttach = GetFileOrArrayFromVal(strVal, out strFileName);
                                if (strFileName.Length > 0) oRule.PstrMaskAttFromFile = strFileName;
                                // The flag follows the element's presence alone, even when the
                                // list is empty or the rule is disabled.
                                mfWeHaveAttCheck = true;
                                break;
                            case XML_ThisPop3Account:
                                // Finds the account by the key MToXml wrote.
                                oRule.PThisPop3Account = moPop3Accounts.FindByKey(strVal);
                                break;
                            case XML_FilterMailFrom:
                                oRule.ParrMailFrom = GetFileOrArrayFromVal(strVal, out strFileName);
                                if (strFileName.Length > 0) oRule.PstrMailFromFromFile = strFileName;
                                break;
                            case XML_HeaderCheck:
                                oRule.PstrHeaderName = GetAttr(oSubNode, XML_Attr_Header_Name);
                                oRule.PHeaderType = (oclRule.HeaderType)oclConfig.StringToInt(GetAttr(oSubNode, XML_Attr_Header_Type), 0);
                                oRule.PstrHeaderValue1 = GetAttr(oSubNode, XML_Attr_Header_Value1);
                                oRule.PstrHeaderValue2 = GetAttr(oSubNode, XML_Attr_Header_Value2);
                                oRule.PHeaderSearch = (oclRule.HeaderSearch)oclConfig.StringToInt(GetAttr(oSubNode, XML_Attr_Header_Search), 0);
                                break;
                            case XML_Forward1:
                                // The send mode comes back through the out parameter and is stored
                                // even when no recipient is found.
                                oRule.PDest1 = GetRecipFromSmtp(strVal, out what, moRecipients);
                                oRule.PWhatToSendDest1 = what;
                                break;
                            case XML_Forward2:
                                oRule.PDest2 = GetRecipFromSmtp(strVal, out what, moRecipients);
                                oRule.PWhatToSendDest2 = what;
                                break;
                            case XML_ForwardRecips:
                                ParseForRecipient(oRule, strVal);
                                break;
                            case XML_DontDownload:
                                oRule.PfDontDownload = oclConfig.StringToBool(strVal);
                                break;
                            case XML_BounceMsgSend:
                                oRule.PfSendBounceMsg = oclConfig.StringToBool(strVal);
                                break;
                            case XML_BounceMsgSubjectPrefix:
                                oRule.PstrBounceMsgSubjectPrefix = strVal;
                                break;
                            case XML_BounceMsgText:
                                // The xml reader keeps line ends as LF; they become CRLF (mail text) and
                                // the leading newline written by MToXml is dropped.
                                strVal = strVal.Replace("\r\n", "\n").Replace("\n", "\r\n");
                                if (strVal.StartsWith("\r\n"))
                                    strVal = strVal.Substring(2);
                                oRule.PstrBounceMsg = oclConfig.XML_Encode(strVal, false, false);
                                break;
                        }
                    }
                    // A rule is added only after all its children are read, so if a later rule
                    // throws, the list keeps the rules read before it.
                    mlistRules.Add(oRule);
                }
            }
            catch (Exception ex)
            {
                // A read failure returns here, before the file-list check runs.
                strErrMsg = string.Format("Error reading Rules from XML file ({0}): {1}", Path.GetFileName(mstrXmlFile), ex.Message);
                return false;
            }
            List<string> arrErrs;
            // M_UpdFileDataAndCheck returns a null error list on success, so the Join runs only on
            // the failure path.
            if (fCheckProperInstall && !M_UpdFileDataAndCheck(out arrErrs))
                strErrMsg = string.Join("; ", arrErrs.ToArray());
            // Success means no error text at all: no read error and, when checked, no file-list
            // error.
            return string.IsNullOrEmpty(strErrMsg);
        } // end M_FromXML

        /// <summary>
        /// A missing attribute gives an empty string rather than null, so the callers can parse it
        /// directly.
        /// </summary>
        private static string GetAttr(XmlNode oNode, string strName)
        {
            XmlAttribute attr = oNode.Attributes[strName];
            return attr == null ? string.Empty : attr.Value;
        }

        #endregion

        #region private methods
        //------------------------------------------------------------------------
        //------------------------------------------------------------------------
        private static void ParseForRecipient(oclRule currRule, string strVal)
        {
            oclRule.WhatToSend what;
            // Empty pieces are dropped, so "1,,0" still gives two parts.
            string[] arr = strVal.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            // Both parts are needed and the second must be a known send mode, e.g. "true,2" gives
            // forwarding with PlainMsg.
            if (arr != null && arr.Length == 2 && ParseWhatToSend(arr[1], out what))
            {
                currRule.PfForwardToRecips = oclConfig.StringToBool(arr[0]);
                currRule.PWhatToSendRecips = what;
            }
            else
            {
                // On malformed text only forwarding is switched off; PWhatToSendRecips keeps the
                // value it had.
                currRule.PfForwardToRecips = false;
            }
        } // end ParseForRecipient

        private static string SetSmtpFromRecip(oclRecipient oRecip, oclRule.WhatToSend what)
        {
            if (oRecip == null)
            {
                return string.Empty;
            }
            // Builds the "address,number" form that GetRecipFromSmtp reads.
            return oRecip.PSmtpAddress + "," + ((int)what).ToString();
        }
        
        public static oclRecipient GetRecipFromSmtp(string strVal, out oclRule.WhatToSend what, oclRecipients oRecipients)
        {
            // Default send mode in case the number in the second part cannot be parsed.
            what = oclRule.WhatToSend.NotifyAndHdrs;
            string[] arr = strVal.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            if (arr == null || arr.Length != 2)
            {
                what = oclRule.WhatToSend.PlainMsg; // in case of old-style
                return null;
            }
            if (ParseWhatToSend(arr[1], out what))
            {
                // The recipient is looked up by address among the current recipients.
                return oRecipients.FindBySmtpAddress(arr[0]);
            }
            return null;
        } // end GetRecipFromSmtp

        /// <summary>
        /// Maps the stored numbers 0, 1 and 2 to NotifyAndMsg, NotifyAndHdrs and PlainMsg; any
        /// other number, or text that is not a number, returns false.
        /// </summary>
        private static bool ParseWhatToSend(string strVal, out oclRule.WhatToSend what)
        {
            what = oclRule.WhatToSend.NotifyAndHdrs;
            int iVal;
            if (int.TryParse(strVal, out iVal))
            {
                switch (iVal)
                {
                    case 1:
                        what = oclRule.WhatToSend.NotifyAndHdrs;
                        return true;
                    case 0:
                        what = oclRule.WhatToSend.NotifyAndMsg;
                        return true;
                    case 2:
                        what = oclRule.WhatToSend.PlainMsg;
                        return true;
                    default:
                        break;
                }
                return false;
            }

            return false;
        }

        /// <summary>
        /// Turns one stored list element into either a file name, returned through the out
        /// parameter, or an array of entries.
        /// </summary>
        private static string[] GetFileOrArrayFromVal(string strVal, out string strFileName)
        {
            strFileName = string.Empty;
            // Null, empty or whitespace-only text gives a null array and an empty file name.
            if (string.IsNullOrEmpty(strVal) == false && strVal.Trim().Length > 0)
            {
                // The prefix check is case-sensitive, so "file:" is treated as a list entry.
                if (strVal.StartsWith(URL_File))
                {
                    strFileName = strVal.Substring(URL_File.Length);
                    return null;
                }
                else
                {
                    return GetArrayFromVal(strVal);
                }
            }
            return null;
        }

        /// <summary>
        /// Splits on commas, trims each entry and encodes it with the last flag false;
        /// ArrayOrFilename encodes with that flag true when writing.
        /// </summary>
        private static string[] GetArrayFromVal(string strVal)
        {
            if (string.IsNullOrEmpty(strVal))
            {
                return null;
            }
            // Only truly empty pieces are dropped before trimming: "a,,b" gives 2 entries, but "a,
            // ,b" gives 3 with an empty middle one.
            string[] arr = strVal.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            for (int n = 0; n < arr.Length; n++)
            {
                arr[n] = arr[n].Trim();
                arr[n] = oclConfig.XML_Encode(arr[n], true, false);
            }
            return arr;
        }

        /// <summary>
        /// The file name takes precedence over the array; with neither set the result is an empty
        /// string.
        /// </summary>
        private static string ArrayOrFilename(string[] arrKW, string strFile)
        {
            if (string.IsNullOrEmpty(strFile))
            {
                if (arrKW == null)
                {
                    return string.Empty;
                }
                // Encodes a copy, so the caller's array is left unchanged.
                string[] arrT = new string[arrKW.Length];
                arrKW.CopyTo(arrT, 0);
                for (int n = 0; n < arrT.Length; n++)
                {
                    arrT[n] = oclConfig.XML_Encode(arrT[n], true, true);
                }
                return string.Join(','.ToString(), arrT);
            }
            else
            {
                return URL_File + strFile;
            }
        }

        /// <summary>
        /// Reports file-list errors only for enabled rules, one message per list type that has
        /// errors, each naming the rule.
        /// </summary>
        public bool M_UpdFileDataAndCheck(out List<string> arrErrs)
        {
            arrErrs = new List<string>();
            foreach (oclRule oRule in mlistRules)
            {
                if (string.IsNullOrEmpty(oRule.PstrMailFromFromFile) == false)
                {
                    oRule.PstrMailFromFromFile = oRule.PstrMailFromFromFile;
                }
                if (string.IsNullOrEmpty(oRule.PstrKWforSubjectFromFile) == false)
                {
                    oRule.PstrKWforSubjectFromFile = oRule.PstrKWforSubjectFromFile;
                }
                if (string.IsNullOrEmpty(oRule.PstrKWforHtmlFromFile) == false)
                {
                    oRule.PstrKWforHtmlFromFile = oRule.PstrKWforHtmlFromFile;
                }
                if (string.IsNullOrEmpty(oRule.PstrMaskAttFromFile) == false)
                {
                    oRule.PstrMaskAttFromFile = oRule.PstrMaskAttFromFile;
                }

                if (oRule.PfEnabled)
                {
                    if (string.IsNullOrEmpty(oRule.PstrMailFromFileHasErrs) == false)
                    {
                        arrErrs.Add(string.Format("in Rule '{0}', Sender's address masks, {1}",
                            oRule.PstrDisplayname, oRule.PstrMailFromFileHasErrs));
                    }
                    if (string.IsNullOrEmpty(oRule.PstrKWforSubjectFileHasErrs) == false)
                    {
                        arrErrs.Add(string.Format("in Rule '{0}', Keywords for message subject, {1}",
                            oRule.PstrDisplayname, oRule.PstrKWforSubjectFileHasErrs));
                    }
                    if (string.IsNullOrEmpty(oRule.PstrKWforHtmlFileHasErrs) == false)
                    {
                        arrErrs.Add(string.Format("in Rule '{0}', Keywords for HTML text, {1}",
                            oRule.PstrDisplayname, oRule.PstrKWforHtmlFileHasErrs));
                    }
                    if (string.IsNullOrEmpty(oRule.PstrMaskAttFileHasErrs) == false)
                    {
                        arrErrs.Add(string.Format("in Rule '{0}', Attachment file name masks, {1}",
                            oRule.PstrDisplayname, oRule.PstrMaskAttFileHasErrs));
                    }
                }
            }
            // On success the list is set to null, not left empty, so callers must test the return
            // value before using it.
            if (arrErrs.Count == 0)
            {
                arrErrs = null;
                return true;
            }
            return false;
        }
        #endregion

        /// <summary>
        /// Read from the ini file by m_FromFile and passed to every rule's content check.
        /// </summary>
        public bool PCheckInAllMimeTypes
        {
            get;
            set;
        }

        #region reject as spam Smtp response
        /// <summary>
        /// 0 marks a code that was out of range or whose response text was too short.
        /// </summary>
        public int P_RejectedAsSpamSmtpErr
        {
            get;
            set;
        }
        public string P_RejectedAsSpamSmtpResponse
        {
            get;
            set;
        }
        public int P_RejectedAsSpamSmtpErr2
        {
            get;
            set;
        }
        public string P_RejectedAsSpamSmtpResponse2
        {
            get;
            set;
        }
        #endregion

        #region org-wide attachment restrictions
        /// <summary>
        /// Label text taken from the resources.
        /// </summary>
        public string P_LabelLeftOrgList
        {
            get { return Resources.LEFT_ORG_LIST; }
        }
        #endregion

        #region migrated methods
        /// <summary>
        /// Reads the rules-section values, falling back to the defaults 550 and 554 for the two
        /// error codes.
        /// </summary>
        private void m_FromFile()
        {
            oclIniReader ini = new oclIniReader(moConfig.ConfigIniFile);

            PCheckInAllMimeTypes = ini.ReadCreateBoolean(SECTION_Rules, INIPARM_CheckInAllMimeTypes, true);

            P_RejectedAsSpamSmtpErr = ini.ReadCreateInteger(SECTION_Rules, INIPARM_RejectedAsSpamSmtpErr, 550);
            // Codes outside 500–599 are zeroed, e.g. 450 becomes 0.
            if (P_RejectedAsSpamSmtpErr < 500 || P_RejectedAsSpamSmtpErr > 599)
            {
                P_RejectedAsSpamSmtpErr = 0;
            }
            P_RejectedAsSpamSmtpResponse = ini.ReadCreateString(SECTION_Rules, INIPARM_RejectedAsSpamSmtpResponse, string.Empty);
            // A short response also zeroes its code, e.g. a response "Go" of 2 characters sets the
            // code to 0 even when it was 550.
            if (P_RejectedAsSpamSmtpResponse.Length < SMTPERR_MinLength)
            {
                P_RejectedAsSpamSmtpErr = 0;
            }
            // Same rules for the second code and response pair.
            P_RejectedAsSpamSmtpErr2 = ini.ReadCreateInteger(SECTION_Rules, INIPARM_RejectedAsSpamSmtpErr2, 554);
            if (P_RejectedAsSpamSmtpErr2 < 500 || P_RejectedAsSpamSmtpErr2 > 599)
            {
                P_RejectedAsSpamSmtpErr2 = 0;
            }
            P_RejectedAsSpamSmtpResponse2 = ini.ReadCreateString(SECTION_Rules, INIPARM_RejectedAsSpamSmtpResponse2, string.Empty);
            if (P_RejectedAsSpamSmtpResponse2.Length < SMTPERR_MinLength)
            {
                P_RejectedAsSpamSmtpErr2 = 0;
            }
        }

        /// <summary>
        /// Writes the four reject settings; PCheckInAllMimeTypes is not written here.
        /// </summary>
        public bool M_ToFileMailSrvAntiSpam()
        {
            bool fRetVal = true;
            oclIniReader ini = new oclIniReader(moConfig.ConfigIniFile);
            
            // With &= all four writes are still attempted, and the result is false if any one
            // fails.
            fRetVal &= ini.Write(SECTION_Rules, INIPARM_RejectedAsSpamSmtpErr, P_RejectedAsSpamSmtpErr);
            fRetVal &= ini.Write(SECTION_Rules, INIPARM_RejectedAsSpamSmtpResponse, P_RejectedAsSpamSmtpResponse);
            fRetVal &= ini.Write(SECTION_Rules, INIPARM_RejectedAsSpamSmtpErr2, P_RejectedAsSpamSmtpErr2);
            fRetVal &= ini.Write(SECTION_Rules, INIPARM_RejectedAsSpamSmtpResponse2, P_RejectedAsSpamSmtpResponse2);

            return fRetVal;
        }

        /// <summary>
        /// Checks the rules in list order with the full message (header-only flag false) and stops
        /// at the first match.
        /// </summary>
        public bool M_ContentCheckWithPriority(string strCleanSubject, RenroLin.oclVBPop3AccountRebex oPop3WithMsg,
            oclPop3Account oPop3Account,
            out oclRule oActiveRule, out string strReason)
        {
            bool fRetVal = false;
            oActiveRule = null;
            strReason = string.Empty;
            // Assumes a filled rule list; list position is the priority.
            for (int n = 0; n < mlistRules.Count; n++)
            {
                oclRule oRule = mlistRules[n];
                // strReason is passed by reference to each rule in turn.
                fRetVal = oRule.M_ContentCheck(strCleanSubject, oPop3WithMsg, false, oPop3Account, 
                    ref strReason, PCheckInAllMimeTypes);
                if (fRetVal)
                {
                    oActiveRule = oRule;
                    break;
                }
            }
            if (fRetVal) // we have an active rule
            {
                // The matching rule's name, indented by two spaces, is put in front of the reason
                // text.
                strReason = string.Format("  {0}\r\n",
                    oActiveRule.PstrDisplayname) + strReason;
            }
            return fRetVal;
        }

        /// <summary>
        /// Runs the rules against either only the headers or the whole message, choosing per rule
        /// which pass may run it.
        /// </summary>
        public bool M_ContentCheck(bool fHaveOnlyMsgHeaders, string strCleanSubject, RenroLin.oclVBPop3AccountRebex oPop3WithMsg,
            oclPop3Account oPop3Account,
            out oclRule oActiveRule, out string strReason)
        {
            // True when the account does not support TOP; then every rule is checked in whatever
            // pass this call is.
            bool fWeCanDoTop = oPop3Account.PfTopSupported == false ? true : false;
            bool fCanDoAppropriateSection;
            if (fWeCanDoTop)
            {
                fCanDoAppropriateSection = true;
            }
            else
            {
                // With TOP supported, the header pass checks only header-only rules; the full pass
                // sets this per rule below.
                fCanDoAppropriateSection = fHaveOnlyMsgHeaders;
            }
            bool fRetVal = false;
            strReason = string.Empty;
            oActiveRule = null;
            for (int n = 0; n < mlistRules.Count; n++)
            {
                oclRule oRule = mlistRules[n];

                if (fWeCanDoTop == false)
                {
                    if (fHaveOnlyMsgHeaders)
                    {
                        if (oRule.PWorksOnMsgHeadersOnly == false)
                        {
                            // A rule that needs more than the headers is skipped in this pass;
                            // the full-message pass runs it. Later header-only rules are still
                            // checked here.
                            continue;  // we have only the headers and the rule doesn't work on them
                        }
                    }
                    else
                    {
                        // In the full pass only rules that need more than the headers run, so each
                        // rule is checked in exactly one of the two passes. Example: rule A works
                        // on headers only and rule B does not; the header pass checks A, the full
                        // pass checks B.
                        fCanDoAppropriateSection = oRule.PWorksOnMsgHeadersOnly == false;
                    }
                }

                if (fCanDoAppropriateSection)
                {
                    // The header-only flag is passed on so the rule knows how much of the message
                    // it has.
                    fRetVal = oRule.M_ContentCheck(strCleanSubject, oPop3WithMsg, fHaveOnlyMsgHeaders, oPop3Account, 
                        ref strReason, PCheckInAllMimeTypes);
                    if (fRetVal)
                    {
                        oActiveRule = oRule;
                        break;
                    }
                }
            }
            // Here the name is followed by a blank line, unlike in M_ContentCheckWithPriority.
            if (fRetVal && oActiveRule != null) // we have an active rule
            {
                strReason = string.Format("  {0}\r\n\r\n",
                    oActiveRule.PstrDisplayname) + strReason;
            }
            return fRetVal;
        }

        /// <summary>
        /// True if any rule, enabled or not, is tied to a POP3 account.
        /// </summary>
        public bool P_fWeHavePop3AccountSelectiveRules
        {
            get
            {
                foreach (oclRule rule in this.mlistRules)
                {
                    if (rule.PThisPop3Account != null)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        #region inner class CSpamAssassin
        /// <summary>
        /// Holds the spam-checker settings from the SpamAssassin ini section and decides per
        /// account and message size whether a message is checked.
        /// </summary>
        public class CSpamAssassin
        {
            #region constants
            /// <summary>
            /// Public names used elsewhere: a tag string, the command file name and a log file
            /// pattern whose {0} placeholder is filled by the caller.
            /// </summary>
            public const string SPAMASS_Tag = "spam-a";
            public const string CMDFILE_SpamAssassin = "sa.cmd";
            private const string INISECTION_SpamAssassin = "SpamAssassin";
            private const string INIPARM_UseSpamAssassin = "Use";
            private const string INIPARM_SpamFwd = "Fwd Spam";
            private const string INIPARM_HiSpamLevel = "Special handling HiLevel";
            private const string INIPARM_HiSpamFwd = "Fwd HiLevel Spam";
            private const string INIPARM_SpamAssassinSizeLimit = "Upper size limit (kB)";

            public const string SPAMASS_Logfile = "PmgSpamA{0}.log";
            /// <summary>
            /// Default size limit, used only when the checker is set to Never; otherwise the
            /// default is 0, which means no limit.
            /// </summary>
            public const int DEFAULT_SpamAssassinSizeLimit_kB = 100;

            /// <summary>
            /// Stored in the ini file as 0, 1 or 2; m_FromFile resets any other number to Never.
            /// </summary>
            public enum SPAMASS_Use
            {
                Never,
                WhenTagged,
                Always
            } ;

            /// <summary>
            /// Forwarding mode; To also needs a recipient address after a comma in the ini value.
            /// </summary>
            public enum SPAMASS_Fwd
            {
                Never,
                Normal,
                To
            } ;

            public enum SPAMASS_Log
            {
                SPAMASS_LogNever
            } ;

            /// <summary>
            /// Marker level meaning no special forwarding of high-level spam; PHiSpamFwdSpecial is
            /// false whenever the level equals it.
            /// </summary>
            public const int FLAG_HiSpamFwdDont = 9999;
            #endregion

            // the one and only            
            private oclConfig moConfig;
            /// <summary>
            /// Kept from the last MRefresh; it limits both reading and writing of the settings.
            /// </summary>
            private bool mfLicenseAllowRules;
            private oclRecipients moRecipients;

            public CSpamAssassin(oclConfig oConfig, bool fLicenseAllowRules,
                oclRecipients oRecipients)
            {
                moConfig = oConfig;
                moRecipients = oRecipients;
                MRefresh(fLicenseAllowRules);
            }

            /// <summary>
            /// The license flag must be stored before m_FromFile, which reads it.
            /// </summary>
            public void MRefresh(bool fLicenseAllowRules)
            {
                mfLicenseAllowRules = fLicenseAllowRules;
                m_FromFile();
            }

            public SPAMASS_Use PUseSpamAssassin
            {
                get;
                set;
            }

            public SPAMASS_Log PIncludeLogSpamAssassin
            {
                get;
                set;
            }

            public SPAMASS_Fwd PSpamFwd
            {
                get;
                set;
            }
            
            public oclRecipient PSpamFwdToRecip
            {
                get;
                set;
            }

            public bool PHiSpamFwdSpecial
            {
                get;
                set;
            }

            public int PHiSpamLevel
            {
                get;
                set;
            }

            public SPAMASS_Fwd PHiSpamFwd
            {
                get;
                set;
            }
            
            public oclRecipient PHiSpamFwdToRecip
            {
                get;
                set;
            }

            /// <summary>
            /// In kB
            /// </summary>
            public int PSizeLimit_kB
            {
                get;
                set;
            }

            /// <summary>
            /// Problem texts are appended with +=; the first append on a null value works because
            /// string concatenation treats null as empty.
            /// </summary>
            public string PConfigProblem
            {
                get;
                set;
            }

            private void m_FromFile()
            {
                oclIniReader ini = new oclIniReader(moConfig.ConfigIniFile);
                string[] arrIni;
                int iVal;
                SPAMASS_Use su;
                // Without the license the checker is always Never, whatever the ini file says.
                if (mfLicenseAllowRules)
                {
                    PUseSpamAssassin = (SPAMASS_Use)ini.ReadInteger(INISECTION_SpamAssassin, INIPARM_UseSpamAssassin, (int)SPAMASS_Use.Never);
                    su = PUseSpamAssassin;
                    // Range check against the first and last enum values, e.g. a stored 5 becomes
                    // Never.
                    if ((int)su < (int)SPAMASS_Use.Never || (int)su > (int)SPAMASS_Use.Always)
                    {
                        PUseSpamAssassin = SPAMASS_Use.Never;
                    }
                }
                else
                {
                    PUseSpamAssassin = SPAMASS_Use.Never;
                }

                arrIni = ini.ReadString(INISECTION_SpamAssassin, INIPARM_SpamFwd, ((int)SPAMASS_Fwd.Normal).ToString())
                    .Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                if (int.TryParse(arrIni[0].Trim(), out iVal))
                {
                    PSpamFwd = (SPAMASS_Fwd)iVal;
                    switch (PSpamFwd)
                    {
                        case SPAMASS_Fwd.Never:
                        case SPAMASS_Fwd.Normal:
                            break;
                        case SPAMASS_Fwd.To:
                            // To without an address, or with an address that matches no recipient,
                            // falls back to Normal; only the unmatched address is reported.
                            if (arrIni.Length >= 2 && string.IsNullOrEmpty(arrIni[1]) == false)
                            {
                                PSpamFwdToRecip = moRecipients.FindBySmtpAddress(arrIni[1].Trim());
                                if (PSpamFwdToRecip == null)
                                {
                                    PConfigProblem += string.Format(Resources.SPAM_RecipProblemSpam, arrIni[1].Trim());
                                    PSpamFwd = SPAMASS_Fwd.Normal;
                                }
                            }
                            else
                            {
                                PSpamFwd = SPAMASS_Fwd.Normal;
                            }
                            break;
                        // An unknown number, e.g. 7, also falls back to Normal.
                        default:
                            PSpamFwd = SPAMASS_Fwd.Normal;
                            break;
                    }
                }
                // The default size limit depends on the mode just read: 100 kB when the checker is
                // Never, otherwise 0.
                PSizeLimit_kB = ini.ReadInteger(INISECTION_SpamAssassin, INIPARM_SpamAssassinSizeLimit,
                    PUseSpamAssassin == SPAMASS_Use.Never ? DEFAULT_SpamAssassinSizeLimit_kB : 0);

                PHiSpamLevel = ini.ReadInteger(INISECTION_SpamAssassin, INIPARM_HiSpamLevel, FLAG_HiSpamFwdDont);

                // High-level forwarding has a different fallback: any failure gives Never and
                // resets the level to the marker.
                arrIni = ini.ReadString(INISECTION_SpamAssassin, INIPARM_HiSpamFwd, ((int)SPAMASS_Fwd.Normal).ToString())
                    .Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                if (int.TryParse(arrIni[0].Trim(), out iVal))
                {
                    PHiSpamFwd = (SPAMASS_Fwd)iVal;
                    switch (PHiSpamFwd)
                    {
                        case SPAMASS_Fwd.Never:
                            break;
                        case SPAMASS_Fwd.To:
                            if (arrIni.Length >= 2 && string.IsNullOrEmpty(arrIni[1]) == false)
                            {
                                PHiSpamFwdToRecip = moRecipients.FindBySmtpAddress(arrIni[1].Trim());
                                if (PHiSpamFwdToRecip == null)
                                {
                                    PHiSpamFwd = SPAMASS_Fwd.Never;
                                    PHiSpamLevel = FLAG_HiSpamFwdDont;
                                    PConfigProblem += string.Format(Resources.SPAM_RecipProblemHiLevel, arrIni[1].Trim());
                                }
                            }
                            else
                            {
                                PHiSpamFwd = SPAMASS_Fwd.Never;
                                PHiSpamLevel = FLAG_HiSpamFwdDont;
                            }
                            break;
                        // Normal is not accepted here; it goes to the default branch and turns
                        // high-level forwarding off.
                        default:
                            PHiSpamFwd = SPAMASS_Fwd.Never;
                            PHiSpamLevel = FLAG_HiSpamFwdDont;
                            break;
                    }
                }

                // Derived from the final level, so every fallback above also clears the
                // special-handling flag.
                PHiSpamFwdSpecial = PHiSpamLevel != FLAG_HiSpamFwdDont;
            } // end m_FromFile

            public void M_ToFile()
            {
                oclIniReader ini = new oclIniReader(moConfig.ConfigIniFile);

                // The use mode is written even without the license, and nothing else is then
                // written.
                ini.Write(INISECTION_SpamAssassin, INIPARM_UseSpamAssassin, (int)PUseSpamAssassin);
                if (mfLicenseAllowRules == false)
                {
                    return;
                }
                // Without a recipient only the mode number is written; with one the "mode,address"
                // form m_FromFile reads.
                if (PSpamFwdToRecip == null)
                {
                    ini.Write(INISECTION_SpamAssassin, INIPARM_SpamFwd, (int)PSpamFwd);
                }
                else
                {
                    ini.Write(INISECTION_SpamAssassin, INIPARM_SpamFwd, ((int)PSpamFwd).ToString() + ',' + PSpamFwdToRecip.PSmtpAddress);
                }

                if (PHiSpamFwdToRecip == null)
                {
                    ini.Write(INISECTION_SpamAssassin, INIPARM_HiSpamFwd, (int)PHiSpamFwd);
                }
                else
                {
                    ini.Write(INISECTION_SpamAssassin, INIPARM_HiSpamFwd, ((int)PHiSpamFwd).ToString() + ',' + PHiSpamFwdToRecip.PSmtpAddress);
                }

                ini.Write(INISECTION_SpamAssassin, INIPARM_SpamAssassinSizeLimit, PSizeLimit_kB);
                // When special handling is off the marker level is stored, so the next read also
                // yields off.
                ini.Write(INISECTION_SpamAssassin, INIPARM_HiSpamLevel, PHiSpamFwdSpecial ? PHiSpamLevel : FLAG_HiSpamFwdDont);
                ini.Write(INISECTION_SpamAssassin, INIPARM_SpamAssassinSizeLimit, PSizeLimit_kB);
            }

            private bool M_UseForThisAccount(oclPop3Account oPop3Account)
            {
                bool fIn;
                switch (PUseSpamAssassin)
                {
                    case SPAMASS_Use.Never:
                        fIn = false;
                        break;
                    case SPAMASS_Use.WhenTagged:
                        // In WhenTagged mode the account's own flag decides.
                        fIn = oPop3Account.PSpamAssassinUse;
                        break;
                    case SPAMASS_Use.Always:
                        fIn = true;
                        break;
                    default:
                        fIn = false;
                        break;
                }
                return fIn;
            }
            /// <summary>
            /// Returns true when the message is to be checked; fMsgOverSize tells the caller when
            /// it was skipped for size.
            /// </summary>
            public bool M_SpamCheckThisMessage(int intMsgSize, oclPop3Account oPop3Account, out bool fMsgOverSize)
            {
                fMsgOverSize = false;
                if (M_UseForThisAccount(oPop3Account))
                {
                    // A limit of 0 means every message of an enabled account is checked.
                    if (PSizeLimit_kB == /*no limit*/0)
                    {
                        return true;
                    }
                    // Bytes are turned into whole kB by integer division: with a limit of 100,
                    // 103000 bytes gives 100, not over; 103424 bytes gives 101, over.
                    fMsgOverSize = (intMsgSize / 1024) > PSizeLimit_kB;
                    return fMsgOverSize == false;
                }
                return false;
            }

        } // end CSpamAssassin
        #endregion

        #endregion
    } // end oclRules
}
