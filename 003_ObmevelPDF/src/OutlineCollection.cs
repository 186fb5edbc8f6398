using System;

namespace Obmevel.PDF
{
    /// <summary>
    /// This atom indicates a collection of outline instance.
    /// </summary>
    public class OutlineCollection
    {
        //--------------------------------------------------------------
        // プライベート変数
        //--------------------------------------------------------------

        private Outline _owner;            // このコレクションのオーナー
        /// <summary>
        /// Only the first _size slots hold elements. Slots from _size up to _capacity are spare
        /// room.
        /// </summary>
        private Outline[] _buffer;         // コレクションエリア
        private int _size;                 // データ格納数
        private int _capacity;             // 確保エリア容量
        private int _growCapacity;         // 増分容量

        /// <summary>
        /// Instantiates a OutlineCollection object.
        /// </summary>
        public OutlineCollection()
            : this(10)
        {
        }

        /// <summary>
        /// Instantiates a OutlineCollection object.
        /// </summary>
        public OutlineCollection(int capacity)
        {
            _owner = null;
            // A capacity of zero is allowed; Grow starts from one when doubling a zero capacity.
            _capacity = capacity;
            _growCapacity = 0;
            _buffer = new Outline[_capacity];
            _size = 0;
        }

        /// <summary>
        /// Gets or sets the owner of thie collection.
        /// </summary>
        public Outline Owner
        {
            get
            {
                return _owner;
            }
            set
            {
                _owner = value;
            }
        }

        /// <summary>
        /// Gets the buffer area.
        /// </summary>
        public Outline[] Buffer
        {
            get
            {
                return _buffer;
            }
        }

        /// <summary>
        /// Gets the content size.
        /// </summary>
        public int Size
        {
            get
            {
                return _size;
            }
        }

        /// <summary>
        /// Gets or sets the size to grow at capacity overflow(if grow capacity is zero, double size will be set).
        /// </summary>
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

        /// <summary>
        /// Gets or sets an element at the specified index.
        /// </summary>
        public Outline this[int index]
        {
            get
            {
                return _buffer[index];
            }
            set
            {
                // Like Add, assigning through the indexer sets Parent and registers the outline
                // with the owner's document.
                if (_owner != null)
                {
                    value.Parent = _owner;
                    _owner.Document.Add(value);
                }
                _buffer[index] = value;
            }
        }

        //--------------------------------------------------------------
        // プライベート メソッド
        //--------------------------------------------------------------

        /// <summary>
        /// Grows capacity.
        /// </summary>
        private void Grow()
        {
            if (_growCapacity == 0)
            {
                // A zero GrowCapacity doubles the buffer, so a capacity of 10 becomes 20, then 40.
                _capacity += _capacity > 0 ? _capacity : 1;
            }
            else
            {
                _capacity += _growCapacity;
            }
            Outline[] old = new Outline[_capacity];
            for (int i = 0; i < _size; i++)
            {
                old[i] = _buffer[i];
            }
            _buffer = old;
        }

        /// <summary>
        /// Moves toward the end for moving elements that number of shift.
        /// </summary>
        private void ShiftRight(int index, int shift)
        {
            int n = 0;
            // Copies from the end backwards so no element is overwritten before it moves. With
            // _size 3, index 1 and shift 2, slot 2 goes to 4 and slot 1 goes to 3.
            while (_size - n > index)
            {
                n++;
                _buffer[_size + shift - n] = _buffer[_size - n];
                // The old slot is cleared so the caller can fill the gap between index and
                // index+shift.
                _buffer[_size - n] = null;
            }
            _size += shift;
        }

        /// <summary>
        /// Moves toward the head for moving elements that number of shift.
        /// </summary>
        private void ShiftLeft(int index, int shift)
        {
            // Copies only pairs whose source and destination both lie inside the current size. The
            // new size is dest start plus the copied count, and it never goes below zero.
            int dest = index - shift;
            int src = index;
            int i = dest;
            int fact = 0;
            while (i < _size)
            {
                if (dest >= 0 && dest < _size && src >= 0 && src < _size)
                {
                    _buffer[dest] = _buffer[src];
                    fact++;
                }
                dest++;
                src++;
                i++;
            }
            // Removing at index 1 from 4 items gives ShiftLeft(2,1): 2 elements are copied, so
            // _size becomes 1+2=3.
            _size = index - shift + fact;
            if (_size < 0) _size = 0;
        }

