using System;
using System.IO;
using ClosedXML.Excel;
using Xunit;

namespace LayerRules.Tests
{
    public class LayerRulesTests : IDisposable
    {
        // Rule_Level: A Deleted, D Critical, E rule number, G level name.
        static readonly string[][] Levels =
        {
            new[] { "Deleted", "", "", "Critical", "Rule", "", "Level" },
            new[] { "", "", "", "Yes", "R1", "", "C-ROAD" },
            new[] { "", "", "", "", "R2", "", "All_Levels" },
            new[] { "X", "", "", "Yes", "R3", "", "C-OLD" },
            new[] { "", "", "", "", "R4", "", "C-TOPO" },
        };
        // Rule_Filename: A critical flag, C description, D file pattern, G rule number, I must be empty.
        static readonly string[][] Files =
        {
            new[] { "Critical", "", "Description", "Pattern", "", "", "Rule", "", "Retired" },
            new[] { "Y", "", "Roadway plan", "RD%", "", "", "R1", "", "" },
            new[] { "", "", "Cross sections", "XS*01", "", "", "R2", "", "" },
            new[] { "", "", "Old", "OLD", "", "", "R3", "", "" },
            new[] { "", "", "Topo", "x#TOP", "", "", "R4", "", "" },
            new[] { "Y", "", "Quantities", "QQ.dwg", "", "", "R9", "", "" },
            new[] { "Y", "", "Retired", "ZZ%", "", "", "R1", "", "2019" },
        };

        readonly string root = Path.Combine(Path.GetTempPath(), "layerrules" + Guid.NewGuid().ToString("N").Substring(0, 8));

        public LayerRulesTests() => Directory.CreateDirectory(root);

        public void Dispose() => Directory.Delete(root, true);

        // Writes the workbook as Excel does: blank cells inside the table are stored (they carry the table's style).
        string WriteStandards(string path, bool withFileSheet = true)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            using (var wb = new XLWorkbook())
            {
                AddSheet(wb, "Rule_Level", Levels);
                if (withFileSheet) AddSheet(wb, "Rule_Filename", Files);
                wb.SaveAs(path);
            }
            return path;
        }

        static void AddSheet(XLWorkbook wb, string name, string[][] rows)
        {
            IXLWorksheet ws = wb.Worksheets.Add(name);
            for (int r = 0; r < rows.Length; r++)
                for (int c = 0; c < rows[r].Length; c++)
                {
                    IXLCell cell = ws.Cell(r + 1, c + 1);
                    if (rows[r][c] != "") cell.Value = rows[r][c];
                    cell.Style.Border.OutsideBorder = XLBorderStyleValues.Thin;
                }
        }

        classLayerRules Load() => new classLayerRules(WriteStandards(Path.Combine(root, "MasterStandards.xlsx")));

        [Fact]
        public void IsLayerValid_MatchesTheLayersOwnRulesThenAllLevels()
        {
            classLayerRules rules = Load();

            Assert.Equal("True", rules.Status);
            Assert.Equal(Path.Combine(root, "MasterStandards.xlsx"), rules.Database);
            Assert.True(rules.isLayerValid("c-road", "RD12.dwg"));
            Assert.True(rules.isLayerValid("C-ROAD", "XS22.dwg"));      // through All_Levels
            Assert.False(rules.isLayerValid("C-ROAD", "TOP.dwg"));
            Assert.False(rules.isLayerValid("C-OLD", "OLD.dwg"));       // a deleted level's rules are skipped
            Assert.True(rules.isLayerValid(" ", "anything.dwg"));       // a blank layer is valid
        }

        [Theory]
        [InlineData("rd12.dwg", true)]    // "RD%": digits right after the prefix
        [InlineData("rdx1.dwg", false)]   //        the first digit comes later
        [InlineData("xs99.dwg", true)]    // "XS*01": the text from '*' on is dropped
        [InlineData("top.dwg", true)]     // "x#TOP": only the text after '#' counts
        [InlineData("b12top.dwg", true)]  // a leading "b" and its digits are skipped
        [InlineData("qq.dwg", false)]     // its rule number has no level
        [InlineData("zz1.dwg", false)]    // a row with column I filled is not loaded
        public void IsFilenameValid_FollowsThePatternRules(string fname, bool valid)
        {
            Assert.Equal(valid, Load().isFilenameValid(fname));
        }

        [Fact]
        public void CriticalFiles_ComeFromFlaggedRowsWithOrWithoutALevel()
        {
            classLayerRules rules = Load();

            Assert.True(rules.isCritical("RD7.dwg"));
            Assert.True(rules.isCritical("QQ.dwg"));
            Assert.False(rules.isCritical("XS01.dwg"));
            Assert.False(rules.isCritical("ZZ1.dwg"));
            Assert.True(rules.Critical("qq.DWG"));       // exact name, any case
            Assert.False(rules.Critical("RD7.dwg"));     // no wildcards
        }

        [Fact]
        public void IsCriticalLayer_GivesTheLevelsCriticalText()
        {
            classLayerRules rules = Load();

            Assert.Equal("Yes", rules.isCriticalLayer("c-road"));
            Assert.Equal("Yes", rules.isCriticalLayer("C-OLD"));        // deleted levels too
            Assert.Equal("", rules.isCriticalLayer("C-TOPO"));
            Assert.Equal("", rules.isCriticalLayer("NO-SUCH"));
        }

        // The variable names a root folder; the path below it is joined with backslashes (MONO_IOMAP=all, build/test.sh).
        [Fact]
        public void ANameThatIsNoFile_IsTheEnvironmentVariableOfTheRootFolder()
        {
            WriteStandards(Path.Combine(root, "Support", "QC", "MasterStandards.xlsx"));
            Environment.SetEnvironmentVariable("LAYERRULES_TEST_ROOT", root);
            try
            {
                classLayerRules rules = new classLayerRules("LAYERRULES_TEST_ROOT");

                Assert.Equal("True", rules.Status);
                Assert.Equal(Path.Combine(root, "Support\\QC\\MasterStandards.xlsx"), rules.Database);
                Assert.True(rules.isCritical("RD7.dwg"));
            }
            finally { Environment.SetEnvironmentVariable("LAYERRULES_TEST_ROOT", null); }
        }

        [Fact]
        public void NoStandards_ReportsInStatus_AndAcceptsEveryLayer()
        {
            classLayerRules rules = new classLayerRules("LAYERRULES_UNSET_VARIABLE");

            Assert.NotEqual("True", rules.Status);
            Assert.True(rules.isLayerValid("C-ROAD", "nothing.dwg"));
            Assert.Equal("False", rules.isCriticalLayer("C-ROAD"));
            Assert.False(rules.isFilenameValid("RD12.dwg"));
            Assert.False(rules.Critical("QQ.dwg"));
        }

        [Fact]
        public void AMissingRuleSheet_FailsTheLoad()
        {
            classLayerRules rules = new classLayerRules(WriteStandards(Path.Combine(root, "NoFiles.xlsx"), withFileSheet: false));

            Assert.Equal("Sequence contains no elements", rules.Status);
            Assert.Null(rules.LevelRulesFileData);
        }
    }
}
