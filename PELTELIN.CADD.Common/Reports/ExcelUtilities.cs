using System;
using System.Collections.Generic;
using System.Linq;
using ClosedXML.Excel;

namespace PELTELIN.CADD.Reports
{
    public static class ExcelUtilities
    {
        /// <summary>
        /// Reads one worksheet into a list: row 1 holds the headers, each header names a public
        /// property of T (exact match; other headers are ignored), and every later used row gives
        /// one T. Blank cells leave the property at its default. Text cells are converted to the
        /// property's type in the current culture. A missing sheet throws.
        /// </summary>
        public static List<T> ImportExcel<T>(string excelFilePath, string sheetName) where T : new()
        {
            List<T> items = new List<T>();
            using (XLWorkbook workbook = new XLWorkbook(excelFilePath))
            {
                IXLWorksheet worksheet = workbook.Worksheet(sheetName);
                var columns = worksheet.Row(1).CellsUsed()
                    .Select(cell => new { Number = cell.Address.ColumnNumber, Property = typeof(T).GetProperty(cell.GetString()) })
                    .Where(column => column.Property != null && column.Property.CanWrite).ToList();
                foreach (IXLRow row in worksheet.RowsUsed().Where(r => r.RowNumber() > 1))
                {
                    T item = new T();
                    foreach (var column in columns)
                    {
                        IXLCell cell = row.Cell(column.Number);
                        if (cell.IsEmpty()) continue;
                        Type type = column.Property.PropertyType;
                        object value = type == typeof(string) ? cell.GetString()
                            : cell.DataType == XLDataType.Number ? Convert.ChangeType(cell.GetDouble(), type)
                            : Convert.ChangeType(cell.GetString(), type);
                        column.Property.SetValue(item, value);
                    }
                    items.Add(item);
                }
            }
            return items;
        }
    }
}
