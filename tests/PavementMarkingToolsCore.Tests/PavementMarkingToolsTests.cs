using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Host;
using PavementMarkingToolsCore.Drawing;
using PavementMarkingToolsCore.Properties;
using Xunit;

namespace PavementMarkingToolsCore.Tests
{
    // One class: the host session (documents, commands) and the settings are one per process, as in AutoCAD.
    public class PavementMarkingToolsTests
    {
        private static readonly string Folder = Path.Combine(Session.RepositoryRoot, "tests", "PavementMarkingToolsCore.Tests");

        private static Session Start()
        {
            Environment.SetEnvironmentVariable("PELTELIN2027.C3D.LOCAL", Path.Combine(Folder, "statekit"));
            Settings.Default.Reset();
            Program.Stripe00 = Program.Stripe01 = Program.iStripe = null;
            PaletteButtons.StripingForm = null;
            PaletteButtons.BikeLaneForm = null;
            var session = new Session();
            session.Load(typeof(ApplicationStartup).Assembly);
            session.Load(typeof(PaletteButtons).Assembly);
            // no saved pay item histories, as on a fresh install (Initialize, which reads them, runs once a process)
            Directory.Delete(new AppSettings().NewDirectory(), true);
            Program.InitSettings();
            session.Open(Path.Combine(Folder, "lanes.xml"));
            session.Run("PMTPID", Path.Combine(Folder, "pid.xml"));
            return session;
        }

        /// <summary>The vertices of the listed polylines on a layer, one string each ("x,y x,y").</summary>
        private static string[] Polylines(string list, string layer) =>
            Regex.Split(list, @"\n  (?=\w)").Where(e => e.StartsWith("Polyline") && Regex.IsMatch(e, "layer=" + layer + "[ \n]"))
                .Select(e => string.Join(" ", Regex.Matches(e, @"vertex at=([-\d.E]+),([-\d.E]+)").Cast<Match>()
                    .Select(m => Math.Round(double.Parse(m.Groups[1].Value), 3) + "," + Math.Round(double.Parse(m.Groups[2].Value), 3))))
                .ToArray();

        [Fact]
        public void StartUpLogsAndTheCommandRunsUpToThePaletteWhichNeedsWpf()
        {
            Session session = Start();
            string log = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Renvoto", "Logs", "FDOTPMTC3D.LOG");
            Assert.Contains("WindowsFormsIntegration", session.Run("PavementMarkingTool"));
            Assert.Contains("PELTELIN PAVEMENT MARKING TOOL STARTED", File.ReadAllText(log));
            Assert.DoesNotContain("Exception", session.Run("TestOpenPBG"));
        }

        [Fact]
        public void EntityManagersEntryWithAPayItemRunsUpToThePaletteToo()
        {
            Session session = Start();
            // as 014's ExternalApplicationLauncher calls it: by reflection on a new ApplicationStartup
            Type startup = typeof(ApplicationStartup).Assembly.GetType("PavementMarkingToolsCore.ApplicationStartup");
            var error = Assert.Throws<System.Reflection.TargetInvocationException>(() =>
                startup.GetMethod("LoadMainPavementMarkingToolWithPayItem").Invoke(Activator.CreateInstance(startup), new object[] { "0711-11-125" }));
            Assert.Contains("WindowsFormsIntegration", error.InnerException.Message);
            // the palette's striping form, made with that pay item as FormLoader makes it, draws stripe 00 with it
            PayItemDBUtility.PID = new Common.PayitemDatabase();
            PaletteButtons.StripingForm = PaletteButtons.Form<StripingControl>("0711-11-125");
            session.Run("PMTSTRIPING", "1C", "10,50", "30,50");
            Assert.Contains("PayItem=0711-11-125", session.Run("LIST", "ALL", ""));
        }

