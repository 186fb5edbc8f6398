/*
 * Last-in, first-out storage of bytes in a growable array that uses the same growth rule as
 * ByteArray. Push grows the array when it is full, while Pop and Peek read the top at Size - 1.
 */
namespace Obmevel.Collections
{
    using System;

    public class ByteStack
    {
        private byte[] _buffer;
        /// <summary>
        /// Count of pushed bytes; the top is at _size - 1, and the indexer counts from the bottom
        /// at 0.
        /// </summary>
        private int _size;
        private int _capacity;
        private int _growCapacity;

        public ByteStack() : this(10)
        {
        }

        public ByteStack(int capacity)
        {
            this._capacity = capacity;
            this._growCapacity = 0;
            this._buffer = new byte[capacity];
            this._size = 0;
        }

        public byte[] Buffer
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

        public byte this[int index]
        {
            get { return this._buffer[index]; }
            set { this._buffer[index] = value; }
        }

        private void Grow()
        {
            if (this._growCapacity == 0) {
                // With GrowCapacity 0 the capacity doubles, e.g. 10 to 20, and 0 becomes 1.
                this._capacity += (this._capacity > 0) ? this._capacity : 1;
            } else {
                this._capacity += this._growCapacity;
            }
            byte[] buffer = new byte[this._capacity];
            for (int i = 0; i < this._size; i++) {
                buffer[i] = this._buffer[i];
            }
            this._buffer = buffer;
        }

        public int Push(byte value)
        {
            // push or grow
            if (this._size >= this._capacity) {
                this.Grow();
            }
            // push
            this._buffer[this._size] = value;
            this._size++;
            return (this._size - 1);
        }

        /// <summary>
        /// Returns 0 when empty, the same as a pushed 0, so check Size first. The popped slot is
        /// not cleared; the next Push overwrites it.
        /// </summary>
        public byte Pop()
        {
            if (this._size > 0) {
                this._size--;
                return this._buffer[this._size];
            }
            return 0;
        }

        public byte Peek()
        {
            if (this._size > 0) {
                return this._buffer[this._size - 1];
            }
            return 0;
        }

        /// <summary>
        /// Only Size is reset; the array and its capacity stay.
        /// </summary>
        public void Clear()
        {
            this._size = 0;
        }
    }
}
