/*
 * Draws an ellipse inside a stored bounding box, shifted into view coordinates by the site's
 * offset for (0, 0). The style comes from the element or, when unset, from the default style of
 * Text.Text. The inherited fill and stroke flags select a fill, an outline, or both in one
 * FillStroke call.
 */
using System;

namespace Obmevel.Drawing.Layout.Shape
{
  public class Ellipse : Element
  {
    private float       _x;          // position x
    private float       _y;          // position y
    private float       _width;      // width
    private float       _height;     // height

    public Ellipse () : this(0, 0, 0, 0)
    {
    }

    public Ellipse (Single x, Single y, Single width, Single height)
    {
      this._x = x;
      this._y = y;
      this._width = width;
      this._height = height;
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

    public override Location Location
    {
      // Width and height double as the layout size, which Shape.Draw uses to place rotation
      // pivots.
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
      if (style == null)
        style = Text.Text.DefaultStyle;

      // draw ellipse
      if (this._fill && this._stroke)
      {
        graphics.Pen = style.Pen;
        graphics.Brush = style.Brush;
        graphics.DrawEllipse(this._x + tx, this._y + ty, this._width, this._height, PaintMode.FillStroke);
      }
      else if (this._fill)
      {
        graphics.Brush = style.Brush;
        graphics.FillEllipse(this._x + tx, this._y + ty, this._width, this._height);
      }
      else if (this._stroke)
      {
        graphics.Pen = style.Pen;
        graphics.DrawEllipse(this._x + tx, this._y + ty, this._width, this._height);
      }
    }
  }
}
