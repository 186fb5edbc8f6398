/*
 * Draws a straight segment between two stored points with the style's pen, after both ends are
 * shifted by the site's view offset.
 */
using System;

namespace Obmevel.Drawing.Layout.Shape
{
  public class Line : Element
  {
    private float       _x1;
    private float       _y1;
    private float       _x2;
    private float       _y2;

    public Line () : this(0, 0, 0, 0)
    {
    }

    public Line (Single x1, Single y1, Single x2, Single y2)
    {
      this._x1 = x1;
      this._y1 = y1;
      this._x2 = x2;
      this._y2 = y2;
    }

    public Single X1
    {
      get { return this._x1; }
      set { this._x1 = value; }
    }

    public Single Y1
    {
      get { return this._y1; }
      set { this._y1 = value; }
    }

    public Single X2
    {
      get { return this._x2; }
      set { this._x2 = value; }
    }

    public Single Y2
    {
      get { return this._y2; }
      set { this._y2 = value; }
    }

    public override Location Location
    {
      get 
      { 
        // Width and height are signed differences, so they go negative when the second point lies
        // left of or above the first: (10, 10) to (4, 6) gives width -6 and height -4.
        float width = this._x2 - this._x1;
        float height = this._y2 - this._y1;
        return new Location(this._x1, this._y1, width, height, this._rotationAngle, this._rotationBase); 
      }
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

      // draw line
      graphics.Pen = style.Pen;
      graphics.DrawLine(this._x1 + tx, this._y1 + ty, this._x2 + tx, this._y2 + ty);
    }
  }
}
