// Stand-in for NetOffice's NetOffice.ExcelApi.Range (see stubs/NetOffice): a sheet's cells, or one cell of it (row and column
// from 1). Value2 takes what Excel takes: a text starting with '=' is a formula, a text that reads as a number is stored as
// the number, null empties the cell. The .xls format can't hold a reference to the same cell on a range of sheets
// ('Sheet 2:Sheet 4'!F35), so such a reference is spelled out sheet by sheet, which gives the same sum.
using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;

namespace NetOffice.ExcelApi
{
    public class Range
    {
        private static readonly Regex SheetRange =
            new Regex(@"(?:'([^']+):([^']+)'|([A-Za-z0-9_]+):([A-Za-z0-9_]+))!(\$?[A-Za-z]+\$?\d+(?::\$?[A-Za-z]+\$?\d+)?)");

        private readonly Worksheet worksheet;
        private readonly int row, column;

        internal Range(Worksheet worksheet, int row, int column)
        {
            this.worksheet = worksheet;
            this.row = row;
            this.column = column;
        }

        public Range this[object rowIndex, object columnIndex] =>
            new Range(worksheet, Convert.ToInt32(rowIndex), Convert.ToInt32(columnIndex));

        public int Row => row;

        public int Column => column;

        public object Value2
        {
            get
            {
                ICell cell = worksheet.Sheet.GetRow(row - 1)?.GetCell(column - 1);
                if (cell == null) return null;
                CellType type = cell.CellType;
                if (type == CellType.Formula)
                {
                    CellValue value = new HSSFFormulaEvaluator(worksheet.Sheet.Workbook).Evaluate(cell);
                    return value.CellType == CellType.Numeric ? value.NumberValue
                         : value.CellType == CellType.Boolean ? (object)value.BooleanValue : value.StringValue;
                }
                return type == CellType.Numeric ? cell.NumericCellValue
                     : type == CellType.Boolean ? (object)cell.BooleanCellValue
                     : type == CellType.Blank ? null : cell.StringCellValue;
            }
            set
            {
                IRow r = worksheet.Sheet.GetRow(row - 1) ?? worksheet.Sheet.CreateRow(row - 1);
                ICell cell = r.GetCell(column - 1) ?? r.CreateCell(column - 1);
                switch (value)
                {
                    case null:
                        cell.SetBlank();
                        break;
                    case string text when text.StartsWith("=") && text.Length > 1:
                        cell.SetCellFormula(SpellOutSheetRanges(text.Substring(1)));
                        break;
                    case string text when double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out double number):
                        cell.SetCellValue(number);
                        break;
                    case string text:
                        cell.SetCellValue(text);
                        break;
                    case bool flag:
                        cell.SetCellValue(flag);
                        break;
                    case IConvertible number when !(value is char):
                        cell.SetCellValue(number.ToDouble(CultureInfo.InvariantCulture));
                        break;
                    default:
                        cell.SetCellValue(value.ToString());
                        break;
                }
            }
        }

        private string SpellOutSheetRanges(string formula) =>
            SheetRange.Replace(formula, m =>
            {
                IWorkbook book = worksheet.Sheet.Workbook;
                string first = m.Groups[1].Success ? m.Groups[1].Value : m.Groups[3].Value;
                string last = m.Groups[2].Success ? m.Groups[2].Value : m.Groups[4].Value;
                int from = book.GetSheetIndex(first), to = book.GetSheetIndex(last);
                if (from < 0 || to < 0) return m.Value;
                return string.Join(",", Enumerable.Range(Math.Min(from, to), Math.Abs(to - from) + 1)
                    .Select(i => "'" + book.GetSheetName(i) + "'!" + m.Groups[5].Value));
            });
    }
}
