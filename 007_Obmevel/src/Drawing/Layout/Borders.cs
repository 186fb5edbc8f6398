using System.Drawing;
using System.Drawing.Drawing2D;

namespace Obmevel.Drawing.Layout
{
    /// <summary>
    /// One side of a border: line width in points, colour and dash style.
    /// </summary>
    public class Border
    {
        private float _width;
        private Color _color;
        private DashStyle _style;

        public Border() : this(0, Color.Black, DashStyle.Solid)
        {
        }

        public Border(float width, Color color, DashStyle style)
        {
            _width = width;
            _color = color;
            _style = style;
        }

        public float Width { get { return _width; } set { _width = value; } }
        public Color Color { get { return _color; } set { _color = value; } }
        public DashStyle Style { get { return _style; } set { _style = value; } }
    }

    /// <summary>
    /// The four border sides of a block. Each side is drawn centred on the block's edge.
    /// </summary>
    public class Borders
    {
        private Border _left, _top, _right, _bottom;

        public Borders() : this(0, Color.Black, DashStyle.Solid)
        {
        }

        public Borders(float width, Color color, DashStyle style)
        {
            _left = new Border(width, color, style);
            _top = new Border(width, color, style);
            _right = new Border(width, color, style);
            _bottom = new Border(width, color, style);
        }

        /// <summary>
        /// Copies the given borders side by side; null gives four borders of width 0.
        /// </summary>
        public Borders(Borders borders) : this()
        {
            if (borders == null) return;
            _left = Copy(borders.Left);
            _top = Copy(borders.Top);
            _right = Copy(borders.Right);
            _bottom = Copy(borders.Bottom);
        }

        private static Border Copy(Border border)
        {
            return border == null ? new Border() : new Border(border.Width, border.Color, border.Style);
        }

        public Border Left { get { return _left; } set { _left = value; } }
        public Border Top { get { return _top; } set { _top = value; } }
        public Border Right { get { return _right; } set { _right = value; } }
        public Border Bottom { get { return _bottom; } set { _bottom = value; } }
    }

    /// <summary>
    /// Space between a block's border and its content, in points.
    /// </summary>
    public class Paddings
    {
        public float Left, Top, Right, Bottom;

        public Paddings() : this(0)
        {
        }

        public Paddings(float all)
        {
            Left = Top = Right = Bottom = all;
        }

        /// <summary>
        /// Copies the given paddings; null gives zero paddings.
        /// </summary>
        public Paddings(Paddings paddings)
        {
            if (paddings == null) return;
            Left = paddings.Left;
            Top = paddings.Top;
            Right = paddings.Right;
            Bottom = paddings.Bottom;
        }
    }

    /// <summary>
    /// Space around a block, outside its border, in points.
    /// </summary>
    public class Spacings
    {
        public float Left, Top, Right, Bottom;
    }

    /// <summary>
    /// Sub- and superscript draw the style's font 5 points smaller.
    /// </summary>
    public enum FontVariant
    {
        Normal,
        Subscript,
        Superscript
    }
}
