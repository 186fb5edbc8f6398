/*
 * Holds one grid row: its cells, its height (measured or fixed), and the spacing above and below
 * it. AddCell creates cells that take the owning grid's spacings, borders, paddings and cell
 * color.
 */
using System.Drawing;

namespace Obmevel.Drawing.Layout.Grid
{
    public class Row
    {
        /// <summary>
        /// Set by Grid.AddRow. AddCell reads defaults from it, so it must be set before any cell is
        /// added.
        /// </summary>
        private Grid _grid;
        /// <summary>
        /// Written by Grid.Measure unless HeightIsFixed is true.
        /// </summary>
        private float _height;
        private bool _heightIsFixed;
        private float _topSpacing;
        private float _bottomSpacing;
        private CellCollection _cells;

        public Row()
        {
            _grid = null;
            _height = 0;
            _heightIsFixed = false;
            _topSpacing = 0;
            _bottomSpacing = 0;
            _cells = new CellCollection();
        }

        public Grid Grid
        {
            get { return _grid; }
            set { _grid = value; }
        }

        public float Height
        {
            get { return _height; }
            set { _height = value; }
        }

        public bool HeightIsFixed
        {
            get { return _heightIsFixed; }
            set { _heightIsFixed = value; }
        }

        public float TopSpacing
        {
            get { return _topSpacing; }
            set { _topSpacing = value; }
        }

        public float BottomSpacing
        {
            get { return _bottomSpacing; }
            set { _bottomSpacing = value; }
        }

        public CellCollection Cells
        {
            get { return _cells; }
        }

        /// <summary>
        /// Adds a cell at the end.
        /// </summary>
        public Cell AddCell()
        {
            Cell cell = new Cell();
            cell.Parent = _grid;
            cell.Row = this;
            // Every new cell starts at full width.
            cell.WidthPercentage = 100;
            
            // The cell receives the grid's own Spacings object, not a copy of its values.
            cell.Spacings = _grid.CellSpacings;
            cell.Borders = _grid.CellBorders;
            cell.Paddings = _grid.CellPaddings;
            cell.BackColor = _grid.CellColor;

            _cells.Add(cell);
            return cell;
        }

        public void DropLayout()
        {
            // A measured height goes back to zero so the next Measure computes it again, while a
            // fixed height is kept.
            if (!_heightIsFixed) _height = 0;

            for (int ncell = 0, ncount = _cells.Size; ncell < ncount; ncell++)
            {
                Cell cell = _cells[ncell];
                cell.DropLayout();
            }
        }
    }
}
