using System;

namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// Growable array of atoms; only the first Size slots of Buffer hold live entries.
	/// </summary>
	public class AtomCollection
	{
		Atom[] _buffer;
		int    _size;
		int    _capacity;
		int    _growCapacity;

		public AtomCollection() : this(10)
		{

		}

		public AtomCollection(int capacity)
		{
			_capacity     = capacity;
			// A grow step of zero means each Grow doubles the capacity, for example 10 to 20 to
			// 40.
			_growCapacity = 0; //if 0 then double the capacity
			_buffer       = new Atom[capacity];
			_size         = 0;
		}

		/// <summary>
		/// Массив ссылок объектов Atom
		/// </summary>
		public Atom[] Buffer
		{
			// Exposes the internal array itself, whose length is the capacity and not Size.
			get { return _buffer; }
		}

		/// <summary>
		/// Текущая длина массива
		/// </summary>
		public int Size
		{
			get { return _size; }
		}

		/// <summary>
		/// Определính логику и объём добавляемой памяти при переполнении массива. Если внутренний массив
		/// нужно расширить больше чем под текущее количество элементов, то для этого действия свойство
		/// GrowCapacity устанавливать не нужно.
		/// </summary>
		public int GrowCapacity
		{
			get { return _growCapacity; }
			set { _growCapacity = value; }
		}

		/// <summary>
		/// Индексатор для работы с коллекцией Atom, как со встроенным массивом
		/// </summary>
		/// <param name="index">Порядковый номер элемента</param>
		/// <returns>Atom</returns>
		public Atom this[int index]
		{
			get { return _buffer[index]; }
			set { _buffer[index] = value; }
		}

		/// <summary>
		/// Увеличение внутреннего массива, если нужна вставка большого числа элементов
		/// </summary>
		/// <returns>Нет</returns>
		private void Grow()
		{
			if(_growCapacity == 0)
			{
				// Doubling from a capacity of zero would stay at zero, so that case grows by one.
				_capacity += (_capacity > 0) ? _capacity : 1;
			}
			else
			{
				_capacity += _growCapacity;
			}

			Atom[] newBuffer = new Atom[_capacity];

			for(int i = 0; i < _size; i++)
			{
				newBuffer[i] = _buffer[i];
			}

			_buffer = newBuffer;
		}

		/// <summary>
		/// Процедура сдвига элементов внутреннего массива при вставках
		/// </summary>
		/// <param name="index">Индекс, с которого начинается сдвиг</param>
		/// <param name="shift">Направление и число элементов, на которые нужно сдвинуть</param>
		/// <returns>Нет</returns>
		private void ShiftRight(int index, int shift)
		{
			// Walks from the end toward index so no element is overwritten before it has been
			// moved; the caller must have ensured room for shift more slots.
			int counter = 0;

			while(_size - counter > index)
			{
				counter++;
				_buffer[_size + shift - counter] = _buffer[_size - counter];
				// Clears the vacated slot; slots inside the shifted range are filled afterwards by
				// the caller.
				_buffer[_size - counter] = null;
			}

			_size += shift;
		}

		/// <summary>
		/// Процедура сдвига элементов внутреннего массива при удалении элементов
		/// </summary>
		/// <param name="index">Индекс, с которого начинается сдвиг</param>
		/// <param name="shift">Направление и число элементов, на которые нужно сдвинуть</param>
		/// <returns>Нет</returns>
		private void ShiftLeft(int index, int shift)
		{
			// Copies elements from index onward down to index-shift; for Remove(2) on 5 items this
			// moves items 3 and 4 into slots 2 and 3.
			int start1 = index-shift;
			int start2 = index;
			int end2   = start1;
			int count  = 0;

			while(end2 < _size)
			{
				if(start1 >= 0 && start1 < _size && start2 >= 0 && start2 < _size)
				{
					_buffer[start1] = _buffer[start2];
					count++;
				}
				start1++;
				start2++;
				end2++;
			}

			// The new size is the number of kept elements before the gap plus the number moved;
			// clamped at zero for an index past the start.
			_size = index - shift + count;
			if(_size < 0)
			{
				_size = 0;
			}
		}

		/// <summary>
		/// Добавить значение в конец списка
		/// </summary>
		/// <param name="value">Добавляемое значение</param>
		/// <returns>Позиция добавляемого в массив значения</returns>
		public int Add(Atom value)
		{
			// Grows only when full, so Add is amortized constant time under doubling.
			if(_size >= _capacity)
				Grow();

			_buffer[_size] = value;
			_size++;

			return (_size - 1);
		}

		/// <summary>
		/// Добавление массива значений
		/// </summary>
		/// <param name="buffer">Добавляемый массив значений Atom</param>
		/// <returns>Нет</returns>
		public void Add(Atom[] buffer)
		{
			Add(buffer, 0, buffer.Length);
		}

		/// <summary>
		/// Добавление массива значений
		/// </summary>
		/// <param name="buffer">Добавляемый массив значений Atom</param>
		/// <returns>Нет</returns>
		public void Add(Atom[] buffer, int size)
		{
			Add(buffer, 0, size);
		}

		/// <summary>
		/// Добавление массива значений
		/// </summary>
		/// <param name="buffer">Добавляемый массив значений Atom</param>
		/// <returns>Нет</returns>
		public void Add(Atom[] buffer, int offset, int size)
		{
			int i = offset;
			int length = buffer.Length;

			// Caps the copy at the end of the source, so a size running past buffer.Length is
			// silently shortened.
			if(length > offset+size)
			{
				length = offset+size;
			}

			// Loops because one Grow step with a fixed GrowCapacity may not be enough for a large
			// batch.
			while(_size + length - i > _capacity)
			{
				Grow();
			}

			for(; i < length; i++)
			{
				_buffer[_size] = buffer[i];
				_size++;
			}
		}

		/// <summary>
		/// Добавление в указанную позицию значения
		/// </summary>
		/// <param name="value">Добавляемое значение</param>
		/// <param name="index">Позиция, в которую добавляется значение</param>
		/// <returns>Нет</returns>
		public void Insert(Atom value, int index)
		{
			// An index at or past the end appends, so Insert never leaves gaps.
			if(index >= _size)
			{
				Add(value);
				return;
			}

			if(_size >= _capacity)
				Grow();

			ShiftRight(index, 1);

			_buffer[index] = value;
		}

		/// <summary>
		/// Добавление в указанную позицию массива значений
		/// </summary>
		/// <param name="buffer">Добавляемые значения</param>
		/// <param name="index">Позиция, в которую добавляются значения</param>
		/// <returns>Нет</returns>
		public void Insert(Atom[] buffer, int index)
		{
			Insert(buffer, 0, buffer.Length, index);
		}

		/// <summary>
		/// Добавление в указанную позицию массива значений
		/// </summary>
		/// <param name="buffer">Добавляемые значения</param>
		/// <param name="index">Позиция, в которую добавляются значения</param>
		/// <returns>Нет</returns>
		public void Insert(Atom[] buffer, int size, int index)
		{
			Insert(buffer, 0, size, index);
		}

		/// <summary>
		/// Добавление в указанную позицию массива значений
		/// </summary>
		/// <param name="buffer">Добавляемые значения</param>
		/// <param name="index">Позиция, в которую добавляются значения</param>
		/// <returns>Нет</returns>
		public void Insert(Atom[] buffer, int offset, int size, int index)
		{
			if(index >= _size)
			{
				Add(buffer, offset, size);
				return;
			}

			int i = offset;
			int length = buffer.Length;

			if(length > offset+size)
			{
				length = offset+size;
			}

			while(_size + length - i > _capacity)
			{
				Grow();
			}

			// Shifts by the number of elements copied from the source.
			ShiftRight(index, length - i);

			for(; i < length; i++)
			{
				_buffer[index] = buffer[i];
				index++;
			}
		}

		/// <summary>
		/// Удалить указанный по индексу элемент
		/// </summary>
		/// <param name="index">Индекс удаляемого элемента</param>
		/// <returns>Нет</returns>
		public void Remove(int index)
		{
			// Removing one element means shifting the tail that starts at index+1 left by one.
			ShiftLeft(index+1, 1);
		}

		/// <summary>
		/// Удалить указанные по индексу элементы
		/// </summary>
		/// <param name="index">С какого индекса удалять</param>
		/// <returns>Нет</returns>
		public void Remove(int index, int count)
		{
			ShiftLeft(index+count, count);
		}

		/// <summary>
		/// Очищение всей информации в списке, при этом внутренний массив не освобождается.
		/// </summary>
		/// <returns>Нет</returns>
		public void Clear()
		{
			// Nulls the used slots so the atoms can be collected while the buffer keeps its
			// capacity.
			for(int i = 0; i < _size; i++)
			{
				_buffer[i] = null;
			}
			_size = 0;
		}
	}
}
