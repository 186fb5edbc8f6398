using System;
using System.IO;
using System.Drawing;
using Obmevel.Drawing;
using Obmevel.Drawing.Imaging;
using Obmevel.Drawing.Imaging.Compressors;
using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Encryption;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
	/// <summary>
	/// Image written as an XObject stream. ResourceName gives the name that pages use to refer to
	/// it.
	/// </summary>
	public class Image : Object
	{
		// Attributes
		private System.Drawing.Image _internalImage;
		private IConverter _converter;
		private ICompressor _compressor;
		private int _index;
		private bool _isMask;
		private Image _mask;
		private Color _transparentColor;
		
		
		// Constructors
		public Image(int index)
		{
			// Attributes initialization
			_internalImage			= null;
			_converter				= null;
			_compressor				= null;
			_index					= index;
			_isMask					= false;
			_mask					= null;
			_transparentColor		= Color.Transparent;
		}
	
	
		// Properties
		/// <summary>
		/// Gets or sets an int value
		/// that holds the index of the object instance in the document.
		/// </summary>
		public int										Index
		{
			get { return _index; }
			set { _index = value; }
		}

		/// <summary>
		/// Gets or sets a System.Drawing.Image object
		/// that holds the image that will be written in the document.
		/// </summary>
		public System.Drawing.Image						InternalImage
		{
			get { return _internalImage; }
			set { _internalImage = value;}
		}
	
		/// <summary>
		/// Gets or sets an Imaging.Converters.IConverter object
		/// that converts Image's internal Bitmap instance
		/// to a specific color space.
		/// </summary>
		public IConverter								Converter
		{
			get { return _converter; }
			set { _converter = value; }
		}
	
		/// <summary>
		/// Gets or sets an Imaging.Compressors.ICompressor object
		/// that compress the Image's internal Bitmap instance
		/// using the algorithm provided.
		/// </summary>
		public ICompressor								Compressor
		{
			get { return _compressor; }
			set { _compressor = value; }
		}
		
		/// <summary>
		/// Get or sets a boolean value that indicates
		/// if this Image is used to create
		/// a mask for another Image.
		/// If is set to True the Image is written as an image mask
		/// without a ColorSpace entry.
		/// </summary>
		public bool 									IsMask
		{
			get { return _isMask; }
			set { _isMask = value; }
		}
		
		/// <summary>
		/// Gets or sets a an Image instance
		/// that represents a mask that can be applied to this Image. 
		/// </summary>
		public Image									Mask
		{
			get { return _mask; }
			set { _mask = value; }
		}
		
		/// <summary>
		/// Gets or sets a System.Drawing.Color value
		/// that represents a color that will be used
		/// to make transparent certain parts
		/// of the Image's internal Bitmap instance.
		///	This representation is fairly not accurate
		///	because differencies in colors after
		///	the compressing process of the Image.
		///	The transformations done to the Image
		///	can make a considerable error
		///	in the selection of the transparent color.
		/// </summary>
		public Color									TransparentColor
		{
			get { return _transparentColor; }
			set { _transparentColor = value; }
		}


		// Members
		public string ResourceName()
		{
			// Mask images get a MASK suffix, so a picture and its mask with the same index get
			// distinct names. For example, index 3 gives I3 and I3MASK.
			if(_isMask)
			{
				return "I" + _index.ToString() + "MASK";
			}
			else
			{
				return "I" + _index.ToString();
			}
		}


		// Implementation
		/// <summary>
		/// Writes all the contents of the Image object in the Pdf document.
		/// </summary>
		/// <param name="writer">
		/// The Writer object that will be used to write all the bytes
		/// of the Image object in the Pdf file.
		/// </param>
		protected override void WriteBody(Writer writer)
		{
			// *** OBJECT DICTIONARY
			// Initializing dictionary
			Dictionary dictionary = new Dictionary();
			dictionary.WrapBound = 1;
			Dictionary.EntryCollection entries = dictionary.Content;

			// Checking for null properties
			if(_internalImage == null)
			{
				// A missing picture becomes a 1x1 bitmap, so Width, Height and the compressor
				// always have something to work on.
				_internalImage = new Bitmap(1, 1);
			}
			if(_converter == null)
			{
				// The defaults are RGB conversion and Flate compression built from the document
				// settings. They are stored back in the fields, so later writes reuse them.
				_converter = new RGBConverter();
			}
			if(_compressor == null)
			{
				// If no compressor was set
				// use the values present in the _document objects
				_compressor = new FlateCompressor(_document.Compressor);
			}

			// ***** DICTIONARY ENTRIES
			int s;

			// General configuration of Image
			entries.Add(new Name("Name"), new Name(ResourceName()));
			entries.Add(new Name("Type"), new Name("XObject"));
			entries.Add(new Name("Subtype"), new Name("Image"));
			entries.Add(new Name("Width"), new Atoms.Integer(_internalImage.Width));
			entries.Add(new Name("Height"), new Atoms.Integer(_internalImage.Height));

			// Determining the way the Image should be seem
			if(_isMask)
			{
				entries.Add(new Name("ImageMask"), new Atoms.Boolean(true));
			}
			
			// Image length
			MemoryStream imageContent = _compressor.Compress(_internalImage, _converter);
			// Compression runs before the dictionary is written because Length must be known
			// first. The +1 counts the carriage return that follows the data. It is appended to
			// the stream before encryption, or written after the data otherwise.
			entries.Add(new Name("Length"), new Long(imageContent.Length + 1));

			// Determining the compression filter value
			switch(_compressor.Type)
			{
				// Filter, ColorSpace and BitsPerComponent depend on the compressor and, for Flate,
				// on the converter. Masks omit ColorSpace because an ImageMask entry replaces it.
				case CompressorType.Dct:
					// DCTDecode filter
					entries.Add(new Name("Filter"), new Name("DCTDecode"));
					
					// In DCT images the ColorSpace will always be RGB
					if(!_isMask)
					{
						entries.Add(new Name("ColorSpace"), new Name("DeviceRGB"));
					}

					// For DCT images the bits per component is always 8
					entries.Add(new Name("BitsPerComponent"), new Atoms.Integer(8));
				break;

				case CompressorType.Ccitt:
					// CCITTFaxDecode filter
					entries.Add(new Name("Filter"), new Name("CCITTFaxDecode"));
					
					// In CCITT images the ColorSpace will always be GrayScale
					if(!_isMask)
					{
						entries.Add(new Name("ColorSpace"), new Name("DeviceGray"));
					}

					// For CCITT images the bits per component is always 1
					// because the only posible colors are black or white
					entries.Add(new Name("BitsPerComponent"), new Atoms.Integer(1));
					
					// Configuring the decode parms of the image
					Dictionary decodeParms = new Dictionary();
					decodeParms.WrapBound = 1;
					// K -1 selects pure two-dimensional coding. Columns and Rows must match the
					// bitmap size for the decoder to split rows correctly, and BlackIs1 true makes
					// 1 bits black.
					decodeParms.Content.Add(new Name("K"), new Atoms.Integer(-1));
					decodeParms.Content.Add(new Name("Columns"), new Atoms.Integer(_internalImage.Width));
					decodeParms.Content.Add(new Name("Rows"), new Atoms.Integer(_internalImage.Height));
					decodeParms.Content.Add(new Name("EndOfLine"), new Atoms.Boolean(false));
					decodeParms.Content.Add(new Name("EncodedByteAlign"), new Atoms.Boolean(false));
					decodeParms.Content.Add(new Name("BlackIs1"), new Atoms.Boolean(true));
					entries.Add(new Name("DecodeParms"), decodeParms);
				break;

				case CompressorType.Flate:
					// FlateDecode filter
					entries.Add(new Name("Filter"), new Name("FlateDecode"));
					
					// Determining the color space and bits per component
					// according to the type of converter applied to the image
					switch(_converter.Type)
					{
						case ConverterType.RGB:
							if(!_isMask)
							{
								entries.Add(new Name("ColorSpace"), new Name("DeviceRGB"));
							}
							
							entries.Add(new Name("BitsPerComponent"), new Atoms.Integer(8));
						break;
	
	
						case ConverterType.GrayScale:
							if(!_isMask)
							{
								entries.Add(new Name("ColorSpace"), new Name("DeviceGray"));
							}

							entries.Add(new Name("BitsPerComponent"), new Atoms.Integer(8));
						break;
	
	
						case ConverterType.BlackWhite:
							if(!_isMask)
							{
								entries.Add(new Name("ColorSpace"), new Name("DeviceGray"));
							}

							entries.Add(new Name("BitsPerComponent"), new Atoms.Integer(1));
						break;							
					}
				break;
			}
			
			// Copying another image to use as a mask
			if(_mask != null)
			{
				// An explicit mask image takes precedence. The colour key below is used only when
				// no Mask image is set.
				entries.Add(new Name("Mask"), new Atoms.Reference(_mask));
			}
				
			// Applying the color mask
			else if(_transparentColor != Color.Transparent)
			{
				// In a colour key mask each component gets a min/max pair equal to the key, so
				// only that exact value becomes transparent.
				int r, g, b;
				r = _transparentColor.R;
				g = _transparentColor.G;
				b = _transparentColor.B;
				// Gray and 1-bit images key on the colour's luma, with 0.3/0.6/0.1 weights.
				int luma = ((r * 3) + (g * 6) + b) / 10;
				
				Atoms.Array range = new Atoms.Array();
				if(_compressor.Type == CompressorType.Dct)
				{
					range.Content.Add(new Atoms.Integer(r));
					range.Content.Add(new Atoms.Integer(r));
					range.Content.Add(new Atoms.Integer(g));
					range.Content.Add(new Atoms.Integer(g));
					range.Content.Add(new Atoms.Integer(b));
					range.Content.Add(new Atoms.Integer(b));
				}
				else if(_compressor.Type == CompressorType.Ccitt)
				{
					s = luma >= 128 ? 1 : 0;
					range.Content.Add(new Atoms.Integer(s));
					range.Content.Add(new Atoms.Integer(s));
				}
				else
				{
					switch(_converter.Type)
					{
						case ConverterType.RGB:
							range.Content.Add(new Atoms.Integer(r));
							range.Content.Add(new Atoms.Integer(r));
							range.Content.Add(new Atoms.Integer(g));
							range.Content.Add(new Atoms.Integer(g));
							range.Content.Add(new Atoms.Integer(b));
							range.Content.Add(new Atoms.Integer(b));
						break;
	
						case ConverterType.GrayScale:
							// Gray images need one pair, the luma. For example, (255,0,0) gives
							// 765/10 = 76.
							s = luma;
							range.Content.Add(new Atoms.Integer(s));
							range.Content.Add(new Atoms.Integer(s));
						break;
	
						case ConverterType.BlackWhite:
							// A 1-bit sample is 1 (white) where the converter's luma is above its
							// level, or at or below it when the converter inverts.
							BWConverter bw = _converter as BWConverter;
							s = (bw != null ? (luma > bw.Level) != bw.Invert : luma >= 128) ? 1 : 0;
							range.Content.Add(new Atoms.Integer(s));
							range.Content.Add(new Atoms.Integer(s));
						break;
					}
				}
				
				entries.Add(new Name("Mask"), range);
			}

			// Writing dictionary contents to pdf file
			dictionary.Write(writer);

			// Writing the document stream
			writer.Write(Obmevel.Utils.Constants.NewLineByte);
			// The stream keyword is followed by CR LF before the data.
			writer.Write("stream");
			writer.Write((byte) 13);
			writer.Write(Obmevel.Utils.Constants.NewLineByte);

			// Writing stream contents
			Encryptor encryptor = writer.Encryptor;
			if(encryptor != null)
			{
				// The trailing CR is appended before encryption, so it is encrypted together with
				// the data and counted by Length.
				imageContent.WriteByte(13);

				RC4 rc4 = encryptor.RC4;
				// Rewound to 0 so the whole stream, including the appended byte, is read for
				// encryption.
				imageContent.Position = 0;
				imageContent = rc4.Encrypt(imageContent, encryptor.Key);
				writer.WriteUnchecked(imageContent.ToArray());
			}
			else
			{
				writer.WriteUnchecked(imageContent.ToArray());
				writer.Write((byte) 13);
			}
			
			// Ending the stream
			writer.Write("endstream");
		}
	}
}
