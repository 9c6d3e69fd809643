using System.Linq;
using PELTELIN.CADD.Common.Xml.Data;
using Xunit;
using static GeotechDataManager.Tests.Workbooks;

namespace GeotechDataManager.Tests
{
    public class BoreholeExcelImporterTests
    {
        static (string, object[][]) Sheet(string name, params object[][] rows) => (name, rows);

        static string BoreholesWorkbook(params object[][] boreholeRows) => Write(
            Sheet("Boreholes", new[] { Row("BoreholeId", "BoreholeType", "Elevation", "Alignment", "HammerType", "Unused") }.Concat(boreholeRows).ToArray()),
            Sheet("Materials", Row("BoreholeId", "StratumId", "Depth", "SoilDescription"),
                Row("B-1", "S1", 5, "Sand"), Row("B-2", "S1", 7, "Silt"), Row("B-1", "S2", "3.5", "Clay")),
            Sheet("BlowCounts", Row("BoreholeId", "Depth", "Count"), Row("B-1", 2, "5-6-7")),
            Sheet("FluidLosses", Row("BoreholeId", "Depth", "Percentage"), Row("B-1", 10, 25)),
            Sheet("SampleData", Row("Id", "No", "Start", "End"), Row("B-1", "S-1", 2, 4, "w", 1, 2, 3, 4, "d50", "x")),
            Sheet("CoreData", Row("Id", "No", "Start", "End"), Row("B-1", "C-1", 10, 12, 1, 2, 3, 4, 5, "x")),
            Sheet("Undisturbed", Row("Id", "No", "Start", "End"), Row("B-2", "U-1", 3, 5, 1, 2, 3, 4, 5, 6, 7)));

        [Fact]
        public void GetBorholeData_links_each_sheet_to_its_borehole()
        {
            string path = BoreholesWorkbook(Row("B-1", "SPT", 100.5, "CL-1", "Auto", "x"), Row("B-2", "Auger", null, "CL-1"));

            BoreHolesXmlData data = null;
            var captions = AnsweringMessageBoxes(() => data = BoreholeExcelImporter.GetBorholeData(path));

            Assert.Empty(captions);
            Assert.Equal(new[] { "B-1", "B-2" }, data.BoreHoles.Select(b => b.BoreholeId));
            var b1 = data.BoreHoles[0];
            Assert.Equal(("SPT", "100.5", "CL-1", "Auto"), (b1.Type, b1.Location.Elevation, b1.Alignment, b1.Description.Hammer));
            Assert.Equal(new[] { ("S1", 5.0, "Sand"), ("S2", 3.5, "Clay") }, b1.Strata.Select(s => (s.StratumId, s.Depth, s.SoilDescription)));
            Assert.Equal((2.0, "5-6-7"), (b1.BlowCounts.Single().Depth, b1.BlowCounts.Single().Count));
            Assert.Equal((10.0, 25.0), (b1.FluidLosses.Single().Depth, b1.FluidLosses.Single().Percentage));
            // Sample rows read 10 columns, Core rows 9, Undisturbed rows 11.
            Assert.Equal(new[] { ("Sample", "S-1", "d50", ""), ("Core", "C-1", "", "") },
                b1.LabTests.Select(t => (t.SampleType, t.SampleNumber, t.Sample6, t.Sample7)));
            var b2 = data.BoreHoles[1];
            Assert.Equal("", b2.Location.Elevation);
            Assert.Equal(("Undisturbed", "6", "7"), (b2.LabTests.Single().SampleType, b2.LabTests.Single().Sample6, b2.LabTests.Single().Sample7));
        }

        [Fact]
        public void GetBorholeData_warns_of_unmatched_and_empty_ids_and_drops_the_empty_one()
        {
            string path = BoreholesWorkbook(Row(null, "SPT"), Row("B-1", "SPT"));

            BoreHolesXmlData data = null;
            var captions = AnsweringMessageBoxes(() => data = BoreholeExcelImporter.GetBorholeData(path));

            // B-2 has strata and lab tests but no Boreholes row.
            Assert.Equal(new[] { "Removed Data!", "Ambiguous Data!" }, captions);
            Assert.Equal("B-1", data.BoreHoles.Single().BoreholeId);
        }

        [Fact]
        public void GetBorholeData_stops_at_a_missing_sheet_and_returns_an_empty_model()
        {
            string path = Write(Sheet("Boreholes", Row("BoreholeId"), Row("B-1")));

            BoreHolesXmlData data = null;
            var captions = AnsweringMessageBoxes(() => data = BoreholeExcelImporter.GetBorholeData(path));

            Assert.Single(captions);
            Assert.Empty(data.BoreHoles);
        }
    }
}
