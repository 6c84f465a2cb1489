/*
 * Reads and writes an account's settings as a tab-separated line or a comma-separated ini line,
 * and derives further state from them. Both parsers fill missing optional fields with defaults and
 * then call AccountSuppTask. That call resolves the envelope header mask from the config ini and
 * scans the comment for keywords such as SaveToDisk, spam-a and VCheck. Each writer emits fields
 * in the order its parser reads them. Other methods relate the account to recipients and rules by
 * reference identity, build the routing atom list that M_ValidateMailAddress consults, and reload
 * the left-company list when its file changes.
 */
using System;
using System.IO;
using System.Collections.Generic;
using GenUtilC;
using RenroLin;

namespace TalneFen {
  /// <summary>
  /// part of class oclPop3Account: implements from-to-file and related methods
  /// </summary>
  public partial class oclPop3Account {
    #region methods
    #region envelope header stuff
    /// <summary>
    /// Splits "Name*N" into header name and occurrence. "Delivered-To*2" gives "Delivered-To" and
    /// 2, while "X-RCPT-TO*0" or "X-RCPT-TO*x" gives occurrence 1. A value without '*' is the name
    /// itself with occurrence 1, LABEL_NONE in any case becomes an empty name, and pieces after a
    /// second '*' are ignored.
    /// </summary>
    public void MGetRoutingInfoHeaderWithOccur(string strPiece) {
      // Null becomes empty so Split cannot throw; empty text then yields one piece and lands in
      // the single-piece branch with an empty name.
      if ( string.IsNullOrEmpty( strPiece ) ) strPiece = string.Empty;
      string[] parrPieces = strPiece.Split( new char[] { '*' } );
      if ( parrPieces.Length >= 2 ) {
        PstrEnvelopeInfoHeader = parrPieces[0];
        int intOccurr;
        if ( int.TryParse( parrPieces[1], out intOccurr ) ) {
          PintEnvelopeInfoHeaderOccurr = ( intOccurr >= 1 ) ? intOccurr : 1;
        } else PintEnvelopeInfoHeaderOccurr = 1;
      } else {
        PstrEnvelopeInfoHeader = ( string.Compare( strPiece, LABEL_NONE, true ) == 0 ) ? string.Empty : strPiece;
        PintEnvelopeInfoHeaderOccurr = 1;
      }
    }

    #region handle envelope header
    /// <summary>
    /// derive mask from known envelope information header field names
    /// </summary>
    public void MGetEnvelopeHeaderMask(oclConfig oConfig) {
      // A missing header or "Received" gets no mask; both clear the keyword flag and the mask.
      if (string.IsNullOrEmpty(PstrEnvelopeInfoHeader) || string.Equals(PstrEnvelopeInfoHeader, "Received", StringComparison.InvariantCultureIgnoreCase)) {
        PfEnvelopeHeaderKW = false;
        PstrEnvelopeHeaderMask = string.Empty;
        return;
      }

      // Default mask per known header name, compared case-insensitively, using the placeholders
      // {KW} and {Addr}. Delivered-To gets "*-{KW}@*", Original-Recipient gets "rfc822;{Addr}",
      // and every other header gets "{Addr}".
      string strDefaultMask;
      if (string.Equals(PstrEnvelopeInfoHeader, "Delivered-To", StringComparison.InvariantCultureIgnoreCase)) {
        strDefaultMask = string.Format("*-{0}@*", "{KW}");
      } else if (string.Equals(PstrEnvelopeInfoHeader, "X-RCPT-TO", StringComparison.InvariantCultureIgnoreCase)) {
        strDefaultMask = "{Addr}";
      } else if (string.Equals(PstrEnvelopeInfoHeader, "X-Envelope-TO", StringComparison.InvariantCultureIgnoreCase)) {
        strDefaultMask = "{Addr}";
      } else if (string.Equals(PstrEnvelopeInfoHeader, "Envelope-TO", StringComparison.InvariantCultureIgnoreCase)) {
        strDefaultMask = "{Addr}";
      } else if (string.Equals(PstrEnvelopeInfoHeader, "X-POP3-Rcpt", StringComparison.InvariantCultureIgnoreCase)) {
        strDefaultMask = "{Addr}";
      } else if (string.Equals(PstrEnvelopeInfoHeader, "Original-Recipient", StringComparison.InvariantCultureIgnoreCase)) {
        strDefaultMask = string.Format("rfc822;{0}", "{Addr}");
      } else {
        strDefaultMask = "{Addr}";
      }


      // The mask stored in the config ini under the header name, in the envelope mask section,
      // takes the place of the default.
      oclIniReader oReader = new oclIniReader(oConfig.ConfigIniFile);
      string strMask = oReader.ReadCreateString("Envelope information Header Masks", this.PstrEnvelopeInfoHeader, strDefaultMask);

      // check mask
      bool fWruteIni = true;
      // A mask is accepted only if it contains {KW} or {Addr} in any case and StringLike does not
      // throw when matching a sample address against it. A rejected mask is written under a key
      // that names the error, and the default is then stored and used.
      this.PfEnvelopeHeaderKW = strMask.ToLower().Contains("{KW}".ToLower());
      bool fHasAddr = strMask.ToLower().Contains("{Addr}".ToLower());
      if (!this.PfEnvelopeHeaderKW && !fHasAddr) {
        oReader.Write("Envelope information Header Masks", string.Format("{0} - illegal value - must contain {1} or {2}", PstrEnvelopeInfoHeader, "{KW}", "{Addr}"), strMask);
        fWruteIni = false;
      } else {
        try {
          oclUtilC.StringLike("someone@mail.example", strMask);
        } catch (Exception) {
          oReader.Write("Envelope information Header Masks", string.Format("{0} - illegal value (like operator excecption)", PstrEnvelopeInfoHeader), strMask);
          fWruteIni = false;
        }
      }
      if (!fWruteIni) {
        strMask = strDefaultMask;
        // Overwrites the configured entry with the default, so the next load reads a mask that
        // passed the checks.
        oReader.Write("Envelope information Header Masks", this.PstrEnvelopeInfoHeader, strMask);
      }
      // recheck
      PfEnvelopeHeaderKW = strMask.ToLower().Contains("{KW}".ToLower());
      // Only masks without {KW} go through RemoveBrackets; for example "{Addr}" is passed to it,
      // while "*-{KW}@*" is stored unchanged.
      if (!PfEnvelopeHeaderKW) {
        strMask = oclInetMail.RemoveBrackets(strMask);
      }
      this.PstrEnvelopeHeaderMask = strMask;
    }
    #endregion handle envelope header
    #endregion envelope header stuff

