using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using Autodesk.AutoCAD.DatabaseServices;
using Host;
using PELTELIN.CADD.Common.Xml.Data;
using Xunit;

namespace FenvaVia.Tests
{
    /// <summary>
    /// The geotech commands in the host on the site drawing of 054_FenvaVia/data (alignment CL-1 from 2410000,610000 due east
    /// at station 10+00, surface EG, coordinate system FL83-EF). One class: the host session is one per process.
    /// </summary>
    public class GeotechCommandsTests
    {
        private readonly Session session = new Session();
        private readonly string xml = Path.GetTempFileName();

        public GeotechCommandsTests()
        {
            session.Load(typeof(GeoTechTools).Assembly);
            session.Open(Path.Combine(Session.RepositoryRoot, "054_FenvaVia", "data", "Site.dwg"));
        }

        private static BoreHole Bore(string id, string station, string offset, string elevation, string zeroHour, string twentyFour, params double[] strata)
        {
            var bore = new BoreHole { BoreholeId = id, Type = "SPT", Alignment = "CL-1", Station = station, Offset = offset };
            bore.Location.Elevation = elevation;
            bore.Description.ZeroHourWaterDepth = zeroHour;
            bore.Description.TwentyFourWaterDepth = twentyFour;
            bore.Strata.AddRange(strata.Select((d, i) => new Stratum { StratumId = (i + 1).ToString(), Depth = d }));
            return bore;
        }

        private void Write(params BoreHole[] bores)
        {
            var data = new BoreHolesXmlData();
            data.BoreHoles.AddRange(bores);
            using (var writer = new StreamWriter(xml)) new XmlSerializer(typeof(BoreHolesXmlData)).Serialize(writer, data);
        }

        private BoreHolesXmlData Read()
        {
            using (var reader = new StreamReader(xml)) return (BoreHolesXmlData)new XmlSerializer(typeof(BoreHolesXmlData)).Deserialize(reader);
        }

        private string Convert() => session.Run("GeotechConvertLocations", xml);

        [Fact]
        public void CheckReportsABoreholeWithNoLocationAndMixedAlignments()
        {
            BoreHole lost = Bore("B-9", "", "", "", "", "");
            lost.Alignment = "";
            Write(Bore("B-1", "12+00", "-25", "100", "", ""), lost);
            string printed = session.Run("GeotechCheckLocations", xml);
            Assert.Contains("B-9: No northing/easting data provided", printed);
            Assert.Contains("B-9: Incomplete Alignment/Station/Offset data: Alignment: Not provided Station: Not provided Offset: Not provided", printed);
            Assert.DoesNotContain("B-1:", printed);
            Assert.Contains("[Alignment Warning] Mixed alignment data!", printed);
        }

        [Fact]
        public void ConvertFillsGridAndLatLongFromStationOffsetAndRefusesAnotherZone()
        {
            BoreHole other = Bore("N-1", "13+00", "10", "", "", "");
            other.Location.StatePlaneZone = "None";
            Write(Bore("B-1", "12+00", "-25", "100", "", ""), other);
            Assert.Contains("N-1: Outside bounds of FL83-EF", Convert());
            BoreHolesXmlData data = Read();
            Assert.Equal(2410200, double.Parse(data.BoreHoles[0].Location.Easting), 6);
            Assert.Equal(610025, double.Parse(data.BoreHoles[0].Location.Northing), 6);
            Assert.Equal(28.5 + 25 * 0.3048006096 / 6378137 * 180 / System.Math.PI, double.Parse(data.BoreHoles[0].Location.Latitude), 9);
            Assert.Equal("", data.BoreHoles[1].Location.Easting);

            // back from lat/long alone: the grid point and the station and offset on CL-1
            data.BoreHoles[0].Location.Easting = data.BoreHoles[0].Location.Northing = data.BoreHoles[0].Station = "";
            data.BoreHoles.RemoveAt(1);
            using (var writer = new StreamWriter(xml)) new XmlSerializer(typeof(BoreHolesXmlData)).Serialize(writer, data);
            Assert.Contains("Every borehole converted.", Convert());
            BoreHole back = Read().BoreHoles[0];
            Assert.Equal(2410200, double.Parse(back.Location.Easting), 6);
            Assert.Equal(1200, double.Parse(back.Station), 6);
            Assert.Equal(-25, double.Parse(back.Offset), 6);
        }

