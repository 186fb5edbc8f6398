/*
 * Holds one rectangular text region: its outer position and size, its borders, paddings and
 * background, and the lines that Flow.Measure composes into it. ResetScene derives the inner Scene
 * rectangle by taking half of each border width and the paddings off the outer box.
 * Flow.ComposeLines then adds to ActiveHeight while ResidualHeight still has room. Draw clips to
 * the outer box and paints the background. It then walks every line and unit left to right,
 * placing text, images and hyperlink regions against each line's baseline. Last it draws the
 * borders and puts the graphics state back.
 */
using System;
using System.Drawing;

using Obmevel.Drawing.Layout.Text.Blocks;

namespace Obmevel.Drawing.Layout.Text
{
    public class Area
    {
        /// <summary>
        /// Set by Flow.Measure; Draw reads its Interval between lines, so it must be set before
        /// drawing an area that holds more than one line.
        /// </summary>
        private Flow _flow;
        private LineCollection _lines;
        /// <summary>
        /// Outer rectangle in drawing coordinates; Scene is expressed relative to this corner.
        /// </summary>
        private float _left, _top;
        private float _width, _height;
        private Scene _scene;
        private Borders _borders;
        private Paddings _paddings;
        private Color _backColor;

        /// <summary>
        /// Height taken so far by composed lines plus the intervals between them; it starts at 0
        /// and Flow.ComposeLines adds to it.
        /// </summary>
        private float _activeHeight;

        //======================================================== Constructors
        public Area()
        {
            _flow = null;
            _lines = new LineCollection();
            _left = 0; _top = 0;
            _width = 0; _height = 0;
            _scene = new Scene();
            _borders = new Borders();
            _paddings = new Paddings();
            _backColor = Color.Transparent;

            _activeHeight = 0;
        }

        //=========================================================== Properties
        public Flow Flow
        {
            get { return _flow; }
            set { _flow = value; }
        }

        public LineCollection Lines
        {
            get { return _lines; }
        }

        public float Left
        {
            get { return _left; }
            set { _left = value; }
        }

        public float Top
        {
            get { return _top; }
            set { _top = value; }
        }

        public float Width
        {
            get { return _width; }
            set { _width = value; }
        }

        public float Height
        {
            get { return _height; }
            set { _height = value; }
        }

        public Scene Scene
        {
            get { return _scene; }
        }

        public float ActiveHeight
        {
            get { return _activeHeight; }
            set { _activeHeight = value; }
        }

        public float ResidualHeight
        {
            // Room left in the scene: a scene height of 100 with 70 used leaves 30, and
            // ComposeLines rejects any line taller than that.
            get { return (_scene.Height - _activeHeight); }
        }

        public Borders Borders
        {
            get { return _borders; }
            set { _borders = value; }
        }

        public Paddings Paddings
        {
            get { return _paddings; }
            set { _paddings = value; }
        }

        public Color BackColor
        {
            get { return _backColor; }
            set { _backColor = value; }
        }

        public bool Empty
        {
            get
            {
                // Measure tests this to skip alignment when no line fitted into the area.
                if (_lines.Size == 0) return true;
                else return false;
            }
        }

        //========================================================== Public API
        public void ResetScene()
        {
            var b = new Borders(_borders);
            var p = new Paddings(_paddings);
            // Only half of each border width is taken off. A 4-wide left border with padding 3
            // puts Scene.Left at 2 + 3 = 5, and with the same on the right an outer width of 100
            // gives a scene width of 100 - 2 - 2 - 3 - 3 = 90.
            _scene.Left = (b.Left.Width / 2) + p.Left;
            _scene.Top = (b.Top.Width / 2) + p.Top;
            _scene.Width = _width - (b.Left.Width / 2) - (b.Right.Width / 2)
                - p.Left - p.Right;
            _scene.Height = _height - (b.Top.Width / 2) - (b.Bottom.Width / 2)
                - p.Top - p.Bottom;
        }

