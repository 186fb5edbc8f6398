using System.Drawing;

namespace Obmevel.Drawing.Layout
{
    /// <summary>
    /// Block that stacks child blocks from top to bottom, each given its percentage of the inner
    /// width. When its height is set larger than the content, Align places the content at the
    /// top, middle or bottom.
    /// </summary>
    public class Group : Block
    {
        protected BlockCollection _content;
        private VerticalAlignment _verticalAlignment;

        public Group()
        {
            _content = new BlockCollection();
            _verticalAlignment = VerticalAlignment.Top;
        }

        public VerticalAlignment VerticalAlignment
        {
            get { return _verticalAlignment; }
            set { _verticalAlignment = value; }
        }

        public Text.Text AddText()
        {
            Text.Text text = new Text.Text();
            text.Parent = this;
            text.WidthPercentage = 100;
            _content.Add(text);
            return text;
        }

        public override void Draw(IGraphics graphics)
        {
            GraphicsState state = graphics.State;
            PointF p = ClientToView(0, 0);
            graphics.SaveClip(p.X, p.Y, _width, _height);
            DrawBackground(graphics, p.X, p.Y, _width, _height, _backColor);
            for (int i = 0, count = _content.Size; i < count; i++)
                _content[i].Draw(graphics);
            DrawBorders(graphics, p.X, p.Y, _width, _height, _borders);
            graphics.RestoreClip();
            graphics.State = state;
        }

        public override void Measure(IGraphics graphics)
        {
            Borders borders = new Borders(_borders);
            Paddings paddings = new Paddings(_paddings);
            float inner = _width - borders.Left.Width / 2 - borders.Right.Width / 2 - paddings.Left - paddings.Right;
            for (int i = 0, count = _content.Size; i < count; i++)
            {
                Block block = _content[i];
                block.Left = borders.Left.Width / 2 + paddings.Left;
                if (block.Spacings != null) block.Left += block.Spacings.Left;
                if (!block.WidthIsFixed)
                {
                    float width = inner;
                    if (block.Spacings != null) width -= block.Spacings.Left + block.Spacings.Right;
                    block.Width = width * block.WidthPercentage / 100;
                }
                block.Measure(graphics);
            }
            float contentHeight = Stack(float.NaN);
            if (!_heightIsFixed)
                _height = contentHeight + borders.Top.Width / 2 + borders.Bottom.Width / 2 + paddings.Top + paddings.Bottom;
            Align();
        }

        /// <summary>
        /// Places the measured content inside the current height by VerticalAlignment. Calling it
        /// again gives the same places.
        /// </summary>
        public void Align()
        {
            Borders borders = new Borders(_borders);
            Paddings paddings = new Paddings(_paddings);
            float inner = _height - borders.Top.Width / 2 - borders.Bottom.Width / 2 - paddings.Top - paddings.Bottom;
            float free = inner - Stack(float.NaN);
            float shift = 0;
            if (free > 0 && _verticalAlignment == VerticalAlignment.Middle) shift = free / 2;
            else if (free > 0 && _verticalAlignment == VerticalAlignment.Bottom) shift = free;
            Stack(borders.Top.Width / 2 + paddings.Top + shift);
        }

        /// <summary>
        /// Sets the children's Top one under the other from the given start (NaN only measures) and
        /// returns the height they take with their spacings.
        /// </summary>
        private float Stack(float start)
        {
            float y = 0;
            for (int i = 0, count = _content.Size; i < count; i++)
            {
                Block block = _content[i];
                if (block.Spacings != null) y += block.Spacings.Top;
                if (!float.IsNaN(start)) block.Top = start + y;
                y += block.Height;
                if (block.Spacings != null) y += block.Spacings.Bottom;
            }
            return y;
        }

        public override void DropLayout()
        {
            for (int i = 0, count = _content.Size; i < count; i++)
                _content[i].DropLayout();
            base.DropLayout();
        }
    }
}
