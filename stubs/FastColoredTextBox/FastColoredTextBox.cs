// Stand-in for the FastColoredTextBox library, written from its callers (frmRemCtrl): only the members they use.
// It keeps its own line model (an empty box has one line; lines end with "\r\n") and shows it in a RichTextBox.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

namespace FastColoredTextBoxNS
{
  /// <summary>One line of the text, without its line break.</summary>
  public class Line
  {
    internal readonly StringBuilder mText = new StringBuilder();

    public int Count
    {
      get { return mText.Length; }
    }
  }

  /// <summary>
  /// Read-only coloured text box. The line model and the selection are managed state (guarded by a lock), so
  /// they may be read from another thread; the text is changed on the UI thread (the callers Invoke the changes),
  /// and a selection set from another thread is shown through BeginInvoke.
  /// </summary>
  public class FastColoredTextBox : UserControl, ISupportInitialize
  {
    private readonly object mLock = new object();
    private readonly List<Line> mLines = new List<Line>();
    private readonly Range mSelection;
    private readonly RichTextBox mrtb;
    private bool mfShowing;   // the box itself is changing the RichTextBox, not the user

    public FastColoredTextBox()
    {
      mLines.Add(new Line());
      mSelection = new Range(this, 0, 0, 0, 0);
      mrtb = new RichTextBox();
      mrtb.Dock = DockStyle.Fill;
      mrtb.ReadOnly = true;
      mrtb.HideSelection = false;
      mrtb.WordWrap = false;
      mrtb.Font = Font;   // its own font, so that a change of the box's font does not reach it (see OnFontChanged)
      // Mono raises SelectionChanged before a selection is complete, so it is read again when mouse and keys are up.
      mrtb.SelectionChanged += mrtb_SelectionChanged;
      mrtb.MouseUp += mrtb_SelectionChanged;
      mrtb.KeyUp += mrtb_SelectionChanged;
      Controls.Add(mrtb);
    }

    // Set by the designer; kept only. The text is changed through the methods below only, so the box stays read-only.
    public bool AcceptsReturn { get; set; }
    public bool AcceptsTab { get; set; }
    public char[] AutoCompleteBracketsList { get; set; }
    public Brush BackBrush { get; set; }
    public int CharHeight { get; set; }
    public int CharWidth { get; set; }
    public Color DisabledColor { get; set; }
    public bool IsReplaceMode { get; set; }
    public Padding Paddings { get; set; }
    public bool ReadOnly { get; set; }
    public Color SelectionColor { get; set; }
    public bool ShowLineNumbers { get; set; }
    public int Zoom { get; set; }

    public void BeginInit()
    {
    }

    public void EndInit()
    {
    }

    /// <summary>The whole text.</summary>
    public Range Range
    {
      get { lock (mLock) return new Range(this, new Place(0, 0), MEnd()); }
    }

    /// <summary>The live selection; a range set here is copied into it.</summary>
    public Range Selection
    {
      get { return mSelection; }
      set
      {
        mSelection.MSet(value.Start, value.End);
        MShowSelection();
      }
    }

    public int LinesCount
    {
      get { lock (mLock) return mLines.Count; }
    }

    public Line this[int iLine]
    {
      get { lock (mLock) return mLines[iLine]; }
    }

    public string SelectedText
    {
      get
      {
        Place plFrom;
        return MGetText(mSelection.Start, mSelection.End, "\r\n", null, out plFrom);
      }
    }

    /// <summary>Adds the text at the end; the selection stays.</summary>
    public void AppendText(string text, Style style)
    {
      lock (mLock)
        MInsert(MEnd(), text, style);
      MShowSelection();
    }

    /// <summary>Inserts the text at the selection start; the caret goes behind it.</summary>
    public void InsertText(string text, Style style)
    {
      lock (mLock)
      {
        Place plEnd = MInsert(MClamp(mSelection.Start), text, style);
        mSelection.MSet(plEnd, plEnd);
      }
      MShowSelection();
    }

    public void RemoveLines(List<int> iLines)
    {
      lock (mLock)
      {
        List<int> listLines = new List<int>(iLines);
        listLines.Sort();
        // from the bottom up, one run of neighbouring lines at a time
        int k = listLines.Count - 1;
        while (k >= 0)
        {
          int iLast = listLines[k];
          int iFirst = iLast;
          while (k > 0 && listLines[k - 1] >= iFirst - 1)
          {
            k--;
            iFirst = listLines[k];
          }
          k--;
          MRemoveLines(iFirst, iLast);
        }
      }
      MShowSelection();
    }

    public void BeginUpdate()
    {
    }

    public void EndUpdate()
    {
    }

    /// <summary>Caret to the end of the text, scrolled into view.</summary>
    public void GoEnd()
    {
      lock (mLock)
      {
        Place plEnd = MEnd();
        mSelection.MSet(plEnd, plEnd);
      }
      MShowSelection();
      mrtb.ScrollToCaret();
    }

    public void DoSelectionVisible()
    {
      mrtb.ScrollToCaret();
    }

    public void SelectAll()
    {
      lock (mLock)
        mSelection.MSet(new Place(0, 0), MEnd());
      MShowSelection();
    }

    public void Clear()
    {
      lock (mLock)
      {
        mLines.Clear();
        mLines.Add(new Line());
        mSelection.MSet(new Place(0, 0), new Place(0, 0));
        mfShowing = true;
        try
        {
          mrtb.Clear();
          mrtb.Font = Font;
        }
        finally
        {
          mfShowing = false;
        }
      }
    }

    public void ChangeFontSize(int step)
    {
      Font = new Font(Font.FontFamily, Font.Size + step, Font.Style, Font.Unit);
    }

