using System.IO;
using System.IO.Compression;

namespace Obmevel.Compression.Flate
{
    /// <summary>
    /// Zlib (RFC 1950) compression as PDF's FlateDecode reads it: a two-byte header, the raw
    /// deflate data and the Adler-32 checksum of the uncompressed bytes, high byte first.
    /// </summary>
    public class Engine
    {
        /// <summary>
        /// Compresses the input from its current position to its end. The result is left
        /// positioned at its end.
        /// </summary>
        public MemoryStream Deflate(Stream input)
        {
            MemoryStream output = new MemoryStream();
            output.WriteByte(0x78);
            output.WriteByte(0x9C);
            uint a = 1, b = 0;
            byte[] buffer = new byte[8192];
            using (DeflateStream deflate = new DeflateStream(output, CompressionMode.Compress, true))
            {
                int read;
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                {
                    for (int i = 0; i < read; i++)
                    {
                        a = (a + buffer[i]) % 65521;
                        b = (b + a) % 65521;
                    }
                    deflate.Write(buffer, 0, read);
                }
            }
            uint adler = (b << 16) | a;
            output.WriteByte((byte)(adler >> 24));
            output.WriteByte((byte)(adler >> 16));
            output.WriteByte((byte)(adler >> 8));
            output.WriteByte((byte)adler);
            return output;
        }
    }
}
