/*
 * Parses a TrueType font from a seekable stream. The constructor reads the table directory, loads
 * the cmap, head, loca, hhea, maxp, hmtx, name, OS/2 and post tables, and derives the name,
 * em-relative metrics, a Descriptor, and per-character width and glyph-id maps. Any table lookup
 * that misses sets the corrupted flag, and the derived values are computed only while that flag is
 * clear, because that code dereferences every table. Subset then uses the loca offsets and the
 * active-glyph set to build a reduced font of at most ten tables and swaps it in as the stream. A
 * static helper pulls the raw font bytes of a System.Drawing.Font through GDI.
 */
using System;
using System.IO;
using System.Drawing;
using System.Runtime.InteropServices;
using Obmevel.Collections;

namespace Obmevel.TTF
{
    public class Font
    {
        /// <summary>
        /// Source of all table reads. Subset replaces it with the rebuilt font, while the parsed
        /// tables keep describing the original bytes.
        /// </summary>
        private Stream _stream;
        /// <summary>
        /// Table records in file order, scanned linearly by tag on every lookup.
        /// </summary>
        private DirectoryCollection _directories;
        private CMap _tableCMap;
        private Head _tableHead;
        private Loca _tableLoca;
        private HHea _tableHHea;
        private MaxP _tableMaxP;
        private HMtx _tableHMtx;
        private Name _tableName;
        private OS2 _tableOS2;
        private Post _tablePost;
        private string _name;
        /// <summary>
        /// Ascent, descent and height are fractions of the em taken from the OS/2 Windows metrics,
        /// not 1/1000 units.
        /// </summary>
        private float _ascent;
        private float _descent;
        private float _height;
        private FontStyle _style;
        /// <summary>
        /// Keyed by character code; the values are advance widths in 1/1000 em.
        /// </summary>
        private IntHash _glyphWidths;
        private IntHash _glyphIds;
        /// <summary>
        /// Glyph ids that Subset keeps; Subset itself adds glyph 0 and the ids of composite
        /// components.
        /// </summary>
        private IntHash _activeGlyphs;
        private Descriptor _descriptor;
        private bool _symbolic;
        /// <summary>
        /// Set by FindTablePosition or FindDirectory whenever a tag is absent, and never cleared.
        /// </summary>
        private bool _corrupted;

        /// <summary>
        /// Win32 entry points used only by GetData to select a font into a device context and copy
        /// out its file bytes.
        /// </summary>
        [DllImport("user32.dll")]
        static extern IntPtr GetDC(IntPtr hWnd);

        [DllImport("user32.dll")]
        static extern IntPtr ReleaseDC(IntPtr hWnd, IntPtr hDC);

        [DllImport("gdi32.dll")]
        static extern IntPtr SelectObject(IntPtr hDC, IntPtr hGDIObj);

        [DllImport("gdi32.dll")]
        static extern IntPtr DeleteObject(IntPtr hGDIObj);

        [DllImport("gdi32.dll")]
        static extern IntPtr GetFontData(IntPtr hDC, int table, int offset, [In, Out] byte[] buffer, int length);

