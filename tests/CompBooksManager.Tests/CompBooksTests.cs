using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Autodesk.Consulting.PELTELIN.CompBooksManager;
using Host;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CompBooksManager.Tests
{
    /// <summary>The add-in loaded in the host once (as AutoCAD loads it), with a drawing open.</summary>
    static class Plugin
    {
        public static readonly string Here = Path.Combine(Session.RepositoryRoot, "tests", "CompBooksManager.Tests");
        private static readonly Lazy<Tuple<Session, string>> started = new Lazy<Tuple<Session, string>>(() =>
        {
            // the templates beside the add-in's sources (the setting is relative to two folders above the DLL: this folder)
            Autodesk.Consulting.PELTELIN.CompBooksManager.Properties.Settings.Default.XLSPath =
                "../../003_AutodeskConsultingPELTELINCompBo/src/Templates";
            var session = new Session();
            session.Open(null);
            return Tuple.Create(session, session.Load(typeof(AcadCommands).Assembly));
        });

        public static Session Session => started.Value.Item1;
        public static string LoadOutput => started.Value.Item2;

        public static string NewFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "compbooks-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        public static HSSFWorkbook Read(string path)
        {
            using (FileStream stream = File.OpenRead(path)) return new HSSFWorkbook(stream);
        }

        public static ICell Cell(HSSFWorkbook book, string sheet, int row, int column) =>
            book.GetSheet(sheet).GetRow(row - 1)?.GetCell(column - 1);
    }

    public class CompBooksTests
    {
        private static readonly string PayItems = Path.Combine(Plugin.Here, "payitems.xml");

        /// <summary>Runs Peltelin_CompBooksReport, choosing the template, source and target in its dialog; returns what it printed
        /// (message boxes included: the host closes them, which answers No to a question).</summary>
        private static string Report(string template, string source, string target)
        {
            string printed = null;
            Dialogs.Run(() => printed = Plugin.Session.Run("Peltelin_CompBooksReport"), form =>
            {
                Dialogs.Find<ComboBox>(form, "reportComboBox").SelectedItem = template;
                Dialogs.Find<TextBox>(form, "sourceFileTextBox").Text = source;
                Dialogs.Find<TextBox>(form, "targetFolderTextBox").Text = target;
                Dialogs.Click(form, "generateButton");
            });
            return printed;
        }

        [Fact]
        public void StartUpLoadsWithLoggingThroughLog4Net()
        {
            Assert.Contains("PELTELIN CompBooksManager Loaded.", Plugin.LoadOutput);
            Assert.IsType<Common.Logging.Log4Net.Log4NetLoggerFactoryAdapter>(Common.Logging.LogManager.Adapter);
        }

        [Fact]
        public void AreaBookWritesOneWorkbookPerAreaGroupWithItsRowsAndRangeTotal()
        {
            string target = Plugin.NewFolder();

            string printed = Report("Florida700-050-01_Area_Computations.xls", PayItems, target);

            Assert.Equal(new[] { "0285-706.xls" }, Directory.GetFiles(target).Select(Path.GetFileName));
            Assert.Contains("[Reports Complete] Files written to " + target + ":\n0285-706.xls", printed);
            HSSFWorkbook book = Plugin.Read(Path.Combine(target, "0285-706.xls"));
            Assert.Equal(1, book.NumberOfSheets);
            Assert.Equal("0285 706", Plugin.Cell(book, "Sheet 1", 7, 18).StringCellValue);
            Assert.Equal("OPTIONAL BASE, BASE GROUP 06", Plugin.Cell(book, "Sheet 1", 9, 10).StringCellValue);
            Assert.Equal("(SY)", Plugin.Cell(book, "Sheet 1", 13, 11).StringCellValue);
            Assert.Equal("12+00.00 - 15+00.00", Plugin.Cell(book, "Sheet 1", 15, 2).StringCellValue);
            Assert.Equal("RT", Plugin.Cell(book, "Sheet 1", 15, 5).StringCellValue);
            Assert.Equal(13, Plugin.Cell(book, "Sheet 1", 15, 9).NumericCellValue);
            Assert.Equal(433.33, Plugin.Cell(book, "Sheet 1", 15, 11).NumericCellValue);
            Assert.Equal("SUM(K14:K32)", Plugin.Cell(book, "Sheet 1", 34, 11).CellFormula);
            Assert.Equal(700, Plugin.Cell(book, "Sheet 1", 34, 11).NumericCellValue, 6);
            Assert.Equal(700, Plugin.Cell(book, "Sheet 1", 35, 11).NumericCellValue, 6);
        }

        [Fact]
        public void ItemsBeyondTwoSheetsGetCopiedSheetsAndAGrandTotalOverAllSheets()
        {
            var items = new StringBuilder();
            for (int i = 1; i <= 50; i++)
                items.Append("<Area><baselineName>BL</baselineName><StaToSta>S" + i + "</StaToSta><side>LT</side><length>1</length>" +
                             "<width>1</width><quantity>" + i + "</quantity><remarks>AREA</remarks></Area>");
            string source = Path.Combine(Plugin.NewFolder(), "many.xml");
            File.WriteAllText(source, "<QTOProject><PayityemGroups><PayityemGroup><itemGroupID>0285 706</itemGroupID>" +
                "<itemGroupDescription>BASE</itemGroupDescription><unitOfMeasure>SY</unitOfMeasure><Items>" + items +
                "</Items></PayityemGroup></PayityemGroups></QTOProject>");
            string target = Plugin.NewFolder();

            Report("Florida700-050-01_Area_Computations.xls", source, target);

            HSSFWorkbook book = Plugin.Read(Path.Combine(target, "0285-706.xls"));
            Assert.Equal(new[] { "Sheet 1", "Sheet 2", "Sheet 3" }, Enumerable.Range(0, book.NumberOfSheets).Select(book.GetSheetName));
            Assert.Equal(19, Plugin.Cell(book, "Sheet 1", 32, 11).NumericCellValue);   // 19 rows on the first sheet
            Assert.Equal("S20", Plugin.Cell(book, "Sheet 2", 14, 2).StringCellValue);
            Assert.Equal("S46", Plugin.Cell(book, "Sheet 2", 40, 2).StringCellValue);   // 27 on each later one
            Assert.Equal("S50", Plugin.Cell(book, "Sheet 3", 17, 2).StringCellValue);
            Assert.Equal("0285 706", Plugin.Cell(book, "Sheet 3", 7, 18).StringCellValue);
            Assert.Equal(50 * 51 / 2, Plugin.Cell(book, "Sheet 1", 35, 11).NumericCellValue, 6);
        }

        [Fact]
        public void WeightBookTakesOnlyWeightGroupsAndTonsGoToTheWeightColumn()
        {
            string target = Plugin.NewFolder();

            Report("Florida700-050-06_Weight_Measure_or_Liquid Volume.xls", PayItems, target);

            Assert.Equal(new[] { "0334-1-13.xls" }, Directory.GetFiles(target).Select(Path.GetFileName));
            HSSFWorkbook book = Plugin.Read(Path.Combine(target, "0334-1-13.xls"));
            Assert.Equal("(TON)", Plugin.Cell(book, "Sheet 1", 13, 11).StringCellValue);
            Assert.Equal(80.25, Plugin.Cell(book, "Sheet 1", 14, 11).NumericCellValue);
            Assert.Null(Plugin.Cell(book, "Sheet 1", 14, 12));
            Assert.Equal(120.5, Plugin.Cell(book, "Sheet 1", 34, 11).NumericCellValue, 6);
        }

        [Fact]
        public void SummaryListsEveryGroupInOneWorkbook()
        {
            string target = Plugin.NewFolder();

            Report("Florida700-050-10_Pay_Item_Summary.xls", PayItems, target);

            HSSFWorkbook book = Plugin.Read(Path.Combine(target, "Florida700-050-10_Pay_Item_Summary.xls"));
            Assert.Equal("0520 1 10", Plugin.Cell(book, "Sheet 1", 7, 2).StringCellValue);
            Assert.Equal("CONCRETE CURB AND GUTTER, TYPE F", Plugin.Cell(book, "Sheet 1", 7, 4).StringCellValue);
            Assert.Equal("LF", Plugin.Cell(book, "Sheet 1", 7, 8).StringCellValue);
            Assert.Equal(120.5, Plugin.Cell(book, "Sheet 1", 8, 10).NumericCellValue);
            Assert.Null(Plugin.Cell(book, "Sheet 1", 9, 2));
        }

        [Fact]
        public void NotAnsweringYesToReplaceLeavesExistingFilesAlone()
        {
            string target = Plugin.NewFolder();
            File.WriteAllText(Path.Combine(target, "0520-1-10.xls"), "mine");

            string printed = Report("Florida700-050-02_Curb_and_Gutter_Computations.xls", PayItems, target);

            Assert.Contains("[Replace Files] These files already exist and will be replaced:\n0520-1-10.xls", printed);
            Assert.DoesNotContain("Files written", printed);
            Assert.Equal("mine", File.ReadAllText(Path.Combine(target, "0520-1-10.xls")));
        }

        [Fact]
        public void SelectorRefusesAMissingSourceFile()
        {
            string target = Plugin.NewFolder();
            string printed = null;
            Dialogs.Run(() => printed = Plugin.Session.Run("Peltelin_CompBooksReport"), form =>
            {
                Dialogs.Find<TextBox>(form, "sourceFileTextBox").Text = Path.Combine(target, "none.xml");
                Dialogs.Find<TextBox>(form, "targetFolderTextBox").Text = target;
                Dialogs.Click(form, "generateButton");
                Dialogs.Click(form, "closeButton");
            });

            Assert.Contains("[Computation Books] The pay item file does not exist.", printed);
            Assert.Empty(Directory.GetFiles(target));
        }
    }
}
