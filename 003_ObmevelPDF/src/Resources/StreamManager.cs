/*
 * Remembers System.IO.Stream objects by font family name and style, using the same ordered list as
 * the font cache: entries are appended without a duplicate check and a lookup returns the first
 * one whose name and style match. A null name is ignored when adding and gives null when looking
 * up, as does a pair never added.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;

using Obmevel.Drawing;

namespace Obmevel.PDF.Resources
{
    public class StreamManager
    {
        private class Entry
        {
            private string _name;
            private System.Drawing.FontStyle _style;
            private System.IO.Stream _stream;

            public Entry(string name, System.Drawing.FontStyle style, System.IO.Stream stream)
            {
                _name = name;
                _style = style;
                _stream = stream;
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

            public System.IO.Stream Stream
            {
                set { _stream = value; }
                get { return _stream; }
            }

            /// <summary>
            /// Name matches are case sensitive and the style must be the same exact flag
            /// combination.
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
                // Five slots at first, doubling when full.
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

            public void AddEntry(string name, System.Drawing.FontStyle style, System.IO.Stream stream)
            {
                if (_size >= _capacity) Grow();

                _buffer[_size] = new Entry(name, style, stream);
                _size++;
            }

            public Entry GetEntry(string name, System.Drawing.FontStyle style)
            {
                // The first match in insertion order wins, so a later stream added for the same
                // name and style is never returned.
                for (int i = 0; i < _size; i++)
                {
                    Entry entry = _buffer[i];
                    if (entry.Equals(name, style)) return entry;
                }

                return null;
            }
        }

        private EntryCollection _entries;

        public StreamManager()
        {
            _entries = new EntryCollection();
        }

        public void AddStream(string name, System.Drawing.FontStyle style, System.IO.Stream stream)
        {
            if (name == null) return;

            _entries.AddEntry(name, style, stream);
        }

        public System.IO.Stream GetStream(string name, System.Drawing.FontStyle style)
        {
            if (name == null) return null;

            Entry entry = _entries.GetEntry(name, style);
            // Returns the stored stream object itself; this method neither opens, copies nor
            // rewinds it.
            if (entry != null) return entry.Stream;

            return null;
        }
    }
}