        /// <summary>
        /// Creates instance of the Font class
        /// </summary>
        /// <param name="stream">Stream sonsumer</param>
        public Font(Stream stream)
        {
            _stream = stream;
            _name = null;
            _ascent = 0;
            _descent = 0;
            _height = 0;
            _style = FontStyle.Regular;
            _glyphWidths = new IntHash(256);
            _glyphIds = new IntHash(256);
            _activeGlyphs = new IntHash(256);
            _descriptor = new Descriptor();
            _symbolic = false;
            _corrupted = false;

            _directories = null;
            _tableCMap = null;
            _tableHead = null;
            _tableLoca = null;
            _tableHHea = null;
            _tableMaxP = null;
            _tableHMtx = null;
            _tableName = null;
            _tableOS2 = null;
            _tablePost = null;

            // The sfnt header holds a 4-byte version and a table count, followed by three more
            // fields ending at byte 12, which the seek below skips.
            Reader reader = new Reader(_stream);
            //Seek to begin
            _stream.Position = 0;
            //Version
            reader.ReadUInt();
            //Directories
            int directoryCount = reader.ReadUShort();
            //Init directories
            _directories = new DirectoryCollection();
            Directory directory = null;
            //Skip to 12
            reader.Stream.Position = 12;
            //Load all directories
            for (int n = 0; n < directoryCount; n++)
            {
                // Each record reads tag, checksum, offset and length in turn, so the records are
                // read back to back starting at byte 12.
                directory = new Directory();
                directory.Load(reader);
                _directories.Add(directory);
            }

            //Locate cmap
            int position = FindTablePosition(Defs.TagCMap);
            //Load cmap
            if (position >= 0)
            {
                reader.Stream.Position = position;
                _tableCMap = new CMap();
                _tableCMap.Load(reader);
            }

            //Locate head
            position = FindTablePosition(Defs.TagHead);
            //Load head
            if (position >= 0)
            {
                reader.Stream.Position = position;
                _tableHead = new Head();
                _tableHead.Load(reader);
            }

            //Locate loca
            directory = FindDirectory(Defs.TagLoca);
            //Load loca
            if (directory != null)
            {
                // Loca is located through its directory because its entry count comes from the
                // table length. Head must already be loaded, since its index format chooses
                // between 2-byte and 4-byte entries.
                reader.Stream.Position = (int)directory.Offset;
                _tableLoca = new Loca();
                if (_tableHead.IndexToLocFormat == 0)
                {
                    _tableLoca.Short = true;
                    // For a 1000-byte table this gives 500 two-byte entries; the other branch
                    // gives 250 four-byte entries.
                    _tableLoca.Length = (int)(directory.Length / 2);
                }
                else
                {
                    _tableLoca.Short = false;
                    _tableLoca.Length = (int)(directory.Length / 4);
                }
                _tableLoca.Load(reader);
            }

            //Locate hhea
            position = FindTablePosition(Defs.TagHHea);
            //Load hhea
            if (position >= 0)
            {
                reader.Stream.Position = position;
                _tableHHea = new HHea();
                _tableHHea.Load(reader);
            }

            //Locate maxp
            position = FindTablePosition(Defs.TagMaxP);
            //Load maxp
            if (position >= 0)
            {
                reader.Stream.Position = position;
                _tableMaxP = new MaxP();
                _tableMaxP.Load(reader);
            }

            //Locate hmtx
            position = FindTablePosition(Defs.TagHMtx);
            //Load hmtx
            if (position >= 0)
            {
                reader.Stream.Position = position;
                _tableHMtx = new HMtx();
                // hmtx has no count of its own, so hhea and maxp must be loaded before it and are
                // handed over here.
                _tableHMtx.HHea = _tableHHea;
                _tableHMtx.MaxP = _tableMaxP;
                _tableHMtx.Load(reader);
            }

            //Locate name
            position = FindTablePosition(Defs.TagName);
            //Load name
            if (position >= 0)
            {
                reader.Stream.Position = position;
                _tableName = new Name();
                _tableName.Load(reader);
            }

            //Locate OS/2
            position = FindTablePosition(Defs.TagOS2);
            //Load OS/2
            if (position >= 0)
            {
                reader.Stream.Position = position;
                _tableOS2 = new OS2();
                _tableOS2.Load(reader);
            }

            //Locate post
            position = FindTablePosition(Defs.TagPost);
            //Load post
            if (position >= 0)
            {
                reader.Stream.Position = position;
                _tablePost = new Post();
                _tablePost.Load(reader);
            }

            // The flag is still clear here only when all nine tags were found, so every table used
            // below is non-null.
            if (!_corrupted)
            {
                //Name
                if (_tableName.Names[6].Length != 0)
                {
                    // Record 6 holds the PostScript name; if it is empty, the name stays null.
                    _name = _tableName.Names[6];
                    _descriptor.FontName = _name;
                }

                //Metrics
                if (_tableHead.UnitsPerEm != 0)
                {
                    // Example: with USWinAscent 1854 and 2048 units per em, ascent is about 0.905
                    // of the em.
                    _ascent = (float)_tableOS2.USWinAscent / _tableHead.UnitsPerEm;
                    _descent = (float)_tableOS2.USWinDescent / _tableHead.UnitsPerEm;
                    _height = (float)(_tableOS2.USWinAscent + _tableOS2.USWinDescent) / _tableHead.UnitsPerEm;
                }

                //Descriptor
                _descriptor.FontAscent = ValueToPoints(_tableOS2.STypoAscender, true);
                _descriptor.FontDescent = ValueToPoints(_tableOS2.STypoDescender, true);
                if (_tableOS2.SCapHeight > 0)
                {
                    // The cap height is copied as read, without rescaling.
                    _descriptor.FontCapHeight = _tableOS2.SCapHeight;
                }
                // Example: a weight class of 650 gives vert 10 and a vertical stem of 50 + 100 =
                // 150.
                float vert = _tableOS2.USWeightClass / 65;
                _descriptor.FontStemVertical = (int)(50 + vert * vert + 0.5f);
                // The box is stored as origin plus size. With head xMin -100 and xMax 900 at 1000
                // units per em, x is -100 and the width is 1000.
                int xmin = ValueToPoints(_tableHead.XMin, true);
                int ymin = ValueToPoints(_tableHead.YMin, true);
                int xmax = ValueToPoints(_tableHead.XMax, true) - xmin;
                int ymax = ValueToPoints(_tableHead.YMax, true) - ymin;
                _descriptor.FontBBox = new RectangleF(xmin, ymin, xmax, ymax);
                // post stores the italic angle as 16.16 fixed point, so -786432 becomes -12
                // degrees.
                _descriptor.FontItalicAngle = (float)_tablePost.ItalicAngle / 65536;

                bool fixedPitch = (_tablePost.IsFixedPitch != 0);
                // Starts with bit 0x20. A Windows cmap with encoding 0 swaps it for 0x4 and marks
                // the font symbolic.
                uint flags = 0x20;
                if (_tableCMap.Win != null && _tableCMap.Win.EncodingId == 0)
                {
                    flags |= 0x4;
                    flags &= ~(uint)0x20;
                    _symbolic = true;
                }
                if (fixedPitch)
                {
                    flags |= 0x1;
                }
                if ((_tableOS2.FSSelection & 0x1) == 0x1)
                {
                    // fsSelection bit 0x1 maps to 0x40, which the styling step below turns into
                    // Italic.
                    flags |= 0x40;
                }
                if ((_tableOS2.FSSelection & 0x20) == 0x20)
                {
                    // fsSelection bit 0x20 maps to 0x40000, which the styling step reads as Bold.
                    flags |= 0x40000;
                }
                _descriptor.FontFlags = flags;

                //Widths table
                int nlongs = _tableHHea.NumberOfHMetrics;
                // nlongs is the number of full hmtx entries; glyphs past it take the last entry's
                // advance, as the branches below show.
                if (_tableCMap.Win != null)
                {
                    int index = 0;
                    // SegCountX2 holds twice the segment count.
                    int n = _tableCMap.Win.SegCountX2 / 2;
                    // The glyph id array is what remains of the subtable after 16 header bytes and
                    // four arrays of 2 bytes per segment. A 100-byte subtable with 4 segments
                    // leaves (100 - 48) / 2 = 26 entries.
                    int maxGlyphIdArray = (_tableCMap.Win.Length - (16 + 8 * n)) / 2;
                    bool normalizeFonts = false;
                    // OS/2 version 0, or bit 31 of the first code page range, enables folding the
                    // 0xF000 range down to single-byte codes.
                    if (_tableOS2.Version == 0)
                    {
                        normalizeFonts = true;
                    }
                    else if (_tableOS2.Version >= 1 && ((_tableOS2.ULCodePageRange[0] & 0x80000000) == 0x80000000))
                    {
                        normalizeFonts = true;
                    }
                    while (index < n)
                    {
                        // Every code from the segment's start to its end, inclusive, is mapped.
                        for (int c = _tableCMap.Win.StartCount[index], end = _tableCMap.Win.EndCount[index]; c <= end; c++)
                        {
                            int g = 0;
                            if (_tableCMap.Win.IdRangeOffs[index] == 0)
                            {
                                // A zero range offset maps by adding the delta modulo 65536, so
                                // code 0x41 with delta -29 gives glyph 36.
                                g = (c + _tableCMap.Win.IdDelta[index]) & 0xFFFF;
                            }
                            else
                            {
                                // The range offset counts bytes from its own slot in the offset
                                // array. Halving it and subtracting the n - index slots left in
                                // that array turns it into a glyph id array index; with n 4, index
                                // 2 and offset 8, code start+3 reads entry 5.
                                int k = _tableCMap.Win.IdRangeOffs[index] / 2 + (c - _tableCMap.Win.StartCount[index]) - (n - index);
                                // Out-of-range indices and zero entries leave g at 0.
                                if (k >= 0 && k < maxGlyphIdArray && _tableCMap.Win.GlyphIdArray[k] != 0)
                                {
                                    g = (_tableCMap.Win.GlyphIdArray[k] + _tableCMap.Win.IdDelta[index]) & 0xFFFF;
                                }
                            }
                            if (g >= 0)
                            {
                                char p = (char)c;
                                //Normalizes Microsoft Symbol font to 0x0020 - 0x00FF range
                                if (normalizeFonts && c >= 0xF000 && c < 0xF100)
                                {
                                    p = (char)(c - 0xF000);
                                }
                                // Glyph ids below nlongs have their own advance.
                                if (g < nlongs)
                                {
                                    _glyphWidths.Add(p, ValueToPoints(_tableHMtx.Metrics[g].AdvanceWidth, false));
                                }
                                else
                                {
                                    // Higher ids reuse the last full metric; with no full metrics,
                                    // the width falls back to 1000.
                                    _glyphWidths.Add(p, nlongs > 0 ? ValueToPoints(_tableHMtx.Metrics[nlongs - 1].AdvanceWidth, false) : 1000);
                                }
                                _glyphIds.Add(p, g);
                            }
                        }
                        index++;
                    }
                }
                //Microsoft Symbol CMAP (3:0) may not exist
                if (_tableCMap.Mac != null)
                {
                    // The Macintosh subtable is read as 256 direct glyph ids and only fills
                    // characters the Windows subtable left unset.
                    for (int n = 0; n < 256; n++)
                    {
                        char p = (char)n;
                        int g = _tableCMap.Mac.GlyphIdArray[n];
                        int m = g;
                        // The id is clamped to the last full metric only for the width lookup; the
                        // unclamped id is stored as the glyph id. When nlongs is 0, m becomes -1
                        // and the character is skipped.
                        if (m >= nlongs)
                        {
                            m = nlongs - 1;
                        }
                        if (m >= 0)
                        {
                            if (!_glyphWidths.Contains(p))
                            {
                                _glyphWidths.Add(p, ValueToPoints(_tableHMtx.Metrics[m].AdvanceWidth, false));
                            }
                            if (!_glyphIds.Contains(p))
                            {
                                _glyphIds.Add(p, g);
                            }
                        }
                    }
                }

                //Styling
                if ((flags & 0x40000) == 0x40000)
                {
                    // Style comes only from the two flag bits taken from fsSelection above.
                    _style |= FontStyle.Bold;
                }
                if ((flags & 0x40) == 0x40)
                {
                    _style |= FontStyle.Italic;
                }
            }
        }

