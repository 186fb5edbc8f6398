/*
 * Draws a rectangle with rounded corners through IGraphics, passing the corner sizes in Ew and Eh
 * along as stored. Drawing adds the site's view offset for (0, 0) to the position and resolves a
 * style, with the default style of Text.Text as fallback. It then draws filled, outlined or both,
 * according to the inherited flags.
 */
using System;

namespace Obmevel.Drawing.Layout.Shape
{
  public class RoundRect : Element
  {
    private float       _x;          // position x
    private float       _y;          // position y
    private float       _width;      // width
    private float       _height;     // height
    private float       _ew;         // 圆角长轴半径
    private float       _eh;         // 圆角短轴半径

    /// <summary>
    /// Everything starts at zero, including the corner sizes.
    /// </summary>
    public RoundRect () : this(0, 0, 0, 0, 0, 0)
    {
    }

    public RoundRect (Single x, Single y, Single width, Single height, Single ew, Single eh)
    {
      this._x = x;
      this._y = y;
      this._width = width;
      this._height = height;
      this._ew = ew;
      this._eh = eh;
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

    public Single Ew
    {
      get { return this._ew; }
      set { this._ew = value; }
    }

    public Single Eh
    {
      get { return this._eh; }
      set { this._eh = value; }
    }

    public override Location Location
    {
      // Ew and Eh play no part in the reported box; only position and size do.
      get { return new Location(this._x, this._y, this._width, this._height, this._rotationAngle, this._rotationBase); }
    }

    public override void Draw(IGraphics graphics)
    {
      // get offset
      System.Drawing.PointF offset = this._site.SiteToView(0, 0);
      // The corner sizes are not shifted or scaled; only x and y move. With an offset of (4, 4)
      // and a position of (10, 0), drawing starts at (14, 4).
      float tx = offset.X;
      float ty = offset.Y;

      // get style, if not set, use default value
      Style style = this._style;
      if (style == null)
        style = Text.Text.DefaultStyle;

      // draw round rect
      if (this._fill && this._stroke)
      {
        graphics.Pen = style.Pen;
        graphics.Brush = style.Brush;
        graphics.DrawRoundRect(this._x + tx, this._y + ty, this._width, this._height, this._ew, this._eh, PaintMode.FillStroke);
      }
      else if (this._fill)
      {
        graphics.Brush = style.Brush;
        graphics.FillRoundRect(this._x + tx, this._y + ty, this._width, this._height, this._ew, this._eh);
      }
      else if (this._stroke)
      {
        graphics.Pen = style.Pen;
        graphics.DrawRoundRect(this._x + tx, this._y + ty, this._width, this._height, this._ew, this._eh);
      }
    }
  }
}
