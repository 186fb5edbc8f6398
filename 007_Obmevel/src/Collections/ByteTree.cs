/*
 * Builds a tree of byte-valued nodes in which each Node owns a NodeCollection of children and
 * links back to its parent. The collection sets a child's Parent to its owner whenever the child
 * is added, inserted or assigned to a slot. The Node constructor makes the node the owner of its
 * own collection, so attaching a child through Content keeps Parent correct. Only the root has
 * Tree set, by the Root setter, and other nodes find their tree by walking up Parent links. Scan
 * collects one level at a time, breadth-wise from the root.
 */
namespace Obmevel.Collections
{
    using System;

    public class ByteTree
    {
        public class Node
        {
            /// <summary>
            /// Set only on the root through ByteTree.Root; other nodes leave it null.
            /// </summary>
            private ByteTree _tree;
            private ByteTree.Node _parent;
            private byte _value;
            private ByteTree.NodeCollection _content;

            public Node()
            {
                this._tree = null;
                this._parent = null;
                this._value = 0;
                this._content = new ByteTree.NodeCollection();
                this._content.Owner = this;
            }

            /// <summary>
            /// Recurses up the parent chain to the first node with a tree, so a node not connected
            /// to a root returns null.
            /// </summary>
            public ByteTree Tree
            {
                get
                {
                    if (this._tree != null) {
                        return this._tree;
                    }
                    if (this._parent != null) {
                        return this._parent.Tree;
                    }
                    return null;
                }
                set
                {
                    this._tree = value;
                }
            }

            public ByteTree.Node Parent
            {
                get
                {
                    return this._parent;
                }
                set
                {
                    this._parent = value;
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

            public ByteTree.NodeCollection Content
            {
                get
                {
                    return this._content;
                }
            }

            /// <summary>
            /// True for any node without a parent, including one not yet attached anywhere.
            /// </summary>
            public bool IsRoot()
            {
                if (this._parent == null) {
                    return true;
                }
                return false;
            }

            public bool IsLeaf()
            {
                if (this._content.Size == 0) {
                    return true;
                }
                return false;
            }
        }
        
        public class NodeCollection
        {
            /// <summary>
            /// Node whose children these are; for a collection built on its own this is null, and
            /// nodes added to it get a null Parent.
            /// </summary>
            private ByteTree.Node _owner;
            private ByteTree.Node[] _buffer;
            private int _size;
            private int _capacity;
            private int _growCapacity;

            public NodeCollection() : this(10)
            {
            }

            public NodeCollection(int capacity)
            {
                this._owner = null;
                this._capacity = capacity;
                this._growCapacity = 0;
                this._buffer = new ByteTree.Node[capacity];
                this._size = 0;
            }

            public ByteTree.Node Owner
            {
                get
                {
                    return this._owner;
                }
                set
                {
                    this._owner = value;
                }
            }

            public ByteTree.Node[] Buffer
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

            public ByteTree.Node this[int index]
            {
                get { return this._buffer[index]; }
                // Assigning a slot also makes the owner the node's parent; the node that was there
                // before keeps its old Parent.
                set { value.Parent = this._owner; this._buffer[index] = value; }
            }

            private void Grow()
            {
                if (this._growCapacity == 0) {
                    this._capacity += (this._capacity > 0) ? this._capacity : 1;
                } else {
                    this._capacity += this._growCapacity;
                }
                ByteTree.Node[] buffer = new ByteTree.Node[this._capacity];
                for (int i = 0; i < this._size; i++) {
                    buffer[i] = this._buffer[i];
                }
                this._buffer = buffer;
            }

            /// <summary>
            /// Same gap-opening walk as ByteArray.ShiftRight, clearing vacated slots to null.
            /// </summary>
            private void ShiftRight(int index, int shift)
            {
                int i = 0;
                while ((this._size - i) > index) {
                    i++;
                    this._buffer[this._size + shift - i] = this._buffer[this._size - i];
                    this._buffer[this._size - i] = null;
                }
                this._size += shift;
            }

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

            public int Add(ByteTree.Node value)
            {
                // add or grow
                if (this._size >= this._capacity) {
                    this.Grow();
                }
                // add
                value.Parent = this._owner;
                this._buffer[this._size] = value;
                this._size++;
                return (this._size - 1);
            }

            public void Insert(ByteTree.Node value, int index)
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
                value.Parent = this._owner;
                this._buffer[index] = value;
            }

            /// <summary>
            /// The removed node is not detached: its Parent still points at the owner.
            /// </summary>
            public void Remove(int index)
            {
                this.ShiftLeft((index + 1), 1);
            }

            public void Remove(int index, int count)
            {
                this.ShiftLeft((index + count), count);
            }

            /// <summary>
            /// Nulls every used slot before resetting Size so the array drops its references to the
            /// children; their Parent links stay as they were.
            /// </summary>
            public void Clear()
            {
                for (int i = 0; i < this._size; i++) {
                    this._buffer[i] = null;
                }
                this._size = 0;
            }
        }

        private ByteTree.Node _root;

        public ByteTree()
        {
            this._root = null;
        }
        
        public ByteTree.Node Root
        {
            get
            {
                return this._root;
            }
            // Assigning the root also records this tree on it, and that is where every
            // descendant's Tree lookup ends.
            set
            {
                this._root = value;
                if (this._root != null) {
                    this._root.Tree = this;
                }
            }
        }

        /// <summary>
        /// Returns the nodes exactly level steps below the root, left to right; level 0 gives just
        /// the root. A level past the deepest gives an empty collection. Collected nodes get their
        /// Parent set back to the node that holds them once they are added to temp.
        /// </summary>
        public ByteTree.NodeCollection Scan(int level)
        {
            ByteTree.NodeCollection temp = new ByteTree.NodeCollection();
            ByteTree.NodeCollection last = new ByteTree.NodeCollection();
            // Root must be set: Add assigns the node's Parent, so a null root throws
            // NullReferenceException here.
            last.Add(this._root);
            for (int i = 0; i < level; i++) {
                int j = 0;
                int size = last.Size;
                // while not complete
                if (size != 0) {
                    while (j < size) {
                        ByteTree.Node node = last[j];
                        ByteTree.NodeCollection collection = node.Content;
                        for (int k = 0, to = collection.Size; k < to; k++) {
                            // temp has no owner, so Add has just set the child's Parent to null;
                            // the next line restores the real parent.
                            temp.Add(collection[k]);
                            collection[k].Parent = node;
                        }
                        j++;
                    }
                } else {
                    // A level with no nodes means the tree is shallower than level, so the empty
                    // collection is returned.
                    break;
                }
                last = temp;
                temp = new ByteTree.NodeCollection();
            }
            // last holds the level reached. Example: with a root that has children A and B, where
            // A has child C, Scan(1) gives A and B, Scan(2) gives C, and Scan(3) gives an empty
            // collection.
            temp = last;
            return temp;
        }
    }
}
