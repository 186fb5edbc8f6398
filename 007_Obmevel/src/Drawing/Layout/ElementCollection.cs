using System;

namespace Obmevel.Drawing.Layout 
{
	/// <summary>
	/// Growable array of elements. Size counts the items in use. Buffer returns the backing array,
	/// whose length is the capacity, and slots past Size are not guaranteed to be null.
	/// </summary>
	public class ElementCollection
	{
		private Element[] _buffer;
		private int _size, _capacity, _growCapacity;

		public ElementCollection(): this(10){}
		public ElementCollection(int capacity)
		{
			_capacity = capacity;
			// GrowCapacity 0 makes Grow double the capacity; otherwise it adds that amount each
			// time.
			_growCapacity = 0;
			_buffer = new Element[capacity];
			_size = 0;
		}

		public Element[] Buffer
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

		public Element this[int index]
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

		private void Grow()
		{
			if(_growCapacity == 0)
			{
				_capacity += _capacity > 0 ? _capacity : 1;
			}else
			{
				_capacity += _growCapacity;
			}
			Element[] temp = new Element[_capacity];
			for(int i=0;i<_size;i++)
			{
				temp[i] = _buffer[i];
			}
			_buffer = temp;
		}

		private void ShiftRight(int index, int shift)
		{
			int i = 0;
			// Walks from the end towards index so overlapping copies keep every item. Capacity
			// must already hold Size + shift.
			while(_size-i > index)
			{
				i++;
				_buffer[_size+shift-i] = _buffer[_size-i];
				_buffer[_size-i] = null;
			}
			_size += shift;
		}
		private void ShiftLeft(int index, int shift)
		{
			// Closes the gap of `shift` items before `index` by moving later items down. Example:
			// Size 5 and Remove(1, 2) call ShiftLeft(3, 2), which moves 2 items, so Size = 1 + 2 =
			// 3.
			int j = index-shift;
			int k = index;

			int r = j;
			int n = 0;
			for(;r < _size;r++)
			{
				if(j >= 0 && j < _size && k >= 0 && k < _size)
				{
					_buffer[j] = _buffer[k];
					n++;
				}
				j++;
				k++;
			}
			_size = index-shift+n;
			if(_size < 0)
			{
				_size = 0;
			}
		}

		/// <summary>
		/// Добавить элемент в конец коллекции.
		/// </summary>
		/// <param name="value">Элемент.</param>
		/// <returns>Порядковый номер.</returns>
		public int Add(Element value)
		{
			if(_size >= _capacity) Grow();
			_buffer[_size] = value;
			_size++;
			// Returns the index the element was stored at.
			return _size-1;
		}
		/// <summary>
		/// Добавить элементы в конец коллекции.
		/// </summary>
		/// <param name="buffer">Массив элементов.</param>
		public void Add(Element[] buffer)
		{
			Add(buffer, 0, buffer.Length);
		}
		/// <summary>
		/// Добавить элементы в конец коллекции.
		/// </summary>
		/// <param name="buffer">Массив элементов.</param>
		/// <param name="size">Размер пакета.</param>
		public void Add(Element[] buffer, int size)
		{
			Add(buffer, 0, size);
		}
		/// <summary>
		/// Добавить элементы в конец коллекции.
		/// </summary>
		/// <param name="buffer">Массив элементов.</param>
		/// <param name="offset">Индекс первого элемента.</param>
		/// <param name="size">Размер пакета.</param>
		public void Add(Element[] buffer, int offset, int size)
		{
			int i = offset;
			int j = buffer.Length;
			// The copied range ends at offset + size or at the end of the array, whichever comes
			// first.
			if(j <= offset+size)
			{
				j = buffer.Length;
			}else
			{
				j = offset+size;
			}
			while(_size+j-i > _capacity) Grow();
			for(;i<j;i++)
			{
				_buffer[_size] = buffer[i];
				_size++;
			}
		}

		/// <summary>
		/// Вставить элемент.
		/// </summary>
		/// <param name="value">Элемент.</param>
		/// <param name="index">Порядковый номер.</param>
		public void Insert(Element value, int index)
		{
			// Inserting at or past Size is a plain append.
			if(index >= _size)
			{
				Add(value);
				return;
			}

			if(_size >= _capacity) Grow();
			ShiftRight(index, 1);
			_buffer[index] = value;
		}
		/// <summary>
		/// Вставить элементы.
		/// </summary>
		/// <param name="buffer">Массив элементов.</param>
		/// <param name="index">Порядковый номер.</param>
		public void Insert(Element[] buffer, int index)
		{
			Insert(buffer, 0, buffer.Length, index);
		}
		/// <summary>
		/// Вставить элементы.
		/// </summary>
		/// <param name="buffer">Массив элементов.</param>
		/// <param name="size">Размер пакета.</param>
		/// <param name="index">Порядковый номер.</param>
		public void Insert(Element[] buffer, int size, int index)
		{
			Insert(buffer, 0, size, index);
		}
		/// <summary>
		/// Вставить элементы.
		/// </summary>
		/// <param name="buffer">Массив элементов.</param>
		/// <param name="offset">Индекс первого элемента.</param>
		/// <param name="size">Размер пакета.</param>
		/// <param name="index">Порядковый номер.</param>
		public void Insert(Element[] buffer, int offset, int size, int index)
		{
			if(index >= _size)
			{
				Add(buffer, offset, size);
				return;
			}

			int i = offset;
			int j = buffer.Length;
			if(j <= offset+size)
			{
				j = buffer.Length;
			}else
			{
				j = offset+size;
			}
			while(_size+j-i > _capacity) Grow();
			ShiftRight(index, j-i);
			for(;i<j;i++)
			{
				_buffer[index] = buffer[i];
				index++;
			}
		}

		/// <summary>
		/// Удалить элемент.
		/// </summary>
		/// <param name="index">Порядковый номер.</param>
		public void Remove(int index)
		{
			ShiftLeft(index+1, 1);
		}
		/// <summary>
		/// Удалить элементы.
		/// </summary>
		/// <param name="index">Порядковый номер первого удаляемого.</param>
		/// <param name="count">Количество удаляемых элементов.</param>
		public void Remove(int index, int count)
		{
			ShiftLeft(index+count, count);
		}

		/// <summary>
		/// Очистить.
		/// </summary>
		public void Clear()
		{
			// Drops references up to Size so the elements can be collected. Capacity is kept.
			for(int i=0;i<_size;i++)
			{
				_buffer[i] = null;
			}
			_size = 0;
		}
	}
}
