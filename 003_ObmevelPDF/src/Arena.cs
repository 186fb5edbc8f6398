/*
 * Holds one drawing surface's content stream, its size, a stack of graphics states, and the set of
 * resources its content uses. Each resource getter asks the owning document, the inherited
 * _document, to find or create the shared resource, then records it locally, so the document keeps
 * one copy while each Arena knows which fonts, images, ExtGStates, patterns and templates it
 * refers to. The Hashtables serve as sets, each keyed and valued by the same object. Procset flags
 * note which kinds of content were requested as fonts and images are fetched.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;

using Obmevel.Drawing;
using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Drawing.Imaging.Compressors;

namespace Obmevel.PDF
{
    public class Arena : Object
    {
        /// <summary>
        /// Bit values for _procset; each is a distinct power of two so several can be set together.
        /// </summary>
        protected class Procset
        {
            public const int PDF = 0x01;
            public const int Text = 0x02;
            public const int ImageB = 0x04;
            public const int ImageC = 0x08;
            public const int ImageI = 0x10;
        }

        protected float _width, _height;
        protected Stream _stream;
        protected Obmevel.Utils.Flags _procset;
        protected Hashtable _fonts;
        protected Hashtable _images;
        protected Hashtable _egStates;
        protected Hashtable _templates;
        protected Hashtable _patterns;

        /// <summary>
        /// _state is the current graphics state; _states holds the earlier ones saved by SaveState.
        /// </summary>
        protected Obmevel.Collections.ObjectStack _states;
        protected Obmevel.Drawing.GraphicsState _state;
        protected Graphics _graphics;

        public Arena() : base()
        {
            _width = 0;
            _height = 0;
            _stream = new Stream();
            _procset = new Obmevel.Utils.Flags();
            _fonts = new Hashtable();
            _images = new Hashtable();
            _egStates = new Hashtable();
            _templates = new Hashtable();
            _patterns = new Hashtable();

            _states = new Obmevel.Collections.ObjectStack();
            _state = new Obmevel.Drawing.GraphicsState();
            _graphics = null;
        }

        public float Width
        {
            get { return _width; }
        }

        public float Height
        {
            get { return _height; }
        }

        public Stream Stream
        {
            get { return _stream; }
        }

        public Obmevel.Drawing.GraphicsState State
        {
            get { return _state; }
        }

        public Graphics Graphics
        {
            get { return _graphics; }
        }

        /// <summary>
        /// Pushes the current state and makes the given one current, so the caller supplies the new
        /// state rather than a copy being made here.
        /// </summary>
        public void SaveState(Obmevel.Drawing.GraphicsState state)
        {
            _states.Push(_state);
            _state = state;
        }

        public Obmevel.Drawing.GraphicsState RestoreState()
        {
            // With nothing saved, the current state is kept and returned unchanged instead of
            // popping an empty stack.
            if (_states.Size > 0) _state = (Obmevel.Drawing.GraphicsState)_states.Pop();
            return _state;
        }

        public Font GetFont(System.Drawing.Font font, bool embed)
        {
            // The document finds or creates the shared font; a null result is returned as is and
            // records nothing.
            Font result = _document.GetFont(font, embed);
            // Contains checks keys, so a font already recorded is not added twice, which
            // Hashtable.Add would reject with an exception.
            if (result != null && !_fonts.Contains(result))
            {
                _fonts.Add(result, result);
                _procset.Flag(Procset.Text);
            }

            return result;
        }

        public Font GetFont(Obmevel.Drawing.LocalFont font, bool embed)
        {
            // Same steps as the System.Drawing.Font overload, for a LocalFont source.
            Font result = _document.GetFont(font, embed);
            if (result != null && !_fonts.Contains(result))
            {
                _fonts.Add(result, result);
                _procset.Flag(Procset.Text);
            }

            return result;
        }

        public Obmevel.PDF.Image GetImage(System.Drawing.Image image, IConverter converter, ICompressor compressor, bool cached)
        {
            // The procset is flagged from the converter type before the document call, even if no
            // image comes back: Binary and Indexed set ImageB, GrayScale or no converter sets
            // ImageC, and other converter types set nothing.
            if (converter != null)
            {
                switch (converter.Type)
                {
                    case ConverterType.Binary:
                    case ConverterType.Indexed:
                        _procset.Flag(Procset.ImageB);
                        break;
                    case ConverterType.GrayScale:
                        _procset.Flag(Procset.ImageC);
                        break;
                }
            }
            else _procset.Flag(Procset.ImageC);

            Obmevel.PDF.Image result = _document.GetImage(image, converter, compressor, cached);
            if (result != null && !_images.Contains(result))
            {
                _images.Add(result, result);
                // An image's mask is recorded too, so both appear among this arena's images.
                Image mask = result.Mask;
                if (mask != null && !_images.Contains(mask))
                    _images.Add(mask, mask);
            }

            return result;
        }

        public ExtGState GetExtGState(float strokeOpacity, float fillOpacity)
        {
            ExtGState result = _document.GetExtGState(strokeOpacity, fillOpacity);
            if (result != null && !_egStates.Contains(result))
            {
                _egStates.Add(result, result);
            }
            return result;
        }

        public Pattern Pattern(Brush brush)
        {
            // Unlike the other getters, this passes the arena itself to the document along with
            // the brush.
            Pattern result = _document.GetPattern(brush, this);
            if (result != null && !_patterns.Contains(result))
            {
                _patterns.Add(result, result);
            }
            return result;
        }

        /// <summary>
        /// Null or already recorded templates are ignored.
        /// </summary>
        public void RegisterTemplate(Template template)
        {
            if (template != null && !_templates.Contains(template))
            {
                _templates.Add(template, template);
            }
        }
    }
}
