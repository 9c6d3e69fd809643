using System.IO;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;
using PELTELIN.CADD.Common.Xml.Data;
using Xunit;

namespace PELTELIN.CADD.Common.Tests
{
    public class BoreHolesXmlDataTests
    {
        [Fact]
        public void Serialised_boreholes_carry_the_Alignment_attribute_that_054_reads_and_read_back_whole()
        {
            var data = new BoreHolesXmlData();
            var b1 = new BoreHole { BoreholeId = "B-1", Alignment = "CL-1" };
            b1.Strata.Add(new Stratum { StratumId = "S1", Depth = 4.5 });
            b1.LabTests.Add(new LabTest { SampleNumber = "1" });
            b1.LabTests[0].CustomLabels.Add(new BoreHoleCustomLabel { Label = "Note", Value = "wet" });
            data.BoreHoles.Add(b1);
            data.BoreHoles.Add(new BoreHole { BoreholeId = "B-2" });
            var serializer = new XmlSerializer(typeof(BoreHolesXmlData));
            var text = new StringWriter();
            serializer.Serialize(text, data);

            // 054's ValidateAlignments: document.Descendants("BoreHole").Select(item => item.Attribute("Alignment").Value)
            Assert.Equal(new[] { "CL-1", "" }, XDocument.Parse(text.ToString()).Descendants("BoreHole").Select(item => item.Attribute("Alignment").Value));
            var back = (BoreHolesXmlData)serializer.Deserialize(new StringReader(text.ToString()));
            Assert.Equal(("B-1", "CL-1", 4.5), (back.BoreHoles[0].BoreholeId, back.BoreHoles[0].Alignment, back.BoreHoles[0].Strata.Single().Depth));
            Assert.Equal("wet", back.BoreHoles[0].LabTests.Single().CustomLabels.Single().Value);
            Assert.Equal("", back.BoreHoles[1].Location.Elevation);
        }
    }
}