        public void Draw(IGraphics graphics)
        {
            // Captured before any brick style is applied, so the changes made through helper
            // during drawing are undone by the assignment at the end.
            var savedState = graphics.State;

            // Keeps lines that run past the area from being painted outside it; RestoreClip near
            // the end must pair with this call.
            graphics.SaveClip(_left, _top, _width, _height);

            //============================ Draw background
            Block.DrawBackground(graphics,
                _left, _top, _width, _height, _backColor);

            if (_lines != null)
            {
                var helper = new Utils.Helper();
                // The pen starts at the scene's top-left in absolute coordinates. left goes back
                // to this start after each line, and top moves down by the line height.
                var left = _left + _scene.Left;
                var top = _top + _scene.Top;
                for (int i = 0, l = _lines.Size; i < l; i++)
                {
                    var line = _lines[i];
                    var units = line.Units;
                    // Ascent is the distance from the line top to its shared baseline, so units of
                    // different sizes line up on one baseline.
                    var baseline = line.Ascent;
                    // The line's own Indent shifts every unit of that line.
                    left += line.Indent;
                    for (int j = 0, s = units.Size; j < s; j++)
                    {
                        //======================= Draw units
                        var unit = units[j];
                        switch (unit.Type)
                        {
                            case UnitType.Word:
                                var word = (Word)unit;
                                var bricks = word.Bricks;
                                Brick brick = null;
                                var brickLeft = left;
                                // Each brick is drawn so that its own ascent sits on the shared
                                // baseline. A baseline at y 20 with a brick ascent of 12 draws
                                // that brick from y 8.
                                var brickBaseline = top + baseline;
                                for (int k = 0, o = bricks.Size; k < o; k++)
                                {
                                    brick = bricks[k];
                                    // The brick's style and hyperlink go to helper before each
                                    // string is drawn, so neighbouring bricks of one word may look
                                    // different.
                                    helper.Update(graphics, brick.Style, brick.Hyperlink);
                                    graphics.DrawString(brickLeft,
                                        brickBaseline - brick.Ascent,
                                        brick.Text.Buffer, brick.Text.Size);
                                    brickLeft += brick.Width;
                                }
                                // brick stays null only for a word with no bricks, and such a word
                                // skips the extra-width handling.
                                if (brick != null)
                                {
                                    var extraWidth = word.ExtraWidth;
                                    if (extraWidth > 0)
                                    {
                                        // Extra width after a word moves the text position past
                                        // the gap. If a hyperlink is open and the word is among
                                        // the line's active units, the gap also joins the link
                                        // area.
                                        brickBaseline -= brick.Ascent;
                                        graphics.TextPosition(brickLeft, brickBaseline);
                                        graphics.ShiftTextPosition(extraWidth, 0);
                                        if (graphics.HyperlinkStarted && j < line.ActiveCount)
                                        {
                                            graphics.HyperlinkArea(brickLeft, brickBaseline,
                                                extraWidth, brick.Height);
                                        }
                                    }
                                }
                                break;
                            // Separators draw no glyph. Only active ones (index below ActiveCount)
                            // move the text position and widen an open hyperlink over their width
                            // plus extra width; trailing separators past the last active word do
                            // neither.
                            case UnitType.Separator:
                                var separator = (Separator)unit;
                                helper.Update(graphics, separator.Style, separator.Hyperlink);
                                if (j < line.ActiveCount)
                                {
                                    var separatorLeft = left;
                                    var separatorTop = top + baseline - separator.Ascent;
                                    var separatorWidth = separator.Width;
                                    var separatorHeight = separator.Height;
                                    var separatorExtraWidth = separator.ExtraWidth;
                                    graphics.TextPosition(separatorLeft, separatorTop);
                                    graphics.ShiftTextPosition(
                                        separatorWidth + separatorExtraWidth, 0);
                                    if (graphics.HyperlinkStarted)
                                    {
                                        graphics.HyperlinkArea(separatorLeft,
                                            separatorTop, separatorWidth + separatorExtraWidth,
                                            separatorHeight);
                                    }
                                }
                                break;
                            case UnitType.Image:
                                var image = (Blocks.Image)unit;
                                helper.Update(graphics, null, image.Hyperlink);
                                var imageLeft = left;
                                // The image box is placed at the line top plus the image's Ascent,
                                // and an open hyperlink covers the whole box.
                                var imageTop = top + image.Ascent;
                                var imageWidth = image.Width;
                                var imageHeight = image.Height;
                                graphics.DrawImage(image.InternalImage,
                                    imageLeft, imageTop, imageWidth, imageHeight);
                                if (graphics.HyperlinkStarted)
                                {
                                    graphics.HyperlinkArea(imageLeft, imageTop,
                                        imageWidth, imageHeight);
                                }
                                break;
                        }
                        // Every unit, active or not, moves the pen by its width plus its extra
                        // width, so spacing stored in ExtraWidth shifts all units after it.
                        left += unit.Width;
                        left += unit.ExtraWidth;
                    }
                    left = _left + _scene.Left;
                    top += line.Height;
                    // The interval is only added between lines, never after the last one, and this
                    // needs _flow to be set.
                    if (i < l - 1) top += _flow.Interval;
                }
                // A hyperlink still open after the last unit is closed before the borders are
                // drawn.
                if (graphics.HyperlinkStarted)
                    graphics.EndHyperlink();
            }

            //============================ Draw borders
            Block.DrawBorders(graphics,
                _left, _top, _width, _height, _borders);

            // The borders were drawn after the content so they lie over it. The clip is now
            // removed, and after that the saved state is put back.
            graphics.RestoreClip();

            graphics.State = savedState;
        }
    }
}
