using System;

namespace Obmevel.PDF
{
    /// <summary>
    /// This atom indicates a collection of page instance.
    /// </summary>
    public class PageCollection
    {
        //--------------------------------------------------------------
        // プライベート変数
        //--------------------------------------------------------------

        private Pages _owner;              // このコレクションのオーナー
        /// <summary>
        /// Only the first _size slots are in use.
        /// </summary>
        private Page[] _buffer;            // コレクションエリア
        private int _size;                 // データ格納数
        private int _capacity;             // 確保エリア容量
        private int _growCapacity;         // 増分容量

        /// <summary>
        /// Instantiates a PageCollection object.
        /// </summary>
        public PageCollection()
            : this(10)
        {
        }

        /// <summary>
        /// Instantiates a PageCollection object.
        /// </summary>
        public PageCollection(int capacity)
        {
            _owner = null;
            // A capacity of zero is allowed; Grow starts from one when doubling a zero capacity.
            _capacity = capacity;
            _growCapacity = 0;
            _buffer = new Page[_capacity];
            _size = 0;
        }

        /// <summary>
        /// Gets or sets the owner of thie collection.
        /// </summary>
        public Pages Owner 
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
        public Page[] Buffer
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
        public Page this[int index]
        {
            get
            {
                return _buffer[index];
            }
            set
            {
                // Pages set through the indexer also get Parent set and are registered with the
                // owner's document.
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
                // A zero GrowCapacity doubles the buffer, so 10 becomes 20.
                _capacity += _capacity > 0 ? _capacity : 1;
            }
            else
            {
                _capacity += _growCapacity;
            }
            Page[] old = new Page[_capacity];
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
            // Copies from the end backwards to avoid overwriting. The freed slots are nulled so
            // the caller can fill them.
            while (_size - n > index)
            {
                n++;
                _buffer[_size + shift - n] = _buffer[_size - n];
                _buffer[_size - n] = null;
            }
            _size += shift;
        }

        /// <summary>
        /// Moves toward the head for moving elements that number of shift.
        /// </summary>
        private void ShiftLeft(int index, int shift)
        {
            // Only pairs with both indices inside the current size are copied. The size is
            // recomputed from the copied count and clamped at zero.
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
            // Remove(1) on 4 pages calls ShiftLeft(2,1), which copies 2 pages and sets _size to 3.
            _size = index - shift + fact;
            if (_size < 0) _size = 0;
        }

        //--------------------------------------------------------------
        // パブリック メソッド
        //--------------------------------------------------------------

        /// <summary>
        /// Adds an element at the end of this collection.
        /// </summary>
        public int Add(Page value)
        {
            // Parent and document registration come before the buffer changes.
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
        public void Add(Page[] buffer)
        {
            Add(buffer, 0, buffer.Length);
        }

        /// <summary>
        /// Adds elements at the end of this collection.
        /// </summary>
        public void Add(Page[] buffer, int size)
        {
            Add(buffer, 0, size);
        }

        /// <summary>
        /// Adds elements at the end of this collection.
        /// </summary>
        public void Add(Page[] buffer, int offset, int size)
        {
            int n = offset;
            // The range is capped at buffer.Length, so an oversized count is cut short.
            int m = buffer.Length;
            if (m > offset + size)
            {
                m = offset + size;
            }
            while (_size + m - n > _capacity) Grow();
            // Pages added as a range go through the indexer, which sets Parent and registers them.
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
        public void Insert(Page value, int index)
        {
            // An index at or past the end becomes an append.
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
            if (_size >= _capacity) Grow();
            ShiftRight(index, 1);
            _buffer[index] = value;
        }

        /// <summary>
        /// Adds elements at the specified index in this collection.
        /// </summary>
        public void Insert(Page[] buffer, int index)
        {
            Insert(buffer, 0, buffer.Length, index);
        }

        /// <summary>
        /// Adds elements at the specified index in this collection.
        /// </summary>
        public void Insert(Page[] buffer, int size, int index)
        {
            Insert(buffer, 0, size, index);
        }

        /// <summary>
        /// Adds elements at the specified index in this collection.
        /// </summary>
        public void Insert(Page[] buffer, int offset, int size, int index)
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
            // Pages inserted as a range go through the indexer too.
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
        public int IndexOf(Page value)
        {
            for (int i = 0; i < _size; i++)
            {
                if (value == _buffer[i]) return i;
            }
            return -1;
        }
    }
}
