/*
 * Encodes a stream, either returning a MemoryStream or writing into an output stream.
 */
using System.IO;

namespace Obmevel.Encoding
{
    public interface IEncoder
    {
        MemoryStream Encode(Stream stream);

        void Encode(Stream input, Stream output);
    }
}
