using System;
using System.IO;
using Host;
using Xunit;

namespace CydaTro.Tests
{
    // 021's lane slopes run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST), and its report.
    public class CydaTroTests
    {
        private static readonly Lazy<string> Listing = new Lazy<string>(() =>
        {
            // Reports of an earlier run go first.
            foreach (string corridor in new[] { "Lanes", "Crown", "Batch", "Bank" })
                if (Directory.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, corridor))) Directory.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, corridor), true);
            var session = new Session();
            session.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "road.xml"));
            return session.Run("REBUILDCORRIDOR", "LIST", "ALL", "");
        });

        // One station of one corridor as listed, up to the next station or corridor.
        private static string Section(string corridor, string station)
        {
            string text = Listing.Value.Substring(Listing.Value.IndexOf("name=" + corridor + " baseline"));
            text = text.Substring(text.IndexOf("section station=" + station + "\n") + 1);
            int end = text.IndexOf("\n    section ");
            int next = text.IndexOf("\n  Corridor ");
            if (end < 0 || (next >= 0 && next < end)) end = next;
            return end < 0 ? text : text.Substring(0, end);
        }

        private static string[] Report(string corridor, string file)
        {
            Section(corridor, "50");
            return File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, corridor, file));
        }

        [Fact]
        public void EachLaneIsDrawnOnTheSurfaceBetweenItsBreakPoints()
        {
            // Edges at -24 and 24, lane lines at -12 and 12, the baseline as a lane line (TreatInsertionAsLane 2).
            string listed = Section("Lanes", "50");
            Assert.Contains("point n=0 offset=-24 elevation=99.52 codes=", listed);
            Assert.Contains("point n=3 offset=0 elevation=100 codes=", listed);
            Assert.Contains("point n=7 offset=24 elevation=99.28 codes=", listed);
            Assert.Contains("link n=3 points=6 7 codes=Top", listed);
        }

        [Fact]
        public void ReportHasARowOfLaneSlopesPerStationBesideTheDrawing()
        {
            // Falls away from the baseline read negative on both sides; the outer right lane falls 0.48 over 12.
            string[] report = Report("Lanes", "CydaTro_SlopeReport-0-100.csv");
            Assert.Equal("Corridor Name: Lanes", report[0]);
            Assert.Equal("Station Range: 0+00.00 to 1+00.00", report[2]);
            Assert.Equal("0+50.00,-0.02,-0.02,-0.02,-0.04,", report[4]);
            Assert.Equal("1+00.00,-0.02,-0.02,-0.02,-0.04,", report[5]);
        }

        [Fact]
        public void OddNumberOfEdgesIsWarnedAndLeftOutOfTheReport()
        {
            // At station 0 the right edge has not begun.
            Assert.Contains("Warning Ignore: Odd number of lane edges detected (1)", Section("Lanes", "0"));
            Assert.DoesNotContain("point n=0", Section("Lanes", "0"));
            Assert.Equal(6, Report("Lanes", "CydaTro_SlopeReport-0-100.csv").Length);
        }

        [Fact]
        public void LaneAcrossTheBaselineTakesItsSlopeFromEndToEnd()
        {
            // No lane line on the baseline: -12 to 12 lies level; DrawLinks 0 draws nothing.
            Assert.Equal("0+50.00,-0.02,0.000,-0.04,", Report("Crown", "CydaTro_SlopeReport-50-50.csv")[4]);
            Assert.DoesNotContain("point n=0", Section("Crown", "50"));
        }

        [Fact]
        public void WholeAndTinySlopesAreReportedAsTheyAre()
        {
            // Bank, to five decimals: the left lane falls 1 to 1 away from the baseline, the others rise 0.00005 a foot.
            Assert.Equal("0+50.00,-1.00000,0.00005,0.00005,", Report("Bank", "CydaTro_SlopeReport-50-50.csv")[4]);
        }

        [Fact]
        public void ReportNamedAsAProgramIsWrittenButNotStarted()
        {
            // Batch names its report .bat: it is written, but not started (a start fails here and is recorded).
            Assert.DoesNotContain("Access denied", Section("Batch", "50"));
            Assert.True(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Batch", "CydaTro_SlopeReport.bat")));
        }

        [Fact]
        public void SearchLimitsNarrowEachSideToTheNearestLimitLine()
        {
            // Limit lines 30 and 40 left: the edge 36 left lies beyond the nearer and stays out.
            Assert.Contains("point n=0 offset=-24 elevation=99.52 codes=", Section("Limits", "150"));
        }

        [Fact]
        public void LayoutModeDrawsTheTenFootPlaceholder()
        {
            string listed = Section("Preview", "0");
            Assert.Contains("point n=0 offset=5 elevation=100 codes=", listed);
            Assert.Contains("link n=0 points=0 1 codes=", listed);
        }
    }
}