    /// <summary>
    /// count recipients with as betr to this account
    /// </summary>
    public int MGetNumberOfRelatedRecipients(oclRecipients oRecipients, out int intCntUnroutDest
        , out bool fManySelectiveRecips ) {
      // Counts recipients bound to this exact object (reference identity, not key equality) and
      // how many of them have PSendUnroutable. It also flags when at least 5 of them have routing
      // info not starting with '*'. Counting stops once the flag is set, so it is a threshold, not
      // a total: routing infos "a", "**", "b", "c", "d", "e" set it at "e".
      int intResult = 0;
      intCntUnroutDest = 0;
      fManySelectiveRecips = false;
      int intCntSelRecips = 0;
      foreach ( oclRecipient oRecip in oRecipients.PList ) {
        if ( object.ReferenceEquals( this, oRecip.PPop3Account ) ) {
          intResult++;
          if ( oRecip.PSendUnroutable ) intCntUnroutDest++;
          if ( !fManySelectiveRecips && !string.IsNullOrEmpty( oRecip.PRoutingInfo ) && oRecip.PRoutingInfo[0] != '*' ) {   // not only ** - number of selective recipients above max
            intCntSelRecips++;
            fManySelectiveRecips = intCntSelRecips >= 5;
          }
        }
      }
      return intResult;
    }

    /// <summary>
    /// Returns at the first recipient bound to this instance; returns false for an empty list.
    /// </summary>
    public bool MHasAtLeastOneRecipient(oclRecipients oRecipients) {
      foreach ( oclRecipient oRecip in oRecipients.PList ) {
        if ( object.ReferenceEquals( this, oRecip.PPop3Account ) ) return true;
      }
      return false;
    }

    /// <summary>
    /// Counts rules bound to this instance and joins their display names with ", ": rules R1 and R2
    /// give 2 and "R1, R2", and no match gives 0 and an empty string.
    /// </summary>
    public int MGetNumberOfRelatedRules(oclRules oRules, out string strList) {
      int intResult = 0;
      strList = string.Empty;
      foreach (oclRule oRule in oRules.PList ) {
        if (object.ReferenceEquals(this, oRule.PThisPop3Account)) {
          intResult++;
          strList += (string.IsNullOrEmpty(strList) ? string.Empty : ", ") + oRule.PstrDisplayname;
        }
      }
      return intResult;
    }

