using System;
using System.Drawing;
using System.Drawing.Imaging;

using System.IO;


namespace Obmevel.Drawing.Imaging.Converters
{
    ///<summary>
    /// Class BWConverter
    ///</summary>
    public class BWConverter : IConverter
    {
        private int _level;
        private bool _invert;

        /// <summary>
        /// Construction BWConverter
        /// </summary>
        public BWConverter()
            : this(120, false)
        {
        }

        ///<summary>
        ///Construction BWConverter
        ///</summary>
        ///<param name="level"></param>
        public BWConverter(int level)
            : this(level, false)
        {
        }

        ///<summary>
        /// Construction BWConverter
        ///</summary>
        ///<param name="level"></param>
        ///<param name="invert"></param>
        public BWConverter(int level, bool invert)
        {
            _level = level;
            _invert = invert;
        }

        /// <summary>
        /// Тип конвертора
        /// </summary>
        public ConverterType Type
        {
            get { return ConverterType.BW; }
        }

        /// <summary>
        /// Уровень 
        /// </summary>
        public int Level
        {
            get { return _level; }
            set { _level = value; }
        }

        /// <summary>
        /// разворот цвета
        /// </summary>
        public bool Invert
        {
            get { return _invert; }
            set { _invert = value; }
        }

        ///<summary>
        /// Преобразовать изображение в 2-ух цветное
        ///</summary>
        ///<param name="image"></param>
        ///<returns></returns>
        public Image Convert(Image image)
        {
            return ToImage(image, _level, _invert);
        }

        ///<summary>
        ///</summary>
        ///<param name="image"></param>
        ///<returns></returns>
        public MemoryStream Store(Image image)
        {
            return ToStream(image, _level, _invert);
        }

        ///<summary>
        /// Проверить конвертор
        ///</summary>
        ///<param name="converter"></param>
        ///<returns></returns>
        public bool Equals(IConverter converter)
        {
            if ((converter != null) && (converter.Type == ConverterType.BW))
            {
                // The cast relies on a converter reporting ConverterType.BW always being a
                // BWConverter.
                BWConverter wb = (BWConverter)converter;
                if (_level == wb.Level && _invert == wb.Invert)
                    return true;
            }

            return false;
        }

        ///<summary>
        /// </summary>
        ///<param name="image"></param>
        ///<param name="level"></param>
        ///<param name="invert"></param>
        ///<returns></returns>
        public static unsafe MemoryStream ToStream(Image image, int level, bool invert)
        {
            // The returned stream is left positioned at its end after writing. Readers must rewind
            // it first.
            MemoryStream mem = new MemoryStream();

            // make sure we have a bitmap that we can work with
            Bitmap source = new Bitmap(image);
            // Locking as 24bpp converts any source pixel format to three bytes per pixel, so the
            // loop below can assume that layout.
            BitmapData sourceData = source.LockBits(new Rectangle(0, 0,
                    source.Width, source.Height), ImageLockMode.ReadOnly,
                    PixelFormat.Format24bppRgb);

            // set up some loop variables
            byte* src = (byte*)(void*)sourceData.Scan0;
            // Stride can be larger than width * 3 because of row padding, so rows are always
            // addressed through it.
            int sourceOffset = sourceData.Stride;
            int width = source.Width;
            int height = source.Height;

            // prepare for binary data
            byte buffer = 0;
            byte bitCount = 0;

            // takes the byte from source and map it

            for (int y = 0; y < height; y++)
            {
                int x = 0;

                // get to the start of the line
                byte* s = src + y * sourceOffset;

                for (int i = 0; i < width; i++)
                {
                    // Format24bppRgb stores each pixel as blue, green, red, in that order.
                    byte b = *(s + (x++));
                    byte g = *(s + (x++));
                    byte r = *(s + (x++));

                    // This is integer luma with weights 0.3, 0.6 and 0.1, so v stays in 0..255.
                    // For example, pure white gives (765 + 1530 + 255) / 10 = 255.
                    int v = (r * 3 + g * 6 + b) / 10;

                    if (invert)
                    {
                        // A 1 bit marks white. Inverting swaps which side of the level becomes
                        // white.
                        if (v <= level) buffer |= 1; // full white
                    }
                    else
                    {
                        if (v > level) buffer |= 1; // full white
                    }

                    bitCount++;
                    if (bitCount == 8)
                    {
                        mem.WriteByte(buffer);
                        buffer = 0;
                        bitCount = 0;
                    }
                    else
                    {
                        // Shifting after every bit except the eighth puts the first pixel of each
                        // byte in its most significant bit.
                        buffer <<= 1;
                    }
                }

                // The row's leftover bits are flushed so each row starts on a fresh byte. For
                // example, a width of 3 puts the pixel bits in the top three positions, leaves the
                // next bit clear, and sets the low four bits by this loop.
                if ((bitCount) != 0)
                {
                    for (int i = 7; i > bitCount; i--)
                    {
                        buffer <<= 1;
                        buffer |= 1;
                    }

                    mem.WriteByte(buffer);
                    buffer = 0;
                    bitCount = 0;
                }
            }

            source.UnlockBits(sourceData);
            source.Dispose();

            return mem;
        }

        ///<summary>
        ///</summary>
        ///<param name="image"></param>
        ///<param name="level"></param>
        ///<param name="invert"></param>
        ///<returns></returns>
        public static unsafe Image ToImage(Image image, int level, bool invert)
        {
            // make sure we have a bitmap that we can work with
            Bitmap source = new Bitmap(image);
            // ReadWrite is needed because the pixels are changed in place in the copy. The
            // caller's image is left untouched.
            BitmapData sourceData = source.LockBits(new Rectangle(0, 0,
                    source.Width, source.Height), ImageLockMode.ReadWrite,
                    PixelFormat.Format24bppRgb);

            // set up some loop variables
            byte* src = (byte*)(void*)sourceData.Scan0;
            int sourceOffset = sourceData.Stride;
            int width = source.Width;
            int height = source.Height;

            // takes the byte from source and map it

            for (int y = 0; y < height; y++)
            {
                int x = 0;

                // get to the start of the line
                byte* s = src + y * sourceOffset;

                for (int i = 0; i < width; i++)
                {
                    byte b = *(s + (x++));
                    byte g = *(s + (x++));
                    byte r = *(s + (x++));

                    int v = (r * 3 + g * 6 + b) / 10;

                    byte newValue = 0;

                    if (invert)
                    {
                        if (v <= level) newValue = 255; // full white
                    }
                    else
                    {
                        if (v > level) newValue = 255; // full white
                    }

                    // Step back to the first byte of the same pixel so that all three channels are
                    // overwritten with the same value.
                    x -= 3;

                    *(s + (x++)) = newValue;
                    *(s + (x++)) = newValue;
                    *(s + (x++)) = newValue;
                }
            }

            source.UnlockBits(sourceData);

            // The caller owns the returned bitmap and must dispose it.
            return source;
        }
    }
}
