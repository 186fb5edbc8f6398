using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Obmevel.Drawing.Imaging.Converters;

namespace Obmevel.Drawing.Imaging.Compressors
{
    /// <summary>
    /// Encodes an image, through a converter where the encoding needs raw samples. Equals tells
    /// whether two compressors give the same data.
    /// </summary>
    public interface ICompressor
    {
        CompressorType Type { get; }
        MemoryStream Compress(Image image, IConverter converter);
        bool Equals(ICompressor compressor);
    }

    /// <summary>
    /// PDF image filter. None (written as Flate), JPEG and Faxs are other names of the same values.
    /// </summary>
    public enum CompressorType
    {
        Flate,
        Dct,
        Ccitt,
        None = Flate,
        JPEG = Dct,
        Faxs = Ccitt
    }

    /// <summary>
    /// Zlib-compresses the converter's samples (FlateDecode).
    /// </summary>
    public class FlateCompressor : ICompressor
    {
        private readonly Compression.Flate.Engine _engine;

        public FlateCompressor() : this(new Compression.Flate.Engine())
        {
        }

        public FlateCompressor(Compression.Flate.Engine engine)
        {
            _engine = engine;
        }

        public CompressorType Type
        {
            get { return CompressorType.Flate; }
        }

        public MemoryStream Compress(Image image, IConverter converter)
        {
            MemoryStream samples = converter.Store(image);
            samples.Position = 0;
            return _engine.Deflate(samples);
        }

        public bool Equals(ICompressor compressor)
        {
            return compressor != null && compressor.Type == CompressorType.Flate;
        }
    }

    /// <summary>
    /// Encodes the image as a baseline colour JPEG of the given quality (0 to 100), DCTDecode.
    /// </summary>
    public class JPEGCompressor : ICompressor
    {
        private readonly int _quality;

        public JPEGCompressor(int quality)
        {
            _quality = quality;
        }

        public int Quality
        {
            get { return _quality; }
        }

        public CompressorType Type
        {
            get { return CompressorType.Dct; }
        }

        public MemoryStream Compress(Image image, IConverter converter)
        {
            ImageCodecInfo codec = null;
            foreach (ImageCodecInfo info in ImageCodecInfo.GetImageEncoders())
                if (info.FormatID == ImageFormat.Jpeg.Guid) codec = info;
            EncoderParameters parameters = new EncoderParameters(1);
            parameters.Param[0] = new EncoderParameter(Encoder.Quality, (long)_quality);
            MemoryStream result = new MemoryStream();
            using (Bitmap bitmap = new Bitmap(image))
                bitmap.Save(result, codec, parameters);
            return result;
        }

        public bool Equals(ICompressor compressor)
        {
            JPEGCompressor other = compressor as JPEGCompressor;
            return other != null && other.Quality == _quality;
        }
    }
}
