/*
 * Holds a cmap format 4 subtable: segments given by parallel end code, start code, delta and range
 * offset arrays, plus a trailing glyph index array. Load reads them in stream order and derives
 * the array sizes from the segment count and table length. EncodingId is not read here; CMap sets
 * it before calling Load.
 */
using System;

namespace Obmevel.TTF
{
	
	public class CMapFormat4
	{

		private ushort						_encodingId;
		private ushort						_format;
		private ushort						_length;
		private ushort						_version;
		private ushort						_segCountX2;
		private ushort						_searchRange;
		private ushort						_entrySelector;
		private ushort						_rangeShift;
		private ushort[]					_endCount;
		private ushort[]					_startCount;
		private short[]						_idDelta;
		private ushort[]					_idRangeOffs;
		private ushort[]					_glyphIdArray;

		public CMapFormat4()
		{
			_encodingId						= 0;
			_format							= 0;
			_length							= 0;
			_version						= 0;
			_segCountX2						= 0;
			_searchRange					= 0;
			_entrySelector					= 0;
			_rangeShift						= 0;
			_endCount						= null;
			_startCount						= null;
			_idDelta						= null;
			_idRangeOffs					= null;
			_glyphIdArray					= null;
		}
		
		public ushort EncodingId
		{
			get { return _encodingId; }
			set { _encodingId = value; }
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

		public ushort SegCountX2
		{
			get { return _segCountX2; }
			set { _segCountX2 = value; }
		}

		public ushort SearchRange
		{
			get { return _searchRange; }
			set { _searchRange = value; }
		}

		public ushort EntrySelector
		{
			get { return _entrySelector; }
			set { _entrySelector = value; }
		}

		public ushort RangeShift
		{
			get { return _rangeShift; }
			set { _rangeShift = value; }
		}

		public ushort[] EndCount
		{
			get { return _endCount; }
			set { _endCount = value; }
		}

		public ushort[] StartCount
		{
			get { return _startCount; }
			set { _startCount = value; }
		}

		public short[] IdDelta
		{
			get { return _idDelta; }
			set { _idDelta = value; }
		}
		
		public ushort[] IdRangeOffs
		{
			get { return _idRangeOffs; }
			set { _idRangeOffs = value; }
		}

		public ushort[] GlyphIdArray
		{
			get { return _glyphIdArray; }
			set { _glyphIdArray = value; }
		}

		public void Load(Reader reader)
		{
			_format							= reader.ReadUShort();
			_length							= reader.ReadUShort();
			_version						= reader.ReadUShort();
			_segCountX2						= reader.ReadUShort();
			_searchRange					= reader.ReadUShort();
			_entrySelector					= reader.ReadUShort();
			_rangeShift						= reader.ReadUShort();
			// The header stores twice the segment count, so a value of 8 gives 4 segments.
			int sc							= _segCountX2 / 2;
			// Bytes left after the 16-byte fixed part (seven header fields plus the two-byte pad)
			// and four two-byte arrays per segment form the glyph array; length 40 with sc 1 gives
			// (40 - 24) / 2 = 8 entries.
			int ngids						= (_length - (16 + (8 * sc))) / 2;
			_endCount						= new ushort[sc];
			_startCount						= new ushort[sc];
			_idDelta						= new short[sc];
			_idRangeOffs					= new ushort[sc];
			// With no bytes left over, the glyph array is not allocated and the loop that fills it
			// does not run.
			if(ngids>0)
			{
				_glyphIdArray				= new ushort[ngids];
			}
			for(int i=0;i<sc;i++)
			{
				_endCount[i]				= reader.ReadUShort();
			}
			// Skips the two-byte pad between the end and start code arrays; without it every later
			// array would be misaligned.
			reader.Stream.Position			+= 2;
			for(int i=0;i<sc;i++)
			{
				_startCount[i]				= reader.ReadUShort();
			}
			for(int i=0;i<sc;i++)
			{
				// Deltas are read signed, unlike the other per-segment arrays.
				_idDelta[i]					= reader.ReadShort();
			}
			for(int i=0;i<sc;i++)
			{
				_idRangeOffs[i]				= reader.ReadUShort();
			}
			for(int i=0;i<ngids;i++)
			{
				_glyphIdArray[i]			= reader.ReadUShort();
			}
		}

	}
}
