/*
 * xUnit tests that build documents through the Obmevel drawing API, generate them into memory and
 * read them back with PdfFile. They check object dictionaries and content-stream operators: subset
 * font embedding, table and grid layout, rich text parsing, image embedding, shape painting,
 * metafile playback, outlines and links, and user-password encryption. Every document comes from
 * NewDocument, which registers DejaVu Sans from a fixed system path, so the tests need that font
 * file. Content streams are compressed, so PageContent goes through PdfFile.Stream's inflate and
 * Adler-32 check.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using Obmevel.Drawing;
using Obmevel.Drawing.Layout;
using Obmevel.Drawing.Imaging.Compressors;
using Obmevel.Drawing.Imaging.Converters;
using Obmevel.PDF;
using Xunit;
using Text = Obmevel.Drawing.Layout.Text.Text;

public class PdfTests
{
    /// <summary>
    /// Absolute path; on a machine without this font file, every test fails at RegisterFont.
    /// </summary>
    const string FontFile = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf";

    static Document NewDocument()
    {
        var doc = new Document();
        doc.Options.Compress = true;
        doc.RegisterFont(FontFile, "DejaVu Sans", FontStyle.Regular);
        return doc;
    }

    /// <summary>
    /// Black brush with a regular-style font; callers change Pen, Brush or LocalFont where a test
    /// needs it.
    /// </summary>
    static Style NewStyle(float size, string font = "DejaVu Sans")
    {
        var style = new Style();
        style.LocalFont = new LocalFont(font, size, FontStyle.Regular);
        style.Brush = Brushes.Black;
        return style;
    }

    /// <summary>
    /// Measure runs before Draw here, as it does everywhere in these tests, and the Text is
    /// returned so its measured box can be checked.
    /// </summary>
    static Text AddText(IGraphics g, string content, float left, float top, float width, string font = "DejaVu Sans")
    {
        var text = new Text();
        text.Style = NewStyle(12, font);
        text.AddContent(content);
        text.Left = left; text.Top = top; text.Width = width;
        text.Measure(g);
        text.Draw(g);
        return text;
    }

    /// <summary>
    /// Constructing PdfFile already asserts the header, the xref table, the trailer and every
    /// object offset.
    /// </summary>
    static PdfFile Generate(Document doc)
    {
        var output = new MemoryStream();
        doc.Generate(output);
        return new PdfFile(output.ToArray());
    }

    [Fact]
    public void TextIsWrittenWithAnEmbeddedSubsetFont()
    {
        var doc = NewDocument();
        doc.Options.SubsetFonts = true;
        var page = doc.Pages.AddPage();
        AddText(page.Graphics, "Invoice voice", 40, 40, 500);
        var pdf = Generate(doc);

        // The trailing newline keeps "/Type /Pages" of the page tree from matching.
        int pageId = pdf.Find("/Type /Page\n");
        Assert.Matches(@"/Filter \[? ?/FlateDecode", pdf.Dicts[pdf.Ref(pageId, "Contents")]);
        // Each new character takes the next code from 'A' on, so "Invoice voice" shows as these
        // codes, the space moving the text position.
        Assert.Matches(@"BT\n0 0 0 rg 1 0 0 1 40 [\d.]+ Tm /F1 12 Tf \(ABCDEFG\) Tj [\d.]+ 0 Td \(CDEFG\) Tj", pdf.PageContent(pageId));
        int font = pdf.Find("/Subtype /TrueType");
        Assert.Contains("/BaseFont /DejaVuSans", pdf.Dicts[font]);
        Assert.Matches(@"/FirstChar 65\n/LastChar 71", pdf.Dicts[font]);
        // Glyph names follow first use, so code 65 is I, 66 is n, and so on up to 71 for e;
        // "voice" reuses codes C to G.
        Assert.Matches(@"/Differences \[ ?65 /I /n /v /o /i /c /e ?\]", pdf.Dicts[pdf.Ref(font, "Encoding")]);
        int fontFile = pdf.Ref(pdf.Ref(font, "FontDescriptor"), "FontFile2");
        byte[] subset = pdf.Stream(fontFile);
        // The embedded subset must be under a quarter of the full font file's size.
        Assert.True(subset.Length < new FileInfo(FontFile).Length / 4, "only the used glyphs are kept");
        // The bytes 0 1 0 0 start a TrueType font file.
        Assert.Equal(new byte[] { 0, 1, 0, 0 }, new[] { subset[0], subset[1], subset[2], subset[3] });

        // Simulated bold italic (stretch 1.15, shear 0.35): the second line starts back at x 40, so
        // its Td takes back the shear of the line drop before the stretch. A text whose font is not
        // registered, drawn first, draws nothing.
        doc = NewDocument();
        doc.RegisterFont(FontFile, "DejaVu Sans", FontStyle.Bold | FontStyle.Italic);
        var g = doc.Pages.AddPage().Graphics;
        // Because the unregistered font draws nothing, DejaVu Sans still becomes F1 and its text
        // is coded A and B.
        foreach (string name in new[] { "Missing Sans", "DejaVu Sans" })
        {
            var text = new Text();
            text.Style = NewStyle(12);
            text.Style.LocalFont = new LocalFont(name, 12, FontStyle.Bold | FontStyle.Italic);
            text.AddContent("a\rb");
            text.Left = 40; text.Top = 40; text.Width = 500;
            text.Measure(g);
            text.Draw(g);
        }
        pdf = Generate(doc);
        Match td = Regex.Match(pdf.PageContent(pdf.Find("/Type /Page\n")), @"1.15 0 0.35 1 40 [\d.]+ Tm /F1 12 Tf \(A\) Tj ([\d.]+) (-[\d.]+) Td \(B\) Tj");
        Assert.True(td.Success);
        // The Td x must equal -0.35 times the Td y over 1.15 to two decimals; e.g. a y of -14
        // gives 0.35*14/1.15 ≈ 4.26.
        Assert.Equal(-0.35 * double.Parse(td.Groups[2].Value, CultureInfo.InvariantCulture) / 1.15, double.Parse(td.Groups[1].Value, CultureInfo.InvariantCulture), 2);

        // A monospaced font lists few metrics; the glyphs past them take the last advance width,
        // so "Total " moves the text 6 * 0.602 * 12.
        var mono = NewDocument();
        mono.RegisterFont("/usr/share/fonts/truetype/dejavu/DejaVuSansMono.ttf", "DejaVu Sans Mono", FontStyle.Regular);
        AddText(mono.Pages.AddPage().Graphics, "Total 10", 40, 40, 500, "DejaVu Sans Mono");
        var monoPdf = Generate(mono);
        // "Total" has five distinct characters (T o t a l), hence ABCDE; 6 * 0.602 * 12 = 43.344.
        Assert.Matches(@"/F1 12 Tf \(ABCDE\) Tj 43\.34\d* 0 Td", monoPdf.PageContent(monoPdf.Find("/Type /Page\n")));
    }

    [Fact]
    public void TableCellsSitInsideBordersAndPaddings()
    {
        var doc = NewDocument();
        var g = doc.Pages.AddPage().Graphics;
        var table = new Obmevel.Drawing.Layout.Table.Table();
        // A width of 402 minus the 1-point inner half of the 2-point border on each side leaves
        // 400, so 25% is 100 and 75% is 300.
        table.Left = 50; table.Top = 100; table.Width = 402;
        table.Borders = new Borders(2, Color.Black, DashStyle.Solid);
        table.CellBorders = new Borders(1, Color.Gray, DashStyle.Solid);
        table.CellPaddings = new Paddings(5);
        var row = table.AddRow();
        var left = row.AddCell();
        left.WidthPercentage = 25;
        left.VerticalAlignment = VerticalAlignment.Middle;
        var one = left.AddText();
        one.Style = NewStyle(10);
        one.AddContent("one line");
        var right = row.AddCell();
        right.WidthPercentage = 75;
        var two = right.AddText();
        two.Style = NewStyle(10);
        two.AddContent("first line\rsecond line");
        table.Measure(g);

        // The table border takes half its width inside; cells share the rest by percentage.
        Assert.Equal(1f, left.Left);
        Assert.Equal(100f, left.Width);
        Assert.Equal(101f, right.Left);
        Assert.Equal(300f, right.Width);
        // Text sits half a cell border plus the padding inside its cell.
        Assert.Equal(5.5f, two.Left);
        Assert.Equal(5.5f, two.Top);
        Assert.Equal(289f, two.Width);
        // The cell is the text plus 5.5 above and 5.5 below.
        Assert.Equal(two.Height + 11, right.Height, 3);
        Assert.Equal(right.Height, left.Height);
        // The one-line cell is centred in the row made tall by the two-line cell.
        Assert.Equal(5.5f + (two.Height - one.Height) / 2, one.Top, 3);
        // The row plus the 1-point inner half of the table border above and below.
        Assert.Equal(1 + right.Height + 1, table.Height, 3);

        table.Draw(g);
        table.DropLayout();
        // DropLayout clears the measured layout after drawing, so the width reads 0 again.
        Assert.Equal(0f, table.Width);
        var pdf = Generate(doc);
        string content = pdf.PageContent(pdf.Find("/Type /Page\n"));
        // The 2 and 1 point table and cell border widths appear as line-width operators.
        Assert.Contains("2 w", content);
        Assert.Contains("1 w", content);
        // Borders are drawn as separate stroked lines, and this layout gives exactly twelve of
        // them.
        Assert.Equal(12, Regex.Matches(content, @" l S").Count);
    }

    [Fact]
    public void GridCellSpanningTwoRowsEndsWithTheSecondRow()
    {
        var g = NewDocument().Pages.AddPage().Graphics;
        var grid = new Obmevel.Drawing.Layout.Grid.Grid();
        grid.Width = 400;
        grid.CellSpacings = new Spacings { Top = 4, Bottom = 4 };
        grid.AddColumn();
        grid.AddColumn();
        var first = grid.AddRow();
        var second = grid.AddRow();
        var span = first.AddCell();
        span.RowSpan = 2;
        var text = span.AddText();
        text.Style = NewStyle(10);
        // Four lines in one cell spanning both rows, while the other cells stay empty.
        text.AddContent("a\rb\rc\rd");
        first.AddCell();
        var below = second.AddCell();
        grid.Measure(g);

        // The spanning cell's text and spacings alone set the height; both cells end at the
        // second row's bottom.
        Assert.Equal(4 + text.Height + 4, grid.Height, 3);
        Assert.Equal(below.Top + below.Height, span.Top + span.Height, 3);
    }

    [Fact]
    public void RichContentSkipsAFontSizeItCannotRead()
    {
        // The unreadable size keeps the current one, and the rest of the content is still read.
        var text = new Text();
        text.AddRichContent("Total <font size=\"12pt\">due</font>");
        // The bad size attribute does not stop parsing, so "due" after it still adds atoms, for
        // nine in all.
        Assert.Equal(9, text.Atoms.Size);
    }

    [Fact]
    public void ImagesAreEmbeddedOnceAsFlateAndAsJpeg()
    {
        var doc = NewDocument();
        var g = doc.Pages.AddPage().Graphics;
        // Pixel (x, y) has red 10x, green 100 + y and blue 200, which gives the expected sample
        // bytes below.
        var bitmap = new Bitmap(3, 2);
        for (int x = 0; x < 3; x++)
            for (int y = 0; y < 2; y++)
                bitmap.SetPixel(x, y, Color.FromArgb(10 * x, 100 + y, 200));
        g.DrawImage(bitmap, 10, 10, 30, 20);
        g.DrawImage(bitmap, 50, 10, 30, 20);
        g.DrawImage(bitmap, 80, 90, 10, 60, 40);
        var pdf = Generate(doc);

        // Three draws but only two image objects: a Flate one and a DCT one.
        Assert.Equal(2, Regex.Matches(pdf.Text, "/Subtype /Image").Count);
        int flate = pdf.Find("/Filter /FlateDecode\n/ColorSpace /DeviceRGB");
        Assert.Matches(@"/Width 3\n/Height 2\n", pdf.Dicts[flate]);
        // Samples are RGB triples row by row from the top, with no row padding.
        Assert.Equal(new byte[] { 0, 100, 200, 10, 100, 200, 20, 100, 200, 0, 101, 200, 10, 101, 200, 20, 101, 200 }, pdf.Stream(flate));
        byte[] jpeg = pdf.RawStream(pdf.Find("/Filter /DCTDecode"));
        // ToUInt16 reads little-endian, so 0xD8FF is the JPEG start marker FF D8 and 0xD9FF the
        // end marker FF D9.
        Assert.Equal(0xD8FF, BitConverter.ToUInt16(jpeg, 0));
        Assert.Equal(0xD9FF, BitConverter.ToUInt16(jpeg, jpeg.Length - 2));
        // Each of the three draws places an image with its own Do operator.
        Assert.Equal(3, Regex.Matches(pdf.PageContent(pdf.Find("/Type /Page\n")), @"/I\d+ Do").Count);

        // The plain and the inverted black-and-white converter give two images of opposite bits,
        // and a white colour key is the 1-bit sample white takes in each.
        doc = NewDocument();
        g = doc.Pages.AddPage().Graphics;
        g.DrawImage(bitmap, new BWConverter(120, false), new FlateCompressor(), 10, 10, 30, 20, Color.White);
        g.DrawImage(bitmap, new BWConverter(120, true), new FlateCompressor(), 50, 10, 30, 20, Color.White);
        pdf = Generate(doc);
        // Each 3-pixel row packs into one byte, so two rows give two bytes.
        Assert.Equal(new byte[] { 0x0F, 0x0F }, pdf.Stream(pdf.Find(@"/Mask \[ ?1 1 ?\]")));
        Assert.Equal(new byte[] { 0xEF, 0xEF }, pdf.Stream(pdf.Find(@"/Mask \[ ?0 0 ?\]")));
    }

    [Fact]
    public void ShapesPaintByTheirFillAndStrokeFlags()
    {
        var doc = NewDocument();
        var g = doc.Pages.AddPage().Graphics;
        var shape = new Obmevel.Drawing.Layout.Shape.Shape();
        shape.Left = 20; shape.Top = 20; shape.Width = 300; shape.Height = 200;
        shape.Paddings = new Paddings(10);
        var style = NewStyle(10);
        style.Pen = new Pen(Color.Red, 3);
        style.Brush = new SolidBrush(Color.Blue);
        var rectangle = shape.AddRectangle();
        rectangle.X = 5; rectangle.Y = 6; rectangle.Width = 50; rectangle.Height = 40;
        rectangle.Style = style;
        rectangle.Fill = true;
        var ellipse = shape.AddEllipse();
        ellipse.Style = style;
        ellipse.X = 100; ellipse.Width = 60; ellipse.Height = 30;
        shape.Measure(g);
        shape.Draw(g);
        g.Pen = new Pen(Color.Green, 1);
        g.DrawRoundRect(10, 300, 100, 50, 5, 5, PaintMode.Stroke);
        var pdf = Generate(doc);

        string content = pdf.PageContent(pdf.Find("/Type /Page\n"));
        // The rectangle is filled and stroked at the shape's padded origin (page y is flipped).
        Assert.Matches(@"35 756 m 85 756 l 85 716 l 35 716 l h\s*B\*", content);
        Assert.Contains("0 0 1 rg", content);
        Assert.Contains("1 0 0 RG", content);
        // The ellipse is only stroked; PaintMode.Stroke outlines the round rectangle.
        Assert.Matches(@"\n190 747 m [^\n]* c h S \n", content);
        // Color.Green's 128 over 255 gives 0.501; the round rectangle's path starts 2.5 right of x
        // 10 at the top edge, 792 - 300 = 492.
        Assert.Matches(@"0 0.501 0 RG 1 w [^\n]* 12.5 492 m [^\n]* c h S", content);
    }

    [Fact]
    public void MetafileRestoresTheNamedSaveAndPlaysOnPastAnEmptyOne()
    {
        // A one-inch placeable metafile: a RestoreDC(-1) with no SaveDC before it, then a line
        // from corner to corner drawn with the restored one-inch window.
        var wmf = new MemoryStream();
        var w = new BinaryWriter(wmf);
        // Placeable key, then a zero handle.
        w.Write(0x9AC6CDD7u); w.Write((short)0);
        // Bounding box left 0, top 0, right 1440, bottom 1440, then 1440 units per inch, so the
        // box is one inch square.
        w.Write((short)0); w.Write((short)0); w.Write((short)1440); w.Write((short)1440); w.Write((short)1440);
        // Zero reserved word and checksum (6 bytes), then an 18-byte standard header left zero.
        w.Write(new byte[6 + 18]);
        // Each record is its size in 16-bit words as an int, then the function and its parameters;
        // 4 words is 8 bytes.
        w.Write(4); w.Write((short)0x0127); w.Write((short)-1);
        // SaveDC, a window half as wide and high, then RestoreDC(1) back to the first save.
        w.Write(3); w.Write((short)0x001E);
        w.Write(5); w.Write((short)0x020C); w.Write((short)720); w.Write((short)720);
        w.Write(4); w.Write((short)0x0127); w.Write((short)1);
        w.Write(5); w.Write((short)0x0214); w.Write((short)0); w.Write((short)0);
        w.Write(5); w.Write((short)0x0213); w.Write((short)1440); w.Write((short)1440);
        // A three-word record with function 0 ends the metafile.
        w.Write(3); w.Write((short)0);
        var doc = NewDocument();
        var metafile = new Obmevel.WMF.Metafile();
        metafile.Stream = wmf;
        metafile.Playback(doc.Pages.AddPage().Graphics, 10, 10, 100);
        var pdf = Generate(doc);

        // The diagonal spans 72 points each way, one inch: 10 to 82 across and 782 to 710 down the
        // flipped page, which shows the one-inch window restored.
        Assert.Matches(@"10 782 m 82 710 l S", pdf.PageContent(pdf.Find("/Type /Page\n")));
    }

    [Fact]
    public void OutlineAndLinkGoToTheSecondPage()
    {
        var doc = NewDocument();
        var first = doc.Pages.AddPage();
        var second = doc.Pages.AddPage();
        // The open outline item targets the second page at y 700.
        doc.Outlines.Content.Add(new Outline("Totals", new Obmevel.PDF.Atoms.Destination(second, 0, 700), true));
        doc.Outlines.Content[0].Content.Add(new Outline("Net", null, false));
        // A third page added through the array form, counted in the page tree below.
        doc.Pages.Content.Add(new[] { new Page() });
        var g = first.Graphics;
        g.StartHyperlink(1, 0, 0);
        g.HyperlinkArea(40, 40, 100, 20);
        g.EndHyperlink();
        var pdf = Generate(doc);

        // Takes the second page object in file order as the second page.
        int secondId = int.Parse(Regex.Matches(pdf.Text, @"(\d+) 0 obj\n<<\n/Type /Page\n")[1].Groups[1].Value);
        int root = pdf.Ref(pdf.Find("/Type /Catalog"), "Outlines");
        int item = pdf.Ref(root, "First");
        Assert.Contains("/Title (Totals)", pdf.Dicts[item]);
        Assert.Matches(@"/Dest \[ ?" + secondId + @" 0 R /XYZ 0 700", pdf.Dicts[item]);
        int link = pdf.Find("/Subtype /Link");
        // The link area's y runs from 792 - 40 - 20 = 732 up to 752.
        Assert.Matches(@"/Rect \[ ?40 732 140 752 ?\]", pdf.Dicts[link]);
        int action = pdf.Ref(link, "A");
        // Hyperlink target 1 resolves to the second page, with a y of 0 flipped to the page top,
        // 792.
        Assert.Matches(@"/S /GoTo\n/D \[ ?" + secondId + @" 0 R /XYZ 0 792", pdf.Dicts[action]);
        Assert.Contains("/Annots [ " + link + " 0 R ]", pdf.Dicts[pdf.Find("/Type /Page\n")]);
        // The open "Totals" and its child "Net" are both visible.
        Assert.Contains("/Count 2", pdf.Dicts[root]);
        // A page added as an array is written in the page tree.
        int tree = pdf.Ref(pdf.Find("/Type /Catalog"), "Pages");
        // All three pages name the same page tree as their parent.
        Assert.Equal(3, Regex.Matches(pdf.Text, @"/Type /Page\n/Parent " + tree + " 0 R").Count);
    }

    [Fact]
    public void UserPasswordEncryptsEveryStream()
    {
        var doc = NewDocument();
        doc.Options.Encrypt = true;
        doc.Encrypt.User = "secret";
        doc.Encrypt.Owner = "owner";
        AddText(doc.Pages.AddPage().Graphics, "Paid", 40, 40, 500);
        var pdf = Generate(doc);

        int encrypt = int.Parse(Regex.Match(pdf.Text, @"/Encrypt (\d+) 0 R").Groups[1].Value);
        string dict = pdf.Dicts[encrypt];
        // 128-bit key, revision 3 and version 2 of the standard handler.
        Assert.Matches(@"/Filter /Standard\n/Length 128\n/R 3\n/V 2\n", dict);
        byte[] o = Hex(Regex.Match(dict, "/O <([0-9A-F]+)>").Groups[1].Value);
        byte[] u = Hex(Regex.Match(dict, "/U <([0-9A-F]+)>").Groups[1].Value);
        int p = int.Parse(Regex.Match(dict, @"/P (-?\d+)").Groups[1].Value);
        // Standard security handler, revision 3, with no file identifier.
        byte[] pad = { 0x28, 0xBF, 0x4E, 0x5E, 0x4E, 0x75, 0x8A, 0x41, 0x64, 0x00, 0x4E, 0x56, 0xFF, 0xFA, 0x01, 0x08, 0x2E, 0x2E, 0x00, 0xB6, 0xD0, 0x68, 0x3E, 0x80, 0x2F, 0x0C, 0xA9, 0xFE, 0x64, 0x53, 0x69, 0x7A };
        var input = new MemoryStream();
        input.Write(System.Text.Encoding.ASCII.GetBytes("secret"), 0, 6);
        // "secret" is 6 bytes, so 26 pad bytes bring the password to 32.
        input.Write(pad, 0, 26);
        input.Write(o, 0, 32);
        // P goes in as the four bytes BitConverter gives, and no file identifier follows.
        input.Write(BitConverter.GetBytes(p), 0, 4);
        var md5 = System.Security.Cryptography.MD5.Create();
        byte[] key = md5.ComputeHash(input.ToArray());
        // 50 further MD5 passes over the full 16-byte key.
        for (int i = 0; i < 50; i++) key = md5.ComputeHash(key);
        // The U check is RC4 of MD5(pad) under the key, then 19 passes with every key byte XORed
        // with the pass number; only U's first 16 bytes are compared.
        byte[] check = PdfFile.RC4(key, md5.ComputeHash(pad));
        for (int i = 1; i <= 19; i++)
        {
            byte[] k = new byte[16];
            for (int j = 0; j < 16; j++) k[j] = (byte)(key[j] ^ i);
            check = PdfFile.RC4(k, check);
        }
        Assert.Equal(check, new ArraySegment<byte>(u, 0, 16));

        // From here RawStream decrypts each stream with its per-object key.
        pdf.Key = key;
        // "Paid" coded as ABCD shows that the stream decrypted and inflated correctly.
        Assert.Matches(@"BT\n0 0 0 rg .* Tf \(ABCD\) Tj", pdf.PageContent(pdf.Find("/Type /Page\n")));
    }

    /// <summary>
    /// Two hex digits per byte; with an odd length the last digit is dropped.
    /// </summary>
    static byte[] Hex(string hex)
    {
        byte[] bytes = new byte[hex.Length / 2];
        for (int i = 0; i < bytes.Length; i++) bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
        return bytes;
    }
}