        /// <summary>
        /// Gets the stream consumer
        /// </summary>
        public Stream Stream
        {
            get { return _stream; }
        }

        /// <summary>
        /// Gets the directories read in
        /// </summary>
        public DirectoryCollection Directories
        {
            get { return _directories; }
        }

        /// <summary>
        /// Gets the table instance cmap
        /// </summary>
        public CMap TableCMap
        {
            get { return _tableCMap; }
        }

        /// <summary>
        /// Gets the table instance head
        /// </summary>
        public Head TableHead
        {
            get { return _tableHead; }
        }

        /// <summary>
        /// Gets the table instance loca
        /// </summary>
        public Loca TableLoca
        {
            get { return _tableLoca; }
        }

        /// <summary>
        /// Gets the table instance hhea
        /// </summary>
        public HHea TableHHea
        {
            get { return _tableHHea; }
        }

        /// <summary>
        /// Gets the table instance maxp
        /// </summary>
        public MaxP TableMaxP
        {
            get { return _tableMaxP; }
        }

        /// <summary>
        /// Gets the table instance hmtx
        /// </summary>
        public HMtx TableHMtx
        {
            get { return _tableHMtx; }
        }

        /// <summary>
        /// Gets the table instance name
        /// </summary>
        public Name TableName
        {
            get { return _tableName; }
        }

