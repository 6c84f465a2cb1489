/*
 * Decides where an incoming POP3 message goes for one account. It produces a comma-joined list of
 * recipient addresses plus a parallel string of one-letter tags that record why each address was
 * chosen. CalcExchDestination builds candidate destinations from the configured routing header,
 * the Resent headers or the To/Cc/Apparently-To headers, and matches them against the account's
 * routing atoms and local addresses. It then falls back in turn to Received-header envelope data,
 * to recipients flagged for unroutable mail, and finally to every recipient of the account. Every
 * addition goes through AddToHeader, which enforces the destination cap, skips duplicates and
 * consults the caller's seen-before delegates, while ref flags carry shared state such as keeping
 * the message on the server.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using GenUtilC;
using GenUtilB;
using RenroLin;

namespace TalneFen
{
    public class oclRoutingLogic
    {
        /// <summary>
        /// Tag appended for recipients found by CheckEnvelope from the Received headers; the other
        /// tags used by the routing stages are string literals inside CalcExchDestination.
        /// </summary>
        private const string RTAG_Envelope = "E";
        /// <summary>
        /// Tag for a recipient flagged for unroutable mail, added because a destination from To,
        /// Cc, Apparently-To or Resent headers matched no routing atom.
        /// </summary>
        public const string RTAG_UnroutWithValid = "u";
        /// <summary>
        /// Tag used instead of the previous one when the unmatched destination came from the
        /// configured routing header (Delivered_To entries).
        /// </summary>
        public const string RTAG_UnroutDeliveredTo = "v";

        /// <summary>
        /// Records that an address received a message, keyed by message ID and size. AddToHeader
        /// calls it for each address it is about to add when both delegates are supplied, even with
        /// duplicate detection turned off.
        /// </summary>
        public delegate void DejaVuAdd(int intTaskNumber, string strSmtpAddress, string strMsgID, int intMsgSize);
        /// <summary>
        /// Answers whether the address already received the message with this ID and size; a true
        /// answer makes AddToHeader drop the address and list it as avoided instead.
        /// </summary>
        public delegate bool DejaVuGet(string strSmtpAddress, string strMsgID, int intMsgSize);

        /// <summary>
        /// Computes the routing result for one message. strRouteTo joins the chosen addresses with
        /// ", ", strRStratTo gains one tag character per address added, and intNbDest counts the
        /// addresses. arrRouteTo, arrLeftCompany and arrUnknownInDomain come back null when empty,
        /// and fTooManyDest reports that lngMaxDest was reached, which stops further routing.
        /// Failures after the routing-atom check are rethrown with the current phase name in the
        /// message.
        /// </summary>
        public static void CalcExchDestination(int intTaskNumber, oclOptions oOptions, oclRecipients oRecipients,
            oclPop3Account oPop3Account, oclPop3Accounts oPop3Accounts, oclVBPop3AccountRebex objPop3WithMsg,
            bool fFromHdrs, string strCleanSubject, int intMsgSize, out string strRouteTo, out string strRStratTo,
            out List<string> arrUnknownInDomain, out List<string> arrLeftCompany, out int intNbDest,
            out bool fDontDelete, out List<string> arrRouteTo, String strOrigMsgID, out string strDejaVuAvoided,
            out bool fTooManyDest, out int lngMaxDest, out bool fCntNonRouted, 
            DejaVuGet MDejaVuGet, DejaVuAdd MDejaVuAdd)
        {
            bool fSendLeftCompanyBounce = false;
            bool fNormalDelivery = false;
            fDontDelete = false;
            fTooManyDest = false;
            // Stays true unless the Received check runs first or some destination has a non-empty
            // address; while it is true, the Received headers are examined near the end.
            bool fNoEnvelopeHeaderFound = true;

            intNbDest = 0;
            arrUnknownInDomain = new List<string>();
            arrLeftCompany = new List<string>();
            strRStratTo = string.Empty;
            List<string> lstDejaVuAvoided = new List<string>();
            strRouteTo = string.Empty;
            strDejaVuAvoided = string.Empty;
            fCntNonRouted = false;

            // Routing cannot start without atoms. Every out parameter must hold a value before the
            // throw, which is why arrRouteTo and lngMaxDest are assigned here.
            if (oPop3Account.ParrRoutingCrit == null || oPop3Account.ParrRoutingCrit.Count == 0)
            {
                arrRouteTo = null;
                lngMaxDest = 0;
                throw new Exception("CalcExchDestination: no routing Atoms");
            }

            arrRouteTo = new List<string>();

            List<oclDest> arrSmtpToCc;
            // CheckDestArray never leaves the list empty: with no usable header it supplies one
            // placeholder with an empty address, so the destination loop below runs at least once.
            CheckDestArray(objPop3WithMsg, fFromHdrs, out arrSmtpToCc, oPop3Account, oPop3Accounts);
            // The cap scales with the number of header destinations. For example, 3 destinations
            // give 12, raised to the floor of 20, and 10 give 40. 9000 give 36000, which is cut to
            // 32767 (65535 / 2 in integer arithmetic).
            lngMaxDest = arrSmtpToCc.Count * 4;
            if (lngMaxDest < 20) lngMaxDest = 20;
            if (lngMaxDest > UInt16.MaxValue / 2) lngMaxDest = UInt16.MaxValue / 2;  // MaxDest fits into oclMailInWorkItem.MaxD !!!!

            arrLeftCompany = new List<string>();

            bool fDontRetrieve = false;
            // strPhase is updated before each stage so the catch block can report where a failure
            // happened.
            string strPhase = "CheckEnvelope_Received";

            try
            {
                // When the account's envelope header is "Received", the Received lines are checked
                // first, and fNoEnvelopeHeaderFound is cleared so this check is not repeated at
                // the end. fNormalDelivery is passed as CheckEnvelope's fRoutingInfoOK and
                // fSendLeftCompanyBounce as its fAtLeastOneRouted, so an envelope match suppresses
                // the later fallback stages.
                if (string.Equals(oPop3Account.PstrEnvelopeInfoHeader, "Received", StringComparison.InvariantCultureIgnoreCase) == true)
                {
                    CheckEnvelope(intTaskNumber, objPop3WithMsg, fFromHdrs, oPop3Account, lngMaxDest,
                        ref fDontDelete, ref fDontRetrieve, ref arrRouteTo, ref strRStratTo, ref arrLeftCompany,
                        ref lstDejaVuAvoided, ref fNormalDelivery, ref fSendLeftCompanyBounce, ref fTooManyDest,
                        oPop3Accounts.PDuplicateMessageDetection, strOrigMsgID, intMsgSize, MDejaVuGet, MDejaVuAdd);
                    fNoEnvelopeHeaderFound = false;

                    // A matched DontRetrieve recipient has already emptied the route list, so
                    // processing skips straight to the result.
                    if (fDontRetrieve == true)
                        goto CleanEnd;
                }

                bool fArchivingOnly;
                // Archiving-only mode applies when the account routes exclusively by a named
                // envelope header and one of two things holds: someone left the company with
                // bounce-only set, or an earlier stage set fSendLeftCompanyBounce. In that mode
                // the per-destination loop is skipped entirely.
                if (arrLeftCompany != null && arrLeftCompany.Count > 0 && oPop3Account.PfLeftCompanyBounceOnly == true)
                    fArchivingOnly = oPop3Account.PfEnvelopeHeaderExclusive == true &&
                        !string.IsNullOrEmpty(oPop3Account.PstrEnvelopeInfoHeader);
                else
                    fArchivingOnly = fSendLeftCompanyBounce == true &&
                        oPop3Account.PfEnvelopeHeaderExclusive == true &&
                        !string.IsNullOrEmpty(oPop3Account.PstrEnvelopeInfoHeader);

                if (fArchivingOnly == true)
                {
                    strPhase = "archiving destinations";

                    // Only forward-all atoms are honored here, tagged "*", and only when
                    // PfOneRecipNoJoker is set; otherwise archiving-only mode adds nothing at this
                    // point.
                    if (oPop3Account.PfOneRecipNoJoker == true)
                    {
                        foreach (oclRoutingAtom oRCrit in oPop3Account.ParrRoutingCrit)
                        {
                            if (oRCrit.PfForwardAll == true)
                                AddToHeader(intTaskNumber, oRCrit.PRecipient, "*", lngMaxDest, ref arrRouteTo, ref strRStratTo, ref fTooManyDest,
                                    oPop3Accounts.PDuplicateMessageDetection, strOrigMsgID, intMsgSize, ref lstDejaVuAvoided, MDejaVuGet, MDejaVuAdd);
                        }
                    }
                }
                else
                {
                    foreach (oclDest oDest in arrSmtpToCc)
                    {
                        // Destinations that Parse_Header2 marked LeftCompany are collected for a
                        // bounce instead of being routed. In bounce-only mode this also sets
                        // fSendLeftCompanyBounce, which disables the later unroutable and
                        // all-recipient stages.
                        if (oDest.PenumHead == oclEnvelopeHeader.Header.LeftCompany)
                        {
                            strPhase = "Left company";

                            arrLeftCompany = oclUtilC.AddToListIfNotInIt(arrLeftCompany, oDest.PstrAddress);
                            // A left-company destination keeps the message on the server when the
                            // account keeps unroutable mail; fDontDelete only accumulates through
                            // OR here.
                            fDontDelete = fDontDelete | oPop3Account.PfLeaveUnroutableOnServer;
                            fSendLeftCompanyBounce = oPop3Account.PfLeftCompanyBounceOnly;
                        }
                        else
                        {
                            // Records whether this destination reached a recipient through normal
                            // (non-joker) routing or a local address; if it stays false, the
                            // destination counts as unknown in the domain below.
                            bool fLocalRoutingFound= false;

                            strPhase = "normal routing";

                            foreach (oclRoutingAtom oRCrit in oPop3Account.ParrRoutingCrit)
                            {
                                strPhase = "normal routing/begin";

                                bool fWasJoker;
                                // The cleaned subject is passed only when subject routing is on.
                                // Its separators are turned into spaces so it can be searched the
                                // same way as the human part.
                                if (RoutingInfoMatch(oPop3Account, oRCrit, oDest, 
                                    oPop3Account.PfUseMsgSubjectForRouting?ReplaceSepsBySpace(strCleanSubject):string.Empty, out fWasJoker) == true)
                                {
                                    strPhase = "normal routing / after RoutingInfoMatch";

                                    // A forward-all (joker) match counts as normal routing unless
                                    // PfOneRecipNoJoker is set. In that case the recipient is
                                    // still added, tagged "*", but the destination is not
                                    // considered routed.
                                    bool fRoutedNormally = !fWasJoker || !oPop3Account.PfOneRecipNoJoker;
                                    fLocalRoutingFound |= fRoutedNormally;

                                    // DontDelete on any matched recipient keeps the message on the
                                    // server, even if other recipients allow deletion.
                                    fDontDelete = fDontDelete | oRCrit.PRecipient.PDontDelete;

                                    strPhase = "normal routing / before DontRetrieve";

                                    // A DontRetrieve recipient overrides everything: the route and
                                    // avoided lists are replaced with empty ones and control jumps
                                    // to the end, so the message gets no destinations.
                                    if (oRCrit.PRecipient.PDontRetrieve == true)
                                    {
                                        SetDontRetrieve(ref lstDejaVuAvoided, ref arrRouteTo, ref fNormalDelivery);
                                        fDontRetrieve = true;
                                        goto CleanEnd;
                                    }
                                    else
                                    {
                                        fNormalDelivery |= fRoutedNormally;
                                    }

                                    string strRStrat;
                                    if (fRoutedNormally == true)
                                    {
                                        // Tag "D" marks a match on the configured routing header
                                        // (Delivered_To entries); "I" marks a match on any other
                                        // header.
                                        switch (oDest.PenumHead)
                                        {
                                            case oclEnvelopeHeader.Header.Delivered_To:
                                                strRStrat = "D";
                                                break;
                                            default:
                                                strRStrat = "I";
                                                break;
                                        }
                                    }
                                    else
                                        strRStrat = "*";

                                    strPhase = "normal routing / before AddToHeader";

                                    AddToHeader(intTaskNumber, oRCrit.PRecipient, strRStrat, lngMaxDest, ref arrRouteTo, ref strRStratTo, ref fTooManyDest,
                                        oPop3Accounts.PDuplicateMessageDetection, strOrigMsgID, intMsgSize, ref lstDejaVuAvoided, MDejaVuGet, MDejaVuAdd);
                                    // Once the cap is hit, AddToHeader refuses further addresses,
                                    // so routing stops at once instead of looping on.
                                    if (fTooManyDest == true)
                                        goto CleanEnd;
                                }
                            }   // end of loop for all routingcriterion

                            strPhase = "local SMTP addrs";

                            // With this option, a To, Cc or Apparently-To destination that equals
                            // an account recipient's address (case-insensitive) routes to that
                            // recipient with tag "L". A DontRetrieve recipient only marks the
                            // destination as found and is not added.
                            if (oPop3Accounts.PfUselocalSmtpAsRoutingCrit == true)
                            {
                                switch (oDest.PenumHead)
                                {
                                    case oclEnvelopeHeader.Header.Apparently_To:
                                    case oclEnvelopeHeader.Header.To:
                                    case oclEnvelopeHeader.Header.Cc:
                                        foreach (oclRecipient oRadr in oRecipients.PlistRecipients4Pop3Account(oPop3Account))
                                        {
                                            if (oDest.PstrAddress.Equals(oRadr.PSmtpAddress, StringComparison.InvariantCultureIgnoreCase) == true)
                                            {   // the destination matches a local destination... we get it right.
                                                fLocalRoutingFound = true;
                                                fDontDelete = fDontDelete | oRadr.PDontDelete;
                                                if (oRadr.PDontRetrieve == false)
                                                {
                                                    fNormalDelivery = true;
                                                    AddToHeader(intTaskNumber, oRadr, "L", lngMaxDest, ref arrRouteTo, ref strRStratTo, ref fTooManyDest,
                                                        oPop3Accounts.PDuplicateMessageDetection, strOrigMsgID, intMsgSize, ref lstDejaVuAvoided, MDejaVuGet, MDejaVuAdd);
                                                    if (fTooManyDest == true)
                                                        goto CleanEnd;
                                                }
                                            }
                                        }
                                        break;
                                }   // (oDest.PenumHead)
                            }   // (oROpts.PfUselocalSmtpAsRoutingCrit == true)

                            strPhase = "unknown in domain bounce";

                            // The empty placeholder from CheckDestArray skips this block. That
                            // leaves fNoEnvelopeHeaderFound set, so the Received-header check
                            // below runs.
                            if (string.IsNullOrEmpty(oDest.PstrAddress) == false)
                            {
                                // If nothing has been delivered normally so far and the account
                                // keeps unroutable mail, the message stays on the server.
                                fDontDelete = fDontDelete | (fNormalDelivery == false && oPop3Account.PfLeaveUnroutableOnServer == true);

                                // An unmatched destination is listed for an unknown-in-domain
                                // bounce, sent to the recipients flagged for unroutable mail, or
                                // both. With both bounce options on, only the bounce happens.
                                if (fLocalRoutingFound == false)
                                {
                                    if (oPop3Account.PfUnknownInDomainSendBounceMsg == true)
                                    {
                                        arrUnknownInDomain = oclUtilC.AddToListIfNotInIt(arrUnknownInDomain, oDest.PstrAddress);
                                        fSendLeftCompanyBounce = oPop3Account.PfUnknownInDomainSendBounceMsgOnly;
                                    }

                                    if (oPop3Account.PfUnknownInDomainSendBounceMsg == false ||
                                        oPop3Account.PfUnknownInDomainSendBounceMsgOnly == false)
                                    {
                                        string strRtagOther;
                                        switch (oDest.PenumHead)
                                        {
                                            case oclEnvelopeHeader.Header.Delivered_To:
                                                strRtagOther = RTAG_UnroutDeliveredTo;
                                                break;
                                            default:
                                                strRtagOther = RTAG_UnroutWithValid;
                                                break;
                                        }

                                        // This call can set fSendLeftCompanyBounce through its
                                        // fAtLeast1Routed parameter, which also blocks the final
                                        // fallback stages.
                                        LookForUnroutableDestination(intTaskNumber, oRecipients, oPop3Account, strRtagOther, lngMaxDest,
                                            ref arrRouteTo, ref strRStratTo, ref fTooManyDest, ref fSendLeftCompanyBounce, ref fDontDelete,
                                            oPop3Accounts.PDuplicateMessageDetection, strOrigMsgID, intMsgSize, ref lstDejaVuAvoided, MDejaVuGet, MDejaVuAdd);
                                    }
                                }

                                fNoEnvelopeHeaderFound = false;
                            }

                            // fSendLeftCompanyBounce also works as a "destination handled" flag:
                            // once any destination routed locally, the unroutable and
                            // all-recipient fallbacks below are skipped.
                            fSendLeftCompanyBounce |= fLocalRoutingFound;
                        }
                    }
                }

                strPhase = "smtp envelope";

                // Check the SMTP envelope if no routing info found in mail.
                if (fNoEnvelopeHeaderFound == true)
                {
                    // Reached when no destination had an address (the placeholder case) or in
                    // archiving-only mode. It matches the Received headers even when a different
                    // envelope header is configured.
                    CheckEnvelope(intTaskNumber, objPop3WithMsg, fFromHdrs, oPop3Account, lngMaxDest,
                        ref fDontDelete, ref fDontRetrieve, ref arrRouteTo, ref strRStratTo,
                        ref arrLeftCompany, ref lstDejaVuAvoided, ref fNormalDelivery, ref fSendLeftCompanyBounce,
                        ref fTooManyDest, oPop3Accounts.PDuplicateMessageDetection, strOrigMsgID, intMsgSize, MDejaVuGet, MDejaVuAdd);

                    if (fDontRetrieve == true)
                        goto CleanEnd;
                }

                // Nothing was routed or bounced yet, so the message is kept on the server if the
                // account says so and handed to the unroutable recipients with tag "U".
                if (fSendLeftCompanyBounce == false)
                {
                    fDontDelete = fDontDelete | oPop3Account.PfLeaveUnroutableOnServer;

                    LookForUnroutableDestination(intTaskNumber, oRecipients, oPop3Account, "U", lngMaxDest, ref arrRouteTo, ref strRStratTo,
                        ref fTooManyDest, ref fSendLeftCompanyBounce, ref fDontDelete,
                        oPop3Accounts.PDuplicateMessageDetection, strOrigMsgID, intMsgSize, ref lstDejaVuAvoided, MDejaVuGet, MDejaVuAdd);
                }

                strPhase = "mail to every addr";

                // route the message to every Company addresses in the SMTP envelope hasen't found any routing information.
                if (fSendLeftCompanyBounce == false)
                {
                    // Last resort: every recipient of the account gets the message with tag "A".
                    // This runs only if the unroutable stage found no flagged recipient, because
                    // that stage sets fSendLeftCompanyBounce.
                    foreach (oclRecipient oRadr in oRecipients.PlistRecipients4Pop3Account(oPop3Account))
                    {
                        AddToHeader(intTaskNumber, oRadr, "A", lngMaxDest, ref arrRouteTo, ref strRStratTo, ref fTooManyDest,
                            oPop3Accounts.PDuplicateMessageDetection, strOrigMsgID, intMsgSize, ref lstDejaVuAvoided, MDejaVuGet, MDejaVuAdd);
                        fDontDelete = fDontDelete | oRadr.PDontDelete;
                        if (fTooManyDest == true)
                            break;
                    }
                }
            // Every exit path, including the DontRetrieve and cap jumps, ends here, so the out
            // strings and counts are always filled from the lists.
            CleanEnd:

                strPhase = "finish";

                strRouteTo = string.Join(", ", arrRouteTo.ToArray());
                strDejaVuAvoided = string.Join(", ", lstDejaVuAvoided.ToArray());

                intNbDest = arrRouteTo.Count;
                // True when the message got destinations only through fallbacks or joker-only
                // matches. Example: no atom matched and one flagged unroutable recipient was
                // added, giving intNbDest 1 and fNormalDelivery false, so the result is true.
                fCntNonRouted = (intNbDest > 0 && fNormalDelivery == false);

                // Empty results are returned as null instead of empty lists, so callers must test
                // for null.
                if (intNbDest == 0)
                    arrRouteTo = null;

                if (arrLeftCompany != null && arrLeftCompany.Count == 0)
                    arrLeftCompany = null;
                if (arrUnknownInDomain != null && arrUnknownInDomain.Count == 0)
                    arrUnknownInDomain = null;
            }
            catch (Exception exc)
            {
                // The original exception is wrapped with the phase label, giving a message such as
                // "phase: local SMTP addrs / ...".
                throw new Exception(String.Format("phase: {0} / {1}", strPhase, exc.Message));
            }
        }

        /// <summary>
        /// Routes by the Received headers. Recipients matched by EnvelopeInfoMatch are added with
        /// tag "E". fRoutingInfoOK and fAtLeastOneRouted are set whenever at least one recipient
        /// matched, even if AddToHeader then rejects it as a duplicate or as seen before.
        /// </summary>
        private static void CheckEnvelope(int intTaskNumber, oclVBPop3AccountRebex objPopWithMsg, bool fFromHdrs,
            oclPop3Account oPopAccount, int lngMaxDest,
            ref bool fDontDelete, ref bool fDontRetrieve, ref List<string> arrRouteTo,
            ref string strStratTo, ref List<string> arrLeftCompany, ref List<string> lstDejaVuAvoided,
            ref bool fRoutingInfoOK, ref bool fAtLeastOneRouted,
            ref bool fTooManyDest, bool fDuplicateMsgDetection, String strOrigMsgID, int intMsgSize,
            DejaVuGet MDejaVuGet, DejaVuAdd MDejaVuAdd)
        {
            List<oclRecipient> arradrTo = EnvelopeInfoMatch(objPopWithMsg, fFromHdrs, oPopAccount, ref fDontDelete, out fDontRetrieve, ref arrLeftCompany);

            // This check must come first because EnvelopeInfoMatch returns null in the
            // DontRetrieve case.
            if (fDontRetrieve == true)
            {
                SetDontRetrieve(ref lstDejaVuAvoided, ref arrRouteTo, ref fRoutingInfoOK);
                return;
            }

            fAtLeastOneRouted = fAtLeastOneRouted | arradrTo.Count > 0;

            // With left-company bounce-only, finding a departed address in the envelope also
            // counts as routed, which suppresses the caller's fallback stages.
            if (oPopAccount.PfLeftCompanyBounce == true && oPopAccount.PfLeftCompanyBounceOnly == true)
                fAtLeastOneRouted = fAtLeastOneRouted | ((arrLeftCompany != null && arrLeftCompany.Count > 0) && oPopAccount.PfLeftCompanyBounceOnly == true);

            fRoutingInfoOK = fRoutingInfoOK | arradrTo.Count > 0;

            if (arradrTo.Count > 0)
            {
                foreach (oclRecipient oAdr in arradrTo)
                {
                    AddToHeader(intTaskNumber, oAdr, RTAG_Envelope, lngMaxDest, ref arrRouteTo, ref strStratTo, 
                                ref fTooManyDest,fDuplicateMsgDetection, strOrigMsgID,intMsgSize, 
                                ref lstDejaVuAvoided, MDejaVuGet, MDejaVuAdd);
                }
            }
        }

        /// <summary>
        /// Single entry point for adding an address. The cap is tested first, so at the limit
        /// nothing is added or recorded and fTooManyDest is set. An address already in the list
        /// (case-insensitive) is ignored without a tag. Otherwise the seen-before delegates decide,
        /// and an added address always appends its strRStrat tag.
        /// </summary>
        private static void AddToHeader(int intTaskNumber, oclRecipient oRecip, string strRStrat, int lngMaxDest,
            ref List<string> arrRouteTo, ref string strStratTo, ref bool fTooManyDest,
            bool fDuplicateMsgDetection, String strOrigMsgID, int intMsgSize, 
            ref List<string> lstDejaVuAvoided, 
            DejaVuGet MDejaVuGet, DejaVuAdd MDejaVuAdd)
        {
            if (arrRouteTo.Count >= lngMaxDest)
                fTooManyDest = true;
            else if (arrRouteTo.Exists(delegate(string st){
                        return (string.Equals(st, oRecip.PSmtpAddress, StringComparison.InvariantCultureIgnoreCase));
                    }))
                return;
            else
            {
                bool fDejaVuAvoided = false;
                try
                {
                    // The seen-before check runs only when both delegates are supplied. With
                    // detection on and a hit, the address is added once to lstDejaVuAvoided and
                    // not routed. In every other case, including detection off, the address is
                    // recorded through MDejaVuAdd before being added.
                    if (MDejaVuGet != null && MDejaVuAdd != null)
                    {
                        if (fDuplicateMsgDetection && MDejaVuGet(oRecip.PSmtpAddress, strOrigMsgID, intMsgSize))
                        {
                            fDejaVuAvoided = true;
                            if (!lstDejaVuAvoided.Exists(delegate(string st){ return (string.Equals(st, oRecip.PSmtpAddress, StringComparison.InvariantCultureIgnoreCase)); }))
                                lstDejaVuAvoided.Add(oRecip.PSmtpAddress);
                            return;
                        }
                        else
                        {
                            MDejaVuAdd(intTaskNumber, oRecip.PSmtpAddress, strOrigMsgID, intMsgSize);
                        }
                    }
                }
                catch (Exception)
                {
                }

                // A failing delegate does not block delivery: its exception is dropped,
                // fDejaVuAvoided is still false, and the address is added normally.
                if (!fDejaVuAvoided)
                {
                    arrRouteTo.Add(oRecip.PSmtpAddress);
                    strStratTo += strRStrat;
                }
            }
        }   // (AddToHeader)
 
        /// <summary>
        /// Used when a matched recipient is DontRetrieve. It replaces both lists with new empty
        /// ones and marks routing as decided; callers then jump to the end, so no fallback stage
        /// adds destinations afterwards.
        /// </summary>
        private static void SetDontRetrieve(ref List<string> lstDejaVuAvoided, ref List<string> arrRouteTo, ref bool fRoutingInfoOK)
        {
            lstDejaVuAvoided = new List<string>();
            arrRouteTo = new List<string>();
            fRoutingInfoOK = true;
        }

        /// <summary>
        /// Adds every account recipient flagged PSendUnroutable with the given tag and folds its
        /// DontDelete into fDontDelete. fAtLeast1Routed is set for each flagged recipient
        /// processed, whether or not AddToHeader actually added it; reaching the cap returns before
        /// that flag is set.
        /// </summary>
        private static void LookForUnroutableDestination(int intTaskNumber, oclRecipients oRecipients, oclPop3Account oPop3Account, string strRStrat,
            int lngMaxDest, ref List<string> arrRouteTo, ref string strStratTo, ref bool fTooManyDest,
            ref bool fAtLeast1Routed, ref bool fDontDelete,
            bool fDuplicateMsgDetection, string strOrigMsgID, int intMsgSize, ref List<string> lstDejaVuAvoided, 
            DejaVuGet MDejaVuGet, DejaVuAdd MDejaVuAdd)
        {
            foreach (oclRecipient oAdr in oRecipients.PlistRecipients4Pop3Account(oPop3Account))
            {
                if (oAdr.PSendUnroutable == true)
                {
                    AddToHeader(intTaskNumber, oAdr, strRStrat, lngMaxDest, ref arrRouteTo, ref strStratTo, ref fTooManyDest, 
                        fDuplicateMsgDetection, strOrigMsgID, intMsgSize, ref lstDejaVuAvoided, MDejaVuGet, MDejaVuAdd);
                    fDontDelete = fDontDelete | oAdr.PDontDelete;
                    if (fTooManyDest == true)
                        return;
                    fAtLeast1Routed = true;
                }
            }
        }

        /// <summary>
        /// Scans every Received header. Each value has tabs turned into spaces, is passed through
        /// oclUtilC.TokenEx with " for ", is trimmed, and must still contain '@'; '&lt;' characters
        /// are then removed. Left-company entries are checked first, then envelope atoms are
        /// matched as case-sensitive prefixes, each match adding its recipient.
        /// </summary>
        private static List<oclRecipient> EnvelopeInfoMatch(oclVBPop3AccountRebex objPop3WithMsg, bool fFromHdrs, oclPop3Account oPop3Account,
            ref bool fDontDelete, out bool fDontRetrieve, ref List<string> arrWhoLeftCompany)
        {
            List<oclRecipient> arradrTo = new List<oclRecipient>();
            fDontRetrieve = false;

            for (int intIdx = 0; intIdx < objPop3WithMsg.get_PIncMsgHeaderCount(fFromHdrs); intIdx++)
            {
                if (string.Compare(objPop3WithMsg.get_PIncMsgHeaderName(fFromHdrs, intIdx), "Received", StringComparison.InvariantCultureIgnoreCase) == 0)
                {
                    string strHeaderVal = objPop3WithMsg.get_PIncMsgHeaderValueByIdx(fFromHdrs, intIdx);
                    strHeaderVal = strHeaderVal.Replace('\t', ' ');
                    oclUtilC.TokenEx(ref strHeaderVal, " for ", StringComparison.InvariantCultureIgnoreCase);
                    strHeaderVal = strHeaderVal.Trim();
                    if (!String.IsNullOrEmpty(strHeaderVal) && strHeaderVal.IndexOf('@') >= 0)
                    {
                        strHeaderVal = strHeaderVal.Replace("<", string.Empty);
                        bool fDidLeaveCompany = false;
                        if (oPop3Account.PfLeftCompanyBounce == true)
                        {
                            string strDidLeaveCompany = HasLeftCompany(oPop3Account, strHeaderVal);
                            if (!string.IsNullOrEmpty(strDidLeaveCompany))
                            {
                                // Only in bounce-only mode does a left-company address stop atom
                                // matching; otherwise it is recorded for the bounce and still
                                // routed.
                                fDidLeaveCompany = oPop3Account.PfLeftCompanyBounceOnly;
                                if (fDidLeaveCompany)
                                    fDontDelete = oPop3Account.PfLeaveUnroutableOnServer;
                                arrWhoLeftCompany = oclUtilC.AddToListIfNotInIt(arrWhoLeftCompany, strDidLeaveCompany);
                            }
                        }

                        if (fDidLeaveCompany == false)
                        {
                            foreach (oclRoutingAtom oRouting in oPop3Account.ParrRoutingCrit)
                            {
                                if (oRouting.PfForEnvelope == false)
                                {
                                    continue;
                                }
                                if (strHeaderVal.StartsWith(oRouting.PAtom) == true)
                                {
                                    fDontRetrieve = oRouting.PRecipient.PDontRetrieve;
                                    fDontDelete = fDontDelete | oRouting.PRecipient.PDontDelete;
                                    // Returning null at once stops the scan; CheckEnvelope tests
                                    // fDontRetrieve before it reads the list.
                                    if (fDontRetrieve == true)
                                        return null;
                                    else
                                        arradrTo.Add(oRouting.PRecipient);
                                }
                            }
                        }
                    }
                }
            }
            return arradrTo;
        }

        /// <summary>
        /// Decides whether one routing atom covers one destination. Forward-all atoms always match
        /// and are reported as jokers. For Delivered_To entries the account's mask decides. For
        /// other headers, envelope atoms never match, and a normal atom matches when it equals the
        /// local part, appears in the display name, or, failing those, appears in the subject.
        /// </summary>
        private static bool RoutingInfoMatch(oclPop3Account oPop3Account, oclRoutingAtom oRCrit, oclDest oDest, string strCleanSubject, out bool fWasJoker)
        {
            bool fConformed;
            if (oRCrit.PfForwardAll == true)
            {
                fConformed = true;
                fWasJoker = true;
            }
            else
            {
                fWasJoker = false;

                switch (oDest.PenumHead)
                {
                    case oclEnvelopeHeader.Header.Delivered_To:
                        fConformed = IdentifyInEnvelopeHeader(oDest.PstrAddress, oRCrit.PAtom, (oRCrit.PfForEnvelope == false), oPop3Account);
                        break;
                    default:
                        if (oRCrit.PfForEnvelope == true)
                            fConformed = false;
                        else
                        {
                            fConformed = oDest.PstrAddress.StartsWith(oRCrit.PAtom + "@", StringComparison.InvariantCultureIgnoreCase);
                            if (!string.IsNullOrEmpty(oDest.PstrHuman))
                            {
                                // Parse_Header2 clears the human part when the account does not
                                // route by it, so a non-empty value here with the option off
                                // breaks that rule and is raised as an error.
                                if (!oPop3Account.PfUseHumanPartForRouting)
                                    throw new Exception("RoutingInfoMatch: we should not keep human readable info when making oDest");
                                // Separators in the atom become spaces to match the normalized
                                // display name. For example, atom "j.smith" becomes "j smith" and
                                // is found in a display name stored as "J Smith  Sales ".
                                fConformed = fConformed || oDest.PstrHuman.IndexOf(ReplaceSepsBySpace(oRCrit.PAtom), StringComparison.InvariantCultureIgnoreCase) >= 0;
                            }

                            if (!fConformed && oPop3Account.PfUseMsgSubjectForRouting)
                            {
                                fConformed = strCleanSubject.IndexOf(ReplaceSepsBySpace(oRCrit.PAtom), StringComparison.InvariantCultureIgnoreCase) >= 0;
                            }
                        }
                        break;
                }
            }   // (PfForwardAll == false)

            return fConformed;
        }

        /// <summary>
        /// Returns the first left-company entry that the header fragment starts with, compared
        /// case-insensitively. The result is null when nothing matches and empty when the account
        /// has no list, so callers test it with IsNullOrEmpty.
        /// </summary>
        private static string HasLeftCompany(oclPop3Account oPop3Account, string strHeaderFragment)
        {
            if (oPop3Account.ParrLeftCompany == null || oPop3Account.ParrLeftCompany.Length == 0)
                return string.Empty;

            List<string> listLeftCompany = new List<string>(oPop3Account.ParrLeftCompany);

            return listLeftCompany.Find(delegate(string st)
            {
                return strHeaderFragment.StartsWith(st, StringComparison.InvariantCultureIgnoreCase);
            });
        }

        /// <summary>
        /// Guarantees a non-empty destination list: when no header yields a destination, one To
        /// entry with an empty address and human part is substituted.
        /// </summary>
        private static void CheckDestArray(oclVBPop3AccountRebex objPop3WithMsg, bool fFromHdrs, out List<oclDest> arrDest,
            oclPop3Account oPop3Account, oclPop3Accounts oPop3Accounts)
        {
            if (ConstructDestArray(objPop3WithMsg, fFromHdrs, out arrDest, oPop3Account, oPop3Accounts) == false)
            {
                arrDest = new List<oclDest>();
                arrDest.Add(new oclDest(string.Empty, string.Empty, oclEnvelopeHeader.Header.To, true));
            }
        }

        /// <summary>
        /// Builds destinations in a fixed priority. The configured routing header, if found, gives
        /// Delivered_To entries. Unless the account routes exclusively by that header and it was
        /// found, the next source is Resent-To/Resent-Cc when enabled and non-empty, then the To
        /// and Cc lists, then Apparently-To if nothing was accepted. Returns whether any entry,
        /// LeftCompany entries included, was made.
        /// </summary>
        private static bool ConstructDestArray(oclVBPop3AccountRebex objPop3WithMsg, bool fFromHdrs, out List<oclDest> arrDest,
            oclPop3Account oPop3Account, oclPop3Accounts oPop3Accounts)
        {
            arrDest = new List<oclDest>();

            string strRoutingInfoHeader;
            if (string.IsNullOrEmpty(oPop3Account.PstrEnvelopeInfoHeader))
                strRoutingInfoHeader = string.Empty;
            else
                strRoutingInfoHeader = GetRoutingInfoHeader(objPop3WithMsg, fFromHdrs, oPop3Account);

            bool fGotRoutingHeader = !string.IsNullOrEmpty(strRoutingInfoHeader);
            if (fGotRoutingHeader == true)
                Parse_Header(oPop3Account, strRoutingInfoHeader, fGotRoutingHeader, oclEnvelopeHeader.Header.Delivered_To, ref arrDest);

            if (oPop3Account.PfEnvelopeHeaderExclusive == false || fGotRoutingHeader == false)
            {
                string strResentTo;
                string strResentCc;
                if (oPop3Accounts.PfUseResentToHeader == true)
                {
                    strResentTo = objPop3WithMsg.get_PIncMsgHeaderValue(fFromHdrs, "Resent-To");
                    strResentCc = objPop3WithMsg.get_PIncMsgHeaderValue(fFromHdrs, "Resent-Cc");
                }
                else
                {
                    strResentTo = string.Empty;
                    strResentCc = string.Empty;
                }

                // Non-empty Resent headers replace the To and Cc headers entirely as the source of
                // destinations.
                if (!string.IsNullOrEmpty(strResentTo + strResentCc))
                {
                    Parse_Header(oPop3Account, strResentTo, false, oclEnvelopeHeader.Header.To, ref arrDest);
                    Parse_Header(oPop3Account, strResentCc, false, oclEnvelopeHeader.Header.Cc, ref arrDest);
                }
                else
                {
                    bool fGotSomeTo = false;
                    int lMax;

                    // A To count of 2002 or more is limited to 2000 entries; smaller counts are
                    // read in full.
                    lMax = (objPop3WithMsg.get_PIncToCount(fFromHdrs) - 1 > 2000) ?  2000 : objPop3WithMsg.get_PIncToCount(fFromHdrs);
                    for (int i = 0; i < lMax; i++)
                    {
                        string tmpHuman = objPop3WithMsg.get_PIncTo(fFromHdrs, i, oclVBPop3AccountRebex.MailAddressField.ofNameOnly);
                        string tmpAddress = objPop3WithMsg.get_PIncTo(fFromHdrs, i, oclVBPop3AccountRebex.MailAddressField.ofFullMailAddress);
                        if (Parse_Header2(oPop3Account, false, tmpAddress,
                                          ref tmpHuman, oclEnvelopeHeader.Header.To, ref arrDest) == true)
                        {
                            // Parse_Header2 may have rewritten tmpHuman (separators turned to
                            // spaces, or cleared) before it is stored here.
                            arrDest.Add(new oclDest(tmpHuman, tmpAddress, oclEnvelopeHeader.Header.To, true));
                            fGotSomeTo = true;
                        }
                    }

                    lMax = (objPop3WithMsg.get_PIncCcCount(fFromHdrs) - 1 > 2000) ? 2000 : objPop3WithMsg.get_PIncCcCount(fFromHdrs);
                    for (int i = 0; i < lMax; i++)
                    {
                        string tmpHuman = objPop3WithMsg.get_PIncCc(fFromHdrs, i, oclVBPop3AccountRebex.MailAddressField.ofNameOnly);
                        string tmpAddress = objPop3WithMsg.get_PIncCc(fFromHdrs, i, oclVBPop3AccountRebex.MailAddressField.ofFullMailAddress);
                        if (Parse_Header2(oPop3Account, false, tmpAddress,
                                          ref tmpHuman, oclEnvelopeHeader.Header.Cc, ref arrDest) == true)
                        {
                            arrDest.Add(new oclDest(tmpHuman, tmpAddress, oclEnvelopeHeader.Header.To, true));
                            fGotSomeTo = true;
                        }
                    }

                    // Apparently-To is consulted only when no To or Cc address was accepted.
                    if (fGotSomeTo == false)
                    {
                        string strApparentlyTo = objPop3WithMsg.get_PIncMsgHeaderValue(fFromHdrs, "Apparently-To");
                        if (string.IsNullOrEmpty(strApparentlyTo) == false)
                            Parse_Header(oPop3Account, strApparentlyTo, false, oclEnvelopeHeader.Header.Apparently_To, ref arrDest);
                    }
                }
            }

            return arrDest.Count > 0;
        }

        /// <summary>
        /// Splits an address header into RFC 822 addresses and adds an entry for each one
        /// Parse_Header2 accepts, after normalizing spaces. The loop ends only when strHead is
        /// empty, so each pass depends on ParseRFC822Address consuming text from strHead through
        /// its ref parameter.
        /// </summary>
        private static void Parse_Header(oclPop3Account oPop3Account, string strHead, bool fGotRoutingHeader,
            oclEnvelopeHeader.Header enumHeader, ref List<oclDest> arrDest)
        {
            bool fAdded = false;
            strHead = CleanAddressHeader(strHead);
            while (string.IsNullOrEmpty(strHead) == false)
            {
                string tmpHuman, tmpAddress;
                if (oclInetMail.ParseRFC822Address(ref strHead, out tmpHuman, out tmpAddress) == true)
                {
                    strHead = strHead.Trim();
                    fAdded = Parse_Header2(oPop3Account, fGotRoutingHeader, tmpHuman, ref tmpAddress, enumHeader, ref arrDest);
                }
                else
                    fAdded = false;

                if (fAdded == true)
                    arrDest.Add(new oclDest(tmpAddress, tmpHuman, enumHeader, true));
            }
        }

        /// <summary>
        /// Filters one address. An address in the left-company list always gets a LeftCompany entry
        /// added here. The return value says whether the caller should also add a normal entry,
        /// which happens for such addresses only when bounce is on without bounce-only.
        /// Routing-header addresses lose their human part and skip validation in exclusive mode;
        /// other addresses must pass M_ValidateMailAddress.
        /// </summary>
        private static bool Parse_Header2(oclPop3Account oPop3Account, bool fGotRoutingHeader, string tmpAddress,
            ref string tmpHuman, oclEnvelopeHeader.Header enumEC, ref List<oclDest> arrDest)
        {
            bool fAdded;
            if (string.IsNullOrEmpty(tmpAddress))
                fAdded = false;
            else
            {
                bool fLeftCompany = M_IsInLeftCompanyList(oPop3Account, tmpAddress);
                if (fLeftCompany == true)
                    arrDest.Add(new oclDest(string.Empty, tmpAddress, oclEnvelopeHeader.Header.LeftCompany, false));

                if ((fLeftCompany == false) || (oPop3Account.PfLeftCompanyBounce == true && oPop3Account.PfLeftCompanyBounceOnly == false))
                {
                    if (fGotRoutingHeader == true)
                    {
                        tmpHuman = string.Empty;
                        if (oPop3Account.PfEnvelopeHeaderExclusive == true)
                            fAdded = true;
                        else
                            fAdded = oPop3Account.M_ValidateMailAddress(tmpAddress, false);
                    }
                    else
                    {
                        // The human part is kept only for human-part routing, with separators
                        // turned into spaces to match how RoutingInfoMatch searches it.
                        if (oPop3Account.PfUseHumanPartForRouting == true)
                            tmpHuman = ReplaceSepsBySpace(tmpHuman);
                        else
                            tmpHuman = string.Empty;
                        fAdded = oPop3Account.M_ValidateMailAddress(tmpAddress, false);
                    }
                }
                else
                    fAdded = false;
            }
            return fAdded;
        }

        /// <summary>
        /// Exact, case-insensitive membership test against the account's left-company list; unlike
        /// HasLeftCompany it does no prefix matching.
        /// </summary>
        public static bool M_IsInLeftCompanyList(oclPop3Account oPop3Account, string strAddr)
        {
            if (oPop3Account.ParrLeftCompany == null || oPop3Account.ParrLeftCompany.Length == 0)
                return false;

            List<string> listLeftCompany = new List<string>(oPop3Account.ParrLeftCompany);

            return !string.IsNullOrEmpty(listLeftCompany.Find(delegate(string st)
            {
                return string.Equals(st, strAddr, StringComparison.InvariantCultureIgnoreCase);
            }));
        }

        /// <summary>
        /// Matches a routing-header value against the account mask with the atom substituted in.
        /// The XOR makes keyword accounts accept only non-envelope atoms and address accounts only
        /// envelope atoms, since the caller passes !PfForEnvelope as fForKWs. Example: mask
        /// "{KW}@*" with atom "sales" becomes "sales@*" before oclUtilC.StringLike tests it.
        /// </summary>
        private static bool IdentifyInEnvelopeHeader(string strHeaderVal, string strRoutingCriterion, bool fForKWs, oclPop3Account oAccount)
        {
            if (fForKWs ^ oAccount.PfEnvelopeHeaderKW)
                return false;

            string strMask;
            if (oAccount.PfEnvelopeHeaderKW == true)
                strMask = oclUtilC.ReplaceCaseInsensitive(oAccount.PstrEnvelopeHeaderMask, "{KW}", strRoutingCriterion);
            else
                strMask = oclUtilC.ReplaceCaseInsensitive(oAccount.PstrEnvelopeHeaderMask, "{Addr}", strRoutingCriterion);

            bool fValid;
            try
            {
                fValid = oclUtilC.StringLike(strHeaderVal, strMask);
            }
            catch (Exception)
            {
                // A mask that makes StringLike throw counts as no match instead of failing the
                // whole routing run.
                fValid = false;
            }
            return fValid;
        }

        /// <summary>
        /// Turns tabs into spaces, then runs two passes that halve runs of spaces. Four spaces
        /// shrink to two, then to one; eight spaces end up as two.
        /// </summary>
        private static string CleanAddressHeader(string strDirtyHeader)
        {
            if (string.IsNullOrEmpty(strDirtyHeader))
                return string.Empty;

            strDirtyHeader = strDirtyHeader.Replace('\t', ' ');
            for (int i = 0; i < 2; i++)
                strDirtyHeader = strDirtyHeader.Replace("  ", " ");
            return strDirtyHeader;
        }

        /// <summary>
        /// Returns the value of the Nth occurrence of the configured header, N being
        /// PintEnvelopeInfoHeaderOccurr. In keyword mode, rows that fail M_ValidateMailAddress(row,
        /// true) are skipped and not counted. With fewer than N occurrences, or N below 1, the last
        /// counted one is used; with N = 3 and two matching headers, the second is returned.
        /// </summary>
        private static string GetRoutingInfoHeader(oclVBPop3AccountRebex objPop3WithMsg, bool fFromHdrs, oclPop3Account oPop3Account)
        {
            string strLastsub = string.Empty;

            // "Received" is handled by EnvelopeInfoMatch instead, so it yields an empty routing
            // header here.
            if (oPop3Account.PstrEnvelopeInfoHeader.Equals("Received", StringComparison.InvariantCultureIgnoreCase) == true)
                return string.Empty;

            string strHeaderVal = string.Empty;
            int lngOccurr = oPop3Account.PintEnvelopeInfoHeaderOccurr;
            for (int intIdx = 0; intIdx < objPop3WithMsg.get_PIncMsgHeaderCount(fFromHdrs); intIdx++)
            {
                if (string.Compare(oPop3Account.PstrEnvelopeInfoHeader, objPop3WithMsg.get_PIncMsgHeaderName(fFromHdrs, intIdx), StringComparison.InvariantCultureIgnoreCase) == 0)
                {
                    string strRow = objPop3WithMsg.get_PIncMsgHeaderValueByIdx(fFromHdrs, intIdx);
                    if (oPop3Account.PfEnvelopeHeaderKW && oPop3Account.M_ValidateMailAddress(strRow, true) == false)
                        continue;

                    if (lngOccurr == 1)
                    {
                        strLastsub = strRow.Trim();
                        break;
                    }
                    else
                    {
                        lngOccurr--;
                        strHeaderVal = strRow.Trim();
                    }
                }
            }

            if (string.IsNullOrEmpty(strLastsub))
                strLastsub = strHeaderVal;
            return strLastsub;
        }

        /// <summary>
        /// Chooses the bounce address: Return-Path if there is no Resent-From header and it is
        /// non-empty, otherwise the first Reply-To address, otherwise the first From address.
        /// strDest2 holds the mailbox part used by the final filter; for Return-Path it comes from
        /// oclUtilC.Token applied to the parsed address with "@".
        /// </summary>
        public static string BounceMsgGetDestination(oclVBPop3AccountRebex objPop3withMsg, bool fHdrDownload)
        {
            string strDest = string.Empty;
            string strDest2 = string.Empty;
            try
            {
                if (string.IsNullOrEmpty(objPop3withMsg.get_PIncMsgHeaderValue(fHdrDownload, "Resent-From")))
                {
                    strDest = objPop3withMsg.get_PIncMsgHeaderValue(fHdrDownload, "Return-Path");
                }

                if (string.IsNullOrEmpty(strDest))
                {
                    if (objPop3withMsg.get_PIncReplyToCount(fHdrDownload) > 0)
                    {
                        strDest = objPop3withMsg.get_PIncReplyTo(fHdrDownload, 0, oclVBPop3AccountRebex.MailAddressField.ofFullMailAddress);
                        strDest2 = objPop3withMsg.get_PIncReplyTo(fHdrDownload, 0, oclVBPop3AccountRebex.MailAddressField.ofMailboxName);
                    }

                    if (string.IsNullOrEmpty(strDest))
                    {
                        strDest = objPop3withMsg.get_PIncFrom(fHdrDownload, 0, oclVBPop3AccountRebex.MailAddressField.ofFullMailAddress);
                        strDest2 = objPop3withMsg.get_PIncFrom(fHdrDownload, 0, oclVBPop3AccountRebex.MailAddressField.ofMailboxName);
                    }
                }
                else
                {
                    string strDirtyAddress = strDest;
                    string strShortRFC822Address;
                    string strGrabbedName;
                    oclInetMail.ParseRFC822Address(ref strDirtyAddress, out strShortRFC822Address, out strGrabbedName);
                    strDest2 = oclUtilC.Token(ref strShortRFC822Address, "@");
                }
            }
            catch (Exception exc)
            {
                // Exceptions are shown in a message box rather than thrown, and the method then
                // continues with whatever address was found before the failure.
                MessageBox.Show("Exception: " + exc.Message);
            }

            // A mailbox containing "noreply" or "bounce" in any case empties the result, so no
            // bounce is sent to it.
            if (strDest2.IndexOf("noreply", StringComparison.InvariantCultureIgnoreCase) >= 0 ||
                strDest2.IndexOf("bounce", StringComparison.InvariantCultureIgnoreCase) >= 0)
                strDest = string.Empty;

            return strDest;
        }   // (BounceMsgGetDestination)

        /// <summary>
        /// Turns each listed punctuation character into a space, so "Sales-Team/EU" becomes "Sales
        /// Team EU". Subjects, display names and atoms all pass through it so they compare alike.
        /// </summary>
        private static string ReplaceSepsBySpace(string strLine)
        {
            if (string.IsNullOrEmpty(strLine))
                return string.Empty;

            char[] aSepChars = { ',', ';', '.', ':', '!', '?', '-', '/', '(', ')', '<', '>', '[', ']', '_', '*', '=', '\'', '"' };

            char chSep;
            for (int i = 0; i < aSepChars.Length; i++)
            {
                chSep = aSepChars[i];
                strLine = strLine.Replace(chSep, ' ');
            }
            return strLine;
        }
    }
}
