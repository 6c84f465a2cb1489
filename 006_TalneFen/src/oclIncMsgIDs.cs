/*
 * Keeps the set of POP3 accounts, each identified by server and user name, that still have
 * messages marked with a cleared message ID and waiting to be deleted on the server. The set is
 * loaded from an XML file in the config folder when a CToDelete is built. The file can be deleted
 * right after loading, and is rewritten with M_ToXML. Loaded entries are resolved against the
 * known POP3 accounts through a key built from server and user name, and entries that cannot be
 * resolved are dropped. AddToList keeps the collection free of duplicates, and the collection
 * stays null until the first account is added.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.IO;

namespace TalneFen
{
    /// <summary>
    /// Handling incoming messages cleared client side marked with a Cleared Message ID, waiting to be deleted on the server.
    /// They are saved and read on Xml file in the Configuration folder.
    /// </summary>
    public class oclIncMsgIDs
    {

        public class CToDelete
        {
            #region "constructors"

            /// <summary>
            /// The file is loaded before it is deleted, so its contents survive in memory. Errors
            /// from deleting the file are swallowed.
            /// </summary>
            public CToDelete(oclConfig oConfig, oclPop3Accounts oPop3Accounts, bool fDeleteXml)
            {
                moConfig = oConfig;
                moPop3Accounts = oPop3Accounts;
                string strErr;
                this.FromXML(out strErr);
                if (fDeleteXml)
                {
                    try
                    {
                        if (PMsgIDsToBeRemovedXML.Exists)
                            File.Delete(PMsgIDsToBeRemovedXML.FullName);
                    }
                    catch (Exception) { }
                }
            }
            #endregion "unncessary constructors"

            // List of POP3 accounts with incoming messages cleared with a message ID,
            // still waiting to be deleted on the server.
            private oclPop3Accounts mlistIncMsgIDsToDelete;
            private oclConfig moConfig;
            private oclPop3Accounts moPop3Accounts;

            /// <summary>
            /// File name inside the config folder, so the file follows whichever config folder
            /// oclConfig chose.
            /// </summary>
            private const string XMLFILE_MsgIDstoBeRemoved = "MsgIDsToBeRemoved.xml";
            private FileInfo PMsgIDsToBeRemovedXML
            {
                get { return new FileInfo(Path.Combine(moConfig.PConfigFolder, XMLFILE_MsgIDstoBeRemoved)); }
            }

            /// <summary>
            /// Returns null, not an empty list, while no account has been added; callers must check
            /// for null.
            /// </summary>
            public List <oclPop3Account> PMsgIdsToDelete
            {
                get
                {
                    if (mlistIncMsgIDsToDelete == null)
                        return null;
                    return mlistIncMsgIDsToDelete.PList;
                }
            }

            //
            //
            // XML io for POP3 Servers and Username, with Message ID still present on the server
            //
            //

            private const string XML_Pop3Accounts_Root = "POP3Accounts";
            private const string XML_Pop3Account = "POP3Account";
            private const string XML_Attr_Server = "Server";
            private const string XML_Attr_Username = "Username";



            /// <summary>
            /// A missing file simply leaves the list empty. A failure on one node is added to
            /// strErrMsg and parsing moves on to the next node, while a file-level failure ends the
            /// load with a message.
            /// </summary>
            private void FromXML(out string strErrMsg)
            {
            strErrMsg = string.Empty;
                if (!PMsgIDsToBeRemovedXML.Exists)
                    return;
                try
                {
                    using (StreamReader XmlFile = new StreamReader(PMsgIDsToBeRemovedXML.FullName, Encoding.Default))
                    {
                        string strCurrentNode = "Doc root";
                        XmlDocument oXmlDoc = new XmlDocument();
                        // Replaces the "unknown-8bit" label with the default encoding's name so
                        // that XmlDocument can load the declaration.
                        System.IO.TextReader rdr = new System.IO.StringReader(XmlFile.ReadToEnd().Replace(oclConfig.XMLHEADER_Unknown8bit, Encoding.Default.BodyName));
                        oXmlDoc.Load(rdr);

                        string strFullNode = oXmlDoc.DocumentElement.OuterXml;

                        // Only POP3Account elements are used; other child elements are skipped
                        // without any message.
                        foreach (XmlNode oXmlNode in oXmlDoc.DocumentElement.ChildNodes)
                        {
                            try
                            {
                                strFullNode = oXmlNode.OuterXml;

                                string strAttrName = oXmlNode.Name;
                                switch (strAttrName)
                                {
                                    case XML_Pop3Account:
                                        {
                                            strCurrentNode = "POP3 Account";
                                            string strServer = string.Empty;
                                            string strUsername = string.Empty;

                                            foreach (XmlAttribute oAttr in oXmlNode.Attributes)
                                            {
                                                strAttrName = oAttr.Name;
                                                switch (strAttrName)
                                                {
                                                    case XML_Attr_Server: strServer = oAttr.Value; break;
                                                    case XML_Attr_Username: strUsername = oAttr.Value; break;
                                                }
                                            }
                                            // Nodes missing either attribute are ignored, and an
                                            // account is added only if the key resolves to a known
                                            // account.
                                            if (!string.IsNullOrEmpty(strServer) && !string.IsNullOrEmpty(strUsername))
                                                this.AddToList(oclPop3Account.MMakeKey(strServer, strUsername));
                                            break;
                                        }
                                }
                            }
                            catch (Exception eNode)
                            {
                                // The node's XML is cut to 80 characters and its line breaks shown
                                // as <crlf> so that each error stays on one line.
                                strErrMsg += string.Format("{0}: {1}, parsing XML: {2}...\r\n", eNode.Message, strCurrentNode, (strFullNode.Length >= 80 + 1 ? strFullNode.Remove(80) :  strFullNode).Replace("\r\n", "<crlf>"));
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    strErrMsg += string.Format("POP3 Accounts with Message IDs to clear XML file ({0}) access error: {1}", Path.GetFileName(PMsgIDsToBeRemovedXML.FullName), e.Message);
                }
            }

        /// <summary>
        /// Writes the root element even when the list is empty, so the file then holds no accounts.
        /// The file is overwritten in UTF-8, and the method returns false with a message if writing
        /// fails.
        /// </summary>
        public bool M_ToXML(out string strErrMsg)
            {
                strErrMsg = string.Empty;
            XmlDocument oXmlDoc = new XmlDocument();
            //create root element (document root)
            XmlNode oXmlRootElem = oXmlDoc.CreateElement(XML_Pop3Accounts_Root);
            oXmlDoc.AppendChild(oXmlRootElem);

            if (mlistIncMsgIDsToDelete != null)
            {
                //iterate through collection of POP3 definitions
                foreach (oclPop3Account oPop3Account in mlistIncMsgIDsToDelete.PList)
                {
                    XmlNode oXmlNode = oXmlDoc.CreateElement(XML_Pop3Account);

                    XmlAttribute oXmlAttr = oXmlDoc.CreateAttribute(XML_Attr_Server);
                    oXmlAttr.Value = oPop3Account.PPop3Server;
                    oXmlNode.Attributes.Append(oXmlAttr);

                    oXmlAttr = oXmlDoc.CreateAttribute(XML_Attr_Username);
                    oXmlAttr.Value = oPop3Account.PPop3UserName;
                    oXmlNode.Attributes.Append(oXmlAttr);

                    oXmlNode.InnerText = string.Empty; // removes closing tag <TagName />

                    oXmlRootElem.AppendChild(oXmlNode);
                }
            }

            try
            {
                using (StreamWriter XmlFile = new StreamWriter(PMsgIDsToBeRemovedXML.FullName, false, System.Text.Encoding.UTF8))
                {
                    oXmlDoc.Save(XmlFile); 
                    return true;
                }
            }
            catch (Exception e)
            {
                strErrMsg += string.Format("Error writing POP3 Accounts with Message IDs to be cleared to XML file ({0}): {1}", Path.GetFileName(PMsgIDsToBeRemovedXML.FullName), e.Message);
                return false;
            }
        }

            private void AddToList(string strPop3Key)
            {
                if (string.IsNullOrEmpty(strPop3Key))
                    return;
                // Resolution goes through the accounts passed to the constructor; a null result is
                // dropped by the overload below.
                oclPop3Account oPop3Acount = moPop3Accounts.FindByKey(strPop3Key);
                this.AddToList(oPop3Acount);
            }

            /// <summary>
            /// Add a POP3 account containing at least one incoming message with a Message ID
            /// </summary>
            /// <param name="oPop3Account"></param>
            public void AddToList(oclPop3Account oPop3Account)
            {
                if (oPop3Account == null)
                    return;
                // The first account creates the collection; later ones are added only if IsInList
                // does not find them, so an account appears at most once.
                if (mlistIncMsgIDsToDelete == null)
                    mlistIncMsgIDsToDelete = new oclPop3Accounts(oPop3Account);
                else
                    if (!this.IsInList(oPop3Account))
                        mlistIncMsgIDsToDelete.PList.Add(oPop3Account);
            }

            public bool IsInList(oclPop3Account oPop3Account)
            {
                if (mlistIncMsgIDsToDelete == null || mlistIncMsgIDsToDelete.PList == null)
                    return false;
                // Uses List.Contains, so the result depends on how oclPop3Account defines
                // equality.
                return mlistIncMsgIDsToDelete.PList.Contains(oPop3Account);
            }
        }
    }
}
