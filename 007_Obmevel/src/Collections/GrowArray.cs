using System.Collections.Generic;

namespace Obmevel.Collections
{
    /// <summary>
    /// Growable array behind the typed collections below: Size counts the items, Add returns the
    /// new item's index.
    /// </summary>
    public class GrowArray<T>
    {
        protected readonly List<T> _items;

        public GrowArray() : this(10)
        {
        }

        public GrowArray(int capacity)
        {
            _items = new List<T>(capacity);
        }

        public int Size { get { return _items.Count; } }

        public T this[int index]
        {
            get { return _items[index]; }
            set { _items[index] = value; }
        }

        public int Add(T value)
        {
            _items.Add(value);
            return _items.Count - 1;
        }

        /// <summary>
        /// Inserts before index; an index at or past the end adds.
        /// </summary>
        public void Insert(T value, int index)
        {
            if (index >= _items.Count) _items.Add(value);
            else _items.Insert(index, value);
        }

        public void Remove(int index)
        {
            _items.RemoveAt(index);
        }

        public void Clear()
        {
            _items.Clear();
        }

        public bool Contains(T value)
        {
            return _items.Contains(value);
        }
    }

    public class IntArray : GrowArray<int>
    {
        public IntArray(int capacity) : base(capacity)
        {
        }

        /// <summary>
        /// Ascending order.
        /// </summary>
        public void Sort()
        {
            _items.Sort();
        }
    }

    public class ObjectArray : GrowArray<object>
    {
        public ObjectArray()
        {
        }

        public ObjectArray(int capacity) : base(capacity)
        {
        }
    }

    public class StringArray : GrowArray<string>
    {
        public StringArray(int capacity) : base(capacity)
        {
        }
    }

    /// <summary>
    /// Last-in first-out stack of objects; popping an empty stack gives null.
    /// </summary>
    public class ObjectStack
    {
        private readonly Stack<object> _items = new Stack<object>();

        public int Size { get { return _items.Count; } }

        public int Push(object value)
        {
            _items.Push(value);
            return _items.Count - 1;
        }

        public object Pop()
        {
            return _items.Count > 0 ? _items.Pop() : null;
        }
    }

    /// <summary>
    /// Map from int keys to int values; an absent key reads as 0.
    /// </summary>
    public class IntHash
    {
        private readonly Dictionary<int, int> _items;

        public IntHash(int capacity)
        {
            _items = new Dictionary<int, int>(capacity);
        }

        public void Add(int key, int value)
        {
            _items[key] = value;
        }

        public bool Contains(int key)
        {
            return _items.ContainsKey(key);
        }

        public int Value(int key)
        {
            int value;
            return _items.TryGetValue(key, out value) ? value : 0;
        }

        public IntArray Keys()
        {
            IntArray keys = new IntArray(_items.Count + 10);
            foreach (int key in _items.Keys) keys.Add(key);
            return keys;
        }
    }

    /// <summary>
    /// Map from int keys to strings; an absent key reads as null.
    /// </summary>
    public class StringHash
    {
        private readonly Dictionary<int, string> _items = new Dictionary<int, string>();

        public void Add(int key, string value)
        {
            _items[key] = value;
        }

        public string Value(int key)
        {
            string value;
            return _items.TryGetValue(key, out value) ? value : null;
        }
    }
}
