/*
 * Keeps Image units in an array-backed list sized for five by default, with the elements in the
 * first Size slots. Grow swaps in a larger array when Add or Insert would overflow it. Insert
 * moves later images right with ShiftRight, and Remove moves them left with ShiftLeft.
 */
using System;

namespace Obmevel.Drawing.Layout.Text.Blocks
{
	public class ImageCollection
	{
		/* Constructors */
		
		public ImageCollection() : this(5)
		{
			;
		}
		
		public ImageCollection(int capacity)
		{
			_capacity = capacity;
			_growCapacity = 0;
			_buffer = new Image[capacity];
			_size = 0;
		}
		
		
		/* Properties */
		
		// buffer
		
		public Image[] Buffer
		{
			get
			{
				// Gives the internal array, not a copy; only indexes below Size are images of the
				// collection, and after Grow a previously returned array is detached from it.
				return _buffer;
			}
		}
		
		
		// size
		
		public int Size
		{
			get
			{
				return _size;
			}
		}
		
		
		// grow capacity
		
		public int GrowCapacity
		{
			get
			{
				return _growCapacity;
			}
			set
			{
				_growCapacity = value;
			}
		}
		
		
		/* Indexer */
		
		public Image this[int index]
		{
			get
			{
				return _buffer[index];
			}
			set
			{
				_buffer[index] = value;
			}
		}
		
		
		/* Methods */
		
		// grow
		
		private void Grow()
		{
			if (_growCapacity == 0)
			{
				// Default growth doubles, 5 to 10 to 20, and an empty array goes to one slot; a
				// nonzero GrowCapacity is added instead.
				_capacity += _capacity > 0 ? _capacity : 1;
			}
			else
			{
				_capacity += _growCapacity;
			}
			
			Image[] temp = new Image[_capacity];
			
			for (int i = 0; i < _size; ++i)
			{
				temp[i] = _buffer[i];
			}
			
			_buffer = temp;
		}
		
		
		// shift right
		
		private void ShiftRight(int index, int shift)
		{
			int t = 0;
			// Moves images from the top down, so none is overwritten before it is copied, and
			// nulls each slot it moves an image out of; Size then rises by shift.
			while (_size - t > index)
			{
				++t;
				_buffer[_size + shift - t] = _buffer[_size - t];
				_buffer[_size - t] = null;
			}
			
			_size += shift;
		}
		
		
		// shift left
		
		private void ShiftLeft(int index, int shift)
		{
			int src = index - shift;
			int dst = index;
			int oldsize = src;
			int newsize = 0;
			while (oldsize < _size)
			{
				if (src >= 0 && src < _size && dst >= 0 && dst < _size)
				{
					_buffer[src] = _buffer[dst];
					++newsize;
				}
				++src;
				++dst;
				++oldsize;
			}
			// Size becomes index - shift plus the images copied back; Remove(1, 2) on [a,b,c,d,e]
			// copies d and e into slots 1 and 2 and sets Size to 3 - 2 + 2 = 3.
			_size = index - shift + newsize;
			
			if (_size < 0)
			{
				_size = 0;
			}
		}
		
		
		// addition
		
		public int Add(Image value)
		{
			if (_size >= _capacity)
			{
				Grow();
			}
			
			_buffer[_size] = value;
			++_size;
			
			return _size - 1;
		}
		
		public void Add(Image[] buffer)
		{
			Add(buffer, 0, buffer.Length);
		}
		
		public void Add(Image[] buffer, int size)
		{
			Add(buffer, 0, size);
		}
		
		public void Add(Image[] buffer, int offset, int size)
		{
			int count = offset;
			int stop = buffer.Length;
			
			if (stop > offset + size)
			{
				stop = offset + size;
			}
			
			// Grow may need several rounds here; with the default doubling, adding 12 images to a
			// full list of 5 grows it to 10 and then to 20.
			while (_size + stop - count > _capacity)
			{
				Grow();
			}
			while (count < stop)
			{
				_buffer[_size] = buffer[count];
				
				++_size;
				++count;
			}
		}
		
		
		// insertion
		
		public void Insert(Image value, int index)
		{
			if (index >= _size)
			{
				Add(value);
				return;
			}
			
			if (_size >= _capacity)
			{
				Grow();
			}
			
			ShiftRight(index, 1);
			
			_buffer[index] = value;
		}
		
		public void Insert(Image[] buffer, int index)
		{
			Insert(buffer, 0, buffer.Length, index);
		}
		
		public void Insert(Image[] buffer, int size, int index)
		{
			Insert(buffer, 0, size, index);
		}
		
		public void Insert(Image[] buffer, int offset, int size, int index)
		{
			if (index >= _size)
			{
				Add(buffer, offset, size);
				return;
			}
			
			int count = offset;
			int stop = buffer.Length;
			
			if (stop > offset + size)
			{
				stop = offset + size;
			}
			
			while (_size + stop - count > _capacity)
			{
				Grow();
			}
			
			ShiftRight(index, stop - count);
			
			while (count < stop)
			{
				_buffer[index] = buffer[count];
				
				++index;
				++count;
			}
		}
		
		
		// removal
		
		public void Remove(int index)
		{
			ShiftLeft(index + 1, 1);
		}
		
		public void Remove(int index, int count)
		{
			ShiftLeft(index + count, count);
		}
		
		
		// clear
		
		public void Clear()
		{
			for (int i = 0; i < _size; ++i)
			{
				_buffer[i] = null;
			}
			
			_size = 0;
		}
		
		
		/* Fields */
		
		private Image[] _buffer;
		private int _size;
		private int _capacity;
		private int _growCapacity;
		
	}
}
