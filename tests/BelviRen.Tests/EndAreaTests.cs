using System.Collections.Generic;
using System.Linq;
using BelviRen.Utilities.BaseGeometry;
using BelviRen.Utilities.Geometry.Polygons;
using Xunit;

public class EndAreaTests
{
    static GMEndAreasCalculator Calculator()
    {
        return new GMEndAreasCalculator(code => new[] { (string)code });
    }

    [Fact]
    public void DitchBelowGroundGivesOneCutArea()
    {
        // ground from -10 to 10 at 0; a V ditch from (-5,0) down to (0,-2) and up to (5,0)
        GMEndAreasCalculator calc = Calculator();
        calc.AddLine(new GMPoint2d(-10, 0), new GMPoint2d(10, 0), "EG");
        calc.AddLine(new GMPoint2d(-5, 0), new GMPoint2d(0, -2), "DES");
        calc.AddLine(new GMPoint2d(0, -2), new GMPoint2d(5, 0), "DES");

        GMEndAreaPolygon area = calc.ComputeEndAreaPolygons().Single();

        Assert.Equal(10, area.Area, 9);
        Dictionary<string, AreaClassificationType> classes = area.Classifications.ToDictionary(c => c.LineCode, c => c.Classification);
        Assert.Equal(AreaClassificationType.Below, classes["EG"]);
        Assert.Equal(AreaClassificationType.Above, classes["DES"]);
    }

    [Fact]
    public void CrossingLinesSplitIntoCutAndFill()
    {
        // ground rising from (0,-1) to (10,1), design level at 0: fill on the left, cut on the right
        GMEndAreasCalculator calc = Calculator();
        calc.AddLine(new GMPoint2d(0, -1), new GMPoint2d(10, 1), "EG");
        calc.AddLine(new GMPoint2d(0, 0), new GMPoint2d(10, 0), "DES");
        calc.AddLine(new GMPoint2d(0, -1), new GMPoint2d(0, 0), "SIDE");
        calc.AddLine(new GMPoint2d(10, 0), new GMPoint2d(10, 1), "SIDE");

        List<GMEndAreaPolygon> areas = calc.ComputeEndAreaPolygons().OrderBy(a => a.Centroid.X).ToList();

        Assert.Equal(2, areas.Count);
        Assert.All(areas, a => Assert.Equal(2.5, a.Area, 9));
        Assert.Equal(AreaClassificationType.Above, areas[0].Classifications.Single(c => c.LineCode == "EG").Classification);
        Assert.Equal(AreaClassificationType.Below, areas[1].Classifications.Single(c => c.LineCode == "EG").Classification);
    }

    [Fact]
    public void CollinearOverlapSplitsAtEachEndInsideTheOtherLine()
    {
        // a line from 2 to 8 lies on one from 0 to 10: both its ends split the longer line
        GMLineGrid2d grid = new GMLineGrid2d();
        grid.AddLine(new GMPoint2d(0, 0), null, new GMPoint2d(10, 0), null, "EG");
        grid.AddLine(new GMPoint2d(2, 0), null, new GMPoint2d(8, 0), null, "TOP");
        grid.Build();
        Assert.Equal(new[] { 0.0, 2, 8, 10 }, grid.GetAllLineGridPoints(grid.Lines[0]).Select(p => p.Point.X));
    }

    [Fact]
    public void EmptyBoundsStayEmptyWhenATakenOneIsUpdated()
    {
        Bounds.Empty.Update(1, 2);
        Assert.True(Bounds.Empty.IsEmpty());
    }

    [Fact]
    public void InsidePointAndOffsetOfAPolygon()
    {
        GMPoint2d[] square = { new GMPoint2d(0, 0), new GMPoint2d(4, 0), new GMPoint2d(4, 4), new GMPoint2d(0, 4) };
        GMPoint2d inside = Utils.CalculatePolygonInsidePoint(square, true);
        Assert.Equal(2, inside.X, 9);
        Assert.InRange(inside.Y, 0.0001, 3.9999);

        Utils.AreaAndCentroidByPoints(Utils.CalculatePolygonOffset(square, -1).ToArray(), out double shrunk, out _);
        Assert.Equal(4, System.Math.Abs(shrunk), 6);
    }
}
