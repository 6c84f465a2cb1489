using System.Collections.Generic;
using System.Windows.Forms;

namespace TalneFen
{
    /// <summary>
    /// for sorting (comparing) recipients
    /// </summary>
    public class oclRecipSorter : IComparer<oclRecipient>
	{
        /// <summary>
        /// denotes the sort field
        /// </summary>
        public enum SortField
		{
            SmtpAddress = 0,
            Pop3Server = 1,
            Pop3UserName = 2,
            RoutingCrit = 3
        };

        /// <summary>
        /// compare operation
        /// </summary>
        /// <param name="x">first obj to campare x1=x2?</param>
        /// <param name="y">second obj</param>
        /// <remarks>implementation of IComparer derived interfaces</remarks>
        public int Compare(oclRecipient x, oclRecipient y)
		{
			// Descending order is done by swapping the arguments, so every field below sorts in
			// reverse with no further code.
			if (mSortOrder == SortOrder.Descending)
			{	// swap if descending
				oclRecipient oSwap = x;
				x = y;
				y = oSwap;
			}

            // Runs after the swap, so a null on either side compares as equal in both orders.
            if (x == null || y == null)
                return 0;

            int iRet = 0;
            // Each field has a secondary key so that rows with the same primary value keep a
            // stable visible order; ties on both keys return 0.
            switch (mSortField)
            {
                case SortField.SmtpAddress:
                    {
                        // CompareTo is culture-sensitive and case-aware; a recipient with a null
                        // address throws here.
                        iRet = x.PSmtpAddress.CompareTo(y.PSmtpAddress);
                        if (iRet == 0)
                            iRet = x.PPop3Server.CompareTo(y.PPop3Server);
                    }
                    break;
                case SortField.Pop3Server:
                    {
                        iRet = x.PPop3Server.CompareTo(y.PPop3Server);
                        if (iRet == 0)
                            iRet = x.PPop3UserName.CompareTo(y.PPop3UserName);
                    }
                    break;
                case SortField.Pop3UserName:
                    {
                        iRet = x.PPop3UserName.CompareTo(y.PPop3UserName);
                        if (iRet == 0)
                            iRet = x.PPop3Server.CompareTo(y.PPop3Server);
                    }
                    break;
                case SortField.RoutingCrit:
                    {
                        // Built from MDispatchRoutingInfo on every comparison, so sorting on this
                        // field parses the routing info many times.
                        iRet = x.PRoutingCritToString.CompareTo(y.PRoutingCritToString);
                        if (iRet == 0)
                            iRet = x.PSmtpAddress.CompareTo(y.PSmtpAddress);
                    }
                    break;
            }

            return iRet;
        } //Compare

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="field">how to sort</param>
        /// <param name="order">A to Z or Z to A</param>
		public oclRecipSorter( SortField field, SortOrder order )
		{
            mSortField = field;
            mSortOrder = order;
		} //oclRecipSorter

        private SortField mSortField;
        private SortOrder mSortOrder;
	} //oclRecipSorter
} //namespace
