namespace TalneFen
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text;
    using System.Xml;

    /// <summary>
    /// One item to delete
    /// </summary>
    public class oclMsgToDelete
    {
        /// <summary>
        /// MsgID of the message to delete
        /// </summary>
        public string P_FileKey { get; set; }

        /// <summary>
        /// Windows login name of the admin who is doing the deleting
        /// </summary>
        public string P_Admin { get; set; }
    }


    /// <summary>
    /// One item to freeze
    /// </summary>
    public class oclMsgToFreeze
    {
        /// <summary>
        /// MsgID of the message to freeze
        /// </summary>
        public string P_FileKey { get; set; }

        /// <summary>
        /// Date to freeze until
        /// </summary>
        public DateTime P_FreezeUntil { get; set; }


        /// <summary>
        /// Constructor for root freeze element with no child
        /// </summary>
        public oclMsgToFreeze() { }

        /// <summary>
        /// This constructor sets only the key. It serves as a search probe for FindItem, as used
        /// when the queue file is loaded.
        /// </summary>
        public oclMsgToFreeze(string strFileKey)
        {
            this.P_FileKey = strFileKey;
        }

        public oclMsgToFreeze(string strFileKey, DateTime datetimeFreeze)
        {
            this.P_FileKey = strFileKey;
            this.P_FreezeUntil = datetimeFreeze;
        }
    }

    /// <summary>
    /// List of items to delete or freeze
    /// </summary>
    public class oclMsgsToDeleteFreeze
    {
        private const string XML_OutqAdjust_Root = "Outq_Adjustments_Root";
        private const string XML_Delete = "Delete";
        private const string XML_Freeze = "Freeze";
        private const string XML_Attr_Admin = "Admin";
        private const string XML_Attr_Until = "Until";

        private List<oclMsgToDelete> mlistMsgsToDelete;
        private List<oclMsgToFreeze> mlistMsgsToFreeze;

        private oclOutgoing moOutgoing;


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="oOutgoing"></param>
        public oclMsgsToDeleteFreeze(oclOutgoing oOutgoing)
        {
            this.moOutgoing = oOutgoing;
            this.M_UpdateList();
        }


        /// <summary>
        /// The list of messages to delete
        /// </summary>
        public List<oclMsgToDelete> PMsgsToDelete
        {
            get { return this.mlistMsgsToDelete; }
        }


        /// <summary>
        /// The list of messages to freeze
        /// </summary>
        public List<oclMsgToFreeze> PMsgsToFreeze
        {
            get { return this.mlistMsgsToFreeze; }
        }


        /// <summary>
        /// Update list from file system
        /// </summary>
        public void M_UpdateList()
        {
            // Any parse error text is discarded here, and the lists hold whatever could be read.
            this.FromXML(out string strErrMsg);
        }


        /// <summary>
        /// Load the list from the file system
        /// </summary>
        /// <param name="strErrMsg"></param>
        private void FromXML(out string strErrMsg)
        {
            strErrMsg = string.Empty;

            // File will not exist if no adjustments pending
            this.mlistMsgsToDelete = null;
            this.mlistMsgsToFreeze = null;
            if (File.Exists(this.moOutgoing.PDelFromOutQXML) == false) { return; }

            try
            {
                using (StreamReader sr = new StreamReader(this.moOutgoing.PDelFromOutQXML, Encoding.Default))
                {
                    string strErrIn = "Doc root";
                    var xdoc = new XmlDocument();
                    xdoc.XmlResolver = null;
                    // Only the "unknown-8bit" charset label is replaced in this file. Control
                    // characters are not removed, unlike in the outgoing queue file.
                    var sread = new StringReader(sr.ReadToEnd().Replace("unknown-8bit", Encoding.Default.BodyName));
                    xdoc.Load(sread);
                    string strErrOut = xdoc.DocumentElement.OuterXml;
                    // Any element other than Delete or Freeze is ignored. One bad element is
                    // reported, and the rest are still read.
                    foreach (XmlNode ndChild in xdoc.DocumentElement.ChildNodes)
                    {
                        try
                        {
                            strErrOut = ndChild.OuterXml;
                            string strNdName = ndChild.Name;
                            switch (strNdName)
                            {
                                case XML_Delete:
                                    strErrIn = "To Delete";
                                    var oDelete = new oclMsgToDelete();
                                    foreach (XmlAttribute xa in ndChild.Attributes)
                                    {
                                        strNdName = xa.Name;
                                        if (strNdName == XML_Attr_Admin) { oDelete.P_Admin = xa.Value; }
                                    }
                                    // The file key is the element's text. The Admin attribute is
                                    // optional and stays null when it is missing.
                                    oDelete.P_FileKey = ndChild.InnerText;
                                    this.AddToList(oDelete);
                                    break;

                                case XML_Freeze:
                                    strErrIn = "To Freeze";
                                    var oFreeze = new oclMsgToFreeze(ndChild.InnerText);
                                    foreach (XmlAttribute xa in ndChild.Attributes)
                                    {
                                        strNdName = xa.Name;
                                        // If the Until attribute is missing or cannot be read,
                                        // P_FreezeUntil is left at DateTime.MinValue. M_ToXML
                                        // writes MinValue back as an empty attribute, so it reads
                                        // back as MinValue again.
                                        if (strNdName == XML_Attr_Until) { oFreeze.P_FreezeUntil = oclConfig.InternationalDateRead(xa.Value, true, DateTime.MinValue); }
                                    }
                                    this.AddToList(oFreeze);
                                    break;
                            }
                        }
                        catch (Exception eX)
                        {
                            strErrMsg += string.Format("{0}: {1}, parsing XML: {2}...\r\n", eX.Message, strErrIn, (strErrOut.Length >= 81 ? strErrOut.Remove(80) : strErrOut).Replace("\r\n", "<crlf>"));
                        }
                    }
                }
            }
            catch (Exception eX)
            {
                strErrMsg += string.Format("Outgoing queue XML file ({0}) access error: {1}", Path.GetFileName(this.moOutgoing.PDelFromOutQXML), eX.Message);
            }
        }


        /// <summary>
        /// Find message(s) in list matching on queue file key
        /// </summary>
        /// <param name="oMsgToDelete"></param>
        /// <returns></returns>
        public oclMsgToDelete FindItem(oclMsgToDelete oMsgToDelete)
        {
            if (this.mlistMsgsToDelete != null)
            {
                // Keys match regardless of case, the same way the outgoing queue matches them.
                return this.mlistMsgsToDelete.Find(oItem => { return string.Equals(oItem.P_FileKey, oMsgToDelete.P_FileKey, StringComparison.InvariantCultureIgnoreCase); });
            }

            return null;
        }


        /// <summary>
        /// Find message(s) in list matching on queue file key
        /// </summary>
        /// <param name="oMsgToFreeze"></param>
        /// <returns></returns>
        public oclMsgToFreeze FindItem(oclMsgToFreeze oMsgToFreeze)
        {
            if (this.mlistMsgsToFreeze != null)
            {
                return this.mlistMsgsToFreeze.Find(oItem => { return string.Equals(oItem.P_FileKey, oMsgToFreeze.P_FileKey, StringComparison.InvariantCultureIgnoreCase); });
            }

            return null;
        }


        /// <summary>
        /// Remove message(s) from the list
        /// </summary>
        /// <param name="oMsgToDelete"></param>
        private void RemoveItem(oclMsgToDelete oMsgToDelete)
        {
            var oClassItem = this.FindItem(oMsgToDelete);
            if (oClassItem != null)
            {
                this.mlistMsgsToDelete.Remove(oClassItem);
            }
        }


        private void RemoveItem(oclMsgToFreeze oMsgToFreeze)
        {
            var oClassItem = this.FindItem(oMsgToFreeze);
            if (oClassItem != null)
            {
                this.mlistMsgsToFreeze.Remove(oClassItem);
            }
        }


        /// <summary>
        /// Add to list if it's not already there
        /// </summary>
        /// <param name="oItem"></param>
        public void AddToList(oclMsgToDelete oItem)
        {
            // Adding an existing key replaces the earlier entry, so the last request wins and
            // moves to the end of the list.
            if (this.mlistMsgsToDelete == null) { this.mlistMsgsToDelete = new List<oclMsgToDelete>(); }
            else
            {
                // Remove it to prevent duplicates
                this.RemoveItem(oItem);
            }

            this.mlistMsgsToDelete.Add(oItem);
        }


        public void AddToList(oclMsgToFreeze oItem)
        {
            // For freeze requests, re-adding a key replaces the earlier freeze date rather than
            // keeping both.
            if (this.mlistMsgsToFreeze == null) { this.mlistMsgsToFreeze = new List<oclMsgToFreeze>(); }
            else
            {
                // Remove it to prevent duplicates
                this.RemoveItem(oItem);
            }

            this.mlistMsgsToFreeze.Add(oItem);
        }



        /// <summary>
        /// Save to XML file -- only really useful for initial program start
        /// </summary>
        /// <param name="strErrMsg"></param>
        public void M_ToXML(out string strErrMsg)
        {
            strErrMsg = string.Empty;

            var xdoc = new XmlDocument();
            XmlNode xroot = xdoc.CreateElement(XML_OutqAdjust_Root);
            xdoc.AppendChild(xroot);

            // Create each child node
            if (this.mlistMsgsToDelete != null)
            {
                foreach (var oMsg in this.mlistMsgsToDelete)
                {
                    XmlNode xmsg = xdoc.CreateElement(XML_Delete);
                    XmlAttribute xa = xdoc.CreateAttribute(XML_Attr_Admin);
                    xa.Value = oMsg.P_Admin;
                    xmsg.Attributes.Append(xa);
                    xmsg.InnerText = oMsg.P_FileKey;
                    xroot.AppendChild(xmsg);
                }
            }

            if (this.mlistMsgsToFreeze != null)
            {
                foreach (var oMsg in this.mlistMsgsToFreeze)
                {
                    XmlNode xmsg = xdoc.CreateElement(XML_Freeze);
                    XmlAttribute xa = xdoc.CreateAttribute(XML_Attr_Until);
                    // MinValue stands for "no date" and is written as an empty attribute rather
                    // than as a date string.
                    xa.Value = (oMsg.P_FreezeUntil == DateTime.MinValue) ? String.Empty : oclConfig.InternationalDateWrite(oMsg.P_FreezeUntil, true);
                    xmsg.Attributes.Append(xa);
                    xmsg.InnerText = oMsg.P_FileKey;
                    xroot.AppendChild(xmsg);
                }
            }

            // Write out the file
            try
            {
                // The adjustments file is rewritten in full from the current lists. Requests
                // removed from the lists disappear from the file.
                using (var tw = new StreamWriter(this.moOutgoing.PDelFromOutQXML, false, Encoding.UTF8))
                {
                    xdoc.Save(tw);
                }
            }
            catch (Exception eX)
            {
                strErrMsg += string.Format("Error writing QutQ MsgIDs to clear/freeze to XML file ({0}): {1}", Path.GetFileName(this.moOutgoing.PDelFromOutQXML), eX.Message);
            }
        }


        /// <summary>
        /// Delete file designated by a property in the props file
        /// </summary>
        /// <param name="strErr"></param>
        /// <returns></returns>
        public bool MKillXmlFile(out string strErr)
        {
            try
            {
                // A missing file counts as success, so calling this twice is harmless.
                if (File.Exists(this.moOutgoing.PDelFromOutQXML)) { File.Delete(this.moOutgoing.PDelFromOutQXML); }
                strErr = string.Empty;
                return true;
            }
            catch (Exception eX)
            {
                strErr = eX.Message;
                return false;
            }
        }

    } // End class
}
