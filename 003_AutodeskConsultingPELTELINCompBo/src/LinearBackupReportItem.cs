namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// One row of the linear backup report (one tagged hatch), and the sheet's header values, placed in the cells of
    /// PELTELINLinearBackupReport.xls.
    /// </summary>
    public class LinearBackupReportItem
    {
        [ExcelCellValue(2, 2, false)]
        public string DatabaseName { get; set; }

        [ExcelCellValue(3, 2, false)]
        public string PayItemId { get; set; }

        [ExcelCellValue(4, 2, false)]
        public string PayItemDescription { get; set; }

        [ExcelCellValue(5, 2, false)]
        public string UnitOfMeasure { get; set; }

        [ExcelCellValue(8, 1, true)]
        public string AreaId { get; set; }

        [ExcelCellValue(8, 2, true)]
        public string AlignmentName { get; set; }

        [ExcelCellValue(8, 3, true)]
        public string Station { get; set; }

        [ExcelCellValue(8, 4, true)]
        public string Offset { get; set; }

        [ExcelCellValue(8, 5, true)]
        public string Area { get; set; }

        [ExcelCellValue(8, 6, true)]
        public string Easting { get; set; }

        [ExcelCellValue(8, 7, true)]
        public string Northing { get; set; }

        [ExcelCellValue(8, 8, true)]
        public string Shape { get; set; }
    }
}
