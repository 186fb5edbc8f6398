/*
 * Decodes a stream, either returning a MemoryStream or writing into an output stream.
 */
using System.IO;

namespace Obmevel.Encoding
{
    public interface IDecoder
    {
        MemoryStream Decode(Stream stream);

        void Decode(Stream input, Stream output);
    }
}
