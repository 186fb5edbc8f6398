/*
 * Stores a chord as a bounding box with start and end angles and renders it through IGraphics.
 * Drawing moves the stored position into view coordinates by adding the site's view point for (0,
 * 0). It resolves a style, falling back to the default style of Text.Text, and sets only the pen,
 * only the brush, or both, according to the inherited stroke and fill flags. One chord call
 * follows.
 */
using System;

namespace Obmevel.Drawing.Layout.Shape
{
  public class Chord : Element
  {
    private float       _x;          // position x
    private float       _y;          // position y
    private float       _width;      // width
    private float       _height;     // height
    private float       _startAngle; // start angle
    private float       _endAngle;   // end angle

    public Chord () : this(0, 0, 0, 0, 0, 0)
    {
    }

    public Chord (Single x, Single y, Single width, Single height, Single startAngle, Single endAngle)
    {
      this._x = x;
      this._y = y;
      this._width = width;
      this._height = height;
      this._startAngle = startAngle;
      this._endAngle = endAngle;
    }

    public Single X
    {
      get { return this._x; }
      set { this._x = value; }
    }

    public Single Y
    {
      get { return this._y; }
      set { this._y = value; }
    }

    public Single Width
    {
      get { return this._width; }
      set { this._width = value; }
    }

    public Single Height
    {
      get { return this._height; }
      set { this._height = value; }
    }

    public Single StartAngle
    {
      get { return this._startAngle; }
      set { this._startAngle = value; }
    }

    public Single EndAngle
    {
      get { return this._endAngle; }
      set { this._endAngle = value; }
    }

    public override Location Location
    {
      // Location uses the unshifted box, so its values are relative to the site rather than the
      // view.
      get { return new Location(this._x, this._y, this._width, this._height, this._rotationAngle, this._rotationBase); }
    }

    public override void Draw(IGraphics graphics)
    {
      // get offset
      System.Drawing.PointF offset = this._site.SiteToView(0, 0);
      float tx = offset.X;
      float ty = offset.Y;

      // get style, if not set, use default value
      Style style = this._style;
      // A null style on the element is not replaced; the default is used only for this draw.
      if (style == null)
        style = Text.Text.DefaultStyle;

      // draw chord
      if (this._fill && this._stroke)
      {
        graphics.Pen = style.Pen;
        graphics.Brush = style.Brush;
        graphics.DrawChord(this._x + tx, this._y + ty, this._width, this._height, this._startAngle, this._endAngle, PaintMode.FillStroke);
      }
      else if (this._fill)
      {
        graphics.Brush = style.Brush;
        graphics.FillChord(this._x + tx, this._y + ty, this._width, this._height, this._startAngle, this._endAngle);
      }
      else if (this._stroke)
      {
        graphics.Pen = style.Pen;
        graphics.DrawChord(this._x + tx, this._y + ty, this._width, this._height, this._startAngle, this._endAngle);
      }
    }
  }
}