        [Fact]
        public void FreeformArcDrawsTheArcAndEachEnabledStripeBesideIt()
        {
            Session session = Start();
            Settings.Default.userStripe01 = true;
            Settings.Default.userStripeSpacing01 = 2;
            session.Run("FFARC", "0,200", "10,210", "20,200", "");
            string list = session.Run("LIST", "ALL", "");
            // a clockwise half circle: bulge -1; stripe 01 at -2 makes the smaller arc, inside it
            Assert.Equal(new[] { "0,200 20,200", "2,200 18,200" }, Polylines(list, "0").Skip(3).ToArray());
            Assert.Equal(2, Regex.Matches(list, @"bulge=-0\.9999").Count);
        }

        [Fact]
        public void FreeformArcAsksAgainForAnEndPointThatMakesNoArcAndKeepsTheArcsBefore()
        {
            Session session = Start();
            // 40,180 lies on the line through 20,200 and 30,190: no arc, so the end point is asked for again
            session.Run("FFARC", "0,200", "10,210", "20,200", "30,190", "40,180", "40,200", "");
            Assert.Contains("0,200 20,200 40,200", Polylines(session.Run("LIST", "ALL", ""), "0"));
        }

        [Fact]
        public void StripingDrawsEachStripeAtItsSpacingWithItsPayItemXData()
        {
            Session session = Start();
            Settings.Default.userStripe01 = true;
            Settings.Default.userStripeSpacing01 = 2;
            Settings.Default.userStripingMethod = "Entity Points";
            session.Run("PMTPAYITEM", "00", "0711-11-125", "Stripe,Solid,White,Solid,6 IN",
                "PMTPAYITEM", "01", "0711-11-141", "Stripe,Skip,White,Skip,6 IN", "PMTSTRIPING", "1C", "10,50", "30,50");
            string list = session.Run("LIST", "ALL", "");
            // centre justification: stripe 00 at (4 + 4 + 2) / 2 = 5 to the right, stripe 01 two back
            Assert.Equal(new[] { "10,45 30,45" }, Polylines(list, "PM-WHITE"));
            Assert.Equal(new[] { "10,47 30,47" }, Polylines(list, "PM-WHITE-10-30"));
            Assert.Contains("PayItem=0711-11-141\n", list.Replace("value code=1000 ", "").Replace("      ", ""));
            Assert.Matches(@"Side=stripe01\s+value code=1000 TotalLength=20.0000\s+value code=1000 SkipLength=30\s+value code=1000 StripeLength=10", list);
            Assert.Contains("UnitOfMeasure=GM", list);
        }

        [Fact]
        public void AStripeRowDrawsItsLastChosenPayItemAndItsMatchReadsAStripesBack()
        {
            Session session = Start();
            Settings.Default.userStripingMethod = "Entity Points";
            session.Run("PMTPAYITEM", "00", "0711-11-141", "Stripe,Skip,White,Skip,6 IN",
                "PMTPAYITEM", "00", "0711-11-125", "Stripe,Solid,White,Solid,6 IN", "PMTSTRIPING", "1C", "10,50", "30,50");
            Assert.Equal(new[] { "10,46 30,46" }, Polylines(session.Run("LIST", "ALL", ""), "PM-WHITE"));
            session.Run("PMTPAYITEM", "00", "0711-11-141", "Stripe,Skip,White,Skip,6 IN", "PMTSTRIPEMATCH", "00", "20,46");
            Assert.Equal("0711-11-125", ((PavementMarking)PaletteButtons.StripingForm.ComboBoxStripe00.SelectedItem).Id);
        }

        [Theory]
        [InlineData("Alignment", "2A\n20,300\n60,300", "20,296 60,296", "AlignmentName=CL")]
        [InlineData("Freeform Line", "0,400\n10,400\n10,420\n", "0,396 14,396 14,420", "AlignmentName=\n")]
        public void StripingByAlignmentOrFreeformLineFollowsThePickedPath(string method, string picks, string expected, string alignment)
        {
            Session session = Start();
            Settings.Default.userStripingMethod = method;
            session.Run(new[] { "PMTPAYITEM", "00", "0711-11-125", "Stripe,Solid,White,Solid,6 IN", "PMTSTRIPING" }.Concat(picks.Split('\n')).ToArray());
            string list = session.Run("LIST", "ALL", "");
            Assert.Equal(new[] { expected }, Polylines(list, "PM-WHITE"));
            Assert.Contains(alignment, list);
        }

