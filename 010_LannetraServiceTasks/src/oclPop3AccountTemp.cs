/*
 * Keeps the IDs of messages already seen on each POP3 account and saves them to and loads them
 * from an XML file in the config folder. oclServiceData owns a dictionary of oclPop3AccountTemp
 * entries and creates each entry on first request; each entry guards its own ID dictionary with a
 * lock. MMsgIDsFromFile loads the first of LannetraMsgID.new, .xml and .old that opens.
 * MMsgIDsToFile writes every entry to .new and rotates it into .xml, keeping the previous .xml as
 * .old. MDoPop3AccountMsgIDsToDelete clears the listed accounts and then saves.
 */
using System;
using System.Collections.Generic;
using System.Text;

using TalneFen;
using System.IO;
using System.Xml;

namespace Lannetra.Service.Tasks
{
  public class oclIncMsgID
  {
    /// <summary>
    /// MMsgIDinOldSection reports a stored first-seen date equal to this value, like any date
    /// before year 2000, as DATE_FirstSeen_Default.
    /// </summary>
    public static readonly DateTime DATE_DeleteImm = new DateTime(1973, 9, 11);
    /// <summary>
    /// Static readonly, so its value is set once when the type is initialised and is shared by
    /// every ID that gets no FirstSeen attribute.
    /// </summary>
    public static readonly DateTime DATE_FirstSeen_Default = DateTime.Now;

    public oclIncMsgID(string strID)
    {
      PID = strID;
      PTooBig = false;
      // The XML reader keeps this default of 1 when a TooBig attribute is present but is not an
      // integer.
      PMsgSize = 1;
      PFirstSeen = DATE_FirstSeen_Default;
    }
    public string PID { get; private set; }
    public DateTime PFirstSeen { get; set; }
    public bool PTooBig { get; set; }
    public int PMsgSize { get; set; }
    /// <summary>
    /// Replaces '=', '[', ']', ';' and non-printing characters with '_', so "a=b;c" becomes
    /// "a_b_c". MMsgIDinOldSection cleans the ID before lookup, so a stored key is only found if it
    /// was cleaned the same way.
    /// </summary>
    public static string CleanMsgID(string strMsgID)
    {
      strMsgID = strMsgID.Replace('=', '_');
      strMsgID = strMsgID.Replace('[', '_');
      strMsgID = strMsgID.Replace(']', '_');
      strMsgID = strMsgID.Replace(';', '_');
      strMsgID = GenUtilC.oclUtilC.ReplaceNonPrinting(strMsgID, '_'.ToString());
      return strMsgID;
    }
  }
  /// <summary>
  /// Per-account state: the message IDs seen on the server, the time of the last connection, an
  /// error flag from the previous session and a capped count of connect failures.
  /// </summary>
  public class oclPop3AccountTemp
  {
    object msyncIncMsgIDsAccess = new object();

    public oclPop3AccountTemp(string strPop3Server, string strPop3Username)
    {
      PPop3Server = strPop3Server;
      PPop3Login = strPop3Username;
      PIncMsgIDs = new Dictionary<string, oclIncMsgID>();
      PLastConnection = DateTime.MinValue;
    }
    public string PPop3Server { get; private set; }
    public string PPop3Login { get; private set; }
    public Dictionary<string, oclIncMsgID> PIncMsgIDs { get; private set; }
    public bool PErrInPevisousSession { get; set; }
    public int PConnectErrorCounter { get; private set; }

    public DateTime PLastConnection { get; set; }

