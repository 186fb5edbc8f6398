/*
 * A growable array of Line references with its own Size; Area uses it to hold its composed lines.
 * Add and Insert grow the backing array first and then place the items. Insert moves later items
 * right and Remove moves them left. Clear nulls the used slots. Buffer exposes the raw array,
 * whose length is the capacity and can exceed Size.
 */
using System;

namespace Obmevel.Drawing.Layout.Text.Blocks
{
    public class LineCollection
    {
        //===================================================== Instance fields
        private Line[] _buffer;
        /// <summary>
        /// Count of used slots; entries from Size upward are not part of the collection.
        /// </summary>
        private int _size;
        private int _capacity;
        /// <summary>
        /// Zero means the capacity doubles on each growth; any other value is added to it each
        /// time.
        /// </summary>
        private int _growCapacity;

        //======================================================== Constructors
        public LineCollection()
            : this(5)
        {
        }

        public LineCollection(int capacity)
        {
            _capacity = capacity;
            _growCapacity = 0;
            _buffer = new Line[capacity];
            _size = 0;
        }

        //=========================================================== Properties
        public Line[] Buffer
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

        public Line this[int index]
        {
            // Only the array length bounds the index; no check against Size is made.
            get { return _buffer[index]; }
            set { _buffer[index] = value; }
        }

        //======================================================= Bits & Pieces
        private void Grow()
        {
            // With GrowCapacity 0 a capacity of 5 becomes 10, and a capacity of 0 becomes 1 so
            // that an empty collection can still grow.
            if (_growCapacity == 0) _capacity += _capacity > 0 ? _capacity : 1;
            else _capacity += _growCapacity;
            var buffer = new Line[_capacity];
            for (int i = 0; i < _size; i++) buffer[i] = _buffer[i];
            _buffer = buffer;
        }

        private void ShiftRight(int index, int shift)
        {
            // Copies from the last item backwards so nothing is overwritten, nulling each vacated
            // slot. The caller must already have room for Size + shift.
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
            // Moves items from index onward down to index - shift. With Size 5, index 3 and shift
            // 2, items 3 and 4 land in slots 1 and 2, and Size becomes 3 - 2 + 2 = 3.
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
        public int Add(Line value)
        {
            if (_size >= _capacity) Grow();
            _buffer[_size] = value;
            _size++;
            // Returns the position the item was stored at.
            return _size - 1;
        }

        public void Add(Line[] buffer)
        {
            Add(buffer, 0, buffer.Length);
        }

        public void Add(Line[] buffer, int size)
        {
            Add(buffer, 0, size);
        }

        public void Add(Line[] buffer, int offset, int size)
        {
            var i = offset;
            var l = buffer.Length;
            // The range is clamped to the end of the source array, so asking for more than remains
            // copies only what exists; then the buffer grows as often as needed.
            if (l > offset + size) l = offset + size;
            while (_size + l - i > _capacity) Grow();
            while (i < l)
            {
                _buffer[_size] = buffer[i];
                _size++;
                i++;
            }
        }

        public void Insert(Line value, int index)
        {
            // An index at or past Size appends instead of shifting.
            if (index >= _size) { Add(value); return; }
            if (_size >= _capacity) Grow();
            ShiftRight(index, 1);
            _buffer[index] = value;
        }

        public void Insert(Line[] buffer, int index)
        {
            Insert(buffer, 0, buffer.Length, index);
        }

        public void Insert(Line[] buffer, int size, int index)
        {
            Insert(buffer, 0, size, index);
        }

        public void Insert(Line[] buffer, int offset, int size, int index)
        {
            if (index >= _size) { Add(buffer, offset, size); return; }
            var i = offset;
            var l = buffer.Length;
            if (l > offset + size) l = offset + size;
            while (_size + l - i > _capacity) Grow();
            // Opens a gap exactly as wide as the number of items about to be copied.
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
            // Removing item k moves everything from k + 1 one place left.
            ShiftLeft(index + 1, 1);
        }

        public void Remove(int index, int count)
        {
            ShiftLeft(index + count, count);
        }

        public void Clear()
        {
            // References are dropped so removed lines can be collected; the capacity stays as it
            // is.
            for (int i = 0; i < _size; i++) _buffer[i] = null;
            _size = 0;
        }
    }
}
