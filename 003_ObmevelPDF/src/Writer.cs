/*
 * Wraps an output stream and turns bytes, chars, strings and numbers into output bytes, counting
 * each byte emitted. Every text and number path ends in Write(Byte), which applies the current
 * StreamFormat: hex turns each byte into two digits, escape puts a backslash before parentheses
 * and backslashes, and default passes bytes through. In Unicode mode each char becomes two
 * big-endian bytes; otherwise only its low byte is kept. The WriteUnchecked methods write straight
 * to the stream and skip formatting.
 */
using System;
using System.IO;

using Obmevel.Utils;

/*
 * 
Format     0: raw binary data, unformatted
Format     1: Hexadecimal (binary -> hex)
Format     2: Escape (special char encoding using '\')
* 
*/
namespace Obmevel.PDF
{
	public enum StreamFormat{Default,Hex,Escape}
	
	public class Writer
	{
		private System.IO.Stream         _stream;
		private int            _counter;
		private Encryptor      _encryptor;
		private StreamFormat   _format;
		private Boolean         _unicode;
		
		public Writer(System.IO.Stream stream)
		{
			_stream    = stream;
			_counter   = 0;
			_encryptor = null;
			_format    = StreamFormat.Default;
			_unicode   = false;
		}

		public System.IO.Stream Stream
		{get {return _stream;}}

		// The number of characters written to the stream (with format)
		public int Counter
		{get {return _counter;}}
		
		public Encryptor Encryptor
		{
			get {return _encryptor;}
			set {_encryptor=value;}
		}
		
		public StreamFormat Format
		{
			get {return _format;}
			set {_format=value;}
		}
		
		public Boolean Unicode
		{
			get {return _unicode;}
			set {_unicode=value;}
		}

    	public void Write(Byte b)
		{
			switch (_format)
			{
				case StreamFormat.Hex:
				{
			    	// Each nibble indexes the digit table. For 0xA7, entries 10 and 7 are written,
			    	// and Counter grows by 2.
			    	Byte hi = (byte)Utils.Defs.HexDigits[b>>4];
			    	Byte lo = (byte)Utils.Defs.HexDigits[b & 0xF];
			    	_stream.WriteByte(hi); _counter++;
			    	_stream.WriteByte(lo); _counter++;
		    		break;}
				case StreamFormat.Escape:
				{
			    	// "a(b" comes out as four bytes, a \ ( b, and all four are counted.
			    	if (b==(byte)'(' ||
			    		b==(byte)')' ||
			    		b==(byte)'\\')
			    	{
			    			_stream.WriteByte((byte)'\\');
			    			_counter++;
			    	}
		    		_stream.WriteByte(b); _counter++;
					break;}
				default:
				{
		    		_stream.WriteByte(b); _counter++;
		    		break;}
			}
		}

		public void Write(Byte[] buffer)
		{
			int i=0;
			int max=buffer.Length;
			while (i<max)
			{
				Write(buffer[i]);
				i++;
			};
		}

    	/// <summary>
    	/// Writes the bytes from stream.
    	/// </summary>
    	public void Write(System.IO.Stream stream)
    	{
		    int bt;
		    while ((bt = stream.ReadByte()) != -1) {Write((byte)bt);};
		}
    	
		public void Write(Char ch)
		{
			if (_unicode)
			{
		    	// For 'Ж' (0x0416) this writes 0x04 and then 0x16. Without Unicode mode, the cast
		    	// below keeps only 0x16.
		    	Byte b1 = (byte)(ch/256);
		    	Byte b2 = (byte)(ch);
		    	Write(b1);
		    	Write(b2);
		    	return;
			}
		    Write((byte)ch);
		}

		public void Write(Char[] text)
		{
			int i=0;
			int max=text.Length;
			if (_unicode)
			{
				for (;i<max;i++)
				{
			    	Char ch = text[i];
			    	// For a char, ch>>8 equals ch/256, so these loops produce the same bytes as
			    	// Write(Char) for each character.
			    	Byte b1 = (byte)(ch>>8);
			    	Byte b2 = (byte)(ch);
			    	Write(b1);
			    	Write(b2);
				}
			}
			else
			{
				while (i<max)
				{
					Write((byte)text[i]);
					i++;
				}
			}
		}

		public void Write(String text)
		{
			int i=0;
			int max=text.Length;
			if (_unicode)
			{
				for (;i<max;i++)
				{
			    	Char ch = text[i];
			    	Byte b1 = (byte)(ch>>8);
			    	Byte b2 = (byte)(ch);
			    	Write(b1);
			    	Write(b2);
				}
			}
			else
			{
				while (i<max)
				{
					Write((byte)text[i]);
					i++;
				}
			}
		}

		public void Write(int value) {Write(value.ToString());}
		public void Write(long value){Write(value.ToString());}
		public void Write(ulong value){Write(value.ToString());}
		public void Write(float value) {Write(Obmevel.Utils.Converter.ToString(value,3));}
		public void Write(Boolean value)
    	{
			if (value) {Write("true");} else {Write("false");}
    	}
    	
		public void WriteUnchecked(Byte[] buffer)
    	{
			// An empty buffer writes nothing. Otherwise the whole array goes out in one call and
			// Counter grows by its length, with no format applied.
			if (buffer.Length>0)
			{
				_stream.Write(buffer, 0, buffer.Length);
				_counter+=buffer.Length;
			}
    	}
    	
    	/// <summary>
    	/// Writes the bytes from stream without encryption and format.
    	/// </summary>
    	public void WriteUnchecked(System.IO.Stream stream)
    	{
		    int bt;
		    // Copies from the source's current position to its end, so a source that has just been
		    // written must be rewound first.
		    while ((bt=stream.ReadByte()) != -1)
		    {
						_stream.WriteByte((byte)bt);
						_counter++;
		    }
		}
	}
}
