using System;
using System.IO;
using System.Linq;
using Xunit;

namespace JalreTec.Tests
{
    /// <summary>Runs try.scr on network.xml in the host once (019's rules through the networks' APPLYRULES, then its four
    /// commands, then LIST) and checks what was printed.</summary>
    public class NetworkTests
    {
        private static readonly Lazy<string> Printed = new Lazy<string>(() =>
        {
            var session = new Host.Session();
            session.Load(typeof(Autodesk.Consulting.PELTELIN.CompBooksManager.TestingCommands).Assembly);
            session.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "network.xml"));
            return session.Run(File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "try.scr")));
        });

        /// <summary>The line APPLYRULES printed for a part: what its rules recorded.</summary>
        private static string Recorded(string part) => Printed.Value.Split('\n').Single(l => l.StartsWith(part + ": "));

        /// <summary>The line LIST printed for the object of that name.</summary>
        private static string Listed(string name) => Printed.Value.Split('\n').Single(l => l.Contains(" name=" + name + " "));

        [Fact]
        public void StructureDepthRule_FlagsOnlyTheStructureDeeperThanTheMaximum()
        {
            Assert.Equal("Deep: Maximum Structure Depth error: Maximum Structure Depth exceeded by 3.46; Maximum Structure Depth = 11.46", Recorded("Deep"));
            Assert.Equal("Shallow: Maximum Structure Depth = 5", Recorded("Shallow"));
        }

        [Fact]
        public void SideClearanceRule_KeepsTheLastPipesClearanceAndFlagsTheNarrowOne()
        {
            Assert.Equal("Round: Side Clearance = 0.75", Recorded("Round"));
            Assert.Equal("Box: Side Clearance = 0.5; Side Clearance = 0.25; Side Clearance error: Structure side clearance is violated", Recorded("Box"));
        }

        [Fact]
        public void MinimumPipeToPipeClearanceRule_NamesThePairBelowTheMinimum()
        {
            Assert.Equal("Junction: Pipe To Pipe Clearance = 0.5; Pipe To Pipe Clearance error: In to Out pipe clearance violated.", Recorded("Junction"));
        }

        [Fact]
        public void MinimumSlabClearanceRule_InLayoutMovesThePipeEndsToTheClearances()
        {
            Assert.Contains(" end=50,160,98.5 ", Listed("High"));
            Assert.Contains(" start=50,160,91.5 ", Listed("Low"));
            Assert.Equal("Manhole: Minimum Top Slab Clearance = 0.5; Minimum Floor Clearance = 0.5", Recorded("Manhole"));
        }

        [Fact]
        public void MinimumSlabClearanceRule_OutsideLayoutOnlyReportsThePipes()
        {
            Assert.Equal("Checked: Minimum Top Slab Clearance error: Minimum Top Slab Clearance Violated: TooHigh: -0.50'; Minimum Top Slab Clearance = -0.5; " +
                         "Minimum Floor Clearance error: Minimum Floor Clearance Violated: TooLow: -0.20'; Minimum Floor Clearance = -0.2", Recorded("Checked"));
            Assert.Contains(" end=50,200,99.5 ", Listed("TooHigh"));
        }

        [Fact]
        public void StructureInsertionRotation_TurnsToTheLineAndMovesHalfTheWidthToTheSide()
        {
            Assert.Contains(" location=50,2,100 rotation=0 ", Listed("Inlet"));
        }

        [Fact]
        public void StructureInsertionRotation_WithoutASurfaceWritesToTheEventViewerAndLeavesTheStructure()
        {
            Assert.Contains("\n[Event Viewer] Error JalreTec.StructureInsertionRotation: No surface for the elevation calculation defined!", Printed.Value);
            Assert.Contains(" location=20,0.3,0 ", Listed("Unplaced"));
        }

        /// <summary>Applies one StructureInsertionRotation to the structures (handles) in turn in a new session on network.xml,
        /// the answers picking the curve and side of each, and gives what LIST then prints for the last.</summary>
        private static string Rotated(string[] structures, params string[] answers)
        {
            var session = new Host.Session();
            session.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "network.xml"));
            var rule = new StructureInsertionRotation();
            Autodesk.AutoCAD.DatabaseServices.Database db = session.Document.Database;
            session.Click(() =>
            {
                foreach (string handle in structures)
                    rule.ApplyRule(new Autodesk.Civil.Runtime.PipeNetworkState
                    {
                        CurrentStructureId = db.GetObjectId(false, new Autodesk.AutoCAD.DatabaseServices.Handle(Convert.ToInt64(handle, 16)), 0)
                    });
            }, answers);
            return session.Run("LIST", structures.Last(), "");
        }

        [Fact]
        public void StructureInsertionRotation_WhenTheOffsetPointIsOffTheSurfaceLeavesTheStructureUnturned()
        {
            // 50 m to the side lies beyond the surface's edge: the elevation can't be found after the rotation was set
            Assert.Contains(" location=70,0.3,0 rotation=0 ", Rotated(new[] { "95" }, "2A", "70,-10"));
        }

        [Fact]
        public void StructureInsertionRotation_MovesTheNextStructureHalfItsWidthWhateverTheUnitsOfAnEarlierInOff()
        {
            // Far's InOff in meters sets a conversion to feet; Inlet has no InOff and moves half its width of 4
            Assert.Contains(" location=50,2,100 rotation=0 ", Rotated(new[] { "95", "91" }, "2A", "70,-10", "2A", "50,10"));
        }

        [Fact]
        public void StructureInsertionRotation_InAnotherDrawingTakesASurfaceOfThatDrawing()
        {
            // Far's reference surface EG (at 100) is used in one drawing; Inlet, in a copy whose EG lies at 90, has none
            _ = Rotated(new[] { "95" }, "2A", "70,-10");
            string copy = Path.Combine(Path.GetTempPath(), "network-" + Guid.NewGuid().ToString("N") + ".xml");
            File.WriteAllText(copy, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "network.xml"))
                .Replace(",100 ", ",90 ").Replace(",100\" triangles", ",90\" triangles"));
            var session = new Host.Session();
            session.Open(copy);
            Autodesk.AutoCAD.DatabaseServices.ObjectId inlet = session.Document.Database.GetObjectId(false, new Autodesk.AutoCAD.DatabaseServices.Handle(0x91), 0);
            session.Click(() => new StructureInsertionRotation().ApplyRule(new Autodesk.Civil.Runtime.PipeNetworkState { CurrentStructureId = inlet }),
                          "2A", "50,10", "0");
            Assert.Contains(" location=50,2,90 rotation=0 ", session.Run("LIST", "91", ""));
        }

        [Fact]
        public void MeasureStructure_DrawsHeightSumpAndSlabBottom()
        {
            Assert.Contains(" color=1 start=199.5,0,100 end=199.5,0,92", Printed.Value);
            Assert.Contains(" color=4 start=200.5,0,100 end=200.5,0,92", Printed.Value);
            Assert.Contains(" color=6 start=201,0,100 end=201,0,95.5", Printed.Value);
        }

        [Fact]
        public void PrintPartFields_ComparesTheSecondPartsFieldsWithTheFirst()
        {
            Assert.Contains("\n SlabThickness_fnl - Part one value: 6, Part 2 value:120", Printed.Value);
            Assert.Contains("\n MergedSlabThickness_Y - Part one value missing -  Part 2 value:0", Printed.Value);
        }

        [Fact]
        public void AddAllStructures_PlacesTheFirstSizeOfEachFamilyInARow()
        {
            Assert.Contains(" description=48 inch Concentric Manhole partType=Junction shape=Cylinder network=", Printed.Value);
            Assert.Contains(" location=115,100,0 ", Printed.Value);
            Assert.Contains(" description=4 x 4 Inlet partType=RectangularStructure shape=Box network=", Printed.Value);
            Assert.Contains(" location=140,100,0 ", Printed.Value);
            Assert.Contains(" color=6 start=116,100,0 end=116,100,-4.5", Printed.Value);
            Assert.Contains("\nError creating structure for partfamily: Rectangular Inlet", Printed.Value);
        }

        [Fact]
        public void JuncStrucsOnly_RemovesEveryFamilyButJunctionsAndTheNullStructure()
        {
            Assert.Contains("Junction Structure: \n\nConcentric Manhole\nDeleting the following part families: \nRectangular Inlet\n", Printed.Value);
            Assert.DoesNotContain(" name=Rectangular Inlet ", Printed.Value.Substring(Printed.Value.IndexOf("Command: LIST")));
            Assert.Contains("PartFamily handle=73 layer=0 name=Null Structure ", Printed.Value);
        }
    }
}
