using System.Collections.Generic;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
    /// <summary>
    /// This atom indicates a reference for navigating PDF contents.
    /// </summary>
    public class Outline : Object
    {
        //--------------------------------------------------------------
        // プライベート変数
        //--------------------------------------------------------------

        private string _title;                    // 項目のタイトル
        private Destination _destination;         // 移動先ページ
        private bool _opened;                     // 子項目表示フラグ
        private Outline _parent;                  // 親項目(nullでアウトラインコレクションへ)
        private OutlineCollection _content;       // 子項目

        /// <summary>
        /// Instantiates a Outline object.
        /// </summary>
        public Outline()
            : this("", null, false)
        {
        }

        /// <summary>
        /// Instantiates a Outline object.
        /// </summary>
        public Outline(string title, Destination destination, bool opened)
        {
            _title = title;
            _destination = destination;
            _opened = opened;
            _parent = null;
            _content = new OutlineCollection();
            // Setting the owner makes items added to the children collection take this outline as
            // their Parent and join the owner's document.
            _content.Owner = this;
        }

        /// <summary>
        /// Gets or sets the title of this outline.
        /// </summary>
        public string Title
        {
            get
            {
                return _title;
            }
            set
            {
                _title = value;
            }
        }

        /// <summary>
        /// Gets or sets the destination to jump by this outline.
        /// </summary>
        public Destination Destination
        {
            get
            {
                return _destination;
            }
            set
            {
                _destination = value;
            }
        }

        /// <summary>
        /// Gets or sets the opened flag of this outline.
        /// </summary>
        public bool Opened
        {
            get
            {
                return _opened;
            }
            set
            {
                _opened = value;
            }
        }

        /// <summary>
        /// Gets a count of this outline children.
        /// </summary>
        public int Count
        {
            get
            {
                // Walks only direct children. A closed child or a leaf counts as one entry, and an
                // open child with children adds one plus its own Count. For example, three leaves plus one
                // open child whose Count is 2 give 6.
                int count = 0;
                for (int i = 0, size = _content.Size; i < size; i++)
                {
                    Outline child = _content[i];
                    if (child.Opened == false || child.Content.Size == 0)
                    {
                        count += 1;
                    }
                    else
                    {
                        count += 1 + child.Count;
                    }
                }
                // A closed outline reports a negative count, so the same magnitude also carries
                // the open or closed state. A closed item with four visible children returns -4.
                if (!_opened) count = -count;
                return count;
            }
        }

        /// <summary>
        /// Gets or sets the parent of this outline.
        /// </summary>
        public Outline Parent
        {
            get
            {
                return _parent;
            }
            set
            {
                _parent = value;
            }
        }

        /// <summary>
        /// Gets or sets the outline children of thie outline.
        /// </summary>
        public OutlineCollection Content
        {
            get
            {
                return _content;
            }
            set
            {
                _content = value;
            }
        }

        //--------------------------------------------------------------
        // 直列化処理
        //--------------------------------------------------------------

        /// <summary>
        /// Writes out the body of this object.
        /// </summary>
        protected override void WriteBody(Writer writer)
        {
			Dictionary dic = new Dictionary();
			dic.WrapBound = 1;
			Dictionary.EntryCollection entries = dic.Content;
            // With no parent, this outline is written as the root Outlines dictionary, so it gets
            // no Title, Parent or Dest.
            if (_parent == null)
            {
                entries.Add(new Name("Type"), new Name("Outlines"));
            }
            else
            {
                entries.Add(new Name("Title"), new String(_title));
                entries.Add(new Name("Parent"), new Reference(_parent));
                if (_destination != null)
                {
                    entries.Add(new Name("Dest"), _destination);
                }
            }
            int num = _content.Size;
            // First and Last are written only when there are children. An empty outline writes
            // neither key.
            if (num > 0)
            {
                entries.Add(new Name("First"), new Reference(_content[0]));
                entries.Add(new Name("Last"), new Reference(_content[num - 1]));
            }
            int count = Count;
            if (_parent != null)
            {
                num = _parent.Content.Size;
                // IndexOf returns -1 when this outline is not in its parent's collection. In that
                // case Prev and Next are both left out.
                int index = _parent.Content.IndexOf(this);
                if (index != -1)
                {
                    if (index > 0)
                    {
                        entries.Add(new Name("Prev"), new Reference(_parent.Content[index - 1]));
                    }
                    if (index < num - 1)
                    {
                        entries.Add(new Name("Next"), new Reference(_parent.Content[index + 1]));
                    }
                }
                // A zero count is left out, so a leaf item writes no Count key.
                if (count != 0)
                {
                    entries.Add(new Name("Count"), new Integer(count));
                }
            }
            else
            {
                // The root always writes a non-negative Count, even when its own Opened flag is
                // false.
                if (count < 0)
                    count = -count;
                if (count != 0)
                {
                    entries.Add(new Name("Count"), new Integer(count));
                }
            }
            dic.Write(writer);
        }
    }
}
