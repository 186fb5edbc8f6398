/*
 * Lays out and paints a grid of rows and cells inside a block. AddRow attaches each new Row to
 * this table, so Row.AddCell can copy the table's cell defaults into every cell. Measure sets each
 * cell's position, width and height and, unless fixed, the table's own height; Draw then paints
 * the cells at those positions, clipped to the table's width and height. DropLayout passes the
 * reset down to every row before the base block's own reset.
 */
using System.Drawing;

namespace Obmevel.Drawing.Layout.Table
{
	public class Table:Block
	{
		/* Constructors */
		
		public Table()
		{
			_cellSpacings = new Spacings();
			_cellBorders = new Borders();
			_cellPaddings = new Paddings();
			_cellColor = Color.Transparent;
			_rows = new RowCollection();
		}
		
		
		/* Properties */
		
		// cell spacings
		
		public Spacings CellSpacings
		{
			get
			{
				return _cellSpacings;
			}
			set
			{
				_cellSpacings = value;
			}
		}
		
		
		// cell borders
		
		public Borders CellBorders
		{
			get
			{
				return _cellBorders;
			}
			set
			{
				_cellBorders = value;
			}
		}
		
		
		// cell paddings
		
		public Paddings CellPaddings
		{
			get
			{
				return _cellPaddings;
			}
			set
			{
				_cellPaddings = value;
			}
		}
		
		
		// cell color
		
		public Color CellColor
		{
			get
			{
				return _cellColor;
			}
			set
			{
				_cellColor = value;
			}
		}
		
		
		// rows
		
		public RowCollection Rows
		{
			get
			{
				return _rows;
			}
		}
		
		
		/* Methods */
		
		// add row
		
		public Row AddRow()
		{
			Row row = new Row();
			row.Table = this;
			_rows.Add(row);
			
			return row;
		}
		
		
		// draw
		
		public override void Draw(IGraphics graphics)
		{
			// The graphics state and clip are captured here and put back at the end, around all
			// the drawing below.
			GraphicsState oldState = graphics.State;
						
			PointF tl = ClientToView(0.0f, 0.0f);
			
			float activeX = tl.X;
			float activeY = tl.Y;
			
			graphics.SaveClip(activeX, activeY, _width, _height);
			
			DrawBackground(graphics, activeX, activeY, _width, _height, _backColor);
			for (int row = 0, totalRows = this._rows.Size; row < totalRows; ++row)
			{
				Row currentRow = this._rows[row];
				CellCollection cells = currentRow.Cells;
				for (int cell = 0, totalCells = cells.Size; cell < totalCells; ++cell)
				{
					Cell currentCell = cells[cell];
					currentCell.Draw(graphics);
				}
			}
			// Borders are drawn after the cells, so they paint over any cell content that reaches
			// the edge.
			DrawBorders(graphics, activeX, activeY, _width, _height, _borders);
			
			graphics.RestoreClip();
			
			graphics.State = oldState;
		}
		
		
		// measure
		
