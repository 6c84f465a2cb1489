using System;
using System.Collections.Generic;
using System.Windows.Forms;


namespace TalneFen {
  public class oclPop3AccountSorter : IComparer<oclPop3Account> {
    public enum SortField { Pop3Server, Pop3UserName, Comment }
    private SortField mSortField;
    private SortOrder mSortOrder;
    public oclPop3AccountSorter(SortField field, SortOrder order) {
      mSortField = field;
      mSortOrder = order;
    }
    /// <summary>
    /// Compares two items and returns a value indicates one is greater than the other.
    /// </summary>
    public int Compare(oclPop3Account x, oclPop3Account y) {
      // Descending is done by swapping operands before comparing.
      if ( mSortOrder == SortOrder.Descending ) {
        oclPop3Account poTemp = x;
        x = y;
        y = poTemp;
      }
      // Nulls compare equal to anything, so they are not ordered.
      if ( x == null || y == null )
        return 0;
      int result = 0;
      switch ( mSortField ) {
      case SortField.Pop3Server:
        // Ordinal-culture CompareTo on strings; a null server, user name or comment on x throws.
        result = x.PPop3Server.CompareTo( y.PPop3Server );
        if ( result == 0 ) result = x.PPop3UserName.CompareTo( y.PPop3UserName );
        break;
      case SortField.Pop3UserName:
        result = x.PPop3UserName.CompareTo( y.PPop3UserName );
        break;
      case SortField.Comment:
        result = x.PstrComment.CompareTo( y.PstrComment );
        break;
      }
      return result;
    } // end of OclSorter.Compare
  }  // end of oclPop3AccountSorter
}  // end of namespace TalneFen