    /// <summary>
    /// get dest addresses that are not forwardible or not in-domain (only notification desired)
    /// </summary>
    public List<string> MGetUnroutableDest(oclRecipients oRecipients) {
      // Makes up to two passes over this account's recipients. The first keeps only those with
      // PSendUnroutable, and if none match, the second takes every address. Recipients a
      // (unroutable) and b give [a], two routable ones give [a, b], and no recipients give an
      // empty list after both passes.
      bool fPref = true;
      List<string> liResults = new List<string>();
      while (true) {
        foreach (oclRecipient oRecip in oRecipients.PlistRecipients4Pop3Account(this)) {
          if (!fPref || oRecip.PSendUnroutable) liResults.Add(oRecip.PSmtpAddress);
        }
        // The second pass runs only when the first found nothing; otherwise the loop ends.
        if ((liResults.Count == 0) && fPref) fPref = false;
        else break;
      }
      return liResults;
    }


    /// <summary>
    /// parse tab-separated line
    /// </summary>
    /// <param name="strLine">file input line</param>
    /// <returns>successful?</returns>
    public bool MFromFileLine(string strLine, oclConfig oConfig, bool fPop3PasswordsClearText) {
      // Fields 0 to 14 are required. With fewer they are skipped and the method returns false,
      // though the optional fields and AccountSuppTask still run. The password is kept as read or
      // passed through Schluessel with false; MToFileLineCsv calls it with true.
      string[] parrPieces = strLine.Split( new char[] { '\t' } );
      // Strictly more than 14 pieces, that is at least 15 fields.
      bool fEnoughPieces = ( parrPieces.Length > 14 );
      // some are optional - with default
      if ( fEnoughPieces ) {
        this.PPop3Server = oclConfig.NoQuotes( parrPieces[0] );
        this.PPop3UserName = oclConfig.NoQuotes( parrPieces[1] );
        if ( fPop3PasswordsClearText ) {
          this.PPop3Password = oclConfig.NoQuotes( parrPieces[2] );
        } else {
          this.PPop3Password = oclConfig.Schluessel( oclConfig.NoQuotes( parrPieces[2] ), false );
        }
        this.PfTopSupported = oclConfig.StringToBool( parrPieces[3] );
        this.PintPop3Port = oclConfig.StringToInt( parrPieces[4], DEFAULT_Port );
        this.PfDisable = oclConfig.StringToBool( parrPieces[5] );
        this.PintIncomingSizeLimit_kB = oclConfig.StringToInt( parrPieces[6], 0 );
        // Each positive limit also overwrites the config's last incoming size limit, so the most
        // recently parsed account with a limit sets it.
        if ( this.PintIncomingSizeLimit_kB > 0 ) oConfig.PintLastIncomingSizeLimit_kB = this.PintIncomingSizeLimit_kB;
        // Leading and trailing ';' are trimmed; M_ValidateMailAddress later splits this list on
        // ';'.
        this.PstrAddress = oclConfig.NoQuotes( parrPieces[7] ).Trim( new char[] { ';' } );
        this.PfAppendLocalSmtpToAddrValid = oclConfig.StringToBool( parrPieces[8] );
        this.PfUseMsgSubjectForRouting = oclConfig.StringToBool( parrPieces[9] );
        this.PfUseHumanPartForRouting = oclConfig.StringToBool( parrPieces[10] );
        // Stored as "Name*N", the form MakeRoutingInfoHeaderWithOccurr writes.
        this.MGetRoutingInfoHeaderWithOccur( oclConfig.NoQuotes( parrPieces[11] ) );
        this.PfEnvelopeHeaderExclusive = oclConfig.StringToBool( parrPieces[12] );
        this.PfLeaveUnroutableOnServer = oclConfig.StringToBool( parrPieces[13] );
        this.PintDaysBeforeDeleteMsg = oclConfig.StringToInt( parrPieces[14], 0 );
      }
      // optional with default, including left-compan bpunce message and related file
      this.PstrComment = parrPieces.Length > 15 ? parrPieces[15] : string.Empty;
      // A missing bounce field becomes LABEL_NONE, which the private setter turns into both flags
      // false.
      this.PstrUnknownInDomainBounce = parrPieces.Length > 16 ? parrPieces[16] : LABEL_NONE;
      this.PstrLeftCompanyBounce = parrPieces.Length > 17 ? parrPieces[17] : LABEL_NONE;
      this.PstrLeftCompanyListFile = parrPieces.Length > 18 ? parrPieces[18] : string.Empty;
      // A missing SSL field means no SSL.
      this.PSslOption = parrPieces.Length > 19 ? oclConfig.StringToSslOption( parrPieces[19].Trim(), true ) : oclVBSmtpClient.SSLOption.None;
      this.PfTooBigSendBounceMsg = parrPieces.Length <= 20 ? false : oclConfig.StringToBool( parrPieces[20] );


      ////suppl task
      AccountSuppTask( oConfig );

      // Success needs a server, a user name and all required fields.
      return ( !string.IsNullOrEmpty( this.PPop3Server ) && !string.IsNullOrEmpty( this.PPop3UserName ) ) && fEnoughPieces;
    }  // end of MFromFileLine



