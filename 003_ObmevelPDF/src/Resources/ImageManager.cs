/*
 * Caches converted PDF images per source image and per converter and compressor pair. The outer
 * Hashtable is keyed by the System.Drawing.Image object; each value is a list of entries, one per
 * converter and compressor used, so one source can have several PDF images. Lookups scan that list
 * in insertion order and return the first entry whose converter and compressor match.
 */
using System.Collections;

using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Drawing.Imaging.Compressors;

namespace Obmevel.PDF.Resources
{
    public class ImageManager
    {
        private class Entry
        {
            private IConverter _converter;
            private ICompressor _compressor;
            private Image _image;

            public Entry(IConverter converter, ICompressor compressor, Image image)
            {
                _converter = converter;
                _compressor = compressor;
                _image = image;
            }

            public IConverter Converter
            {
                set { _converter = value; }
                get { return _converter; }
            }

            public ICompressor Compressor
            {
                set { _compressor = value; }
                get { return _compressor; }
            }

            public Image Image
            {
                set { _image = value; }
                get { return _image; }
            }

            /// <summary>
            /// Null matches only null; otherwise the stored converter's and compressor's own Equals
            /// decide, so two distinct objects match only if their types define equality that way.
            /// </summary>
            public bool Equals(IConverter converter, ICompressor compressor)
            {
                if (_converter != null)
                {
                    if (!_converter.Equals(converter)) return false;
                }
                else if (converter != null) return false;

                if (_compressor != null)
                {
                    if (!_compressor.Equals(compressor)) return false;
                }
                else if (compressor != null) return false;

                return true;
            }
        }

        private class EntryCollection
        {
            private Entry[] _buffer;
            private int _size;
            private int _capacity;

            public EntryCollection()
            {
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
                // Doubles from an initial five slots.
                _capacity += _capacity;
                Entry[] tmp = new Entry[_capacity];
                for (int i = 0; i < _size; i++)
                {
                    tmp[i] = _buffer[i];
                }
                _buffer = tmp;
            }

            public void AddEntry(IConverter converter, ICompressor compressor, Image image)
            {
                if (_size >= _capacity) Grow();

                _buffer[_size] = new Entry(converter, compressor, image);
                _size++;
            }

            public Entry GetEntry(IConverter converter, ICompressor compressor)
            {
                for (int i = 0; i < _size; i++)
                {
                    Entry entry = _buffer[i];
                    if (entry.Equals(converter, compressor)) return entry;
                }

                return null;
            }
        }

        private Hashtable _hash;

        public ImageManager()
        {
            _hash = new Hashtable();
        }

        /// <summary>
        /// A null source is ignored. Adding the same pair again appends another entry, which
        /// GetImage never returns because the earlier one matches first.
        /// </summary>
        public void AddImage(System.Drawing.Image image, IConverter converter, ICompressor compressor, Image pdfImage)
        {
            if (image == null) return;

            EntryCollection collection = null;
            // The first call for an image creates its list; later calls append to it.
            if (!_hash.Contains(image))
            {
                collection = new EntryCollection();
                _hash.Add(image, collection);
            }
            else
            {
                collection = (EntryCollection)_hash[image];
            }

            collection.AddEntry(converter, compressor, pdfImage);
        }

        /// <summary>
        /// Returns null for a null source, an unknown source, or a converter and compressor pair
        /// not yet added.
        /// </summary>
        public Image GetImage(System.Drawing.Image image, IConverter converter, ICompressor compressor)
        {
            if (image == null) return null;

            if (_hash.Contains(image))
            {
                EntryCollection collection = (EntryCollection)_hash[image];
                Entry entry = collection.GetEntry(converter, compressor);
                if (entry != null) return entry.Image;
            }

            return null;
        }
    }
}