    /// <summary>
    /// Returns true with the entry's first-seen date and too-big flag when the cleaned ID is
    /// stored; otherwise it returns false with a null date and a false flag.
    /// </summary>
    public bool MMsgIDinOldSection(string strMsgID, out DateTime? datFirstSeen, out bool fWasTooBig)
    {
      strMsgID = oclIncMsgID.CleanMsgID(strMsgID);
      // Reads the dictionary while holding msyncIncMsgIDsAccess.
      lock (msyncIncMsgIDsAccess)
      if (PIncMsgIDs != null && this.PIncMsgIDs.ContainsKey(strMsgID))
      {
        oclIncMsgID oIncMsg = this.PIncMsgIDs[strMsgID];
        datFirstSeen = oIncMsg.PFirstSeen;
        fWasTooBig = oIncMsg.PTooBig;
        // The DATE_DeleteImm marker, or any date before year 2000, comes back as
        // DATE_FirstSeen_Default, so callers never receive those values.
        if (datFirstSeen.Value.Year < 2000 || datFirstSeen == oclIncMsgID.DATE_DeleteImm)
        {
          datFirstSeen = oclIncMsgID.DATE_FirstSeen_Default;
        }
        return true;
      }
      datFirstSeen = null;
      fWasTooBig = false;
      return false;
    }
    public void MClearMsgIDs()
    {
      // Empties the dictionary under the same lock used by lookups and adds; the dictionary object
      // itself stays in place.
      lock (msyncIncMsgIDsAccess) this.PIncMsgIDs.Clear();
    }
    public bool PHasMsgIDs
    {
      get
      {
        return this.PIncMsgIDs != null && this.PIncMsgIDs.Count > 0;
      }
    }
    //vraci false, pokud takovy ID uz je ulozen
    public bool MAddMsgIdToCollection(string strKey, oclIncMsgID oMsgID)
    {
      // The check and the add run under one lock, so two threads adding the same key cannot both
      // pass ContainsKey. The key is whatever the caller passes.
      lock (msyncIncMsgIDsAccess)
      {
        if (this.PIncMsgIDs.ContainsKey(strKey)) return false;

        this.PIncMsgIDs.Add(strKey, oMsgID);
        return true;
      }
    }
    public void M_ConnectErrCounterReset()
    {
      this.PConnectErrorCounter = 0;
    }
    /// <summary>
    /// Returns true once the count reaches the threshold. Example: with a threshold of 3,
    /// successive failures return false, false, true, true and so on; a threshold of 0 or less
    /// never increments the count and always returns false.
    /// </summary>
    public bool M_ConnectErrCounterIncrement(int intOptionsLoggingErrThreshold, bool fPop3AccountNoWarn)
    {
      // For accounts set to no-warn, every failure resets the count and never reports.
      if (fPop3AccountNoWarn)
      {
        this.PConnectErrorCounter = 0;
        return false;
      }
      // The count stops at the threshold, so repeated failures cannot push it past that value.
      if (this.PConnectErrorCounter < intOptionsLoggingErrThreshold) this.PConnectErrorCounter++;
      return (intOptionsLoggingErrThreshold > 0 && this.PConnectErrorCounter >= intOptionsLoggingErrThreshold);
    }

