/*
 * Stores bytes in a doubly linked chain of Entry nodes with head and tail references, plus a
 * cursor (_entry at position _index) that remembers the last node reached. Every positional access
 * goes through GetEntry. GetEntry starts from whichever of cursor, head or tail is closest and
 * leaves the cursor on the node it finds, so reading positions in order costs one step each.
 * First, Last, Next and Previous move the same cursor, and Current reads it. Insert and Remove
 * reset the cursor because they shift later positions; Add leaves it alone because appending
 * shifts nothing.
 */
namespace Obmevel.Collections
{
    using System;

    public class ByteList
    {
        private class Entry
        {
            private byte _value;
            private ByteList.Entry _next;
            private ByteList.Entry _prev;

            public Entry(byte value)
            {
                this._value = value;
                this._next = null;
                this._prev = null;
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

            public ByteList.Entry Next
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

            public ByteList.Entry Prev
            {
                get
                {
                    return this._prev;
                }
                set
                {
                    this._prev = value;
                }
            }
        }

        private int _size;
        private ByteList.Entry _head;
        private ByteList.Entry _tail;
        /// <summary>
        /// Cursor node; null when unset or after stepping off either end.
        /// </summary>
        private ByteList.Entry _entry;
        /// <summary>
        /// Position of _entry; meaningful only while _entry is non-null.
        /// </summary>
        private int _index;

        public ByteList()
        {
            this._size = 0;
            this._head = null;
            this._tail = null;
            this._entry = null;
            this._index = 0;
        }

        /// <summary>
        /// Returns the node at index, or null when index is outside 0 to Size - 1. A start within
        /// snapDistance (5) of the target is taken at once; otherwise the closest of cursor, head
        /// and tail wins. Example: with Size 100, the cursor at 50 and index 97, the cursor is 47
        /// away, the head 97 and the tail 2, so the walk goes back two steps from the tail. For
        /// index 52 the cursor is only 2 away and is used without checking the others.
        /// </summary>
        private ByteList.Entry GetEntry(int index)
        {
            // decide from which side 
            // to index the entry
            int delta = 0;
            int absDelta = 0;
            int shortDelta = this._size;
            int steps = 0;
            ByteList.Entry fromEntry = null;
            int snapDistance = 5;
            bool snap = false;
            bool forward = true;
            if (this._entry != null) {
                delta = index - this._index;
                absDelta = Math.Abs(delta);
                shortDelta = absDelta;
                steps = this._index;
                fromEntry = this._entry;
                if (delta < 0) {
                    forward = false;
                }
                if (shortDelta < snapDistance) {
                    snap = true;
                }
            }
            if (!snap) {
                delta = index;
                absDelta = Math.Abs(delta);
                if (shortDelta > absDelta) {
                    shortDelta = absDelta;
                    steps = 0;
                    fromEntry = this._head;
                    forward = true;
                    if (shortDelta < snapDistance) {
                        snap = true;
                    }
                }
            }
            if (!snap) {
                delta = index - (this._size - 1);
                absDelta = Math.Abs(delta);
                if (shortDelta > absDelta) {
                    shortDelta = absDelta;
                    steps = this._size - 1;
                    fromEntry = this._tail;
                    forward = false;
                }
            }
            int entryIndex = -1;
            if (forward) {
                entryIndex = steps;
                // The walk also stops at the list's ends or when it reaches a null link, so an
                // out-of-range index yields null.
                while ((entryIndex < index && entryIndex < this._size)) {
                    if (fromEntry != null) {
                        fromEntry = fromEntry.Next;
                    } else {
                        return null;
                    }
                    entryIndex++;
                }
            } else {
                entryIndex = steps;
                while ((entryIndex > index && entryIndex >= 0)) {
                    if (fromEntry != null) {
                        fromEntry = fromEntry.Prev;
                    } else {
                        return null;
                    }
                    entryIndex--;
                }
            }
            // Reaching the index moves the cursor there, so the next nearby lookup can start from
            // it.
            if (entryIndex == index) {
                this._entry = fromEntry;
                this._index = index;
                return fromEntry;
            }
            return null;
        }

        public int Size
        {
            get
            {
                return this._size;
            }
        }

        /// <summary>
        /// Out-of-range reads return 0, and out-of-range writes are ignored.
        /// </summary>
        public byte this[int index]
        {
            get
            {
                ByteList.Entry entry = this.GetEntry(index);
                if (entry != null) {
                    return entry.Value;
                }
                return 0;
            }
            set
            {
                ByteList.Entry entry = this.GetEntry(index);
                if (entry != null) {
                    entry.Value = value;
                }
            }
        }

