// Writes the workbook templates of the computation books (plain working forms: headings, column titles, page and
// project total formulas where each report's layout puts them). Run from the repository root after a build:
//   D=003_AutodeskConsultingPELTELINCompBo/src; csharp -r:$D/bin/Debug/Autodesk.Consulting.PELTELIN.CompBooksManager.dll \
//     -r:$D/bin/Debug/NPOI.Core.dll -r:stubs/AutoCAD/bin/Debug/acmgd.dll -r:System.Xml $D/Templates/make-templates.csx
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using Autodesk.Consulting.PELTELIN.CompBooksManager;

static class Templates
{
    static string folder = "003_AutodeskConsultingPELTELINCompBo/src/Templates";
    static string[] names = {
        "Florida700-050-01_Area_Computations.xls", "Florida700-050-02_Curb_and_Gutter_Computations.xls",
        "Florida700-050-03_Linear-Weight-Hour-Day-Each.xls", "Florida700-050-04_Volume_Measure.xls",
        "Florida700-050-05_LumpSum.xls", "Florida700-050-06_Weight_Measure_or_Liquid Volume.xls",
        "Florida700-050-10_Pay_Item_Summary.xls" };

    static void Put(ISheet sheet, int row, int column, string text)
    {
        IRow r = sheet.GetRow(row - 1) ?? sheet.CreateRow(row - 1);
        ICell cell = r.GetCell(column - 1) ?? r.CreateCell(column - 1);
        if (text.StartsWith("=")) cell.SetCellFormula(text.Substring(1)); else cell.SetCellValue(text);
    }

    static string Letter(int column) => ((char)('A' + column - 1)).ToString();

    static void Totals(ISheet sheet, System.Collections.Generic.IList<string> cells, int first, int last, string label)
    {
        foreach (string cell in cells)
        {
            string[] rc = cell.Split(',');
            int row = int.Parse(rc[0]), column = int.Parse(rc[1].Trim());
            Put(sheet, row, 1, label);
            Put(sheet, row, column, "=SUM(" + Letter(column) + first + ":" + Letter(column) + last + ")");
        }
    }

    public static void Write()
    {
        foreach (string name in names)
        {
            string unit = "";
            IPayItemSpreadSheet report = QTOReportEngine.GetReportClassItem(name, ref unit, "");
            var book = new HSSFWorkbook();
            string title = Path.GetFileNameWithoutExtension(name).Replace("Florida", "").Replace("_", " ");
            bool summary = name.Contains("Summary");
            string[] titles = summary ? new[] { "Pay Item No.", "Description", "Unit", "Estimated Quantity" }
                            : name.Contains("_Weight_") ? new[] { "Station", "Weight" }
                        : name.Contains("_Area_") ? new[] { "Station", "Side", "Length", "Width", "Area" }
                            : new[] { "Station", "Side", "Quantity" };
            var group = new PayItemGroup { unitOfMeasure = "TON" };
            var columns = new System.Collections.Generic.List<int>(report.GetColumnIndexes(summary ? null : group));
            if (summary) columns = new System.Collections.Generic.List<int> { 2, 4, 8, 10 };
            for (int s = 1; s <= 2; s++)
            {
                ISheet sheet = book.CreateSheet("Sheet " + s);
                Put(sheet, 1, 1, title);
                int headingRow = (s == 1 ? report.FirstPageStartingRow : report.PageStartingRow) - (summary ? 1 : 2);   // units below
                for (int i = 0; i < titles.Length; i++) Put(sheet, headingRow, columns[i], titles[i]);
                if (!summary)
                {
                    Put(sheet, 7, 17, "Pay Item No.:");
                    Put(sheet, 9, 9, "Description:");
                    if (name.Contains("_Weight_")) { Put(sheet, headingRow, 11, "Weight"); Put(sheet, headingRow, 12, "Volume"); }
                }
                if (s == 1)
                {
                    Totals(sheet, report.FirstPageTotalCells, report.FirstPageStartingRow, report.FirstPageEndingRow, "Page Total");
                    foreach (string cell in report.ProjectGrandTotalCells) Put(sheet, int.Parse(cell.Split(',')[0]), 1, "Project Total");
                }
                else Totals(sheet, report.PageTotalCells, report.PageStartingRow, report.PageEndingRow, "Page Total");
            }
            using (FileStream stream = File.Create(Path.Combine(folder, name))) book.Write(stream);
        }

        var backup = new HSSFWorkbook();
        ISheet template = backup.CreateSheet("Template");
        string[] heading = { "PELTELIN Linear Backup Report", "Pay item database:", "Pay item:", "Description:", "Unit:" };
        for (int i = 0; i < heading.Length; i++) Put(template, i + 1, 1, heading[i]);
        string[] rowTitles = { "Area Id", "Alignment", "Station", "Offset", "Area (SY)", "Easting", "Northing", "Shape" };
        for (int i = 0; i < rowTitles.Length; i++) Put(template, 7, i + 1, rowTitles[i]);
        using (FileStream stream = File.Create(Path.Combine(folder, "PELTELINLinearBackupReport.xls"))) backup.Write(stream);
    }
}

Templates.Write();
