using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.DatabaseServices;
using BelneVel.Properties;
using Host;
using Xunit;

namespace BelneVel.Tests
{
    // One class: the host session (documents, commands) and the settings are one per process, as in AutoCAD.
    public class SignsTests
    {
        private static readonly string Folder = Path.Combine(Session.RepositoryRoot, "tests", "BelneVel.Tests");
        private static readonly string Blocks = Path.Combine(Folder, "statekit", "Data", "Blocks") + Path.DirectorySeparatorChar;

        private static Session Start()
        {
            Environment.SetEnvironmentVariable("PELTELIN2027.C3D.LOCAL", Path.Combine(Folder, "statekit"));
            Settings.Default.Reset();
            var session = new Session();
            session.Load(typeof(ApplicationStartup).Assembly);
            session.Load(typeof(PaletteButtons).Assembly);
            session.Open(Path.Combine(Folder, "signs.xml"));
            session.Run("SIGNSPID", Path.Combine(Folder, "pid.xml"), "SIGNSSET", "userPanelBlockFolder", Blocks,
                "SIGNSSET", "userPostBlockLib", Blocks + "PavementMarkings.dwg", "SIGNSSET", "userActiveAlignmentName", "CL", "SIGNSPALETTE");
            return session;
        }

        // The script of README's try: the assembly file's panels at 100,20 and its post at 100,10 (handles 42, 48 and 50).
        private static string Place(Session session) =>
            session.Run("SIGNSOPEN", Path.Combine(Folder, "assembly.xml"), "FDOTDRAWPANELENT", "100,20", "FDOTDRAWPOSTENT", "100,10");

        private static string Record(string list, string handle, string key)
        {
            Match m = Regex.Match(list, "handle=" + handle + " [^\\n]*\\n(?:    [^\\n]*\\n)*?      Xrecord handle=\\w+ key=" + key + "\\n((?:        value[^\\n]*\\n)+)");
            return string.Join("|", Regex.Matches(m.Groups[1].Value, "value code=\\d+ ?([^\\n]*)").Cast<Match>().Select(v => v.Groups[1].Value));
        }

        [Fact]
        public void StartUpMakesTheSignsStateAndTheCommandReadsTheDatabasesUpToThePalette()
        {
            Session session = Start();
            Assert.NotNull(SignsApp.peltelinSigns);
            string run = session.Run("PeltelinSigns");
            Assert.Contains("PresentationCore", run);
            Assert.Equal("SINGLE POST SIGN, F&I, GM, <12 SF", PayItemDBUtility.pid.GetPayItem("700-1-11").attributes.Description);
            Assert.Equal("AS", PayItemDBUtility.GetUnitOfMeasureFromAECMerge("700-1-11"));
        }

        [Fact]
        public void PlacedPanelsAndPostCarryTheirRecordsLaidOutAndTurnedToTheAlignment()
        {
            Session session = Start();
            Assert.Contains("2 panel(s) of SA-001-001 placed.", Place(session));
            string list = session.Run("LIST", "ALL", "");
            Assert.Matches("SA-001-001\\|Conventional\\|Regulatory\\|R1-1\\|Stop\\|30x30\\|Proposed\\|True\\|0\\|0\\|\\d+\\|\\|", Record(list, "42", "Panel"));
            Assert.StartsWith("SA-001-001|Conventional|Regulatory|R2-1|Speed Limit|24x30|Proposed|True|1|0|", Record(list, "48", "Panel"));
            Assert.Matches("SA-001-001\\|SINGLE POST SIGN, F&I, GM, <12 SF\\|Ground\\|Single Post\\|Proposed\\|Single Column\\|F&I\\|\\d+\\|POST\\|700-1-11", Record(list, "50", "Post"));
            Assert.Equal("2A", Record(list, "42", "Alignment"));
            // Centred rows: row 1 under row 0; turned 90 degrees to face the alignment along X, it stands beside it.
            Assert.Contains("block=R1-1 position=126,35,0 rotation=1.5707963267948966", list);
            Assert.Contains("block=R2-1 position=158,35,0 rotation=1.5707963267948966", list);
            Assert.Contains("layer=SIGN-REG block=R1-1", list);
            Assert.Contains("tag=FIELD1 layer=0 text=55", list);
            Assert.Contains("layer=POST block=POST position=100,10,0", list);
        }

        [Fact]
        public void ConnectorJoinsPanelAndPostAndFollowsThem()
        {
            Session session = Start();
            Place(session);
            Assert.Contains("Connected.", session.Run("FDOTCONNECTPANELPOST", "42", "50"));
            Assert.Contains("Line handle=54 layer=0 start=126,35,0 end=100,10,0", session.Run("LIST", "54", ""));
            Assert.Equal("|42||50", Record(session.Run("LIST", "54", ""), "54", "Connector"));
            session.Run("FDOTCONNECTORXDATA", "54", "*Cancel*");
            Assert.Contains("(5,50)", session.Run("FDOTCONNECTORXDATA", "54", "*Cancel*"));
        }

