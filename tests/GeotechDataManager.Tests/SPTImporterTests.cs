using System.Collections.Generic;
using System.Linq;
using ClosedXML.Excel;
using Xunit;

namespace GeotechDataManager.Tests
{
    public class SPTImporterTests
    {
        /// <summary>A boring-log workbook: one sheet a borehole, cells given as (address, value).</summary>
        static string Workbook(params (string Sheet, (string Cell, object Value)[] Cells)[] sheets)
        {
            string path = Workbooks.TempPath();
            using (var workbook = new XLWorkbook())
            {
                foreach (var sheet in sheets)
                {
                    var worksheet = workbook.AddWorksheet(sheet.Sheet);
                    foreach (var cell in sheet.Cells) worksheet.Cell(cell.Cell).Value = XLCellValue.FromObject(cell.Value);
                }
                workbook.SaveAs(path);
            }
            return path;
        }

        [Fact]
        public void GetBoreHoleData_reads_each_log_sheet_marked_yes_or_no()
        {
            string path = Workbook(
                ("SoilTypes", new[] { ("B1", (object)"yes"), ("D7", "not a number") }),
                ("Log 1", new[] { ("B1", (object)"Yes"), ("D3", "B-1"), ("D4", "10+50"), ("D5", "CL-1"), ("D7", 95), ("D13", 3),
                    ("C17", "Crew"), ("D17", "A"), ("C18", "Checked"),
                    ("F4", 2), ("G4", "5-6"), ("F5", 4.5), ("G5", "7-8"), ("I4", 6), ("J4", "SP"), ("K4", "Sand"),
                    ("M4", "Sample"), ("N4", 2), ("O4", 4), ("P4", "S-1"), ("Q4", 12), ("AJ4", "Note"), ("AK4", "wet") }),
                ("Cover", new[] { ("B1", (object)"title page") }));
            var errors = new List<string>();

            Assert.True(SPTImporter.IsValidSpreadSheet(path, errors));
            var data = SPTImporter.GetBoreHoleData(path);

            var b = data.BoreHoles.Single();
            Assert.Equal(("SPT", "B-1", "10+50", "CL-1", "95", "3"), (b.Type, b.BoreholeId, b.Station, b.Alignment, b.Location.Elevation, b.Description.ZeroHourWaterDepth));
            Assert.Equal("auto", b.Description.Hammer);
            Assert.Equal(new[] { ("Crew", "A"), ("Checked", "") }, b.Description.CustomLabels.Select(l => (l.Label, l.Value)));
            Assert.Equal(new[] { (2.0, "5-6"), (4.5, "7-8") }, b.BlowCounts.Select(c => (c.Depth, c.Count)));
            Assert.Equal((6.0, "SP", "Sand"), (b.Strata.Single().Depth, b.Strata.Single().SoilPattern, b.Strata.Single().SoilDescription));
            var test = b.LabTests.Single();
            Assert.Equal(("Sample", "2", "4", "S-1", "12"), (test.SampleType, test.StartDepth, test.EndDepth, test.SampleNumber, test.Sample1));
            Assert.Equal(("Note", "wet"), (test.CustomLabels.Single().Label, test.CustomLabels.Single().Value));
        }

        [Fact]
        public void IsValidSpreadSheet_reports_each_bad_cell()
        {
            string path = Workbook(("Log 1", new[] { ("D7", (object)"high"), ("F4", 2), ("M4", "Core"), ("N4", 10), ("O4", "x") }));
            var errors = new List<string>();

            Assert.False(SPTImporter.IsValidSpreadSheet(path, errors));
            Assert.Collection(errors,
                e => Assert.Contains("Elevation Must be a Numeric Value", e),
                e => Assert.Contains("Blow Count Value (ft) Can Not be Left Blank", e),
                e => Assert.Contains("End Depth Must be a Numeric Value", e),
                e => Assert.Contains("End Depth Can Not be Less Than Start Depth", e));
        }
    }
}
