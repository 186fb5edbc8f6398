/*
 * Writes a free-text annotation as one PDF dictionary built from its public properties. Colours
 * are written as 0..1 fractions of their 8-bit channels. The text size and colour go into the DA
 * appearance string, and the background colour goes into C only when it is not fully transparent.
 */
using System.Drawing;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
  /// <summary>
  /// Annotation that shows its text on the page, in a box of the given background colour and
  /// border width, with the text in the given colour and size.
  /// </summary>
  public class FreeTextAnnot : Annot
  {
    public RectangleF Rect { get; set; }
    public string Text { get; set; }
    public Color BackColor { get; set; }
    public Color TextColor { get; set; }
    public float TextSize { get; set; }
    public float BorderWidth { get; set; }

    /// <summary>
    /// Alpha is dropped, and each channel is divided by 255, so an R of 128 gives about 0.502.
    /// </summary>
    private static Array ColorArray(Color color)
    {
      Array array = new Array();
      array.Content.Add(new Real(color.R / 255.0f));
      array.Content.Add(new Real(color.G / 255.0f));
      array.Content.Add(new Real(color.B / 255.0f));
      return array;
    }

    protected override void WriteBody(Writer writer)
    {
      Dictionary dic = new Dictionary();
      dic.WrapBound = 1;
      Dictionary.EntryCollection entries = dic.Content;
      entries.Add(new Name("Type"), new Name("Annot"));
      entries.Add(new Name("Subtype"), new Name("FreeText"));
      // 4 is the Print flag.
      entries.Add(new Name("F"), new Integer(4));
      entries.Add(new Name("Rect"), new Atoms.Rectangle(Rect));
      entries.Add(new Name("Contents"), new Atoms.String(Text ?? ""));
      System.Globalization.CultureInfo ci = System.Globalization.CultureInfo.InvariantCulture;
      // The invariant culture keeps the decimal point a period, so a size of 10.5 prints as "10.5
      // Tf", not "10,5 Tf".
      string da = string.Format(ci, "/Helv {0} Tf {1} {2} {3} rg", TextSize, TextColor.R / 255.0f, TextColor.G / 255.0f, TextColor.B / 255.0f);
      entries.Add(new Name("DA"), new Atoms.String(da));
      // A background with alpha 0, such as a default Color, leaves C out. Any other alpha writes
      // the colour as plain RGB.
      if (BackColor.A != 0) entries.Add(new Name("C"), ColorArray(BackColor));
      Dictionary border = new Dictionary();
      border.Content.Add(new Name("W"), new Real(BorderWidth));
      // The border width goes into a BS border-style dictionary as written, 0 included.
      entries.Add(new Name("BS"), border);
      dic.Write(writer);
    }
  }
}