    /// <summary>
    /// Appends one POP3Account element with Server and Username attributes to rootNode, with one
    /// MessageID child per stored ID, and adds the ID count to totalMsgIDsCount. An account with no
    /// IDs adds nothing. The ref arguments are only appended to here, never reassigned.
    /// </summary>
    public void MsgIDsToXml(ref XmlDocument xmlMsgIDs, ref XmlNode rootNode, ref int totalMsgIDsCount)
    {
      if (this.PIncMsgIDs != null && this.PIncMsgIDs.Count > 0)
      {
        lock (msyncIncMsgIDsAccess)
        {
          totalMsgIDsCount += this.PIncMsgIDs.Count;
          //obalka pop3 accountu
          XmlNode oAccount = xmlMsgIDs.CreateElement(oclServiceData.XML_Pop3Account);
          //atributy
          XmlAttribute attServer = xmlMsgIDs.CreateAttribute(oclServiceData.XML_Pop3Account_Server);
          attServer.Value = this.PPop3Server;
          oAccount.Attributes.Append(attServer);
          XmlAttribute attLogin = xmlMsgIDs.CreateAttribute(oclServiceData.XML_Pop3Account_Login);
          attLogin.Value = this.PPop3Login;
          oAccount.Attributes.Append(attLogin);

          oAccount.InnerText = string.Empty;
          XmlNode xmlNewAccount = rootNode.AppendChild(oAccount);

          //zapsat msgids
          foreach (KeyValuePair<string, oclIncMsgID> item in this.PIncMsgIDs)
          {
            XmlNode oChildID = xmlMsgIDs.CreateElement(oclServiceData.XML_MessageID);
            //atribut FirstSeen
            XmlAttribute attFirstSeen = xmlMsgIDs.CreateAttribute(oclServiceData.XML_MessageID_FirstSeen);
            // FirstSeen is always written, through oclConfig.InternationalDateWrite;
            // XmlNodeToMsgID reads it back with InternationalDateRead.
            attFirstSeen.Value = oclConfig.InternationalDateWrite(item.Value.PFirstSeen, true);
            oChildID.Attributes.Append(attFirstSeen);
            //atribut TooBig
            if (item.Value.PTooBig)
            {
              XmlAttribute attTooBig = xmlMsgIDs.CreateAttribute(oclServiceData.XML_MessageID_TooBig);
              attTooBig.Value = item.Value.PMsgSize.ToString();
              oChildID.Attributes.Append(attTooBig);
            }
            oChildID.InnerText = item.Value.PID;

            xmlNewAccount.AppendChild(oChildID);
          }
        }
      }
    } //end of MsgIDsToXml
  }

  public class oclServiceData
  {
    /// <summary>
    /// Private and used only when a document is built for saving; loading does not check the root
    /// element's name.
    /// </summary>
    const string XML_Root_MsgIDs = "MessageIDs";
    public const string XML_Pop3Account = "POP3Account";
    public const string XML_Pop3Account_Server = "Server";
    public const string XML_Pop3Account_Login = "Username";
    public const string XML_MessageID = "MessageID";
    public const string XML_MessageID_FirstSeen = "FirstSeen";
    public const string XML_MessageID_TooBig = "TooBig";

    /// <summary>
    /// Keyed by oclPop3Account.PstrKey; MGetPop3AccountEntry adds entries and this class never
    /// removes them.
    /// </summary>
    Dictionary<string, oclPop3AccountTemp> mTempData = null;

    /// <summary>
    /// Serialises MMsgIDsToFile calls on this instance, so two saves cannot rotate the files at the
    /// same time.
    /// </summary>
    object lockSyncWriteMsgIDs = new object();