        /// <summary>
        /// Gets the table instance OS/2
        /// </summary>
        public OS2 TableOS2
        {
            get { return _tableOS2; }
        }

        /// <summary>
        /// Gets the table instance post
        /// </summary>
        public Post TablePost
        {
            get { return _tablePost; }
        }

        /// <summary>
        /// Gets the font name
        /// </summary>
        public string Name
        {
            get { return _name; }
        }

        /// <summary>
        /// Gets the font ascent
        /// </summary>
        public float Ascent
        {
            get { return _ascent; }
        }

        /// <summary>
        /// Gets the font descent
        /// </summary>
        public float Descent
        {
            get { return _descent; }
        }

        /// <summary>
        /// Gets the font height
        /// </summary>
        public float Height
        {
            get { return _height; }
        }

        /// <summary>
        /// Gets the font style
        /// </summary>
        public FontStyle Style
        {
            get { return _style; }
        }

        /// <summary>
        /// Gets table of widths. Char is a key, 1/1000 of a unit is a value.
        /// Usually glyph width is reported in font unit space, perform conversion if needed
        /// </summary>
        public IntHash GlyphWidths
        {
            get { return _glyphWidths; }
        }

        /// <summary>
        /// Gets table of glyph ids. Char is a key, glyph is a value.
        /// Usually glyph id is an index of data block in glyfs table. There is
        /// exceptions. Like Microsoft Symbol. Data is a tree. So, glyphId will be a
        /// key and char is a value
        /// </summary>
        public IntHash GlyphIds
        {
            get { return _glyphIds; }
        }

