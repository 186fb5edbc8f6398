using System.Drawing;

namespace Obmevel.Drawing.Layout
{
    /// <summary>
    /// Box-model base of the layout blocks: position in its parent's client area, size, outer
    /// spacings, borders, paddings and background. Setting Width or Height does not fix them; a
    /// fixed width is asked for with WidthIsFixed, otherwise the parent gives the block
    /// WidthPercentage of its inner width on every Measure.
    /// </summary>
    public class Block : Element
    {
        protected Block _parent;
        protected float _left, _top, _width, _height, _widthPercentage;
        protected bool _widthIsFixed, _heightIsFixed;
        protected Borders _borders;
        protected Paddings _paddings;
        protected Spacings _spacings;
        protected Color _backColor;

        public Block()
        {
            _spacings = new Spacings();
            _backColor = Color.Transparent;
        }

        public Block Parent { get { return _parent; } set { _parent = value; } }
        public float Left { get { return _left; } set { _left = value; } }
        public float Top { get { return _top; } set { _top = value; } }
        public float Width { get { return _width; } set { _width = value; } }
        public float Height { get { return _height; } set { _height = value; } }
        public bool WidthIsFixed { get { return _widthIsFixed; } set { _widthIsFixed = value; } }
        public float WidthPercentage { get { return _widthPercentage; } set { _widthPercentage = value; } }
        public Spacings Spacings { get { return _spacings; } set { _spacings = value; } }
        public Borders Borders { get { return _borders; } set { _borders = value; } }
        public Paddings Paddings { get { return _paddings; } set { _paddings = value; } }
        public Color BackColor { get { return _backColor; } set { _backColor = value; } }

        public override Location Location
        {
            get { return new Location(_left, _top, _width, _height, _rotationAngle, _rotationBase); }
        }

        /// <summary>
        /// Maps a point of this block's client area (origin at its top-left corner) to view
        /// coordinates, through the site or the parent block.
        /// </summary>
        public PointF ClientToView(float x, float y)
        {
            x += _left;
            y += _top;
            if (_site != null) return _site.SiteToView(x, y);
            if (_parent != null) return _parent.ClientToView(x, y);
            return new PointF(x, y);
        }

        public PointF ClientToView(PointF position)
        {
            return ClientToView(position.X, position.Y);
        }

        public PointF ViewToClient(float x, float y)
        {
            PointF p = new PointF(x, y);
            if (_site != null) p = _site.ViewToSite(x, y);
            else if (_parent != null) p = _parent.ViewToClient(x, y);
            return new PointF(p.X - _left, p.Y - _top);
        }

        public PointF ViewToClient(PointF position)
        {
            return ViewToClient(position.X, position.Y);
        }

        /// <summary>
        /// Fills the rectangle unless the colour is transparent.
        /// </summary>
        public static void DrawBackground(IGraphics graphics, float x, float y, float width, float height, Color color)
        {
            if (color.A == 0) return;
            graphics.Brush = new SolidBrush(color);
            graphics.FillRectangle(x, y, width, height);
        }

        /// <summary>
        /// Draws each side of width above 0 along the rectangle's edge, centred on it.
        /// </summary>
        public static void DrawBorders(IGraphics graphics, float x, float y, float width, float height, Borders borders)
        {
            if (borders == null) return;
            DrawSide(graphics, borders.Left, x, y, x, y + height);
            DrawSide(graphics, borders.Top, x, y, x + width, y);
            DrawSide(graphics, borders.Right, x + width, y, x + width, y + height);
            DrawSide(graphics, borders.Bottom, x, y + height, x + width, y + height);
        }

        private static void DrawSide(IGraphics graphics, Border border, float x1, float y1, float x2, float y2)
        {
            if (border == null || border.Width <= 0 || border.Color.A == 0) return;
            Pen pen = new Pen(border.Color, border.Width);
            pen.DashStyle = border.Style;
            graphics.Pen = pen;
            graphics.DrawLine(x1, y1, x2, y2);
        }

        /// <summary>
        /// Forgets the size found by the last Measure; fixed sizes stay.
        /// </summary>
        public override void DropLayout()
        {
            if (!_widthIsFixed) _width = 0;
            if (!_heightIsFixed) _height = 0;
        }
    }
}
