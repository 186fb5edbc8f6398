/*
 * Holds the font metrics and flags that Font fills in from the parsed TrueType tables, each
 * reachable through a plain get/set property. Font scales most of these values to 1000 units per
 * em. A new instance starts from fixed defaults, so any value Font does not overwrite keeps its
 * default.
 */
using System.Drawing;

namespace Obmevel.TTF
{
    public class Descriptor
    {

        private string _fontName;
        private int _fontAscent;
        private int _fontDescent;
        private int _fontCapHeight;
        private ulong _fontFlags;
        private RectangleF _fontBBox;
        private float _fontItalicAngle;
        private int _fontStemVertical;
        private int _fontStemHorizontal;

        /// <summary>
        /// These defaults describe a font 1000 units tall, with ascent 800 and descent -200. They
        /// stay in place until Font copies real values in.
        /// </summary>
        public Descriptor()
        {
            // Stays null unless the font's name table has a non-empty record 6.
            _fontName = null;
            _fontAscent = 800;
            _fontDescent = -200;
            // Font replaces the cap height only when the OS/2 value is positive, so 700 can
            // survive into a loaded descriptor.
            _fontCapHeight = 700;
            // Font assigns a whole new flag word on load rather than OR-ing bits into this
            // default.
            _fontFlags = 0x0028;
            // RectangleF takes x, y, width and height, so this box spans x from -50 to 1000 and y
            // from -200 to 1000.
            _fontBBox = new RectangleF(-50, -200, 1050, 1200);
            _fontItalicAngle = 0;
            // Font derives the vertical stem from the OS/2 weight class and does not set the
            // horizontal stem.
            _fontStemVertical = 0;
            _fontStemHorizontal = 0;
        }

        /// <summary>
        /// Gets/Sets font name
        /// </summary>
        public string FontName
        {
            get { return _fontName; }
            set { _fontName = value; }
        }

        /// <summary>
        /// Gets/Sets font ascent
        /// </summary>
        public int FontAscent
        {
            get { return _fontAscent; }
            set { _fontAscent = value; }
        }

        /// <summary>
        /// Gets/Sets font descent
        /// </summary>
        public int FontDescent
        {
            get { return _fontDescent; }
            set { _fontDescent = value; }
        }

        /// <summary>
        /// Gets/Sets font cap height
        /// </summary>
        public int FontCapHeight
        {
            get { return _fontCapHeight; }
            set { _fontCapHeight = value; }
        }

        /// <summary>
        /// Gets/Sets font flags
        /// </summary>
        public ulong FontFlags
        {
            get { return _fontFlags; }
            set { _fontFlags = value; }
        }

        /// <summary>
        /// Gets/Sets font rectangle
        /// </summary>
        public RectangleF FontBBox
        {
            get { return _fontBBox; }
            set { _fontBBox = value; }
        }

        /// <summary>
        /// Gets/Sets font italic angle
        /// </summary>
        public float FontItalicAngle
        {
            get { return _fontItalicAngle; }
            set { _fontItalicAngle = value; }
        }

        /// <summary>
        /// Gets/Sets font stem (vertical)
        /// </summary>
        public int FontStemVertical
        {
            get { return _fontStemVertical; }
            set { _fontStemVertical = value; }
        }

        /// <summary>
        /// Gets/Sets font stem (horizontal)
        /// </summary>
        public int FontStemHorizontal
        {
            get { return _fontStemHorizontal; }
            set { _fontStemHorizontal = value; }
        }
    }
}