        [Fact]
        public void DivergeDrawsAChevronEverySpacingAlongTheCentreLine()
        {
            Session session = Start();
            Settings.Default.userDivergeSpacing = 20;
            session.Run("PMTPAYITEM", "chevron", "0711-11-170", "Chevron,Diagonal,White,Solid,18 IN", "PMTDIVERGE", "1A", "1B", "0,0", "100,0");
            string list = session.Run("LIST", "ALL", "");
            Assert.Equal(new[] { "80,5 75,0", "80,5 75,10", "60,5 55,0", "60,5 55,10", "40,5 35,0", "40,5 35,10", "20,5 15,0", "20,5 15,10" },
                Polylines(list, "PM-CHEVRON"));
            Assert.Equal(8, Regex.Matches(list, @"TotalLength=7\.0711").Count);
            Assert.Equal(8, Regex.Matches(list, @"key=Diverge\s+value code=1000 20\s").Count);
        }

        [Fact]
        public void DivergeBetweenPointsInsideTheEdgeCoversOnlyThatSpan()
        {
            Session session = Start();
            Settings.Default.userDivergeSpacing = 20;
            Settings.Default.userDivergeType = "Merge";
            session.Run("PMTPAYITEM", "chevron", "0711-11-170", "Chevron,Diagonal,White,Solid,18 IN", "PMTDIVERGE", "1A", "1B", "20,0", "90,0");
            // the centre line runs from 90 back to 20: stations 20, 40, 60 along it; merge legs at 135 degrees point back
            Assert.Equal(new[] { "70,5 75,0", "70,5 75,10", "50,5 55,0", "50,5 55,10", "30,5 35,0", "30,5 35,10" },
                Polylines(session.Run("LIST", "ALL", ""), "PM-CHEVRON"));
        }

        [Fact]
        public void SeparationAndChevronsWithTheEndPickedBeforeTheStartCoverThatSpan()
        {
            Session session = Start();
            Settings.Default.userSeparationSpacing = 25;
            Settings.Default.userDivergeSpacing = 20;
            session.Run("PMTPAYITEM", "separation", "0711-11-170", "Chevron,Diagonal,White,Solid,18 IN",
                "PMTSEPARATION", "1A", "1B", "90,0", "20,0", "PMTDIVERGE", "1A", "1B", "90,0", "20,0");
            // the centre line runs from 20 to 90: separation stripes at 25 and 50 along it, chevrons at 20, 40 and 60
            Assert.Equal(new[] { "40,0 50,10", "65,0 75,10", "40,5 35,0", "40,5 35,10", "60,5 55,0", "60,5 55,10", "80,5 75,0", "80,5 75,10" },
                Polylines(session.Run("LIST", "ALL", ""), "PM-CHEVRON"));
        }

        [Fact]
        public void SeparationDrawsAStripeAcrossAtItsAngleAndItsMatchRecord()
        {
            Session session = Start();
            Settings.Default.userSeparationSpacing = 25;
            Settings.Default.userSeparationAngle = 45;
            Settings.Default.userSeparationType = "Diagonal";
            session.Run("PMTPAYITEM", "separation", "0711-11-170", "Chevron,Diagonal,White,Solid,18 IN", "PMTSEPARATION", "1A", "1B", "0,0", "100,0");
            string list = session.Run("LIST", "ALL", "");
            // the centre line runs from x=100 back to 0: stations at 75, 50, 25 from its start
            Assert.Equal(new[] { "20,0 30,10", "45,0 55,10", "70,0 80,10" }, Polylines(list, "PM-CHEVRON").OrderBy(s => s).ToArray());
            Assert.Equal(3, Regex.Matches(list, @"key=Separation\s+value code=1000 25\s+value code=1000 45\s+value code=1000 Diagonal\s").Count);
        }

