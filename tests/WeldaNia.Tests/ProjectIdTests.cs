using System.IO;
using System.Xml.Linq;
using System.Xml.Serialization;
using Xunit;

namespace WeldaNia.Tests
{
    public class ProjectIdTests
    {
        private static ProjectIdXMLData NewProjectId()
        {
            ProjectIdXMLData projectId = new ProjectIdXMLData();
            projectId.Identification.Financial.Item = "123456";
            projectId.Identification.Financial.Segment = "1";
            projectId.Identification.Financial.PhaseGroup = "5";
            projectId.Identification.Financial.PhaseType = "2";
            projectId.Identification.Financial.Sequence = "01";
            projectId.Identification.FederalAidNumber.FANType = "I: INTERSTATE";
            projectId.Identification.Contract.Date = "3/7/2021";
            projectId.Location.Segments.Segment.Add(new ProjectIdXMLData.SegmentXmlData { CountyCode = "07", Section = "030", SubSection = "001", BegMilePost = "1.5", EndMilePost = "2.25" });
            projectId.Disciplines.Roadway = true;
            projectId.Bridges.BridgeData.Add(new ProjectIdXMLData.BridgeXmlData { Number = "120001", On = "SR 80", Over = "River" });
            return projectId;
        }

        [Fact]
        public void SavedFileIsIn321FormatAndReadsBackToTheSameModel()
        {
            string file = Path.Combine(TempFolder.Create(), "projectId.xml");
            using (ProjectIdXMLUtilities utilities = new ProjectIdXMLUtilities())
            {
                utilities.SerializeProjectIdXMLFile(NewProjectId(), file);
                XElement root = XDocument.Load(file).Root;
                Assert.Null(root.Attribute("XMLVersion"));
                Assert.Equal("7", root.Element("Location").Element("Segments").Element("Segment").Element("County").Value);

                ProjectIdXMLData read = utilities.DeserializeProjectIdXMLFile(file);
                ProjectIdXMLData.SegmentXmlData segment = read.Location.Segments.Segment[0];
                Assert.Equal("123456-1-52-01", read.GetFinancialProjectId());
                Assert.Equal("I: INTERSTATE", read.Identification.FederalAidNumber.FANType);
                Assert.Equal("2021-03-07", read.Identification.Contract.Date);
                Assert.Equal(new[] { "07", "Hendry", "030", "001", "1.5", "2.25" }, new[] { segment.CountyCode, segment.CountyName, segment.Section, segment.SubSection, segment.BegMilePost, segment.EndMilePost });
                Assert.True(read.Disciplines.Roadway);
                Assert.False(read.Disciplines.Soils);
                Assert.Equal("River", read.Bridges.BridgeData[0].Over);
            }
        }

        [Fact]
        public void A40FileIsReadAsWritten()
        {
            string file = Path.Combine(TempFolder.Create(), "projectId.xml");
            ProjectIdXMLData projectId = NewProjectId();
            projectId.CreateDateTime = "2020-01-02T03:04:05";
            projectId.Location.Segments.Segment[0].CountyName = "Written";
            using (StreamWriter writer = new StreamWriter(file))
            {
                new XmlSerializer(typeof(ProjectIdXMLData)).Serialize(writer, projectId);
            }
            using (ProjectIdXMLUtilities utilities = new ProjectIdXMLUtilities())
            {
                ProjectIdXMLData read = utilities.DeserializeProjectIdXMLFile(file);
                Assert.Equal("2020-01-02T03:04:05", read.CreateDateTime);
                Assert.Equal("Written", read.Location.Segments.Segment[0].CountyName);
            }
        }

        [Fact]
        public void AFileNamedLikeTheTempFileIsKeptAfterReading()
        {
            string file = TempFolder.Create() + "\\ProjectId40.xml";
            using (StreamWriter writer = new StreamWriter(file))
            {
                new XmlSerializer(typeof(ProjectIdXMLData)).Serialize(writer, NewProjectId());
            }
            using (ProjectIdXMLUtilities utilities = new ProjectIdXMLUtilities())
            {
                Assert.Equal("123456-1-52-01", utilities.DeserializeProjectIdXMLFile(file).GetFinancialProjectId());
            }
            Assert.True(File.Exists(file));
        }

