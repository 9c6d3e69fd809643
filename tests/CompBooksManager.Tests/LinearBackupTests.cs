using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Consulting.PELTELIN.CompBooksManager;
using NPOI.HSSF.UserModel;
using Xunit;

namespace CompBooksManager.Tests
{
    public class LinearBackupTests
    {
        private static readonly string Drawing = Path.Combine(Plugin.Here, "linear.xml");

        /// <summary>Runs the command on a fresh copy of the drawing, answering its dialogs; returns what it printed.</summary>
        private static string Run(string command, string report, bool addAreaLabel = false)
        {
            string printed = null;
            Dialogs.Run(() => printed = Plugin.Session.Run(command), form =>
            {
                if (form is LinearBackupReportAddLabels)
                {
                    Dialogs.Find<ComboBox>(form, "layerComboBox").SelectedIndex = 1;   // LABELS
                    Dialogs.Find<CheckBox>(form, "addAreaLabelCheckBox").Checked = addAreaLabel;
                    Dialogs.Click(form, "okButton");
                }
                else if (form is LinearBackupReportForm)
                {
                    Dialogs.Find<TextBox>(form, "databaseFileNameTextBox").Text = Path.Combine(Plugin.Here, "payitems.xml");
                    Dialogs.Click(form, "okButton");
                }
                else Dialogs.Save(form, report);
            });
            return printed;
        }

        private static string Cell(HSSFWorkbook book, string sheet, int row, int column) =>
            Plugin.Cell(book, sheet, row, column)?.ToString();

        [Fact]
        public void AddLabelsPutsIdAndAreaTextsOnUnlabelledHatchesLinkedByXData()
        {
            Plugin.Session.Open(Drawing);

            string printed = Run("Peltelin_LinearBackupReport_AddLabels", null, addAreaLabel: true);

            Assert.Contains("Found 1 hatches with labels.", printed);
            Assert.Contains("Added 6 labels.", printed);
            string list = Plugin.Session.Run("LIST", "ALL", "");
            // A1: 60 x 30 ft, labelled at the middle of its extents, the area 1.25 text heights (12) lower, in square yards
            Assert.Contains("DBText handle=" + Handle(list, "ID 5c") + " layer=LABELS text=ID 5c position=80,25,0 height=12", list);
            Assert.Contains("layer=LABELS text=200.00 SY position=80,10,0 height=12", list);
            string hatch = list.Substring(list.IndexOf("Hatch handle=A1"), list.IndexOf("Hatch handle=A2") - list.IndexOf("Hatch handle=A1"));
            Assert.Contains("AlignmentId=1A", hatch);
            Assert.Contains("AreaId=5c", hatch);
            Assert.Contains("TextHandle=" + Handle(list, "200.00 SY"), hatch);
            Assert.Equal(2, list.Split('\n').Count(l => l.Contains("HatchHandle=A1")));
            Assert.Single(list.Split('\n'), l => l.Contains("HatchHandle=A3"));   // labelled before: nothing added
        }

        [Fact]
        public void AddLabelsGoesOnAfterTheHeightPickIsCancelled()
        {
            Plugin.Session.Open(Drawing);

            string printed = null;
            Dialogs.Run(() => printed = Plugin.Session.Run("Peltelin_LinearBackupReport_AddLabels"), form =>
            {
                Dialogs.Find<ComboBox>(form, "layerComboBox").SelectedIndex = 1;
                Dialogs.Click(form, "textHeightButton");   // the script has no distance: the prompt is cancelled
                Dialogs.Click(form, "okButton");
            });

            Assert.Contains("Added 3 labels.", printed);
        }

        [Fact]
        public void AddLabelsReadsTheDefaultHeightInACommaDecimalCulture()
        {
            Plugin.Session.Open(Drawing);
            System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.CurrentCulture;
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                Run("Peltelin_LinearBackupReport_AddLabels", null);   // the dialog's default height "12.00"
            }
            finally { System.Globalization.CultureInfo.CurrentCulture = culture; }

