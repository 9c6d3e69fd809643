using System;
using System.IO;
using System.Linq;
using Xunit;

namespace StructureInsertionRotation.Tests
{
    /// <summary>Runs try.scr on base.xml in the host once (018's rule placing a structure on each kind of base object),
    /// and the last placement again in a metric copy of the drawing; checks the structures listed.</summary>
    public class PlacementTests
    {
        private static readonly Host.Session Session = new Host.Session();
        private static string Folder => AppDomain.CurrentDomain.BaseDirectory;

        private static readonly Lazy<string> Printed = new Lazy<string>(() =>
        {
            Session.Open(Path.Combine(Folder, "base.xml"));
            return Session.Run(File.ReadAllLines(Path.Combine(Folder, "try.scr")));
        });

        private static readonly Lazy<string> PrintedInMeters = new Lazy<string>(() =>
        {
            OpenInMeters();
            return Session.Run("APPLYRULES", "64", "", "10,30.1,100.2", "10,20", "LIST", "64", "");
        });

        private static void OpenInMeters()
        {
            string metric = Path.Combine(Path.GetTempPath(), "base-meters-" + Guid.NewGuid().ToString("N") + ".xml");
            File.WriteAllText(metric, File.ReadAllText(Path.Combine(Folder, "base.xml")).Replace("INSUNITS=\"2\"", "INSUNITS=\"6\""));
            Session.Open(metric);
        }

        private static string Listed(string printed, string name) => printed.Split('\n').Single(l => l.Contains(" name=" + name + " "));

        [Fact]
        public void OnAnAlignment_OffsetsToTheSidePointsSideAtThePickedStationAndTurnsWhereTheGroundRises()
        {
            // stations start at 1000: the point ahead is found by its distance along the alignment
            Assert.Contains(" location=50,-2,101 rotation=3.1415926535897931 ", Listed(Printed.Value, "OnAlignment"));
        }

        [Fact]
        public void OnA3dPolyline_OffsetsSquareToTheSegmentTowardTheSidePoint()
        {
            Assert.Contains(" location=40,32,100.79999999999998 rotation=3.1415926535897931 ", Listed(Printed.Value, "OnPolyline"));
        }

        [Fact]
        public void OnAFeatureLine_UsesHalfTheBoxLengthOnItsBaseCurve()
        {
            Assert.Contains(" location=40,62.5,100.8 rotation=3.1415926535897931 ", Listed(Printed.Value, "OnFeatureLine"));
        }

        [Fact]
        public void OnACorridor_UsesTheFeatureLineSegmentAtThePick()
        {
            Assert.Contains(" location=-3.6738190614671318E-16,-2,100 rotation=3.1415926535897931 ", Listed(Printed.Value, "OnCorridor"));
        }

        [Fact]
        public void WithoutASurface_WarnsInTheEventViewerAndLeavesTheStructure()
        {
            Assert.Contains("\n[Event Viewer] Warning PipeNetworkRule.StructureInsertionRotation: No surface for the elevation calculation defined!", Printed.Value);
            Assert.Contains(" location=50,0,0 rotation=0 ", Listed(Printed.Value, "NoSurface"));
        }

        [Fact]
        public void InOff_IsTakenInItsUnitsAndConvertedToTheDrawingUnits()
        {
            Assert.Contains(" location=10,28,100.2 ", Listed(Printed.Value, "WithInOff"));
            // 2 feet in a metric drawing: 0.6096
            Assert.Contains(" location=10,29.3904,", Listed(PrintedInMeters.Value, "WithInOff"));
        }

        [Fact]
        public void InOff_UnitsLeaveTheNextStructuresHalfDiameterUnscaled()
        {
            // one rule placing WithInOff (2 feet, in a metric drawing), then OnPolyline without InOff (diameter 4)
            var rule = new PipeNetworkRule.StructureInsertionRotation();
            OpenInMeters();
            Autodesk.AutoCAD.DatabaseServices.Database db = Session.Document.Database;
            Session.Click(() =>
            {
                foreach (long handle in new long[] { 0x64, 0x62 })
                    rule.ApplyRule(new Autodesk.Civil.Runtime.PipeNetworkState
                    {
                        CurrentStructureId = db.GetObjectId(false, new Autodesk.AutoCAD.DatabaseServices.Handle(handle), 0)
                    });
            }, "10,30.1,100.2", "10,20", "40,30.2,100.8", "40,40");
            Assert.Contains(" location=40,32,", Session.Run("LIST", "62", ""));
        }

        [Fact]
        public void InAnotherDrawing_TakesASurfaceOfThatDrawing()
        {
            // the try chooses EG in base.xml; OnPolyline, in a copy whose EG rises to 116 in the east, has no reference surface
            _ = Printed.Value;
            string copy = Path.Combine(Path.GetTempPath(), "base-" + Guid.NewGuid().ToString("N") + ".xml");
            File.WriteAllText(copy, File.ReadAllText(Path.Combine(Folder, "base.xml")).Replace(",106 ", ",116 "));
            Session.Open(copy);
            Autodesk.AutoCAD.DatabaseServices.ObjectId onPolyline = Session.Document.Database.GetObjectId(false, new Autodesk.AutoCAD.DatabaseServices.Handle(0x62), 0);
            Session.Click(() => new PipeNetworkRule.StructureInsertionRotation().ApplyRule(new Autodesk.Civil.Runtime.PipeNetworkState { CurrentStructureId = onPolyline }),
                          "40,30.2,100.8", "40,40", "0");
            Assert.Contains(" location=40,32,104.29999999999998 ", Session.Run("LIST", "62", ""));
        }
    }
}
