/*
 * Holds an elliptical arc's bounding box and two angles, and draws it through IGraphics. Draw
 * shifts the stored x and y by the site's view position for (0, 0). It takes the pen and brush
 * from the element's style, or from the default style of Text.Text when none is set. The fill and
 * stroke flags inherited from Element then pick a fill, stroke or combined call, and the angles
 * reach the graphics calls unchanged.
 */
using System;

namespace Obmevel.Drawing.Layout.Shape
{
  public class Arc : Element
  {
    private float       _x;          // position x
    private float       _y;          // position y
    private float       _width;      // width
    private float       _height;     // height
    private float       _startAngle; // start angle
    private float       _endAngle;   // end angle

    /// <summary>
    /// All six values start at zero, so the arc has an empty box until they are set.
    /// </summary>
    public Arc () : this(0, 0, 0, 0, 0, 0)
    {
    }

    public Arc (Single x, Single y, Single width, Single height, Single startAngle, Single endAngle)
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
      // The box is reported in site coordinates without the view offset, together with the
      // inherited rotation settings.
      get { return new Location(this._x, this._y, this._width, this._height, this._rotationAngle, this._rotationBase); }
    }

    public override void Draw(IGraphics graphics)
    {
      // get offset
      System.Drawing.PointF offset = this._site.SiteToView(0, 0);
      // Only the position is shifted; width, height and angles stay as stored. With an offset of
      // (10, 20) and _x = 5, _y = 3, the arc's box starts at (15, 23).
      float tx = offset.X;
      float ty = offset.Y;

      // get style, if not set, use default value
      Style style = this._style;
      if (style == null)
        style = Text.Text.DefaultStyle;

      // draw arc
      if (this._fill && this._stroke)
      {
        graphics.Pen = style.Pen;
        graphics.Brush = style.Brush;
        graphics.DrawArc(this._x + tx, this._y + ty, this._width, this._height, this._startAngle, this._endAngle, PaintMode.FillStroke);
      }
      else if (this._fill)
      {
        graphics.Brush = style.Brush;
        graphics.FillArc(this._x + tx, this._y + ty, this._width, this._height, this._startAngle, this._endAngle);
      }
      else if (this._stroke)
      {
        graphics.Pen = style.Pen;
        graphics.DrawArc(this._x + tx, this._y + ty, this._width, this._height, this._startAngle, this._endAngle);
      }
    }
  }
}
