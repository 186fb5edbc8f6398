/*
 * Lays out and paints a list, a block whose items are stacked vertically with Interval added
 * between neighbours. Items read bullets and StartNumber through their List reference. AddItem
 * creates items and links them to the list. Measure gives each item its position and full content
 * width and lets it measure itself. Draw numbers items by their current position and lets each one
 * paint itself.
 */
using System;
using System.Drawing;

namespace Obmevel.Drawing.Layout.List
{
    /// <summary>
    /// A block element that contains Items.
    /// </summary>
    public class List : Block
    {
        /// <summary>
        /// Items check this for null and then draw no bullet and add no indent.
        /// </summary>
        private Bullets _bullets;
        /// <summary>
        /// The number shown on the first item; the default is 1.
        /// </summary>
        private int _startNumber;
        private float _interval;
        private Color _itemColor;
        private ItemCollection _items;

        public List()
            : base()
        {
            _bullets = new Bullets();
            _startNumber = 1;
            _interval = 0;
            _itemColor = Color.Transparent;
            _items = new ItemCollection();
        }

        public Bullets Bullets
        {
            get { return _bullets; }
            set { _bullets = value; }
        }

        public int StartNumber
        {
            get { return _startNumber; }
            set { _startNumber = value; }
        }

        /// <summary>
        /// Vertical spacing between items.
        /// </summary>
        public float Interval
        {
            get { return _interval; }
            set { _interval = value; }
        }

        /// <summary>
        /// Background color for items.
        /// </summary>
        public Color ItemColor
        {
            get { return _itemColor; }
            set { _itemColor = value; }
        }

        public ItemCollection Items
        {
            get { return _items; }
        }

        /// <summary>
        /// Adds an item element at the end.
        /// </summary>
        public Item AddItem()
        {
            Item item = new Item();
            item.Parent = this;
            item.List = this;
            item.WidthPercentage = 100;
            // The Color value is copied when the item is created, so changing ItemColor later
            // leaves existing items unchanged.
            item.BackColor = _itemColor;
            _items.Add(item);
            return item;
        }

        public override void Draw(IGraphics graphics)
        {
            GraphicsState state = graphics.State;

            PointF p = ClientToView(0, 0);
            float x = p.X;
            float y = p.Y;

            graphics.SaveClip(x, y, _width, _height);

            DrawBackground(graphics, x, y, _width, _height, _backColor);

            for (int i = 0, count = _items.Size; i < count; i++)
            {
                Item abox = _items[i];
                // Index is reassigned on every draw, so inserting or removing items renumbers
                // them.
                abox.Index = i;
                abox.Draw(graphics);
            }

            DrawBorders(graphics, x, y, _width, _height, _borders);

            graphics.RestoreClip();
            graphics.State = state;
        }

        public override void Measure(IGraphics graphics)
        {
            Borders outBorders = new Borders(_borders);
            Paddings outPaddings = new Paddings(_paddings);

            float x = 0;
            float y = outBorders.Top.Width / 2 + outPaddings.Top;

            for (int i = 0, count = _items.Size; i < count; i++)
            {
                Item item = _items[i];
                x = outBorders.Left.Width / 2 + outPaddings.Left;

                if (item.Spacings != null)
                {
                    x += item.Spacings.Left;
                    y += item.Spacings.Top;
                }

                item.Left = x;
                item.Top = y;
                // Every item gets the full content width minus its spacings, whatever its
                // WidthPercentage or fixed-width setting.
                item.Width = _width - outBorders.Left.Width / 2 - outBorders.Right.Width / 2 - outPaddings.Left - outPaddings.Right;

                if (item.Spacings != null)
                    item.Width -= item.Spacings.Left + item.Spacings.Right;

                item.Measure(graphics);

                y += item.Height;
                if (item.Spacings != null)
                    y += item.Spacings.Bottom;

                // The interval goes only between items: three items with an interval of 4 add 8.
                if (i < count - 1)
                    y += _interval;
            }

            y += outBorders.Bottom.Width / 2 + outPaddings.Bottom;
            if (!_heightIsFixed) _height = y;
        }

        /// <summary>
        /// Items, and through them their content, drop their layout before the list's own layout is
        /// dropped.
        /// </summary>
        public override void DropLayout()
        {
            for (int i = 0, count = _items.Size; i < count; i++)
            {
                Item item = _items[i];
                item.DropLayout();
            }

            base.DropLayout();
        }
    }
}