    /// <summary>
    /// strErrMsg comes from building POutgoingTemp, which means from loading the outgoing queue.
    /// </summary>
    public oclServiceData(oclOutgoing oOutgoing, out string strErrMsg)
    {
      this.mTempData = new Dictionary<string, oclPop3AccountTemp>();
      this.PBounceMsgs = new oclBounceMsgs();
      this.POutgoingTemp = new oclOutgoingTemp(oOutgoing, out strErrMsg);
      this.PStatusbarCountdown = string.Empty;
    }
    public string PStatusbarCountdown { get; set; }
    public oclBounceMsgs PBounceMsgs { get; private set; }
    /// <summary>
    /// Creates the entry on the first request for an account, so for any account it returns an
    /// entry rather than null.
    /// </summary>
    public oclPop3AccountTemp MGetPop3AccountEntry(oclPop3Account oPop3Account)
    {
      string strKey = oPop3Account.PstrKey;
      if (!this.mTempData.ContainsKey(strKey))
      {
        this.mTempData.Add(strKey, new oclPop3AccountTemp(oPop3Account.PPop3Server, oPop3Account.PPop3UserName));
      }
      return this.mTempData[strKey];
    }
    /// <summary>
    /// Returns null when CToDelete lists no accounts or when any exception occurs (with the text in
    /// strErrMsg); otherwise it returns the result of MMsgIDsToFile. Every ID of each listed
    /// account is cleared, and then the whole file is rewritten.
    /// </summary>
    public Nullable<bool> MDoPop3AccountMsgIDsToDelete(oclConfig oConfig, oclPop3Accounts oPop3Accounts, out string strErrMsg)
    {
      strErrMsg = string.Empty;

      try
      {
        oclIncMsgIDs.CToDelete oForGarbageCollection = new oclIncMsgIDs.CToDelete(oConfig, oPop3Accounts, true);
        if (oForGarbageCollection.PMsgIdsToDelete == null || oForGarbageCollection.PMsgIdsToDelete.Count == 0)
        {
          return null;
        }
        else
        {
          foreach (oclPop3Account oPop3Account in oForGarbageCollection.PMsgIdsToDelete)
          {
            oclPop3AccountTemp oPop3Entry = this.MGetPop3AccountEntry(oPop3Account);
            if (oPop3Entry != null)
            {
              oPop3Entry.MClearMsgIDs();
            }
          }
          int totalMsgIDsCount;
          return this.MMsgIDsToFile(oConfig, out strErrMsg, out totalMsgIDsCount);
        }
      }
      catch (Exception ex)
      {
        strErrMsg += "/exception: " + ex.Message;
        return null;
      }
    }

    public oclOutgoingTemp POutgoingTemp { get; set; }

    private string MsgIDsXMLCompleteFileName(oclConfig oConfig, XMLExt ext)
    {
      return XMLCompleteFileName(oConfig.PConfigFolder, "LannetraMsgID", ext);
    }
    /// <summary>
    /// Builds names such as LannetraMsgID.new, LannetraMsgID.old or LannetraMsgID.xml in the given
    /// folder.
    /// </summary>
    public static string XMLCompleteFileName(string strFolder, string strFileNameRoot, XMLExt ext)
    {
      string strExt = string.Empty;
      switch (ext)
      {
        case XMLExt.New: strExt = "new"; break;
        case XMLExt.Old: strExt = "old"; break;
        case XMLExt.Reg: strExt = "xml"; break;
      }
      // An extension value outside the three cases leaves strExt empty, which gives a name ending
      // in a dot.
      return Path.Combine(strFolder, strFileNameRoot + "." + strExt);
    }

    /// <summary>
    /// Returns null for a missing file, a file that is too short, or a load error. Only a load
    /// error appends to strErrMsg, so callers can tell an absent file from an unreadable one.
    /// </summary>
    protected XmlDocument OpenXMLFile(oclConfig oConfig, XMLExt ext, ref string strErrMsg)
    {
      string strXmlFilename = this.MsgIDsXMLCompleteFileName(oConfig, ext);

      if (!File.Exists(strXmlFilename))
      {
        return null;
      }
      else
      {
        if (new FileInfo(strXmlFilename).Length < 72) //72 je delka prazdneho xml s rootem. ovsem v utf-8. 
        {
          return null;
        }
      }

      try
      {
        using (StreamReader oReader = new StreamReader(strXmlFilename, Encoding.Default))
        {
          // Reads the whole file with the system default encoding, and replaces every occurrence
          // of "unknown-8bit" in the text with that encoding's BodyName before parsing.
          TextReader oText = new StringReader(oReader.ReadToEnd().Replace("unknown-8bit", Encoding.Default.BodyName));

          XmlDocument oXmlMsgIDs = new XmlDocument();
          // With XmlResolver null, external DTDs or entities that the file refers to are not
          // fetched.
          oXmlMsgIDs.XmlResolver = null;

          oXmlMsgIDs.Load(oText);

          return oXmlMsgIDs;
        }
      }
      catch (Exception ex)
      {
        strErrMsg += string.Format("Message IDs XML file ({0}) access error: {1}", Path.GetFileName(strXmlFilename), ex.Message);
        return null;
      }
    }

