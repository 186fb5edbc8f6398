/*
 * Holds one table row: its cells, its height, the spacing above and below it, and a back-reference
 * to its table. Table.Measure reads TopSpacing and BottomSpacing and writes Height unless
 * HeightIsFixed is set.
 */
namespace Obmevel.Drawing.Layout.Table
{
	public class Row
	{
		/* Constructors */
		
		public Row()
		{
			_table = null;
			_height = 0.0f;
			_heightIsFixed = false;
			_topSpacing = 0.0f;
			_bottomSpacing = 0.0f;
			_cells = new CellCollection();
		}
		
		
		/* Properties */
		
		// table
		
		public Table Table
		{
			get
			{
				return _table;
			}
			set
			{
				_table = value;
			}
		}
		
		
		// height
		
		public float Height
		{
			get
			{
				return _height;
			}
			set
			{
				_height = value;
			}
		}
		
		
		// height is fixed
		
		public bool HeightIsFixed
		{
			get
			{
				return _heightIsFixed;
			}
			set
			{
				_heightIsFixed = value;
			}
		}
		
		
		// top spacing
		
		public float TopSpacing
		{
			get
			{
				return _topSpacing;
			}
			set
			{
				_topSpacing = value;
			}
		}
		
		
		// bottom spacing
		
		public float BottomSpacing
		{
			get
			{
				return _bottomSpacing;
			}
			set
			{
				_bottomSpacing = value;
			}
		}
		
		
		// cells
		
		public CellCollection Cells
		{
			get
			{
				return _cells;
			}
		}
		
		
		/* Methods */
		
		// add cell
		
		public Cell AddCell()
		{
			// Needs Table to be set, as Table.AddRow does, because the new cell takes its
			// spacings, borders, paddings and back color from the table. A width percentage of 100
			// gives equal shares when every cell in the row keeps the default.
			Cell cell = new Cell();
			cell.Parent = _table;
			cell.Row = this;
			cell.WidthPercentage = 100.0f;
			cell.Spacings = _table.CellSpacings;
			cell.Borders = _table.CellBorders;
			cell.Paddings = _table.CellPaddings;
			cell.BackColor = _table.CellColor;
			_cells.Add(cell);
			
			return cell;
		}
		
		// drop layout
		
		public void DropLayout()
		{
			// A fixed height survives a layout reset; otherwise the height goes back to zero until
			// the next Measure.
			if (!_heightIsFixed)
			{
				_height = 0.0f;
			}
			for (int i = 0, total = _cells.Size; i < total; ++i)
			{
				Cell cell = _cells[i];
				cell.DropLayout();
			}
		}
		
		
		/* Fields */
		
		private Table _table;
		private float _height;
		private bool _heightIsFixed;
		private float _topSpacing;
		private float _bottomSpacing;
		private CellCollection _cells;
		
	}
}
