namespace Obmevel.PDF
{
	/// <summary>
	/// Plain output flags read by the document writer. All of them default to false.
	/// </summary>
	public class Options
	{
		// Variables
		private bool _embedBasicFonts;
		private bool _subsetFonts;
		private bool _compress;
		private bool _encode;
		private bool _encrypt;
		private bool _addUnicodeMap;


		// Constructors
		public Options()
		{
			// Attributes initialization
			_embedBasicFonts	= false;
			_subsetFonts		= false;
			_compress			= false;
			_encode				= false;
			_encrypt			= false;
			_addUnicodeMap		= false;
		}


		// Properties
		/// <summary>
		/// Gets or sets a boolean value that indicates
		/// whether to embed the basic font dictionaries
		/// in the document.
		/// </summary>
		public bool									EmbedBasicFonts
		{
			get { return _embedBasicFonts; }
			set { _embedBasicFonts = value; }
		}

		/// <summary>
		/// Gets or sets a boolean value that indicates
		/// whether to subset the basic font dictionaries
		/// in the document.
		/// </summary>
		public bool									SubsetFonts
		{
			get { return _subsetFonts; }
			set { _subsetFonts = value; }
		}

		/// <summary>
		/// Gets or sets a boolean value that indicates
		/// if Flate compression will be applied to Streams
		/// and Objects contents.
		/// </summary>
		public bool									Compress
		{
			get { return _compress; }
			set { _compress = value; }
		}

		/// <summary>
		/// Gets or sets a boolean value to indicate 
		/// if Ascii encoding will be applied to Streams and Objects
		/// that support that kind of encoding.
		/// </summary>
		public bool									Encode
		{
			get { return _encode; }
			set { _encode = value; }
		}
		
		/// <summary>
		/// Gets or sets a boolean value to indicate
		/// if Objects and Streams contents will be encrypted.
		/// </summary>
		public bool									Encrypt
		{
			get { return _encrypt; }
			set { _encrypt = value; }
		}

		/// <summary>
		/// Gets or sets a boolean value to indicate
		/// if the document should include unicode mapping tables.
		/// </summary>
		public bool									AddUnicodeMap
		{
			get { return _addUnicodeMap; }
			set { _addUnicodeMap = value; }
		}
	}
}
