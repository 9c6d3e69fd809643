using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DSTPropertyUpdaterCore;
using Host;
using Xunit;

namespace DSTPropertyUpdaterCore.Tests
{
    public class UpdateSheetSetsTests
    {
        private static readonly string Data = Path.Combine(Session.RepositoryRoot, "tests", "DSTPropertyUpdaterCore.Tests", "Project");

        // The command reads the fixed C:\Projects\NewProjectLocationInfo.xml: under MONO_IOMAP it lies under the current folder.
        // The host prints and closes the message box.
        private static string RunIn(string folder)
        {
            string before = Environment.CurrentDirectory;
            try
            {
                Environment.CurrentDirectory = folder;
                var session = new Session();
                session.Load(typeof(UpdateDefaultSheetSets).Assembly);
                return session.Run("UpdateSheetSets");
            }
            finally
            {
                Environment.CurrentDirectory = before;
            }
        }

        private static string NewProject()
        {
            string folder = Path.Combine(Path.GetTempPath(), "dst-" + Guid.NewGuid().ToString("N"));
            string projects = Path.Combine(folder, "C:", "Projects");
            Directory.CreateDirectory(Path.Combine(projects, "P1", "Data"));
            File.Copy(Path.Combine(Data, "NewProjectLocationInfo.xml"), Path.Combine(projects, "NewProjectLocationInfo.xml"));
            File.Copy(Path.Combine(Data, "ProjectProperties.xml"), Path.Combine(projects, "P1", "ProjectProperties.xml"));
            File.Copy(Path.Combine(Data, "PELTELIN GEOLOGIST.dst"), Path.Combine(projects, "P1", "Data", "PELTELIN GEOLOGIST.dst"));
            File.Copy(Path.Combine(Data, "OTHER.dst"), Path.Combine(projects, "P1", "Data", "OTHER.dst"));
            return folder;
        }

        private static Dictionary<string, string> Properties(XElement set) =>
            set.Elements("Property").ToDictionary(p => (string)p.Attribute("Name"), p => (string)p.Attribute("Value"));

        [Fact]
        public void FillsTheProjectIntoTheStandardSheetSetsOnly()
        {
            string folder = NewProject();
            string data = Path.Combine(folder, "C:", "Projects", "P1", "Data");

            string printed = RunIn(folder);

            XElement set = XElement.Load(Path.Combine(data, "PELTELIN GEOLOGIST.dst"));
            Dictionary<string, string> values = Properties(set);
            Assert.Equal("123456-7-52-01", values["FPID1"]);
            Assert.Equal("ALACHUA", values["County1"]);
            Assert.Equal("DUVAL", values["County2"]);
            Assert.Equal("NONE", values["County3"]);      // a third location is missing: the template's value stays
            Assert.Equal("26", values["CountyNumber1"]);
            Assert.Equal("J. Smith", values["PELTELINProjectManager"]);
            Assert.Equal("template", values["ProjectDescription"]); // a sheet-set property, not a sheet property
            Assert.Equal("9, 60", values["RoadNumber"]);
            Assert.Equal("false", (string)set.Attribute("PromptForDwt"));
            // new sheets go to the project's Data folder
            Assert.Equal(Path.Combine(folder, "C:", "Projects", "P1") + "\\Data", (string)set.Attribute("NewSheetLocation"));
            Assert.Equal("", Properties(XElement.Load(Path.Combine(data, "OTHER.dst")))["FPID1"]);
            Assert.Contains("[Update Project Default DST Files] Project DST files Successfully Updated.", printed);
        }
    
        [Fact]
        public void ASheetSetThatFailsToOpenIsSkippedAndTheOthersAreStillFilled()
        {
            string folder = NewProject();
            string data = Path.Combine(folder, "C:", "Projects", "P1", "Data");
            File.WriteAllText(Path.Combine(data, "PELTELIN ARCHTECTURAL.dst"), "<NotASheetSet />");
            File.Copy(Path.Combine(data, "PELTELIN GEOLOGIST.dst"), Path.Combine(data, "PELTELIN SURVEYING.dst"));

            string printed = RunIn(folder);

            Assert.Equal("<NotASheetSet />", File.ReadAllText(Path.Combine(data, "PELTELIN ARCHTECTURAL.dst")));
            Assert.Equal("123456-7-52-01", Properties(XElement.Load(Path.Combine(data, "PELTELIN SURVEYING.dst")))["FPID1"]);
            Assert.Equal("123456-7-52-01", Properties(XElement.Load(Path.Combine(data, "PELTELIN GEOLOGIST.dst")))["FPID1"]);
            // the failure is shown, naming the set and why, and no success is claimed
            Assert.Single(printed.Split('\n'), l => l.StartsWith("[Update Project Default DST Files]"));
            Assert.Contains("[Update Project Default DST Files] PELTELIN ARCHTECTURAL.dst was not updated:", printed);
            Assert.Contains("is not a sheet set file.", printed);
            Assert.DoesNotContain("Successfully Updated", printed);
        }
    }
}
