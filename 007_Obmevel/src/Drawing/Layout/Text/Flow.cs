/*
 * Collects content as atoms, one per character or image, each with a style and a hyperlink, and
 * lays it out into one or more Areas. The first Measure turns the atoms into units through
 * Utils.ComposeUnits. Each Measure then fills one area with lines, starting where the previous
 * call stopped as tracked by the private Marker, and aligns them. Measure returns false when the
 * area ran out of height, so the caller keeps passing areas until it returns true. Atoms added
 * after the first Measure are ignored until DropLayout discards the units and resets the marker.
 */
using System;
using Obmevel.Drawing.Layout.Text.Atoms;
using Obmevel.Drawing.Layout.Text.Blocks;

namespace Obmevel.Drawing.Layout.Text
{
    public class Flow : IText
    {
        private Style _style;
        private TextAlignment _alignment;
        /// <summary>
        /// Vertical gap between consecutive lines, counted both when fitting lines and when
        /// drawing.
        /// </summary>
        private float _interval;
        private Indents _indents;
        private AtomCollection _atoms;
        /// <summary>
        /// Null until the first Measure; built once from _atoms and then reused.
        /// </summary>
        private UnitCollection _units;

        private Marker _marker; //marker for position of next measured unit

        //======================================================== Constructors
        public Flow()
        {
            _style = null;
            _alignment = TextAlignment.Left;
            _interval = 0;
            _indents = new Indents();
            _atoms = new AtomCollection();
            _units = null;
            _marker = new Marker();
        }

        //=========================================================== Properties
        public Style Style
        {
            get { return _style; }
            set { _style = value; }
        }

        public TextAlignment Alignment
        {
            get { return _alignment; }
            set { _alignment = value; }
        }

        public float Interval
        {
            get { return _interval; }
            set { _interval = value; }
        }

        public Indents Indents
        {
            get { return _indents; }
            set { _indents = value; }
        }

        public AtomCollection Atoms
        {
            get { return _atoms; }
        }

        //========================================================== Public API
        public void AddContent(char ch)
        {
            AddContent(ch, _style, null);
        }

        public void AddContent(char ch, Style style)
        {
            AddContent(ch, style, null);
        }

        public void AddContent(char ch, Hyperlink hyperlink)
        {
            AddContent(ch, _style, hyperlink);
        }

        public void AddContent(char ch, Style style, Hyperlink hyperlink)
        {
            // A null style falls back to Text.DefaultStyle. A lone '\n' becomes '\r', so these
            // overloads never add a '\n' atom; that one comes from AddEOP.
            if (style == null) style = Text.DefaultStyle;
            if (ch == '\n') ch = '\r';
            var atom = new CharAtom(ch, style, hyperlink);
            _atoms.Add(atom);
        }

        public void AddContent(char[] text)
        {
            AddContent(new String(text), _style, null);
        }

        public void AddContent(char[] text, Style style)
        {
            AddContent(new String(text), style, null);
        }

        public void AddContent(char[] text, Hyperlink hyperlink)
        {
            AddContent(new String(text), _style, hyperlink);
        }

        public void AddContent(char[] text, Style style, Hyperlink hyperlink)
        {
            AddContent(new String(text), style, hyperlink);
        }

        public void AddContent(string text)
        {
            AddContent(text, _style, null);
        }

        public void AddContent(string text, Style style)
        {
            AddContent(text, style, null);
        }

        public void AddContent(string text, Hyperlink hyperlink)
        {
            AddContent(text, _style, hyperlink);
        }

        public void AddContent(string text, Style style, Hyperlink hyperlink)
        {
            // Null text adds nothing.
            if (text == null) return;
            if (style == null) style = Text.DefaultStyle;
            // "\r\n" is collapsed first so it yields one '\r', not two: "a\r\nb\nc" becomes
            // "a\rb\rc".
            text = text.Replace("\r\n", "\r");
            text = text.Replace("\n", "\r");
            for (int i = 0, l = text.Length; i < l; i++)
            {
                char ch = text[i];
                var atom = new CharAtom(ch, style, hyperlink);
                _atoms.Add(atom);
            }
        }

