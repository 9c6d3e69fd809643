using System.IO;
using System.Linq;
using System.Xml.Serialization;
using BelviRen;
using BelviRen.GsaGeometry;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry.Points_Complex;
using BelviRen.GsaGeometry.Strings;
using Xunit;

public class ModelTests
{
    [Fact]
    public void SubassemblySurvivesXmlRoundTrip()
    {
        Subassembly sa = new Subassembly { Name = "Ditch" };
        sa.AddGeometry(new SlopeDistance { GeometryId = 1, PointId = "1", RefPoint = "0", Distance = "5", Slope = "-0.5" });
        sa.AddGeometry(new ComplexLinkExtremaByProjectionToSlope { GeometryId = 2, PointId = "2", RefPoint = "1" });

        XmlSerializer serializer = new XmlSerializer(typeof(Subassembly));
        StringWriter writer = new StringWriter();
        serializer.Serialize(writer, sa);
        Subassembly back = (Subassembly)serializer.Deserialize(new StringReader(writer.ToString()));

        GsaGeometryBase[] items = back.GeometryList.Items;
        Assert.Equal("Ditch", back.Name);
        Assert.IsType<Origin>(items[0]);
        SlopeDistance sd = Assert.IsType<SlopeDistance>(items[1]);
        Assert.Equal("-0.5", sd.Slope);
        Assert.IsType<ComplexLinkExtremaByProjectionToSlope>(items[2]);
        Assert.Same(back, sd.GetParentSubassembly());
    }

    [Fact]
    public void RemovingAndInsertingAComponentRenumbersEveryPointReferenceOfAField()
    {
        // points 2 to 11 from components 1 to 10; 11 names points 10 and 11 in one field, whose first id changes digit count
        Subassembly sa = new Subassembly();
        for (int i = 1; i <= 10; i++)
            sa.AddGeometry(new SlopeDistance { GeometryId = i, PointId = (i + 1).ToString(), RefPoint = "1", Distance = "1", Slope = "0" });
        CombineMultipleStrings combine = new CombineMultipleStrings { GeometryId = 11, RefPoint = "11", Values = @"\\PT(10).OFFSET|\\PT(11).OFFSET" };
        sa.AddGeometry(combine);
        sa.RemoveComponent(1, false);
        Assert.Equal(@"\\PT(9).OFFSET|\\PT(10).OFFSET", combine.Values);
        sa.InsertComponent(new SlopeDistance { PointId = "2", RefPoint = "1", Distance = "1", Slope = "0" }, 1);
        Assert.Equal(@"\\PT(10).OFFSET|\\PT(11).OFFSET", combine.Values);
    }

    [Fact]
    public void JsonHooksKeepARealConcurrentStation()
    {
        // only a NaN station is written as a token; a real one is written and kept as it is
        Subassembly sa = new Subassembly { InvokedConcurrentStation = 125.5 };
        sa.OnBeforeSerialize();
        sa.OnAfterSerialize();
        Assert.Equal(125.5, sa.InvokedConcurrentStation);
    }

    [Fact]
    public void EditionsGateTheComponents()
    {
        Assert.Equal(new[] { typeof(Origin) }, GeometryTypeCodeHelper.GetAllTypes(FeatureSetEnum.Unlicensed));   // only the origin
        var basic = GeometryTypeCodeHelper.GetAllTypes(FeatureSetEnum.BasicEdition);
        Assert.Contains(typeof(SlopeDistance), basic);
        Assert.DoesNotContain(typeof(CombineMultipleStrings), basic);
        Assert.Contains(typeof(CombineMultipleStrings), GeometryTypeCodeHelper.GetAllTypes(FeatureSetEnum.ProfessionalEdition));
    }

    [Fact]
    public void QuickSerializeRestoresTheSameComponent()
    {
        foreach (GsaGeometryBase component in new GsaGeometryBase[] { new AngleOffset { GeometryId = 3 }, new InterpolatedPoint { GeometryId = 3 } })
        {
            GsaGeometryBase back = GsaGeometryHelper.QuickDeserialize(component.QuickSerialize());
            Assert.IsType(component.GetType(), back);
            Assert.Equal(3, back.GeometryId);
        }
    }
}
