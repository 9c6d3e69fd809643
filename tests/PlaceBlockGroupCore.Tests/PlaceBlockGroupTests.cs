using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Host;
using PlaceBlockGroupCore.Properties;
using Xunit;

namespace PlaceBlockGroupCore.Tests
{
    // One class: the host session (documents, commands) and the settings are one per process, as in AutoCAD.
    public class PlaceBlockGroupTests
    {
        private static readonly string Folder = Path.Combine(Session.RepositoryRoot, "tests", "PlaceBlockGroupCore.Tests");

        private static Session Start()
        {
            Environment.SetEnvironmentVariable("PELTELIN2027.C3D.LOCAL", Path.Combine(Folder, "statekit"));
            Settings.Default.Reset();
            Settings.Default.userPayItemDatabaseLocation = Path.Combine(Folder, "pid.xml");
            PayItemDBUtility.PID = null;
            PaletteButtons.Cells.Clear();
            var session = new Session();
            session.Load(typeof(ApplicationStartup).Assembly);
            session.Load(typeof(PaletteButtons).Assembly);
            session.Open(Path.Combine(Folder, "road.xml"));
            return session;
        }

        private static string[] Positions(string list) =>
            Regex.Matches(list, @"block=(\w+) position=([-\d.,E]+) rotation=([-\d.E]+)").Cast<Match>()
                .Select(m => m.Groups[1].Value + "@" + string.Join(",", m.Groups[2].Value.Split(',').Take(2).Select(v => Math.Round(double.Parse(v), 3)))
                    + " r" + Math.Round(double.Parse(m.Groups[3].Value) * 180 / Math.PI, 1)).ToArray();

        private static string Place(Session session, string style, string angleType = "Perpendicular", string side = "30,-5")
        {
            Settings.Default.userSpacingStyle = style;
            Settings.Default.userAngleType = angleType;
            session.Run("PBGCELL", "Center", "0700-1-11", "SINGLE POST SIGN", "PBGPATH", "1F", "PBGPLACE", side);
            return session.Run("LIST", "ALL", "");
        }

        [Fact]
        public void BothCommandsRunUpToThePaletteWhichNeedsWpf()
        {
            Session session = Start();
            Assert.Contains("WindowsFormsIntegration", session.Run("PlaceBlockGroup"));
            Assert.Contains("WindowsFormsIntegration", session.Run("PBGRECOVER"));
        }

        [Fact]
        public void ConfiguredDatabaseLocationsAreTheOnesRead()
        {
            Start();
            var startup = new ApplicationStartup();
            startup.ConfigurePayItemDatabaseLocation(Path.Combine(Folder, "pid.xml"));
            startup.ConfigureAECMergeDatabaseLocation(Path.Combine(Folder, "statekit", "Data", "Pay Item Data", "AECMERGE.XML"));
            Environment.SetEnvironmentVariable("PELTELIN2027.C3D.LOCAL", Folder);

            Assert.Equal(Path.Combine(Folder, "pid.xml"), PayItemDBUtility.GetPIDDatabaseLocation());
            Program.aecdb = PayItemDBUtility.InitializeAECMergeDatabase();
            Assert.Equal("AS", PayItemDBUtility.GetUnitOfMeasureFromAECMerge("0700-1-11"));
            Assert.Equal("EA", PayItemDBUtility.GetUnitOfMeasureFromAECMerge("9999"));

            startup.ConfigureAECMergeDatabaseLocation(Path.Combine(Folder, "missing.xml"));
            Assert.Null(PayItemDBUtility.InitializeAECMergeDatabase());
        }

        [Fact]
        public void PayItemsFromEntityManagerOpenThePaletteOnlyWhenOneIsWellFormed()
        {
            Session session = Start();
            var startup = new ApplicationStartup();
            Assert.Equal("", session.Run().Trim());
            Exception none = Record.Exception(() => startup.LoadMainPlaceBlockGroupWithPayItem(new System.Collections.Generic.List<string> { "0700-1-11 no separator" }));
            Assert.Null(none);
            Exception opened = Record.Exception(() => startup.LoadMainPlaceBlockGroupWithPayItem(new System.Collections.Generic.List<string> { "0700-1-11; SINGLE POST SIGN" }));
            Assert.Contains("WindowsFormsIntegration", opened?.ToString() ?? "");
        }

        [Fact]
        public void IncrementPlacesTheBlockEverySpacingWithItsPayItemXData()
        {
            Session session = Start();
            Settings.Default.userSpacing = 25;
            Settings.Default.userCenterField = "STOP";

            string list = Place(session, "Increment");

            Assert.Equal(new[] { "SIGNPOST@0,0 r-180", "SIGNPOST@25,0 r-180", "SIGNPOST@50,0 r-180", "SIGNPOST@60,15 r-90", "SIGNPOST@60,40 r-90" }, Positions(list));
            Assert.Contains("layer=SIGNS block=SIGNPOST position=25,0,0", list);
            Assert.Contains("scale=2,2,2", list);
            Assert.Contains("value code=1000 PayItem=0700-1-11", list);
            Assert.Contains("value code=1000 SourceEntityHandle=1F", list);
            Assert.Contains("xdata app=AeccUiQTOEntityPayItemData", list);
            Assert.Contains("STOP", list);
        }
    
        // Path 0,0 -> 60,0 -> 60,40 (100 long), spacing 30, begin buffer 10, angle 30 degrees, side picked to the right.
        [Theory]
        [InlineData("Even", "Perpendicular", "SIGNPOST@5,0 r-180 | SIGNPOST@35,0 r-180 | SIGNPOST@60,5 r-90 | SIGNPOST@60,35 r-90")]
        [InlineData("Max Spacing", "Perpendicular", "SIGNPOST@10,0 r-180 | SIGNPOST@40,0 r-180 | SIGNPOST@60,10 r-90")]
        [InlineData("Once", "Perpendicular", "SIGNPOST@30,0 r-180")]
        [InlineData("End Points", "Perpendicular", "SIGNPOST@0,0 r-180 | SIGNPOST@60,40 r-90")]
        [InlineData("Each Vertex", "Perpendicular", "SIGNPOST@0,0 r-180 | SIGNPOST@60,0 r-180 | SIGNPOST@60,40 r-90")]
        [InlineData("End Points", "Absolute", "SIGNPOST@0,0 r30 | SIGNPOST@60,40 r30")]
        [InlineData("End Points", "Relative", "SIGNPOST@0,0 r-60 | SIGNPOST@60,40 r30")]
        public void EachSpacingStyleAndAngleTypePlacesWhereItShould(string style, string angle, string expected)
        {
            Session session = Start();
            Settings.Default.userSpacing = 30;
            Settings.Default.userAngle = 30;
            Settings.Default.userBeginBuffer = 10;
            string list = Place(session, style, angle);
            Assert.Equal(expected, string.Join(" | ", Positions(list)));
        }
    }
}