        public void AddContent(System.Drawing.Image image)
        {
            AddContent(image, 0, 0, ImageAlignment.Bottom, null);
        }

        public void AddContent(System.Drawing.Image image, float width, float height)
        {
            AddContent(image, width, height, ImageAlignment.Bottom, null);
        }

        public void AddContent(System.Drawing.Image image, ImageAlignment alignment)
        {
            AddContent(image, 0, 0, alignment, null);
        }

        public void AddContent(System.Drawing.Image image, float width, float height,
            ImageAlignment alignment)
        {
            AddContent(image, width, height, alignment, null);
        }

        public void AddContent(System.Drawing.Image image, float width, float height,
            ImageAlignment alignment, Hyperlink hyperlink)
        {
            var atom = new ImageAtom(image, width, height, alignment, hyperlink);
            _atoms.Add(atom);
        }

        public void AddRichContent(char[] text)
        {
            AddRichContent(new String(text));
        }

        public void AddRichContent(string text)
        {
            // Parsing is left to Text.HTMLReader, which writes into this flow; normalize is false
            // in this overload.
            Text.HTMLReader.Read(this, text, false);
        }

        public void AddRichContent(char[] text, bool normalize)
        {
            AddRichContent(new String(text), normalize);
        }

        public void AddRichContent(string text, bool normalize)
        {
            Text.HTMLReader.Read(this, text, normalize);
        }

        public void AddEOP() //insert EOP
        {
            // Passes _style as it is, without the DefaultStyle fallback that AddContent applies.
            var atom = new CharAtom('\n', _style);
            _atoms.Add(atom);
        }

        public bool Measure(Area body, IGraphics graphics)
        {
            // Units are composed on the first call only and kept for the following calls.
            if (_units == null)
              _units = Utils.ComposeUnits(_atoms, graphics);
            // Every unit was placed by earlier calls, so the area is left untouched and success is
            // reported.
            if (_marker.UnitIndex == _units.Size) return true;
            
            body.Flow=this;
            // The area keeps this flow for its Interval when drawing, and its scene is recomputed
            // from its current size, borders and paddings.
            body.ResetScene();

            // ComposeLines works on a copy, so _marker changes only once this area is done.
            var next = new Marker(_marker.UnitIndex, _marker.LineIndex);
            bool success = ComposeLines(body, _units, _indents, _interval, next);
            
            if (!body.Empty)
            {
                // LineIndex is a running count of lines placed in all areas so far.
                next.LineIndex += body.Lines.Size;
                // Align is told whether this area starts at the flow's first unit and whether it
                // reaches the last one.
                var first=_marker.UnitIndex == 0;
                var last=next.UnitIndex == _units.Size;
                Utils.Align(body.Lines, body.Scene.Width, _indents, _alignment, first, last);
            }

            // After a failure next points at the first unit of the line that did not fit, so the
            // next Measure resumes from that unit in a new area.
            _marker = next;

            return success;
        }

