using System.Collections.Generic;
using System.Linq;
using PmgResources.Properties;

namespace TalneFen //---------------------------------------------------------
// NO gating symbols in this file because of deserialization.
{
    /// <summary>
    /// class representing singel SMTP address
    /// </summary>
    public class oclSmtpAddress
    {
        /// <summary>
        /// One SMTP address and associated info.
        /// </summary>
        public string P_strSmtpAddress { get; set; }

        public int P_lngOutgoingMaxMsgSize { get; set; }

        /// <summary>This SMTP address should have it's real name rewritten because
        /// the original real name in the outgoing message must not appear in the
        /// envelope when sent on behalf of another person, otherwise SPF policy
        /// checks will fail.</summary>
        public bool P_fRewriteRealName { get; set; }

        /// <summary>This will be the real name written to the envelope.</summary>
        public string P_strRewriteRealName { get; set; }

        // differentiate multiple POP3 accounts
	    public List<oclPop3Account> P_arrPop3Idx4SmtpLogin { get; set; }
        /// <summary>TRUE if at least one gateway of this SMTP address did allowed SMTP relay
        /// with POP3 login before delivery</summary>
        public bool P_fHadSmtpLoginPriority { get; set; }
        /// <summary>The address in this record is not an alias address, but the principal (SmtpAddress) address.</summary>
        public bool P_fIsPrincipalSmtpAddress { get; set; }

        /// <summary>
        /// Result of matching this address to the incoming accounts that may serve as its SMTP
        /// login. Only OK yields a usable login account.
        /// </summary>
        public enum SmtpCred
        {
            None,       // This means, no left POP3 account for SMTP
            OK,
            MultiNoPri, // This means, more POP3accounts left but no primary one
            MultiPri
        }

        /// <summary>
        /// Recomputed on each read. A null or empty list gives None and exactly one entry gives OK.
        /// Two or more entries give MultiPri if any priority gateway was seen, otherwise
        /// MultiNoPri.
        /// </summary>
        public SmtpCred P_SmtpCredStatus
        {
            get
            {
                if (P_arrPop3Idx4SmtpLogin == null || P_arrPop3Idx4SmtpLogin.Count == 0) return SmtpCred.None;
                if (P_arrPop3Idx4SmtpLogin.Count == 1) return SmtpCred.OK;
                if (P_fHadSmtpLoginPriority) return SmtpCred.MultiPri;
                return SmtpCred.MultiNoPri;
            }
        }

        /// <summary>
        /// Every status other than OK shows its note letter inside the resource text, so the label
        /// refers the user to P_NoteText.
        /// </summary>
        public string P_SmtpCredStatusLabel
        {
            get
            {
                switch (P_SmtpCredStatus)
                {

                    case SmtpCred.None:
                    case SmtpCred.MultiPri:
                    case SmtpCred.MultiNoPri: return string.Format(Resources.SMTPADDR_Note_See, P_NoteNumber);
                    default: return "ok";
                }
            }
        }

        /// <summary>
        /// Letters A, B and C pair with the texts in P_NoteText. OK gives an empty string.
        /// </summary>
        public string P_NoteNumber
        {
            get
            {
                switch (P_SmtpCredStatus)
                {
                    case SmtpCred.None: return "A";
                    case SmtpCred.MultiPri: return "B";
                    case SmtpCred.MultiNoPri: return "C";
                    default: return string.Empty;
                }
            }
        }

        public string P_NoteText
        {
            get
            {
                switch (P_SmtpCredStatus)
                {
                    case SmtpCred.None: return Resources.SMTPADDR_Note_NotAllowed + " " + Resources.SMTPADDR_Note_None;
                    case SmtpCred.MultiPri: return Resources.SMTPADDR_Note_NotAllowed + " " + Resources.SMTPADDR_Note_MultiWithPri;
                    case SmtpCred.MultiNoPri: return Resources.SMTPADDR_Note_NotAllowed + " " + Resources.SMTPADDR_Note_MultiNoPri;
                    default: return string.Empty;
                }
            }
        }

        /// <summary>
        /// Priority accounts displace the others. A null account changes nothing, which is how
        /// aliases are registered without logins. The same account is added only once, by the
        /// list's Contains check.
        /// </summary>
        public void M_AddToPop3List(oclPop3Account oPop3Account, bool fSmtpLoginPriority)
		{
			if (oPop3Account != null)
			{
				// The first priority account drops everything gathered so far. Later non-priority
				// calls are ignored. Example: non-priority A, then priority B, then non-priority C
				// leaves only [B].
				if (!this.P_fHadSmtpLoginPriority && fSmtpLoginPriority)
				{
					this.P_arrPop3Idx4SmtpLogin = null;
				}
				if (fSmtpLoginPriority)
				{
					this.P_fHadSmtpLoginPriority = true;
				}
				if (this.P_fHadSmtpLoginPriority && !fSmtpLoginPriority)
				{
					return;
				}
				bool flag = true;
				if (this.P_arrPop3Idx4SmtpLogin == null)
				{
					this.P_arrPop3Idx4SmtpLogin = new List<oclPop3Account>();
				}
				else
				{
					flag = !this.P_arrPop3Idx4SmtpLogin.Contains(oPop3Account);
				}
				if (flag)
				{
					this.P_arrPop3Idx4SmtpLogin.Add(oPop3Account);
				}
			}
		}

		/// <summary>
		/// Merges one more size limit into the stored one. A value of 0 is ignored and -1 always
		/// overwrites. Otherwise the stored value only ever shrinks. Example: stored 5000, then
		/// 3000 gives 3000, then 0 keeps 3000.
		/// </summary>
		public int P_NewMaxSize
		{
			set
			{
				if (value == -1)
				{
					this.P_lngOutgoingMaxMsgSize = -1;
					return;
				}
                if (value != 0 && P_lngOutgoingMaxMsgSize != -1)
                {
                    if (P_lngOutgoingMaxMsgSize == 0)
                    {
                        P_lngOutgoingMaxMsgSize = value;
                        return;
                    }
                    if (P_lngOutgoingMaxMsgSize > value)
                    {
                        P_lngOutgoingMaxMsgSize = value;
                    }
                }
			}
		}
		/// <summary>
		/// Returns an account only when the match is unique. No match or an ambiguous match gives
		/// null.
		/// </summary>
		public oclPop3Account P_SmtpLoginPop3Account
		{
			get
			{
				if (P_arrPop3Idx4SmtpLogin != null && P_arrPop3Idx4SmtpLogin.Count == 1)
				{
					return P_arrPop3Idx4SmtpLogin[0];
				}
				return null;
			}
		}
    }//end of oclSmtpAddress
}