        [Fact]
        public void A321FileIsTranslatedTo40()
        {
            string file = Path.Combine(TempFolder.Create(), "projectId.xml");
            File.WriteAllText(file, @"<PELTELINProjectID ProjectType=""PELTELIN"">
  <Identification><Contract><Date><Year>2015</Year><Month>3</Month><Day>7</Day></Date><Consultant>NO</Consultant></Contract></Identification>
  <Location><Segments><Segment><County>7</County><SectionSubSection>123456</SectionSubSection></Segment><Segment><County>19</County></Segment></Segments></Location>
  <Disciplines><Soils>NO</Soils><Survey>YES</Survey></Disciplines>
</PELTELINProjectID>");
            using (ProjectIdXMLUtilities utilities = new ProjectIdXMLUtilities())
            {
                ProjectIdXMLData read = utilities.DeserializeProjectIdXMLFile(file);
                Assert.Equal("2015-03-07", read.Identification.Contract.Date);
                Assert.True(read.Identification.Contract.InHouse);
                Assert.Equal(new[] { "07", "Hendry", "123", "456" }, new[] { read.Location.Segments.Segment[0].CountyCode, read.Location.Segments.Segment[0].CountyName, read.Location.Segments.Segment[0].Section, read.Location.Segments.Segment[0].SubSection });
                Assert.Equal("19", read.Location.Segments.Segment[1].CountyCode);
                Assert.Equal("", read.Location.Segments.Segment[1].CountyName);
                Assert.False(read.Disciplines.Soils);
                Assert.True(read.Disciplines.Survey);
            }
            Assert.False(File.Exists("ProjectId40.xml"));
        }

        [Fact]
        public void FinancialProjectIdIsReadFromTheProjectFolder()
        {
            string project = TempFolder.Create();
            Directory.CreateDirectory(Path.Combine(project, "_meta_info"));
            File.WriteAllText(Path.Combine(project, "_meta_info", "projectId.xml"),
                "<PELTELINProjectID><Identification><Financial><Item>123</Item><Segment>4</Segment><PhaseGroup>5</PhaseGroup><PhaseType>2</PhaseType><Sequence>01</Sequence></Financial></Identification></PELTELINProjectID>");

            Assert.Equal("123-4-52-01", ProjectIdXMLUtilities.GetFinancialProjectId(project));
        }

        [Fact]
        public void FederalAidNumberPutsTheImprovementFirst()
        {
            ProjectIdXMLData projectId = new ProjectIdXMLData();
            Assert.Equal("--A: STATEWIDE", projectId.GetFederalAidNumber());
            projectId.Identification.FederalAidNumber.FANRoute = "1234";
            projectId.Identification.FederalAidNumber.FANImprovement = "567";
            Assert.Equal("567-1234-A: STATEWIDE", projectId.GetFederalAidNumber());
        }

        [Theory]
        [InlineData("3/7/2021", "2021-03-07")]
        [InlineData("2021-03-07", "2021-03-07")]
        public void ContractDateIsStoredYearFirst(string given, string stored)
        {
            ProjectIdXMLData.ContractXmlData contract = new ProjectIdXMLData.ContractXmlData { Date = given };
            Assert.Equal(stored, contract.Date);
        }

        [Fact]
        public void ValueMapsGiveLabelsAndCountyNames()
        {
            Assert.Equal(new object[] { "I: INTERSTATE" }, vmf.vmf1_inputtoresult.Create("I"));
            Assert.Equal(new object[] { "Unauthorized Type" }, vmf.vmf1_inputtoresult.Create("?"));
            Assert.Equal(new object[] { "Charlotte" }, vmf.vmf2_inputtoresult.Create("01"));
            Assert.Empty(vmf.vmf2_inputtoresult.Create("1"));
        }
    }
}
