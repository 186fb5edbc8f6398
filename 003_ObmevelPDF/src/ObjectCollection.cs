/*
 * A growable array of PDF Object references kept in order, with append, insert at a position,
 * removal of one or more items, and clear. Appends and inserts first make room through Grow, which
 * makes a larger buffer and copies the live items into it; inserts then open a gap with
 * ShiftRight, and removals close one with ShiftLeft. Only the first Size slots of the buffer hold
 * items, and the rest up to the capacity are spare.
 */
using System;
using Obmevel.Encryption;
using Obmevel.PDF.Atoms;


namespace Obmevel.PDF
{
	public class ObjectCollection
	{
		// Attributes
		private Object[] _buffer;
		private int _size;
		private int _capacity;
		/// <summary>
		/// Step added to the capacity on each Grow; 0 means the capacity doubles instead.
		/// </summary>
		private int _growCapacity;

		
		// Constructors
		public ObjectCollection() : this(10)
		{
		}

		public ObjectCollection(int capacity)
		{
			_capacity		= capacity;
			_growCapacity	= 0;
			_buffer		= new Object[capacity];
			_size			= 0;
		}
		
		
		// Properties
		public Object[] Buffer
		{
			// The array's length is the capacity, not Size, so callers must stop at Size.
			get { return _buffer; }
		}

		public int Size
		{
			get { return _size; }
		}

		public int GrowCapacity
		{
			get { return _growCapacity; }
			set { _growCapacity = value; }
		}

		public Object this[int index]
		{
			// Checked only against the buffer length, not against Size.
			get { return _buffer[index]; }
			set { _buffer[index] = value; }
		}
		

		// Members
		private void Grow()
		{
			// Grow the internal type array
			if(_growCapacity == 0)
			{
				// Doubling 0 would leave 0, so an empty buffer grows to 1.
				_capacity += (_capacity > 0) ? _capacity : 1;
			}
			else
			{
				_capacity += _growCapacity;
			}

			// Creating new bigger buffer			
			Object[] _tempBuffer = new Object[_capacity];

			// Copying all the items of the old buffer
			for(int i = 0 ; i < _size ; i++)
			{
				_tempBuffer[i] = _buffer[i];
			}

			_buffer = _tempBuffer;
		}

		private void ShiftRight(int index, int shift)
		{
			int i = 0;
			// Copies from the last item backwards so no item is overwritten before it moves; the
			// caller must already have room for shift more slots.
			while(_size - i > index)
			{
				i++;

				_buffer[_size + shift - i] = _buffer[_size - i];
				_buffer[_size - i] = null;
			}

			_size += shift;
		}

		private void ShiftLeft(int index, int shift)
		{
			// Items from index onwards move down to index - shift. For example, with Size 5,
			// Remove(1) calls ShiftLeft(2, 1): items 2..4 move to 1..3, count is 3, and Size
			// becomes 2 - 1 + 3 = 4.
			int start = index - shift;
			int old = index;
			int i = start;
			int count = 0;

			while(i < _size)
			{
				if(start >= 0 && start < _size && old >= 0 && old < _size)
				{
					_buffer[start] = _buffer[old];
					count++;
				}

				start++;
				old++;
				i++;
			}

			_size = index - shift + count;

			if(_size < 0)
			{
				_size = 0;
			}
		}
		
		
		public int Add(Object value)
		{ 
			// Checking Capacity
			if(_size >= _capacity)
			{
				Grow();
			}
			
			_buffer[_size] = value;
			_size++;
			
			// The position where the value was stored.
			return _size - 1;
		}

		public void Add(Object[] buffer)
		{
			Add(buffer, 0, buffer.Length);
		}

		public void Add(Object[] buffer, int size)
		{
			Add(buffer, 0, size);
		}

		public void Add(Object[] buffer, int offset, int size)
		{
			int j = offset;
			int m = buffer.Length;
			// Copies at most size items and never goes past the end of buffer.
			if(m > offset + size)
			{
				m = offset + size;
			}

			while(_capacity < _size + m - j)
			{
				Grow();
			}

			for( ; j < m ; j++)
			{
				_buffer[_size] = buffer[j];
				_size++;
			}
		}


		public void Insert(Object value, int index)
		{
			// A position at or past Size appends, so no gap opens in the buffer.
			if(index >= _size)
			{
				Add(value);
				return;
			}

			if(_size >= _capacity)
			{
				Grow();
			}

			ShiftRight(index, 1);
			_buffer[index] = value;
		}

		public void Insert(Object[] buffer, int index)
		{
			Insert(buffer, 0, buffer.Length, index);
		}

		public void Insert(Object[] buffer, int size, int index)
		{
			Insert(buffer, 0, size, index);
		}

		public void Insert(Object[] buffer, int offset, int size, int index)
		{
			if(index >= _size)
			{
				Add(buffer, offset, size);
				return;
			}

			int j = offset;
			int m = buffer.Length;
			if(m > offset + size)
			{
				m = offset + size;
			}

			while(_capacity < _size + m - j)
			{
				Grow();
			}

			// m - j is the number of items left to insert after clamping.
			ShiftRight(index, m - j);

			for( ; j < m ; j++)
			{
				_buffer[index] = buffer[j];
				index++;
			}
		}



		public void Remove(int index)
		{
			ShiftLeft(index + 1, 1);
		}

		public void Remove(int index, int count)
		{
			ShiftLeft(index + count, count);
		}

		public void Clear()
		{
			for(int i = 0 ; i < _size ; i++)
			{
				_buffer[i] = null;
			}

			_size = 0;
		}
	}
}