        /// <summary>
        /// Gets ids of active glyphs. Id is a key; value is useless in
        /// terms of subsetting; but it's logically consistent
        /// to assign new glyphId to its own key when populating collection.
        /// </summary>
        public IntHash ActiveGlyphs
        {
            get { return _activeGlyphs; }
        }

        /// <summary>
        /// Gets the font descriptor
        /// </summary>
        public Descriptor Descriptor
        {
            get { return _descriptor; }
        }

        /// <summary>
        /// Gets symbolic flag meaning self-contained font (g1, g2, ...)
        /// </summary>
        public bool Symbolic
        {
            get { return _symbolic; }
        }

        /// <summary>
        /// Gets flag meaning that font does not
        /// contain all table mandated for TrueType fonts
        /// </summary>
        public bool Corrupted
        {
            get { return _corrupted; }
        }

        /// <summary>
        /// Locate table and return it's position
        /// </summary>
        /// <param name="tag">Table tag</param>
        /// <returns>Table position or -1 if not found</returns>
        public int FindTablePosition(byte[] tag)
        {
            // Returns the table's byte offset from its directory record; a miss returns -1 and
            // also marks the font corrupted.
            int position = -1;
            int index = _directories.IndexOf(tag);
            if (index >= 0)
            {
                position = (int)_directories[index].Offset;
            }
            else
            {
                _corrupted = true;
            }
            return position;
        }

        /// <summary>
        /// Locate table and return it's directory
        /// </summary>
        /// <param name="tag">Table tag</param>
        /// <returns>Table directory or null if not found</returns>
        public Directory FindDirectory(byte[] tag)
        {
            Directory directory = null;
            int index = _directories.IndexOf(tag);
            if (index >= 0)
            {
                directory = _directories[index];
            }
            else
            {
                // Every miss sets the corrupted flag, including the lookups Subset makes for its
                // ten table names.
                _corrupted = true;
            }
            return directory;
        }

        /// <summary>
        /// Convert font unit to 1/1000 of font unit (emu)
        /// </summary>
        /// <param name="value">Value in font units to convert</param>
        /// <param name="round">True to round</param>
        public int ValueToPoints(int value, bool round)
        {
            int result = 0;
            // With 0 units per em, the result is 0.
            if (_tableHead.UnitsPerEm != 0)
            {
                // Example: 1638 at 2048 units per em gives 799.8, which rounds to 800; without
                // rounding it truncates to 799.
                float fvalue = value * 1000f / _tableHead.UnitsPerEm;
                if (round)
                {
                    // Rounding moves half a unit away from zero before the cast truncates toward
                    // zero, so -211.9 becomes -212.
                    if (fvalue < 0)
                    {
                        fvalue -= 0.5f;
                    }
                    else
                    {
                        fvalue += 0.5f;
                    }
                }
                result = (int)fvalue;
            }
            return result;
        }

