using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;
using static GeotechDataManager.Tests.Workbooks;

namespace GeotechDataManager.Tests
{
    public class NavagatorImporterTests
    {
        static string Workbook(object[][] boreholes, params object[][] materials) => Write(
            ("Boreholes", boreholes),
            ("Materials", new[] { Row("Depth", "BoreholeId", "StratumId", "AASHTO") }.Concat(materials).ToArray()));

        [Fact]
        public void GetBoreHoleData_reads_columns_by_header_and_matches_strata()
        {
            string path = Workbook(new[] {
                    Row("Station", "BoreholeId", "ZeroHourWaterDepth", "ZeroHourWaterDate", "Elevation"),
                    Row("12+00", "B-1", "GNE", "2024-05-01", 98.5),
                    Row("13+00", "B-2", 4.5) },
                Row(5, "B-1", "S1", "A-3"), Row(8, "B-2", "S1", "A-2-4"), Row(9, "B-1", "S2", "A-7"));
            var errors = new List<string>();

            Assert.True(NavagatorImporter.IsValidSpreadSheet(path, errors));
            var data = NavagatorImporter.GetBoreHoleData(path);

            var b1 = data.BoreHoles[0];
            Assert.Equal(("B-1", "12+00", "98.5", "GNE"), (b1.BoreholeId, b1.Station, b1.Location.Elevation, b1.Description.ZeroHourWaterDepth));
            Assert.Equal(("Auger", "N/A", "None", "NAVD88"), (b1.Type, b1.Description.Hammer, b1.Location.StatePlaneZone, b1.Location.VerticalDatum));
            Assert.Equal("2024-05-01", b1.BoringDate);
            Assert.Equal(new[] { ("S1", 5.0, "A-3"), ("S2", 9.0, "A-7") }, b1.Strata.Select(s => (s.StratumId, s.Depth, s.AASHTO)));
            Assert.Equal(("B-2", "4.5", ""), (data.BoreHoles[1].BoreholeId, data.BoreHoles[1].Description.ZeroHourWaterDepth, data.BoreHoles[1].Alignment));
            Assert.Equal(2, data.BoreHoles.Count);
        }

        [Fact]
        public void IsValidSpreadSheet_reports_non_numeric_depths()
        {
            string path = Workbook(new[] {
                    Row("BoreholeId", "ZeroHourWaterDepth", "TwentyFourWaterDepth", "SeasonHiWaterDepth"),
                    Row("B-1", "GNE", "deep", "GNE") },
                Row(null, "B-1"), Row(3, "B-1"));
            var errors = new List<string>();

            Assert.False(NavagatorImporter.IsValidSpreadSheet(path, errors));
            Assert.Equal(3, errors.Count);
            Assert.Contains("Twenty Four Hour Water Depth", errors[0]);
            Assert.Contains("Season Hi Water Depth", errors[1]);
            Assert.Contains("Stratum Depth", errors[2]);
        }

        [Fact]
        public void IsValidSpreadSheet_throws_without_a_Materials_sheet_or_BoreholeId_column()
        {
            var e1 = Assert.Throws<Exception>(() => NavagatorImporter.IsValidSpreadSheet(Write(("Boreholes", new[] { Row("BoreholeId"), Row("B-1") })), new List<string>()));
            Assert.Equal("Worksheet Materials does not exist.", e1.Message);
            var e2 = Assert.Throws<Exception>(() => NavagatorImporter.IsValidSpreadSheet(Workbook(new[] { Row("Id") }), new List<string>()));
            Assert.Equal("BoreholeId column does not exist in the Boreholes Worksheet.", e2.Message);
        }
    }
}
