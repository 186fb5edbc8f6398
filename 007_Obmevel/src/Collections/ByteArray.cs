/*
 * Keeps a growable list of bytes in an array that is usually longer than the bytes in use: Size
 * counts the used front part and _capacity tracks the array length. Adding past the capacity calls
 * Grow, which allocates a larger array and copies the used bytes, so an array taken earlier from
 * Buffer no longer follows later changes. Inserts make room first and then open a gap with
 * ShiftRight. Removals close the gap with ShiftLeft, and both helpers set Size themselves. Clear,
 * Contains and Sort only look at the first Size bytes.
 */
namespace Obmevel.Collections
{
    using System;

    public class ByteArray
    {
        /// <summary>
        /// Backing array whose length equals _capacity; slots from _size onward hold zero or
        /// leftover bytes.
        /// </summary>
        private byte[] _buffer;
        private int _size;
        private int _capacity;
        /// <summary>
        /// Fixed growth step; 0 selects doubling in Grow.
        /// </summary>
        private int _growCapacity;

        public ByteArray() : this(10)
        {
        }

        public ByteArray(int capacity)
        {
            // A capacity of zero grows to one on the first doubling when GrowCapacity is also zero.
            this._capacity = capacity;
            this._growCapacity = 0;
            this._buffer = new byte[capacity];
            this._size = 0;
        }

        /// <summary>
        /// Returns the backing array itself, not a copy trimmed to Size, so readers must stop at
        /// Size; after a later Grow this is a different array.
        /// </summary>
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

        /// <summary>
        /// Only the array checks the index, so positions from Size up to the capacity minus one can
        /// be read and written without error, and Size does not change.
        /// </summary>
        public byte this[int index]
        {
            get { return this._buffer[index]; }
            set { this._buffer[index] = value; }
        }

        private void Grow()
        {
            if (this._growCapacity == 0) {
                // With GrowCapacity left at 0 the capacity doubles, e.g. 10 becomes 20; otherwise
                // it grows by the fixed step. A capacity of 0 becomes 1.
                this._capacity += (this._capacity > 0) ? this._capacity : 1;
            } else {
                this._capacity += this._growCapacity;
            }
            // Only the first _size bytes are copied; the rest of the new array starts as zero.
            byte[] buffer = new byte[this._capacity];
            for (int i = 0; i < this._size; i++) {
                buffer[i] = this._buffer[i];
            }
            this._buffer = buffer;
        }

        /// <summary>
        /// Moves the bytes from index to the end up by shift, working from the last byte down so
        /// nothing is overwritten before it is read, and zeroes each vacated slot. The caller must
        /// already have room for _size + shift bytes. Example: with size 5, index 2 and shift 1,
        /// slots 4, 3 and 2 go to 5, 4 and 3, slot 2 is left zero and size becomes 6.
        /// </summary>
        private void ShiftRight(int index, int shift)
        {
            int i = 0;
            while ((this._size - i) > index) {
                i++;
                this._buffer[this._size + shift - i] = this._buffer[this._size - i];
                this._buffer[this._size - i] = 0;
            }
            this._size += shift;
        }

        /// <summary>
        /// Copies the bytes from index onward down to index - shift, counts the copies that land
        /// inside the used range, and sets size to index - shift + count. Example: Remove(1) on 5
        /// bytes calls ShiftLeft(2, 1), which copies slots 2, 3 and 4 to 1, 2 and 3 (count 3),
        /// giving size 4. If index is past the end but index - shift is not, nothing is copied and
        /// size drops to index - shift, so Remove(3, 5) on 5 bytes leaves 3.
        /// </summary>
        private void ShiftLeft(int index, int shift)
        {
            int j = (index - shift);
            int k = index;
            int i = j;
            int count = 0;
            while (i < this._size) {
                // negative index in _buffer not allowed
                if (j >= 0 && j < this._size && k >= 0 && k < this._size) {
                    this._buffer[j] = this._buffer[k];
                    count++;
                }
                j++;
                k++;
                i++;
            }
            this._size = (index - shift + count);
            if (this._size < 0) {
                this._size = 0;
            }
        }