        /// <summary>
        /// Subsetting font based on stored glyphs
        /// </summary>
        public void Subset()
        {
            // Subset needs every parsed table, so a corrupted font is left untouched.
            if (_corrupted)
            {
                return;
            }
            int i, j, k, l, n;
            int glyfOffset = FindTablePosition(Defs.TagGlyf);
            if (glyfOffset < 0)
            {
                return;
            }
            // Glyph ends are checked against the smaller of the glyf length in the directory and
            // the bytes actually left in the stream.
            long glyfAvailable = Math.Min(FindDirectory(Defs.TagGlyf).Length, _stream.Length - glyfOffset);
            IntArray glyphs = _activeGlyphs.Keys();
            i = 0;
            // Glyph 0 is always added to the kept set.
            if (!_activeGlyphs.Contains(i))
            {
                _activeGlyphs.Add(i, i);
                glyphs.Add(i);
            }
            Reader reader = new Reader(_stream);
            reader.Stream.Position = glyfOffset;
            n = 0;
            l = glyphs.Size;
            // Each listed glyph that has data is read at its loca offset to find composite
            // components.
            while (n < l)
            {
                i = glyphs[n];
                if (GlyphDataLength(i, glyfAvailable) > 0)
                {
                    j = _tableLoca.Offsets[i];
                    reader.Stream.Position = glyfOffset + j;
                    int contourCount = reader.ReadShort();
                    // A negative contour count marks a composite glyph; the 8 skipped bytes are
                    // its bounding box.
                    if (contourCount < 0)
                    {
                        reader.Stream.Position += 8;
                        bool end = true;
                        while (end)
                        {
                            // Each component starts with flags and a glyph index; that id joins
                            // the active set once.
                            int flags = reader.ReadUShort();
                            int glyphId = reader.ReadUShort();
                            if (!_activeGlyphs.Contains(glyphId))
                            {
                                _activeGlyphs.Add(glyphId, glyphId);
                                glyphs.Add(glyphId);
                            }
                            // Flag 0x1 means the two arguments are words (4 bytes) rather than
                            // bytes (2).
                            if ((flags & 0x1) != 0)
                            {
                                reader.Stream.Position += 4;
                            }
                            else
                            {
                                reader.Stream.Position += 2;
                            }

                            // Scale data follows: 0x8 means one value, 0x40 separate x and y
                            // values, and 0x80 a 2x2 matrix, at 2 bytes per value.
                            if ((flags & 0x8) != 0)
                            {
                                reader.Stream.Position += 2;
                            }
                            else if ((flags & 0x40) != 0)
                            {
                                reader.Stream.Position += 4;
                            }
                            else if ((flags & 0x80) != 0)
                            {
                                reader.Stream.Position += 8;
                            }
                            // Flag 0x20 signals that more components follow; without it the
                            // composite ends.
                            if ((flags & 0x20) == 0)
                            {
                                end = false;
                            }
                        }
                    }
                }
                n++;
            }
            // Sorting lets the copy loop below match glyph ids to loca indices with a single
            // forward pointer.
            glyphs.Sort();
            long total = 0;
            l = glyphs.Size;
            n = 0;
            while (n < l)
            {
                i = glyphs[n];
                total += GlyphDataLength(i, glyfAvailable);
                n++;
            }
            // The limit leaves room to round the total up to a multiple of 4 without overflowing
            // an int.
            if (total > int.MaxValue - 3)
            {
                return;
            }
            k = (int)total;
            int glyfLength = k;
            // Example: 10 bytes of glyph data make a 12-byte buffer, while glyfLength keeps 10 for
            // the directory.
            k = (k + 3) & ~3; //Long alignment
            byte[] glyfBuffer = new byte[k];
            int[] offsets = new int[_tableLoca.Length];
            j = 0;
            i = 0;
            n = 0;
            l = offsets.Length;
            // Every loca index gets the running offset, but only kept glyphs add bytes. Dropped
            // glyphs therefore become zero-length entries, and the final entry equals the total
            // copied.
            while (n < l)
            {
                offsets[n] = i;
                if (j < glyphs.Size && glyphs[j] == n)
                {
                    j++;
                    int length = GlyphDataLength(n, glyfAvailable);
                    if (length > 0)
                    {
                        int pos = _tableLoca.Offsets[n];
                        reader.Stream.Position = glyfOffset + pos;
                        reader.ReadBlock(glyfBuffer, i, length);
                        i += length;
                    }
                }
                n++;
            }
            k = 0;
            if (_tableLoca.Short)
            {
                k = offsets.Length * 2;
            }
            else
            {
                k = offsets.Length * 4;
            }
            // Example: 101 short entries take 202 bytes, padded to 204.
            int locaLength = k;
            k = (k + 3) & ~3; //Long alignment
            byte[] locaBuffer = new byte[k];
            MemoryStream ms = new MemoryStream(locaBuffer);
            Writer writer = new Writer(ms);

            n = 0;
            l = offsets.Length;
            while (n < l)
            {
                if (_tableLoca.Short)
                {
                    // Short loca entries store half the byte offset.
                    writer.WriteUShort((ushort)(offsets[n] / 2));
                }
                else
                {
                    writer.WriteUInt((uint)offsets[n]);
                }
                n++;
            }

            // Only these ten tables can appear in the subset, in this order, which is alphabetical
            // by tag.
            ObjectArray names = new ObjectArray();
            names.Add(Defs.TagCMap);
            names.Add(Defs.TagCVT);
            names.Add(Defs.TagFPGM);
            names.Add(Defs.TagGlyf);
            names.Add(Defs.TagHead);
            names.Add(Defs.TagHHea);
            names.Add(Defs.TagHMtx);
            names.Add(Defs.TagLoca);
            names.Add(Defs.TagMaxP);
            names.Add(Defs.TagPrep);
            // Counting the present tables first fixes the header size before any record is
            // written.
            int present = 0;
            n = 0;
            l = names.Size;
            byte[] name;
            Directory directory;
            while (n < l)
            {
                name = (byte[])names[n];
                directory = FindDirectory(name);
                if (directory != null)
                {
                    present++;
                }
                n++;
            }

            ms = new MemoryStream();
            writer = new Writer(ms);
            // The sfnt version is followed by the table count and the three binary-search fields.
            writer.WriteUInt(0x00010000);
            writer.WriteUShort((ushort)present);
            // entrySelector comes from a lookup by table count. searchRange is 16 times two to
            // that power, and rangeShift is the remaining records times 16, so if the entry for 9
            // tables is 3, the values are 128 and 16.
            int entrySelector = Defs.EntrySelector[present];
            writer.WriteUShort((ushort)((1 << entrySelector) * 16));
            writer.WriteUShort((ushort)(entrySelector));
            writer.WriteUShort((ushort)((present - (1 << entrySelector)) * 16));
            // Table data begins after the 12-byte header and 16 bytes per record, which is 172 for
            // ten tables.
            j = 16 * present + 12;

            n = 0;
            l = names.Size;
            while (n < l)
            {
                byte[] tag = (byte[])names[n];
                directory = FindDirectory(tag);
                if (directory != null)
                {
                    writer.WriteBlock(tag);
                    // glyf and loca get checksums of their new buffers and their unpadded lengths;
                    // the other tables keep their original checksum and length.
                    if (Utils.Equals(tag, Defs.TagGlyf))
                    {
                        writer.WriteUInt(Utils.Checksum(glyfBuffer));
                        k = glyfLength;
                    }
                    else if (Utils.Equals(tag, Defs.TagLoca))
                    {
                        writer.WriteUInt(Utils.Checksum(locaBuffer));
                        k = locaLength;
                    }
                    else
                    {
                        writer.WriteUInt(directory.Checksum);
                        k = (int)directory.Length;
                    }
                    writer.WriteUInt((uint)j);
                    writer.WriteUInt((uint)k);
                    // Offsets advance by padded lengths, matching the padded blocks written in the
                    // next loop.
                    k = (k + 3) & ~3; //Long alignment
                    j += k;
                }
                n++;
            }

            n = 0;
            l = names.Size;
            // Data is written in the same order as the records, so each block lands at the offset
            // just recorded for it.
            while (n < l)
            {
                byte[] tag = (byte[])names[n];
                Directory dir = FindDirectory(tag);
                if (dir != null)
                {
                    if (Utils.Equals(tag, Defs.TagGlyf))
                    {
                        writer.WriteBlock(glyfBuffer);
                        glyfBuffer = null;
                    }
                    else if (Utils.Equals(tag, Defs.TagLoca))
                    {
                        writer.WriteBlock(locaBuffer);
                        locaBuffer = null;
                    }
                    else
                    {
                        k = (int)dir.Length;
                        k = (k + 3) & ~3; //Long alignment
                        // The buffer is sized to the padded length, so the pad bytes stay zero.
                        byte[] buffer = new byte[k];
                        reader.Stream.Position = (int)dir.Offset;
                        reader.ReadBlock(buffer, (int)dir.Length);
                        writer.WriteBlock(buffer);
                        buffer = null;
                    }
                }
                n++;
            }
            // The rebuilt font replaces the stream, but the parsed tables and maps still describe
            // the original.
            _stream = ms;
        }