    /// <summary>
    /// Tries .new first, then .xml, then .old, and the first that loads is used. .new comes first
    /// because MMsgIDsToFile leaves its newest data there if it stops before renaming. strErrMsg
    /// keeps the errors from failed attempts even when a later file loads.
    /// </summary>
    public void MMsgIDsFromFile(oclConfig oConfig, oclPop3Accounts oPop3Accounts, out string strLogMsg, out string strErrMsg)
    {
      strErrMsg = string.Empty;
      XmlDocument oXmlMsgIDs;

      string strCurr = "Doc root";
      string strXml = string.Empty;

      strLogMsg = string.Empty;

      oXmlMsgIDs = this.OpenXMLFile(oConfig, XMLExt.New, ref strErrMsg);
      if (oXmlMsgIDs != null) strLogMsg = string.Format("Read MessageIDs XML file ({0})", "new");
      //zkusim xml
      if (oXmlMsgIDs == null)
      {
        oXmlMsgIDs = this.OpenXMLFile(oConfig, XMLExt.Reg, ref strErrMsg);
        if (oXmlMsgIDs != null) strLogMsg = string.Format("Read MessageIDs XML file ({0})", "xml");
      } 
      //zkusim old
      if (oXmlMsgIDs == null) 
      {
        oXmlMsgIDs = this.OpenXMLFile(oConfig, XMLExt.Old, ref strErrMsg);
        if (oXmlMsgIDs != null) strLogMsg = string.Format("Read MessageIDs XML file ({0})", "old");
      }
      if (oXmlMsgIDs == null)
      {
        strLogMsg = "MessageIDs XML file not found.";
        return;
      }

      long lngToRead = 0;

      try
      {
        //prvni zanoreni, POP3 account elementy
        strXml = oXmlMsgIDs.DocumentElement.OuterXml;
        foreach (XmlNode nodeAccount in oXmlMsgIDs.DocumentElement.ChildNodes)
        {
          strXml = nodeAccount.OuterXml;

          string strNodeName = nodeAccount.Name;

          // Skips child nodes with other names, accounts without a Server or Username, and
          // accounts that FindByKey does not return. Their IDs get no entry in mTempData, so the
          // next save does not write them.
          if (strNodeName == XML_Pop3Account)
          {

            strCurr = "POP3 Account";

            string strPop3Server = string.Empty;
            string strPop3Login = string.Empty;
            foreach (XmlAttribute att in nodeAccount.Attributes)
            {
              strNodeName = att.Name;
              switch (strNodeName)
              {
                case XML_Pop3Account_Server:
                  strPop3Server = att.Value;
                  break;
                case XML_Pop3Account_Login:
                  strPop3Login = att.Value;
                  break;
              }
            }
            if (!string.IsNullOrEmpty(strPop3Server) && !string.IsNullOrEmpty(strPop3Login))
            {
              string strKeyPop3Account = oclPop3Account.MMakeKey(strPop3Server, strPop3Login);
              oclPop3Account oPop3Account = oPop3Accounts.FindByKey(strKeyPop3Account);
              if (oPop3Account != null)
              {
                oclPop3AccountTemp oPop3Entry = this.MGetPop3AccountEntry(oPop3Account);
                //druhe zanoreni, child elementy, obsahove message idcka
                foreach (object obj in nodeAccount.ChildNodes)
                {
                  oclIncMsgID oIncMsgID = XmlNodeToMsgID((XmlNode)obj, ref strErrMsg);
                  if (oIncMsgID != null)
                  {
                    // Dictionary.Add throws if the key is already present, for example when an ID
                    // appears twice under one account. The outer catch then ends parsing: IDs read
                    // so far stay loaded, and the count is not added to the log message.
                    oPop3Entry.PIncMsgIDs.Add(oIncMsgID.PID, oIncMsgID);
                    lngToRead++;
                  }
                }
              } //end of test na existenci pop3 accountu
            }
          } //end of test na typ nodu
        } //end of foreach na child nody
        strLogMsg = strLogMsg + string.Format(" total count: {0}", lngToRead);
      }
      catch (Exception ex)
      {
        // The error text names the part being read and shows at most the first 80 characters of
        // the current node's XML, with line breaks written as <crlf>. A 200-character node, for
        // example, is cut to 80.
        strErrMsg += string.Format("{0}: {1}, parsing XML: {2}...\r\n",
          ex.Message, strCurr, ((strXml.Length >= 81) ? strXml.Remove(80) : strXml).Replace("\r\n", "<crlf>"));
      }
    }

