// Stand-in for NetOffice's NetOffice.ExcelApi.Sheets (see stubs/NetOffice): a workbook's sheets, by position from 1 or by name.
using System;

namespace NetOffice.ExcelApi
{
    public class Sheets
    {
        private readonly Workbook workbook;

        internal Sheets(Workbook workbook)
        {
            this.workbook = workbook;
        }

        public int Count => workbook.Book.NumberOfSheets;

        public object this[object index]
        {
            get
            {
                int at = index is string name ? workbook.Book.GetSheetIndex(name) : Convert.ToInt32(index) - 1;
                if (at < 0 || at >= Count) throw new ArgumentOutOfRangeException(nameof(index), index, "no such sheet");
                return new Worksheet(workbook, workbook.Book.GetSheetAt(at));
            }
        }
    }
}
