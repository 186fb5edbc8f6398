using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
  /// <summary>
  /// The /Font dictionary of one part of a TrueType font: a simple font whose encoding names up
  /// to 52 of the font's characters (or all codes 0..255 for a symbolic font), with its widths,
  /// descriptor and optional ToUnicode map.
  /// </summary>
  public class FontReference : Object
  {
    private int _index;

    public FontReference(int index)
    {
      _index = index;
    }

    public Font Font { get; set; }
    public FontDescriptor FontDescriptor { get; set; }
    public Widths Widths { get; set; }
    public Encoding Encoding { get; set; }
    public UnicodeMap UnicodeMap { get; set; }

    /// <summary>
    /// Suffix that tells this part's resource name from the font's other parts.
    /// </summary>
    public string ResourceName()
    {
      return "_" + _index.ToString();
    }

    protected override void WriteBody(Writer writer)
    {
      Dictionary dict = new Dictionary();
      dict.WrapBound = 1;
      Dictionary.EntryCollection ec = dict.Content;
      ec.Add(new Name("Type"), new Name("Font"));
      ec.Add(new Name("Subtype"), new Name("TrueType"));
      ec.Add(new Name("BaseFont"), new Name(Font.InternalName));
      ec.Add(new Name("FirstChar"), new Integer(Encoding != null ? Encoding.FirstIndex : 0));
      ec.Add(new Name("LastChar"), new Integer(Encoding != null ? Encoding.LastIndex : 255));
      if (Widths != null) ec.Add(new Name("Widths"), new Reference(Widths));
      if (FontDescriptor != null) ec.Add(new Name("FontDescriptor"), new Reference(FontDescriptor));
      if (Encoding != null) ec.Add(new Name("Encoding"), new Reference(Encoding));
      if (UnicodeMap != null) ec.Add(new Name("ToUnicode"), new Reference(UnicodeMap));
      dict.Write(writer);
    }
  }

  public class FontReferenceCollection : Obmevel.Collections.GrowArray<FontReference>
  {
  }

  /// <summary>
  /// Base of the PDF function objects.
  /// </summary>
  public class Function : Object
  {
  }

  /// <summary>
  /// Action that goes to a place in this document.
  /// </summary>
  public class GotoAction : Action
  {
    private Destination _destination;

    public GotoAction(Destination destination)
    {
      _destination = destination;
    }

    protected override void WriteBody(Writer writer)
    {
      Dictionary dic = new Dictionary();
      dic.WrapBound = 1;
      dic.Content.Add(new Name("Type"), new Name("Action"));
      dic.Content.Add(new Name("S"), new Name("GoTo"));
      dic.Content.Add(new Name("D"), _destination);
      dic.Write(writer);
    }
  }
}