    /// <summary>
    /// parse from-file line
    /// </summary>
    /// <param name="strLine">from-file line</param>
    /// <returns>successful?</returns>
    public bool MFromIniLine(string strLine, oclConfig oConfig, bool fPop3PasswordsClearText)
    {
        // Comma-separated format. User name and comment pass through SafeCommaSep with false,
        // where MToFileLineIni uses true. At least 6 pieces are required, and the defaults for
        // absent fields differ from the tab format: human-part routing defaults to true and
        // append-local to false.
        string[] arrPieces = strLine.Split( new char[] { ',' }, StringSplitOptions.None );
        bool fEnoughPieces = arrPieces.Length >= 6;
        // some are optional
        if ( fEnoughPieces ) {
          this.PPop3Server = arrPieces[0].Trim();
          this.PPop3UserName = oclConfig.SafeCommaSep( arrPieces[1].Trim(), false );
          this.PPop3Password = ( fPop3PasswordsClearText ) ? arrPieces[2].Trim() : oclConfig.Schluessel( arrPieces[2].Trim(), false );
          this.PfDisable = oclConfig.StringToBool( arrPieces[3].Trim() );
          this.PstrAddress = oclConfig.NoQuotes( arrPieces[4] ).Trim( new char[] { ';' } );
          this.PfTopSupported = oclConfig.StringToBool( arrPieces[5].Trim() );
        }
        // Leave-unroutable, subject routing and envelope header are read only as a group; with 8
        // pieces all three fall back to their defaults.
        if ( arrPieces.Length >= 9 ) {
          this.PfLeaveUnroutableOnServer = oclConfig.StringToBool( arrPieces[6].Trim() );
          this.PfUseMsgSubjectForRouting = oclConfig.StringToBool( arrPieces[7].Trim() );
          this.MGetRoutingInfoHeaderWithOccur( oclConfig.NoQuotes( arrPieces[8] ) );
        } else {
          this.PfLeaveUnroutableOnServer = false;
          this.PfUseMsgSubjectForRouting = false;
          this.MGetRoutingInfoHeaderWithOccur( string.Empty );
        }
        this.PfUseHumanPartForRouting = arrPieces.Length >= 10 ? oclConfig.StringToBool( arrPieces[9].Trim() ) : true;
        this.PintPop3Port = arrPieces.Length >= 11 ? oclConfig.StringToInt( arrPieces[10], DEFAULT_Port ) : DEFAULT_Port;
        this.PintDaysBeforeDeleteMsg = arrPieces.Length >= 12 ? oclConfig.StringToInt( arrPieces[11], 0 ) : 0;
        this.PstrComment = arrPieces.Length >= 13 ? oclConfig.SafeCommaSep( arrPieces[12].Trim(), false ) : string.Empty;
        this.PfAppendLocalSmtpToAddrValid = arrPieces.Length >= 14 ? oclConfig.StringToBool( arrPieces[13].Trim() ) : false;
        this.PintIncomingSizeLimit_kB = arrPieces.Length >= 15 ? oclConfig.StringToInt( arrPieces[14].Trim(), 0 ) : 0;
        this.PfEnvelopeHeaderExclusive = ( arrPieces.Length >= 16 ) ? oclConfig.StringToBool( arrPieces[15].Trim() ) : true;
        this.PstrUnknownInDomainBounce = arrPieces.Length >= 17 ? arrPieces[16].Trim() : oclPop3Account.LABEL_NONE;
        this.PstrLeftCompanyBounce = ( arrPieces.Length >= 18 ) ? arrPieces[17].Trim() : oclPop3Account.LABEL_NONE;
        this.PstrLeftCompanyListFile = arrPieces.Length >= 19 ? arrPieces[18].Trim() : oclPop3Account.LABEL_NONE;
        this.PSslOption = arrPieces.Length >= 20 ? oclConfig.StringToSslOption( arrPieces[19].Trim(), true ) : oclVBSmtpClient.SSLOption.None;
        this.PfTooBigSendBounceMsg = ( arrPieces.Length < 21 ) ? false : oclConfig.StringToBool( arrPieces[20].Trim() );

        ////suppl task
        AccountSuppTask( oConfig );

        // Success needs a server, a user name and the first 6 fields.
        return (!string.IsNullOrEmpty(this.PPop3Server) && !string.IsNullOrEmpty(this.PPop3UserName)) && fEnoughPieces;
    }  // MFromIni

