/*
 * Writes a page thumbnail image as a PDF stream object. Any missing inputs are filled with
 * defaults at write time, and the compressor turns the image into bytes using the converter. The
 * dictionary's Filter, ColorSpace, BitsPerComponent and decode parameters are chosen from the
 * compressor type and, in the None case, from the converter type. The bytes are then written with
 * the same stream framing and the same optional encryption as the library's Stream class.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Drawing.Imaging.Compressors;

namespace Obmevel.PDF
{
    public class Thumbnail : Object
    {
        /// <summary>
        /// Source image, pixel converter and compressor; any left null are replaced by defaults in
        /// WriteBody.
        /// </summary>
        private System.Drawing.Image _internalImage;
        private Obmevel.Drawing.Imaging.Converters.IConverter _converter;
        private Obmevel.Drawing.Imaging.Compressors.ICompressor _compressor;

        public Thumbnail()
        {
            this._internalImage = null;
            this._converter = null;
            this._compressor = null;
        }

        public System.Drawing.Image InternalImage
        {
            get { return _internalImage; }
            set { _internalImage = value;  }
        }

        public Obmevel.Drawing.Imaging.Converters.IConverter Converter
        {
            get { return _converter; }
            set { _converter = value;  }
        }

        public Obmevel.Drawing.Imaging.Compressors.ICompressor Compressor
        {
            get { return _compressor; }
            set { _compressor = value;  }
        }

        protected override void WriteBody(Writer writer)
        {
            Obmevel.PDF.Atoms.Dictionary dictionary = new PDF.Atoms.Dictionary();
            dictionary.WrapBound = 1;
            Obmevel.PDF.Atoms.Dictionary.EntryCollection entryCollection = dictionary.Content;
            // Defaults are stored in the fields, so they stay in place after writing: a 1 by 1
            // bitmap, an RGB converter, and a Flate compressor built on the document's compressor.
            // That last default needs _document to be set when no compressor was given.
            if (_internalImage == null)
            {
                _internalImage = new Bitmap(1, 1);
            }
            if (_converter == null)
            {
                _converter = new RGBConverter();
            }
            if (_compressor == null)
            {
                _compressor = new FlateCompressor(_document.Compressor);
            }

            entryCollection.Add(new PDF.Atoms.Name("Width"), new Obmevel.PDF.Atoms.Integer(_internalImage.Width));
            entryCollection.Add(new PDF.Atoms.Name("Height"), new Obmevel.PDF.Atoms.Integer(_internalImage.Height));

            // Length is one more than the compressed data, to count the 0x0D byte that is written
            // after it or added before encryption.
            System.IO.MemoryStream memoryStream = _compressor.Compress(_internalImage, _converter);
            entryCollection.Add(new PDF.Atoms.Name("Length"), new Obmevel.PDF.Atoms.Long(memoryStream.Length + 1));
            // Unrecognised compressor types fall through with no Filter, ColorSpace or
            // BitsPerComponent entries.
            switch (_compressor.Type)
            {
                case Obmevel.Drawing.Imaging.Compressors.CompressorType.JPEG:
                    // JPEG data is declared as 8-bit DeviceRGB whatever converter was used.
                    entryCollection.Add(new PDF.Atoms.Name("Filter"), new Obmevel.PDF.Atoms.Name("DCTDecode"));
                    entryCollection.Add(new PDF.Atoms.Name("ColorSpace"), new Obmevel.PDF.Atoms.Name("DeviceRGB"));
                    entryCollection.Add(new PDF.Atoms.Name("BitsPerComponent"), new Obmevel.PDF.Atoms.Integer(8));
                    break;
                case Obmevel.Drawing.Imaging.Compressors.CompressorType.Faxs:
                    // Fax data is declared as 1-bit DeviceGray, with decode parameters sized from
                    // the image; for example, a 120 by 90 thumbnail gives Columns 120 and Rows 90.
                    entryCollection.Add(new PDF.Atoms.Name("Filter"), new Obmevel.PDF.Atoms.Name("CCITTFaxDecode"));
                    entryCollection.Add(new PDF.Atoms.Name("ColorSpace"), new Obmevel.PDF.Atoms.Name("DeviceGray"));
                    entryCollection.Add(new PDF.Atoms.Name("BitsPerComponent"), new Obmevel.PDF.Atoms.Integer(1));
                    Obmevel.PDF.Atoms.Dictionary dictionaryDecodeParms = new PDF.Atoms.Dictionary();
                    dictionaryDecodeParms.WrapBound = 1;
                    dictionaryDecodeParms.Content.Add(new Obmevel.PDF.Atoms.Name("K"), new Obmevel.PDF.Atoms.Integer(-1));
                    dictionaryDecodeParms.Content.Add(new Obmevel.PDF.Atoms.Name("Columns"), new Obmevel.PDF.Atoms.Integer(_internalImage.Width));
                    dictionaryDecodeParms.Content.Add(new Obmevel.PDF.Atoms.Name("Rows"), new Obmevel.PDF.Atoms.Integer(_internalImage.Height));
                    dictionaryDecodeParms.Content.Add(new Obmevel.PDF.Atoms.Name("EndOfLine"), new Obmevel.PDF.Atoms.Boolean(false));
                    dictionaryDecodeParms.Content.Add(new Obmevel.PDF.Atoms.Name("EncodedByteAlign"), new Obmevel.PDF.Atoms.Boolean(false));
                    dictionaryDecodeParms.Content.Add(new Obmevel.PDF.Atoms.Name("BlackIs1"), new Obmevel.PDF.Atoms.Boolean(true));
                    entryCollection.Add(new PDF.Atoms.Name("DecodeParms"), dictionaryDecodeParms);
                    break;
                case Obmevel.Drawing.Imaging.Compressors.CompressorType.None:
                    // The None case still declares FlateDecode and takes the colour space from the
                    // converter. RGB and Gray use 8 bits per component and Fax uses 1 bit; an
                    // unknown converter type adds neither entry.
                    entryCollection.Add(new PDF.Atoms.Name("Filter"), new Obmevel.PDF.Atoms.Name("FlateDecode"));
                    switch (_converter.Type)
                    {
                        case Obmevel.Drawing.Imaging.Converters.ConverterType.RGB:
                            entryCollection.Add(new PDF.Atoms.Name("ColorSpace"), new Obmevel.PDF.Atoms.Name("DeviceRGB"));
                            entryCollection.Add(new PDF.Atoms.Name("BitsPerComponent"), new Obmevel.PDF.Atoms.Integer(8));
                            break;
                        case Obmevel.Drawing.Imaging.Converters.ConverterType.Gray:
                            entryCollection.Add(new PDF.Atoms.Name("ColorSpace"), new Obmevel.PDF.Atoms.Name("DeviceGray"));
                            entryCollection.Add(new PDF.Atoms.Name("BitsPerComponent"), new Obmevel.PDF.Atoms.Integer(8));
                            break;
                        case Obmevel.Drawing.Imaging.Converters.ConverterType.Fax:
                            entryCollection.Add(new PDF.Atoms.Name("ColorSpace"), new Obmevel.PDF.Atoms.Name("DeviceGray"));
                            entryCollection.Add(new PDF.Atoms.Name("BitsPerComponent"), new Obmevel.PDF.Atoms.Integer(1));
                            break;
                        default:
                            break;
                    }
                    break;
                default:
                    break;
            }
            // The dictionary goes out first, then the "stream" keyword followed by 0x0D and the
            // newline constant, then the data and "endstream".
            dictionary.Write(writer);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
            writer.Write("stream");
            writer.Write((byte)0x0D);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
            // With an encryptor, the trailing 0x0D is written into the buffer and encrypted along
            // with the data; otherwise it follows the plain data.
            Encryptor encryptor = writer.Encryptor;
            if (encryptor != null)
            {
                memoryStream.WriteByte(0x0D);
                Obmevel.Encryption.RC4 rc4 = encryptor.RC4;
                memoryStream.Position = 0;
                memoryStream = rc4.Encrypt(memoryStream, encryptor.Key);
                writer.WriteUnchecked(memoryStream.ToArray());
            }
            else
            {
                writer.WriteUnchecked(memoryStream.ToArray());
                writer.Write((byte)0x0D);
            }
            writer.Write("endstream");
        }
    }
}
