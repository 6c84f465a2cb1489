using System;
using System.Collections.Generic;
using PmgResources.Properties;

namespace TalneFen
{
	/// <summary>
	/// recipient (class with getter and setter only)
	/// </summary>
	public class oclRecipient : ICloneable
	{
		/// <summary>
		/// local SMTP address of recipient
		/// </summary>
		public string PSmtpAddress { get; set; }

		/// <summary>
		/// POP3-account for recipient
		/// </summary>
		public oclPop3Account PPop3Account { get; set; }

		/// <summary>
		/// routing-info if POP3-account serves for more than one recipient
		/// for example: a keyword
		/// </summary>
		public string PRoutingInfo { get; set; }

		/// <summary>
		/// unroutable messages to be sent to this recipient?
		/// </summary>
		public bool PSendUnroutable { get; set; }

		/// <summary>
		/// log-message to be sent to this recipient?
		/// </summary>
		public bool PSendLogMessage { get; set; }

		/// <summary>
		/// don't retrieve (only log)
		/// </summary>
		public bool PDontRetrieve { get; set; }

		/// <summary>
		/// don't delete (only log)
		/// </summary>
		public bool PDontDelete { get; set; }

		/// <summary>
		/// maximum message size in bytes
		/// </summary>
		public int PMaxMessageSize { get; set; }

		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="oConfig">general configuration object</param>
		public oclRecipient(oclConfig oConfig)
		{
			PSendUnroutable = false;
			PSendLogMessage = false;
			PDontRetrieve = false;
			PDontDelete = false;
			moConfig = oConfig;
		}

		/// <summary>
		/// POP3-server for this recipient (if he has a POP3-account)
		/// </summary>
		public string PPop3Server
		{
			get
			{
				if (PPop3Account != null)
					return PPop3Account.PPop3Server;
				else
					return moConfig.PLabelNotSelected;
			}
		} //PPop3Server

		/// <summary>
		/// POP3-user name for this recipient (if he has a POP3-account)
		/// </summary>
		public string PPop3UserName
		{
			get
			{
				if (PPop3Account != null)
					return PPop3Account.PPop3UserName;
				else
					return String.Empty;
			}
		} //PPop3UserName

		/// <summary>
		/// count rules that relate to this recipient
		/// </summary>
		/// <param name="oRules">all rules</param>
		/// <param name="strList">list of their names */</param>
		/// <returns></returns>
		public int MGetNumberOfRelatedRules(oclRules oRules, out string strList)
		{
			int iRet = 0;
			strList = String.Empty;

            foreach (oclRule oRule in oRules.PList)
            {
                // Compares references, so a clone made with Clone is not counted as the same
                // recipient.
                if (oRule.PDest1 == this || oRule.PDest2 == this) // recipient always stored by reference
                {
                    iRet++;
                    // Names are joined as "A, B, C"; strList stays empty when the count is 0.
                    strList += (String.IsNullOrEmpty(strList) ? String.Empty : ", ") + oRule.PstrDisplayname;
                }
            }

			return iRet;
		}

		/// <summary>
		/// read a line from a recipients-file in cs-format (tab separated)
		/// </summary>
		/// <param name="strLine">line to read</param>
		/// <param name="oPop3Accounts">all POP3-accounts</param>
		/// <returns>true if OK</returns>
		public bool MFromFileLine(string strLine, oclPop3Accounts oPop3Accounts)
		{
			return mFromLine(strLine, oPop3Accounts, '\t');
		}

		/// <summary>
		/// read a line from a recipients-file in ini-format (comma separated)
		/// </summary>
		/// <param name="strLine">line to read</param>
		/// <param name="oPop3Accounts">all POP3-accounts</param>
		/// <returns></returns>
		public bool MFromIniLine(string strLine, oclPop3Accounts oPop3Accounts)
		{
			return mFromLine(strLine, oPop3Accounts, ',');
		}

		private bool mFromLine(string strLine, oclPop3Accounts oPop3Accounts, char chSEP)
		{
			// Both file formats share this parser and differ only in the separator; a quoted field
			// that holds the separator is still split.
			string[] arrayPropStrings = strLine.Split(new Char[] { chSEP });

			// Seven fields are required, the eighth (max size) is optional; with fewer than seven
			// the properties keep their previous values.
			bool fOK = arrayPropStrings.Length >= 7;
			if (fOK)
			{
				PSmtpAddress = oclConfig.NoQuotes(arrayPropStrings[0]);
				PPop3Account = oPop3Accounts.FindByKey(arrayPropStrings[1]);
				PRoutingInfo = oclConfig.NoQuotes(arrayPropStrings[2]);
				PSendUnroutable = oclConfig.StringToBool(arrayPropStrings[3]);
				PSendLogMessage = oclConfig.StringToBool(arrayPropStrings[4]);
				// The sixth field holds the stored "don't retrieve" flag.
				PDontRetrieve = oclConfig.StringToBool(arrayPropStrings[5]);
				PDontDelete = oclConfig.StringToBool(arrayPropStrings[6]);
			}
			// Runs even when the line is rejected, so a short line still resets the size to 0;
			// "a,b,c,d,e,f,g,5000" gives 5000.
			PMaxMessageSize = arrayPropStrings.Length > 7 ? oclConfig.StringToInt(arrayPropStrings[7], -0) : 0;

			// A line is accepted only with at least seven fields and an address containing "@";
			// the field count alone is not enough.
			return (!String.IsNullOrEmpty(PSmtpAddress) && PSmtpAddress.IndexOf("@") != -1) && fOK;
		}