        [Fact]
        public void ConvertReportsAGridPointsAlignmentNotInTheDrawingOrBeyondItsEndsAndGoesOn()
        {
            BoreHole grid = Bore("G-1", "", "", "100", "", "");
            grid.Alignment = "CL-9";
            grid.Location.Easting = "2410200";
            grid.Location.Northing = "610025";
            grid.Location.StatePlaneZone = "FL83-EF";
            BoreHole before = Bore("G-2", "", "", "100", "", "");
            before.Location.Easting = "2409900";
            before.Location.Northing = "610025";
            before.Location.StatePlaneZone = "FL83-EF";
            Write(grid, before, Bore("B-1", "12+00", "-25", "100", "", ""));
            string printed = Convert();
            Assert.Contains("G-1: No alignment found named CL-9", printed);
            Assert.Contains("G-2: Outside bounds of CL-1", printed);
            BoreHolesXmlData data = Read();
            Assert.Equal(28.5 + 25 * 0.3048006096 / 6378137 * 180 / System.Math.PI, double.Parse(data.BoreHoles[0].Location.Latitude), 9);
            Assert.Equal(2410200, double.Parse(data.BoreHoles[2].Location.Easting), 6);
        }

        [Fact]
        public void Place2DInsertsTheTypesBlockWithItsPropertySetAndLabel()
        {
            Write(Bore("B-1", "12+00", "-25", "100", "", "", 5, 3));
            Convert();
            string printed = session.Run("GeotechPlace2D", xml, "10", "LIST", "ALL", "");
            Assert.Contains("2 object(s) placed.", printed);
            Assert.Contains("BlockReference handle=", printed);
            Assert.Contains("layer=Core block=SPT_Bore position=2410200,610025,0 scale=10,10,10", printed);
            Assert.Contains("key=BoreHole definition=BoreHole", printed);
            Assert.Contains("value id=3 8", printed); // total depth
            Assert.Contains("text=B-1 position=2410201,610026,0", printed);
        }

        [Fact]
        public void Place3DStacksStrataPutsWaterAtItsDepthSkipsGneAndGroups()
        {
            Write(Bore("B-1", "12+00", "-25", "100", "GNE", "4.5", 5, 3));
            Convert();
            string printed = session.Run("GeotechPlace3D", xml, "", "LIST", "ALL", "");
            Assert.Contains("4 object(s) placed and grouped.", printed);
            Assert.Contains("center=2410200,610025,97.5 height=5", printed);
            Assert.Contains("center=2410200,610025,93.5 height=3", printed);
            Assert.Contains("block=Water24hr position=2410200,610025,95.5", printed);
            Assert.DoesNotContain("block=Water0hr", printed);
            Assert.Contains("value id=4 95.5", printed);
            Assert.Contains("value id=5 24hr - Elevation", printed);
            using (Transaction tr = session.Document.TransactionManager.StartTransaction())
            {
                var groups = (DBDictionary)tr.GetObject(session.Document.Database.GroupDictionaryId, OpenMode.ForRead);
                var group = (Group)tr.GetObject(groups.Cast<DBDictionaryEntry>().Last().Value, OpenMode.ForRead);
                Assert.Equal(4, group.NumEntities);
            }
        }

        [Fact]
        public void Place3DOnASurfaceTakesItsElevation()
        {
            Write(Bore("B-1", "12+00", "-25", "", "", "1", 2));
            Convert();
            string printed = session.Run("GeotechPlace3D", xml, "EG", "LIST", "ALL", "");
            // EG at 2410200,610025 lies in the triangle 2409900,609800,100 2411200,610400,104 2409900,610400,101
            double top = 100 + 3.0 * 300 / 1300 + 225.0 / 600;
            Assert.Contains("DBPoint handle=", printed);
            Assert.Contains("position=2410200,610025," + top.ToString("R", System.Globalization.CultureInfo.InvariantCulture), printed);
        }

        [Fact]
        public void SampleLinesCrossTheAlignmentAtEachBoreholeInANewGroup()
        {
            Write(Bore("B-1", "12+00", "-25", "100", "", ""), Bore("B-2", "14+50", "30", "100", "", ""));
            Convert();
            session.Run("GeotechSampleLines", xml, "20", "30", "EG");
            string printed = session.Run("GeotechSampleLines", xml, "20", "30", "EG", "LIST", "ALL", "");
            Assert.Contains("name=Geotech CL-1-1", printed);
            Assert.Contains("name=Geotech CL-1-2", printed);
            Assert.Contains("name=Borehole CL-11 group=", printed);
            Assert.Contains("station=1450", printed);
            Assert.Contains("vertex at=2410200,610020", printed);
            Assert.Contains("vertex at=2410200,609970", printed);
            Assert.Contains("source surface=A1 sampled=true", printed);
        }
    }
}