        [Fact]
        public void AStripesXDataReadsBackAsThePavementMarkingItWasDrawnWith()
        {
            Session session = Start();
            Settings.Default.userStripingMethod = "Entity Points";
            session.Run("PMTPAYITEM", "00", "0711-11-141", "Stripe,Skip,White,Skip,6 IN", "PMTSTRIPING", "1C", "0,50", "40,50");
            string handle = Regex.Match(session.Run("LIST", "ALL", ""), @"Polyline handle=(\w+) layer=PM-WHITE-10-30").Groups[1].Value;
            var db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;
            var entity = new PavmentMarkingEntity(db.GetObjectId(false, new Autodesk.AutoCAD.DatabaseServices.Handle(Convert.ToInt64(handle, 16)), 0));
            Assert.Equal(new[] { "0711-11-141", "PM-WHITE-10-30", "GM", "stripe00", "40.0000", "30", "10" },
                new[] { entity.PayItem, entity.Layer, entity.UnitOfMeasure, entity.Side, entity.TotalLength, entity.SkipLength, entity.StripeLength });
        }

        [Fact]
        public void DynamicPlacementTakesBothPointsFromTheJigSnappedToTheFirstEdge()
        {
            Session session = Start();
            Settings.Default.userSeparationSpacing = 25;
            Settings.Default.userSeparationMode = "Dynamic Placement";
            string run = session.Run("PMTPAYITEM", "separation", "0711-11-170", "Chevron,Diagonal,White,Solid,18 IN",
                "PMTSEPARATION", "1A", "1B", "10,3", "10,3", "90,-2");
            Assert.Contains("The start and end points must be different.", run);
            // from 10 to 90 along the first edge, stations 25, 50 and 75 along the centre line (from its start at 10)
            Assert.Equal(new[] { "30,0 40,10", "55,0 65,10", "80,0 90,10" }, Polylines(session.Run("LIST", "ALL", ""), "PM-CHEVRON"));
        }

        [Fact]
        public void TheBikeLaneFormIsBoundToTheSettingsItsPlacementReadsAndDrawsTheTypesItOffers()
        {
            XNamespace x = "http://schemas.microsoft.com/winfx/2006/xaml";
            var controls = XDocument.Load(Path.Combine(Session.RepositoryRoot, "055_PavementMarkingToolsCore", "src", "PavementMarkingToolsCore", "GreenBikeLane.xaml"))
                .Descendants().Where(e => e.Attribute(x + "Name") != null).ToDictionary(e => (string)e.Attribute(x + "Name"));
            foreach (var binding in PaletteButtons.BikeLaneBindings)
                Assert.Contains("Path=" + binding.Value + "}", (string)(controls[binding.Key].Attribute("Text") ?? controls[binding.Key].Attribute("IsChecked")));
            string[] types = controls["TypeComboBox"].Elements().Select(e => (string)e.Attribute("Content")).ToArray();

            Session session = Start();
            // the form as it opens (By FreeForm Line, Solid, 4' 0", Left): one green band left of the picked line
            session.Run("PMTPAYITEM", "bikelane", "0711-11-250", "Bike Lane,Solid,Green", "PMTBIKELANE", "0,600", "20,600");
            Settings.Default.userBikeLaneType = types[1];
            Settings.Default.userBikeLaneWidth = "6' 0\"";
            session.Run("PMTBIKELANE", "0,700", "20,700");
            string list = session.Run("LIST", "ALL", "");
            // Skip(2-4), 6 ft: 2 ft of green every 6 ft, 6 - 2 ft 2 in wide, between white strips
            Assert.Equal(new[] { "12,697.5 12,701.333 14,701.333 14,697.5", "6,697.5 6,701.333 8,701.333 8,697.5",
                "0,697.5 0,701.333 2,701.333 2,697.5", "0,604 0,600 20,600 20,604" }, Polylines(list, "PM-GREEN"));
            Assert.Matches(@"Hatch handle=\w+ layer=PM-GREEN color=3 pattern=SOLID", list);
            Assert.Matches(@"key=PayItem\s+value code=1000 Bike Lane,Solid,Green", list);
        }