		public override void Measure(IGraphics graphics)
		{
			Borders borders = new Borders(_borders);
			Paddings paddings = new Paddings(_paddings);
			
			float activeX = 0.0f;
			// Content starts half the top border width plus the top padding down; activeWidth
			// takes the matching left and right amounts off _width.
			float activeY = borders.Top.Width / 2.0f + paddings.Top;
			float activeWidth = _width - borders.Left.Width / 2.0f - borders.Right.Width / 2.0f - paddings.Left  - paddings.Right;
			float totalSpacing = 0.0f;
			
			for (int row = 0, totalRows = _rows.Size; row < totalRows; ++row)
			{
				Row currentRow = _rows[row];
				CellCollection cells = currentRow.Cells;
				
				activeX = borders.Left.Width / 2.0f + paddings.Left;
				
				activeY += currentRow.TopSpacing;
				
				float totalWidth = 0.0f;
				float spareWidth = 0.0f;
				float totalPercentage = 0.0f;
				float tallestHeight = 0.0f;
				
				// First pass: sums every cell's horizontal spacings and the widths of fixed-width
				// cells, and totals the percentages of the others, to find how much width the
				// flexible cells share.
				for (int cell = 0, totalCells = cells.Size; cell < totalCells; ++cell)
				{
					Cell currentCell = cells[cell];
					
					if (currentCell.Spacings != null)
					{
						totalWidth += currentCell.Spacings.Left + currentCell.Spacings.Right;
					}
					
					if (currentCell.WidthIsFixed)
					{
						totalWidth += currentCell.Width;
					}
					else
					{
						totalPercentage += currentCell.WidthPercentage;
					}
				}
				
				// Example: activeWidth 300 and two cells with spacing 5 on each side, one fixed at
				// 100 and one at 100 percent. totalWidth is 20 + 100 = 120 and spareWidth is 180,
				// so the flexible cell gets 180 / 100 * 100 = 180. If the fixed cells overflow,
				// the flexible cells get zero width.
				spareWidth = activeWidth - totalWidth;
				if (spareWidth < 0.0f)
				{
					spareWidth = 0.0f;
				}
				// Avoids dividing by zero when no cell is flexible or every percentage is zero.
				// Two flexible cells at 100 each make 200 percent, so each gets half.
				if (totalPercentage <= 0.0f)
				{
					totalPercentage = 100.0f;
				}
				
				// Second pass places the cells left to right, sets the flexible widths and
				// measures each cell. It also tracks the tallest outer height, counting vertical
				// spacings.
				for (int cell = 0, totalCells = cells.Size; cell < totalCells; ++cell)
				{
					Cell currentCell = cells[cell];
					if (currentCell.Spacings != null)
					{
						activeX += currentCell.Spacings.Left;
					}
					
					currentCell.Left = activeX;
					currentCell.Top = activeY;
					if (currentCell.Spacings != null)
					{
						currentCell.Top += currentCell.Spacings.Top;
					}
					
					if (!currentCell.WidthIsFixed)
					{
						currentCell.Width = spareWidth / totalPercentage * currentCell.WidthPercentage;
					}
					
					currentCell.Measure(graphics);
					
					// totalSpacing holds the current cell's height plus its top and bottom
					// spacing.
					totalSpacing = currentCell.Height;
					if (currentCell.Spacings != null)
					{
						totalSpacing += currentCell.Spacings.Top + currentCell.Spacings.Bottom;
					}
					
					if (tallestHeight<totalSpacing)
					{
						tallestHeight = totalSpacing;
					}
					
					activeX += currentCell.Width;
					if (currentCell.Spacings != null)
					{
						activeX += currentCell.Spacings.Right;
					}
				}
				
				// A fixed row height overrides the tallest measured cell, even when it is smaller.
				if (currentRow.HeightIsFixed)
				{
					tallestHeight = currentRow.Height;
				}
				else
				{
					currentRow.Height = tallestHeight;
				}
				// Third pass stretches every cell to the row height minus its own vertical
				// spacings, then calls Align on it.
				for (int cell = 0, totalCells = cells.Size; cell < totalCells; ++cell)
				{
					Cell currentCell = cells[cell];
					
					currentCell.Height = tallestHeight;
					if (currentCell.Spacings != null)
					{
						currentCell.Height -= currentCell.Spacings.Top + currentCell.Spacings.Bottom;
					}
					
					currentCell.Align();
				}
				
				activeY += currentRow.Height + currentRow.BottomSpacing;
			}
			
			activeY += borders.Bottom.Width / 2.0f + paddings.Bottom;
			
			// A fixed table height is kept; otherwise the height is the measured total, ending
			// with the bottom border half-width and padding.
			if (!_heightIsFixed)
			{
				_height = activeY;
			}
		}
		
		
		// drop layout
		
		public override void DropLayout()
		{
			for (int i = 0, total = _rows.Size; i < total; ++i)
			{
				Row row = _rows[i];
				row.DropLayout();
			}
			
			base.DropLayout();
		}
		
		
		/* Fields */
		
		private Spacings _cellSpacings;
		private Borders _cellBorders;
		private Paddings _cellPaddings;
		private Color _cellColor;
		private RowCollection _rows;
		
	}
}
