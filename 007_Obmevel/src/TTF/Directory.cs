using System;
using System.IO;

namespace Obmevel.TTF
{
    public class Directory
    {
        private byte[] _tag;
        private uint _checksum;
        private uint _offset;
        private uint _length;

        public Directory()
        {
            _tag = null;
            _checksum = 0;
            _offset = 0;
            _length = 0;
        }

        /// <summary>
        /// Gets/Sets directory tag
        /// </summary>
        public byte[] Tag
        {
            get { return _tag; }
            set { _tag = value; }
        }

        /// <summary>
        /// Gets/Sets directory checksum
        /// </summary>
        public uint Checksum
        {
            get { return _checksum; }
            set { _checksum = value; }
        }

        /// <summary>
        /// Gets/Sets directory offset
        /// </summary>
        public uint Offset
        {
            get { return _offset; }
            set { _offset = value; }
        }

        /// <summary>
        /// Gets/Sets directory length
        /// </summary>
        public uint Length
        {
            get { return _length; }
            set { _length = value; }
        }

        /// <summary>
        /// Load data from the stream consumer
        /// </summary>
        /// <param name="reader">Reader attached to stream</param>
        public void Load(Reader reader)
        {
            _tag = reader.ReadBlock(4);
            _checksum = reader.ReadUInt();
            _offset = reader.ReadUInt();
            _length = reader.ReadUInt();
        }
    }

    public class DirectoryCollection
    {
        private Directory[] _buffer;
        private int _size;
        private int _capacity;
        private int _growCapacity;

        /// <summary>
        /// Creates new array with default initial capacity
        /// </summary>
        public DirectoryCollection()
            :this(10)
        {
        }

        /// <summary>
        /// Creaes new buffer with initial capacity
        /// </summary>
        /// <param name="capacity">Buffer capacity</param>
        public DirectoryCollection(int capacity)
        {
            _capacity = capacity;
            _growCapacity = 0;

            _buffer = new Directory[capacity];
            _size = 0;
        }

        /// <summary>
        /// Gets buffer
        /// </summary>
        public Directory[] Buffer
        {
            get { return _buffer; }
        }

        /// <summary>
        /// Gets amount of values stored
        /// </summary>
        public int Size
        {
            get { return _size; }
        }

        /// <summary>
        /// Gets/Sets grow capacity. If grow capacity set to 0 (zero), capacity will grow
        /// by doubling its current size; otherwise grow capacity is added to current capacity
        /// </summary>
        public int GrowCapacity
        {
            get { return _growCapacity; }
            set { _growCapacity = value; }
        }

        /// <summary>
        /// Gets/Sets value at the specified index
        /// </summary>
        public Directory this[int index]
        {
            get { return _buffer[index]; }
            set { _buffer[index] = value; }
        }

        /// <summary>
        /// Increase buffer capacity
        /// </summary>
        private void Grow()
        {
            if (_growCapacity == 0)
            {
                _capacity += _capacity > 0 ? _capacity : 1;
            }
            else
            {
                _capacity += _growCapacity;
            }
            Directory[] buffer = new Directory[_capacity];
            for (int n = 0; n < _size; n++)
            {
                buffer[n] = _buffer[n];
            }
            _buffer = buffer;
        }

        /// <summary>
        /// Shift part of data to the right
        /// </summary>
        /// <param name="index">Initial index</param>
        /// <param name="shift">Shift by <paramref name="shift"/> positions</param>
        private void ShiftRight(int index, int shift)
        {
            int n = 0;
            while (_size - n > index)
            {
                n++;
                _buffer[_size + shift - n] = _buffer[_size - n];
                _buffer[_size - n] = default(Directory);
            }
            _size += shift;
        }

        /// <summary>
        /// Shift part of data to the left
        /// </summary>
        /// <param name="index">Initial index</param>
        /// <param name="shift">Shift by <paramref name="shift"/> positions</param>
        private void ShiftLeft(int index, int shift)
        {
            int t = index - shift;
            int s = index;
            int end = t;
            int size = 0;
            while (end < _size)
            {
                if (t >= 0 && t < _size && s >= 0 && s < _size)
                {
                    _buffer[t] = _buffer[s];
                    size++;
                }
                t++;
                s++;
                end++;
            }
            _size = index - shift + size;
            if (_size < 0)
            {
                _size = 0;
            }
        }

