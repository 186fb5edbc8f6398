/*
 * Reads unsigned and signed 16- and 32-bit integers and byte blocks from the wrapped stream, most
 * significant byte first. Running out of data throws EndOfStreamException instead of returning a
 * partial value.
 */
namespace Obmevel.TTF
{
    using System.IO;

    /// <summary>
    /// Reads values most significant byte first, the byte order of font files; the twin of
    /// Writer.
    /// </summary>
    public class Reader
    {
        private readonly Stream _stream;

        public Reader(Stream stream)
        {
            _stream = stream;
        }

        public Stream Stream
        {
            get { return _stream; }
        }

        private int Next()
        {
            int b = _stream.ReadByte();
            if (b < 0) throw new EndOfStreamException();
            return b;
        }

        public ushort ReadUShort()
        {
            // C# evaluates operands from left to right, so the first byte becomes the high byte:
            // 0x01 0x02 gives 0x0102.
            return (ushort)((Next() << 8) | Next());
        }

        public short ReadShort()
        {
            // The cast reinterprets the bits, so 0xFFFF gives -1.
            return (short)ReadUShort();
        }

        public uint ReadUInt()
        {
            return ((uint)ReadUShort() << 16) | ReadUShort();
        }

        public int ReadInt()
        {
            return (int)ReadUInt();
        }

        public byte[] ReadBlock(int size)
        {
            byte[] buffer = new byte[size];
            ReadBlock(buffer, 0, size);
            return buffer;
        }

        public void ReadBlock(byte[] buffer, int size)
        {
            ReadBlock(buffer, 0, size);
        }

        public void ReadBlock(byte[] buffer, int offset, int size)
        {
            while (size > 0)
            {
                // Stream.Read may return fewer bytes than asked for, so the loop repeats until
                // size bytes have arrived.
                int read = _stream.Read(buffer, offset, size);
                if (read <= 0) throw new EndOfStreamException();
                offset += read;
                size -= read;
            }
        }
    }
}
