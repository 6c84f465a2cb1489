namespace TalneFen
{
	/// <summary>
	/// Static declarations for envelope headers
	/// </summary>
	public class oclEnvelopeHeader
	{
		public enum Header
		{
			To,
			Apparently_To,
			Cc,
			Delivered_To,
			LeftCompany
		};

		/// <summary>
		/// SPECHEADER_Delivered_To
		/// </summary>
		public const string SPECHEADER_Delivered_To = "Delivered-To";
		/// <summary>
		/// SPECHEADER_X_RCPT_TO
		/// </summary>
		public const string SPECHEADER_X_RCPT_TO = "X-RCPT-TO";
		/// <summary>
		/// SPECHEADER_X_Envelope_To
		/// </summary>
		public const string SPECHEADER_X_Envelope_To = "X-Envelope-TO";
		/// <summary>
		/// SPECHEADER_Envelope_To
		/// </summary>
		public const string SPECHEADER_Envelope_To = "Envelope-TO";
		/// <summary>
		/// SPECHEADER_Original_Recipient
		/// </summary>
		public const string SPECHEADER_Original_Recipient = "Original-Recipient";
		/// <summary>
		/// SPECHEADER_X_POP3_RCPT
		/// </summary>
		public const string SPECHEADER_X_POP3_RCPT = "X-POP3-Rcpt";
		/// <summary>
		/// HEADER_Received
		/// </summary>
		public const string HEADER_Received = "Received";
		/// <summary>
		/// ENVELOPE_HEADER_KW
		/// </summary>
		public const string ENVELOPE_HEADER_KW = "{KW}";
		/// <summary>
		/// ENVELOPE_HEADER_Addr
		/// </summary>
		public const string ENVELOPE_HEADER_Addr = "{Addr}";

		/// <summary>
		/// Make a routing info header descriptor, with the maximum occurrence of the header we are willing to search for.
		/// </summary>
		/// <param name="strHeader">The header name.</param>
		/// <param name="intOccur">Occurrence count.</param>
		/// <returns>Descriptor in the form of HeaderName*Occurrence, or just HeaderName if the occurrence is 1..</returns>
		public static string MakeRoutingInfoHeaderWithOccurr(string strHeader, int intOccur)
		{
			// A null or empty header name gives an empty descriptor, so a caller never gets a lone
			// "*n" with no name.
			if( string.IsNullOrEmpty(strHeader) )
				return string.Empty;

			// An occurrence of exactly 1 gives the bare header name. Any other count, including 0
			// or a negative one, is appended after a '*'. For example ("Received", 3) gives
			// "Received*3" and ("Received", 1) gives "Received".
			return strHeader + (intOccur == 1 ? string.Empty : '*'.ToString() + intOccur);
		}

	} // oclEnvelopeHeader
} // namespace TalneFen
