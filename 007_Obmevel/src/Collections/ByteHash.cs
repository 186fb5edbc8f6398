/*
 * Maps non-negative int keys to byte values in a fixed number of buckets chosen by key % capacity,
 * chaining colliding keys through Entry.Next. Each bucket's first entry lives in the array, is
 * created the first time Add reaches the bucket, and then stays there. A key of -1 marks that head
 * as empty, and Remove and Clear reset it to this marker instead of dropping it. Lookups check
 * that the head's key is non-negative before walking the chain. The table never resizes, so chains
 * get longer as more keys share a bucket.
 */
namespace Obmevel.Collections
{
    using System;

    public class ByteHash
    {
        public class Entry
        {
            /// <summary>
            /// -1 marks an unused bucket head, which is why keys must be non-negative.
            /// </summary>
            private int _key;
            private byte _value;
            private ByteHash.Entry _next;

            public Entry() : this(-1, 0)
            {
            }

            public Entry(int key, byte value)
            {
                this._key = key;
                this._value = value;
                this._next = null;
            }

            public int Key
            {
                get
                {
                    return this._key;
                }
                set
                {
                    this._key = value;
                }
            }

            public byte Value
            {
                get
                {
                    return this._value;
                }
                set
                {
                    this._value = value;
                }
            }

            public ByteHash.Entry Next
            {
                get
                {
                    return this._next;
                }
                set
                {
                    this._next = value;
                }
            }
        }

        /// <summary>
        /// One head per bucket, null until Add first reaches that bucket.
        /// </summary>
        private ByteHash.Entry[] _buffer;
        private int _size;
        /// <summary>
        /// Bucket count used as the modulus; fixed after construction.
        /// </summary>
        private int _capacity;

        public ByteHash() : this(10)
        {
        }

        public ByteHash(int capacity)
        {
            this._capacity = capacity;
            this._buffer = new ByteHash.Entry[capacity];
            this._size = 0;
        }

        /// <summary>
        /// Exposes the bucket heads directly, including null slots and empty heads with key -1.
        /// </summary>
        public ByteHash.Entry[] Buffer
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

        /// <summary>
        /// Returns 0 for a missing key, the same as a stored 0; Contains tells them apart. A
        /// negative key gives a negative remainder, which is not a valid array index.
        /// </summary>
        public byte Value(int key)
        {
            int index = key % this._capacity;
            ByteHash.Entry entry = this._buffer[index];
            if (entry == null) {
                return 0;
            }
            if (entry.Key >= 0) {
                while (entry != null) {
                    if (key == entry.Key) {
                        return entry.Value;
                    }
                    entry = entry.Next;
                }
            }
            return 0;
        }

        /// <summary>
        /// Updates the value of an existing key without changing Size; otherwise it fills an empty
        /// head in place or appends to the end of the chain. Example: with capacity 10, keys 3, 13
        /// and 23 all go to bucket 3, with 3 in the head and 13 then 23 chained after it.
        /// </summary>
        public void Add(int key, byte value)
        {
            int index = key % this._capacity;
            ByteHash.Entry entry = this._buffer[index];
            if (entry == null) {
                entry = new ByteHash.Entry();
                this._buffer[index] = entry;
            }
            ByteHash.Entry previous = null;
            if (entry.Key >= 0) {
                bool found = false;
                while ((!found && entry != null)) {
                    if (key == entry.Key) {
                        found = true;
                    } else {
                        previous = entry;
                        entry = entry.Next;
                    }
                }
                if (found) {
                    entry.Value = value;
                } else {
                    ByteHash.Entry newEntry = new ByteHash.Entry(key, value);
                    // previous is set here because the head held a different key, so the walk
                    // moved past it at least once.
                    previous.Next = newEntry;
                    this._size++;
                }
            } else {
                entry.Key = key;
                entry.Value = value;
                this._size++;
            }
        }

        public void Remove(int key)
        {
            int index = key % this._capacity;
            ByteHash.Entry entry = this._buffer[index];
            if (entry == null) {
                return;
            }
            ByteHash.Entry previous = null;
            if (entry.Key >= 0) {
                bool found = false;
                ByteHash.Entry temp = entry;
                while ((!found && temp != null)) {
                    if (key == temp.Key) {
                        found = true;
                    } else {
                        previous = temp;
                        temp = temp.Next;
                    }
                }
                // A non-head entry is simply unlinked. The head instead takes its successor's key,
                // value and link, so the array slot keeps the same object. Example: if bucket 3
                // holds 3 and then 13, removing 3 leaves the head holding 13 with no successor.
                if (found) {
                    if (!ReferenceEquals(temp, entry)) {
                        previous.Next = temp.Next;
                    } else {
                        temp = entry.Next;
                        if (temp != null) {
                            entry.Key = temp.Key;
                            entry.Value = temp.Value;
                            entry.Next = temp.Next;
                        } else {
                            // Removing the only entry in a bucket turns the head back into the
                            // empty marker.
                            entry.Key = -1;
                            entry.Value = 0;
                            entry.Next = null;
                        }
                    }
                    this._size--;
                }
            }
        }

        /// <summary>
        /// Resets every head that exists to empty and drops its chain; the head objects stay
        /// allocated for reuse.
        /// </summary>
        public void Clear()
        {
            for (int i = 0; i < this._capacity; i++) {
                ByteHash.Entry entry = this._buffer[i];
                if (entry != null) {
                    entry.Key = -1;
                    entry.Value = 0;
                    entry.Next = null;
                }
            }
            this._size = 0;
        }

        public bool Contains(int key)
        {
            int index = key % this._capacity;
            ByteHash.Entry entry = this._buffer[index];
            if (entry == null) {
                return false;
            }
            if (entry.Key >= 0) {
                while (entry != null) {
                    if (key == entry.Key) {
                        return true;
                    }
                    entry = entry.Next;
                }
            }
            return false;
        }

        /// <summary>
        /// Walks the buckets in index order, head first and then its chain. Values uses the same
        /// walk, so the two results list matching pairs at the same positions.
        /// </summary>
        public IntArray Keys()
        {
            IntArray keyArray = new IntArray(this._size + 10);
            for (int i = 0; i < this._capacity; i++) {
                ByteHash.Entry entry = this._buffer[i];
                if (entry != null) {
                    if (entry.Key >= 0) {
                        keyArray.Add(entry.Key);
                        entry = entry.Next;
                        while (entry != null) {
                            keyArray.Add(entry.Key);
                            entry = entry.Next;
                        }
                    }
                }
            }
            return keyArray;
        }

        /// <summary>
        /// Same walk as Keys, collecting values instead.
        /// </summary>
        public ByteArray Values()
        {
            ByteArray valueArray = new ByteArray(this._size + 10);
            for (int i = 0; i < this._capacity; i++) {
                ByteHash.Entry entry = this._buffer[i];
                if (entry != null) {
                    if (entry.Key >= 0) {
                        valueArray.Add(entry.Value);
                        entry = entry.Next;
                        while (entry != null) {
                            valueArray.Add(entry.Value);
                            entry = entry.Next;
                        }
                    }
                }
            }
            return valueArray;
        }
    }
}