        /// <summary>
        /// Returns the new byte's position, Size - 1.
        /// </summary>
        public int Add(byte value)
        {
            // add or grow
            if (this._size >= this._capacity) {
                this.Grow();
            }
            // add
            this._buffer[this._size] = value;
            this._size++;
            return (this._size - 1);
        }

        public void Add(byte[] buffer)
        {
            this.Add(buffer, 0, buffer.Length);
        }

        public void Add(byte[] buffer, int size)
        {
            this.Add(buffer, 0, size);
        }

        /// <summary>
        /// Appends buffer[offset] through buffer[offset + size - 1]; a range that runs past
        /// buffer's end is clipped to it.
        /// </summary>
        public void Add(byte[] buffer, int offset, int size)
        {
            int i = offset;
            int bufferLimit = buffer.Length;
            if (bufferLimit > (offset + size)) {
                bufferLimit = offset + size;
            }
            // add or grow
            while ((this._size + bufferLimit - i) > this._capacity) {
                // The growth repeats because one step may not be enough: with capacity 10, 8 bytes
                // used and 30 to add, the capacity goes to 20 and then to 40.
                this.Grow();
            }
            // add
            while (i < bufferLimit) {
                this._buffer[this._size] = buffer[i];
                this._size++;
                i++;
            }
        }

        /// <summary>
        /// An index at or past Size appends instead, so no gap is left; otherwise the later bytes
        /// move up one place.
        /// </summary>
        public void Insert(byte value, int index)
        {
            // add
            if (index >= this._size) {
                this.Add(value);
                return;
            }
            // insert or grow
            if (this._size >= this._capacity) {
                this.Grow();
            }
            // insert
            this.ShiftRight(index, 1);
            this._buffer[index] = value;
        }

        public void Insert(byte[] buffer, int index)
        {
            this.Insert(buffer, 0, buffer.Length, index);
        }

        public void Insert(byte[] buffer, int size, int index)
        {
            this.Insert(buffer, 0, size, index);
        }

        /// <summary>
        /// Clips the range the same way as Add; an index at or past Size appends the range.
        /// </summary>
        public void Insert(byte[] buffer, int offset, int size, int index)
        {
            // add
            if (index >= this._size) {
                this.Add(buffer, offset, size);
                return;
            }
            // insert or grow
            int i = offset;
            int bufferLimit = buffer.Length;
            if (bufferLimit > (offset + size)) {
                bufferLimit = offset + size;
            }
            while ((this._size + bufferLimit - i) > this._capacity) {
                this.Grow();
            }
            // insert
            int count = bufferLimit - i;
            // Growth runs before this check, so an empty range can still enlarge the array, but
            // the contents stay the same.
            if (count <= 0) {
                return;
            }
            // Opens a gap of count slots at index, then fills it in order from the source range.
            this.ShiftRight(index, count);
            while (i < bufferLimit) {
                this._buffer[index] = buffer[i];
                index++;
                i++;
            }
        }

        /// <summary>
        /// Removes the single byte at index by pulling every later byte down one place.
        /// </summary>
        public void Remove(int index)
        {
            this.ShiftLeft((index + 1), 1);
        }

        /// <summary>
        /// Drops count bytes starting at index; see ShiftLeft for a range that reaches the end.
        /// </summary>
        public void Remove(int index, int count)
        {
            this.ShiftLeft((index + count), count);
        }

        /// <summary>
        /// Only Size is reset; the array keeps its capacity and old bytes.
        /// </summary>
        public void Clear()
        {
            this._size = 0;
        }

        public bool Contains(byte value)
        {
            for (int i = 0; i < this._size; i++) {
                if (value == this._buffer[i]) {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Bubble sort in ascending order of unsigned byte values (0 to 255), in place over the
        /// first Size bytes; passes repeat until one makes no swap.
        /// </summary>
        public void Sort()
        {
            if (this._size < 2) {
                return;
            }
            bool finished = false;
            while (!finished) {
                finished = true;
                for (int i = 0, to = (this._size - 1); i < to; i++) {
                    byte value1 = this._buffer[i];
                    byte value2 = this._buffer[i + 1];
                    if (value1 > value2) {
                        this._buffer[i] = value2;
                        this._buffer[i + 1] = value1;
                        finished = false;
                    }
                }
            }
        }
    }
}