        [Fact]
        public void ASkipBikeLaneByElementBordersAndGroupsEachGreenPieceWithItsWhiteBands()
        {
            Session session = Start();
            Settings.Default.userBikeLaneMode = "By Element";
            Settings.Default.userBikeLaneType = "Skip(2-4)";
            Settings.Default.userBikeLaneWidth = "6' 0\"";
            Settings.Default.userBikeLaneGroupCheckBox = true;
            session.Run("PMTPAYITEM", "bikelane", "0711-11-250", "Bike Lane,Solid,Green", "PMTBIKELANE", "1C");
            string list = session.Run("LIST", "ALL", "");
            // across the 6 ft lane from y 47: white 0.5, green 6 - 2 ft 2 in, white 0.5, an 8 in gap, white 0.5
            Assert.Equal(new[] { "0,47 0,47.5 2,47.5 2,47", "0,51.333 0,51.833 2,51.833 2,51.333", "0,52.5 0,53 2,53 2,52.5" },
                Polylines(list, "0").Where(p => p.StartsWith("0,") && p.Split(' ').Length == 4).OrderBy(p => p).ToArray());
            Assert.Contains("0,47.5 0,51.333 2,51.333 2,47.5", Polylines(list, "PM-GREEN"));
            // each of the 7 pieces' groups: the green band, the three white bands and their hatches
            var db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;
            using (var tr = db.TransactionManager.StartTransaction())
                Assert.Equal(Enumerable.Repeat(8, 7), ((Autodesk.AutoCAD.DatabaseServices.DBDictionary)tr.GetObject(db.GroupDictionaryId, 0))
                    .Select(g => ((Autodesk.AutoCAD.DatabaseServices.Group)tr.GetObject(g.Value, 0)).NumEntities));
        }

        [Fact]
        public void APlainBikeLaneStationIsSavedAsTheSameStationInPlusForm()
        {
            // the stations are drawn from the typed number, and the saved text is read back the same way on the next draw
            Assert.True(GreenBikeLaneSelectAlignmentForStations.TryNormalize("1234.5", out string saved));
            Assert.Equal("12+34.5", saved);
        }

        [Theory]
        [InlineData("Inside", "4 2")]
        [InlineData("Center", "5 3")]
        [InlineData("Outside", "6 4")]
        public void StripesLieOnTheJustifiedSideOfTheFirstSpacing(string justification, string offsets)
        {
            Settings.Default.Reset();
            Settings.Default.userJustification = justification;
            Settings.Default.userStripe01 = true;
            Settings.Default.userStripeSpacing01 = 2;
            var striping = new DrawStriping(null, 0, default, null, null, null, null, false);
            Assert.Equal(offsets, string.Join(" ", striping.Offsets()));
        }

        [Theory]
        [InlineData("PM-WHITE", 0, 0)]
        [InlineData("PM-WHITE-10-30", 10, 30)]
        [InlineData("PM-2.5-7.5", 2.5, 7.5)]
        public void StripeAndSkipLengthsComeFromTheLayerName(string layer, double stripe, double skip)
        {
            var payItem = new Common.PayItem { attributes = new Common.Attributes { Id = "1", Layer = layer, Description = "Stripe,Skip,White,Skip,6 IN" } };
            var marking = new PavementMarking(payItem);
            Assert.Equal(stripe, marking.StripeLength);
            Assert.Equal(skip, marking.SkipLength);
        }
    }
}
