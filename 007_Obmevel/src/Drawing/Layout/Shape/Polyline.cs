/*
 * Draws a sequence of points either as an open run of lines or, when Close is set, as a polygon.
 * The points sit in an untyped list that Location and Draw both read as boxed PointF values.
 * Location bounds them. Draw copies them into an array shifted by the site's view offset, then
 * makes one graphics call.
 */
using System.Collections;

namespace Obmevel.Drawing.Layout.Shape
{
  public class Polyline : Element
  {
    private bool _close;                    // 是否封闭
    private ArrayList _points;              // 点的集合

    public Polyline ()
    {
      this._close = false;
      this._points = new ArrayList();
    }

    public bool Close
    {
      get { return this._close; }
      set { this._close = value; }
    }

    /// <summary>
    /// Only the list itself is exposed, so callers add the points. Any item that is not a PointF
    /// makes the casts in Location and Draw throw.
    /// </summary>
    public ArrayList Points
    {
      get { return this._points; }
    }

    public override Location Location
    {
      get 
      { 
        // 计算边界
        bool first = true;
        float left = 0;
        float top = 0;
        float right = 0;
        float bottom = 0;
        // Example: points (3, 8), (9, 1) and (6, 5) give left 3, top 1, right 9 and bottom 8, so
        // width 6 and height 7. An empty list gives a zero box at (0, 0).
        for (int i = 0, c = this._points.Count; i < c; i++)
        {
          // get point
          System.Drawing.PointF p = (System.Drawing.PointF) this._points[i];
          float x = p.X;
          float y = p.Y;

          // set values
          if (first)
          {
            left = x;
            top = y;
            right = left;
            bottom = top;
            first = false;
          }
          else
          {
            if (left > x)
              left = x;
            if (top > y)
              top = y;

            if (right < x)
              right = x;
            if (bottom < y)
              bottom = y;
          }
        }

        // 返回结果
        float width = right - left;
        float height = bottom - top;
        return new Location(left, top, width, height, this._rotationAngle, this._rotationBase); 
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

      // draw polyline
      int size = this._points.Count;
      System.Drawing.PointF[] points = new System.Drawing.PointF[size];
      for (int i = 0; i < size; i++)
      {
        System.Drawing.PointF point = (System.Drawing.PointF) this._points[i];
        // The shifted copies go into the new array, so the stored points stay in site coordinates.
        points[i] = new System.Drawing.PointF(point.X + tx, point.Y + ty);
      }

      if (this._close)
      {
        if (this._fill && this._stroke)
        {
          graphics.Pen = style.Pen;
          graphics.Brush = style.Brush;
          graphics.DrawPolygon(points, PaintMode.FillStroke);
        }
        else if (this._fill)
        {
          graphics.Brush = style.Brush;
          graphics.FillPolygon(points);
        }
        else if (this._stroke)
        {
          graphics.Pen = style.Pen;
          graphics.DrawPolygon(points);
        }
      }
      else
      {
        // An open polyline always strokes with the pen, whatever the fill and stroke flags say.
        graphics.Pen = style.Pen;
        graphics.DrawLines(points);
      }
    }
  }
}
