/*
 * Parses a generated PDF from its bytes for the tests and asserts its structure while doing so.
 * The constructor decodes the bytes one character per byte, follows startxref to the
 * cross-reference table, and records each object's offset and dictionary text. Find and Ref move
 * between objects by running regexes over that dictionary text. RawStream and Stream cut stream
 * bytes out of the raw array at the recorded offsets. They decrypt only after a caller has set
 * Key, which the constructor never sets.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text.RegularExpressions;
using Xunit;

/// <summary>
/// Reads back a written PDF: checks the header, the cross-reference table and the trailer, and
/// gives each object's dictionary text and (decrypted, inflated) stream data.
/// </summary>
class PdfFile
{
    /// <summary>
    /// The whole file decoded one character per byte, so any index into it is also a byte offset.
    /// </summary>
    public readonly string Text;
    /// <summary>
    /// Each object's text from its "N 0 obj" header up to its "stream" keyword or its "endobj",
    /// keyed by object number.
    /// </summary>
    public readonly Dictionary<int, string> Dicts = new Dictionary<int, string>();
    readonly byte[] _bytes;
    readonly Dictionary<int, int> _offsets = new Dictionary<int, int>();
    /// <summary>
    /// Null means no decryption; when set, RawStream derives a per-object RC4 key from it.
    /// </summary>
    public byte[] Key;

    public PdfFile(byte[] bytes)
    {
        _bytes = bytes;
        // Code page 28591 (ISO-8859-1) maps every byte to exactly one char, so offsets from the
        // xref table and string indexes line up for RawStream's Array.Copy.
        Text = System.Text.Encoding.GetEncoding(28591).GetString(bytes);
        Assert.StartsWith("%PDF-1.4\n", Text);
        Assert.EndsWith("%%EOF", Text);
        // The regex is anchored at the end of the file; if it does not match, Value is empty and
        // int.Parse throws.
        int xref = int.Parse(Regex.Match(Text, @"startxref\n(\d+)\n%%EOF$").Groups[1].Value);
        Match head = Regex.Match(Text.Substring(xref), @"^xref\n0 (\d+)\n");
        Assert.True(head.Success, "startxref points at the xref table");
        int count = int.Parse(head.Groups[1].Value);
        Assert.Equal(count, int.Parse(Regex.Match(Text, @"trailer\n<<\n/Size (\d+)").Groups[1].Value));
        // Splitting on '\n' gives one xref entry per element; entry 0 must be the free entry.
        string[] entries = Text.Substring(xref + head.Length).Split('\n');
        Assert.EndsWith(" f ", entries[0]);
        for (int id = 1; id < count; id++)
        {
            // The first ten characters of an entry are the zero-padded byte offset.
            int offset = int.Parse(entries[id].Substring(0, 10));
            Assert.StartsWith(id + " 0 obj\n", Text.Substring(offset));
            _offsets[id] = offset;
            int end = Text.IndexOf("endobj", offset);
            int stream = Text.IndexOf("stream\r\n", offset);
            // A "stream" keyword only counts if it comes before this object's own endobj;
            // otherwise a later object's stream would cut this dictionary short.
            Dicts[id] = Text.Substring(offset, (stream >= 0 && stream < end ? stream : end) - offset);
        }
        // The object-header count must be exactly the xref count minus free entry 0, so an object
        // missing from the table also fails.
        Assert.Equal(count - 1, Regex.Matches(Text, @"\n\d+ 0 obj\n").Count);
    }

    /// <summary>
    /// Returns the first matching object in Dictionary enumeration order, so callers pass patterns
    /// meant to match a single object.
    /// </summary>
    public int Find(string pattern)
    {
        foreach (var pair in Dicts)
            if (Regex.IsMatch(pair.Value, pattern)) return pair.Key;
        throw new Xunit.Sdk.XunitException("no object matches " + pattern);
    }

    public int Ref(int id, string key)
    {
        // Takes a direct reference or the first one in an array; e.g. "/Contents [ 5 0 R" gives 5.
        // If the key is absent, int.Parse throws.
        return int.Parse(Regex.Match(Dicts[id], "/" + key + @" \[? ?(\d+) 0 R").Groups[1].Value);
    }

    /// <summary>
    /// The stream's /Length bytes (data plus the closing CR), decrypted with the object's RC4 key
    /// when Key is set, without the CR.
    /// </summary>
    public byte[] RawStream(int id)
    {
        // /Length must be a direct number; it counts the data plus the trailing CR.
        int length = int.Parse(Regex.Match(Dicts[id], @"/Length (\d+)").Groups[1].Value);
        int start = Text.IndexOf("stream\r\n", _offsets[id]) + 8;
        byte[] data = new byte[length];
        Array.Copy(_bytes, start, data, 0, length);
        // Decryption covers the whole length, so the CR check below runs on decrypted bytes.
        if (Key != null) data = RC4(ObjectKey(id), data);
        Assert.Equal(13, data[length - 1]);
        Array.Resize(ref data, length - 1);
        return data;
    }

    /// <summary>
    /// RawStream, inflated when the filter is FlateDecode (zlib header and Adler-32 checked).
    /// </summary>
    public byte[] Stream(int id)
    {
        byte[] data = RawStream(id);
        if (!Regex.IsMatch(Dicts[id], @"/Filter \[? ?/FlateDecode")) return data;
        // 0x78 is the zlib header's first byte; DeflateStream wants raw deflate, so the 2 header
        // bytes and the 4 Adler-32 bytes are cut off (offset 2, length minus 6).
        Assert.Equal(0x78, data[0]);
        var output = new MemoryStream();
        using (var inflate = new DeflateStream(new MemoryStream(data, 2, data.Length - 6), CompressionMode.Decompress))
            inflate.CopyTo(output);
        byte[] plain = output.ToArray();
        uint a = 1, b = 0;
        // Adler-32: a starts at 1 and sums the bytes, b sums the running a's, both mod 65521; e.g.
        // the single byte 97 gives a=98, b=98, so the value is 0x00620062.
        foreach (byte x in plain) { a = (a + x) % 65521; b = (b + a) % 65521; }
        // The checksum is stored big-endian in the last four bytes.
        uint adler = (uint)(data[data.Length - 4] << 24 | data[data.Length - 3] << 16 | data[data.Length - 2] << 8 | data[data.Length - 1]);
        Assert.Equal((b << 16) | a, adler);
        return plain;
    }

    public string PageContent(int page)
    {
        return System.Text.Encoding.GetEncoding(28591).GetString(Stream(Ref(page, "Contents")));
    }

    /// <summary>
    /// The input is the file key, then the object number's low three bytes little-endian, then two
    /// generation bytes left at zero; the 16-byte MD5 of that is the whole RC4 key.
    /// </summary>
    byte[] ObjectKey(int id)
    {
        byte[] input = new byte[Key.Length + 5];
        Key.CopyTo(input, 0);
        input[Key.Length] = (byte)id; input[Key.Length + 1] = (byte)(id >> 8); input[Key.Length + 2] = (byte)(id >> 16);
        using (var md5 = System.Security.Cryptography.MD5.Create()) return md5.ComputeHash(input);
    }

    /// <summary>
    /// Key scheduling swaps through a 256-byte state, then each data byte is XORed with the next
    /// keystream byte, so the same call encrypts and decrypts. The key must be non-empty.
    /// </summary>
    public static byte[] RC4(byte[] key, byte[] data)
    {
        byte[] s = new byte[256];
        for (int i = 0; i < 256; i++) s[i] = (byte)i;
        for (int i = 0, j = 0; i < 256; i++)
        {
            j = (j + s[i] + key[i % key.Length]) & 255;
            byte t = s[i]; s[i] = s[j]; s[j] = t;
        }
        byte[] result = new byte[data.Length];
        for (int n = 0, i = 0, j = 0; n < data.Length; n++)
        {
            i = (i + 1) & 255; j = (j + s[i]) & 255;
            byte t = s[i]; s[i] = s[j]; s[j] = t;
            result[n] = (byte)(data[n] ^ s[(s[i] + s[j]) & 255]);
        }
        return result;
    }
}
