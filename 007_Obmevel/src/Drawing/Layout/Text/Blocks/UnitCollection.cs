/*
 * A growable array of Unit references with its own Size; Flow keeps the units composed from its
 * atoms in one. The default capacity is 10, and growth doubles the capacity unless GrowCapacity is
 * set. Insert moves later items right and Remove moves them left. Clear nulls the used slots.
 * Buffer returns the raw array, which can be longer than Size.
 */
using System;

namespace Obmevel.Drawing.Layout.Text.Blocks
{
    public class UnitCollection
    {
        //===================================================== Instance fields
        private Unit[] _buffer;
        /// <summary>
        /// Count of used slots; slots from Size upward hold nothing that belongs to the collection.
        /// </summary>
        private int _size;
        private int _capacity;
        /// <summary>
        /// Zero doubles the capacity on growth; a positive value is added as a fixed step.
        /// </summary>
        private int _growCapacity;

        //======================================================== Constructors
        public UnitCollection()
            : this(10)
        {
        }

        public UnitCollection(int capacity)
        {
            _capacity = capacity;
            _growCapacity = 0;
            _buffer = new Unit[capacity];
            _size = 0;
        }

        //=========================================================== Properties
        public Unit[] Buffer
        {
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

        public Unit this[int index]
        {
            // Bounded only by the array length, not by Size.
            get { return _buffer[index]; }
            set { _buffer[index] = value; }
        }

        //======================================================= Bits & Pieces
        private void Grow()
        {
            // Capacity 10 grows to 20 by default, and 0 grows to 1.
            if (_growCapacity == 0) _capacity += _capacity > 0 ? _capacity : 1;
            else _capacity += _growCapacity;
            var buffer = new Unit[_capacity];
            for (int i = 0; i < _size; i++) buffer[i] = _buffer[i];
            _buffer = buffer;
        }

        private void ShiftRight(int index, int shift)
        {
            // Walks from the end toward index so each item moves before its slot is reused. Enough
            // capacity for Size + shift must exist first.
            var i = 0;
            while (_size - i > index)
            {
                i++;
                _buffer[_size + shift - i] = _buffer[_size - i];
                _buffer[_size - i] = null;
            }
            _size = _size + shift;
        }

        private void ShiftLeft(int index, int shift)
        {
            // Shifts the tail down over the removed range. With Size 4, index 2 and shift 1, items
            // 2 and 3 move to slots 1 and 2, and Size becomes 2 - 1 + 2 = 3.
            var shiftTo = index - shift;
            var shiftFrom = index;
            var i = shiftTo;
            var counter = 0;
            while (i < _size)
            {
                if ((shiftTo >= 0 && shiftTo < _size) &&
                    (shiftFrom >= 0 && shiftFrom < _size))
                {
                    _buffer[shiftTo] = _buffer[shiftFrom];
                    counter++;
                }
                shiftTo++;
                shiftFrom++;
                i++;
            }
            _size = index - shift + counter;
            if (_size < 0) _size = 0;
        }

        //========================================================== Collection
        public int Add(Unit value)
        {
            if (_size >= _capacity) Grow();
            _buffer[_size] = value;
            _size++;
            // Index of the appended unit.
            return _size - 1;
        }

        public void Add(Unit[] buffer)
        {
            Add(buffer, 0, buffer.Length);
        }

        public void Add(Unit[] buffer, int size)
        {
            Add(buffer, 0, size);
        }

        public void Add(Unit[] buffer, int offset, int size)
        {
            var i = offset;
            var l = buffer.Length;
            // Stops at the end of the source array even if size asks for more; growth repeats
            // until everything fits.
            if (l > offset + size) l = offset + size;
            while (_size + l - i > _capacity) Grow();
            while (i < l)
            {
                _buffer[_size] = buffer[i];
                _size++;
                i++;
            }
        }

        public void Insert(Unit value, int index)
        {
            // Past the end, insertion is the same as appending.
            if (index >= _size) { Add(value); return; }
            if (_size >= _capacity) Grow();
            ShiftRight(index, 1);
            _buffer[index] = value;
        }

        public void Insert(Unit[] buffer, int index)
        {
            Insert(buffer, 0, buffer.Length, index);
        }

        public void Insert(Unit[] buffer, int size, int index)
        {
            Insert(buffer, 0, size, index);
        }

        public void Insert(Unit[] buffer, int offset, int size, int index)
        {
            if (index >= _size) { Add(buffer, offset, size); return; }
            var i = offset;
            var l = buffer.Length;
            if (l > offset + size) l = offset + size;
            while (_size + l - i > _capacity) Grow();
            // Makes room for exactly the items that will be copied in.
            ShiftRight(index, l - i);
            while (i < l)
            {
                _buffer[index] = buffer[i];
                index++;
                i++;
            }
        }

        public void Remove(int index)
        {
            // The unit after the removed one becomes the start of the shift.
            ShiftLeft(index + 1, 1);
        }

        public void Remove(int index, int count)
        {
            ShiftLeft(index + count, count);
        }

        public void Clear()
        {
            // Drops references while keeping the allocated array.
            for (int i = 0; i < _size; i++) _buffer[i] = null;
            _size = 0;
        }
    }
}
