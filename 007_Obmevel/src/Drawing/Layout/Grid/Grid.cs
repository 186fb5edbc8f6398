/*
 * Lays out and paints a table made of columns, rows and the cells inside each row. Measure must
 * run before Draw, because it resolves column widths and sets every cell's position and size. It
 * places cells left to right and uses a SpanManager to skip columns still covered by row-spanning
 * cells from earlier rows. It then stretches row heights so that all cells in a row line up. Draw
 * clips to the grid box, paints the background, lets each cell paint itself, draws borders on top,
 * and restores clip and state. DropLayout clears the computed sizes on columns, rows and the
 * block.
 */
using System.Drawing;

namespace Obmevel.Drawing.Layout.Grid
{
    /// <summary>
    /// A block element that contains Cells.
    /// </summary>
    public class Grid : Block
    {
        /// <summary>
        /// The same Spacings object is assigned to every cell created by Row.AddCell, so changing
        /// its members later affects those cells, while replacing it through the setter affects
        /// only cells added afterwards.
        /// </summary>
        private Spacings _cellSpacings;
        private Borders _cellBorders;
        private Paddings _cellPaddings;
        private Color _cellColor;
        /// <summary>
        /// Columns only supply widths and spacings; cells are stored in the rows, not here.
        /// </summary>
        private ColumnCollection _columns;
        private RowCollection _rows;

        public Grid()
            : base()
        {
            _cellSpacings = new Spacings();
            _cellBorders = new Borders();
            _cellPaddings = new Paddings();
            _cellColor = Color.Transparent;
            _columns = new ColumnCollection();
            _rows = new RowCollection();
        }

        public Spacings CellSpacings
        {
            get { return _cellSpacings; }
            set { _cellSpacings = value; }
        }

        public Borders CellBorders
        {
            get { return _cellBorders; }
            set { _cellBorders = value; }
        }

        public Paddings CellPaddings
        {
            get { return _cellPaddings; }
            set { _cellPaddings = value; }
        }

        /// <summary>
        /// Fill color for cells.
        /// </summary>
        public Color CellColor
        {
            get { return _cellColor; }
            set { _cellColor = value; }
        }

        public ColumnCollection Columns
        {
            get { return _columns; }
        }

        public RowCollection Rows
        {
            get { return _rows; }
        }

        /// <summary>
        /// Adds a column at the end.
        /// </summary>
        public Column AddColumn()
        {
            Column column = new Column();
            // The back reference lets the column reach its grid.
            column.Grid = this;
            _columns.Add(column);
            return column;
        }

        /// <summary>
        /// Adds a row at the end.
        /// </summary>
        public Row AddRow()
        {
            Row row = new Row();
            // The row's Grid must be set before AddCell is called on it, because AddCell
            // dereferences it to copy the cell defaults.
            row.Grid = this;
            _rows.Add(row);
            return row;
        }

        public override void Draw(IGraphics graphics)
        {
            // The state is restored at the end, so font and brush changes made by cells do not
            // leak to whatever draws next.
            GraphicsState state = graphics.State;

            PointF p = ClientToView(0, 0);
            float x = p.X;
            float y = p.Y;

            // Paired with RestoreClip below; anything cells draw outside the grid box is cut off.
            graphics.SaveClip(x, y, _width, _height);

            DrawBackground(graphics, x, y, _width, _height, _backColor);

            // Each cell draws at the position Measure gave it, so the grid only needs to visit
            // rows in order.
            for (int nrow = 0, nrowCount = _rows.Size; nrow < nrowCount; nrow++)
            {
                Row row = _rows[nrow];
                CellCollection cells = row.Cells;

                for (int ncell = 0, ncellCount = cells.Size; ncell < ncellCount; ncell++)
                {
                    Cell cell = cells[ncell];
                    cell.Draw(graphics);
                }
            }

            // Borders come after the cells so they are painted over cell content.
            DrawBorders(graphics, x, y, _width, _height, _borders);

            graphics.RestoreClip();
            graphics.State = state;
        }

