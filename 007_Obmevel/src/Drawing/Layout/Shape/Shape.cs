/*
 * Acts as a clipped drawing area that owns a list of child elements and serves as their coordinate
 * site. Each Add method creates a child, points its Site at this shape and appends it; text,
 * image, group, table, grid, list, rule and nested shape children start at 100 percent width.
 * Measure gives unfixed block children a width taken from this shape's inner width, then measures
 * every child. Draw paints background, children and borders, in that order, inside a clip.
 * Children find their view position through this shape's SiteToView.
 */
namespace Obmevel.Drawing.Layout.Shape
{
  public class Shape : Block, ISite
  {
    /// <summary>
    /// Children are kept in drawing order, so later ones paint over earlier ones.
    /// </summary>
    private ElementCollection _content;     // 图形元素

    public Shape ()
    {
      _content = new ElementCollection();
    }

    public ElementCollection Content
    {
      get { return this._content; }
    }

    public Label AddLabel ()
    {
      Label l = new Label();
      // Site is set before the child is used because a child's Draw maps its coordinates through
      // its site.
      l.Site = this;
      this._content.Add(l);
      return l;
    }

    public Line AddLine ()
    {
      Line l = new Line();
      l.Site = this;
      this._content.Add(l);
      return l;
    }

    public Polyline AddPolyline ()
    {
      Polyline pl = new Polyline();
      pl.Site = this;
      this._content.Add(pl);
      return pl;
    }

    public Rectangle AddRectangle ()
    {
      Rectangle r = new Rectangle();
      r.Site = this;
      this._content.Add(r);
      return r;
    }

    public RoundRect AddRoundRect ()
    {
      RoundRect rr = new RoundRect();
      rr.Site = this;
      this._content.Add(rr);
      return rr;
    }

    public Arc AddArc ()
    {
      Arc a = new Arc();
      a.Site = this;
      this._content.Add(a);
      return a;
    }

    public Pie AddPie ()
    {
      Pie p = new Pie();
      p.Site = this;
      this._content.Add(p);
      return p;
    }

    public Chord AddChord ()
    {
      Chord c = new Chord();
      c.Site = this;
      this._content.Add(c);
      return c;
    }

    public Ellipse AddEllipse ()
    {
      Ellipse e = new Ellipse();
      e.Site = this;
      this._content.Add(e);
      return e;
    }

    public Path AddPath ()
    {
      Path p = new Path();
      p.Site = this;
      this._content.Add(p);
      return p;
    }

    public Text.Text AddText ()
    {
      Text.Text t = new Text.Text();
      t.Site = this;
      // WidthPercentage 100 makes Measure give this child the full inner width unless its width is
      // fixed.
      t.WidthPercentage = 100;
      this._content.Add(t);
      return t;
    }

    public Image AddImage ()
    {
      Image i = new Image();
      i.Site = this;
      i.WidthPercentage = 100;
      this._content.Add(i);
      return i;
    }

    public Group AddGroup ()
    {
      Group g = new Group();
      g.Site = this;
      g.WidthPercentage = 100;
      this._content.Add(g);
      return g;
    }

    public Table.Table AddTable ()
    {
      Table.Table t = new Table.Table();
      t.Site = this;
      t.WidthPercentage = 100;
      this._content.Add(t);
      return t;
    }

    public Grid.Grid AddGrid ()
    {
      Grid.Grid g = new Grid.Grid();
      g.Site = this;
      g.WidthPercentage = 100;
      this._content.Add(g);
      return g;
    }

    public List.List AddList ()
    {
      List.List l = new List.List();
      l.Site = this;
      l.WidthPercentage = 100;
      this._content.Add(l);
      return l;
    }

    public Rule AddRule ()
    {
      Rule r = new Rule();
      r.Site = this;
      r.WidthPercentage = 100;
      this._content.Add(r);
      return r;
    }

    public Shape AddShape ()
    {
      Shape s = new Shape();
      s.Site = this;
      s.WidthPercentage = 100;
      this._content.Add(s);
      return s;
    }

