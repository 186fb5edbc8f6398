/*
 * Holds the fields of a TrueType head table, which Load reads in file order through the shared
 * Reader and which are exposed as get/set properties. Font reads UnitsPerEm to scale every metric,
 * the x and y extremes for the descriptor's bounding box, and IndexToLocFormat to choose the loca
 * entry size. The remaining fields are stored but not interpreted by the code here.
 */
using System;

namespace Obmevel.TTF
{
    public class Head
    {
        /// <summary>
        /// Version and revision are kept as raw 32-bit values, with no fixed-point conversion.
        /// </summary>
        private int _version;
        private int _fontRevision;
        /// <summary>
        /// Stored as read and not used by Font when it rebuilds a subset.
        /// </summary>
        private uint _checkSumAdjustment;
        private uint _magicNumber;
        private ushort _flags;
        /// <summary>
        /// A zero here makes Font skip its em-relative metrics and makes ValueToPoints return 0.
        /// </summary>
        private ushort _unitsPerEm;
        /// <summary>
        /// Two 32-bit halves of a timestamp; Load stores the first half read at index 1 and the
        /// second at index 0.
        /// </summary>
        private uint[] _created;
        private uint[] _modified;
        /// <summary>
        /// Glyph extremes in font units, which Font rescales into the descriptor's bounding box as
        /// origin plus width and height.
        /// </summary>
        private short _xMin;
        private short _yMin;
        private short _xMax;
        private short _yMax;
        /// <summary>
        /// Not consulted by Font, which takes bold and italic from the OS/2 selection bits instead.
        /// </summary>
        private ushort _macStyle;
        private ushort _lowestRecPPEM;
        private short _fontDirectionHint;
        /// <summary>
        /// In Font, 0 selects 2-byte loca entries and any other value selects 4-byte entries.
        /// </summary>
        private short _indexToLocFormat;
        private short _glyphDataFormat;

        /// <summary>
        /// Creates blank instance of the head table
        /// </summary>
        public Head()
        {
            _version = 0;
            _fontRevision = 0;
            _checkSumAdjustment = 0;
            _magicNumber = 0;
            _flags = 0;
            _unitsPerEm = 0;
            // The timestamp arrays are allocated here because Load writes into their slots rather
            // than replacing them.
            _created = new uint[2];
            _modified = new uint[2];
            _xMin = 0;
            _yMin = 0;
            _xMax = 0;
            _yMax = 0;
            _macStyle = 0;
            _lowestRecPPEM = 0;
            _fontDirectionHint = 0;
            _indexToLocFormat = 0;
            _glyphDataFormat = 0;
        }

        /// <summary>
        /// Gets/Sets version
        /// </summary>
        public int Version
        {
            get { return _version; }
            set { _version = value; }
        }

        /// <summary>
        /// Gets/Sets font revision
        /// </summary>
        public int FontRevision
        {
            get { return _fontRevision; }
            set { _fontRevision = value; }
        }

        /// <summary>
        /// Gets/Sets check sum adjustment
        /// </summary>
        public uint CheckSumAdjustment
        {
            get { return _checkSumAdjustment; }
            set { _checkSumAdjustment = value; }
        }

        /// <summary>
        /// Gets/Sets magic number
        /// </summary>
        public uint MagicNumber
        {
            get { return _magicNumber; }
            set { _magicNumber = value; }
        }

        /// <summary>
        /// Gets/Sets flags
        /// </summary>
        public ushort Flags
        {
            get { return _flags; }
            set { _flags = value; }
        }

        /// <summary>
        /// Gets/Sets units/EM
        /// </summary>
        public ushort UnitsPerEm
        {
            get { return _unitsPerEm; }
            set { _unitsPerEm = value; }
        }

        /// <summary>
        /// Gets/Sets created
        /// </summary>
        public uint[] Created
        {
            get { return _created; }
            set { _created = value; }
        }

        /// <summary>
        /// Gets/Sets modified
        /// </summary>
        public uint[] Modified
        {
            get { return _modified; }
            set { _modified = value; }
        }

        /// <summary>
        /// Gets/Sets x minimum
        /// </summary>
        public short XMin
        {
            get { return _xMin; }
            set { _xMin = value; }
        }

        /// <summary>
        /// Gets/Sets y minimum
        /// </summary>
        public short YMin
        {
            get { return _yMin; }
            set { _yMin = value; }
        }

        /// <summary>
        /// Gets/Sets x maximum
        /// </summary>
        public short XMax
        {
            get { return _xMax; }
            set { _xMax = value; }
        }

        /// <summary>
        /// Gets/Sets y maximum
        /// </summary>
        public short YMax
        {
            get { return _yMax; }
            set { _yMax = value; }
        }

        /// <summary>
        /// Gets/Sets Mac style
        /// </summary>
        public ushort MacStyle
        {
            get { return _macStyle; }
            set { _macStyle = value; }
        }

        /// <summary>
        /// Gets/Sets lowest PPEM
        /// </summary>
        public ushort LowestRecPPEM
        {
            get { return _lowestRecPPEM; }
            set { _lowestRecPPEM = value; }
        }

        /// <summary>
        /// Gets/Sets font direction
        /// </summary>
        public short FontDirectionHint
        {
            get { return _fontDirectionHint; }
            set { _fontDirectionHint = value; }
        }

        /// <summary>
        /// Gets/Sets index format
        /// </summary>
        public short IndexToLocFormat
        {
            get { return _indexToLocFormat; }
            set { _indexToLocFormat = value; }
        }

        /// <summary>
        /// Gets/Sets glyph format
        /// </summary>
        public short GlyphDataFormat
        {
            get { return _glyphDataFormat; }
            set { _glyphDataFormat = value; }
        }

        /// <summary>
        /// Load data from the stream consumer
        /// </summary>
        /// <param name="reader">Reader attached to stream</param>
        public void Load(Reader reader)
        {
            // Reads follow the table's field order, so adding, dropping or reordering one
            // misaligns every field after it.
            _version = reader.ReadInt();
            _fontRevision = reader.ReadInt();
            _checkSumAdjustment = reader.ReadUInt();
            _magicNumber = reader.ReadUInt();
            _flags = reader.ReadUShort();
            // Read before any scaling can happen, since Font divides by it for every metric.
            _unitsPerEm = reader.ReadUShort();
            // The first 32 bits read of each date go to index 1, and the next 32 to index 0.
            _created[1] = reader.ReadUInt();
            _created[0] = reader.ReadUInt();
            _modified[1] = reader.ReadUInt();
            _modified[0] = reader.ReadUInt();
            _xMin = reader.ReadShort();
            _yMin = reader.ReadShort();
            _xMax = reader.ReadShort();
            _yMax = reader.ReadShort();
            _macStyle = reader.ReadUShort();
            _lowestRecPPEM = reader.ReadUShort();
            _fontDirectionHint = reader.ReadShort();
            // Font reads this right after loading head to size the loca table, so head must be
            // loaded before loca.
            _indexToLocFormat = reader.ReadShort();
            _glyphDataFormat = reader.ReadShort();
        }
    }
}