		/// <summary>
        /// build tab-separated string to be written to a CSV-file
		/// </summary>
		/// <returns>finished string</returns>
		public string MToFileLineCsv()
		{
			return mToFileLine('\t');
		}

		/// <summary>
		/// build comma-separated string to be written to an INI-file
		/// </summary>
		/// <returns>finished string</returns>
		public string MToFileLineIni()
		{
			return mToFileLine(',');
		}

		private string mToFileLine(char charSEP)
		{
			// Field order must match mFromLine's indexes; the account is saved by its key and
			// looked up again with FindByKey on load.
			return PSmtpAddress + charSEP +
				(PPop3Account == null ? String.Empty : PPop3Account.PstrKey) + charSEP +
				PRoutingInfo + charSEP +
				oclConfig.BoolToString(PSendUnroutable) + charSEP +
				oclConfig.BoolToString(PSendLogMessage) + charSEP +
				oclConfig.BoolToString(PDontRetrieve) + charSEP +
				oclConfig.BoolToString(PDontDelete) + charSEP +
				PMaxMessageSize;
		}

		/// <summary>
		/// dispatch the routing info into the nomenclatures we need
		/// </summary>
		/// <param name="fForwardAll">forward all messages?</param>
		/// <param name="listKW">list of keywords</param>
		/// <param name="listSmtpAddr">list of additional SMTP addresses</param>
		/// <param name="fSmtpLoginPriority">special delivery to the POP3-account owner's main address</param>
		public void MDispatchRoutingInfo(
			out bool fForwardAll,
			out List<string> listKW,
			out List<string> listSmtpAddr,
			out bool fSmtpLoginPriority
			)
		{
			// All outputs start false or null; callers must treat a null list as "none", since
			// lists are created only on first use.
			fForwardAll = false;
			fSmtpLoginPriority = false;
			listKW = null;
			listSmtpAddr = null;
			if (!String.IsNullOrEmpty(PRoutingInfo))
			{
				string[] arrayDest = PRoutingInfo.Split(new Char[] { ';' });
				for (int i = 0; i < arrayDest.Length; i++)
				{
					// Entries are trimmed, so "kw1; kw2" yields "kw1" and "kw2"; an empty entry
					// from ";;" becomes an empty keyword.
					arrayDest[i] = arrayDest[i].Trim();
					if (arrayDest[i].IndexOf('@') >= 0)
					{	// SMTP-address
						// The recipient's own address is skipped so it is not added a second time
						// as an extra destination.
						if (!arrayDest[i].Equals(PSmtpAddress, StringComparison.CurrentCultureIgnoreCase))
						{
							// This marker sets a flag instead of being treated as an address.
							if (arrayDest[i].Equals("LOGIN@SMTP", StringComparison.InvariantCultureIgnoreCase))
								fSmtpLoginPriority = true;
							else
							{
								if (listSmtpAddr == null)
									listSmtpAddr = new List<string>();
								listSmtpAddr.Add(arrayDest[i]);
							}
						}
					}
					else if (String.Equals(arrayDest[i], ROUTING_JOKER.ToString()))
					{	// joker: forward all
						fForwardAll = true;
					}
					else
					{	// keyword
						if (listKW == null)
							listKW = new List<string>();
						listKW.Add(arrayDest[i]);
					}
				}
			}
		} //MDispatchRoutingInfo

		/// <summary>
		/// format routing info critera for presentation
		/// </summary>
		public string PRoutingCritToString
		{
			get
			{
				bool fForwardAll;
				List<string> listKW, listSmtpAddr;
				bool fSmtpLoginPriority;

				MDispatchRoutingInfo(out fForwardAll, out listKW, out listSmtpAddr, out fSmtpLoginPriority);

				// The joker takes priority over keywords for display; extra addresses never appear
				// here.
				return fForwardAll ?
					Resources.RECIP_AllMessages :
					listKW == null ?
					String.Empty :
					String.Join(", ", listKW.ToArray());
			}
		} //PRoutingCritToString

		/// <summary>
		/// duplicate
		/// </summary>
		/// <returns></returns>
		public object Clone()
		{
			// Shallow copy: the clone shares the same POP3-account object and configuration.
			return this.MemberwiseClone() as oclRecipient;
		}

		/// <summary>
		/// joker for routing
		/// </summary>
		public const char ROUTING_JOKER = '*';

		/// <summary>
		/// option that meant: all recipients are kept in POP3-account-pearls
		/// </summary>
		/// <remarks>since 2.13</remarks>
		public const Int32 OUTGOINGOPT_Default = 0;

		/// <summary>
		/// option that means: outgoing is forbidden
		/// </summary>
		/// <remarks>since 2.13</remarks>
		public const Int32 OUTGOINGOPT_Forbidden = -1;

		private oclConfig moConfig; // general configuration object
	}
}
