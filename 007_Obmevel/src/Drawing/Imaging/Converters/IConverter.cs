using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace Obmevel.Drawing.Imaging.Converters
{
    /// <summary>
    /// Turns a bitmap into the raw samples of one colour space. Equals tells whether two
    /// converters give the same samples, so an image already written that way is reused.
    /// </summary>
    public interface IConverter
    {
        ConverterType Type { get; }
        MemoryStream Store(Image image);
        bool Equals(IConverter converter);
    }

    /// <summary>
    /// Colour space of converted samples. BW, Binary and Fax name the one-bit space, Gray the
    /// eight-bit grey space.
    /// </summary>
    public enum ConverterType
    {
        RGB,
        GrayScale,
        BlackWhite,
        Indexed,
        BW = BlackWhite,
        Binary = BlackWhite,
        Fax = BlackWhite,
        Gray = GrayScale
    }

    /// <summary>
    /// The default converter: 8-bit red, green and blue samples, rows top-down without padding.
    /// </summary>
    public class RGBConverter : IConverter
    {
        public ConverterType Type
        {
            get { return ConverterType.RGB; }
        }

        public MemoryStream Store(Image image)
        {
            Bitmap source = new Bitmap(image);
            int width = source.Width, height = source.Height;
            BitmapData data = source.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
            byte[] row = new byte[data.Stride];
            byte[] rgb = new byte[width * 3];
            MemoryStream result = new MemoryStream(width * height * 3);
            for (int y = 0; y < height; y++)
            {
                System.Runtime.InteropServices.Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, data.Stride);
                // Format24bppRgb keeps blue, green, red in that order.
                for (int x = 0; x < width; x++)
                {
                    rgb[x * 3] = row[x * 3 + 2];
                    rgb[x * 3 + 1] = row[x * 3 + 1];
                    rgb[x * 3 + 2] = row[x * 3];
                }
                result.Write(rgb, 0, rgb.Length);
            }
            source.UnlockBits(data);
            source.Dispose();
            return result;
        }

        public bool Equals(IConverter converter)
        {
            return converter != null && converter.Type == ConverterType.RGB;
        }
    }
}