        /// <summary>
        /// Gets the length of glyph data in glyf table, or 0 if the loca entry is out of range
        /// </summary>
        private int GlyphDataLength(int glyphId, long glyfAvailable)
        {
            // The last loca entry has no successor, so it and any id outside the table yield 0.
            if (glyphId < 0 || glyphId + 1 >= _tableLoca.Length)
            {
                return 0;
            }
            int start = _tableLoca.Offsets[glyphId];
            int end = _tableLoca.Offsets[glyphId + 1];
            if (start < 0 || end < start || end > glyfAvailable)
            {
                return 0;
            }
            // Example: loca offsets 120 and 200 give 80 bytes; equal offsets mean an empty glyph.
            return end - start;
        }

        /// <summary>
        /// Gets the glyph name for given char
        /// </summary>
        /// <param name="ch">Char to return glyph name for</param>
        /// <returns>Glyph name</returns>
        public string AGLName(char ch)
        {
            int code = ch;
            // Names from the AGL table take priority.
            string name = Defs.AGLNames.Value(code);
            if (name != null)
            {
                return name;
            }
            if (code > 0xFF)
            {
                // Codes above 0xFF fall back to a name built from the glyph id, such as g312 for
                // glyph 312.
                int glyphId = _glyphIds.Value(code);
                return "g" + glyphId.ToString();
            }
            // Codes up to 0xFF that have no AGL name are all named bullet.
            return "bullet";
        }