        private static bool ComposeLines(Area body, UnitCollection units,
            Indents indents, float interval, Marker marker)
        {
            // Fills the body greedily. Units are added until a non-separator pushes the width past
            // the limit, and the line then closes before that unit; an EOLSeparator closes the
            // line after itself. Each closed line must fit in ResidualHeight, otherwise false is
            // returned and the lines already added stay in the body.
            var lines = body.Lines;
            var bodyWidth = body.Scene.Width;
            // Left and right indents narrow every line: a scene width of 200 with indents of 10
            // and 15 leaves 175.
            if (indents != null) bodyWidth -= indents.Left + indents.Right;
            var line = new Line(); //line currenty composed
            // The first-line indent counts as starting width only when composing from the very
            // first unit.
            if (indents != null && marker.UnitIndex == 0) line.Width += indents.First;
            line.ActiveWidth = line.Width;
            // breakpoint counts units on the current line, and activeCount holds the position of
            // the last non-separator that fitted. With units W S W S, activeCount ends at 2, so
            // ActiveCount = 3 and the trailing separator is left out.
            int breakpoint = 0;
            int activeCount = 0;
            Unit unit = null;
            var images = new ImageCollection(); //image units
            int i = marker.UnitIndex;
            int l = units.Size;
            for (; i < l; i++)
            {
                unit = units[i];
                // Width is added before the test, so separators always join the line even past the
                // edge; only a non-separator can cause a break.
                line.Width += unit.Width;
                if (unit.Type != UnitType.Separator)
                {
                    // breakpoint > 0 lets a single unit wider than the line stay on a line by
                    // itself.
                    if (line.Width > bodyWidth && breakpoint > 0)
                    {
                        // The overflowing unit comes back out and starts the next line, which
                        // holds its width from the start.
                        line.Width -= unit.Width;
                        line.ActiveCount = activeCount + 1;
                        Utils.AdjustLine(line, images);
                        // Height is checked only after AdjustLine has processed the collected
                        // images.
                        if (body.ResidualHeight < line.Height) return false;
                        body.ActiveHeight += line.Height;
                        // The interval is counted unless this is the last unit.
                        if (i < l - 1) body.ActiveHeight += interval;
                        lines.Add(line);
                        line = new Line();
                        line.Width = unit.Width;
                        line.ActiveWidth = unit.Width;
                        marker.UnitIndex = i;
                        breakpoint = 0;
                        activeCount = 0;
                    }
                    else
                    {
                        line.ActiveWidth = line.Width;
                        activeCount = breakpoint;
                    }
                }
                // Images are collected for AdjustLine, while other units raise the line's Height
                // and Ascent to their largest values.
                if (unit.Type == UnitType.Image)
                {
                    images.Add((Blocks.Image)unit);
                }
                else
                {
                    if (line.Height < unit.Height) line.Height = unit.Height;
                    if (line.Ascent < unit.Ascent) line.Ascent = unit.Ascent;
                }
                line.Units.Add(unit);
                breakpoint++;
                if (unit is EOLSeparator) //goto another line
                {
                    line.ActiveCount = activeCount + 1;
                    // Wrapped is set only on lines ended by an EOL separator.
                    line.Wrapped = true;
                    Utils.AdjustLine(line, images);
                    if (body.ResidualHeight < line.Height) return false;
                    body.ActiveHeight += line.Height;
                    if (i < l - 1) body.ActiveHeight += interval;
                    lines.Add(line);
                    line = new Line();
                    // The next line starts after the EOL unit.
                    marker.UnitIndex = i + 1;
                    breakpoint = 0;
                    activeCount = 0;
                }
            }
            if (units.Size > 0) //if no unit is present don't add line
            {
                // With any units present, the current line is always added, even one left empty by
                // a trailing EOL.
                line.ActiveCount = activeCount + 1;
                Utils.AdjustLine(line, images);
                if (body.ResidualHeight < line.Height) return false;
                body.ActiveHeight += line.Height;
                if (i < l - 1) body.ActiveHeight += interval;
                lines.Add(line);
            }

            // i equals units.Size here, so after success the next Measure returns true at once.
            marker.UnitIndex = i;

            return true;
        }

        public void DropLayout()
        {
            _units = null;
            _marker.Reset();
        }

        //=========================================================== Class Marker
        private class Marker
        {
            /// <summary>
            /// Index of the next unit to lay out, and the running count of lines that Measure has
            /// placed in all areas.
            /// </summary>
            private int _unitIndex;
            private int _lineIndex;

            public Marker()
                : this(0, 0)
            {
            }

            public Marker(int unitIndex, int lineIndex)
            {
                _unitIndex = unitIndex;
                _lineIndex = lineIndex;
            }

            //========================================================== Properties
            public int UnitIndex
            {
                get { return _unitIndex; }
                set { _unitIndex = value; }
            }

            public int LineIndex
            {
                get { return _lineIndex; }
                set { _lineIndex = value; }
            }

            //============================================================== API
            public void Reset()
            {
                _unitIndex = 0;
                _lineIndex = 0;
            }
        }
    }
}
