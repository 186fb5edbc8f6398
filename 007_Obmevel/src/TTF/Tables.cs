namespace Obmevel.TTF
{
    /// <summary>
    /// 'hhea' table: only the count of long horizontal metrics is kept.
    /// </summary>
    public class HHea
    {
        public ushort NumberOfHMetrics;

        public void Load(Reader reader)
        {
            // version, ascender, descender, lineGap, advanceWidthMax, minLeftSideBearing,
            // minRightSideBearing, xMaxExtent, caret slope and offset, 4 reserved, metricDataFormat
            reader.Stream.Position += 34;
            NumberOfHMetrics = reader.ReadUShort();
        }
    }

    /// <summary>
    /// 'maxp' table: the number of glyphs.
    /// </summary>
    public class MaxP
    {
        public ushort NumGlyphs;

        public void Load(Reader reader)
        {
            reader.ReadUInt();
            NumGlyphs = reader.ReadUShort();
        }
    }

    public class LongHorMetric
    {
        public ushort AdvanceWidth;
        public short Lsb;
    }

    /// <summary>
    /// 'hmtx' table: one advance width and left side bearing per long metric (HHea and MaxP must
    /// be set before Load).
    /// </summary>
    public class HMtx
    {
        public HHea HHea;
        public MaxP MaxP;
        public LongHorMetric[] Metrics;

        public void Load(Reader reader)
        {
            int count = HHea != null ? HHea.NumberOfHMetrics : 0;
            Metrics = new LongHorMetric[count];
            for (int i = 0; i < count; i++)
            {
                LongHorMetric metric = new LongHorMetric();
                metric.AdvanceWidth = reader.ReadUShort();
                metric.Lsb = reader.ReadShort();
                Metrics[i] = metric;
            }
        }
    }

    /// <summary>
    /// 'loca' table: Length entries, 16-bit halves of offsets when Short, else 32-bit offsets.
    /// Offsets holds them in bytes into 'glyf'.
    /// </summary>
    public class Loca
    {
        public bool Short;
        public int Length;
        public int[] Offsets;

        public void Load(Reader reader)
        {
            Offsets = new int[Length];
            for (int i = 0; i < Length; i++)
                Offsets[i] = Short ? reader.ReadUShort() * 2 : reader.ReadInt();
        }
    }

    /// <summary>
    /// 'name' table: Names[id] holds the string of that name id, Windows Unicode records first,
    /// then Macintosh Roman ones; a missing id holds "".
    /// </summary>
    public class Name
    {
        public string[] Names = new string[32];

        public void Load(Reader reader)
        {
            long start = reader.Stream.Position;
            for (int i = 0; i < Names.Length; i++) Names[i] = "";
            reader.ReadUShort();
            int count = reader.ReadUShort();
            int stringOffset = reader.ReadUShort();
            bool[] fromWindows = new bool[Names.Length];
            for (int i = 0; i < count; i++)
            {
                int platform = reader.ReadUShort();
                int encoding = reader.ReadUShort();
                int language = reader.ReadUShort();
                int id = reader.ReadUShort();
                int length = reader.ReadUShort();
                int offset = reader.ReadUShort();
                bool windows = platform == 3 && (encoding == 1 || encoding == 0);
                bool mac = platform == 1 && encoding == 0;
                if (id >= Names.Length || !(windows || mac) || fromWindows[id]) continue;
                if (windows && language != 0x409 && Names[id].Length != 0) continue;
                long next = reader.Stream.Position;
                reader.Stream.Position = start + stringOffset + offset;
                byte[] data = reader.ReadBlock(length);
                reader.Stream.Position = next;
                Names[id] = windows ? System.Text.Encoding.BigEndianUnicode.GetString(data) : System.Text.Encoding.GetEncoding(28591).GetString(data);
                fromWindows[id] = windows && language == 0x409;
            }
        }
    }

    /// <summary>
    /// 'OS/2' table: weight, selection flags, typographic and Windows metrics, code pages.
    /// </summary>
    public class OS2
    {
        public ushort Version, USWeightClass, FSSelection, USWinAscent, USWinDescent;
        public short STypoAscender, STypoDescender, SCapHeight;
        public uint[] ULCodePageRange = new uint[2];

        public void Load(Reader reader)
        {
            Version = reader.ReadUShort();
            reader.ReadShort();
            USWeightClass = reader.ReadUShort();
            // usWidthClass, fsType, 10 sub/superscript/strikeout shorts, sFamilyClass, panose[10],
            // ulUnicodeRange1-4, achVendID
            reader.Stream.Position += 2 + 2 + 20 + 2 + 10 + 16 + 4;
            FSSelection = reader.ReadUShort();
            reader.Stream.Position += 4;
            STypoAscender = reader.ReadShort();
            STypoDescender = reader.ReadShort();
            reader.ReadShort();
            USWinAscent = reader.ReadUShort();
            USWinDescent = reader.ReadUShort();
            if (Version >= 1)
            {
                ULCodePageRange[0] = reader.ReadUInt();
                ULCodePageRange[1] = reader.ReadUInt();
            }
            if (Version >= 2)
            {
                reader.ReadShort();
                SCapHeight = reader.ReadShort();
            }
        }
    }

    /// <summary>
    /// 'post' table: italic angle (16.16 fixed) and fixed-pitch flag.
    /// </summary>
    public class Post
    {
        public int ItalicAngle;
        public uint IsFixedPitch;

        public void Load(Reader reader)
        {
            reader.ReadUInt();
            ItalicAngle = reader.ReadInt();
            reader.ReadShort();
            reader.ReadShort();
            IsFixedPitch = reader.ReadUInt();
        }
    }

    public class Utils
    {
        public static bool Equals(byte[] a, byte[] b)
        {
            if (a == null || b == null || a.Length != b.Length) return false;
            for (int i = 0; i < a.Length; i++)
                if (a[i] != b[i]) return false;
            return true;
        }

        /// <summary>
        /// Table checksum: the sum of the data read as big-endian 32-bit words, the last one
        /// padded with zeros.
        /// </summary>
        public static uint Checksum(byte[] data)
        {
            uint sum = 0;
            for (int i = 0; i < data.Length; i += 4)
            {
                uint word = 0;
                for (int j = 0; j < 4; j++)
                    word = (word << 8) | (i + j < data.Length ? data[i + j] : (uint)0);
                sum += word;
            }
            return sum;
        }
    }
}