        /// <summary>
        /// Gets the glyph width for given char
        /// </summary>
        /// <param name="ch">Char to return width for</param>
        /// <returns>Glyph width</returns>
        public int GlyphWidth(char ch)
        {
            if (_glyphWidths.Contains(ch))
            {
                return _glyphWidths.Value(ch);
            }
            // Characters absent from the widths map get a full em of 1000.
            return 1000;
        }

        /// <summary>
        /// Gets the glyph id for given char
        /// </summary>
        /// <param name="ch">Char to return glyph id for</param>
        /// <returns>Glyph id</returns>
        public int GlyphId(char ch)
        {
            // There is no presence check, so an unmapped character yields whatever IntHash.Value
            // returns.
            return _glyphIds.Value(ch);
        }

        public static MemoryStream GetData(System.Drawing.Font font)
        {
            MemoryStream stream = null;

            // A zero window handle asks GetDC for the screen's device context.
            IntPtr hWnd = new IntPtr(0);
            IntPtr pDC = GetDC(hWnd);
            IntPtr pFont = font.ToHfont();
            IntPtr otherDC = SelectObject(pDC, pFont);
            // Table 0 with a null buffer asks only for the size of the whole font file; a
            // non-positive result makes the method return null.
            int size = (int)GetFontData(pDC, 0, 0, null, 0);
            if (size > 0)
            {
                byte[] bytes = new byte[size];
                GetFontData(pDC, 0, 0, bytes, size);
                stream = new MemoryStream(bytes);
            }

            // The previous object is restored before the HFONT is deleted, and then the DC is
            // released.
            SelectObject(pDC, otherDC);
            DeleteObject(pFont);
            ReleaseDC(hWnd, pDC);

            return stream;
        }
    }
}
