/*
 * Static tables are built once, when the type is first used. Table tags are four ASCII bytes each,
 * compared against the tags in a font's table directory. AGLNames maps a Unicode code point to its
 * glyph name, taken from three space-separated lists. In the Ascii and Latin1 lists the position
 * of a word decides its code point. In the Others list each name comes after its code point,
 * written in hex.
 */
namespace Obmevel.TTF
{
    using Obmevel.Collections;

    /// <summary>
    /// Table tags, the entry selector of the table directory and the Adobe Glyph List names of
    /// the characters that simple font encodings name in /Differences.
    /// </summary>
    public class Defs
    {
        public static readonly byte[] TagCMap = Tag("cmap");
        public static readonly byte[] TagHead = Tag("head");
        public static readonly byte[] TagLoca = Tag("loca");
        public static readonly byte[] TagHHea = Tag("hhea");
        public static readonly byte[] TagMaxP = Tag("maxp");
        public static readonly byte[] TagHMtx = Tag("hmtx");
        public static readonly byte[] TagName = Tag("name");
        public static readonly byte[] TagOS2 = Tag("OS/2");
        public static readonly byte[] TagPost = Tag("post");
        public static readonly byte[] TagGlyf = Tag("glyf");
        /// <summary>
        /// Tags are always four bytes, so this name is padded with a trailing space.
        /// </summary>
        public static readonly byte[] TagCVT = Tag("cvt ");
        public static readonly byte[] TagFPGM = Tag("fpgm");
        public static readonly byte[] TagPrep = Tag("prep");

        /// <summary>
        /// EntrySelector[n] is the largest power of two exponent with 2^e &lt;= n.
        /// </summary>
        public static readonly int[] EntrySelector = { 0, 0, 1, 1, 2, 2, 2, 2, 3, 3, 3, 3, 3, 3, 3, 3, 4 };

        /// <summary>
        /// GlyphNames reads only constants, so the order of the static initializers does not matter
        /// here.
        /// </summary>
        public static readonly StringHash AGLNames = GlyphNames();

        private static byte[] Tag(string tag)
        {
            // Each character of the tag gives one byte.
            return System.Text.Encoding.ASCII.GetBytes(tag);
        }

        /// <summary>
        /// The 95 words map in order to 0x20 through 0x7E, so "A", at index 33, maps to 0x41.
        /// </summary>
        private const string Ascii =
            "space exclam quotedbl numbersign dollar percent ampersand quotesingle parenleft parenright " +
            "asterisk plus comma hyphen period slash zero one two three four five six seven eight nine " +
            "colon semicolon less equal greater question at A B C D E F G H I J K L M N O P Q R S T U V " +
            "W X Y Z bracketleft backslash bracketright asciicircum underscore grave a b c d e f g h i j " +
            "k l m n o p q r s t u v w x y z braceleft bar braceright asciitilde";

        /// <summary>
        /// Mapped in order from 0xA0, so "Agrave", at index 32, maps to 0xC0.
        /// </summary>
        private const string Latin1 =
            "space exclamdown cent sterling currency yen brokenbar section dieresis copyright " +
            "ordfeminine guillemotleft logicalnot hyphen registered macron degree plusminus " +
            "twosuperior threesuperior acute mu paragraph periodcentered cedilla onesuperior " +
            "ordmasculine guillemotright onequarter onehalf threequarters questiondown Agrave Aacute " +
            "Acircumflex Atilde Adieresis Aring AE Ccedilla Egrave Eacute Ecircumflex Edieresis Igrave " +
            "Iacute Icircumflex Idieresis Eth Ntilde Ograve Oacute Ocircumflex Otilde Odieresis " +
            "multiply Oslash Ugrave Uacute Ucircumflex Udieresis Yacute Thorn germandbls agrave aacute " +
            "acircumflex atilde adieresis aring ae ccedilla egrave eacute ecircumflex edieresis igrave " +
            "iacute icircumflex idieresis eth ntilde ograve oacute ocircumflex otilde odieresis divide " +
            "oslash ugrave uacute ucircumflex udieresis yacute thorn ydieresis";

        /// <summary>
        /// Pairs of a hex code point and a name, so "0152 OE" maps 0x152 to "OE".
        /// </summary>
        private const string Others =
            "0152 OE 0153 oe 0160 Scaron 0161 scaron 0178 Ydieresis 017D Zcaron 017E zcaron " +
            "0192 florin 02C6 circumflex 02DC tilde 2013 endash 2014 emdash 2018 quoteleft " +
            "2019 quoteright 201A quotesinglbase 201C quotedblleft 201D quotedblright " +
            "201E quotedblbase 2020 dagger 2021 daggerdbl 2022 bullet 2026 ellipsis 2030 perthousand " +
            "2039 guilsinglleft 203A guilsinglright 20AC Euro 2122 trademark 25A0 filledbox " +
            "25A1 H22073 25CB circle 25CF H18533";

        private static StringHash GlyphNames()
        {
            StringHash names = new StringHash();
            // The words must be separated by single spaces; an extra space would give an empty
            // word and shift every later code point by one.
            string[] ascii = Ascii.Split(' ');
            for (int i = 0; i < ascii.Length; i++) names.Add(0x20 + i, ascii[i]);
            string[] latin1 = Latin1.Split(' ');
            for (int i = 0; i < latin1.Length; i++) names.Add(0xA0 + i, latin1[i]);
            string[] others = Others.Split(' ');
            // The list must have an even number of words, or others[i + 1] runs past the end.
            for (int i = 0; i < others.Length; i += 2)
                names.Add(int.Parse(others[i], System.Globalization.NumberStyles.HexNumber), others[i + 1]);
            return names;
        }
    }
}
