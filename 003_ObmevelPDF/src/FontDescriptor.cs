/*
 * Holds the font-wide metrics and font program links that describe a font, and writes them as a
 * FontDescriptor dictionary. Font copies the TrueType values over the defaults set here and, on
 * Embed, sets FontFile2 to the embedded program stream.
 */
using System;
using System.Drawing;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
  /// <summary>
  /// Font descriptor class.
  /// Represents [PDF/FontDescriptor] data object.
  /// </summary>
  public class FontDescriptor : Object
  {
    /// <summary>
    /// These defaults remain for any value never set. Font overwrites all of them except
    /// FontStemHorizontal and the FontFile entries; it sets FontFile2 only when Embed runs.
    /// </summary>
    public FontDescriptor()
    {
      _fontName = null;
      _fontAscent = 800;
      _fontDescent = -200;
      _fontCapHeight = 700;
      _fontFlags = 40;
      _fontBBox = new RectangleF(-50, -200, 1050, 1200);
      _fontItalicAngle = 0;
      _fontStemVertical = 0;
      _fontStemHorizontal = 0;
      _fontFile1 = null;
      _fontFile2 = null;
      _fontFile3 = null;
    }
    
    public string FontName
    {
      get { return _fontName; }
      set { _fontName = value; }
    }
    public int FontAscent
    {
      get { return _fontAscent; }
      set { _fontAscent = value; }
    }
    public int FontDescent
    {
      get { return _fontDescent; }
      set { _fontDescent = value; }
    }
    public int FontCapHeight
    {
      get { return _fontCapHeight; }
      set { _fontCapHeight = value; }
    }
    public ulong FontFlags
    {
      get { return _fontFlags; }
      set { _fontFlags = value; }
    }
    public RectangleF FontBBox
    {
      get { return _fontBBox; }
      set { _fontBBox = value; }
    }
    public float FontItalicAngle
    {
      get { return _fontItalicAngle; }
      set { _fontItalicAngle = value; }
    }
    public int FontStemVertical
    {
      get { return _fontStemVertical; }
      set { _fontStemVertical = value; }
    }
    public int FontStemHorizontal
    {
      get { return _fontStemHorizontal; }
      set { _fontStemHorizontal = value; }
    }
    public Stream FontFile1
    {
      get { return _fontFile1; }
      set { _fontFile1 = value; }
    }
    public Stream FontFile2
    {
      get { return _fontFile2; }
      set { _fontFile2 = value; }
    }
    public Stream FontFile3
    {
      get { return _fontFile3; }
      set { _fontFile3 = value; }
    }

    /// <summary>
    /// Writes [PDF/FontDescriptor] object to specified [Stream] object.
    /// </summary>
    protected override void WriteBody(Writer writer)
    {
      Dictionary dict = new Dictionary();
      dict.WrapBound = 1;
      Dictionary.EntryCollection ec = dict.Content;
      ec.Add(new Name("Type"), new Name("FontDescriptor"));
      // FontName is left out when null or empty instead of being written as an empty name.
      if (_fontName != null && _fontName.Length > 0)
      {
        ec.Add(new Name("FontName"), new Name(_fontName));
      }
      ec.Add(new Name("Ascent"), new Integer(_fontAscent));
      ec.Add(new Name("Descent"), new Integer(_fontDescent));
      ec.Add(new Name("CapHeight"), new Integer(_fontCapHeight));
      // The unsigned flag value is wrapped in the Flags atom rather than written as a plain
      // Integer.
      ec.Add(new Name("Flags"), new Flags(_fontFlags));
      ec.Add(new Name("ItalicAngle"), new Real(_fontItalicAngle));
      ec.Add(new Name("StemV"), new Integer(_fontStemVertical));
      ec.Add(new Name("StemH"), new Integer(_fontStemHorizontal));
      ec.Add(new Name("FontBBox"), new Atoms.Rectangle(_fontBBox));
      // Each font file entry is written as an indirect reference, and only when set, so a
      // descriptor for a font that was never embedded has none of them.
      if (_fontFile1 != null)
      {
        ec.Add(new Name("FontFile"), new Reference(_fontFile1));
      }
      if (_fontFile2 != null)
      {
        ec.Add(new Name("FontFile2"), new Reference(_fontFile2));
      }
      if (_fontFile3 != null)
      {
        ec.Add(new Name("FontFile3"), new Reference(_fontFile3));
      }
      dict.Write(writer);
    }

    private string _fontName;
    private int _fontAscent;
    private int _fontDescent;
    private int _fontCapHeight;
    private ulong _fontFlags;
    private RectangleF _fontBBox;
    private float _fontItalicAngle;
    private int _fontStemVertical;
    private int _fontStemHorizontal;
    private Stream _fontFile1;
    private Stream _fontFile2;
    private Stream _fontFile3;
  }
}
