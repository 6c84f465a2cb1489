namespace TalneFen
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text;
    using System.Xml;

    /// <summary>
    /// Methods for list of the messages waiting in the Outgoing Queue
    /// This list is saved to an XML file when changes occur to it
    /// </summary>
    public class oclQedSmtpMsgs
    {
        /// <summary>
        /// Property names used for grid views. Can't use nameof() in routine
        /// containing iterator; those routines can't use ref parameters; Will
        /// rely on code inspection to see error.
        /// </summary>
        public const string PROPNAME_DateQueued = nameof(oclQedSmtpMsg.P_DateQueued);
        public const string PROPNAME_MailFrom = nameof(oclQedSmtpMsg.P_MailFromClean);
        public const string PROPNAME_RcptTo = nameof(oclQedSmtpMsg.P_RcptToToString);
        public const string PROPNAME_Subject = nameof(oclQedSmtpMsg.P_MessageSubject);
        public const string PROPNAME_Size = nameof(oclQedSmtpMsg.P_SizeToString);

        private const char SEP = ',';
        private const string XML_Root = "Outgoing_Messages_Root";
        private const string XML_Message = "Message";
        private const string XML_Attr_Key = "Key";
        private const string XML_Attr_Size = "Size";
        private const string XML_Attr_Done = "Done";
        private const string XML_Attr_InProgress = "InProgress";
        private const string XML_Attr_Queued = "Queued";
        private const string XML_Attr_Priority = "Priority";
        private const string XML_Attr_Archive = "Archive";
        private const string XML_Attr_LastNotify = "LastNotify";
        private const string XML_Attr_SendNotification = "SendNotification";
        private const string XML_From = "From";
        private const string XML_RcptTo = "RcptTo";
        private const string XML_RcptToResult = "RcptToResult"; // Added for v3.22.0 Loop Detection v2
        private const string XML_Subject = "Subject";
        private const string XML_ErrorInfo = "ErrorInfo";
        private const string XML_LastError = "LastError";
        private const string XML_DeletedByAdmin = "DeletedByAdmin";
        private const string XML_FreezeUntil = "FreezeUntil";
        private const string VAL_Y = "Y";
        private const string VAL_N = "N";

        List<oclQedSmtpMsg> mList;
        oclOutgoing moOutgoing;
        private object msyncOutQueue = new object();


        /// <summary>
        /// Constructor, connect and build list
        /// </summary>
        /// <param name="oOutgoing"></param>
        /// <param name="oMsgsToDeleteFreeze"></param>
        /// <param name="strErrMsg"></param>
        public oclQedSmtpMsgs(oclOutgoing oOutgoing, oclMsgsToDeleteFreeze oMsgsToDeleteFreeze, out string strErrMsg)
        {
            this.moOutgoing = oOutgoing;
            strErrMsg = string.Empty;
            this.M_FromXML(oMsgsToDeleteFreeze, out strErrMsg);
        }


        /// <summary>
        /// The list of messages
        /// </summary>
        public List<oclQedSmtpMsg> P_List
        {
            get { return this.mList; }
        }


        /// <summary>
        /// Find message(s) in list matching on queue file key
        /// </summary>
        /// <param name="strKey"></param>
        /// <returns></returns>
        public oclQedSmtpMsg FindItem(string strKey)
        {
            if (this.mList != null)
            {
                // Keys match regardless of case, so "ABC" and "abc" refer to the same queued
                // message.
                return this.mList.Find(oItem => { return string.Equals(oItem.P_FileKey, strKey, StringComparison.InvariantCultureIgnoreCase); });
            }

            return null;
        }


        /// <summary>
        /// Find message(s) in list matching on queue file key
        /// </summary>
        /// <param name="oQedMsg"></param>
        /// <returns></returns>
        public oclQedSmtpMsg FindItem(oclQedSmtpMsg oQedMsg)
        {
            return this.FindItem(oQedMsg.P_FileKey);
        }


        /// <summary>
        /// Add message to queue
        /// </summary>
        /// <param name="oMsgToQ">the message</param>
        public void MAdd(oclQedSmtpMsg oMsgToQ)
        {
            // Don't add a message if it's already in the queue
            if (this.FindItem(oMsgToQ.P_FileKey) == null)
            {
                lock (this.msyncOutQueue)
                {
                    // The list can be null only if this object was built without M_FromXML
                    // running, so this line guards that case.
                    if (this.mList == null) { this.mList = new List<oclQedSmtpMsg>(); }
                    this.mList.Add(oMsgToQ);
                }
            }
        }


        /// <summary>
        /// Remove the message from queue
        /// </summary>
        /// <param name="oQedMsg">message to remove</param>
        /// <param name="fDeleteMsgFile">true=delete message file as well</param>
        public bool MRemove(oclQedSmtpMsg oQedMsg, bool fDeleteMsgFile)
        {
            bool fResult = false;
            // The result reports only whether the file was deleted. A null message, or a call that
            // deletes no file, counts as success.
            if (fDeleteMsgFile)
            {
                // Check parameter and delete message in file system
                if (oQedMsg == null)
                {
                    fResult = true;
                }
                else
                {
                    fResult = oQedMsg.MDeleteFromQueue();
                }
            }
            else
            {
                fResult = true;
            }

            // Remove item from queue
            if (oQedMsg != null)
            {
                // The message is removed from the list even when deleting its file failed, so the
                // caller learns of the failure only through the returned value.
                lock (this.msyncOutQueue) { this.mList.Remove(oQedMsg); }
            }
            return fResult;
        }


        /// <summary>
        /// How long is the outgoing queue right now?
        /// </summary>
        /// <returns></returns>
        public void MGetOutQueueLength(out int intQLen, out int intFrozen)
        {
            int intX = 0;
            int intY = 0;

            intQLen = 0;
            intFrozen = 0;

            // Null means no messages have been queued since the QM was last started
            if (this.mList == null) { return; }

            // Check the queue length
            try
            {
                lock (this.msyncOutQueue)
                {
#pragma warning disable S3267 // Loops should be simplified with "LINQ" expressions
                    foreach (oclQedSmtpMsg oClassItem in this.mList)
                    {
                        // Does not include Done messages nor messages deleted by Admin
                        if (oClassItem.P_Done == false && string.IsNullOrEmpty(oClassItem.P_DeletedByAdmin) == true)
                        {
                            ++intX;
                            if (oClassItem.P_IsFrozen == true) { ++intY; }
                        }
                    }
#pragma warning restore S3267 // Loops should be simplified with "LINQ" expressions
                }

                intQLen = intX;
                intFrozen = intY;
            }
            catch (Exception)
            {
                // If the count throws, both outputs are set to 9 and the exception is not passed
                // on.
                intQLen = 9;
                intFrozen = 9;
            }
        }


        /// <summary>
        /// Make an array of queued messages. This lets us iterate through
        /// them without lockouts or out of range issues.
        /// </summary>
        /// <returns>List as an array</returns>
        public oclQedSmtpMsg[] MMakeArrayFromList()
        {
            // Use the whole routine, not just the array creation, to be sure
            // the list isn't being updated by another thread at the same time.
            lock (this.msyncOutQueue) { return this.mList.ToArray(); }
        }


        /// <summary>
        /// Move a message to the Error sub directory
        /// </summary>
        /// <param name="strFileKey"></param>
        /// <param name="fMoveFile"></param>
        /// <param name="strMsg"></param>
        public bool MMoveToErrSubDir(string strFileKey, bool fMoveFile, out string strMsg)
        {
            bool fResult = true;

            oclQedSmtpMsg oMessage = this.FindItem(strFileKey);
            if (oMessage != null)
            {
                strMsg = string.Empty;

                // Copy to the error sub directory
                if (fMoveFile) { fResult = oMessage.MCopyToErrSubDir(out strMsg); }

                // Remove from the outgoing queue (does not delete message file if already moved to error directory)
                if (this.MRemove(oMessage, fMoveFile))
                {
                    strMsg += string.Format("The message ({0}) has been deleted from the queue.", strFileKey);
                }
                else
                {
                    strMsg += string.Format("Error deleting message ({0}) from the queue.", strFileKey);
                    fResult = false;
                }
            }
            else
            {
                strMsg = string.Format("Message with index {0} no longer in queue.", strFileKey);
            }
            return fResult;
        }


        /// <summary>
        /// Return the current size of the status file
        /// </summary>
        public long PFileSize
        {
            get
            {
                // The value is 0 both when the file is missing and when it exists but is empty.
                if (File.Exists(this.moOutgoing.P_OutQFileXML)) { return new System.IO.FileInfo(this.moOutgoing.P_OutQFileXML).Length; }
                return 0;
            }
        }


        /// <summary>
        /// Return talist sorted by queue order (no sorting) or selected order
        /// </summary>
        /// <param name="enuSortOrder"></param>
        /// <returns></returns>
        public oclQedSmtpMsg[] MGetSortedArray(oclOutgoing.SortOutgoingOption enuSortOrder)
        {
            // This returns null, not an empty array, when there is nothing queued, so callers must
            // check for null.
            if ((P_List == null) || (P_List.Count == 0)) { return null; };

            oclQedSmtpMsg[] lstArray;

            lock (this.msyncOutQueue)
            {
                  // The array is sized and filled inside the lock so that the count and the copy
                  // agree. Sorting then runs outside the lock on the private copy.
                  lstArray = new oclQedSmtpMsg[this.P_List.Count];
                  P_List.CopyTo(lstArray);
            }

            if (enuSortOrder != oclOutgoing.SortOutgoingOption.KeepOrder)
            {
                CQedMsgSorter sorter = new CQedMsgSorter(enuSortOrder);
                // Array.Sort is not stable. Under BySize, two messages of equal size may come out
                // in either order.
                Array.Sort(lstArray, sorter.Compare);
            }

            return lstArray;
        }


        /// <summary>
        /// Save messages in queue to XML file
        /// </summary>
        /// <param name="strXmlFileName"></param>
        /// <param name="lstErr"></param>
        /// <param name="totalMsgCount"></param>
        /// <returns></returns>
        public bool MToXml(string strXmlFileName, ref List<string> lstErr, out int totalMsgCount)
        {
            var xdoc = new XmlDocument();
            XmlNode xroot = xdoc.CreateElement(XML_Root);
            xdoc.AppendChild(xroot);

            // Create each message node
            totalMsgCount = 0;
            lock (this.msyncOutQueue)
            {
                foreach (var oMsg in this.mList)
                {
                    try
                    {
                        // Each message is also locked so that its fields are read as one
                        // consistent set while its element is built.
                        lock (oMsg)
                        {
                            XmlNode xmsg = xdoc.CreateElement(XML_Message);
                            this.AddAttribute(xdoc, xmsg, XML_Attr_Key, oMsg.P_FileKey);
                            this.AddAttribute(xdoc, xmsg, XML_Attr_Size, oMsg.P_Size.ToString());
                            this.AddAttribute(xdoc, xmsg, XML_Attr_Done, oclConfig.BoolToStringYN(oMsg.P_Done));
                            this.AddAttribute(xdoc, xmsg, XML_Attr_InProgress, oclConfig.BoolToStringYN(oMsg.P_BeingSent));
                            this.AddAttribute(xdoc, xmsg, XML_Attr_Queued, oclConfig.InternationalDateWrite(oMsg.P_DateQueued, true));
                            this.AddAttribute(xdoc, xmsg, XML_Attr_LastNotify, oclConfig.InternationalDateWrite(oMsg.P_DateLastNotify, true));
                            this.AddAttribute(xdoc, xmsg, XML_Attr_Archive, oclConfig.BoolToStringYN(oMsg.P_SendToArchive));
                            this.AddAttribute(xdoc, xmsg, XML_Attr_Priority, oMsg.P_PriorityHeaderValue);
                            // The value is the notification setting as an int, followed by a comma
                            // and the size limit only when one is set. For example, 2 with a limit
                            // of 5 is written "2,5", and 2 with no limit is written "2".
                            this.AddAttribute(xdoc, xmsg, XML_Attr_SendNotification, ((int)oMsg.P_SendNotification).ToString() + (oMsg.P_SendNotificationSizeLimit == null ? string.Empty : "," + ((int)oMsg.P_SendNotificationSizeLimit).ToString()));
                            xmsg.InnerText = string.Empty;
                            XmlNode xchild = xroot.AppendChild(xmsg);

                            this.AddNode(xdoc, xchild, XML_From, oMsg.P_MailFrom);

                            foreach (var rcpt in oMsg.P_RcptTo) { this.AddNode(xdoc, xchild, XML_RcptTo, rcpt); }

                            // Added for v3.22.0 Loop Detection v2
                            if (oMsg.P_RcptToResult != null) { foreach (string str in oMsg.P_RcptToResult) { this.AddNode(xdoc, xchild, XML_RcptToResult, str); } }

                            this.AddNode(xdoc, xchild, XML_Subject, oMsg.P_MessageSubject);
                            // Empty error texts produce no element, which keeps the file small. On
                            // reload the property is then never assigned.
                            this.AddNodeWithInfo(xdoc, xchild, XML_LastError, oMsg.P_LastTransientError);
                            this.AddNodeWithInfo(xdoc, xchild, XML_ErrorInfo, oMsg.P_ErrorInfo);
                            this.AddNodeWithInfo(xdoc, xchild, XML_DeletedByAdmin, oMsg.P_DeletedByAdmin);
                            // FreezeUntil is written only for frozen messages. Because the element
                            // is missing otherwise, reload leaves the value null.
                            if (oMsg.P_FreezeUntil != null) { this.AddNode(xdoc, xchild, XML_FreezeUntil, oclConfig.InternationalDateWrite((DateTime)oMsg.P_FreezeUntil, true)); }

                            // Only messages written without error are counted. A message that
                            // throws is left out of the file, its error is added to lstErr, and
                            // the loop goes on.
                            ++totalMsgCount;
                        }
                    }
                    catch (Exception eX)
                    {
                        lstErr.Add(string.Format("Add message Key={0} to list: {1}", oMsg.P_FileKey, eX.Message));
                    }
                }
            }

            // Write out the msgQue.XML file
            try
            {
                // The status file is overwritten in full, never appended to, so it always holds
                // just the current list.
                using (var tw = new StreamWriter(strXmlFileName, false, Encoding.UTF8))
                {
                    xdoc.Save(tw);
                    return true;
                }
            }
            catch (Exception eX)
            {
                lstErr.Add(string.Format("Error writing Outqueue status to XML file ({0}): {1}", Path.GetFileName(strXmlFileName), eX.Message));
                return false;
            }
        }


        /// <summary>
        /// Add an attribute to the node.
        /// </summary>
        /// <param name="xmlDoc"></param>
        /// <param name="xmlNod"></param>
        /// <param name="attribName"></param>
        /// <param name="attribValue"></param>
        private void AddAttribute(XmlDocument xmlDoc, XmlNode xmlNod, string attribName, string attribValue)
        {
            XmlAttribute xa = xmlDoc.CreateAttribute(attribName);
            xa.Value = attribValue;
            xmlNod.Attributes.Append(xa);
        }


        /// <summary>
        /// Add a node.
        /// </summary>
        /// <param name="xmlDoc"></param>
        /// <param name="xmlNod"></param>
        /// <param name="nodeName"></param>
        /// <param name="innerVal"></param>
        private void AddNode(XmlDocument xmlDoc, XmlNode xmlNod, string nodeName, string innerVal)
        {
            XmlNode xn = xmlDoc.CreateElement(nodeName);
            xn.InnerText = innerVal;
            xmlNod.AppendChild(xn);
        }


        /// <summary>
        /// Check to see if node has something, before calling add node.
        /// </summary>
        /// <param name="xmlDoc"></param>
        /// <param name="xmlNod"></param>
        /// <param name="nodeName"></param>
        /// <param name="innerVal"></param>
        private void AddNodeWithInfo(XmlDocument xmlDoc, XmlNode xmlNod, string nodeName, string innerVal)
        {
            if (!string.IsNullOrEmpty(innerVal))
            {
                this.AddNode(xmlDoc, xmlNod, nodeName, innerVal);
            }
        }


        /// <summary>
        /// Load the list from the file system
        /// </summary>
        /// <param name="oMsgsToDeleteFreeze"></param>
        /// <param name="strErrMsg"></param>
        private void M_FromXML(oclMsgsToDeleteFreeze oMsgsToDeleteFreeze, out string strErrMsg)
        {
            strErrMsg = string.Empty;
            // After construction the list is never null, even when the file is missing or cannot
            // be parsed. Methods such as MMakeArrayFromList and MToXml rely on this.
            this.mList = new List<oclQedSmtpMsg>();

            // It's OK to not have the XML file if messages are queued but face axxcess problems.
            if (File.Exists(this.moOutgoing.P_OutQFileXML) == false) { return; }

            // Parse the XML to create the queue of messages
            try
            {
                using (var sr = new StreamReader(this.moOutgoing.P_OutQFileXML, Encoding.Default))
                {
                    // There are some characters that have messed up the XML, going way back to like v1.16.9 or so.
                    // 1. Code page that is not legal on your machine making the XML doc not work (specifically "unknown-8bit" appears to be a problem) -- Not the issue here
                    // 2. Some chars that are not legal XML characters.  Replacing them here allows us to read the file.
                    // Here's the command to find all the messed up files.
                    // dir /s /b /aa *Q_?_???_????.xml | findstr /V "x03210-99" > messedup.txt
                    // Else File.WriteAllText write "System.Exception: The '<sp>' character, hexadecimal
                    // value 0xA0, cannot be included in a name." at xdoc.load time"

                    // Loaded file has maybe 200k or so > characters [>char(32)].
                    // Allowed ones above that are aleady "encoded" in the file like &amp; &quot; etc.
                    // The rest of the stuff should not be in an XML file.

                    string fileString = sr.ReadToEnd().Replace("unknown-8bit", Encoding.Default.BodyName).Replace("\x01", "").Replace("\x02", "").Replace("\x03", "").Replace("\x04", "").Replace("\x05", "").Replace("\x06", "").Replace("\x07", "").Replace("\x08", "").Replace("\x0c", "").Replace("\x0b", "").Replace("\r", "").Replace("\x0e", "").Replace("\x0f", "").Replace("\x10", "").Replace("\x11", "").Replace("\x12", "").Replace("\x13", "").Replace("\x14", "").Replace("\x15", "").Replace("\x16", "").Replace("\x17", "").Replace("\x18", "").Replace("\x19", "").Replace("\x1a", "").Replace("\x1b", "").Replace("\x1c", "").Replace("\x1d", "").Replace("\x1e", "").Replace("\x1f", "");


                    var xdoc = new XmlDocument();
                    // With no resolver, external DTDs or entities named in the file are not
                    // fetched while loading.
                    xdoc.XmlResolver = null;
                    var sread = new StringReader(fileString);
                    xdoc.Load(sread);


                    // Each Message element is parsed on its own. One bad element is reported in
                    // strErrMsg and skipped, while the remaining messages still load.
                    foreach (XmlNode child in xdoc.DocumentElement.ChildNodes)
                    {
                        oclQedSmtpMsg m;
                        string strErrIn = "Messages root";
                        string strErrOut = child.OuterXml;
                        try
                        {
                            m = new oclQedSmtpMsg(this.moOutgoing);
                            foreach (XmlAttribute xa in child.Attributes)
                            {
                                switch (xa.Name)
                                {
                                    case XML_Attr_Key: m.P_FileKey = xa.Value; break;
                                    case XML_Attr_Size: m.P_Size = oclConfig.StringToInt(xa.Value, 0); break;
                                    case XML_Attr_Done: m.P_Done = oclConfig.StringToBool(xa.Value); break;
                                    case XML_Attr_InProgress: m.P_BeingSent = oclConfig.StringToBool(xa.Value); break;
                                    case XML_Attr_Queued: m.P_DateQueued = oclConfig.InternationalDateRead(xa.Value, true, DateTime.Now.AddDays(-1)); break;
                                    // The fallback is the queued date already read from this same
                                    // element. That only works because attributes are read in
                                    // document order and MToXml writes Queued before LastNotify,
                                    // so keep that order in both places.
                                    case XML_Attr_LastNotify: m.P_DateLastNotify = oclConfig.InternationalDateRead(xa.Value, true, m.P_DateQueued); break;
                                    case XML_Attr_Archive: m.P_SendToArchive = oclConfig.StringToBool(xa.Value); break;
                                    // Don't check for null P_PriorityHeaderValue in property. Allow setting to null here in case we need to set it to null.
                                    case XML_Attr_Priority: m.P_PriorityHeaderValue = xa.Value;  break;
                                    case XML_Attr_SendNotification: m.P_SendNotificationSet(xa.Value); break;
                                }
                            }

                            foreach (XmlNode xchild in child.ChildNodes)
                            {
                                strErrIn = "Message node";
                                strErrOut = xchild.OuterXml;
                                switch (xchild.Name)
                                {
                                    case XML_From: m.P_MailFrom = xchild.InnerText; break;
                                    case XML_RcptTo: m.M_RcptToAdd(xchild.InnerText); break;

                                    // Added for v3.22.0 Loop Detection v2
                                    case XML_RcptToResult: m.P_RcptToResultAdd(xchild.InnerText); break;

                                    case XML_Subject: m.P_MessageSubject = xchild.InnerText; break;
                                    case XML_LastError: m.P_LastTransientError = xchild.InnerText; break;
                                    case XML_ErrorInfo: m.P_ErrorInfo = xchild.InnerText; break;
                                    case XML_DeletedByAdmin: m.P_DeletedByAdmin = xchild.InnerText; break;
                                    case XML_FreezeUntil:
                                        // A freeze request in the adjustments file overrides the
                                        // FreezeUntil stored here. A stored date that cannot be
                                        // read falls back to yesterday, which leaves the message
                                        // unfrozen.
                                        oclMsgToFreeze oFreeze = oMsgsToDeleteFreeze.FindItem(new oclMsgToFreeze(m.P_FileKey));
                                        m.P_FreezeUntil = oFreeze != null ? oFreeze.P_FreezeUntil : oclConfig.InternationalDateRead(xchild.InnerText, true, DateTime.Today.AddDays(-1));
                                        break;
                                }
                            }

                            // The message is added only after every attribute and child node has
                            // been read. A message whose parse throws never appears in the list at
                            // all.
                            this.mList.Add(m);
                        }
                        catch (Exception eX)
                        {
                            // The failing XML is cut to 80 characters for the report. For example,
                            // a 200-character element shows only its first 80 characters, while an
                            // element of 80 characters or fewer is shown whole. CRLF is rendered
                            // as <crlf> so each error stays on one line.
                            strErrMsg += string.Format("{0}: {1}, parsing XML: {2}...\r\n", eX.Message, strErrIn, (strErrOut.Length >= 81 ? strErrOut.Remove(80) : strErrOut).Replace("\r\n", "<crlf>"));
                        }
                    }
                }
            }
            catch (Exception eX)
            {
                strErrMsg += string.Format("Outgoing queue XML file ({0}) access error: {1}", Path.GetFileName(this.moOutgoing.P_OutQFileXML), eX.Message);
            }
        }


        /// <summary>
        /// Implements IComparer for sorting messages
        /// </summary>
        private class CQedMsgSorter : IComparer<oclQedSmtpMsg>
        {
            oclOutgoing.SortOutgoingOption menuSortOrder;

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="enuSortOrder"></param>
            public CQedMsgSorter(oclOutgoing.SortOutgoingOption enuSortOrder)
            {
                this.menuSortOrder = enuSortOrder;
            }

            /// <summary>
            /// Compare different messages based on sort order
            /// </summary>
            /// <param name="oMsgX"></param>
            /// <param name="oMsgY"></param>
            /// <returns></returns>
            public int Compare(oclQedSmtpMsg oMsgX, oclQedSmtpMsg oMsgY)
            {
                switch (this.menuSortOrder)
                {
                    case oclOutgoing.SortOutgoingOption.BySize:
                        return this.CompareInt(oMsgX.P_Size, oMsgY.P_Size);

                    // Priority is compared by the enum's numeric value, so the lower value sorts
                    // first. Equal priorities fall back to the smaller size.
                    case oclOutgoing.SortOutgoingOption.ByPriorityThenSize:
                        int intResult = this.ComparePriority(oMsgX.P_MsgPriority, oMsgY.P_MsgPriority);
                        return (intResult == 0) ? this.CompareInt(oMsgX.P_Size, oMsgY.P_Size) : intResult;

                    case oclOutgoing.SortOutgoingOption.ByPriorityKeepOrder:
                        intResult = this.ComparePriority(oMsgX.P_MsgPriority, oMsgY.P_MsgPriority);
                        // Equal priorities keep queue order, with the earlier queued date first.
                        return (intResult == 0) ? DateTime.Compare(oMsgX.P_DateQueued, oMsgY.P_DateQueued) : intResult;
                }
                // NoSorting or any other option treats all messages as equal.
                return 0;
            }


            /// <summary>
            /// Compare two non-null ints, return -1 0 or 1
            /// </summary>
            /// <param name="intX"></param>
            /// <param name="intY"></param>
            /// <returns></returns>
            private int CompareInt(Int64 intX, Int64 intY)
            {
                if (intX == intY) { return 0; }
                else if (intX <= intY) { return -1; }
                else { return 1; }
            }

            
            /// <summary>
            /// Compare two non-null message priorities, return -1 0 or 1
            /// </summary>
            /// <param name="prioX"></param>
            /// <param name="prioY"></param>
            /// <returns></returns>
            private int ComparePriority(oclQedSmtpMsg.MsgPriority prioX, oclQedSmtpMsg.MsgPriority prioY)
            {
                if (prioX == prioY) { return 0; }
                else if (prioX <= prioY) { return -1; }
                else { return 1; }
            }
        }  // End class CQedMsgSorter
    }
}
