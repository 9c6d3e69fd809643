using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;

namespace EvneDex
{
    /// <summary>
    /// Lays out the summary of pay items: reads the pay items (ItemsQuantity rows of an
    /// ItemsQuantityDataSet), splits them into sheets of as many rows as the table height allows,
    /// and hands each cell, its lines and each sheet to the drawing subclass. Every sheet's table
    /// has a title row, a county and financial number row and the column headers. Tables go left
    /// to right, below any summary already drawn; a new run first removes the tables and sheets
    /// of the same title.
    /// </summary>
    internal abstract class TableDrawing
    {
        protected TableSettings TableSettings;
        protected LabelSheet SheetSettings;

        protected TableDrawing(AutoCADSettings settings)
        {
            TableSettings = settings;
        }

        public void DrawTables(string xmlPath, ToolStripProgressBar progressBar, ToolStripStatusLabel statusLabel, LabelSheet sheet, string county, string fpi)
        {
            SheetSettings = sheet;
            XmlDocument data = new XmlDocument();
            data.Load(xmlPath);
            XmlNodeList items = data.SelectNodes("/ItemsQuantityDataSet/ItemsQuantity");

            List<Row> itemRows = new List<Row>();
            foreach (XmlNode item in items)
            {
                Row row = new Row(itemRows.Count + 3);
                foreach (Column column in TableSettings.columns)
                {
                    XmlNode field = item.SelectSingleNode(column.Name);
                    Cell cell = new Cell(field == null ? "" : field.InnerText.Trim(), false, column.Width, TableSettings.row_height);
                    cell.align = column.Alignment;
                    row.SetCell(column.Name, cell);
                }
                itemRows.Add(row);
            }
            FitColumns(itemRows);

            RemoveSheet(sheet.SheetTitle);
            double x = TableSettings.start_x;
            double y = TableSettings.start_y;
            double lowest = double.MaxValue;
            GetTableStart(ref lowest);
            if (lowest != double.MaxValue) y = Math.Min(y, lowest - TableSettings.spacing);

            int rowsPerSheet = Math.Max(1, (int)Math.Floor(TableSettings.table_height / TableSettings.row_height + 1e-9) - 3);
            int sheets = Math.Max(1, (itemRows.Count + rowsPerSheet - 1) / rowsPerSheet);
            progressBar.Minimum = 0;
            progressBar.Maximum = Math.Max(1, itemRows.Count);

            for (int page = 0; page < sheets; page++)
            {
                sheet.NewSheetNumber = (sheet.SheetNumber + page).ToString();
                statusLabel.Text = "Drawing sheet " + (page + 1) + " of " + sheets;

                List<Row> rows = HeaderRows(county, fpi);
                rows.AddRange(itemRows.GetRange(page * rowsPerSheet, Math.Min(rowsPerSheet, itemRows.Count - page * rowsPerSheet)));
                double row_y = y;
                foreach (Row row in rows)
                {
                    double cell_x = x;
                    foreach (KeyValuePair<string, Cell> pair in row.cells)
                    {
                        DrawLines(pair.Value, cell_x, row_y);
                        DrawText(pair.Value, pair.Value.align, cell_x, row_y);
                        cell_x += pair.Value.Width;
                    }
                    row_y -= row.Height;
                }

                DrawSheet(x, y);
                progressBar.Value = Math.Min(progressBar.Maximum, (page + 1) * rowsPerSheet);
                x += TableSettings.table_width + TableSettings.spacing;
            }
        }

        /// <summary>
        /// Widens a column to its widest text and raises a row to its tallest, buffers included.
        /// </summary>
        private void FitColumns(List<Row> itemRows)
        {
            TableSettings.table_width = 0;
            foreach (Column column in TableSettings.columns)
            {
                double width = Math.Max(column.Width, GetCADWidth(column.header_cell.value) + TableSettings.horizontal_buffer);
                foreach (Row row in itemRows)
                    width = Math.Max(width, GetCADWidth(row.GetCell(column.Name).value) + TableSettings.horizontal_buffer);
                column.Width = width;
                foreach (Row row in itemRows) row.GetCell(column.Name).Width = width;
                TableSettings.table_width += width;
            }
            foreach (Row row in itemRows)
            {
                double height = TableSettings.row_height;
                foreach (KeyValuePair<string, Cell> pair in row.cells)
                {
                    height = Math.Max(height, GetCADHeight(pair.Value.value) + TableSettings.vertical_buffer);
                    pair.Value.Horizontal_Buffer = TableSettings.horizontal_buffer;
                    pair.Value.Vertical_Buffer = TableSettings.vertical_buffer;
                }
                row.Height = height;
            }
        }

        private List<Row> HeaderRows(string county, string fpi)
        {
            Row title = new Row(0);
            title.SetCell("", new Cell(SheetSettings.SheetTitle, true, TableSettings.table_width, TableSettings.row_height));
            Row project = new Row(1);
            project.SetCell("", new Cell("COUNTY: " + county, true, TableSettings.table_width / 2, TableSettings.row_height));
            project.SetCell("", new Cell("FINANCIAL PROJECT ID: " + fpi, true, TableSettings.table_width - TableSettings.table_width / 2, TableSettings.row_height));
            Row headers = new Row(2);
            foreach (Column column in TableSettings.columns) headers.SetCell(column.Name, column.header_cell);
            List<Row> rows = new List<Row> { title, project, headers };
            foreach (Row row in rows)
            {
                row.Height = TableSettings.row_height;
                foreach (KeyValuePair<string, Cell> pair in row.cells) pair.Value.Horizontal_Buffer = TableSettings.horizontal_buffer;
            }
            return rows;
        }

        protected abstract void DrawText(Cell cell, TextAlignment align, double x_pos, double y_pos);

        protected abstract void DrawText(Cell cell, double x_pos, double y_pos);

        protected abstract void DrawLines(Cell cell, double x_pos, double y_pos);

        internal abstract void DrawSheet(double x, double y);

        internal abstract double GetCADHeight(string value);

        internal abstract double GetCADWidth(string value);

        protected abstract void RemoveSheet(string assemblyName);

        protected abstract void GetTableStart(ref double tableStart);
    }
}