    /// <summary>
    /// suppl task after pop3 account fields have been recognized either from-text or from ini
    /// </summary>
    private void AccountSuppTask(oclConfig oConfig) {
      // Runs after every parse, even one that returns false, because both parsers call it before
      // returning.
      this.MGetEnvelopeHeaderMask( oConfig );
      this.AnalyzeComment( oConfig );
    }

    /// <summary>
    /// analyze comment - keywords etc...
    /// </summary>
    private void AnalyzeComment(oclConfig oConfig) {
      // The display name is cleared on each call. A comment starting with '!' supplies it: for
      // "!Sales NoWarning", the text "Sales NoWarning" goes to Token with a space separator.
      this.PDisplayName = string.Empty;
      // An empty comment returns here, leaving PNoWarn, PSave2Folder, PSpamAssassinUse, PVcheck
      // and PIsBritishTelecom as an earlier call or the constructor left them.
      if ( string.IsNullOrEmpty( this.PstrComment ) ) return;
      if ( this.PstrComment.StartsWith( "!" ) ) {
        string strHelp = PstrComment.Substring( 1 );
        this.PDisplayName = oclUtilC.Token( ref strHelp, " " );
      }
      // Matches the keyword anywhere in the comment, ignoring case.
      this.PNoWarn = this.PstrComment.IndexOf( "NoWarning", StringComparison.InvariantCultureIgnoreCase ) >= 0;

      // save to folder
      // strComment=:SaveToDisk:test3/foo|21
      try {
        this.mstrPath2Save2 = string.Empty;
        // "SaveToDisk" anywhere enables saving, but a subfolder is read only when ':' follows it
        // directly. For ":SaveToDisk:test3/foo|21", the text after that colon goes to Token with a
        // space separator and then with '|'. The first part, filtered by
        // KeepOnlyLettersAndNumbers, becomes the subfolder, and the remainder is parsed as hours.
        int intPosSaveToDisk = this.PstrComment.IndexOf( "SaveToDisk", StringComparison.InvariantCultureIgnoreCase );
        this.PSave2Folder = ( intPosSaveToDisk >= 0 );
        if ( this.PSave2Folder && ( this.PstrComment.Length > ( intPosSaveToDisk + "SaveToDisk".Length ) )
          && ( this.PstrComment[intPosSaveToDisk + "SaveToDisk".Length] == ':' ) ) {
          string strRest = this.PstrComment.Substring( intPosSaveToDisk + "SaveToDisk".Length + 1 );
          string strSubFolderDelhours = oclUtilC.Token( ref strRest, " " );
          this.PSubFolder = oclUtilC.KeepOnlyLettersAndNumbers( oclUtilC.Token( ref strSubFolderDelhours, "|" ) );
          // A subfolder that is empty after filtering turns saving off.
          if ( string.IsNullOrEmpty( this.PSubFolder ) ) this.PSave2Folder = false;
          else {
            int intHours;
            if ( int.TryParse( strSubFolderDelhours.Trim(), out intHours ) ) {
              this.PDelAfterHours = intHours;
            } else {
              this.PDelAfterHours = 0;  // no deletion at all
            }
          }
        }
        // Saving needs a subfolder: SaveToDisk without ':' stays off unless PSubFolder still holds
        // a value from an earlier call.
        if (string.IsNullOrEmpty(PSubFolder)) PSave2Folder = false;
        // Folders are created only when running as a service, and any IO exception disables saving
        // instead of failing the parse.
        if ( oConfig.PfRunningAsService && this.PSave2Folder ) {
          try {
            this.mstrPath2Save2 = Path.Combine( oConfig.PConfigFolder, "Incoming" );
            if ( !Directory.Exists( this.mstrPath2Save2 ) ) Directory.CreateDirectory( this.mstrPath2Save2 );
            this.mstrPath2Save2 = Path.Combine( this.mstrPath2Save2, this.PSubFolder );
            if ( !Directory.Exists( this.mstrPath2Save2 ) ) Directory.CreateDirectory( this.mstrPath2Save2 );
          } catch (Exception ) {
            this.PSave2Folder = false;
          }
        }

      } catch (Exception ) {
      }  // end of try catch saveToDisk

      // use spam assassin?
      // strComment=:spam-a:i
      try {
        // Parameters stay "Nothing" unless "spam-a" is followed directly by ':'. For ":spam-a:i",
        // the text "i" goes to Token and KeepOnlyLettersAndNumbers.
        this.PSpamAssassinParms = "Nothing";
        int intPosSpamAssassin = this.PstrComment.IndexOf( "spam-a", StringComparison.InvariantCultureIgnoreCase );
        this.PSpamAssassinUse = ( intPosSpamAssassin >= 0 );
        if ( this.PSpamAssassinUse && ( this.PstrComment.Length > ( intPosSpamAssassin + "spam-a".Length ) )
          && ( this.PstrComment[intPosSpamAssassin + "spam-a".Length] == ':' ) ) {
          string strRest = this.PstrComment.Substring( intPosSpamAssassin + "spam-a".Length + 1 );
          this.PSpamAssassinParms = oclUtilC.KeepOnlyLettersAndNumbers( oclUtilC.Token( ref strRest, " " ) );
        }
      } catch ( Exception ) {
      }  // end of try catch spam-a


      // valid V-Check?
      // strComment=:VCheck:
      // strComment=:VCheck:delete
      try {
        string strIndexAlwaysDelete = "delete";
        // "-VCheck" is searched first because it also contains "VCheck", and it sets false. Plain
        // "VCheck" sets true and, with ':' after it, sets PVcheckAlwaysDelete when "delete" is a
        // whole '|'-delimited item. A token "x|delete" is wrapped as "|x|delete|" and matches,
        // while "deleted" does not.
        int intPosVCheck = this.PstrComment.IndexOf( "-VCheck", StringComparison.InvariantCultureIgnoreCase );
        if ( intPosVCheck >= 0 ) {
          this.PVcheck = false;
        } else {
          intPosVCheck = this.PstrComment.IndexOf( "VCheck", StringComparison.InvariantCultureIgnoreCase );
          if ( intPosVCheck >= 0 ) {
            this.PVcheck = true;
            if ( ( this.PstrComment.Length > ( intPosVCheck + "VCheck".Length ) )
              && ( this.PstrComment[intPosVCheck + "VCheck".Length] == ':' ) ) {
              string strRest = this.PstrComment.Substring( intPosVCheck + "VCheck".Length + 1 );
              string strParms = "|" + oclUtilC.Token( ref strRest, " " ) + "|";
              this.PVcheckAlwaysDelete = ( strParms.IndexOf( "|" + strIndexAlwaysDelete + "|", StringComparison.InvariantCultureIgnoreCase ) >= 0 );
            }
          }
        }
      } catch ( Exception ) {
      }  // end of try catch Verfied-Mail-Address

      // True when "btconnect" appears anywhere in the comment, ignoring case.
      this.PIsBritishTelecom = this.PstrComment.IndexOf( "btconnect", StringComparison.InvariantCultureIgnoreCase ) >= 0;
    }  // end of MAnalayzeComment

