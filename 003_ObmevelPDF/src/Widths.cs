/*
 * Collects up to 256 glyph widths in order and writes them as a PDF integer array whose WrapBound
 * is 16.
 */
using System;

using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
	// PDF > Widths
	// Ширины символов в шрифте Type1/TrueType
	public class Widths:PDF.Object
	{
		private int    _size;
		private int    _maxSize;
		private int[]  _content;
		private bool   _solid;
		
		public Widths ()
		{
			_size    = 0;
			_maxSize = 256;
			_content = new int[_maxSize];
			_solid   = false;
		}
	
		public int[] Content
		{get{return _content;}}
		
		public int Size
		{get{return _size;}}
		
		public bool Solid
		{
			get {return _solid;}
			set {_solid=value;}
		}
		
		public int this[int index]
		{
			get {return _content[index];}
			set {_content[index]=value;}
		}
		
		public void Add(int value)
		{
			// Values past the 256th are dropped without error.
			if (_size < _maxSize)
			{
				_content[_size]=value;
				_size++;
			}
		}
		
		protected override void WriteBody(Writer writer)
		{
			Atoms.Array ar = new Atoms.Array();
			ar.WrapBound = 16;
			Atoms.AtomCollection atoms = ar.Content;

			if (_solid)
			{
				for (int i=0; i<_size; i++)
				{
					atoms.Add(new Integer(_content[i]));
				}
			}
			else
			{
				for (int i=0; i<_size; i++)
				{
					// Unless Solid is set, six widths of 500 are inserted before the 27th stored
					// value. With 30 stored widths the array gets 36 entries: indexes 0–25, six
					// 500s, then indexes 26–29.
					if (i==26)
					{
						for (int j=0; j<6; j++) {atoms.Add(new Integer(500));}
					}

					atoms.Add(new Integer(_content[i]));
				}
			}
			ar.Write(writer);
		}
	}
}
