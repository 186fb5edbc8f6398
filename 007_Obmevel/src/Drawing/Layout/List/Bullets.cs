/*
 * Holds the settings for one list bullet (its type, style, glyph number, indent and x/y offsets)
 * in mutable fields, with a copy constructor and a Reset that restores the defaults.
 */
using System;

namespace Obmevel.Drawing.Layout.List
{
  public class Bullets
  {
    private BulletType _type;
    private Style      _style;
    private int        _glyph;

    private float _indent;
    private float _offsetX;
    private float _offsetY;

    public Bullets()
    {
      Reset();
    }

    /// <summary>
    /// Copies each value through the source's properties. A null source is not an error: it gets
    /// the same defaults as the parameterless constructor.
    /// </summary>
    public Bullets(Bullets value)
    {
      if (value != null)
      {
        _type = value.Type;
        _style = value.Style;
        _glyph = value.Glyph;
        _indent = value.Indent;
        _offsetX = value.OffsetX;
        _offsetY = value.OffsetY;
      }
      else
      {
        Reset();
      }
    }

    /// <summary>
    /// Both constructors rely on this, so a new instance starts with BlackCircle, no style, glyph
    /// 0, and zero indent and offsets.
    /// </summary>
    public void Reset()
    {
      _type = BulletType.BlackCircle;
      _style = null;
      _glyph = 0;
      _indent = 0.0f;
      _offsetX = 0.0f;
      _offsetY = 0.0f;
    }

    /// <summary>
    /// The setters do no checks, so any value, including a negative indent, is stored as given.
    /// </summary>
    public BulletType Type       { get { return _type; }     set { _type = value; } }
    public Style      Style      { get { return _style; }    set { _style = value; } }
    public Int32      Glyph      { get { return _glyph; }    set { _glyph = value; } }
    public Single     Indent     { get { return _indent; }   set { _indent = value; } }
    public Single     OffsetX    { get { return _offsetX; }  set { _offsetX = value; } }
    public Single     OffsetY    { get { return _offsetY; }  set { _offsetY = value; } }
  }
}