    /// <summary>
    /// represent as tab-seprated line for save to file
    /// </summary>
    /// <returns>file output line</returns>
    public string MToFileLineCsv(bool fPop3PasswordsClearText) {
      // Field order matches MFromFileLine indices 0 to 20. Values are written unquoted, so those
      // positions hold on reread only while no value contains a tab.
      return PPop3Server + "\t" + PPop3UserName + "\t" + ( fPop3PasswordsClearText ? PPop3Password : oclConfig.Schluessel( PPop3Password, true ) ) + "\t"
           + oclConfig.BoolToString( PfTopSupported ) + "\t" + PintPop3Port + "\t" + oclConfig.BoolToString( PfDisable ) + "\t" + PintIncomingSizeLimit_kB + "\t"
           + PstrAddress + "\t" + oclConfig.BoolToString( PfAppendLocalSmtpToAddrValid ) + "\t"
           + oclConfig.BoolToString( PfUseMsgSubjectForRouting ) + "\t" + oclConfig.BoolToString( PfUseHumanPartForRouting ) + "\t"
           + oclEnvelopeHeader.MakeRoutingInfoHeaderWithOccurr( PstrEnvelopeInfoHeader, PintEnvelopeInfoHeaderOccurr ) + "\t"
           + oclConfig.BoolToString( PfEnvelopeHeaderExclusive ) + "\t"
           + oclConfig.BoolToString( PfLeaveUnroutableOnServer ) + "\t"
           + PintDaysBeforeDeleteMsg + "\t"
           + PstrComment + "\t" + PstrUnknownInDomainBounce + "\t" + PstrLeftCompanyBounce + "\t" + PstrLeftCompanyListFile + "\t"
           + oclConfig.SslOptionToString(PSslOption, true) + "\t" + oclConfig.BoolToString( PfTooBigSendBounceMsg );
    }  // end of MToFileLine

