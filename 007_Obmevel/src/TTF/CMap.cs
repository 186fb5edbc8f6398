/*
 * Reads a TrueType cmap table from a reader positioned at its start, following each encoding
 * record's offset to load the first platform 1 subtable as format 0 into Mac and the first
 * platform 3 subtable as format 4 into Win.
 */
using System;

namespace Obmevel.TTF
{
	
	public class CMap
	{

		private ushort						_version;
		private ushort						_numEncTabs;
		private CMapFormat0					_mac;
		private CMapFormat4					_win;
		
		public CMap()
		{
			_version						= 0;
			_numEncTabs						= 0;
			_mac							= null;
			_win							= null;
		}

		public ushort Version
		{
			get { return _version; }
			set { _version = value; }
		}

		public ushort NumEncTabs
		{
			get { return _numEncTabs; }
			set { _numEncTabs = value; }
		}

		public CMapFormat0 Mac
		{
			get { return _mac; }
			set { _mac = value; }
		}

		public CMapFormat4 Win
		{
			get { return _win; }
			set { _win = value; }
		}

		public void Load(Reader reader)
		{
			// Subtable offsets count from where this table begins, so the start is captured before
			// reading anything.
			int cmapStart						= (int)reader.Stream.Position;
			_version							= reader.ReadUShort();
			_numEncTabs							= reader.ReadUShort();
			for(int i=0;i<_numEncTabs;i++)
			{
				ushort platformId				= reader.ReadUShort();
				ushort encodingId				= reader.ReadUShort();
				uint offset						= reader.ReadUInt();
				
				// The directory position is restored after each subtable, so the next encoding
				// record is read from the directory and not from subtable data.
				int cpos = (int)reader.Stream.Position;
				reader.Stream.Position			= cmapStart + (int)offset;

				switch((int)platformId)
				{
					case 1:
						// Later records for the same platform are ignored.
						if(_mac==null)
						{
							_mac				= new CMapFormat0();
							_mac.Load(reader);
						}
						break;
					case 3:
						if(_win==null)
						{
							_win				= new CMapFormat4();
							_win.EncodingId		= encodingId;
							_win.Load(reader);
						}
						break;
					default:
						break;
				}
				reader.Stream.Position			= cpos;
			}
		}

	}
}
