/*
 * Lays out and paints one list item, a Group whose content blocks are stacked vertically and
 * indented by the owning list's bullet indent. Draw adds a bullet or a number beside the first
 * block. The number is Index plus the list's StartNumber, and List.Draw sets Index just before
 * drawing each item. Measure and Draw both read bullet settings through the List reference, so it
 * must be set, as List.AddItem does. The bullet is drawn by a static helper from the bullet type,
 * style and offsets.
 */
using System;
using System.Drawing;

namespace Obmevel.Drawing.Layout.List
{
    public class Item : Group
    {
        /// <summary>
        /// Set by List.AddItem and dereferenced by Measure and Draw, which read bullets and the
        /// start number from it.
        /// </summary>
        private List _list;
        /// <summary>
        /// A zero-based position, assigned by List.Draw on every draw.
        /// </summary>
        private int _index;

        public Item()
            : base()
        {
            _list = null;
            _index = 0;
        }

        public List List
        {
            get { return _list; }
            set { _list = value; }
        }

        public int Index
        {
            get { return _index; }
            set { _index = value; }
        }

        public override void Draw(IGraphics graphics)
        {
            GraphicsState state = graphics.State;

            PointF p = ClientToView(0, 0);
            float x = p.X;
            float y = p.Y;

            graphics.SaveClip(x, y, _width, _height);

            DrawBackground(graphics, x, y, _width, _height, _backColor);

            for (int i = 0, count = _content.Size; i < count; i++)
            {
                Block block = _content[i];
                // Only the first block gets a bullet, placed at the item's left edge level with
                // that block's top. Example: Index 2 with StartNumber 1 draws number 3.
                if (i == 0)
                {
                    float lx = x;
                    float ly = y + block.Top;

                    int num = _index + _list.StartNumber;
                    DrawBullet(graphics, _list.Bullets, lx, ly, num);
                }

                block.Draw(graphics);
            }

            DrawBorders(graphics, x, y, _width, _height, _borders);

            graphics.RestoreClip();
            graphics.State = state;
        }

        public override void Measure(IGraphics graphics)
        {
            Borders outBorders = new Borders(_borders);
            Paddings outPaddings = new Paddings(_paddings);

            // Each block starts at half the left border plus the left padding, plus the bullet
            // indent when bullets exist.
            float itemx = 0;
            float itemy = outBorders.Top.Width / 2 + outPaddings.Top;

            for (int i = 0, count = _content.Size; i < count; i++)
            {
                Block item = _content[i];
                itemx = outBorders.Left.Width / 2 + outPaddings.Left;

                if (_list.Bullets != null)
                    itemx += _list.Bullets.Indent;

                // A block's own spacings shift it right and down, and its bottom spacing is added
                // after it.
                if (item.Spacings != null)
                {
                    itemx += item.Spacings.Left;
                    itemy += item.Spacings.Top;
                }

                item.Left = itemx;
                item.Top = itemy;

                // Blocks with a fixed width keep it. Example: item width 200 with no borders or
                // paddings, indent 20 and block spacings 5 + 5 gives 170, and a WidthPercentage of
                // 50 gives 85.
                if (!item.WidthIsFixed)
                {
                    float width = _width - outBorders.Left.Width / 2 - outBorders.Right.Width / 2 - outPaddings.Left - outPaddings.Right;

                    if (_list.Bullets != null)
                        width -= _list.Bullets.Indent;

                    if (item.Spacings != null)
                        width -= item.Spacings.Left + item.Spacings.Right;

                    item.Width = width * item.WidthPercentage / 100;
                }

                item.Measure(graphics);

                // Blocks stack with no gap beyond their own spacings.
                itemy += item.Height;
                if (item.Spacings != null)
                    itemy += item.Spacings.Bottom;
            }

            itemy += outBorders.Bottom.Width / 2 + outPaddings.Bottom;
            // The item takes the total content height unless its height is fixed.
            if (!_heightIsFixed) _height = itemy;
        }

        /// <summary>
        /// Draws a bullet at (x, y) point.
        /// </summary>
        private static void DrawBullet(IGraphics graphics, Bullets bullets, float x, float y, int number)
        {
            // A list without bullets draws nothing here.
            if (bullets == null) return;

            Style style = bullets.Style;
            // Falls back to the default text style when the bullets have none.
            if (style == null) style = Text.Text.DefaultStyle;

            LocalFont font = style.LocalFont;
            Font nativeFont = style.Font;

            // A LocalFont, when present, is used in place of the style's Font.
            if (font != null)
                graphics.LocalFont = font;
            else
                graphics.Font = nativeFont;

            graphics.Brush = style.Brush;

            x += bullets.OffsetX;
            y += bullets.OffsetY;

            char[] chars = new char[1];
            bool specialChar = false;

            // Symbol types draw a single character and return. Custom takes its character from
            // Glyph, cast to char.
            switch (bullets.Type)
            {
                case BulletType.BlackCircle:
                    chars[0] = '●';
                    specialChar = true;
                    break;

                case BulletType.WhiteCircle:
                    chars[0] = '○';
                    specialChar = true;
                    break;

                case BulletType.BlackSquare:
                    chars[0] = '■';
                    specialChar = true;
                    break;

                case BulletType.WhiteSquare:
                    chars[0] = '□';
                    specialChar = true;
                    break;

                case BulletType.Asterisk:
                    chars[0] = '*';
                    specialChar = true;
                    break;

                case BulletType.Custom:
                    chars[0] = (char)bullets.Glyph;
                    specialChar = true;
                    break;
            }

            if (specialChar)
            {
                graphics.DrawString(x, y, chars);
                return;
            }

            string str = "";

            // Numbered types build text: Decimal gives "3." for 3, and the letter and Roman forms
            // come from Utils.Converter followed by ")". The Big forms upper-case that text. Any
            // other type leaves the string empty.
            switch (bullets.Type)
            {
                case BulletType.Decimal:
                    str = number.ToString() + ".";
                    break;

                case BulletType.SmallLetters:
                    str = Utils.Converter.ToLetterNumber(number) + ")";
                    break;

                case BulletType.BigLetters:
                    str = Utils.Converter.ToLetterNumber(number).ToUpper() + ")";
                    break;

                case BulletType.SmallRoman:
                    str = Utils.Converter.ToRomanNumber(number) + ")";
                    break;

                case BulletType.BigRoman:
                    str = Utils.Converter.ToRomanNumber(number).ToUpper() + ")";
                    break;
            }

            graphics.DrawString(x, y, str);
        }
    }
}
