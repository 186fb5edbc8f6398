/*
 * Keeps a page's annotations in a growable array, with add, insert, remove and clear that shift
 * elements in place. Size counts the used slots, while Buffer exposes the whole backing array,
 * which can be longer. When Owner is set, every annotation passed through Add, Insert or the
 * indexer setter is also handed to the owner page's Document, so annotations reach the document as
 * they join the collection. Grow, ShiftRight and ShiftLeft are the private helpers the public
 * methods call to make room or close gaps.
 */
namespace Obmevel.PDF
{
    public class AnnotCollection
    {
        private Page _owner;
        private Annot[] _buffer;
        private int _size;
        private int _capacity;
        /// <summary>
        /// Zero means the capacity doubles on each growth; a positive value is added instead.
        /// </summary>
        private int _growCapacity;

        public AnnotCollection() : this(10)
        {
        }

        public AnnotCollection(int capacity)
        {
            _owner = null;
            _capacity = capacity;
            _growCapacity = 0;
            _buffer = new Annot[capacity];
            _size = 0;
        }

        public Page Owner
        {
            set { _owner = value; }
            get { return _owner; }
        }

        public Annot[] Buffer
        {
            get { return _buffer; }
        }

        public int Size
        {
            get { return _size; }
        }

        public int GrowCapacity
        {
            set { _growCapacity = value; }
            get { return _growCapacity; }
        }

        /// <summary>
        /// The setter writes any slot inside the backing array, even past Size, and never changes
        /// Size; Add(Annot[], int, int) relies on this and increments Size itself.
        /// </summary>
        public Annot this[int index]
        {
            set {
                if (_owner != null) _owner.Document.Add(value);
                _buffer[index] = value;
            }

            get { return _buffer[index]; }
        }

        private void Grow()
        {
            // Example: capacity 10 becomes 20 when GrowCapacity is 0, or 14 when it is 4; a
            // capacity of 0 becomes 1 so doubling cannot stall at zero.
            if (_growCapacity == 0) _capacity += (_capacity > 0 ? _capacity : 1);
            else _capacity += _growCapacity;

            Annot[] newBuffer = new Annot[_capacity];
            for (int i = 0; i < _size; i++)
            {
                newBuffer[i] = _buffer[i];
            }
            _buffer = newBuffer;
        }

        /// <summary>
        /// Moves the elements from index to the end right by shift, nulling each vacated source
        /// slot, then adds shift to Size; the caller must already have made room. Example: Size 3,
        /// index 1, shift 1 copies slot 2 to 3 and slot 1 to 2, leaving slot 1 null and Size 4.
        /// </summary>
        private void ShiftRight(int index, int shift)
        {
            int count = 0;

            while ((_size - count) > index)
            {
                count++;
                _buffer[_size + shift - count] = _buffer[_size - count];
                _buffer[_size - count] = null;
            }

            _size += shift;
        }

        /// <summary>
        /// Copies elements from index onward down to index minus shift, skipping any copy whose
        /// source or target lies outside 0..Size-1, then sets Size to index - shift plus the copies
        /// made, never below zero. Example: Size 4, ShiftLeft(2, 1) copies slots 2 and 3 to 1 and
        /// 2, giving Size 3.
        /// </summary>
        private void ShiftLeft(int index, int shift)
        {
            int indexDst = index - shift;
            int indexSrc = index;
            int count1 = indexDst;
            int count2 = 0;

            for (; count1 < _size; count1++)
            {
                if (indexDst >= 0 && indexDst < _size &&
                    indexSrc >= 0 && indexSrc < _size)
                {
                    _buffer[indexDst] = _buffer[indexSrc];
                    count2++;
                }

                indexDst++;
                indexSrc++;
            }

            _size = index - shift + count2;
            if (_size < 0) _size = 0;
        }

        public int Add(Annot value)
        {
            // Registration with the document happens before the slot is stored.
            if (_owner != null) _owner.Document.Add(value);

            if (_size >= _capacity) Grow();

            _buffer[_size] = value;
            _size++;

            // Returns the index the annotation was stored at.
            return (_size - 1);
        }

        public void Add(Annot[] buffer)
        {
            Add(buffer, 0, buffer.Length);
        }

        public void Add(Annot[] buffer, int size)
        {
            Add(buffer, 0, size);
        }

        /// <summary>
        /// A size that runs past the end of the buffer is clamped to buffer.Length. Like
        /// Add(Annot), this registers the annotations with the owner's document.
        /// </summary>
        public void Add(Annot[] buffer, int offset, int size)
        {
            int min = offset, max = buffer.Length;

            if (max > (offset + size)) max = offset + size;

            while (_size + (max - min) > _capacity) Grow();

            // The loop above grows until the whole range fits, so these indexer writes stay inside
            // the array, and each one registers its annotation with the document.
            while (min < max)
            {
                this[_size] = buffer[min];
                _size++;
                min++;
            }
        }

        public void Insert(Annot value, int index)
        {
            // An index at or past Size appends instead, so no gap is left.
            if (index >= _size)
            {
                Add(value);
            }
            else
            {
                if (_owner != null) _owner.Document.Add(value);

                // Room for one more element must exist before ShiftRight moves the tail up.
                if (_size >= _capacity) Grow();

                ShiftRight(index, 1);

                _buffer[index] = value;
            }
        }

        public void Insert(Annot[] buffer, int index)
        {
            Insert(buffer, 0, buffer.Length, index);
        }

        public void Insert(Annot[] buffer, int size, int index)
        {
            Insert(buffer, 0, size, index);
        }

        public void Insert(Annot[] buffer, int offset, int size, int index)
        {
            if (index >= _size)
            {
                Add(buffer, offset, size);
            }
            else
            {
                int max = buffer.Length;

                int min = offset;
                if (max > (offset + size)) max = offset + size;

                while (_size + (max - min) > _capacity) Grow();

                // Opens a gap of max - min slots at index; the loop below fills it through the
                // indexer, which registers each annotation with the document.
                ShiftRight(index, (max - min));

                while (min < max)
                {
                    this[index] = buffer[min];
                    index++;
                    min++;
                }
            }
        }

        public void Remove(int index)
        {
            // Removing one element shifts everything after it left by one.
            ShiftLeft(index + 1, 1);
        }

        public void Remove(int index, int count)
        {
            // Example: Size 5, Remove(1, 2) shifts slots 3 and 4 down to 1 and 2 and leaves Size
            // 3.
            ShiftLeft(index + count, count);
        }

        public void Clear()
        {
            // Nulls the used slots so the array keeps no references to removed annotations; the
            // capacity stays as it was.
            for (int i = 0; i < _size; i++)
            {
                _buffer[i] = null;
            }

            _size = 0;
        }

    }
}
