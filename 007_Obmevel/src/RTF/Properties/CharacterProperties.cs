/*
 * Holds one set of character formatting values: six on/off flags, four integer settings and a
 * Changed flag, each kept in a plain field behind a get/set property. A new instance or a call to
 * Reset gives the starting state. The copy constructor snapshots another instance, so a caller can
 * keep one copy, alter another and compare them. None of the setters touches Changed, so whoever
 * edits a value must set it as well.
 */
namespace Obmevel.RTF.Properties
{
    public class CharacterProperties
    {
        private bool _bold;
        private bool _italic;
        private bool _underline;
        private bool _capital;
        private bool _subscript;
        private bool _superscript;
        /// <summary>
        /// Reset starts these four integers at -1 rather than 0, so a reset value stays distinct
        /// from 0.
        /// </summary>
        private int _fontIndex;
        private int _fontSize;
        private int _color;
        private int _backColor;
        private bool _changed;

        public CharacterProperties()
        {
            Reset();
        }

        /// <summary>
        /// Copies every field, Changed included, so the copy reports the same changed state as its
        /// source. Because each field is a bool or an int, later edits to either object leave the
        /// other untouched. A null argument gives the same state as the parameterless constructor.
        /// </summary>
        public CharacterProperties(CharacterProperties value)
        {
            if (value != null)
            {
                _bold = value.Bold;
                _italic = value.Italic;
                _underline = value.Underline;
                _capital = value.Capital;
                _subscript = value.Subscript;
                _superscript = value.Superscript;
                _fontIndex = value.FontIndex;
                _fontSize = value.FontSize;
                _color = value.Color;
                _backColor = value.BackColor;
                _changed = value.Changed;
            }
            else
            {
                Reset();
            }
        }

        /// <summary>
        /// Clears all six flags and Changed, and puts the four integers back to -1. Both the
        /// parameterless constructor and the copy constructor given null rely on this.
        /// </summary>
        public void Reset()
        {
            _bold = false;
            _italic = false;
            _underline = false;
            _capital = false;
            _subscript = false;
            _superscript = false;
            _fontIndex = -1;
            _fontSize = -1;
            _color = -1;
            _backColor = -1;
            _changed = false;
        }

        public bool Bold
        {
            get
            {
                return _bold;
            }
            set
            {
                _bold = value;
            }
        }

        public bool Italic
        {
            get
            {
                return _italic;
            }
            set
            {
                _italic = value;
            }
        }

        public bool Underline
        {
            get
            {
                return _underline;
            }
            set
            {
                _underline = value;
            }
        }

        public bool Capital
        {
            get
            {
                return _capital;
            }
            set
            {
                _capital = value;
            }
        }

        /// <summary>
        /// Subscript and Superscript are separate fields, so setting one leaves the other as it
        /// was.
        /// </summary>
        public bool Subscript
        {
            get
            {
                return _subscript;
            }
            set
            {
                _subscript = value;
            }
        }

        public bool Superscript
        {
            get
            {
                return _superscript;
            }
            set
            {
                _superscript = value;
            }
        }

        public int FontIndex
        {
            get
            {
                return _fontIndex;
            }
            set
            {
                _fontIndex = value;
            }
        }

        public int FontSize
        {
            get
            {
                return _fontSize;
            }
            set
            {
                _fontSize = value;
            }
        }

        public int Color
        {
            get
            {
                return _color;
            }
            set
            {
                _color = value;
            }
        }

        public int BackColor
        {
            get
            {
                return _backColor;
            }
            set
            {
                _backColor = value;
            }
        }

        /// <summary>
        /// Reset and the parameterless constructor set this to false, and the copy constructor
        /// carries it over. Its own setter is the only other way it changes.
        /// </summary>
        public bool Changed
        {
            get
            {
                return _changed;
            }
            set
            {
                _changed = value;
            }
        }
    }
}
