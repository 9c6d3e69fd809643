using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelviRen;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.GsaGeometry.Points_Complex;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using BelviRen.SaUtils;
using Xunit;

public class ComponentTests
{
    [Fact]
    public void SlopeDistanceRunsAlongTheSlope()
    {
        // distance 5 at slope 0.75 gives 4 across and 3 up
        Host host = new Host();
        host.AddPoint(0, 10, 100);
        ISaPointBase p = host.Run(new SlopeDistance { PointId = "1", RefPoint = "0", Distance = "5", Slope = "0.75" });
        Assert.Equal(14, p.Offset, 9);
        Assert.Equal(103, p.Elevation, 9);

        // on the left side the offset is mirrored
        host.Side = -1;
        p = host.Run(new SlopeDistance { PointId = "2", RefPoint = "0", Distance = "5", Slope = "0.75" });
        Assert.Equal(6, p.Offset, 9);
        Assert.Equal(103, p.Elevation, 9);
    }

    [Fact]
    public void InterpolatedPointLiesAlongTheTwoReferencePoints()
    {
        // (0,0) -> (10,2) at 0.25 gives (2.5, 0.5)
        Host host = new Host();
        host.AddPoint(0, 0, 0);
        host.AddPoint(1, 10, 2);
        ISaPointBase p = host.Run(new InterpolatedPoint { PointId = "2", RefPoint = "0", RefPoint2 = "1", PercentDist = "0.25" });
        Assert.Equal(2.5, p.Offset, 9);
        Assert.Equal(0.5, p.Elevation, 9);
    }

    [Fact]
    public void AngleDistanceMeasuresTheAngleFromHorizontal()
    {
        // 30 degrees at distance 2 gives 1.732 across and 1 up
        Host host = new Host();
        host.AddPoint(0, 0, 0);
        ISaPointBase p = host.Run(new AngleDistance { PointId = "1", RefPoint = "0", Angle = "30", Distance = "2" });
        Assert.Equal(Math.Sqrt(3), p.Offset, 9);
        Assert.Equal(1, p.Elevation, 9);
    }

    [Fact]
    public void RectangularPipeCornersLieOnTheRectangle()
    {
        // a 4 wide, 2 high box: the corner between right and top is at (2, 1)
        var pts = GsaGeometryHelper.CalculatePipeGeometry(4, 2, PipeCrossSectionShapeEnum.Rectangular, 8, out _, out _, out _).ToList();
        Assert.Equal(2, pts[1].ToVector().X, 9);
        Assert.Equal(1, pts[1].ToVector().Y, 9);
    }

    [Fact]
    public void SweepCurveGivesEveryInteriorPoint()
    {
        // a quarter circle of radius 1 in 2 divisions: one point at 45 degrees
        Point[] pts = GsaGeometryHelper.SweepCurve(1, new Point(0, 0), new Point(1, 0), new Point(0, 1), 2).ToArray();
        Assert.Single(pts);
        Assert.Equal(Math.Sqrt(0.5), pts[0].X, 9);
    }

    [Fact]
    public void ConstrainedCurveBendsAwayFromTheBaselineOnEitherSide()
    {
        // a sag from slope -0.5 to 0.5 with radius 1 ends level with its start, 2/sqrt(5) out
        foreach (double side in new[] { 1.0, -1.0 })
        {
            Host host = new Host { Side = side };
            host.AddPoint(0, 0, 0);
            ConstrainedCurve curve = new ConstrainedCurve { PointId = "1", RefPoint = "0", LinkId = "1", InSlope = "-0.5", OutSlope = "0.5", Radius = "1" };
            host.Subassembly.AddGeometry(curve);
            Assert.True(curve.GetGeometry(SaMode.Runtime, host.Utils, out IEnumerable<ISaPointBase> points, out _, out _));
            Assert.Equal(side * 2 / Math.Sqrt(5), points.First().Offset, 9);
            Assert.Equal(0, points.First().Elevation, 9);
        }
    }

    [Fact]
    public void ComplexCurveReadsItsVariablesAsCoordinatesByDefault()
    {
        // X and Y hold the point to reach, (12, 101); the curve starts at point 2, (4, 3)
        Subassembly sa = new Subassembly { Name = "Trace" };
        sa.InternalParameters.AddParameter(new InputParameter { Name = "X", Value = "12" });
        sa.InternalParameters.AddParameter(new InputParameter { Name = "Y", Value = "101" });
        sa.AddGeometry(new SlopeDistance { GeometryId = 1, PointId = "2", RefPoint = "1", Distance = "5", Slope = "0.75" });
        sa.AddGeometry(new ComplexCurve { GeometryId = 2, StartPointId = "3", PointId = "4", RefPoint = "2", XVariableName = "X", YVariableName = "Y", MaxIterations = "1" });
        Assert.True(new SubassemblyRunner(sa, null).Run(SaMode.Runtime, 1.0));
        ISaPointBase end = sa.GetPointsCollection().Last(p => p.Id == 4);
        Assert.Equal(12, end.Offset, 9);
        Assert.Equal(101, end.Elevation, 9);
    }
}
