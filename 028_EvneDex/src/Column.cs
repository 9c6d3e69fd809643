using System.Collections.Generic;

namespace EvneDex
{
    // Logical description of a column in a tabular computational context
    internal class Column
    {
        public string Name { get { return name; } set { name = value; } }
        public int row = 0; // Row of (permanent) header cell associated with this column (zero based)
        public int col = 0; // Column along which the cells of the column are found (zero based)
        private double width;
        public double Width // Computational width of column (inches)
        {
            get { return width; }
            set
            {
                foreach (Cell C in cells)
                    C.Width = value;
                width = value;
            }
        }
        public TextAlignment Alignment // Computational text alignment of column
        {
            get { return align; }
            set
            {
                // The header cell keeps its own alignment; only the other cells in the column take
                // the new value.
                foreach (Cell C in cells)
                    if (C != header_cell)
                        C.align = value;
                align = value;
            }
        }
        private List<Cell> cells = null;    // All cells associated with this column (includes the header cell)
        public Cell header_cell = null;     // reference to permanent header cell of this column
        public bool fixed_col = false;
        private TextAlignment align = TextAlignment.Middle;
        private string name = "";

        /// <summary>
        /// Header_Cell must not be null, since it is dereferenced immediately.
        /// </summary>
        public Column(string name, int Row, int Col, bool Fixed_Col, Cell Header_Cell)
        {
            // The list must exist before Width is assigned below, because the Width setter walks
            // it.
            cells = new List<Cell>();
            cells.Add(Header_Cell);

            Header_Cell.fixed_cell = Fixed_Col;
            fixed_col = Fixed_Col;

            header_cell = Header_Cell;
            col = Col;
            row = Row;
            Name = name;
            // This goes through the setter so the stored width matches the header, which is handed
            // back its own width.
            Width = Header_Cell.Width;

            header_cell.header_cell = true;

        }
    }
}