        [Fact]
        public void LabelsShowTheRecordsTextInTheirStylesComponents()
        {
            Session session = Start();
            Place(session);
            session.Run("FDOTCONNECTPANELPOST", "42", "50", "SIGNSSET", "userLabelPanelLayer", "SIGN-LABEL");
            session.Run("FDOTPANELLABEL", "141,30", "130,80", "*Cancel*", "FDOTPOSTLABEL", "101,10", "90,-20", "*Cancel*",
                "FDOTPOSTLABELCOUNT", "141,30", "160,80", "*Cancel*");
            string list = session.Run("LIST", "ALL", "");
            Assert.Contains("layer=SIGN-LABEL location=130,80,0 style=58 L1=R1-1 L2=30x30 L3=PROPOSED", list);
            Assert.Contains("location=90,-20,0 style=60 L1=SINGLE POST SIGN, F&I, GM, <12 SF L2=STA. 11+00.00 L3=PROPOSED", list);
            Assert.Contains("location=160,80,0 style=68 L1=1 EA", list);
            Assert.Equal("42", Record(list, "5D", "Sign"));
            Assert.Equal("SA-001-001", Record(list, "6B", "PostLabelCount"));
        }

        [Fact]
        public void RightClickMenuConnectsEveryPanelAndLabelsThePost()
        {
            Session session = Start();
            Place(session);
            Settings.Default.userLabelWarning = false;
            string menu = session.Run("CONTEXTMENU", "48", "", "PELTELIN Signs|Connect");
            Assert.Contains("PELTELIN Signs|Highlight", menu);
            Assert.Equal(2, Regex.Matches(session.Run("LIST", "ALL", ""), "key=Connector").Count);
            session.Run("CONTEXTMENU", "50", "", "PELTELIN Signs|Label", "80,0", "*Cancel*");
            string list = session.Run("LIST", "ALL", "");
            Assert.Contains("location=80,0,0", list);
            Assert.Contains("L2=STA. 11+00.00", list);
        }

        [Fact]
        public void GroupTakesThePanelsAndTheirLabelsAndUngroupRemovesItOnce()
        {
            Session session = Start();
            Place(session);
            session.Run("FDOTPANELLABEL", "141,30", "130,80", "*Cancel*");
            Assert.Contains("Group SA-001-001: 3 object(s).", session.Run("FDOTGROUPLABEL", "42"));
            Assert.Contains("Group SA-001-001 removed.", session.Run("FDOTUNGROUPLABEL", "48"));
            Assert.Contains("No group SA-001-001.", session.Run("FDOTUNGROUPLABEL", "48"));
        }

        [Fact]
        public void WithoutAnAlignmentThePostTakesTheAngleGivenAndUpdateAlignmentTurnsItToTheAlignment()
        {
            Session session = Start();
            session.Run("SIGNSSET", "userActiveAlignmentName", "", "SIGNSOPEN", Path.Combine(Folder, "assembly.xml"), "FDOTDRAWPOSTENT", "100,10", "30");
            Assert.Contains("block=POST position=100,10,0 rotation=0.5235987755982", session.Run("LIST", "ALL", ""));
            session.Run("SIGNSSET", "userActiveAlignmentName", "CL");
            Assert.Contains("follows alignment CL", session.Run("FDOTUPDATEALIGNMENT", "101,10"));
            string list = session.Run("LIST", "ALL", "");
            Assert.DoesNotContain("rotation=0.5235987755982", list);
            Assert.Equal("2A", Record(list, Regex.Match(list, "handle=(\\w+) layer=POST").Groups[1].Value, "Alignment"));
        }

        [Fact]
        public void ValidateBlocksAsksFirstAndWritesNoReportWhenNotConfirmed()
        {
            Session session = Start();
            File.Delete(Program.BlockLogFilePath);
            Assert.Contains("[Block Validation] Block validation will take about 30 seconds", session.Run("SIGNSVALIDATE"));
            Assert.False(File.Exists(Program.BlockLogFilePath));
        }

        [Fact]
        public void PostCellNamesOfTheSettingsAreReadFromThePostLibrary()
        {
            Start();
            Program.EnsureDefaultSettingsFile();
            Assert.True(CheckCellFolderPaths.GetPostCellNamesFromXml(out var names));
            Assert.Equal(new[] { "POST" }, names);
        }