        /// <summary>
        /// First and Last return 0 on an empty list and then leave the cursor as it was.
        /// </summary>
        public byte First()
        {
            if (this._head == null) {
                return 0;
            }
            this._entry = this._head;
            this._index = 0;
            return this._head.Value;
        }

        public byte Last()
        {
            if (this._tail == null) {
                return 0;
            }
            this._entry = this._tail;
            this._index = (this._size - 1);
            return this._tail.Value;
        }

        public byte Current()
        {
            if (this._entry != null) {
                return this._entry.Value;
            }
            return 0;
        }

        /// <summary>
        /// Once the cursor has stepped past either end it is null, so further Next or Previous
        /// calls return 0 and leave _index unchanged; First or Last sets the cursor again.
        /// </summary>
        public byte Next()
        {
            if (this._entry != null) {
                this._entry = this._entry.Next;
                this._index++;
            }
            if (this._entry != null) {
                return this._entry.Value;
            }
            return 0;
        }

        public byte Previous()
        {
            if (this._entry != null) {
                this._entry = this._entry.Prev;
                this._index--;
            }
            if (this._entry != null) {
                return this._entry.Value;
            }
            return 0;
        }

        public bool Contains(byte value)
        {
            ByteList.Entry entry = this._head;
            while (entry != null) {
                if (value == entry.Value) {
                    return true;
                }
                entry = entry.Next;
            }
            return false;
        }

        /// <summary>
        /// Position of the first match counted from the head, or -1.
        /// </summary>
        public int IndexOf(byte value)
        {
            int searchIndex = 0;
            ByteList.Entry entry = this._head;
            while (entry != null) {
                if (value == entry.Value) {
                    return searchIndex;
                }
                entry = entry.Next;
                searchIndex++;
            }
            return -1;
        }

        /// <summary>
        /// Appending changes no existing position, so the cursor stays valid.
        /// </summary>
        public int Add(byte value)
        {
            ByteList.Entry newEntry = new ByteList.Entry(value);
            if (this._size == 0) {
                this._head = newEntry;
                this._tail = newEntry;
            } else {
                this._tail.Next = newEntry;
                newEntry.Prev = this._tail;
                this._tail = newEntry;
            }
            this._size++;
            return (this._size - 1);
        }

        /// <summary>
        /// Places the value before the node now at index, so the new value takes that position; an
        /// index outside the list appends instead. The tail never changes here because the new node
        /// always has a successor.
        /// </summary>
        public void Insert(byte value, int index)
        {
            ByteList.Entry target = this.GetEntry(index);
            if (target != null) {
                ByteList.Entry prevEntry = target.Prev;
                ByteList.Entry newEntry = new ByteList.Entry(value);
                newEntry.Prev = prevEntry;
                newEntry.Next = target;
                if (prevEntry != null) {
                    prevEntry.Next = newEntry;
                }
                target.Prev = newEntry;
                // At index 0 the target was the head and had no predecessor, so the new node
                // becomes the head.
                if (index == 0) {
                    this._head = newEntry;
                }
                this._size++;
                this._entry = null;
                this._index = 0;
            } else {
                this.Add(value);
            }
        }

        /// <summary>
        /// Unlinks the node at index, and an index outside the list does nothing. Head or tail
        /// moves off the node when it was first or last, and both become null once the list is
        /// empty.
        /// </summary>
        public void Remove(int index)
        {
            ByteList.Entry target = this.GetEntry(index);
            if (target != null) {
                ByteList.Entry prevEntry = target.Prev;
                ByteList.Entry nextEntry = target.Next;
                if (prevEntry != null) {
                    prevEntry.Next = nextEntry;
                }
                if (nextEntry != null) {
                    nextEntry.Prev = prevEntry;
                }
                if (index == 0) {
                    this._head = nextEntry;
                }
                if (index == (this._size - 1)) {
                    this._tail = prevEntry;
                }
                this._size--;
                this._entry = null;
                this._index = 0;
                if (this._size == 0) {
                    this._head = null;
                    this._tail = null;
                }
            }
        }

        public void RemoveFirst()
        {
            this.Remove(0);
        }

        /// <summary>
        /// On an empty list this asks for index -1, which finds no node, so nothing happens.
        /// </summary>
        public void RemoveLast()
        {
            this.Remove((this._size - 1));
        }

        /// <summary>
        /// Drops the references to the chain and resets the cursor.
        /// </summary>
        public void Clear()
        {
            this._head = null;
            this._tail = null;
            this._size = 0;
            this._entry = null;
            this._index = 0;
        }
    }
}