    /// <summary>
    /// represent as ini-file line
    /// </summary>
    /// <returns>file output line</returns>
    public string MToFileLineIni(bool fPop3PasswordsClearText)
    {
        // Field order matches MFromIniLine indices 0 to 20. Only user name and comment go through
        // SafeCommaSep, here with true; the other values are written as they are.
        return PPop3Server
            + "," + oclConfig.SafeCommaSep( PPop3UserName, true )
            + "," + ( fPop3PasswordsClearText ? PPop3Password : oclConfig.Schluessel( PPop3Password, true ) )
            + "," + oclConfig.BoolToString( PfDisable )
            + "," + PstrAddress + "," + oclConfig.BoolToString( PfTopSupported ) + "," + oclConfig.BoolToString( PfLeaveUnroutableOnServer )
            + "," + oclConfig.BoolToString( PfUseMsgSubjectForRouting ) + "," + oclEnvelopeHeader.MakeRoutingInfoHeaderWithOccurr( PstrEnvelopeInfoHeader, PintEnvelopeInfoHeaderOccurr )
            + "," + oclConfig.BoolToString( PfUseHumanPartForRouting ) + "," + PintPop3Port + "," + PintDaysBeforeDeleteMsg + "," + oclConfig.SafeCommaSep( PstrComment, true )
            + "," + oclConfig.BoolToString( PfAppendLocalSmtpToAddrValid ) + "," + PintIncomingSizeLimit_kB
            + "," + oclConfig.BoolToString( PfEnvelopeHeaderExclusive ) + "," + PstrUnknownInDomainBounce
            + "," + PstrLeftCompanyBounce + "," + PstrLeftCompanyListFile + "," + oclConfig.SslOptionToString( PSslOption, true ) + "," + oclConfig.BoolToString( PfTooBigSendBounceMsg );
    }  // end of MToFileLineIni

    #region handle in array
    /// <summary>
    /// True when any recipient of this account has PDontDelete. The flag is reset first so a
    /// cleared recipient flag clears it too, and a null or empty list leaves it false.
    /// </summary>
    public void MSetLeaveUnroutableOnServerStatus(oclRecipients oRecipients) {
      List<oclRecipient> oRecips = oRecipients.PlistRecipients4Pop3Account(this);
      this.PfLeaveUnroutableOnServer = false;
      if ((oRecips != null) && (oRecips.Count > 0)) {
        foreach (oclRecipient oRecip in oRecips ) {
          if ( oRecip.PDontDelete ) {
            this.PfLeaveUnroutableOnServer = true;
            break;
          }
        }
      }
    }
    #endregion handle in array

    /// <summary>
    /// Builds one atom per recipient, then one per domain and one per local part from
    /// MDispatchRoutingInfo. A joker-only recipient yields a single atom with empty text and its
    /// lists are dropped. A recipient with an address, 2 domains and 1 local part yields 4 atoms:
    /// address, domain, domain, local part.
    /// </summary>
    public void M_MakeRoutingAtomList(oclRecipients oRecipients) {
      // Rebuilt from scratch on each call, replacing any earlier list.
      this.ParrRoutingCrit = new List<oclRoutingAtom>();
      this.PfOneRecipNoJoker = false;
      foreach ( oclRecipient oRecip in oRecipients.PlistRecipients4Pop3Account( this ) ) {
        bool fJokerOnly;
        List<string> liDomains, liLocalParts;
        bool fInDomainDest;
        oRecip.MDispatchRoutingInfo( out fJokerOnly, out liDomains, out liLocalParts, out fInDomainDest );
        if ( fJokerOnly ) {
          liDomains = null;
          liLocalParts = null;
        } else this.PfOneRecipNoJoker = true;
        oclRoutingAtom oRoutAtom;
        if ( fJokerOnly ) oRoutAtom = new oclRoutingAtom( oRecip, string.Empty, true, false );
        else oRoutAtom = new oclRoutingAtom( oRecip, oRecip.PSmtpAddress, false, true );
        this.ParrRoutingCrit.Add( oRoutAtom );
        if ( liDomains != null ) {
          foreach ( string strDomain in liDomains ) {
            oRoutAtom = new oclRoutingAtom( oRecip, strDomain, false, false );
            this.ParrRoutingCrit.Add( oRoutAtom );
          }
        }
        if ( liLocalParts != null ) {
          foreach ( string strLocalPart in liLocalParts ) {
            oRoutAtom = new oclRoutingAtom( oRecip, strLocalPart, false, true );
            this.ParrRoutingCrit.Add( oRoutAtom );
          }
        }
      }
    }  // end of MMakeRoutingAtomList
    #endregion methods


