using System.Linq;
using BelviRen;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.GsaGeometry.Links;
using BelviRen.GsaGeometry.Logical;
using BelviRen.GsaGeometry.Points_Complex;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using BelviRen.SaUtils;
using Xunit;
using Condition = BelviRen.GsaGeometry.Condition;

public class RunnerTests
{
    // the origin is point 1; 1: point 2 five along slope 0.75 from it (4 across, 3 up); 2: link 1-2;
    // 3: is point 2's offset more than the threshold? true path point 3, false path point 4;
    // 4 (true path): point 5 five across from point 3; 5 (false path): point 6 from point 4;
    // 6: the variable Width gets point 5's offset. The paths sit on point 2 (collapsed) and the test is applied.
    static Subassembly MakeSubassembly(string threshold)
    {
        Subassembly sa = new Subassembly { Name = "Branch", CollapseConditionals = true };
        sa.InternalParameters.AddParameter(new InputParameter { Name = "Width", Value = "0" });
        sa.AddGeometry(new SlopeDistance { GeometryId = 1, PointId = "2", RefPoint = "1", Distance = "5", Slope = "0.75", PointCodes = "Top" });
        sa.AddGeometry(new Link { GeometryId = 2, LinkId = "1", StartPointId = "1", EndPointId = "2", LinkCodes = "Top" });
        Conditional test = new Conditional { GeometryId = 3, RefPoint = "2", TrueConditionPointId = "3", FalseConditionPointId = "4", ApplyInLayoutMode = "Yes" };
        test.TestCase.GetConditionsSource()[0].Value0 = @"\\PT(2).OFFSET";
        test.TestCase.GetConditionsSource()[0].Comparator = ConditionalComparatorEnum.GreaterThan;
        test.TestCase.GetConditionsSource()[0].Value1 = threshold;
        sa.AddGeometry(test);
        sa.AddGeometry(new SlopeDistance { GeometryId = 4, PointId = "5", RefPoint = "3", Distance = "5", Slope = "0" });
        sa.AddGeometry(new SlopeDistance { GeometryId = 5, PointId = "6", RefPoint = "4", Distance = "5", Slope = "-1" });
        sa.AddGeometry(new ModifyVariable { GeometryId = 6, RefPoint = "5", VariableName = "Width", NewValue = @"\\PT(5).OFFSET" });
        return sa;
    }

    static ISaPointBase Point(Subassembly sa, int id) => sa.GetPointsCollection().Last(p => p.Id == id);

    [Fact]
    public void RunnerFollowsTheTruePathAndPostsBack()
    {
        Subassembly sa = MakeSubassembly("3");
        Assert.True(new SubassemblyRunner(sa, null).Run(SaMode.Runtime, 1.0));

        Assert.Equal(4, Point(sa, 2).Offset, 9);
        Assert.Equal(3, Point(sa, 2).Elevation, 9);
        ISaLinkBase link = sa.GetLinksCollection().Single(l => l.Id == 1);
        Assert.Equal("Top", link.Codes);
        Assert.True(Point(sa, 5).Exists);
        Assert.Equal(9, Point(sa, 5).Offset, 9);
        Assert.False(Point(sa, 6).Exists);
        Assert.Equal("9", sa.InternalParameters.GetParameter("Width").GetValue().ToString());
        // the components on each path of the conditional, as the nullify-path bookkeeping holds them
        // (6 through point 5, which 4 makes)
        Assert.Equal(new[] { 4, 6 }, sa.GetDependentPathGeometryIds(3));
        Assert.Equal(new[] { 5 }, sa.GetDependentPathGeometryIds(4));
    }

    [Fact]
    public void RunnerTakesTheFalsePathOnTheLeftSide()
    {
        // on the left the offset of point 2 is -4, and the condition reads it mirrored (4 > 5 fails)
        Subassembly sa = MakeSubassembly("5");
        Assert.True(new SubassemblyRunner(sa, null).Run(SaMode.Runtime, -1.0));
        Assert.Equal(-4, Point(sa, 2).Offset, 9);
        Assert.False(Point(sa, 5).Exists);
        Assert.True(Point(sa, 6).Exists);
        Assert.Equal("0", sa.InternalParameters.GetParameter("Width").GetValue().ToString());
    }

