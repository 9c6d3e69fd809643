using System;
using System.IO;
using Xunit;

namespace WeldaNia.Tests
{
    public class UtilitiesTests
    {
        [Fact]
        public void CountiesAndSheetComponentsComeFromTheEmbeddedFiles()
        {
            CountiesXMLData counties = Utilities.GetFloridaCounties();
            Assert.Equal(67, counties.CountiesList.Count);
            Assert.Equal("01", counties.CountiesList[0].CountyCode);
            Assert.Equal("Charlotte", counties.CountiesList[0].CountyName);

            ComponentsXMLData components = Utilities.GetDefaultSheetComponents();
            Assert.Equal(12, components.ComponentsList.Count);
            Assert.Equal("99", components.ComponentsList[11].ReferrenceId);
            Assert.Equal("Unknown", components.ComponentsList[11].ComponentName);
        }

        [Theory]
        [InlineData("-1.5", true)]
        [InlineData(".5", false)]
        [InlineData("123456.7", false)]
        [InlineData("1.2.3", false)]
        public void DecimalFormatNeedsOneToFiveDigitsBeforeTheDot(string text, bool expected)
        {
            Assert.Equal(expected, Utilities.IsDecimalFormat(text));
        }

        [Fact]
        public void NumbersBeyondIntegerRangeAreNotNumeric()
        {
            Assert.True(Utilities.IsNumeric("123"));
            Assert.False(Utilities.IsNumeric("12345678901"));
            Assert.True(Utilities.IsDecimal("1.25"));
        }

        [Fact]
        public void Sha1IsGroupedInEightsOrTheErrorIsReturned()
        {
            string file = Path.Combine(TempFolder.Create(), "abc.txt");
            File.WriteAllText(file, "abc");
            Assert.Equal("A9993E36-4706816A-BA3E2571-7850C26C-9CD0D89D", Utilities.GetFormattedSHA1HashCode(file));
            Assert.Contains("missing.txt", Utilities.GetFormattedSHA1HashCode(Path.Combine(Path.GetDirectoryName(file), "missing.txt")));
        }

        [Fact]
        public void DateAndTimeStringsFormatAndUnformat()
        {
            Assert.Equal("2024/03/05", Utilities.GetFormattedDateString("20240305"));
            Assert.Equal("", Utilities.GetFormattedDateString("2024035"));
            Assert.Equal("09:05:07.042", Utilities.GetFormattedTimeString("090507042"));
            Assert.Equal("090507042", Utilities.GetUnformattedTimeString("09:05:07.042"));
            string stamp = Utilities.GetDateStamp();
            Assert.Equal(stamp, Utilities.GetFormattedDateString(Utilities.GetUnformattedDateString(stamp)));
            Assert.Matches(@"^\(\d{2}-\d{2}-\d{4} \d{1,2}hr \d{1,2}min \d{1,2}sec\)$", Utilities.GetDateTimeFileTag());
        }

        [Fact]
        public void ProjectStructureNeedsTheProjectIdAndManifestFiles()
        {
            string strung = TempFolder.Create();
            string project = Path.Combine(strung, "A");
            Directory.CreateDirectory(Path.Combine(project, "_meta_info"));
            Directory.CreateDirectory(Path.Combine(strung, "B"));
            File.WriteAllText(Path.Combine(project, "_meta_info", "projectId.xml"), "");
            Assert.False(Utilities.IsValidProjectStructure(project));
            Assert.False(Utilities.IsStrungProject(strung));

            File.WriteAllText(Path.Combine(project, "_meta_info", "manifest.xml"), "");
            Assert.True(Utilities.IsValidProjectStructure(project));
            Assert.True(Utilities.IsStrungProject(strung));
            Assert.Equal(new[] { project }, Utilities.GetStrungProjectDirectories(strung));
        }

        [Fact]
        public void LogFileIsCreatedWithItsFolderAndAppended()
        {
            string log = Path.Combine(TempFolder.Create(), "logs", "run.log");
            Utilities.WriteToLogFile(log, "first");
            Utilities.WriteToLogFile(log, "second", new InvalidOperationException("broken"));
            string text = File.ReadAllText(log);
            Assert.Contains("Message: first", text);
            Assert.Contains("Message: second", text);
            Assert.Contains("Exception: broken", text);
        }

        [Fact]
        public void SheetSetFilesLeaveOutTheMasterTemplate()
        {
            string project = TempFolder.Create();
            Directory.CreateDirectory(Path.Combine(project, "DATA"));
            File.WriteAllText(Path.Combine(project, "DATA", "PELTELIN Master Sheet Set Template.dst"), "");
            File.WriteAllText(Path.Combine(project, "DATA", "roadway.dst"), "");
            File.WriteAllText(Path.Combine(project, "plot.ps"), "");

            Assert.Equal(new[] { Path.Combine(project, "DATA", "roadway.dst").ToUpper() }, AutoCAD_File_Utilities.GetSheetSetFilesList(project));
            Assert.Equal(new[] { Path.Combine(project, "plot.ps").ToUpper() }, AutoCAD_File_Utilities.GetPostscriptFilesList(project));
        }

        [Fact]
        public void SystemInfoIsWrittenToTheConsole()
        {
            TextWriter console = Console.Out;
            StringWriter output = new StringWriter();
            Console.SetOut(output);
            try
            {
                new SystemInfoUtilities().WriteSystemInfoToConsole();
            }
            finally
            {
                Console.SetOut(console);
            }
            Assert.Contains("MachineName: " + Environment.MachineName, output.ToString());
        }
    }
}