    /// <summary>
    /// get and compare file date and time
    /// </summary>
    public bool M_GetLeftCompanyList(oclConfig oConfig, out string strErrMsg) {
      // default init
      strErrMsg = string.Empty;
      // No list file configured means no list, and the call succeeds.
      if ( string.IsNullOrEmpty( this.PstrLeftCompanyListFile ) ) {
        this.ParrLeftCompany = null;
        return true;
      }
      string[] arrResult;
      bool fChanges;
      // DataFromFile updates the stored file stamp through ref; on failure its error text is read
      // from the second element of arrResult.
      if ( !oclRule.DataFromFile( oConfig, this.PstrLeftCompanyListFile, ref mdatArrLeftCompanyLastFileDate, out fChanges, out arrResult ) ) {
        strErrMsg = arrResult[1];
        return false;
      }
      // The list is replaced only when a change is reported; otherwise the list loaded earlier
      // stays.
      if ( fChanges ) ParrLeftCompany = arrResult; // changed -> use (even if neither changes nore data)
      return true;
    }  // end of M_GetLeftCompanyList


    /// <summary>
    /// Splits the incoming address at '@' into name and domain with Token. It checks each non-empty
    /// ';'-separated entry of PstrAddress, then, if none matched, the domain-only mode is off and
    /// PfAppendLocalSmtpToAddrValid is set, each routing atom with PfForEnvelope. It returns true
    /// on a match or when no reference was checked at all, so an empty PstrAddress with no envelope
    /// atoms accepts any address.
    /// </summary>
    public bool M_ValidateMailAddress(string strAddrInc, bool fOnlyDomainPart) {
      bool fIsAddrOutbound = false;
      bool fSourceAddr = true;
      string strNameInc = oclUtilC.Token( ref strAddrInc, "@" );
      foreach ( string strAddrRef in this.PstrAddress.Trim().Split( new char[] { ';' } ) ) {
        if ( !string.IsNullOrEmpty( strAddrRef.Trim() ) ) {
          fSourceAddr = false;
          fIsAddrOutbound = oclPop3Account.CompareToMask( strAddrRef, fOnlyDomainPart, strNameInc, strAddrInc );
          if ( fIsAddrOutbound ) break;
        }
      }
      // no source address in addresses part?
      if ( !fIsAddrOutbound && !( fOnlyDomainPart ) && this.PfAppendLocalSmtpToAddrValid ) {
        // ParrRoutingCrit must already be built by M_MakeRoutingAtomList when this loop is
        // reached.
        foreach ( oclRoutingAtom oRoutingAtom in this.ParrRoutingCrit ) {
          if ( oRoutingAtom.PfForEnvelope ) {
            fSourceAddr = false;
            fIsAddrOutbound = oclPop3Account.CompareToMask( oRoutingAtom.PAtom, fOnlyDomainPart, strNameInc, strAddrInc );
            if ( fIsAddrOutbound ) break;
          }
        }
      }
      return ( fIsAddrOutbound || fSourceAddr );
    }

    /// <summary>
    /// The reference's name part must equal the incoming name, ignoring case, unless the reference
    /// has none or only domains are compared. Domains then match when equal, or when the longer one
    /// ends with '.' plus the shorter. "example.org" and "mail.example.org" match either way round,
    /// but "myexample.org" and "example.org" do not, and an empty incoming domain never matches.
    /// </summary>
    private static bool CompareToMask(string strAddrRef, bool fOnlyDomainPart, string strNameInc, string strAddrInc) {
      bool fIsAddrOutbound;
      string strNameRef = oclUtilC.Token( ref strAddrRef, "@" );
      if ( string.IsNullOrEmpty( strNameRef ) || fOnlyDomainPart ) fIsAddrOutbound = true;
      else fIsAddrOutbound = string.Equals( strNameInc, strNameRef, StringComparison.InvariantCultureIgnoreCase );
      if ( fIsAddrOutbound ) {
        if (string.IsNullOrEmpty(strAddrInc)) {
          fIsAddrOutbound = false;
        } else if ( strAddrInc.Length == strAddrRef.Length )
          fIsAddrOutbound = string.Equals( strAddrInc, strAddrRef, StringComparison.InvariantCultureIgnoreCase );
        else if ( strAddrInc.Length < strAddrRef.Length )
          fIsAddrOutbound = strAddrRef.EndsWith( "." + strAddrInc, StringComparison.InvariantCultureIgnoreCase );
        else fIsAddrOutbound = strAddrInc.EndsWith( "." + strAddrRef, StringComparison.InvariantCultureIgnoreCase );
      }
      return fIsAddrOutbound;
    }  // end of CompareToMask
  }  // end of partial oclPop3Account
}
