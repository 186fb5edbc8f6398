/*
 * Builds a CMap stream that maps a font's single-byte codes to 16-bit characters. Pairs are
 * collected through Add into a fixed array of 256 slots. WriteBody first renders the CMap text
 * into a memory buffer. It may then deflate it, pass it to the document's encoder and RC4-encrypt
 * it, before writing the dictionary and the stream. FontReference must be set before writing,
 * because its font name and encoding range are read there.
 */
using System;
using System.IO;

using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
	// PDF > Unicode Map
	// Тип: CMap
	public class UnicodeMap:PDF.Object
	{
		public class UnicodeItem
		{
			private Char _ch;
			private int _code;

			public UnicodeItem (Char ch, int code)
			{
				_ch = ch;
				_code = code;
			}

			public Char Char
			{
				get { return _ch;  }
				set { _ch = value; }
			}
			
			public int Code
			{
				get { return _code;  }
				set { _code = value; }
			}
		}
		
		private int             _size;
		private int             _maxSize;
		private UnicodeItem[]   _content;
		private FontReference   _fontReference;
		
		public UnicodeMap ()
		{
			_size            = 0;
			_maxSize         = 256;
			_content         = new UnicodeItem[_maxSize];
			_fontReference   = null;
		}
	
		public UnicodeItem[] Content
		{get{return _content;}}
		
		public int Size
		{get{return _size;}}
		
		public FontReference FontReference
		{
			get {return _fontReference;}
			set {_fontReference=value;}
		}
		
		public UnicodeItem this[int index]
		{
			get {return _content[index];}
			set {_content[index]=value;}
		}
		
		/// <summary>
		/// Items past the 256th are dropped without error, and Size counts only the stored items.
		/// </summary>
		public void Add(UnicodeItem value)
		{
			if (_size < _maxSize)
			{
				_content[_size]=value;
				_size++;
			}
		}

		public void Add(Char ch, int code)
		{
			Add(new UnicodeItem(ch,code));
		}
		
		protected override void WriteBody(Writer writer)
		{
			MemoryStream stream = new MemoryStream();
			Writer w = new Writer(stream);

			w.Write("/CIDInit /ProcSet findresource begin");               w.Write(Obmevel.Utils.Constants.NewLineByte);
			w.Write("12 dict begin");                                      w.Write(Obmevel.Utils.Constants.NewLineByte);
			w.Write("begincmap");                                          w.Write(Obmevel.Utils.Constants.NewLineByte);
			w.Write("/CIDSystemInfo <</Registry ("+_fontReference.Font.ResourceName()+"+0) /Supplement 0 >> def"); w.Write(Obmevel.Utils.Constants.NewLineByte);
			w.Write("/CMapName /"+_fontReference.Font.ResourceName()+"+0 def"); w.Write(Obmevel.Utils.Constants.NewLineByte);
			w.Write("/CMapType 2 def");                                    w.Write(Obmevel.Utils.Constants.NewLineByte);

			// The codespace runs from the encoding's first index to its last, each cast to one
			// byte, so every source code is a single byte.
			w.Write("1 begincodespacerange <"+Obmevel.Utils.Converter.ToHex((byte)_fontReference.Encoding.FirstIndex) + "><" + Obmevel.Utils.Converter.ToHex((byte)_fontReference.Encoding.LastIndex) + "> endcodespacerange"); w.Write(Obmevel.Utils.Constants.NewLineByte);
			
			// The count comes from _size, which matches the loop below: it emits one bfchar line
			// per stored item.
			w.Write(_size+" beginbfchar");                                 w.Write(Obmevel.Utils.Constants.NewLineByte);
			
			for (int i=0; i<_size; i++)
			{
				UnicodeItem item = _content[i];
				// Splits the character into a high and a low byte. For 'Ж' (0x0416), hi is 4 and
				// low is 0x16, so the destination is written as the hex of 0x04 followed by the
				// hex of 0x16.
				byte hi  = (byte)(item.Char/256);
				byte low = (byte)(item.Char);
				w.Write("<"+Obmevel.Utils.Converter.ToHex((byte)item.Code) + "><" + Obmevel.Utils.Converter.ToHex(hi) + Obmevel.Utils.Converter.ToHex(low) + ">"); w.Write(Obmevel.Utils.Constants.NewLineByte);
			}

			w.Write("endbfchar");                                           w.Write(Obmevel.Utils.Constants.NewLineByte);
			w.Write("endcmap");                                            w.Write(Obmevel.Utils.Constants.NewLineByte);
			w.Write("CMapName currentdict /CMap defineresource pop");      w.Write(Obmevel.Utils.Constants.NewLineByte);
			w.Write("end");                                                w.Write(Obmevel.Utils.Constants.NewLineByte);
			w.Write("end");
			
			Dictionary dic = new Dictionary();
			dic.WrapBound  = 1;
			Dictionary.EntryCollection entries = dic.Content;
			bool isCompress = false;
			bool isEncode   = false;

	        // Compress?
			if (_document.Options.Compress && stream.Length>=50)
			{
				// The buffer is rewound so the compressor reads it from the start. Content under
				// 50 bytes is never compressed.
				stream.Position = 0;
				stream = _document.Compressor.Deflate(stream);
				isCompress = true;
			}

	        // Encode?
			if (_document.Options.Encode)
			{
				stream.WriteByte(13);
				stream.Position = 0;
				stream = _document.Encoder.Encode(stream);
				isEncode = true;
			}

			// Length is the buffer size plus one, which counts a trailing carriage return. Without
			// encryption it is written after the data. With encryption it is appended before RC4,
			// so the ciphertext is one byte longer than the length read here.
			entries.Add(new Name("Length"), new Atoms.Long(stream.Length+1));
			if (isCompress || isEncode)
			{
				Atoms.Array ar = new Atoms.Array();
				ar.Shrink=true;
				// Filters are listed in decoding order: the encoder ran last, so ASCII85Decode
				// comes before FlateDecode.
				if (isEncode)   {ar.Content.Add(new Name("ASCII85Decode"));}
				if (isCompress) {ar.Content.Add(new Name("FlateDecode"));}
				entries.Add(new Name("Filter"), ar);
			}
			dic.Write(writer);
			
			writer.Write(Obmevel.Utils.Constants.NewLineByte);
			writer.Write("stream");
			writer.Write((byte)13); writer.Write(Obmevel.Utils.Constants.NewLineByte);

			// Encrypt
			Encryptor enc = writer.Encryptor;
			// With an encryptor, the carriage return goes inside the buffer and is encrypted with
			// it. Otherwise it is written after the plain data.
			if (enc!=null)
			{
				stream.WriteByte(13);
				Encryption.RC4 rc4 = enc.RC4;
				stream.Position = 0;
				stream = rc4.Encrypt(stream, enc.Key);
				// WriteUnchecked skips the writer's hex or escape format, so the binary buffer
				// goes out unchanged.
				writer.WriteUnchecked(stream.ToArray());
			}
			else
			{
				writer.WriteUnchecked(stream.ToArray());
				writer.Write((byte)13);
			}

			writer.Write("endstream");
		}
	}
}
