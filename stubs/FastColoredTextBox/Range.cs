// Stand-in for the FastColoredTextBox library, written from its callers (frmRemCtrl): only the members they use.
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace FastColoredTextBoxNS
{
  /// <summary>Position in the text: char in the line, line.</summary>
  public struct Place
  {
    public int iChar;
    public int iLine;

    public Place(int iChar, int iLine)
    {
      this.iChar = iChar;
      this.iLine = iLine;
    }
  }

  /// <summary>
  /// Text between two places of a box. A plain value holder, except the box's own Selection:
  /// setting its Start or End shows the selection in the box (deferred to EndUpdate inside BeginUpdate).
  /// </summary>
  public class Range
  {
    public readonly FastColoredTextBox tb;
    private Place mStart;
    private Place mEnd;
    private int mUpdating;
    private bool mfChanged;   // Start or End was set during an update

    public Range(FastColoredTextBox tb, int iStartChar, int iStartLine, int iEndChar, int iEndLine)
      : this(tb, new Place(iStartChar, iStartLine), new Place(iEndChar, iEndLine))
    {
    }

    public Range(FastColoredTextBox tb, Place start, Place end)
    {
      this.tb = tb;
      mStart = start;
      mEnd = end;
    }

    public Place Start
    {
      get { return mStart; }
      set { mStart = value; MChanged(); }
    }

    public Place End
    {
      get { return mEnd; }
      set { mEnd = value; MChanged(); }
    }

    public bool IsEmpty
    {
      get { return mStart.iChar == mEnd.iChar && mStart.iLine == mEnd.iLine; }
    }

    public Range Clone()
    {
      return new Range(tb, mStart, mEnd);
    }

    /// <summary>Every match of the pattern inside this range, as its own range.</summary>
    public IEnumerable<Range> GetRanges(string regexPattern, RegexOptions options)
    {
      List<int> listLineStarts = new List<int>();
      Place plFrom;
      string strText = tb.MGetText(mStart, mEnd, "\n", listLineStarts, out plFrom);
      List<Range> listRans = new List<Range>();
      foreach (Match m in Regex.Matches(strText, regexPattern, options))
      {
        listRans.Add(new Range(tb, MOffsetToPlace(listLineStarts, plFrom, m.Index),
                                   MOffsetToPlace(listLineStarts, plFrom, m.Index + m.Length)));
      }
      return listRans;
    }

    public void BeginUpdate()
    {
      mUpdating++;
    }

    public void EndUpdate()
    {
      if (mUpdating > 0)
        mUpdating--;
      if (mUpdating == 0 && mfChanged)
      {
        mfChanged = false;
        MChanged();
      }
    }

    internal void MSet(Place start, Place end)
    {
      mStart = start;
      mEnd = end;
    }

    private void MChanged()
    {
      if (mUpdating > 0)
        mfChanged = true;
      else if (tb != null && ReferenceEquals(tb.Selection, this))
        tb.MShowSelection();
    }

    // listLineStarts[k]: offset in the text of char 0 of line plFrom.iLine + k
    private static Place MOffsetToPlace(List<int> listLineStarts, Place plFrom, int iOffset)
    {
      int k = listLineStarts.BinarySearch(iOffset);
      if (k < 0)
        k = ~k - 1;
      return new Place(iOffset - listLineStarts[k], plFrom.iLine + k);
    }
  }
}
