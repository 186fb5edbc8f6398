/*
 * Stores the page layout for a section: page width and height, four margins, a Landscape flag and
 * a Changed flag. Its defaults match the paper and margin defaults of DocumentProperties, minus
 * the tab width. So a section built with no argument starts with the same page as a reset
 * document. Each property is a bare field store with no validation.
 */
namespace Obmevel.RTF.Properties
{
    public class SectionProperties
    {
        private int _pageWidth;
        private int _pageHeight;
        private int _leftMargin;
        private int _topMargin;
        private int _rightMargin;
        private int _bottomMargin;
        private bool _landscape;
        private bool _changed;

        public SectionProperties()
        {
            Reset();
        }

        /// <summary>
        /// Copies all eight fields, Changed among them; passing null gives the same state as the
        /// parameterless constructor.
        /// </summary>
        public SectionProperties(SectionProperties value)
        {
            if (value != null)
            {
                _pageWidth = value.PageWidth;
                _pageHeight = value.PageHeight;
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
        /// These values equal those in DocumentProperties.Reset; changing one set without the other
        /// makes a fresh section differ from a fresh document.
        /// </summary>
        public void Reset()
        {
            _pageWidth = 12240;
            _pageHeight = 15840;
            _leftMargin = 1800;
            _topMargin = 1440;
            _rightMargin = 1800;
            _bottomMargin = 1440;
            _landscape = false;
            _changed = false;
        }

        public int PageWidth
        {
            get
            {
                return _pageWidth;
            }
            set
            {
                _pageWidth = value;
            }
        }

        public int PageHeight
        {
            get
            {
                return _pageHeight;
            }
            set
            {
                _pageHeight = value;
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
        /// Independent of PageWidth and PageHeight: turning it on does not exchange them.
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
        /// No setter here raises it. Reset and the parameterless constructor clear it, and the copy
        /// constructor carries it over.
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