            Assert.Contains("text=ID 5c position=80,25,0 height=12\n", Plugin.Session.Run("LIST", "ALL", ""));
        }

        private static string Handle(string list, string text)
        {
            string line = list.Split('\n').Single(l => l.Contains("text=" + text + " "));
            return line.Substring(line.IndexOf("handle=") + 7).Split(' ')[0];
        }

        [Fact]
        public void ReportWritesOneSheetPerPayItemWithStationOffsetAndArea()
        {
            Plugin.Session.Open(Drawing);
            string report = Path.Combine(Plugin.NewFolder(), "backup.xls");

            string printed = Run("Peltelin_LinearBackupReport", report);

            Assert.Contains("Linear backup report saved as " + report, printed);
            HSSFWorkbook book = Plugin.Read(report);
            Assert.Equal(new[] { "0285 706", "0520 1 10" }, Enumerable.Range(0, book.NumberOfSheets).Select(book.GetSheetName));
            Assert.Equal(Path.Combine(Plugin.Here, "payitems.xml"), Cell(book, "0285 706", 2, 2));
            Assert.Equal("OPTIONAL BASE, BASE GROUP 06", Cell(book, "0285 706", 4, 2));
            Assert.Equal("SY", Cell(book, "0285 706", 5, 2));
            Assert.Equal(new[] { "5c", "CL SR70", "10+80.00", "-25", "200", "80", "25" },
                         Enumerable.Range(1, 7).Select(c => Cell(book, "0285 706", 8, c)));
            Assert.Equal(new[] { "6b", "12+22.50", "-15", "100" }, new[] { 1, 3, 4, 5 }.Select(c => Cell(book, "0285 706", 9, c)));
            Assert.Null(Cell(book, "0285 706", 10, 1));   // A4 has no area id yet
            Assert.Equal(new[] { "7a", "13+15.00", "20", "66.67", "LF" },
                         new[] { 1, 3, 4, 5 }.Select(c => Cell(book, "0520 1 10", 8, c)).Concat(new[] { Cell(book, "0520 1 10", 5, 2) }));
        }

        [Fact]
        public void AddLabelsAndReportReportsTheHatchesJustLabelled()
        {
            Plugin.Session.Open(Drawing);
            string report = Path.Combine(Plugin.NewFolder(), "backup.xls");

            string printed = Run("Peltelin_LinearBackupReportAddLabelsAndReport", report);

            Assert.Contains("Added 3 labels.", printed);
            HSSFWorkbook book = Plugin.Read(report);
            Assert.Equal("14+15.00", Cell(book, "0285 706", 10, 3));   // A4, labelled by the first step
            Assert.NotNull(Cell(book, "0285 706", 10, 1));
        }

        [Fact]
        public void ReportStopsWhenAHatchRefersToAMissingAlignment()
        {
            Plugin.Session.Open(Drawing);
            Database db = Plugin.Session.Document.Database;
            using (Transaction t = db.TransactionManager.StartTransaction())
            {
                t.GetObject(db.GetObjectId(false, new Handle(0x1A), 0), OpenMode.ForWrite).Erase();
                t.Commit();
            }
            string report = Path.Combine(Plugin.NewFolder(), "backup.xls");

            string printed = null;
            Dialogs.Run(() => printed = Plugin.Session.Run("Peltelin_LinearBackupReport"), form =>
            {
                Dialogs.Find<TextBox>(form, "databaseFileNameTextBox").Text = Path.Combine(Plugin.Here, "payitems.xml");
                Dialogs.Click(form, "okButton");
            });

            Assert.Contains("[PELTELIN Computation Books] These hatches refer to alignments that are not in the drawing:\nArea Id5c\nArea Id6b\nArea Id7a\n", printed);
            Assert.False(File.Exists(report));
            Assert.DoesNotContain("saved", printed);
        }
    }
}