        /// <summary>
        /// Add new value to the end of array
        /// </summary>
        /// <param name="value">Value to add</param>
        /// <returns>Value index</returns>
        public int Add(Directory value)
        {
            if (_size >= _capacity)
            {
                Grow();
            }
            _buffer[_size] = value;
            _size++;
            return _size - 1;
        }

        /// <summary>
        /// Add array of values to the end of array
        /// </summary>
        /// <param name="buffer">Values to add</param>
        public void Add(Directory[] buffer)
        {
            Add(buffer, 0, buffer.Length);
        }

        /// <summary>
        /// Add array of values to the end of array
        /// </summary>
        /// <param name="buffer">Values to add</param>
        /// <param name="size">Amount of values in buffer to add</param>
        public void Add(Directory[] buffer, int size)
        {
            Add(buffer, 0, size);
        }

        /// <summary>
        /// Add array of values to the end of array
        /// </summary>
        /// <param name="buffer">Values to add</param>
        /// <param name="offset">Start index of <paramref name="buffer"/></param>
        /// <param name="size">Amount of values to add</param>
        public void Add(Directory[] buffer, int offset, int size)
        {
            int t = offset;
            int s = buffer.Length;
            if (s > offset + size)
            {
                s = offset + size;
            }
            while (_size + s - t > _capacity)
            {
                Grow();
            }
            for (; t < s; t++)
            {
                _buffer[_size] = buffer[t];
                _size++;
            }
        }

        /// <summary>
        /// Insert value into position <paramref name="index"/>, and shifting later values to the right
        /// </summary>
        /// <param name="value">Value to write</param>
        /// <param name="index">Start index at which the data will be written</param>
        public void Insert(Directory value, int index)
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

        /// <summary>
        /// Insert array of values into position <paramref name="index"/>, then shift later values to the right
        /// </summary>
        /// <param name="buffer">Values to insert</param>
        /// <param name="index">Start index at which the data will be written</param>
        public void Insert(Directory[] buffer, int index)
        {
            Insert(buffer, 0, buffer.Length, index);
        }

        /// <summary>
        /// Insert array of values into position <paramref name="index"/>, then shift later values to the right
        /// </summary>
        /// <param name="buffer">Values to insert</param>
        /// <param name="size">Amount of values in <paramref name="buffer"/> to insert</param>
        /// <param name="index">Start index at which the data will be written</param>
        public void Insert(Directory[] buffer, int size, int index)
        {
            Insert(buffer, 0, size, index);
        }

        /// <summary>
        /// Insert array of values into position <paramref name="index"/>, then shift later values to the right
        /// </summary>
        /// <param name="buffer">Values to insert</param>
        /// <param name="offset">Firs index of <paramref name="buffer"/> to insert</param>
        /// <param name="size">Amount of values in <paramref name="buffer"/> to insert</param>
        /// <param name="index">Start index to write data from buffer</param>
        public void Insert(Directory[] buffer, int offset, int size, int index)
        {
            if (index >= _size)
            {
                Add(buffer, offset, size);
                return;
            }
            int t = offset;
            int s = buffer.Length;
            if (s > offset + size)
            {
                s = offset + size;
            }
            while (_size + s - t > _capacity)
            {
                Grow();
            }
            ShiftRight(index, s - t);
            for (; t < s; t++)
            {
                _buffer[index] = buffer[t];
                index++;
            }
        }

        /// <summary>
        /// Remove a value at the specified position, use right shift to close space
        /// </summary>
        /// <param name="index">Position of value to remove</param>
        public void Remove(int index)
        {
            ShiftLeft(index + 1, 1);
        }

        /// <summary>
        /// Remove a number of values using right shift to close space
        /// </summary>
        /// <param name="index">Position of values to remove</param>
        /// <param name="count">Number of values to remove</param>
        public void Remove(int index, int count)
        {
            ShiftLeft(index + count, count);
        }

        /// <summary>
        /// Remove all values
        /// </summary>
        public void Clear()
        {
            for (int n = 0; n < _size; n++)
            {
                _buffer[n] = default(Directory);
            }
            _size = 0;
        }

        public int IndexOf(byte[] tag)
        {
            for (int n = 0; n < _size; n++)
            {
                Directory directory = _buffer[n];
                if (Utils.Equals(directory.Tag, tag))
                {
                    return n;
                }
            }
            return -1;
        }
    }
}
