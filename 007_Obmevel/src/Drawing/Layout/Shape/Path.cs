/*
 * Builds a path as an ordered list of move, line, curve and close commands, then replays them onto
 * IGraphics between StartShape and EndShape. The helper methods only append commands and validate
 * nothing, so commands are drawn in the order they were added. Location derives a bounding box
 * from the commands. Draw shifts every coordinate by the site's view offset for (0, 0).
 */
using System;
using Obmevel.Drawing.Layout.Shape.Commands;

namespace Obmevel.Drawing.Layout.Shape
{
  public class Path : Element
  {
    /// <summary>
    /// The collection is exposed through Content, so callers can also add commands to it directly.
    /// </summary>
    private CommandCollection _content;     // content

    public Path ()
    {
      this._content = new CommandCollection();
    }

    public CommandCollection Content
    {
      get { return this._content; }
    }

    public void MoveTo (float x, float y)
    {
      MoveTo command = new MoveTo(x, y);
      this._content.Add(command);
    }

    public void LineTo (float x, float y)
    {
      LineTo command = new LineTo(x, y);
      this._content.Add(command);
    }

    public void CurveTo (float x1, float y1, float x2, float y2, float x3, float y3)
    {
      CurveTo command = new CurveTo(x1, y1, x2, y2, x3, y3);
      this._content.Add(command);
    }

    public void ClosePath ()
    {
      ClosePath command = new ClosePath();
      this._content.Add(command);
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
        float x = 0;
        float y = 0;
        for (int i = 0, c = this._content.Size; i < c; i++)
        {
          bool end = false;

          // get command
          Command cmd = this._content[i];
          switch (cmd.Type)
          {
          case CommandType.MoveTo:
            MoveTo mt = (MoveTo) cmd; 
            x = mt.X;
            y = mt.Y;
            end = true;
            break;

          case CommandType.LineTo:
            LineTo lt = (LineTo) cmd; 
            x = lt.X;
            y = lt.Y;
            end = true;
            break;

          // Only a curve's end point counts; its two control points are left out, so the box spans
          // the end points alone.
          case CommandType.CurveTo:
            CurveTo ct = (CurveTo) cmd; 
            x = ct.X3;
            y = ct.Y3;
            end = true;
            break;
          }

          // ClosePath leaves end false and adds no point. Example: MoveTo(5, 5), LineTo(15, 2) and
          // a CurveTo ending at (10, 20) give left 5, top 2, right 15 and bottom 20, so width 10
          // and height 18.
          if (end)
          {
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

      // start shape
      bool start = false;
      // The paint mode passed to StartShape matches which of pen and brush were set.
      if (this._fill && this._stroke)
      {
        graphics.Pen = style.Pen;
        graphics.Brush = style.Brush;
        graphics.StartShape(PaintMode.FillStroke);
        start = true;
      }
      else if (this._fill)
      {
        graphics.Brush = style.Brush;
        graphics.StartShape(PaintMode.Fill);
        start = true;
      }
      else if (this._stroke) 
      {
        graphics.Pen = style.Pen;
        graphics.StartShape(PaintMode.Stroke);
        start = true;
      }

      // draw path
      if (start)
      {
        for (int i = 0, c = this._content.Size; i < c; i++)
        {
          Command command = this._content[i];
          switch (command.Type)
          {
          case CommandType.MoveTo:
            MoveTo mt = (MoveTo) command;
            graphics.MoveTo(mt.X + tx, mt.Y + ty);
            // continue moves on to the next command; command types not listed in this switch are
            // skipped.
            continue;

          case CommandType.LineTo:
            LineTo lt = (LineTo) command;
            graphics.LineTo(lt.X + tx, lt.Y + ty);
            continue;

          case CommandType.CurveTo:
            CurveTo ct = (CurveTo) command;
            graphics.CurveTo(ct.X1 + tx, ct.Y1 + ty, ct.X2 + tx, ct.Y2 + ty, ct.X3 + tx, ct.Y3 + ty);
            continue;

          case CommandType.ClosePath:
            graphics.ClosePath();
            continue;
          }
        }

        graphics.EndShape();
      }
    }
  }
}
