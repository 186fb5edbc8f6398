using System;

namespace Obmevel.Drawing.Layout 
{
	/// <summary>
	/// Growable array of blocks. Size counts the items in use. Buffer returns the backing array,
	/// whose length is the capacity, and slots past Size are not guaranteed to be null.
	/// </summary>
	public class BlockCollection
	{
		private Block[] _buffer;
		private int _size, _capacity, _growCapacity;

		public BlockCollection(): this(10){}
		public BlockCollection(int capacity)
		{
			_capacity = capacity;
			// GrowCapacity 0 means each Grow doubles the capacity; otherwise it adds GrowCapacity.
			_growCapacity = 0;
			_buffer = new Block[capacity];
			_size = 0;
		}

		public Block[] Buffer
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

		public Block this[int index]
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
			Block[] temp = new Block[_capacity];
			for(int i=0;i<_size;i++)
			{
				temp[i] = _buffer[i];
			}
			_buffer = temp;
		}

		private void ShiftRight(int index, int shift)
		{
			int i = 0;
			// Copies from the end backwards so overlapping moves do not overwrite items not yet
			// moved. The caller must have grown capacity to at least Size + shift first.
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
			// Moves the items from `index` on down by `shift`, dropping the `shift` items just
			// before index. Example: Size 5 and Remove(1) call ShiftLeft(2, 1), which moves 3
			// items, so Size = 1 + 3 = 4.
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
		/// Добавить блок в конец коллекции.
		/// </summary>
		/// <param name="value">Блок.</param>
		/// <returns>Порядковый номер.</returns>
		public int Add(Block value)
		{
			if(_size >= _capacity) Grow();
			_buffer[_size] = value;
			_size++;
			// Returns the index the block was stored at.
			return _size-1;
		}
		/// <summary>
		/// Добавить блоки в конец коллекции.
		/// </summary>
		/// <param name="buffer">Массив блоков.</param>
		public void Add(Block[] buffer)
		{
			Add(buffer, 0, buffer.Length);
		}
		/// <summary>
		/// Добавить блоки в конец коллекции.
		/// </summary>
		/// <param name="buffer">Массив блоков.</param>
		/// <param name="size">Размер пакета.</param>
		public void Add(Block[] buffer, int size)
		{
			Add(buffer, 0, size);
		}
		/// <summary>
		/// Добавить блоки в конец коллекции.
		/// </summary>
		/// <param name="buffer">Массив блоков.</param>
		/// <param name="offset">Индекс первого элемента.</param>
		/// <param name="size">Размер пакета.</param>
		public void Add(Block[] buffer, int offset, int size)
		{
			int i = offset;
			int j = buffer.Length;
			// Copies buffer[offset] up to buffer[offset + size], stopping early at the end of the
			// array.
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
		/// Вставить блок.
		/// </summary>
		/// <param name="value">Блок.</param>
		/// <param name="index">Порядковый номер.</param>
		public void Insert(Block value, int index)
		{
			// An index at or past Size appends instead.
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
		/// Вставить блоки.
		/// </summary>
		/// <param name="buffer">Массив блоков.</param>
		/// <param name="index">Порядковый номер.</param>
		public void Insert(Block[] buffer, int index)
		{
			Insert(buffer, 0, buffer.Length, index);
		}
		/// <summary>
		/// Вставить блоки.
		/// </summary>
		/// <param name="buffer">Массив блоков.</param>
		/// <param name="size">Размер пакета.</param>
		/// <param name="index">Порядковый номер.</param>
		public void Insert(Block[] buffer, int size, int index)
		{
			Insert(buffer, 0, size, index);
		}
		/// <summary>
		/// Вставить блоки.
		/// </summary>
		/// <param name="buffer">Массив блоков.</param>
		/// <param name="offset">Индекс первого элемента.</param>
		/// <param name="size">Размер пакета.</param>
		/// <param name="index">Порядковый номер.</param>
		public void Insert(Block[] buffer, int offset, int size, int index)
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
		/// Удалить блок.
		/// </summary>
		/// <param name="index">Порядковый номер.</param>
		public void Remove(int index)
		{
			ShiftLeft(index+1, 1);
		}
		/// <summary>
		/// Удалить блоки.
		/// </summary>
		/// <param name="index">Порядковый номер первого удаляемого.</param>
		/// <param name="count">Количество удаляемых блоков.</param>
		public void Remove(int index, int count)
		{
			ShiftLeft(index+count, count);
		}

		/// <summary>
		/// Очистить.
		/// </summary>
		public void Clear()
		{
			// References are cleared up to Size so the blocks can be collected. Capacity is kept.
			for(int i=0;i<_size;i++)
			{
				_buffer[i] = null;
			}
			_size = 0;
		}
	}
}