        [Fact]
        public void XDataCommandsPrintTheRecordsValues()
        {
            Session session = Start();
            Place(session);
            Assert.Contains("(1,R1-1)", session.Run("FDOTPANELXDATA", "42", "*Cancel*"));
            Assert.Contains("(1,700-1-11)", session.Run("FDOTPOSTXDATA", "50", "*Cancel*"));
        }

        [Fact]
        public void ActivatingALegacyDrawingUpgradesItsSignDataAndImportsTheAssembly()
        {
            Session session = Start();
            session.Open(Path.Combine(Folder, "legacy.xml"));
            // The activation imports the upgraded assembly; what it changes in the drawing is undone, as its transaction
            // ends at the palette, which isn't there. The start upgrades it for good.
            Assert.Contains(PeltelinSigns.Assemblies, a => a.Name == "SA-OLD");
            session.Run("SIGNSPALETTE");
            string list = session.Run("LIST", "ALL", "");
            Assert.Matches("SA-OLD\\|Conventional\\|Regulatory\\|R1-1\\|Stop\\|30x30\\|Proposed\\|true\\|0\\|0\\|\\d+\\|\\|", Record(list, "30", "Panel"));
            Assert.Equal("SA-OLD|700-1-11|Ground|Single Post|Proposed|Single Column|F&I|0", Record(list, "31", "Post"));
            Assert.DoesNotContain("peltelin.signs", list);
            SignAssembly assembly = PeltelinSigns.Assemblies.Single(a => a.Name == "SA-OLD");
            Assert.Equal("R1-1", assembly.Panels.Single().PanelName);
            Assert.Equal("Panel and Post", assembly.Structure);
        }

        [Fact]
        public void ALegacyPanelOfThe2017LayoutGetsItsRecord()
        {
            Session session = Start();
            session.Open(Path.Combine(Folder, "legacy.xml"));
            session.Run("SIGNSPALETTE");
            Assert.Matches("SA-2017\\|Conventional\\|Regulatory\\|R1-1\\|Stop\\|30x30\\|Proposed\\|true\\|0\\|0\\|\\d+\\|\\|",
                Record(session.Run("LIST", "ALL", ""), "32", "Panel"));
        }

        [Fact]
        public void ZoomFramesTheAssemblyScaledByTheSettingAndHighlightsIt()
        {
            Session session = Start();
            Place(session);
            Settings.Default.userZoom = 2;
            ZoomAndHighlight.ZoomAndHighlightAssembly("SA-001-001");
            ViewTableRecord view = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView();
            // Panels from x 111 to 173 and y 20 to 50, the post down to y 9.
            Assert.Equal(2 * (173 - 99), view.Width, 6);
            Assert.Equal(2 * (50 - 9), view.Height, 6);
            Assert.Equal(136, view.CenterPoint.X, 6);
            // A name that matches nothing leaves the view as it was.
            ZoomAndHighlight.ZoomAndHighlightAssembly("SA-404");
            Assert.Equal(2 * (173 - 99), Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView().Width, 6);
        }

        [Fact]
        public void SignAssemblyFileRoundTripsAndLocationSetsFrontRowAndColumn()
        {
            SignAssembly assembly = SignAssembly.XMLOpen(Path.Combine(Folder, "assembly.xml"), true);
            Assert.Equal(new[] { "True 0 0", "True 1 0" }, assembly.Panels.Select(p => p.Front + " " + p.Row + " " + p.Column));
            string copy = Path.Combine(Path.GetTempPath(), "signs-roundtrip.xml");
            SignAssembly.XMLSave(assembly, copy);
            SignAssembly again = SignAssembly.XMLOpen(copy, false);
            Assert.Equal("55", again.Panels[1].Field1);
            Assert.Equal("", again.Post.BlockName);
            Assert.Equal(11.25, again.Area, 6);
            again.Panels[1].Location = "B(2,3)";
            Assert.False(again.Panels[1].Front);
            Assert.Equal(3, again.Panels[1].Column);
            Assert.Null(SignAssembly.XMLOpen(Path.Combine(Folder, "missing.xml"), true));
        }

        [Fact]
        public void NaturalOrderAndSearchFilters()
        {
            var comparer = new Common.Forms.NaturalStringComparer();
            Assert.Equal(new[] { "0", "Sign2", "sign10" }, new[] { "sign10", "Sign2", "0" }.OrderBy(x => x, comparer));
            var panel = new PanelDef { ClassName = "Regulatory", PanelName = "R1-1", PanelDesc = "Stop", PanelBlock = "R1-1" };
            Assert.True(panel.Matches("stop"));
            Assert.True(panel.Matches(" "));
            Assert.False(panel.Matches("warning"));
        }
    }
}
