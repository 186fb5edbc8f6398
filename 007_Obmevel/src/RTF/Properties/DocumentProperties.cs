/*
 * Keeps document-wide layout values: a tab width, paper width and height, four margins, a
 * Landscape flag and a Changed flag. Reset supplies the starting numbers, and the copy constructor
 * duplicates another instance field for field. Each property only stores or returns its field,
 * with no checks.
 */
namespace Obmevel.RTF.Properties
{
    public class DocumentProperties
    {
        /// <summary>
        /// Reset gives every integer here a positive default, unlike the -1 starting values in
        /// CharacterProperties.
        /// </summary>
        private int _tabWidth;
        private int _paperWidth;
        private int _paperHeight;
        private int _leftMargin;
        private int _topMargin;
        private int _rightMargin;
        private int _bottomMargin;
        private bool _landscape;
        private bool _changed;

        public DocumentProperties()
        {
            Reset();
        }

        /// <summary>
        /// Takes all nine fields from the source, Changed among them, and falls back to Reset when
        /// the source is null.
        /// </summary>
        public DocumentProperties(DocumentProperties value)
        {
            if (value != null)
            {
                _tabWidth = value.TabWidth;
                _paperWidth = value.PaperWidth;
                _paperHeight = value.PaperHeight;
                _leftMargin = value.LeftMargin;
                _topMargin = value.TopMargin;
                _rightMargin = value.RightMargin;
                _bottomMargin = value.BottomMargin;
                _landscape = value.Landscape;
                _changed = value.Changed;
            }
            else
            {
                Reset();
            }
        }

        /// <summary>
        /// The default page is 12240 wide by 15840 high. The left and right margins of 1800 each
        /// leave 12240 − 3600 = 8640 between them, and the top and bottom margins of 1440 each
        /// leave 15840 − 2880 = 12960. SectionProperties.Reset uses the same six numbers.
        /// </summary>
        public void Reset()
        {
            _tabWidth = 720;
            _paperWidth = 12240;
            _paperHeight = 15840;
            _leftMargin = 1800;
            _topMargin = 1440;
            _rightMargin = 1800;
            _bottomMargin = 1440;
            _landscape = false;
            _changed = false;
        }

        public int TabWidth
        {
            get
            {
                return _tabWidth;
            }
            set
            {
                _tabWidth = value;
            }
        }

        public int PaperWidth
        {
            get
            {
                return _paperWidth;
            }
            set
            {
                _paperWidth = value;
            }
        }

        public int PaperHeight
        {
            get
            {
                return _paperHeight;
            }
            set
            {
                _paperHeight = value;
            }
        }

        public int LeftMargin
        {
            get
            {
                return _leftMargin;
            }
            set
            {
                _leftMargin = value;
            }
        }

        public int TopMargin
        {
            get
            {
                return _topMargin;
            }
            set
            {
                _topMargin = value;
            }
        }

        public int RightMargin
        {
            get
            {
                return _rightMargin;
            }
            set
            {
                _rightMargin = value;
            }
        }

        public int BottomMargin
        {
            get
            {
                return _bottomMargin;
            }
            set
            {
                _bottomMargin = value;
            }
        }

        /// <summary>
        /// Landscape is stored on its own: setting it does not swap PaperWidth and PaperHeight.
        /// After Reset it is false while the width is the smaller of the two.
        /// </summary>
        public bool Landscape
        {
            get
            {
                return _landscape;
            }
            set
            {
                _landscape = value;
            }
        }

        /// <summary>
        /// The setters above do not set this flag, so a caller that changes a value has to set
        /// Changed itself; Reset clears it.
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