        public override void Measure(IGraphics graphics)
        {
            Borders outBorders = new Borders(_borders);
            Paddings outPaddings = new Paddings(_paddings);

            float x = 0;
            // Half of each outer border width counts as inside the box, so content starts below
            // half the top border plus the top padding.
            float y = outBorders.Top.Width / 2 + outPaddings.Top;
            float width = _width -
                          outBorders.Left.Width / 2 - outBorders.Right.Width / 2 -
                          outPaddings.Left - outPaddings.Right;
            float rheight = 0;

            Column column = null;

            float offsetWidth = 0;
            float fillWidth = 0;
            float totalPercentage = 0;

            int ncol = 0;
            int ncolCount = _columns.Size;

            // First pass: every column's spacings and every fixed width are taken off the content
            // width, and the percentages of the remaining columns are summed.
            for (; ncol < ncolCount; ncol++)
            {
                column = _columns[ncol];
                offsetWidth += column.LeftSpacing + column.RightSpacing;

                if (column.WidthIsFixed)
                    offsetWidth += column.Width;
                else
                    totalPercentage += column.WidthPercentage;
            }

            // Example: content width 500, two columns with 5 left and 5 right spacing, one fixed
            // at 100 and one at 50%, gives offsetWidth 120 and fillWidth 380.
            fillWidth = width - offsetWidth;
            if (fillWidth < 0) fillWidth = 0;
            // A zero percentage sum is replaced by 100, which avoids dividing by zero.
            if (totalPercentage <= 0) totalPercentage = 100;

            ncol = 0;
            for (; ncol < ncolCount; ncol++)
            {
                column = _columns[ncol];
                // Percentages are relative to their sum, not to 100: in the example above, 380 /
                // 50 * 50 gives the single 50% column all 380.
                if (!column.WidthIsFixed) column.Width = fillWidth / totalPercentage * column.WidthPercentage;
            }

            // One entry per column, which records how many more rows a spanning cell still covers
            // that column.
            SpanManager manager = new SpanManager(ncolCount);

            for (int nrow = 0, nrowCount = _rows.Size; nrow < nrowCount; nrow++)
            {
                Row row = _rows[nrow];
                CellCollection cells = row.Cells;
                // This is taken before this row's cells overwrite the entries. It holds the
                // spanning cells whose last row is this one, and each appears once per column it
                // covers.
                CellCollection activeCells = manager.ActiveCells();

                x = outBorders.Left.Width / 2 + outPaddings.Left;
                y += row.TopSpacing;

                float rowHeight = 0;
                ncol = 0;
                int ncell = 0;
                int ncellCount = cells.Size;

                // Placement stops when either the columns or the cells run out, so cells beyond
                // the last free column get no position.
                for (; ncol < ncolCount && ncell < ncellCount; ncell++)
                {
                    // The value starts at 1 only so the loop runs once. Covered columns are
                    // stepped over by their full width, and ncol stops at the first free column.
                    int skipping = 1;
                    while (skipping > 0 && ncol < ncolCount)
                    {
                        column = _columns[ncol];

                        skipping = manager[ncol].SkipCounter;
                        if (skipping > 0)
                        {
                            x += column.LeftSpacing + column.Width + column.RightSpacing;
                            ncol++;
                        }
                    }

                    Cell cell = cells[ncell];
                    int cellColSpan = cell.ColSpan;
                    int cellRowSpan = cell.RowSpan;
                    float cellWidth = 0f;

                    // Claims ColSpan columns for the cell and marks each with its RowSpan.
                    // Example: spanning columns of width 100 and 80, each with 5 spacing on both
                    // sides, gives x += 5 and cellWidth = 100 + 5 + 5 + 80 = 190.
                    for (int nspan = 0; nspan < cellColSpan && ncol < ncolCount; ncol++, nspan++)
                    {
                        column = _columns[ncol];
                        manager[ncol].SkipCounter = cellRowSpan;
                        manager[ncol].Cell = cell;

                        if (nspan == 0) x += column.LeftSpacing;
                        cellWidth += column.Width;
                        if (nspan < cellColSpan - 1) cellWidth += column.RightSpacing;
                        if (nspan > 0) cellWidth += column.LeftSpacing;
                    }

                    // The cell's own spacings move it inside its slot and shrink its width by left
                    // plus right.
                    if (cell.Spacings != null) x += cell.Spacings.Left;
                    cell.Left = x;
                    cell.Top = y;
                    cell.Width = cellWidth;

                    if (cell.Spacings != null)
                    {
                        cell.Top += cell.Spacings.Top;
                        cell.Width -= cell.Spacings.Left + cell.Spacings.Right;
                    }

                    cell.Measure(graphics);

                    // rheight is the cell's outer height, including top and bottom spacing.
                    rheight = cell.Height;
                    if (cell.Spacings != null)
                        rheight += cell.Spacings.Top + cell.Spacings.Bottom;

                    // Only cells spanning a single row set the row height; taller spanning cells
                    // are fitted on their last row through activeCells.
                    if (cellRowSpan == 1 && rowHeight < rheight)
                        rowHeight = rheight;

                    // Moves x past the cell and the right spacing of the last column it covers.
                    x += cell.Width + column.RightSpacing;
                    if (cell.Spacings != null) x += cell.Spacings.Right;
                }

                // A fixed row height overrides what the cells measured.
                if (row.HeightIsFixed)
                {
                    rowHeight = row.Height;
                }
                else
                    row.Height = rowHeight;

                ncellCount = activeCells.Size;
                
                // maxHeight is the row's bottom edge. Example: y 50 and rowHeight 20 give 70; if a
                // spanning cell ending here has Top 10 and Height 80, its bottom at 90 raises
                // maxHeight to 90.
                float maxHeight = y + rowHeight;

                if (!row.HeightIsFixed)
                {
                    ncell = 0;
                    for (; ncell < ncellCount; ncell++)
                    {
                        Cell ancell = activeCells[ncell];

                        float ancellHeight = ancell.Top + ancell.Height;
                        if (ancell.Spacings != null)
                            ancellHeight += ancell.Spacings.Bottom;

                        if (maxHeight < ancellHeight)
                            maxHeight = ancellHeight;
                    }
                }

                // Spanning cells whose last row is this one are stretched to end at the row's
                // bottom, then re-aligned. This runs for fixed rows too.
                ncell = 0;
                for (; ncell < ncellCount; ncell++)
                {
                    Cell ancell = activeCells[ncell];

                    ancell.Height = maxHeight - ancell.Top;
                    if (ancell.Spacings != null)
                        ancell.Height -= ancell.Spacings.Bottom;

                    ancell.Align();
                }

                // Includes any growth caused by spanning cells, as in the example where the row
                // becomes 40 tall.
                rowHeight = maxHeight - y;

                // Single-row cells are stretched to the full row height minus their vertical
                // spacings so their backgrounds line up. Cells that span several rows keep their
                // measured height until their last row.
                if (rowHeight > 0)
                {
                    ncell = 0;
                    ncellCount = cells.Size;

                    for (; ncell < ncellCount; ncell++)
                    {
                        Cell acell = cells[ncell];
                        if (acell.RowSpan == 1)
                        {
                            acell.Height = rowHeight;
                            if (acell.Spacings != null)
                                acell.Height -= acell.Spacings.Top + acell.Spacings.Bottom;

                            acell.Align();
                        }
                    }

                    row.Height = rowHeight;
                }

                // Counts down every span so the next row sees how many rows each one still covers.
                manager.Next();

                y += row.Height + row.BottomSpacing;
            }

            y += outBorders.Bottom.Width / 2 + outPaddings.Bottom;
            // The grid takes its content height unless its height is fixed.
            if (!_heightIsFixed) _height = y;
        }

        /// <summary>
        /// Clears columns, then rows and their cells, then the block's own layout.
        /// </summary>
        public override void DropLayout()
        {
            int ncol = 0;
            int ncolCount = _columns.Size;

            for (; ncol < ncolCount; ncol++)
            {
                Column acol = _columns[ncol];
                acol.DropLayout();
            }

            ncol = 0;
            ncolCount = _rows.Size;

            for (; ncol < ncolCount; ncol++)
            {
                Row row = _rows[ncol];
                row.DropLayout();
            }

            base.DropLayout();
        }
    }
}
