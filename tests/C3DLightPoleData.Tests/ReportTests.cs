using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ClosedXML.Excel;
using Xunit;

namespace C3DLightPoleData.Tests
{
    // The writers' dialogs are answered in this thread while they are shown (WinForms under Xvfb): the save dialog by its
    // button (the file name stays the default one in the folder passed), each message box by "No".
    public class ReportTests : IDisposable
    {
        readonly string folder = Path.Combine(Path.GetTempPath(), "poles" + Guid.NewGuid().ToString("N").Substring(0, 8));

        public ReportTests() => Directory.CreateDirectory(folder);

        public void Dispose() => Directory.Delete(folder, true);

        static IEnumerable<Control> All(Control c) => new[] { c }.Concat(c.Controls.Cast<Control>().SelectMany(All));

        // Runs the writer, pressing saveButton in the save dialog; returns the texts of the message boxes shown.
        static List<string> Answer(Action write, string saveButton)
        {
            var messages = new List<string>();
            FieldInfo text = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)
                .GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
            using (var timer = new Timer { Interval = 100 })
            {
                timer.Tick += (s, e) =>
                {
                    foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    {
                        bool isMessage = text.DeclaringType.IsInstanceOfType(f);
                        if (isMessage) messages.Add((string)text.GetValue(f));
                        All(f).OfType<Button>().First(b => b.Text.Replace("&", "") == (isMessage ? "No" : saveButton)).PerformClick();
                    }
                };
                timer.Start();
                write();
            }
            return messages;
        }

        static LightPoleDataObject Pole(int n) => new LightPoleDataObject
        {
            poleNumber = "P" + n, easting = 512345.678, northing = 201000.5, alignment = "CL MAIN", station = "10+00.00",
            offset = "25.00 RT", foundationType = "Type A", luminaireMakeModel = "Acme\\LX", payItemNumber = "715-1",
        };

        [Fact]
        public void LightPoleReport_Puts58PolesOnASheet_TheNextOnSheet2()
        {
            List<string> messages = Answer(() => LightPoleDataObject.WriteLightPoleDataReport(
                Enumerable.Range(1, 59).Select(Pole).ToList(), folder), "Save");

            Assert.Equal(new[] { "Report Created, would you like to open the report?" }, messages);
            using (var wb = new XLWorkbook(Path.Combine(folder, "LightPoleDataTable.xlsx")))
            {
                Assert.Equal(2, wb.Worksheets.Count);
                IXLWorksheet ws = wb.Worksheet("Sheet1");
                Assert.Equal("Lighting Data Table", ws.Cell("A1").GetString());
                Assert.Equal("A1:W1", ws.Cell("A1").MergedRange().RangeAddress.ToString());
                Assert.Equal("Pole\nNo.", ws.Cell("A2").GetString());
                Assert.Equal("Make\\Model", ws.Cell("M2").GetString());
                Assert.Equal("Pay Item", ws.Cell("W2").GetString());
                Assert.Equal("P1", ws.Cell("A3").GetString());
                Assert.Equal(512345.678, ws.Cell("B3").GetDouble());
                Assert.Equal("512345.68", ws.Cell("B3").GetFormattedString());
                Assert.Equal("201000.50", ws.Cell("C3").GetFormattedString());
                Assert.Equal(new[] { "CL MAIN", "10+00.00", "25.00 RT", "Type A" },
                    new[] { "D3", "E3", "F3", "G3" }.Select(a => ws.Cell(a).GetString()));
                Assert.Equal("Acme\\LX", ws.Cell("M3").GetString());
                Assert.Equal("715-1", ws.Cell("W3").GetString());
                Assert.Equal("P58", ws.Cell("A60").GetString());
                Assert.Equal(XLBorderStyleValues.Medium, ws.Cell("W60").Style.Border.RightBorder);
                IXLWorksheet ws2 = wb.Worksheet("Sheet2");
                Assert.Equal("Lighting Data Table", ws2.Cell("A1").GetString());
                Assert.Equal("P59", ws2.Cell("A3").GetString());
                Assert.True(ws2.Cell("A4").IsEmpty());
            }
        }

        [Fact]
        public void LoadCenterReport_WritesSevenColumns_AndStartsSheet2After58()
        {
            List<LoadCenterDataObject> centers = Enumerable.Range(1, 59).Select(n => new LoadCenterDataObject
            {
                loadCenterNumber = "LC" + n, easting = 1.5, northing = 7, alignment = "CL MAIN", station = "12+50.00",
                offset = "40.00 LT", payItemNumber = "715-2",
            }).ToList();

            List<string> messages = Answer(() => LoadCenterDataObject.WriteLoadCenterDataReport(centers, folder), "Save");

            Assert.Single(messages);
            using (var wb = new XLWorkbook(Path.Combine(folder, "LoadCenterDataTable.xlsx")))
            {
                IXLWorksheet ws = wb.Worksheet("Sheet1");
                Assert.Equal("Load Center Data Table", ws.Cell("A1").GetString());
                Assert.Equal("A1:G1", ws.Cell("A1").MergedRange().RangeAddress.ToString());
                Assert.Equal("Pay\nItem", ws.Cell("G2").GetString());
                Assert.Equal(new[] { "LC1", "01.50", "07.00", "CL MAIN", "12+50.00", "40.00 LT", "715-2" },
                    Enumerable.Range(1, 7).Select(c => ws.Cell(3, c).GetFormattedString()));
                Assert.Equal("LC58", ws.Cell("A60").GetString());
                Assert.Equal("LC59", wb.Worksheet("Sheet2").Cell("A3").GetString());
                Assert.Equal(2, wb.Worksheets.Count);
            }
        }

        [Fact]
        public void AnEmptyList_SavesOneBlankSheet()
        {
            Answer(() => LightPoleDataObject.WriteLightPoleDataReport(new List<LightPoleDataObject>(), folder), "Save");

            using (var wb = new XLWorkbook(Path.Combine(folder, "LightPoleDataTable.xlsx")))
            {
                Assert.Equal("Sheet1", wb.Worksheets.Single().Name);
                Assert.True(wb.Worksheet(1).Cell("A1").IsEmpty());
            }
        }

        [Fact]
        public void CancellingTheSaveDialog_WritesNothing()
        {
            List<string> messages = Answer(() => LoadCenterDataObject.WriteLoadCenterDataReport(new List<LoadCenterDataObject>(), folder), "Cancel");

            Assert.Empty(messages);
            Assert.Empty(Directory.GetFiles(folder));
        }
    }
}