        //--------------------------------------------------------------
        // パブリック メソッド
        //--------------------------------------------------------------

        /// <summary>
        /// Adds an element at the end of this collection.
        /// </summary>
        public int Add(Outline value)
        {
            // The parent and document registration happen before the buffer is grown or written.
            if (_owner != null)
            {
                value.Parent = _owner;
                _owner.Document.Add(value);
            }
            if (_size >= _capacity) Grow();
            _buffer[_size] = value;
            _size++;
            return _size - 1;
        }

        /// <summary>
        /// Adds elements at the end of this collection.
        /// </summary>
        public void Add(Outline[] buffer)
        {
            Add(buffer, 0, buffer.Length);
        }

        /// <summary>
        /// Adds elements at the end of this collection.
        /// </summary>
        public void Add(Outline[] buffer, int size)
        {
            Add(buffer, 0, size);
        }

        /// <summary>
        /// Adds elements at the end of this collection.
        /// </summary>
        public void Add(Outline[] buffer, int offset, int size)
        {
            // m is capped at buffer.Length, so a size that runs past the array end is cut short
            // instead of throwing.
            int n = offset;
            int m = buffer.Length;
            if (m > offset + size)
            {
                m = offset + size;
            }
            while (_size + m - n > _capacity) Grow();
            // Like single Add, the indexer sets Parent and registers each element.
            while (n < m)
            {
                this[_size] = buffer[n];
                _size++;
                n++;
            }
        }

        /// <summary>
        /// Adds an element at the specified index in this collection.
        /// </summary>
        /// <remarks>
        /// Elements over the index is moved in order to place new element at the index.
        /// </remarks>
        public void Insert(Outline value, int index)
        {
            // An index at or past the end turns into an append.
            if (index >= _size)
            {
                Add(value);
                return;
            }
            if (_owner != null)
            {
                value.Parent = _owner;
                _owner.Document.Add(value);
            }
            // Only one free slot is needed, because exactly one element is shifted in.
            if (_size >= _capacity) Grow();
            ShiftRight(index, 1);
            _buffer[index] = value;
        }

        /// <summary>
        /// Adds elements at the specified index in this collection.
        /// </summary>
        public void Insert(Outline[] buffer, int index)
        {
            Insert(buffer, 0, buffer.Length, index);
        }

        /// <summary>
        /// Adds elements at the specified index in this collection.
        /// </summary>
        public void Insert(Outline[] buffer, int size, int index)
        {
            Insert(buffer, 0, size, index);
        }

        /// <summary>
        /// Adds elements at the specified index in this collection.
        /// </summary>
        public void Insert(Outline[] buffer, int offset, int size, int index)
        {
            if (index >= _size)
            {
                Add(buffer, offset, size);
                return;
            }
            int n = offset;
            int m = buffer.Length;
            if (m > offset + size)
            {
                m = offset + size;
            }
            while (_size + m - n > _capacity) Grow();
            ShiftRight(index, m - n);
            // As with the range Add, the indexer gives the inserted elements Parent and registration.
            while (n < m)
            {
                this[index] = buffer[n];
                index++;
                n++;
            }
        }

        /// <summary>
        /// Removes an element at the specified index from this collection.
        /// </summary>
        public void Remove(int index)
        {
            // Removing one element at index shifts everything after it one place left.
            ShiftLeft(index + 1, 1);
        }

        /// <summary>
        /// Removes elements that number of count from the specified index in this collection.
        /// </summary>
        public void Remove(int index, int count)
        {
            ShiftLeft(index + count, count);
        }

        /// <summary>
        /// Clears all elements in this collection.
        /// </summary>
        public void Clear()
        {
            for (int i = 0; i < _size; i++)
            {
                _buffer[i] = null;
            }
            _size = 0;
        }

        /// <summary>
        /// Searches the specified element, and returns the index indicating the first occurrence in this collection.
        /// </summary>
        public int IndexOf(Outline value)
        {
            for (int i = 0; i < _size; i++)
            {
                if (value == _buffer[i]) return i;
            }
            return -1;
        }
    }
}
