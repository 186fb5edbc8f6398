/*
 * Keeps HTML attributes in a growable array with list-style append, insert and remove, plus lookup
 * by lower-cased name. Add, Insert, Remove and Clear change only the array. GetItem reads a
 * Hashtable that UpdateItems rebuilds from the array, so lookups match the contents as of the last
 * UpdateItems call and return null before the first one.
 */
using System;
using System.Collections;

namespace Obmevel.HTML
{
	public class AttributeCollection
	{
		/// <summary>
		/// Slots 0 to _size-1 hold items, and _capacity always equals the array's length.
		/// </summary>
		private Attribute[] _buffer;

		private int _size;

		private int _capacity;

		/// <summary>
		/// Zero means capacity doubles on growth; any other value is added to the capacity each
		/// time.
		/// </summary>
		private int _growCapacity;

		private Hashtable _hash;

		public Attribute[] Buffer
		{
			get
			{
				return this._buffer;
			}
		}

		public int Size
		{
			get
			{
				return this._size;
			}
		}

		public int GrowCapacity
		{
			get
			{
				return this._growCapacity;
			}
			set
			{
				this._growCapacity = value;
			}
		}

		public Attribute this[int index]
		{
			get
			{
				return this._buffer[index];
			}
			set
			{
				this._buffer[index] = value;
			}
		}

		public AttributeCollection() : this(10)
		{
		}

		public AttributeCollection(int capacity)
		{
			this._capacity = capacity;
			this._growCapacity = 0;
			this._buffer = new Attribute[capacity];
			this._size = 0;
			this._hash = null;
		}

		private void Grow()
		{
			// For example, capacity 10 grows to 20 when _growCapacity is 0, and capacity 0 grows
			// to 1 so that doubling can start.
			if (this._growCapacity == 0)
			{
				this._capacity += (this._capacity > 0) ? this._capacity : 1;
			}
			else
			{
				this._capacity += this._growCapacity;
			}
			Attribute[] array = new Attribute[this._capacity];
			for (int i = 0; i < this._size; i++)
			{
				array[i] = this._buffer[i];
			}
			this._buffer = array;
		}

		/// <summary>
		/// Moves the items from index onward shift places to the right and nulls each vacated slot.
		/// It walks from the end so that nothing is overwritten before it is copied. Callers must
		/// grow the array first.
		/// </summary>
		private void ShiftRight(int index, int shift)
		{
			int offset = 0;
			while (this._size - offset > index)
			{
				offset++;
				this._buffer[this._size + shift - offset] = this._buffer[this._size - offset];
				this._buffer[this._size - offset] = null;
			}
			this._size += shift;
		}

		/// <summary>
		/// Copies the items at index and after down to index-shift, then sets the size to what was
		/// kept. For example, Remove(2) on five items calls ShiftLeft(3,1), which copies 3→2 and
		/// 4→3, so the size becomes 2+2=4.
		/// </summary>
		private void ShiftLeft(int index, int shift)
		{
			int target = index - shift;
			int source = index;
			int counter = target;
			int moved = 0;
			while (counter < this._size)
			{
				if (target >= 0 && target < this._size && source >= 0 && source < this._size)
				{
					this._buffer[target] = this._buffer[source];
					moved++;
				}
				target++;
				source++;
				counter++;
			}
			this._size = index - shift + moved;
			if (this._size < 0)
			{
				this._size = 0;
			}
		}

		public int Add(Attribute value)
		{
			if (this._size >= this._capacity)
			{
				this.Grow();
			}
			this._buffer[this._size] = value;
			this._size++;
			return this._size - 1;
		}

		public void Add(Attribute[] buffer)
		{
			this.Add(buffer, 0, buffer.Length);
		}

		public void Add(Attribute[] buffer, int size)
		{
			this.Add(buffer, 0, size);
		}

		public void Add(Attribute[] buffer, int offset, int size)
		{
			int i = offset;
			// The range is clamped to the buffer's end, so a size that runs past it copies only
			// what exists.
			int end = buffer.Length;
			if (end > offset + size)
			{
				end = offset + size;
			}
			// Grows repeatedly until the whole range fits, because one Grow may not be enough.
			while (this._size + end - i > this._capacity)
			{
				this.Grow();
			}
			while (i < end)
			{
				this._buffer[this._size] = buffer[i];
				this._size++;
				i++;
			}
		}

		public void Insert(Attribute value, int index)
		{
			// An index at or past the end appends instead.
			if (index >= this._size)
			{
				this.Add(value);
				return;
			}
			if (this._size >= this._capacity)
			{
				this.Grow();
			}
			this.ShiftRight(index, 1);
			this._buffer[index] = value;
		}

		public void Insert(Attribute[] buffer, int index)
		{
			this.Insert(buffer, 0, buffer.Length, index);
		}

		public void Insert(Attribute[] buffer, int size, int index)
		{
			this.Insert(buffer, 0, size, index);
		}

		public void Insert(Attribute[] buffer, int offset, int size, int index)
		{
			if (index >= this._size)
			{
				this.Add(buffer, offset, size);
				return;
			}
			int i = offset;
			int end = buffer.Length;
			if (end > offset + size)
			{
				end = offset + size;
			}
			while (this._size + end - i > this._capacity)
			{
				this.Grow();
			}
			this.ShiftRight(index, end - i);
			while (i < end)
			{
				this._buffer[index] = buffer[i];
				index++;
				i++;
			}
		}

		public void Remove(int index)
		{
			this.ShiftLeft(index + 1, 1);
		}

		public void Remove(int index, int count)
		{
			this.ShiftLeft(index + count, count);
		}

		public void Clear()
		{
			for (int i = 0; i < this._size; i++)
			{
				this._buffer[i] = null;
			}
			this._size = 0;
		}

		public Attribute GetItem(string name)
		{
			if (name == null)
			{
				return null;
			}
			// The name is lower-cased here and by UpdateItems, so lookup ignores case.
			name = name.ToLower();
			if (this._hash != null)
			{
				return (Attribute)this._hash[name];
			}
			return null;
		}

		public void UpdateItems()
		{
			this._hash = new Hashtable(25);
			for (int i = 0; i < this._size; i++)
			{
				Attribute attribute = this._buffer[i];
				string text = attribute.Name;
				if (text != null)
				{
					text = text.ToLower();
					// When names repeat apart from case, the later attribute replaces the earlier
					// one.
					if (!this._hash.ContainsKey(text))
					{
						this._hash.Add(text, attribute);
					}
					else
					{
						this._hash[text] = attribute;
					}
				}
			}
		}
	}
}
