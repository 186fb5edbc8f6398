using System.IO;

namespace Obmevel.Encoding.Ascii85
{
    /// <summary>
    /// ASCII base-85 encoding as PDF's ASCII85Decode reads it: each four bytes become five
    /// characters from '!' to 'u', four zero bytes become 'z', a last group of n bytes gives n + 1
    /// characters, and "~>" ends the data.
    /// </summary>
    public class Encoder : IEncoder
    {
        public MemoryStream Encode(Stream stream)
        {
            MemoryStream output = new MemoryStream();
            Encode(stream, output);
            return output;
        }

        /// <summary>
        /// Encodes the input from its current position to its end.
        /// </summary>
        public void Encode(Stream input, Stream output)
        {
            byte[] group = new byte[4];
            byte[] chars = new byte[5];
            int count;
            while ((count = ReadGroup(input, group)) > 0)
            {
                uint value = ((uint)group[0] << 24) | ((uint)group[1] << 16) | ((uint)group[2] << 8) | group[3];
                if (count == 4 && value == 0)
                {
                    output.WriteByte((byte)'z');
                    continue;
                }
                for (int i = 4; i >= 0; i--)
                {
                    chars[i] = (byte)('!' + value % 85);
                    value /= 85;
                }
                output.Write(chars, 0, count + 1);
            }
            output.WriteByte((byte)'~');
            output.WriteByte((byte)'>');
        }

        /// <summary>
        /// Reads up to four bytes, zero-filling the rest of the group; returns how many were read.
        /// </summary>
        private static int ReadGroup(Stream input, byte[] group)
        {
            int count = 0;
            int b;
            while (count < 4 && (b = input.ReadByte()) != -1) group[count++] = (byte)b;
            for (int i = count; i < 4; i++) group[i] = 0;
            return count;
        }
    }
}
