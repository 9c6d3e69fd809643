using System.IO;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.DatabaseServices;
using Host;
using Xunit;

namespace NorbeNex.Tests
{
    // The plug-in's start registers application-wide handlers, so it is loaded once; each test opens its own copy of the
    // drawing (the records are cached per drawing name).
    public class NorbeNexTests
    {
        private static readonly Session session = Load();

        private static Session Load()
        {
            var s = new Session();
            s.Load(typeof(Global).Assembly);
            return s;
        }

        private static string CopyOfDrawing()
        {
            string copy = Path.Combine(Path.GetTempPath(), "targets-" + Path.GetRandomFileName() + ".xml");
            File.Copy(Path.Combine(Session.RepositoryRoot, "tests", "NorbeNex.Tests", "targets.xml"), copy);
            return copy;
        }

        [Fact]
        public void TargetIsProjectedOntoTheBaselineAndRecorded()
        {
            session.Open(CopyOfDrawing());
            // the line runs from station 30, 20 left (offsets are positive to the right), to station 130, 20 right
            string added = session.Run("EditIntellassemblyTargets", "Add", "2A", "Curb", "", "DumpIassyXRecToEditor");
            Assert.Contains("Target added to the Intellassembly record.", added);
            Assert.Contains("<BaselineHandle>26</BaselineHandle>", added);
            Assert.Contains("<Station>30</Station>\n              <OffsetToBaseline>-20</OffsetToBaseline>", added.Replace("\r", ""));
            Assert.Contains("<Station>130</Station>\n              <OffsetToBaseline>20</OffsetToBaseline>", added.Replace("\r", ""));

            string removed = session.Run("EditIntellassemblyTargets", "Remove", "2A", "DumpIassyXRecToEditor");
            Assert.DoesNotContain("<Station>30</Station>", removed);
        }

        [Fact]
        public void EveryVertexOfA2dAnd3dPolylineIsProjected()
        {
            string drawing = CopyOfDrawing();
            File.WriteAllText(drawing, File.ReadAllText(drawing).Replace("</BlockTableRecord>",
                "<Polyline2d handle=\"2B\"><Vertex2d position=\"40,20\" /><Vertex2d position=\"60,-20\" /><Vertex2d position=\"80,20\" /></Polyline2d>" +
                "<Polyline3d handle=\"2C\"><PolylineVertex3d position=\"140,20,0\" /><PolylineVertex3d position=\"160,-20,0\" /><PolylineVertex3d position=\"180,20,0\" /></Polyline3d></BlockTableRecord>"));
            session.Open(drawing);
            string run = session.Run("EditIntellassemblyTargets", "Add", "2B", "Edge", "", "EditIntellassemblyTargets", "Add", "2C", "Edge", "", "DumpIassyXRecToEditor");
            // the middle vertices, 20 right at stations 60 and 160
            Assert.Contains("<Station>60</Station>\n              <OffsetToBaseline>20</OffsetToBaseline>", run.Replace("\r", ""));
            Assert.Contains("<Station>160</Station>\n              <OffsetToBaseline>20</OffsetToBaseline>", run.Replace("\r", ""));
        }

        [Fact]
        public void ALineShorterThanTheFrequencyIntervalIsRecorded()
        {
            session.Open(CopyOfDrawing());
            // the line 2A is about 108 long: at an interval of 200 no point lies between its ends
            ObjectId line = HostApplicationServices.WorkingDatabase.GetObjectId(false, new Handle(0x2A), 0);
            Assert.True(IntellassemblyUtilities.AddToBaselineRecords(line, "Curb", null, 200.0, 0.0, 0.0, "Name", ".*"));
            Assert.Contains("<Station>130</Station>", session.Run("DumpIassyXRecToEditor"));
        }

        [Fact]
        public void AnArcSegmentOfA2dPolylineIsTessellatedAtTheAngularFrequency()
        {
            string drawing = CopyOfDrawing();
            File.WriteAllText(drawing, File.ReadAllText(drawing).Replace("</BlockTableRecord>",
                "<Polyline2d handle=\"2B\"><Vertex2d position=\"40,20\" bulge=\"1\" /><Vertex2d position=\"80,20\" /><Vertex2d position=\"100,20\" /></Polyline2d>" +
                "<Polyline2d handle=\"2C\"><Vertex2d position=\"140,10\" bulge=\"2.414213562373095\" /><Vertex2d position=\"150,20\" /></Polyline2d></BlockTableRecord>"));
            session.Open(drawing);
            // a point every 50 degrees: a half circle through 60,0 gets three (at 50, 100 and 150), three quarters of a circle
            // round 150,10 five
            Database db = HostApplicationServices.WorkingDatabase;
            IntellassemblyUtilities.AddToBaselineRecords(db.GetObjectId(false, new Handle(0x2B), 0), "Edge", null, 0.0, 50.0, 0.0, "Name", ".*");
            IntellassemblyUtilities.AddToBaselineRecords(db.GetObjectId(false, new Handle(0x2C), 0), "Edge", null, 0.0, 50.0, 0.0, "Name", ".*");
            Assert.Equal(8, Regex.Matches(session.Run("DumpIassyXRecToEditor"), "<SubTypeCode>TessCrv</SubTypeCode>").Count);
        }

