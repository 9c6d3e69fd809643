using System.IO;
using System.Linq;
using System.Xml.Serialization;
using BelviRen;
using BelviRen.GsaGeometry.Links;
using BelviRen.GsaGeometry.Logical;
using BelviRen.GsaGeometry.Points_Complex;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using SubassemblyHost;
using Xunit;

public class ExampleTests
{
    static string ExampleFile(string name)
    {
        DirectoryInfo dir = new DirectoryInfo(Path.GetDirectoryName(typeof(ExampleTests).Assembly.Location));
        while (!File.Exists(Path.Combine(dir.FullName, "All.slnx"))) dir = dir.Parent;
        return Path.Combine(dir.FullName, "006_BelviRen", "example", name);
    }

    static Subassembly Load(string name = "roadside.xml")
    {
        using (StreamReader reader = new StreamReader(ExampleFile(name)))
            return (Subassembly)new XmlSerializer(typeof(Subassembly)).Deserialize(reader);
    }

    static ISaPointBase Point(Subassembly sa, int id) => sa.GetPointsCollection().Last(p => p.Id == id);

    [Fact]
    public void ExampleSubassemblyRunsAtAStationOfTheDrawing()
    {
        Subassembly sa = Load();
        CorridorHost host = new CorridorHost(ExampleFile("road.xml"), "CL", "FG");
        Assert.Null(host.Run(sa, 100, 1.0).AbortMessage);

        // the lane edge 3.5 out at -2%, the daylight down at -0.25 to EG, 9 below the profile: 8.93 down, 35.72 across
        Assert.Equal(-0.07, Point(sa, 2).Elevation, 9);
        Assert.Equal(39.22, Point(sa, 7).Offset, 6);
        Assert.Equal(93.0, host.OriginElevation + Point(sa, 7).Elevation, 6);
        Assert.Equal(new[] { 1, 2, 3, 4 }, ((SaShapeBase)sa.GetShapesCollection().Single()).GetSaLinks().Select(l => l.Id));
        Assert.False(Point(sa, 8).Exists);
        // the width went through a variable, a text and a drawing XRecord; the corridor named its alignment
        Assert.Equal("Slope=35.72", sa.InternalParameters.GetParameter("Stored").GetValue().ToString());
        Assert.Equal("CL", sa.InternalParameters.GetParameter("Alignment").GetValue().ToString());
        // the licence check is refused, so what stands behind it is not made
        Assert.False(Point(sa, 14).Exists);
        Assert.False(Point(sa, 16).Exists);
        // 3.5 + 100 * 0.004: an RPN with a parameter reference above an operation
        Assert.Equal("3.9", sa.InternalParameters.GetParameter("Widened").GetValue().ToString());
    }

    [Fact]
    public void LicenceIsRefusedAtItsDefaultsAndWithACachedRecord()
    {
        Subassembly sa = Load("licence.xml");
        CorridorHost host = new CorridorHost(ExampleFile("road.xml"), "CL", "FG");
        Assert.Null(host.Run(sa, 0, 1.0).AbortMessage);
        Assert.False(Point(sa, 4).Exists);
        Assert.False(Point(sa, 7).Exists);
        Assert.True(Point(sa, 6).Exists);
    }

    [Fact]
    public void WithoutDaylightThePointLandsOnTheSurfaceOnTheLeft()
    {
        Subassembly sa = Load();
        sa.ExternalParameters.GetParameter("Daylight").Value = "No";
        CorridorHost host = new CorridorHost(ExampleFile("road.xml"), "CL", "FG");
        host.Run(sa, 50, -1.0);
        Assert.False(Point(sa, 7).Exists);
        Assert.Equal(-8, Point(sa, 8).Offset, 9);
        Assert.Equal(92, host.OriginElevation + Point(sa, 8).Elevation, 9);
    }

    // Lane: point 2 Width along slope 0.75 from its origin, link 1-2 Top. Road: point 2 five along 0.75 (4 across, 3 up),
    // then the invoker (point 3) at point 2, Width 10, or with Repeat the invoker repeated twice, each pass at the last one's end
    static Subassembly MakeRoad(bool repeat)
    {
        Subassembly lane = new Subassembly { Name = "Lane" };
        lane.ExternalParameters.AddParameter(new InputParameter { Name = "Width", Value = "1" });
        lane.AddGeometry(new SlopeDistance { GeometryId = 1, PointId = "2", RefPoint = "1", Distance = @"\\XPWidth", Slope = "0.75" });
        lane.AddGeometry(new Link { GeometryId = 2, LinkId = "1", StartPointId = "1", EndPointId = "2", LinkCodes = "Top" });
        lane.InternalParameters.AddParameter(new InputParameter { Name = "Rise", Value = "6" });
        Subassembly road = new Subassembly { Name = "Road" };
        road.InternalParameters.AddParameter(new InputParameter { Name = "Got", Value = "0" });
        road.AddGeometry(new SlopeDistance { GeometryId = 1, PointId = "2", RefPoint = "1", Distance = "5", Slope = "0.75" });
        InvokeSubassemblyBase invoker = repeat ? new RepeatNTimes { n = "2" } : (InvokeSubassemblyBase)new InvokeSubassembly();
        invoker.GeometryId = 2;
        invoker.PointId = "3";
        invoker.RefPoint = "2";
        invoker.SubassemblyName = "Lane";
        road.AddGeometry(invoker);
        new SubassemblyCatalog { Items = new[] { lane, road } };
        invoker.GetDynamicProperties();
        invoker.SetProperty("Width", "10");
        return road;
    }

    [Fact]
    public void InvokedSubassemblyRunsAtItsInvokersPoint()
    {
        Subassembly road = MakeRoad(false);
        Assert.Null(new CorridorHost(ExampleFile("road.xml"), "CL", "FG").Run(road, 50, 1.0).AbortMessage);
        // the lane, Width 10 (8 across, 6 up), runs from point 2; its end is the invoker's point
        Assert.Equal(12, Point(road, 3).Offset, 9);
        Assert.Equal(9, Point(road, 3).Elevation, 9);
        ISaLinkBase top = road.GetLinksCollection().Single(l => l.Codes == "Top");
        Assert.Equal("Lane", top.InvokedSaName);
        Assert.Equal(4, top.GetAllPoints().First().Offset, 9);
        Assert.Equal(12, top.GetAllPoints().Last().Offset, 9);
    }

    [Fact]
    public void RepeaterChainsEachPassFromTheLastOnesEnd()
    {
        Subassembly road = MakeRoad(true);
        new CorridorHost(ExampleFile("road.xml"), "CL", "FG").Run(road, 50, 1.0);
        Assert.Equal(20, Point(road, 3).Offset, 9);
        Assert.Equal(15, Point(road, 3).Elevation, 9);
        Assert.Equal(new[] { 12.0, 20.0 }, road.GetLinksCollection().Where(l => l.Codes == "Top").Select(l => l.GetAllPoints().Last().Offset));
    }

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public void PostbacksRunInACorridorWhenNotAskedForInLayout(bool repeat)
    {
        Subassembly road = MakeRoad(repeat);
        dynamic invoker = road.GeometryList.GetItemsSource().Single(g => g.GeometryId == 2);
        invoker.PostbackVariableMappings = "Rise->Got";
        invoker.ApplyPostbacksInLayoutMode = "No";
        new CorridorHost(ExampleFile("road.xml"), "CL", "FG").Run(road, 50, 1.0);
        Assert.Equal("6", road.InternalParameters.GetParameter("Got").GetValue().ToString());
    }
}
