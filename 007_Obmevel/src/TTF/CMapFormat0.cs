/*
 * Holds a cmap format 0 subtable, whose glyph array maps each byte code 0 to 255 directly to a
 * one-byte glyph index.
 */
using System;

namespace Obmevel.TTF
{

	public class CMapFormat0
	{

		private ushort						_format;
		private ushort						_length;
		private ushort						_version;
		private byte[]						_glyphIdArray;
		
		public CMapFormat0()
		{
			_format							= 0;
			_length							= 0;
			_version						= 0;
			_glyphIdArray					= null;
		}
		
		public ushort Format
		{
			get { return _format; }
			set { _format = value; }
		}

		public ushort Length
		{
			get { return _length; }
			set { _length = value; }
		}

		public ushort Version
		{
			get { return _version; }
			set { _version = value; }
		}

		public byte[] GlyphIdArray
		{
			get { return _glyphIdArray; }
			set { _glyphIdArray = value; }
		}

		/// <summary>
		/// Expects the reader at the subtable start; format, length and version are read without
		/// checks, then exactly 256 bytes follow.
		/// </summary>
		public void Load(Reader reader)
		{
			_format							= reader.ReadUShort();
			_length							= reader.ReadUShort();
			_version						= reader.ReadUShort();
			_glyphIdArray					= reader.ReadBlock(256);
		}

	}

}