        [Fact]
        public void AnAlignmentOrSplineTargetIsRecordedUnderItsOwnHandle()
        {
            // both are projected through a polyline made for it: added twice, each is recorded once, and can be removed
            string drawing = CopyOfDrawing();
            File.WriteAllText(drawing, File.ReadAllText(drawing).Replace("</BlockTableRecord>",
                "<Alignment handle=\"2D\" name=\"Edge\" start=\"20,10\" direction=\"0\" startStation=\"0\"><tangent length=\"50\" /></Alignment>" +
                "<Spline handle=\"2E\" fitPoints=\"40,20,0 60,-20,0 80,20,0\" /></BlockTableRecord>"));
            session.Open(drawing);
            string run = session.Run("EditIntellassemblyTargets", "Add", "2D", "Edge", "CL", "EditIntellassemblyTargets", "Add", "2D", "Edge", "CL",
                "EditIntellassemblyTargets", "Add", "2E", "Edge", "CL", "EditIntellassemblyTargets", "Add", "2E", "Edge", "CL", "DumpIassyXRecToEditor");
            Assert.Single(Regex.Matches(run, "<SrcObjectHandle>45</SrcObjectHandle>"));
            Assert.Single(Regex.Matches(run, "<SrcObjectHandle>46</SrcObjectHandle>"));
            Assert.Equal(2, Regex.Matches(run, "<SrcObjectHandle>").Count);

            string removed = session.Run("EditIntellassemblyTargets", "Remove", "2D", "EditIntellassemblyTargets", "Remove", "2E", "DumpIassyXRecToEditor");
            Assert.DoesNotContain("<SrcObjectHandle>", removed);
            // the alignment's polyline is not left in the drawing
            Assert.DoesNotContain("Polyline", session.Run("LIST", "ALL", ""));
        }

        [Fact]
        public void RegionateAddsTheCriticalStationsToTheCorridorAndRebuildsIt()
        {
            string drawing = CopyOfDrawing();
            session.Open(drawing);
            session.Run("EditIntellassemblyTargets", "Add", "2A", "Curb", "");
            string run = session.Run("Regionate", "5A", "", "DumpIassyXRecToEditor", "LIST", "5A", "");

            Assert.Contains("station at=30 description=Intellassembly Inserted Station", run);
            Assert.Contains("station at=130 description=Intellassembly Inserted Station", run);
            Assert.Contains("section station=30", run);
            Assert.Contains("section station=130", run);
            // the record now names the corridor and keeps its special stations
            Assert.Contains("<CorridorHandle>90</CorridorHandle>", run);

            // saving writes the record into the drawing; opened again, the drawing's record is read back
            session.Run("SAVE");
            string again = Path.ChangeExtension(drawing, ".again.xml");
            File.Copy(drawing, again);
            session.Open(again);
            Assert.Contains("<Station>130</Station>", session.Run("DumpIassyXRecToEditor"));
        }

        [Fact]
        public void ErasingARecordedCorridorTakesItOutOfTheRecord()
        {
            string drawing = CopyOfDrawing();
            session.Open(drawing);
            session.Run("EditIntellassemblyTargets", "Add", "2A", "Curb", "", "Regionate", "5A", "", "SAVE");
            string again = Path.ChangeExtension(drawing, ".again.xml");
            File.Copy(drawing, again);
            // opened again, the corridors the record names are watched
            session.Open(again);
            Database db = HostApplicationServices.WorkingDatabase;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                tr.GetObject(db.GetObjectId(false, new Handle(0x5A), 0), OpenMode.ForWrite).Erase();
                tr.Commit();
            }
            Assert.DoesNotContain("<CorridorHandle>90</CorridorHandle>", session.Run("DumpIassyXRecToEditor"));
        }

        [Fact]
        public void TrayItemMenuSendsTheChosenCommand()
        {
            session.Open(CopyOfDrawing());
            // opening a drawing put the tray item (its icon made from the bundled bitmap); pressing it opens the menu
            string run = session.Run("TRAYCLICK", "Civil Power Tools Intellassembly", "Dump IDR to Editor");
            Assert.Contains("Edit Code Map File", run);
            Assert.Contains("The drawing has no Intellassembly record.", run);
        }
    }
}