    [Fact]
    public void NullifyPathTakesBackWhatThePathMade()
    {
        // 7: once point 5 is made, the path of the true branch (point 3) is nullified
        Subassembly sa = MakeSubassembly("3");
        sa.AddGeometry(new NullifyPath { GeometryId = 7, PointId = "7", RefPoint = "5", TargetPointId = "3" });
        Assert.True(new SubassemblyRunner(sa, null).Run(SaMode.Runtime, 1.0));
        Assert.True(sa.IsNullifiedPathPoint("3"));
        Assert.False(Point(sa, 5).Exists);
        Assert.True(Point(sa, 2).Exists);
    }

    [Fact]
    public void LayoutKeepsBothPathsApartByTheSeparations()
    {
        // not collapsed and not applied in layout: both paths stand, 1 out from point 2 and 0.5 above and below it
        Subassembly sa = MakeSubassembly("3");
        sa.CollapseConditionals = false;
        ((Conditional)sa.GeometryList.GetItem(3)).ApplyInLayoutMode = "No";
        Assert.True(new SubassemblyRunner(sa, null).Run(SaMode.Layout, 1.0));
        Assert.True(Point(sa, 5).Exists && Point(sa, 6).Exists);
        Assert.Equal(5, Point(sa, 3).Offset, 9);
        Assert.Equal(3.5, Point(sa, 3).Elevation, 9);
        Assert.Equal(2.5, Point(sa, 4).Elevation, 9);
    }

    [Fact]
    public void CurbAndDikePointsFollowTheirReferencePointOfEachRun()
    {
        // curb and dike stand on point 5, made on the true path only: it is there in the first run, gone in the second
        Subassembly sa = MakeSubassembly("3");
        sa.AddGeometry(new Curb_CaltransTypeA1_6 { GeometryId = 7, PointId = "7", BackPointId = "8", RefPoint = "5" });
        sa.AddGeometry(new Dike_CaltransTypeA { GeometryId = 8, PointId = "9", RefPoint = "5" });
        SubassemblyRunner runner = new SubassemblyRunner(sa, null);
        runner.Run(SaMode.Runtime, 1.0);
        Assert.True(Point(sa, 7).Exists && Point(sa, 9).Exists);
        ((Conditional)sa.GeometryList.GetItem(3)).TestCase.GetConditionsSource()[0].Value1 = "5";
        runner.Run(SaMode.Runtime, 1.0);
        Assert.False(Point(sa, 7).Exists);
        Assert.False(Point(sa, 9).Exists);
    }

    [Fact]
    public void CurbWhoseFilletFailsMakesNoBackOfCurb()
    {
        // with no tight-curb height the face and the top lie on one line, so no fillet is found
        Subassembly sa = MakeSubassembly("3");
        sa.AddGeometry(new Curb_CaltransTypeA1_6 { GeometryId = 7, PointId = "7", BackPointId = "8", RefPoint = "2", H2 = "0" });
        Assert.True(new SubassemblyRunner(sa, null).Run(SaMode.Runtime, 1.0));
        Assert.True(Point(sa, 7).Exists);
        Assert.False(Point(sa, 8).Exists);
        Assert.DoesNotContain(sa.GetLinksCollection(), l => l.GeometryId == 7);
    }

