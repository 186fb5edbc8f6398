/*
 * Tracks, for each grid column, which cell last claimed it and how many rows that cell still
 * covers, counting the current row. Grid.Measure writes entries as it places cells and reads
 * SkipCounter to step over covered columns. It calls ActiveCells before each row to find spanning
 * cells whose last row is that one. It calls Next after each row to count every span down.
 */
namespace Obmevel.Drawing.Layout.Grid
{
    /// <summary>
    /// Keeps information about spanned Cells.
    /// </summary>
    public class SpanManager
    {
        #region Entry

        /// <summary>
        /// A SkipCounter of 0 means the column is free for the next cell in the row.
        /// </summary>
        public class Entry
        {
            private int _skipCounter;
            private Cell _cell;

            public Entry()
                : this(0, null)
            {
            }

            public Entry(int skipCounter, Cell cell)
            {
                _skipCounter = skipCounter;
                _cell = cell;
            }

            public int SkipCounter
            {
                get { return _skipCounter; }
                set { _skipCounter = value; }
            }

            public Cell Cell
            {
                get { return _cell; }
                set { _cell = value; }
            }
        }

        #endregion

        private Entry[] _buffer;

        /// <summary>
        /// Every entry is created up front, so the indexer never returns null for indexes below the
        /// column count.
        /// </summary>
        public SpanManager(int capacity)
        {
            _buffer = new Entry[capacity];
            for (int i = 0; i < capacity; i++)
                _buffer[i] = new Entry();
        }

        public Entry this[int index]
        {
            get { return _buffer[index]; }
            set { _buffer[index] = value; }
        }

        /// <summary>
        /// Collects entries with exactly one row left; a cell spanning two columns is returned
        /// twice.
        /// </summary>
        public CellCollection ActiveCells()
        {
            CellCollection list = new CellCollection();

            for (int i = 0, count = _buffer.Length; i < count; i++)
            {
                Entry cell = _buffer[i];
                if (cell.SkipCounter == 1)
                    list.Add(cell.Cell);
            }

            return list;
        }

        /// <summary>
        /// Counters stop at zero, so free columns stay free.
        /// </summary>
        public void Next()
        {
            for (int i = 0, count = _buffer.Length; i < count; i++)
            {
                Entry cell = _buffer[i];
                if (cell.SkipCounter > 0)
                    cell.SkipCounter--;
            }
        }
    }
}
