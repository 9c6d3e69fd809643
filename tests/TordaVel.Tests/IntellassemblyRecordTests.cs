using System.Linq;
using TordaVel;
using Xunit;

public class IntellassemblyRecordTests
{
    static GeometryRecord Target(long handle, params double[] stations)
    {
        GeometryRecord gr = new GeometryRecord { Code = "Curb", SrcObjectHandle = handle };
        gr.RecordData = new[] { new NameStringValuePair("Side", "Left") };
        gr.CriticalStations = stations.Select(s => new CriticalStationData(s, 2.5, 10, 0, TypeCodeEnum.Line, SubTypeCodeEnum.Line, 0)).ToArray();
        return gr;
    }

    [Fact]
    public void RecordSurvivesSerialisationRoundTrip()
    {
        BaselineRecord bl = new BaselineRecord { BaselineHandle = 0x2A, CorridorHandles = new long[] { 7 } };
        bl.AddGeometryRecord(Target(99, 100, 125));
        bl.AddRegionData(new RegionData { idx = 1, Stations = new[] { 100.0, 200.0 } });
        IntellassemblyDataRecord idr = new IntellassemblyDataRecord { BaselineRecords = new[] { bl } };

        string xml = Utilities.SerializeIntellassemblyDataRecord(idr);
        BaselineRecord back = Utilities.DeserializeIntellassemblyDataRecord(xml).GetBaselineRecord(0x2A);

        Assert.Equal(new long[] { 7 }, back.CorridorHandles);
        GeometryRecord gr = back.GetGeometryRecord(99);
        Assert.Equal("Curb", gr.Code);
        Assert.Equal("Left", Utilities.GetRecordDataValue("Side", gr));
        Assert.Equal(new[] { 100.0, 125.0 }, back.GetAllCriticalStations());
        Assert.Equal("Left", gr.CriticalStations[0].GetOwnerNamedPropertyValue("SIDE"));
        Assert.True(back.GetRegionData(150.0).idx == 1);
    }

    [Fact]
    public void BaselineRecordsDropNullsAndZeroHandlesAndLastDuplicateWins()
    {
        BaselineRecord first = new BaselineRecord { BaselineHandle = 5 };
        BaselineRecord second = new BaselineRecord { BaselineHandle = 5 };
        IntellassemblyDataRecord idr = new IntellassemblyDataRecord
        {
            BaselineRecords = new[] { null, new BaselineRecord { BaselineHandle = 0 }, first, second }
        };

        Assert.Equal(2, idr.BaselineRecords.Length);
        Assert.Same(second, idr.GetBaselineRecord(5));
        Assert.Null(idr.GetBaselineRecord(6));
    }

    [Fact]
    public void StationsInRangeAreFilteredAgainstTheirPredecessor()
    {
        BaselineRecord bl = new BaselineRecord { BaselineHandle = 1 };
        bl.AddGeometryRecord(Target(1, 10, 10.6, 11.2, 30));

        Assert.Equal(new[] { 10.0 }, bl.GetAllCriticalStationsInRange(0, 20, 1.0));
        Assert.Equal(new[] { 10.0, 10.6, 11.2 }, bl.GetAllCriticalStationsInRange(0, 20, 0));
    }

    [Fact]
    public void CursorWalksOffsetTargetsInTheLookDirection()
    {
        BaselineRecord bl = new BaselineRecord { BaselineHandle = 1 };
        bl.AddGeometryRecord(Target(1));
        Utilities.IntersectOffsetTargetDelegate intersect = (sta, target, baseline) =>
            new[] { 3.0, -5.0, -2.0 }.Select(o => new CriticalStationData(sta, o, 0, 0, TypeCodeEnum.Line, SubTypeCodeEnum.Line, 0)).ToList();

        bl.SetInitialPosition(50, 0.0, false, intersect);
        Assert.Equal(-2.0, bl.Peek(0).OffsetToBaseline);
        Assert.Equal(-5.0, bl.Peek(1).OffsetToBaseline);
        Assert.Equal(-2.0, bl.Pop().OffsetToBaseline);
        Assert.Equal(-5.0, bl.Pop().OffsetToBaseline);
        Assert.Null(bl.Pop());
        Assert.Equal(-1, bl.GetCurrentPositionIndex());

        bl.SetInitialPosition(50, 0.0, true, intersect);
        Assert.Equal(3.0, bl.Pop().OffsetToBaseline);
    }

    [Fact]
    public void RegionStationsStaySortedAndBoundTheRegion()
    {
        RegionData region = new RegionData { Stations = new[] { 30.0, 10.0 } };
        region.AddStations(new[] { 10.0, 20.0 });

        Assert.Equal(new[] { 10.0, 20.0, 30.0 }, region.Stations);
        Assert.True(region.IsStationOnRegion(30));
        Assert.False(region.IsStationOnRegion(30.01));
        Assert.False(new RegionData().IsStationOnRegion(0));
    }
}
