using System.IO;
using System.Linq;
using System.Xml.Serialization;
using BelviRen;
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

    static Subassembly Load()
    {
        using (StreamReader reader = new StreamReader(ExampleFile("roadside.xml")))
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
}
