/*
 * Remembers fonts by family name and style in a list searched in order, so a lookup returns the
 * font added first for that name and style. Nothing checks for duplicates: adding a pair twice
 * appends a second entry that lookups never reach. A null name is ignored on add and gives null on
 * lookup, which is also the result for an unknown pair.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

using Obmevel.Drawing;

namespace Obmevel.PDF.Resources
{
    public class FontManager
    {
        private class Entry
        {
            private string _name;
            private System.Drawing.FontStyle _style;
            private Font _font;

            public Entry(string name, System.Drawing.FontStyle style, Font font)
            {
                _name = name;
                _style = style;
                _font = font;
            }

            public string Name
            {
                set { _name = value; }
                get { return _name; }
            }

            public System.Drawing.FontStyle Style
            {
                set { _style = value; }
                get { return _style; }
            }

            public Font Font
            {
                set { _font = value; }
                get { return _font; }
            }

            /// <summary>
            /// The name compare is case sensitive and the style must match exactly, so Bold differs
            /// from Bold | Italic. This overload does not replace object.Equals.
            /// </summary>
            public bool Equals(string name, System.Drawing.FontStyle style)
            {
                if (_style == style && _name.Equals(name))
                    return true;

                return false;
            }
        }

        private class EntryCollection
        {
            private Entry[] _buffer;
            private int _size;
            private int _capacity;

            public EntryCollection()
            {
                // Starts with five slots and doubles when full: 5, 10, 20.
                _capacity = 5;
                _buffer = new Entry[_capacity];
                _size = 0;
            }

            public Entry[] Buffer
            {
                get { return _buffer; }
            }

            public int Size
            {
                get { return _size; }
            }

            public Entry this[int index]
            {
                get { return _buffer[index]; }
                set { _buffer[index] = value; }
            }

            private void Grow()
            {
                _capacity += _capacity;
                Entry[] tmp = new Entry[_capacity] ;
                for (int i = 0; i < _size; i++)
                {
                    tmp[i] = _buffer[i];
                }
                _buffer = tmp;
            }

            public void AddEntry(string name, System.Drawing.FontStyle style, Font font)
            {
                if (_size >= _capacity) Grow();

                _buffer[_size] = new Entry(name, style, font);
                _size++;
            }

            public Entry GetEntry(string name, System.Drawing.FontStyle style)
            {
                // Linear scan in insertion order; the first match wins.
                for (int i = 0; i < _size; i++) 
                {
                    Entry entry = _buffer[i];
                    if (entry.Equals(name, style)) return entry;
                }

                return null;
            }
        }

        private EntryCollection _entries;

        public FontManager()
        {
            _entries = new EntryCollection();
        }

        public void AddFont(string name, System.Drawing.FontStyle style, Font font)
        {
            if (name == null) return;

            _entries.AddEntry(name, style, font);
        }

        public Font GetFont(string name, System.Drawing.FontStyle style)
        {
            if (name == null) return null;

            // A stored null font is returned the same way as a missing entry.
            Entry entry = _entries.GetEntry(name, style);
            if (entry != null) return entry.Font;

            return null;
        }
    }
}
