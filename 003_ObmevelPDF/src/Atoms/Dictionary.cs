using System;

namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// PDF dictionary of key-value pairs, written between double angle brackets.
	/// </summary>
	public class Dictionary : Atom
	{
		EntryCollection _content;
		int             _wrapBound;

		public Dictionary()
		{
			_content   = new EntryCollection();
			_wrapBound = 0;
		}

		/// <summary>
		/// Список пар ключ-значение словаря
		/// </summary>
		public EntryCollection Content
		{
			get { return _content; }
		}

		/// <summary>
		/// Количество записей на строку при сериализации
		/// </summary>
		public int WrapBound
		{
			get { return _wrapBound; }
			set { _wrapBound = value; }
		}

		/// <summary>
		/// Структура для хранения пары ключ-значение
		/// </summary>
		public class Entry : Atom
		{
			/// <summary>
			/// The key is a Name, so it is written with a leading slash.
			/// </summary>
			Name _key;
			Atom _value;

			public Entry() : this(null, null)
			{

			}

			/// <summary>
			/// Copies the key and value references of another entry, not the objects they point to.
			/// </summary>
			public Entry(Entry entry) : this(entry.Key, entry.Value)
			{

			}

			public Entry(Name key, Atom value)
			{
				_key   = key;
				_value = value;
			}

			/// <summary>
			/// Ключ
			/// </summary>
			public Name Key
			{
				get { return _key; }
				set { _key = value; }
			}

			/// <summary>
			/// Значение
			/// </summary>
			public Atom Value
			{
				get { return _value; }
				set { _value = value; }
			}

			/// <summary>
			/// Процедура сериализации объекта
			/// </summary>
			/// <param name="writer">Объект для формирования PDF</param>
			/// <returns>Нет</returns>
			public override void Write(Writer writer)
			{
				// An entry with a missing key or value writes nothing, though the separator after
				// it is still written by the dictionary.
				if(_key == null || _value == null)
				{
					return;
				}

				_key.Write(writer);
				writer.Write(" ");
				_value.Write(writer);
			}
		}

		/// <summary>
		/// Класс для хранения списка пар ключ-значение словаря
		/// </summary>
		public class EntryCollection
		{
			/// <summary>
			/// Same growable-array scheme as AtomCollection, typed for entries; only the first Size
			/// slots are live.
			/// </summary>
			Entry[] _buffer;
			int    _size;
			int    _capacity;
			int    _growCapacity;

			public EntryCollection() : this(10)
			{

			}

			public EntryCollection(int capacity)
			{
				_capacity     = capacity;
				// Zero means Grow doubles the capacity; a capacity of zero first grows to one slot.
				_growCapacity = 0;
				_buffer       = new Entry[capacity];
				_size         = 0;
			}

			/// <summary>
			/// Внутренний массив
			/// </summary>
			public Entry[] Buffer
			{
				// Returns the internal array, whose length is the capacity, not the entry count.
				get { return _buffer; }
			}

			/// <summary>
			/// Размер списка
			/// </summary>
			public int Size
			{
				get { return _size; }
			}

			/// <summary>
			/// Fixed number of slots added on each Grow; zero selects doubling.
			/// </summary>
			public int GrowCapacity
			{
				get { return _growCapacity; }
				set { _growCapacity = value; }
			}

			/// <summary>
			/// Индексатор
			/// </summary>
			public Entry this[int index]
			{
				get { return _buffer[index]; }
				set { _buffer[index] = value; }
			}

			/// <summary>
			/// Процедура увеличение буфера
			/// </summary>
			/// <returns>Нет</returns>
			private void Grow()
			{
				// For a grow step of 5 and capacity 10 the next capacity is 15; for zero it is 20.
				if(_growCapacity == 0)
				{
					_capacity += (_capacity > 0) ? _capacity : 1;
				}
				else
				{
					_capacity += _growCapacity;
				}

				Entry[] newBuffer = new Entry[_capacity];

				for(int i = 0; i < _size; i++)
				{
					newBuffer[i] = _buffer[i];
				}

				_buffer = newBuffer;
			}

			/// <summary>
			/// Процедура сдвига значений внутреннего массива вправо
			/// </summary>
			/// <param name="index">Стартовый индекс</param>
			/// <param name="shift">На сколько сдвигать</param>
			/// <returns>Нет</returns>
			private void ShiftRight(int index, int shift)
			{
				// Copies from the last element backwards so moved entries are not overwritten;
				// room for shift more slots must already exist.
				int count = 0;

				while(_size - count > index)
				{
					count++;
					_buffer[_size + shift - count] = _buffer[_size - count];
					_buffer[_size - count] = null;
				}

				_size += shift;
			}

			/// <summary>
			/// Процедура сдвига значений внутреннего массива влево
			/// </summary>
			/// <param name="index">Стартовый индекс</param>
			/// <param name="shift">На сколько сдвигать</param>
			/// <returns>Нет</returns>
			private void ShiftLeft(int index, int shift)
			{
				// Moves entries from index onward down by shift; for Remove(1, 2) on 6 entries,
				// entries 3 to 5 move to slots 1 to 3.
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

				// Size becomes the kept prefix plus the moved tail, clamped so it never goes below
				// zero.
				_size = index - shift + count;
				if(_size < 0)
				{
					_size = 0;
				}
			}

			/// <summary>
			/// Процедура добавления в конец
			/// </summary>
			/// <param name="value">Значение для добавления</param>
			/// <returns>Позиция добавленного значения</returns>
			public int Add(Entry value)
			{
				// Grows only on a full buffer, so repeated Add is amortized constant time with
				// doubling.
				if(_size >= _capacity)
					Grow();

				_buffer[_size] = value;
				_size++;

				return (_size - 1);
			}

			/// <summary>
			/// Wraps the pair in a new Entry; duplicate keys are not checked and are both written.
			/// </summary>
			public int Add(Name key, Atom value)
			{
				Entry en = new Entry(key, value);
				return Add(en);
			}

			/// <summary>
			/// Процедура добавления массива в конец
			/// </summary>
			/// <param name="buffer">Массив для добавления</param>
			/// <returns>Нет</returns>
			public void Add(Entry[] buffer)
			{
				Add(buffer, 0, buffer.Length);
			}

			/// <summary>
			/// Процедура добавления массива в конец
			/// </summary>
			/// <param name="buffer">Массив для добавления</param>
			/// <returns>Нет</returns>
			public void Add(Entry[] buffer, int size)
			{
				Add(buffer, 0, size);
			}

			/// <summary>
			/// Процедура добавления массива в конец
			/// </summary>
			/// <param name="buffer">Массив для добавления</param>
			/// <returns>Нет</returns>
			public void Add(Entry[] buffer, int offset, int size)
			{
				int i = offset;
				int length = buffer.Length;

				// The copy stops at the end of the source, so an oversized size is shortened.
				if(length > offset+size)
				{
					length = offset+size;
				}

				// Repeats Grow until the whole batch fits, as a fixed step may add too few slots.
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
			/// Процедура вставки значения внутрь
			/// </summary>
			/// <param name="value">Значение для вставки</param>
			/// <param name="index">Позиция вставки</param>
			/// <returns>Нет</returns>
			public void Insert(Entry value, int index)
			{
				// An index at or past the end appends instead of inserting.
				if(index >= _size)
				{
					Add(value);
					return;
				}

				// Ensures one free slot before ShiftRight moves the tail up.
				if(_size >= _capacity)
					Grow();

				ShiftRight(index, 1);

				_buffer[index] = value;
			}

			/// <summary>
			/// Duplicate keys are not checked; both entries are written.
			/// </summary>
			public void Insert(Name key, Atom value, int index)
			{
				Entry en = new Entry(key, value);
				Insert(en, index);
			}

			/// <summary>
			/// Процедура вставки массива внутрь
			/// </summary>
			/// <param name="buffer">Массив для вставки</param>
			/// <param name="index">Позиция вставки</param>
			/// <returns>Нет</returns>
			public void Insert(Entry[] buffer, int index)
			{
				Insert(buffer, 0, buffer.Length, index);
			}

			/// <summary>
			/// Процедура вставки массива внутрь
			/// </summary>
			/// <param name="buffer">Массив для вставки</param>
			/// <param name="index">Позиция вставки</param>
			/// <returns>Нет</returns>
			public void Insert(Entry[] buffer, int size, int index)
			{
				Insert(buffer, 0, size, index);
			}

			/// <summary>
			/// Процедура вставки массива внутрь
			/// </summary>
			/// <param name="buffer">Массив для вставки</param>
			/// <param name="index">Позиция вставки</param>
			/// <returns>Нет</returns>
			public void Insert(Entry[] buffer, int offset, int size, int index)
			{
				// Past the end, the batch is appended in order.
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

				// Shifts by the number of copied entries.
				ShiftRight(index, length - i);

				for(; i < length; i++)
				{
					_buffer[index] = buffer[i];
					index++;
				}
			}

			/// <summary>
			/// Процедура удаления элемента по индексу
			/// </summary>
			/// <param name="index">Индекс для удаления</param>
			/// <returns>Нет</returns>
			public void Remove(int index)
			{
				// Removes one entry by pulling the tail from index+1 down by one.
				ShiftLeft(index+1, 1);
			}

			/// <summary>
			/// Процедура удаления элементов по индексу
			/// </summary>
			/// <param name="index">С какого индекса удалять</param>
			/// <returns>Нет</returns>
			public void Remove(int index, int count)
			{
				// Removes count entries starting at index.
				ShiftLeft(index+count, count);
			}

			/// <summary>
			/// Процедура очистки внутреннего массива
			/// </summary>
			/// <returns>Нет</returns>
			public void Clear()
			{
				// Drops references to entries but keeps the capacity for reuse.
				for(int i = 0; i < _size; i++)
				{
					_buffer[i] = null;
				}
				_size = 0;
			}
		}

		/// <summary>
		/// Процедура сериализации объекта
		/// </summary>
		/// <param name="writer">Объект для формирования PDF</param>
		/// <returns>Нет</returns>
		public override void Write(Writer writer)
		{
			// A wrap bound of 1 writes each entry on its own line without inner padding.
			if(_wrapBound == 1)
			{
				writer.Write("<<");
				writer.Write(Obmevel.Utils.Constants.NewLineByte);
			}
			else
			{
				writer.Write("<< ");
			}

			for(int i = 0, l = _content.Size; i < l; i++)
			{
				Entry entry = _content[i];
				entry.Write(writer);

				if(_wrapBound > 0)
				{
					// Unlike Array, a newline is also written after the last entry when the count
					// is a multiple of the bound.
					if((i+1)%_wrapBound == 0)
					{
						writer.Write(Obmevel.Utils.Constants.NewLineByte);
					}
					else if(i < l-1)
					{
						writer.Write(" ");
					}
				}
				else
				{
					if(i < l-1)
					{
						writer.Write(" ");
					}
				}
			}

			if(_wrapBound == 1)
			{
				writer.Write(">>");
			}
			else
			{
				writer.Write(" >>");
			}
		}
	}
}
