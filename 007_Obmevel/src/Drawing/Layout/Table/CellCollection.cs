/*
 * Keeps a growable list of Cell references in an internal array, with the elements in the first
 * Size slots. Add and Insert call the private Grow to swap in a larger array whenever the current
 * one lacks room. Insert opens a gap with ShiftRight before writing, and Remove closes one with
 * ShiftLeft. Both shifts work in place on the same array and update Size.
 */
using System;

namespace Obmevel.Drawing.Layout.Table
{
	public class CellCollection
	{
		/* Constructors */
		
		public CellCollection() : this(10)
		{
			;
		}
		
		public CellCollection(int capacity)
		{
			_capacity = capacity;
			_growCapacity = 0;
			_buffer = new Cell[capacity];
			_size = 0;
		}
		
		
		/* Properties */
		
		// buffer
		
		public Cell[] Buffer
		{
			get
			{
				// Returns the internal array itself, not a copy. Its length is the capacity, and
				// only the first Size entries are elements. Grow gives this object a new array, so
				// a reference taken earlier no longer follows later changes.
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
		
		public Cell this[int index]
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
				// With GrowCapacity at zero the capacity doubles, so 10 becomes 20 and 0 becomes
				// 1; any other value is added as a fixed step.
				_capacity += _capacity > 0 ? _capacity : 1;
			}
			else
			{
				_capacity += _growCapacity;
			}
			
			Cell[] temp = new Cell[_capacity];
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
			// Walks from the last element down to index, so each one is copied before its slot is
			// overwritten; [a,b,c] with index 1 and shift 2 becomes [a,null,null,b,c] with Size 5.
			// The caller must have grown the array first.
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
			// Copies every element from index onward back by shift slots, then sets Size to index
			// - shift plus the number copied; Remove(1) on [a,b,c,d] calls this with 2 and 1 and
			// leaves [a,c,d].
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
			_size = index - shift + newsize;
			if (_size < 0)
			{
				_size = 0;
			}
		}
		
		
		// addition
		
		public int Add(Cell value)
		{
			if (_size >= _capacity)
			{
				Grow();
			}
			
			_buffer[_size] = value;
			++_size;
			
			return _size - 1;
		}
		
		public void Add(Cell[] buffer)
		{
			Add(buffer, 0, buffer.Length);
		}
		
		public void Add(Cell[] buffer, int size)
		{
			Add(buffer, 0, size);
		}
		
		public void Add(Cell[] buffer, int offset, int size)
		{
			int count = offset;
			int stop = buffer.Length;
			
			// The range is clipped to the end of the source, so offset 2 with size 10 on a
			// five-element array copies three items.
			if (stop > offset + size)
			{
				stop = offset + size;
			}
			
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
		
		public void Insert(Cell value, int index)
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
		
		public void Insert(Cell[] buffer, int index)
		{
			Insert(buffer, 0, buffer.Length, index);
		}
		
		public void Insert(Cell[] buffer, int size, int index)
		{
			Insert(buffer, 0, size, index);
		}
		
		public void Insert(Cell[] buffer, int offset, int size, int index)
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
		
		private Cell[] _buffer;
		private int _size;
		private int _capacity;
		private int _growCapacity;
		
	}
}