    [Theory]
    [InlineData(ConditionalComparatorEnum.IsMultipleOf, "7.5", "2.5", true)]
    [InlineData(ConditionalComparatorEnum.IsMultipleOf, "7", "2.5", false)]
    [InlineData(ConditionalComparatorEnum.In, "b", "a, B ,c", true)]
    [InlineData(ConditionalComparatorEnum.NotIn, "2", "1,2.0", false)]
    [InlineData(ConditionalComparatorEnum.Like, "Curb_A1", "Curb*", true)]
    [InlineData(ConditionalComparatorEnum.IsNull, "", "", true)]
    [InlineData(ConditionalComparatorEnum.GreaterThan, "abc", "1", false)]
    public void ConditionsCompareByTheirComparator(ConditionalComparatorEnum comparator, string value0, string value1, bool taken)
    {
        Subassembly sa = MakeSubassembly("3");
        Condition c = ((Conditional)sa.GeometryList.GetItem(3)).TestCase.GetConditionsSource()[0];
        c.Value0 = value0;
        c.Comparator = comparator;
        c.Value1 = value1;
        new SubassemblyRunner(sa, null).Run(SaMode.Runtime, 1.0);
        Assert.Equal(taken, Point(sa, 5).Exists);
        Assert.Equal(!taken, Point(sa, 6).Exists);
    }

    [Fact]
    public void ConditionsJoinByTheOperatorOfEachLaterCondition()
    {
        // (4 > 3) XOR (1 = 1) is false; then OR (2 < 1) stays false: the false path is taken
        Subassembly sa = MakeSubassembly("3");
        var conditions = ((Conditional)sa.GeometryList.GetItem(3)).TestCase.GetConditionsSource();
        conditions.Add(new Condition { Value0 = "1", Value1 = "1", Operator = Condition.OperatorEnum.Xor });
        conditions.Add(new Condition { Value0 = "2", Value1 = "1", Comparator = ConditionalComparatorEnum.LessThan, Operator = Condition.OperatorEnum.Or });
        new SubassemblyRunner(sa, null).Run(SaMode.Runtime, 1.0);
        Assert.False(Point(sa, 5).Exists);
        Assert.True(Point(sa, 6).Exists);
    }

    [Fact]
    public void GetSubassemblyNameWritesTheNameItself()
    {
        // a name that would read as the ratio 0.25 if it were evaluated as a value
        Subassembly sa = new Subassembly { Name = "1:4" };
        sa.InternalParameters.AddParameter(new InputParameter { Name = "Name", Value = "" });
        sa.AddGeometry(new GetSubassemblyName { GeometryId = 1, RefPoint = "1", VariableName = "Name" });
        Assert.True(new SubassemblyRunner(sa, null).Run(SaMode.Runtime, 1.0));
        Assert.Equal("1:4", sa.InternalParameters.GetParameter("Name").GetValue().ToString());
    }

    [Fact]
    public void AbortEndsTheRun()
    {
        Subassembly sa = MakeSubassembly("3");
        sa.AddGeometry(new Abort { GeometryId = 7, RefPoint = "3", Message = "no lane here" });
        sa.AddGeometry(new SlopeDistance { GeometryId = 8, PointId = "9", RefPoint = "1", Distance = "1", Slope = "0" });
        SubassemblyRunner runner = new SubassemblyRunner(sa, null);
        Assert.False(runner.Run(SaMode.Runtime, 1.0));
        Assert.Equal("no lane here", runner.AbortMessage);
        Assert.DoesNotContain(sa.GetPointsCollection(), p => p.Id == 9);
    }

    [Theory]
    [InlineData("10")]
    [InlineData("20")]
    public void IsWithinBoundsTakesItsInclusiveBounds(string testValue)
    {
        // points 2 to 5 are the within, below, above and NaN paths of the test on [10, 20]
        Subassembly sa = new Subassembly { Name = "Bounds" };
        sa.AddGeometry(new IsWithinBounds { GeometryId = 1, RefPoint = "1", IsWithinBoundsPointId = "2", TestValue = testValue, LowerBoundDatumValue = "10", UpperBoundDatumValue = "20" });
        Assert.True(new SubassemblyRunner(sa, null).Run(SaMode.Runtime, 1.0));
        Assert.True(Point(sa, 2).Exists);
        Assert.False(Point(sa, 3).Exists || Point(sa, 4).Exists);
    }
}