    /// <summary>
    /// Returns an oclIncMsgID for a MessageID element; for a node with any other name, or on an
    /// error (which is appended to strErrMsg), it returns null.
    /// </summary>
    static oclIncMsgID XmlNodeToMsgID(XmlNode nodeID, ref string strErrMsg)
    {
      string strXml = string.Empty;
      string strCurr = string.Empty;
      oclIncMsgID oMsgID = null;

      try
      {
        strXml = nodeID.OuterXml;

        string strNodeName = nodeID.Name;

        if (strNodeName == XML_MessageID)
        {
          strCurr = "Message ID";

          // An ID without a FirstSeen attribute keeps DATE_FirstSeen_Default, and one without
          // TooBig stays not too big with size 1.
          oMsgID = new oclIncMsgID(nodeID.InnerText);

          foreach (XmlAttribute att in nodeID.Attributes)
          {
            strNodeName = att.Name;
            switch (strNodeName)
            {
              case XML_MessageID_FirstSeen:
                oMsgID.PFirstSeen = oclConfig.InternationalDateRead(att.Value, true, DateTime.Now);
                break;
              case XML_MessageID_TooBig:
                oMsgID.PTooBig = true;
                int oMsgSize;
                if (int.TryParse(att.Value, out oMsgSize)) oMsgID.PMsgSize = oMsgSize;
                break;
            }
          }
          return oMsgID;
        }
        else
        {
          return null;
        }
      }
      catch (Exception ex)
      {
        strErrMsg += string.Format("{0}: {1}, parsing XML: {2}...\r\n",
          ex.Message, strCurr, ((strXml.Length >= 81) ? strXml.Remove(80) : strXml).Replace("\r\n", "<crlf>"));
        return null;
      }
    }

    /// <summary>
    /// Deletes .old, saves to .new, and then, only if .new is non-empty, moves .xml to .old and
    /// .new to .xml. File.Move throws when its target exists, so .old is deleted first and .xml is
    /// moved away before .new takes its name. If the second move fails, .old holds the prior data
    /// and .new the new data, and MMsgIDsFromFile can read both.
    /// </summary>
    public bool MMsgIDsToFile(oclConfig oConfig, out string strErrMsg, out int totalMsgIDsCount)
    {
      strErrMsg = string.Empty;

      string OldMsgIDsXML = this.MsgIDsXMLCompleteFileName(oConfig, XMLExt.Old);
      string NewMsgIDsXML = this.MsgIDsXMLCompleteFileName(oConfig, XMLExt.New);
      string RegMsgIDsXML = this.MsgIDsXMLCompleteFileName(oConfig, XMLExt.Reg);
      lock (this.lockSyncWriteMsgIDs)
      {
        //1st delete old file
        try
        {
          if (File.Exists(OldMsgIDsXML)) File.Delete(OldMsgIDsXML);
        }
        catch (Exception ex)
        {
          strErrMsg = string.Format("Error deleting old message IDs xml file ({0}): {1}", Path.GetFileName(OldMsgIDsXML),
            ex.Message);
          // This early return sets the count to zero; on other failures the count comes from
          // MsgIDsToFile as it was when that failed.
          totalMsgIDsCount = 0;
          return false;
        }
        //2nd save data into new file
        if (MsgIDsToFile(NewMsgIDsXML, out strErrMsg, out totalMsgIDsCount))
        {
          //3rd if the new file was created and it's |length|>0, rename it to target file
          if (new FileInfo(NewMsgIDsXML).Length > 0)
          {
            string strOperation = string.Empty;
            try
            {
              strOperation = "rename .xml to .old";
              if (File.Exists(RegMsgIDsXML))
              {
                File.Move(RegMsgIDsXML, OldMsgIDsXML);
              }
              strOperation = "rename .new to .xml";
              File.Move(NewMsgIDsXML, RegMsgIDsXML);
            }
            catch (Exception ex)
            {
              strErrMsg = string.Format("Error completing Write Message IDs, phase {0}: {1}",
                strOperation, ex.Message);
              return false;
            }
            return true;
          }
          else
          {
            strErrMsg = "New MsgIDs XML file size = 0";
            return false;
          }
        }
        else //chyba pri MsgIDsToFile
        {
          return false;
        }
      }
    } //end of MMsgIDsToFile

