/*
 * Maps string keys to byte values through Entry objects held in an ObjectArray. Insert keeps the
 * entries in ascending key order by asking SeekIndex for the position. Value, Remove and Contains
 * find a key through the binary search in FindIndex, which relies on that order. Add appends at
 * the end without checking order, so a key lookup may miss entries that break it. KeepUnique
 * decides whether Insert replaces an entry with an equal key or places another one beside it.
 */
namespace Obmevel.Collections
{
    using System;

    public class ByteCatalog
    {
        public class Entry
        {
            private string _key;
            private byte _value;

            public Entry() : this(null, 0)
            {
            }

            public Entry(string key, byte value)
            {
                this._key = key;
                this._value = value;
            }

            public string Key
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
        }

        private ObjectArray _buffer;
        /// <summary>
        /// False by default, so Insert with an existing key adds a duplicate next to it.
        /// </summary>
        private bool _keepUnique;

        public ByteCatalog() : this(10)
        {
        }

        public ByteCatalog(int capacity)
        {
            this._buffer = new ObjectArray(capacity);
            this._keepUnique = false;
        }

        public ObjectArray Buffer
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
                return this._buffer.Size;
            }
        }

        public bool KeepUnique
        {
            get
            {
                return this._keepUnique;
            }
            set
            {
                this._keepUnique = value;
            }
        }

        /// <summary>
        /// Positional reads cast each element to Entry, so the ObjectArray must hold only entries
        /// of this catalog.
        /// </summary>
        public string Key(int index)
        {
            ByteCatalog.Entry entry = (ByteCatalog.Entry) this._buffer[index];
            return entry.Key;
        }

        public byte Value(int index)
        {
            ByteCatalog.Entry entry = (ByteCatalog.Entry) this._buffer[index];
            return entry.Value;
        }

        /// <summary>
        /// Returns 0 for a missing key, the same as a stored 0; Contains tells the two apart.
        /// </summary>
        public byte Value(string key)
        {
            int index = this.FindIndex(key);
            if (index >= 0) {
                ByteCatalog.Entry entry = (ByteCatalog.Entry) this._buffer[index];
                return entry.Value;
            }
            return 0;
        }

        public int Add(string key, byte value)
        {
            ByteCatalog.Entry entry = new ByteCatalog.Entry(key, value);
            this._buffer.Add(entry);
            return (this._buffer.Size - 1);
        }

        /// <summary>
        /// Returns the position where the entry now sits. With KeepUnique set and the key present,
        /// the matching entry is replaced and Size stays the same.
        /// </summary>
        public int Insert(string key, byte value)
        {
            ByteCatalog.Entry entry = new ByteCatalog.Entry(key, value);
            // search index
            bool matchFound = false;
            int index = SeekIndex(key, out matchFound);
            // insert at index
            if (index >= 0) {
                if (this._keepUnique) {
                    if (matchFound) {
                        this._buffer[index] = entry;
                    } else {
                        this._buffer.Insert(entry, index);
                    }
                } else {
                    this._buffer.Insert(entry, index);
                }
            }
            return index;
        }

        public void Remove(int index)
        {
            this._buffer.Remove(index);
        }

        /// <summary>
        /// Removes the one entry FindIndex lands on; any duplicates with the same key remain.
        /// </summary>
        public void Remove(string key)
        {
            int index = this.FindIndex(key);
            if (index >= 0) {
                this._buffer.Remove(index);
            }
        }

        public void Clear()
        {
            this._buffer.Clear();
        }

        public bool Contains(string key)
        {
            int index = this.FindIndex(key);
            if (index >= 0) {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Binary search using string.CompareTo, a culture-sensitive comparison that must match the
        /// one SeekIndex used for ordering. It returns -1 when the key is absent. Example with keys
        /// a, c, e and key b: the middle, c, is greater, so right becomes 0; slot 0, a, is smaller,
        /// so left becomes 1; right &lt; left ends the search with -1.
        /// </summary>
        private int FindIndex(string key)
        {
            int index = -1;
            int size = this._buffer.Size;
            if (size > 0) {
                int left = 0;
                int right = size - 1;
                bool matchFound = false;
                while (!matchFound) {
                    index = (left + right) / 2;
                    ByteCatalog.Entry entry = (ByteCatalog.Entry) this._buffer[index];
                    int difference = key.CompareTo(entry.Key);
                    if (difference == 0) {
                        matchFound = true;
                    } else if (difference < 0) {
                        right = index - 1;
                    } else {
                        left = index + 1;
                    }
                    if (right < left) {
                        matchFound = true; // = not found
                        index = -1;
                    }
                }
            }
            return index;
        }

        /// <summary>
        /// Returns where key belongs in the sorted list. On a match it gives the position of a
        /// matching entry and sets matchFound; otherwise it gives the first position whose key is
        /// greater, Size if there is none, and 0 for an empty list. Example with keys a, c, e and
        /// key d: the middle, c, is smaller, so left goes to 1 and index to 2; the middle is 1
        /// again, so left goes to 2; at e the key is smaller and right equals index, so right drops
        /// to 1, and the result is 2, giving a, c, d, e.
        /// </summary>
        private int SeekIndex(string key, out bool matchFound)
        {
            int index = -1;
            matchFound = false;
            int size = this._buffer.Size;
            if (size > 0) {
                int left = 0;
                int right = size - 1;
                bool end = false;
                while (!end) {
                    index = (left + right) / 2;
                    ByteCatalog.Entry entry = (ByteCatalog.Entry) this._buffer[index];
                    int difference = key.CompareTo(entry.Key);
                    if (difference == 0) {
                        end = true;
                        matchFound = true;
                    } else if (difference < 0) {
                        // When right already equals the middle, setting right to index would not
                        // shrink the range, so it steps one past instead; left does the same
                        // below.
                        if (right != index) {
                            right = index;
                        } else {
                            right = index - 1;
                        }
                    } else {
                        if (left != index) {
                            left = index;
                        } else {
                            left = index + 1;
                        }
                        // A key greater than the middle entry belongs after it, so the candidate
                        // position moves one past it.
                        index++;
                    }
                    if (right < left) {
                        end = true; // = not found
                        if (index < 0) {
                            index = 0;
                        }
                    }
                }
            } else {
                index = 0;
            }
            return index;
        }
    }
}
