using System;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
  /// <summary>
  /// External graph state collection class.
  /// Represents [PDF/ExtGState] data object.
  /// </summary>
  public class ExtGState : Object
  {
    /// <summary>
    /// Both opacities default to 1.
    /// </summary>
    public ExtGState(int index)
    {
      _index = index;
      _strokeOpacity = 1;
      _fillOpacity = 1;
    }

    public int Index
    {
      get { return _index; }
      set { _index = value; }
    }
    public float StrokeOpacity
    {
      get { return _strokeOpacity; }
      set { _strokeOpacity = value; }
    }
    public float FillOpacity
    {
      get { return _fillOpacity; }
      set { _fillOpacity = value; }
    }
    
    /// <summary>
    /// Get Resource name for current collection.
    /// Uses for setting parameters in content stream.
    /// </summary>
    public string ResourceName()
    {
      // For example, index 3 gives "GS3". Indexes have to be unique within the document, or the
      // resource names collide.
      return "GS" + _index.ToString();
    }

    /// <summary>
    /// Writes [PDF/ExtGState] object to specified [Stream] object.
    /// </summary>
    protected override void WriteBody(Writer writer)
    {
      Dictionary dict = new Dictionary();
      dict.WrapBound = 1;
      Dictionary.EntryCollection ec = dict.Content;
      ec.Add(new Name("Type"), new Name("ExtGState"));
      // CA is the stroke opacity and ca is the fill opacity. The PDF names are case-sensitive.
      ec.Add(new Name("CA"), new Real(_strokeOpacity));
      ec.Add(new Name("ca"), new Real(_fillOpacity));
      dict.Write(writer);
    }

    private int _index;
    private float _strokeOpacity;
    private float _fillOpacity;
  }
}
