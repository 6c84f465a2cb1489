// Stand-in for the FastColoredTextBox library, written from its callers (frmRemCtrl): only the members they use.
using System.Drawing;

namespace FastColoredTextBoxNS
{
  /// <summary>Style of a piece of text.</summary>
  public abstract class Style
  {
  }

  /// <summary>Text colour and font style; the box shows the fore colour of a SolidBrush.</summary>
  public class TextStyle : Style
  {
    public Brush ForeBrush;
    public Brush BackgroundBrush;
    public FontStyle FontStyle;

    public TextStyle(Brush foreBrush, Brush backgroundBrush, FontStyle fontStyle)
    {
      ForeBrush = foreBrush;
      BackgroundBrush = backgroundBrush;
      FontStyle = fontStyle;
    }
  }
}
