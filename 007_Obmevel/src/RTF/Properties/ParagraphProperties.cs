/*
 * Holds the formatting of one paragraph: whether it sits in a table, its alignment, three indents
 * and a Changed flag. Reset gives the starting state, the copy constructor clones another
 * instance, and the properties store values without checking them.
 */
namespace Obmevel.RTF.Properties
{
    public class ParagraphProperties
    {
        private bool _inTable;
        private ParagraphAlignment _alignment;
        private int _firstIndent;
        private int _leftIndent;
        private int _rightIndent;
        private bool _changed;

        public ParagraphProperties()
        {
            Reset();
        }

        /// <summary>
        /// Copies all six fields, Changed included; a null source gives the Reset state.
        /// </summary>
        public ParagraphProperties(ParagraphProperties value)
        {
            if (value != null)
            {
                _inTable = value.InTable;
                _alignment = value.Alignment;
                _firstIndent = value.FirstIndent;
                _leftIndent = value.LeftIndent;
                _rightIndent = value.RightIndent;
                _changed = value.Changed;
            }
            else
            {
                Reset();
            }
        }

        /// <summary>
        /// Indents return to 0, not to -1 as in CharacterProperties, and alignment returns to
        /// LeftAligned.
        /// </summary>
        public void Reset()
        {
            _inTable = false;
            _alignment = ParagraphAlignment.LeftAligned;
            _firstIndent = 0;
            _leftIndent = 0;
            _rightIndent = 0;
            _changed = false;
        }

        public bool InTable
        {
            get
            {
                return _inTable;
            }
            set
            {
                _inTable = value;
            }
        }

        public ParagraphAlignment Alignment
        {
            get
            {
                return _alignment;
            }
            set
            {
                _alignment = value;
            }
        }

        /// <summary>
        /// No range check is made here: any int, negative included, is kept as given.
        /// </summary>
        public int FirstIndent
        {
            get
            {
                return _firstIndent;
            }
            set
            {
                _firstIndent = value;
            }
        }

        public int LeftIndent
        {
            get
            {
                return _leftIndent;
            }
            set
            {
                _leftIndent = value;
            }
        }

        public int RightIndent
        {
            get
            {
                return _rightIndent;
            }
            set
            {
                _rightIndent = value;
            }
        }

        /// <summary>
        /// Changes only through this setter, Reset or the copy constructor; the other setters leave
        /// it alone.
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
