// Stand-in for NetOffice's NetOffice.ExcelApi.Worksheet (see stubs/NetOffice): one NPOI sheet of the workbook. Copy names
// the copy as Excel does ("Sheet 2 (2)") and puts it before or after the sheet given.
using System;
using NPOI.SS.UserModel;

namespace NetOffice.ExcelApi
{
    public class Worksheet
    {
        private readonly Workbook workbook;

        internal Worksheet(Workbook workbook, ISheet sheet)
        {
            this.workbook = workbook;
            Sheet = sheet;
        }

        internal ISheet Sheet { get; }

        private int Index => workbook.Book.GetSheetIndex(Sheet);

        public object Parent => workbook;

        public string Name
        {
            get => Sheet.SheetName;
            set => workbook.Book.SetSheetName(Index, value);
        }

        public Range Cells => new Range(this, -1, -1);

        public void Activate()
        {
            workbook.Book.SetActiveSheet(Index);
            workbook.Book.SetSelectedTab(Index);
        }

        public void Delete() => workbook.Book.RemoveSheetAt(Index);

        public void Copy(object before) => Copy(before, Type.Missing);

        /// <summary>Copies the sheet before the sheet 'before', or else after the sheet 'after', or else to the end.</summary>
        public void Copy(object before, object after)
        {
            ISheet copy = workbook.Book.CloneSheet(Index);
            int to = before is Worksheet b ? b.Index : after is Worksheet a ? a.Index + 1 : workbook.Book.NumberOfSheets - 1;
            workbook.Book.SetSheetOrder(copy.SheetName, Math.Min(to, workbook.Book.NumberOfSheets - 1));
        }
    }
}