    /// <summary>
    /// Builds the whole document in memory and writes it with a single Save. If any account fails
    /// to serialise, nothing is written and false is returned. A blank path throws instead of
    /// returning false.
    /// </summary>
    private bool MsgIDsToFile(string strMsgIDsXML, out string strErrMsg, out int totalMsgIDsCount)
    {
      if (string.IsNullOrWhiteSpace(strMsgIDsXML))
      {
        throw new ArgumentNullException("strMsgIDsXML");
      }

      totalMsgIDsCount = 0;
      strErrMsg = string.Empty;

      XmlDocument oXMLMsgIDs = new XmlDocument();
      XmlNode rootNode = oXMLMsgIDs.CreateElement(oclServiceData.XML_Root_MsgIDs);
      oXMLMsgIDs.AppendChild(rootNode);

      foreach (oclPop3AccountTemp oPop3Account in this.mTempData.Values)
      {
        try
        {
          oPop3Account.MsgIDsToXml(ref oXMLMsgIDs, ref rootNode, ref totalMsgIDsCount);
        }
        catch (Exception ex)
        {
          strErrMsg = string.Format("Error constructing XML Account node ({0}) for Message IDs: {1}",
            oclPop3Account.MMakeKey(oPop3Account.PPop3Server, oPop3Account.PPop3Login), ex.Message);
          return false;
        }
      }

      try
      {
        oXMLMsgIDs.Save(strMsgIDsXML);
      }
      catch (Exception ex)
      {
        strErrMsg = string.Format("Error writing Message IDs to XML file ({0}): {1}", Path.GetFileName(strMsgIDsXML),
          ex.Message);
        return false;
      }
      return true;
    } //end of MsgIDsToFile
    /// <summary>
    /// Builds a label for log lines after mapping the option through
    /// SslOptionWithoutCertifValidation. Explicit gives " (SSL)", ExplicitTLS12 gives " (TLS)", and
    /// Auto or any other value gives an empty string. The leading space lets callers append the
    /// label directly.
    /// </summary>
    public static string MSslOptionForLog(RenroLin.oclVBSmtpClient.SSLOption sslOption)
    {
      string sslOptionForLog = string.Empty;
      switch (TalneFen.oclConfig.SslOptionWithoutCertifValidation(sslOption))
      {
        case RenroLin.oclVBSmtpClient.SSLOption.Auto:
          break;
        case RenroLin.oclVBSmtpClient.SSLOption.Explicit:
          sslOptionForLog = " (SSL)";
          break;
        case RenroLin.oclVBSmtpClient.SSLOption.ExplicitTLS12:
          sslOptionForLog = " (TLS)";
          break;
      }
      return sslOptionForLog;
    }
    /// <summary>
    /// Reg names the .xml file; New and Old are the files used during rotation.
    /// </summary>
    public enum XMLExt { New, Old, Reg };
  }
}
