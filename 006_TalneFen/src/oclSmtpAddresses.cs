#region Using directives
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

using PmgResources.Properties;

#endregion

namespace TalneFen //---------------------------------------------------------
// NO gating symbols in this file because of deserialization.
{
    /// <summary>
    /// Holds SMTP-Adresses and dispatches recipients's SMTP-adresses
    /// according to their Pop3 account they coming from.
    /// </summary>
    public class oclSmtpAddresses
    {
        #region Declarations --------------------------------------

        /// <summary>
        /// Property names used as bound column keys. They must match the property names in
        /// oclSmtpAddress.
        /// </summary>
        public const string PROPNAME_SmtpAddress = "P_strSmtpAddress";
        public const string PROPNAME_SmtpCredStatusLabel = "P_SmtpCredStatusLabel";
        private DateTime datetimeFileLastRead = DateTime.MinValue;

        private List<oclSmtpAddress> mList;
        private oclOutgoing moOutgoing;

        #endregion end of DECLARATIONS --------------------------------------







        /// <summary>
        /// With fOnlyPrimarySmtpAddr set, moOutgoing stays null. Refreshes then neither write the
        /// size totals nor apply the rewrite file, and M_RewriteRealNamesDateFromFile throws.
        /// </summary>
        public oclSmtpAddresses(oclRecipients oRecipients, oclOutgoing oOutgoing, bool fOnlyPrimarySmtpAddr)
        {
            if (fOnlyPrimarySmtpAddr) moOutgoing = null;
            else moOutgoing = oOutgoing;

            MRefresh(oRecipients, fOnlyPrimarySmtpAddr);

        } // end of constructor CSmtpAdresses

        /// <summary>
        /// Use this instead of constructor, just creates a new list.
        /// </summary>
        public void MRefresh(oclRecipients oRecipients, bool fOnlyPrimarySmtpAddr)
        {
            // The list must be built before the rewrite file is applied, because FindItem only
            // marks entries that already exist.
            M_MakeSmtpAddrList(oRecipients, moOutgoing, fOnlyPrimarySmtpAddr);

            if (moOutgoing != null && moOutgoing.P_fRewriteRealNames)
            {
                string errmsg;
                M_RewriteRealNamesDateFromFile(out errmsg);
                // Any file address with no matching entry throws here, so one unknown address in
                // the file stops the whole refresh.
                if (!string.IsNullOrEmpty(errmsg)) throw new Exception("Failed to parse real names test file : " + errmsg);
            }
        }


        public List<oclSmtpAddress> PList
        {
            get { return mList; }
        }



        /// <summary>
        /// Entries merge by case-insensitive address. A new entry takes the given size, and an
        /// existing one merges it through P_NewMaxSize. The principal flag is only ever set, never
        /// cleared, so an address seen both as principal and as alias stays principal.
        /// </summary>
        private oclSmtpAddress MAddToList(string strSmtp, int lngOutgoingMaxSize, oclPop3Account oPop3Account, bool fSmtpLoginPriority, bool fPrincipalStmpAddress)
        {
            // Create a new objekt and add to SmtpAddr-Tabelle (if new)
            // Or find objekt with fitting P_strSmtpAddressAddress

            if (mList == null) mList = new List<oclSmtpAddress>();

            oclSmtpAddress oNewItem = FindItem(strSmtp);

            if (oNewItem == null)
            { // new item
                oNewItem = new oclSmtpAddress();
                oNewItem.P_lngOutgoingMaxMsgSize = lngOutgoingMaxSize;
                oNewItem.P_strSmtpAddress = strSmtp;
                oNewItem.P_fIsPrincipalSmtpAddress = false;

                mList.Add(oNewItem);

                OutgoingRewriteRealNamesInvalidateCache();
            }
            else
            { // existing item
                oNewItem.P_NewMaxSize = lngOutgoingMaxSize;
            }

            oNewItem.M_AddToPop3List(oPop3Account, fSmtpLoginPriority);

            if (fPrincipalStmpAddress) oNewItem.P_fIsPrincipalSmtpAddress = true;

            return oNewItem;

        } // end of M_AddToList


        public oclSmtpAddress FindItem(string strSmtpAddr)
        {
            // Brackets are stripped only at the ends, so "<a@b>" finds "a@b". A null argument
            // throws.
            strSmtpAddr = strSmtpAddr.Trim(new char[] { '<', '>' });

            if (mList != null)
                return mList.Find(oSmtpAddr => string.Equals(strSmtpAddr, oSmtpAddr.P_strSmtpAddress, StringComparison.InvariantCultureIgnoreCase));

            else return null;
        }

        private void M_MakeSmtpAddrList(oclRecipients oRecipients, oclOutgoing oOutgoing, bool fOnlyPrimarySmtpAddr)
        {
            bool fSizesDefault = true;
            int lngMaxSize4Recips = 0;

            // Clearing keeps the same list instance, so holders of PList see the refilled
            // contents.
            if (mList != null) mList.Clear();   // empty SmtpAdr-list before filling

            foreach (var oRecipient in oRecipients.PList)
            {
                bool fDummy; List<string> arrDummy, arrSmtpAddrAliases; bool fSmtpLoginPriority;
                oRecipient.MDispatchRoutingInfo(out fDummy, out arrDummy, out arrSmtpAddrAliases, out fSmtpLoginPriority);

                // Only the principal address gets the recipient's account. Aliases are added with
                // a null account, so they contribute size limits but never logins.
                MAddToList(oRecipient.PSmtpAddress, oRecipient.PMaxMessageSize, oRecipient.PPop3Account, fSmtpLoginPriority, true);

                // fSizesDefault stays true only if every recipient size is 0. The total is the
                // largest size. Example: sizes 0, 2000, 5000 give false and 5000.
                if (oRecipient.PMaxMessageSize != 0) fSizesDefault = false;
                if (oRecipient.PMaxMessageSize > lngMaxSize4Recips) lngMaxSize4Recips = oRecipient.PMaxMessageSize;

                if (fOnlyPrimarySmtpAddr == false && arrSmtpAddrAliases != null)
                    foreach (var straddr in arrSmtpAddrAliases)
                        MAddToList(straddr, oRecipient.PMaxMessageSize, null, false, false);
            }

            if (oOutgoing != null)
            {
                oOutgoing.P_AllMaxMsgSizesDefault = fSizesDefault;
                oOutgoing.P_MaxMsgSizeForRecips = lngMaxSize4Recips;
            }


        } // end of M_MakeSmtpAddrList


        /// <summary>
        /// <para>Read the file with internet addresses whose outgoing parcel real names must be rewritten into private field of this class.
        /// If the file date changes after this method call than this method must be called again
        /// because the list of addresses must be cleared and rebuilt.</para>
        /// </summary>
        /// <param name="strErrMsg">In case of not acceptable tokens in the file this list will be filled with them separated by linefeeds.
        /// This is an error. If the list is altered during runtime this method MUST be called again! (It cannot be cached in the string below.) Success only if this string is empty.</param>
        /// <returns>Success only if strErrMsg is empty.</returns>
        public bool M_RewriteRealNamesDateFromFile(out string strErrMsg)
        {
            // Requires the outgoing settings captured in the constructor.
            if (moOutgoing == null) throw new Exception("M_RewriteRealNamesDateFromFile not supported. CSmtpAdresses class created with oOutgoing==null");

            bool fFileChanged;
            try
            {
                // A missing file or a failure reading its time counts as changed, so the read
                // below is attempted and reports the error.
                fFileChanged = System.IO.File.GetLastWriteTime(moOutgoing.P_RewriteRealNameFullFileName) != datetimeFileLastRead;
            }
            catch (Exception)
            {
                fFileChanged = true;
            }

            if (fFileChanged)
            { // read file and check syntax
                try
                {
                    string strContent;
                    using (StreamReader sr = new StreamReader(moOutgoing.P_RewriteRealNameFullFileName, Encoding.Default))
                    {
                        strContent = sr.ReadToEnd();
                        sr.Close();

                        // Flags are reset only after the file was read in full, so an unreadable
                        // file leaves the previous flags in place.
                        if (mList != null) foreach (oclSmtpAddress sa in mList) sa.P_fRewriteRealName = false; // Disable all entries before using them
                    }

                    strErrMsg = string.Empty;
                    foreach (string s in strContent.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        string[] col = s.Split(new string[] { " " }, 2, StringSplitOptions.RemoveEmptyEntries);
                        if (col != null && col.Length != 0)
                        {
                            col[0] = col[0].Trim(); if (!string.IsNullOrEmpty(col[0])) // col[1] is ok if missing or empty
                            {
                                var smtpAddr = FindItem(col[0]);
                                // Unknown addresses are collected one per line, but the method
                                // still returns true. Callers must check strErrMsg.
                                if (smtpAddr == null) strErrMsg += col[0] + "\r\n";
                                else
                                {
                                    smtpAddr.P_fRewriteRealName = true;
                                    smtpAddr.P_strRewriteRealName = col.Length > 1 ? col[1].Trim() : string.Empty;
                                }
                            }
                        }
                    }

                    return true;
                }

                catch (Exception ex)
                {
                    // Any read or parse exception returns false with the file name and exception
                    // message in strErrMsg.
                    strErrMsg = string.Format(Resources.OUTGOINGREWRITEREALNAMES_FileAccessError, moOutgoing.P_RewriteRealNameFullFileName, ex.Message);
                    return false;
                }

            }
            else
            {
                strErrMsg = string.Empty;
                return true;
            }

        }


        void OutgoingRewriteRealNamesInvalidateCache()
        {
        }

    }//end of oclSmtpAddresses
}