    public override void Draw(IGraphics graphics)
    {
      // save state
      GraphicsState state = graphics.State;

      // get actual position
      System.Drawing.PointF p = this.ClientToView(0, 0);
      float x = p.X;
      float y = p.Y;

      // save clip
      graphics.SaveClip(x, y, this._width, this._height);

      // draw background
      Block.DrawBackground(graphics, x, y, this._width, this._height, this._backColor);

      for (int i = 0, c = this._content.Size; i < c; i++)
      {
        Element elem = this._content[i];
        // Unrotated children draw directly. Rotated ones get their own saved state, so one child's
        // axis rotation does not carry over to the next.
        if (elem.RotationAngle != 0)
        {
          // save state
          graphics.SaveState();

          // let elem's original point for rotate
          Location el = elem.Location;
          // The child's Location is in this shape's site coordinates, so it is mapped to the view
          // before the pivot is chosen. For a box at (10, 20) sized 40 by 30 with Center, the
          // pivot is the mapped point plus (20, 15).
          System.Drawing.PointF ep = this.SiteToView(el.Left, el.Top);
          float ex = ep.X;
          float ey = ep.Y;
          // A rotation base not listed here leaves the axes unrotated, though the child still
          // draws inside the saved state.
          switch (elem.RotationBase)
          {
          case RotationBase.LeftBottom:
            graphics.RotateAxes(ex, ey + el.Height, el.RotationAngle);
            break;

          case RotationBase.LeftTop:
            graphics.RotateAxes(ex, ey, el.RotationAngle);
            break;

          case RotationBase.Center:
            graphics.RotateAxes(ex + el.Width / 2, ey + el.Height / 2, el.RotationAngle);
            break;

          case RotationBase.RightTop:
            graphics.RotateAxes(ex + el.Width, ey, el.RotationAngle);
            break;

          case RotationBase.RightBottom:
            graphics.RotateAxes(ex + el.Width, ey + el.Height, el.RotationAngle);
            break;
          }

          // draw
          elem.Draw(graphics);

          // restore state
          graphics.RestoreState();
        }
        else 
        {
          elem.Draw(graphics);
        }
      }

      // draw borders
      Block.DrawBorders(graphics, x, y, this._width, this._height, this._borders);

      // restore clip
      graphics.RestoreClip();

      // restore state
      graphics.State = state;
    }

    public override void Measure(IGraphics graphics)
    {
      // 获取可用的内容宽度（宽度减去内边距）
      Paddings paddings = new Paddings(this._paddings);

      // 首先给子对象分配宽度
      for (int i = 0, c = this._content.Size; i < c; i++)
      {
        // 块对象分配宽度
        Element elem = this._content[i];
        if (elem is Block)
        {
          // 通过百分比分配宽度
          Block block = (Block) elem;
          // Fixed-width blocks keep their width, and the others get a share of the inner width.
          // Example: width 200, paddings 10 and 10, spacings 5 and 5 and percentage 50 give (200 -
          // 20 - 10) * 50 / 100 = 85.
          if (!block.WidthIsFixed)
          {
            float width = this._width - paddings.Left - paddings.Right;
            if (block.Spacings != null)
              width -= (block.Spacings.Left + block.Spacings.Right);
            block.Width = width * block.WidthPercentage / 100;
          }
        }

        // Every child is measured, block or not, after any width has been assigned to it.
        elem.Measure(graphics);
      }
    }

    public override void DropLayout()
    {
      // drop children layout info
      for (int i = 0, c = this._content.Size; i < c; i++)
      {
        Element elem = this._content[i];
        // Children drop their layout before this shape drops its own, which reaches nested shapes
        // recursively.
        elem.DropLayout();
      }

      // drop self
      base.DropLayout();
    }

    #region ISite 成员

    public System.Drawing.PointF SiteToView (float x, float y)
    {
      // The site origin is the client origin moved in past half the left and top border widths and
      // then past the left and top paddings. Example: if the client maps x to 100, with a left
      // border of width 2 and a left padding of 4, site x 0 lands at view x 106.
      System.Drawing.PointF ret = this.ClientToView(x, y);
      if (this._borders != null)
      {
        if (this._borders.Left != null)
          ret.X += this._borders.Left.Width / 2;

        if (this._borders.Top != null)
          ret.Y += this._borders.Top.Width / 2;
      }

      if (this._paddings != null)
      {
        ret.X += this._paddings.Left;
        ret.Y += this._paddings.Top;
      }

      return ret;
    }

    public System.Drawing.PointF SiteToView (System.Drawing.PointF position)
    {
      // The mapping is the same as the float overload, applied to a PointF. The struct parameter
      // is a copy, so the caller's point is not changed.
      position = this.ClientToView(position);
      if (this._borders != null)
      {
        if (this._borders.Left != null)
          position.X += this._borders.Left.Width / 2;

        if (this._borders.Top != null)
          position.Y += this._borders.Top.Width / 2;
      }

      if (this._paddings != null)
      {
        position.X += this._paddings.Left;
        position.Y += this._paddings.Top;
      }

      return position;
    }

    public System.Drawing.PointF ViewToSite (float x, float y)
    {
      // This is the inverse of SiteToView: the view point is mapped to client coordinates, then
      // half the borders and the paddings are subtracted, so view x 106 in the example above
      // returns 0.
      System.Drawing.PointF ret = this.ViewToClient(x, y);
      if (this._borders != null)
      {
        if (this._borders.Left != null)
          ret.X -= this._borders.Left.Width / 2;

        if (this._borders.Top != null)
          ret.Y -= this._borders.Top.Width / 2;
      }

      if (this._paddings != null)
      {
        ret.X -= this._paddings.Left;
        ret.Y -= this._paddings.Top;
      }

      return ret;
    }

    public System.Drawing.PointF ViewToSite (System.Drawing.PointF position)
    {
      position = this.ViewToClient(position);
      if (this._borders != null)
      {
        if (this._borders.Left != null)
          position.X -= this._borders.Left.Width / 2;

        if (this._borders.Top != null)
          position.Y -= this._borders.Top.Width / 2;
      }

      if (this._paddings != null)
      {
        position.X -= this._paddings.Left;
        position.Y -= this._paddings.Top;
      }

      return position;
    }

    #endregion
  }
}
