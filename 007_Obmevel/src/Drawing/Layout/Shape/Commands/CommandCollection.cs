using System;

namespace Obmevel.Drawing.Layout.Shape.Commands
{
    /// <summary>
    /// A growable array of commands; only the first Size slots of the buffer hold commands.
    /// </summary>
    public class CommandCollection
    {
        private Command[] _buffer;
        private int _size;
        private int _capacity;
        private int _growCapacity;

        /// <summary>
        /// Creates an instance with default capacity.
        /// </summary>
        public CommandCollection()
            : this(10)
        {
        }

        /// <summary>
        /// Creates an instance with specified start capacity.
        /// </summary>
        public CommandCollection(int capacity)
        {
            _capacity = capacity;
            _growCapacity = 0;
            _buffer = new Command[capacity];
            _size = 0;
        }

        /// <summary>
        /// The internal array itself. Its length is the capacity, and it is replaced on every Grow.
        /// </summary>
        public Command[] Buffer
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

        /// <summary>
        /// The index is checked only against the buffer length, not against Size.
        /// </summary>
        public Command this[int index]
        {
            get { return _buffer[index]; }
            set { _buffer[index] = value; }
        }

        /// <summary>
        /// Doubles or adds delta to capacity and copys stored items to new buffer.
        /// </summary>
        private void Grow()
        {
            // With GrowCapacity 0 the capacity doubles, so 10 becomes 20; otherwise the delta is
            // added, so with 5, 10 becomes 15.
            if (_growCapacity == 0)
                _capacity += _capacity > 0 ? _capacity : 1;
            else
                _capacity += _growCapacity;

            Command[] tempBuffer = new Command[_capacity];
            for (int i = 0; i < _size; i++)
                tempBuffer[i] = _buffer[i];

            _buffer = tempBuffer;
        }

        /// <summary>
        /// Copies stored items to right.
        /// </summary>
        private void ShiftRight(int index, int shift)
        {
            int nshift = 0;
            // Works from the end backwards so no command is overwritten before it is copied. With
            // size 3, index 1 and shift 2, commands 2 and 1 move to slots 4 and 3, and size
            // becomes 5. The buffer must already hold size plus shift.
            while (_size - nshift > index)
            {
                nshift++;
                _buffer[_size + shift - nshift] = _buffer[_size - nshift];
                _buffer[_size - nshift] = null;
            }

            _size += shift;
        }

        /// <summary>
        /// Copies stored items to left.
        /// </summary>
        private void ShiftLeft(int index, int shift)
        {
            // Moves the commands from index onward down to index minus shift, dropping the shift
            // commands just before it. Remove(1, 2) on five commands copies commands 3 and 4 into
            // slots 1 and 2 and leaves size 3.
            int targetIndex = index - shift;
            int sourceIndex = index;
            int actualShift = 0;

            for (int i = targetIndex; i < _size; i++)
            {
                if (targetIndex >= 0 && targetIndex < _size && sourceIndex >= 0 && sourceIndex < _size)
                {
                    _buffer[targetIndex] = _buffer[sourceIndex];
                    actualShift++;
                }

                targetIndex++;
                sourceIndex++;
            }

            _size = index - shift + actualShift;
            if (_size < 0) _size = 0;
        }

        /// <summary>
        /// Adds an element to end of collection.
        /// </summary>
        /// <returns>Added element index.</returns>
        public int Add(Command value)
        {
            if (_size >= _capacity)
                Grow();

            _buffer[_size] = value;
            _size++;

            return _size - 1;
        }

        /// <summary>
        /// Adds an array of elements to end of collection.
        /// </summary>
        public void Add(Command[] buffer)
        {
            Add(buffer, 0, buffer.Length);
        }

        /// <summary>
        /// Adds an array of elements to end of collection.
        /// </summary>
        public void Add(Command[] buffer, int size)
        {
            Add(buffer, 0, size);
        }

        /// <summary>
        /// Adds an array of elements to end of collection.
        /// </summary>
        public void Add(Command[] buffer, int offset, int size)
        {
            int nbuffer = offset;
            // toffset is the end index, limited to the array length: offset 2 and size 10 on a
            // five-item array copy items 2 to 4.
            int toffset = buffer.Length;
            if (toffset > offset + size) toffset = offset + size;
            while (_size + toffset - nbuffer > _capacity) Grow();
            for (; nbuffer < toffset; nbuffer++)
            {
                _buffer[_size] = buffer[nbuffer];
                _size++;
            }
        }

        /// <summary>
        /// Inserts an element to specifed index in collection.
        /// </summary>
        public void Insert(Command value, int index)
        {
            // An index at or past the end appends.
            if (index >= _size)
            {
                Add(value);
                return;
            }

            // ShiftRight writes one slot past the current end, so room is made first.
            if (_size >= _capacity)
                Grow();

            ShiftRight(index, 1);
            _buffer[index] = value;
        }

        /// <summary>
        /// Inserts an array of elements to specifed index in collection.
        /// </summary>
        public void Insert(Command[] buffer, int index)
        {
            Insert(buffer, 0, buffer.Length, index);
        }

        /// <summary>
        /// Inserts an array of elements to specifed index in collection.
        /// </summary>
        public void Insert(Command[] buffer, int size, int index)
        {
            Insert(buffer, 0, size, index);
        }

        /// <summary>
        /// Inserts an array of elements to specifed index in collection.
        /// </summary>
        public void Insert(Command[] buffer, int offset, int size, int index)
        {
            if (index >= _size)
            {
                Add(buffer, offset, size);
                return;
            }

            int nbuffer = offset;
            int toffset = buffer.Length;
            if (toffset > offset + size) toffset = offset + size;
            while (_size + toffset - nbuffer > _capacity) Grow();

            // Opens a gap as wide as the copied count at index, then fills it in order.
            ShiftRight(index, toffset - nbuffer);

            for (; nbuffer < toffset; nbuffer++)
            {
                _buffer[index] = buffer[nbuffer];
                index++;
            }
        }

        /// <summary>
        /// Removes an element from collection.
        /// </summary>
        public void Remove(int index)
        {
            ShiftLeft(index + 1, 1);
        }

        /// <summary>
        /// Removes specified number of elements from collection.
        /// </summary>
        public void Remove(int index, int count)
        {
            ShiftLeft(index + count, count);
        }

        /// <summary>
        /// Clears whole collection.
        /// </summary>
        public void Clear()
        {
            // Slots are cleared so no commands stay referenced; the capacity is kept.
            for (int i = 0; i < _size; i++)
                _buffer[i] = null;

            _size = 0;
        }
    }
}
