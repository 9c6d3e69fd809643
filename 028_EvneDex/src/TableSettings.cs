using System.Collections.Generic;

namespace EvneDex
{
    /// <summary>
    /// The table's layout, whatever draws it: the columns (item field, title, width, alignment),
    /// row height, cell buffers, where the first table starts, the gap between tables, and the
    /// height one sheet's table may take. table_width is the sum of the column widths.
    /// </summary>
    internal class TableSettings
    {
        public List<Column> columns = new List<Column>();
        public double row_height = 0.3;
        public double horizontal_buffer = 0.1;
        public double vertical_buffer = 0.1;
        public double start_x = 0;
        public double start_y = 0;
        public double spacing = 1;
        public double table_width = 0;
        public double table_height = 10;
    }
}