    protected override void OnFontChanged(EventArgs e)
    {
      base.OnFontChanged(e);
      // Mono's RichTextBox drops the colours when its Font changes: the font goes onto the text instead
      lock (mLock)
      {
        mfShowing = true;
        try
        {
          mrtb.Select(0, mrtb.TextLength);
          mrtb.SelectionFont = Font;
        }
        finally
        {
          mfShowing = false;
        }
      }
      MShowSelection();
    }

    /// <summary>Shows the model's selection in the RichTextBox (on the UI thread).</summary>
    internal void MShowSelection()
    {
      if (InvokeRequired)
      {
        BeginInvoke(new MethodInvoker(MShowSelection));
        return;
      }
      lock (mLock)
      {
        int i1 = MIndex(mSelection.Start);
        int i2 = MIndex(mSelection.End);
        mfShowing = true;
        try
        {
          mrtb.Select(Math.Min(i1, i2), Math.Abs(i2 - i1));
        }
        finally
        {
          mfShowing = false;
        }
      }
    }

    /// <summary>
    /// Text between two places, lines joined by strNl. listLineStarts (if given) gets, per line from plFrom
    /// (the first of the two places) on, the offset in the text where char 0 of that line would be.
    /// </summary>
    internal string MGetText(Place a, Place b, string strNl, List<int> listLineStarts, out Place plFrom)
    {
      lock (mLock)
      {
        a = MClamp(a);
        b = MClamp(b);
        if (b.iLine < a.iLine || (b.iLine == a.iLine && b.iChar < a.iChar))
        {
          Place plSwap = a;
          a = b;
          b = plSwap;
        }
        StringBuilder sb = new StringBuilder();
        for (int i = a.iLine; i <= b.iLine; i++)
        {
          int iFrom = (i == a.iLine) ? a.iChar : 0;
          int iTo = (i == b.iLine) ? b.iChar : mLines[i].Count;
          if (i > a.iLine)
            sb.Append(strNl);
          if (listLineStarts != null)
            listLineStarts.Add(sb.Length - iFrom);
          sb.Append(mLines[i].mText.ToString(iFrom, iTo - iFrom));
        }
        plFrom = a;
        return sb.ToString();
      }
    }

    private void mrtb_SelectionChanged(object sender, EventArgs e)
    {
      if (mfShowing)
        return;
      // the user moved the caret or selected text
      lock (mLock)
        mSelection.MSet(MPlaceOf(mrtb.SelectionStart), MPlaceOf(mrtb.SelectionStart + mrtb.SelectionLength));
    }

    private Place MInsert(Place pl, string text, Style style)
    {
      string[] arrParts = text.Replace("\r\n", "\n").Replace('\r', '\n').Split('\n');
      int iIndex = MIndex(pl);
      Line line = mLines[pl.iLine];
      string strTail = line.mText.ToString(pl.iChar, line.Count - pl.iChar);
      line.mText.Length = pl.iChar;
      line.mText.Append(arrParts[0]);
      for (int i = 1; i < arrParts.Length; i++)
      {
        line = new Line();
        line.mText.Append(arrParts[i]);
        mLines.Insert(pl.iLine + i, line);
      }
      Place plEnd = new Place(line.Count, pl.iLine + arrParts.Length - 1);
      line.mText.Append(strTail);

      string strRtb = String.Join("\n", arrParts);   // the RichTextBox counts a line break as one char
      TextStyle ts = style as TextStyle;
      SolidBrush brush = (ts != null) ? ts.ForeBrush as SolidBrush : null;
      mfShowing = true;
      try
      {
        mrtb.Select(iIndex, 0);
        mrtb.SelectedText = strRtb;
        mrtb.Select(iIndex, strRtb.Length);
        mrtb.SelectionColor = (brush != null) ? brush.Color : ForeColor;
      }
      finally
      {
        mfShowing = false;
      }
      return plEnd;
    }

    private void MRemoveLines(int iFirst, int iLast)
    {
      int iFrom = 0;
      if (iLast < mLines.Count - 1)
        iFrom = MIndex(new Place(0, iFirst));
      else if (iFirst > 0)      // the last line has no line break: take the one before it
        iFrom = MIndex(new Place(mLines[iFirst - 1].Count, iFirst - 1));
      int iTo = (iLast < mLines.Count - 1) ? MIndex(new Place(0, iLast + 1)) : MIndex(MEnd());
      mLines.RemoveRange(iFirst, iLast - iFirst + 1);
      if (mLines.Count == 0)
        mLines.Add(new Line());
      mfShowing = true;
      try
      {
        mrtb.Select(iFrom, iTo - iFrom);
        mrtb.SelectedText = "";
      }
      finally
      {
        mfShowing = false;
      }
    }

    private Place MEnd()
    {
      return new Place(mLines[mLines.Count - 1].Count, mLines.Count - 1);
    }

    private Place MClamp(Place pl)
    {
      int iLine = Math.Max(0, Math.Min(pl.iLine, mLines.Count - 1));
      return new Place(Math.Max(0, Math.Min(pl.iChar, mLines[iLine].Count)), iLine);
    }

    /// <summary>Char index in the RichTextBox of a place.</summary>
    private int MIndex(Place pl)
    {
      pl = MClamp(pl);
      int iIndex = pl.iChar;
      for (int i = 0; i < pl.iLine; i++)
        iIndex += mLines[i].Count + 1;
      return iIndex;
    }

    /// <summary>Place of a char index in the RichTextBox.</summary>
    private Place MPlaceOf(int iIndex)
    {
      for (int i = 0; i < mLines.Count; i++)
      {
        if (iIndex <= mLines[i].Count)
          return new Place(Math.Max(0, iIndex), i);
        iIndex -= mLines[i].Count + 1;
      }
      return MEnd();
    }
  }
}
