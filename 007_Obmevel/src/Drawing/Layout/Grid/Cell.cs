using Obmevel.Collections;

namespace Obmevel.Drawing.Layout.Grid
{
    /// <summary>
    /// Group placed in a grid row, spanning ColSpan columns and RowSpan rows (both 1 at first).
    /// </summary>
    public class Cell : Group
    {
        private Row _row;
        private int _colSpan = 1;
        private int _rowSpan = 1;

        public Row Row { get { return _row; } set { _row = value; } }
        public int ColSpan { get { return _colSpan; } set { _colSpan = value; } }
        public int RowSpan { get { return _rowSpan; } set { _rowSpan = value; } }
    }

    public class CellCollection : GrowArray<Cell>
    {
    }

    /// <summary>
    /// Column of a grid: a fixed width, or WidthPercentage of the width the fixed columns and
    /// spacings leave.
    /// </summary>
    public class Column
    {
        private Grid _grid;
        private float _leftSpacing, _rightSpacing, _width, _widthPercentage = 100;
        private bool _widthIsFixed;

        public Grid Grid { get { return _grid; } set { _grid = value; } }
        public float LeftSpacing { get { return _leftSpacing; } set { _leftSpacing = value; } }
        public float RightSpacing { get { return _rightSpacing; } set { _rightSpacing = value; } }
        public float Width { get { return _width; } set { _width = value; } }
        public bool WidthIsFixed { get { return _widthIsFixed; } set { _widthIsFixed = value; } }
        public float WidthPercentage { get { return _widthPercentage; } set { _widthPercentage = value; } }

        /// <summary>
        /// Forgets a width that is not fixed.
        /// </summary>
        public void DropLayout()
        {
            if (!_widthIsFixed) _width = 0;
        }
    }

    public class ColumnCollection : GrowArray<Column>
    {
    }
}
