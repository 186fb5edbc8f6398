/*
 * Keeps CharRange references in a growable array where only the first Size slots are in use; Add
 * and Insert call Grow until the needed count fits, then ShiftRight opens a gap for inserts, while
 * Remove closes one through ShiftLeft.
 */
using System;

namespace Obmevel.Utils
{
	public class CharRangeCollection
	{
		// буфер
		private CharRange[] _buffer;
		// размер коллекции
		private int _size;
		// количество элементов, на которое расчитан буфер
		private int _capacity;
		// шаг увеличения буфера
		private int _growCapacity;

		public CharRangeCollection() : this(10)
		{
		}

		public CharRangeCollection(int capacity)
		{
			_capacity = capacity;
			// A zero step makes Grow double the capacity instead of adding a fixed amount.
			_growCapacity = 0;
			_buffer = new CharRange[capacity];

			_size = 0;
		}

		/// <summary>
		/// Returns the internal array itself, unused slots past Size included; Grow swaps in a new
		/// array, so a reference held from before no longer tracks the collection.
		/// </summary>
		public CharRange[] Buffer
		{
			get
			{
				return _buffer;
			}
		}

		public int Size
		{
			get
			{
				return _size;
			}
		}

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

		/// <summary>
		/// Indexes the array directly, so slots past Size are reachable and no check against Size
		/// is made.
		/// </summary>
		public CharRange this[int index]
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


		// выделяет память для буфера
		private void Grow()
		{
			if (_growCapacity==0)
			{
				_capacity += _capacity;
				// Doubling zero leaves zero, so the capacity starts again at one.
				if (_capacity == 0) _capacity = 1;
			}
			else
			{
				_capacity += _growCapacity;
			}

			CharRange[] tmp = new CharRange[_capacity];

			for (int i=0; i<_size; i++)
			{
				tmp[i] = _buffer[i];
			}

			_buffer = tmp;
		}

		// сдвигает часть буфера(с конечного индекса до текущего) на сдвиг вправо
		private void ShiftRight(int index, int shift) 
		{
			int I = 0;

			// Copies from the last element backward so overlapping moves never overwrite items not
			// yet moved; with size 3, index 1 and shift 2, items 2 and 1 move to slots 4 and 3.
			// The caller must first grow the capacity to at least size plus shift.
			while(_size - I > index) 
			{
				I++;
				_buffer[_size+shift-I] = _buffer[_size-I];
				_buffer[_size-I] = null;
			}

			_size += shift;
		}

		// сдвигает часть буфера(с конечного индекса до текущего) на сдвиг влево
		private void ShiftLeft(int index, int shift)
		{
			int shiftTo = index-shift;
			int shiftFrom = index;
			int G=shiftTo;
			int N = 0;

			for (; G<_size; G++) 
			{
				if (shiftTo >= 0 && shiftTo < _size && shiftFrom >= 0 
					&& shiftFrom < _size) 
				{
					_buffer[shiftTo] = _buffer[shiftFrom];
					N++;
				}
                
				shiftTo++;
				shiftFrom++;
			}
			
			// N counts the items actually copied, so the size ends at the new slot of the first
			// moved item plus that count; removing one item from the middle lowers the size by
			// one.
			_size = index-shift+N;
			if (_size < 0) _size = 0; 
		} 

		// добавить все данные в конец буфера
		public int Add(CharRange value)
		{
			if (_size >= _capacity) 
			{
				Grow();
			}
			
			_buffer[_size] = value;
			_size++;
            
			return _size-1;
		}
		
		// добавить буфер в конец буфера
		public void Add(CharRange[] buffer)
		{
			Add(buffer, 0, buffer.Length);
		}

		public void Add(CharRange[] buffer, int size)
		{
			Add(buffer, 0, size);
		}

		public void Add(CharRange[] buffer, int offset, int size)
		{
			int B = offset;
			int E = buffer.Length;

			// Clamps the range to the end of the source array: offset 2 and size 5 on four items
			// copy only two.
			if (E > offset + size) E = offset + size;
            
			while(_size + E - B > _capacity) 
			{
				Grow();
			}
			
			for(; B<E; B++) 
			{
				_buffer[_size] = buffer[B];
				_size++;
			}
		}

		// вставка всех данных в буфер по указанному месту
		public void Insert(CharRange value, int index) 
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
		
		public void Insert(CharRange[] buffer, int index) 
		{
			Insert(buffer, 0, buffer.Length, index);
		}

		public void Insert(CharRange[] buffer, int size, int index)  
		{
			Insert(buffer, 0, size, index);
		}
		
		public void Insert(CharRange[] buffer, int offset, int size, int index) 
		{
			if(index >= _size) 
			{
				Add(buffer, offset, size);
				return;
			}
			
			int B = offset;
			int E = buffer.Length;
			
			if (E > offset + size) E = offset + size;
			
			while(_size + E - B > _capacity) 
			{
				Grow();
			}
			
			ShiftRight(index, E - B);
			
			for(; B<E; B++) 
			{
				_buffer[index] = buffer[B];
				index++;
			}
		}
		
		// удалить из буфера элемент и сдвинуть буфер влево
		public void Remove(int index) 
		{
			ShiftLeft(index+1, 1);
		}
		
		public void Remove(int index, int count) 
		{
			ShiftLeft(index+count, count);
		}
		
		// удалить все элементы в буфере
		public void Clear() 
		{
			for(int I=0; I<_size; I++) 
			{
				_buffer[I] = null;
			}
			
			_size = 0;
		}
	}
}
