using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Host;
using PELTELIN.CADD.Reports.Core.Report_Data_Classes;
using Xunit;

namespace QuantityTakeoffManager20.Tests
{
    /// <summary>
    /// The takeoff in the host on tagged.dwg (objects tagged as 014 tags them, AEC_Merge.xml beside it), then the rules
    /// its quantities rest on. One class: the host session is one per process, as in AutoCAD.
    /// </summary>
    public class QuantityTakeoffTests : IClassFixture<QuantityTakeoffTests.OpenWindows>
    {
        /// <summary>Disposes the windows left open at the end (Mono's WinForms crashes when finalizers do it).</summary>
        public sealed class OpenWindows : IDisposable
        {
            public void Dispose()
            {
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList()) form.Dispose();
            }
        }

        private static readonly string Tagged = Path.Combine(Session.RepositoryRoot, "tests", "QuantityTakeoffManager20.Tests", "tagged.dwg");
        private readonly Session session = new Session();

        public QuantityTakeoffTests()
        {
            session.Load(typeof(Civil3DTakeoffManager).Assembly);
            session.Open(Tagged);
        }

        private QuantityTakeoffManagerForm Form() => Application.OpenForms.OfType<QuantityTakeoffManagerForm>().Last();

        [Fact]
        public void Takeoff_ReportsEachTaggedObjectsQuantity_ForAllAlignments()
        {
            string report = session.Run("QuantityTakeoffManager20", "UICLICK", "buttonCompute");

            Assert.Contains("Quantity takeoff: 5 row(s).\n" +
                            "0327 70 1  400 SY  CL Main 10+00.00 to 10+90.00 RT  handle A1\n" +
                            "0520 1 10  105 LF  CL Main 10+00.00 to 11+00.00 LT  handle A0\n" +
                            "0520 1 10  20 LF  CL Main 13+00.00 to 13+10.00 LT  handle A4\n" +
                            "0520 1 10  42 LF  CL Side 0+00.00 to 0+40.00 RT  handle A2\n" +
                            "0520 1 10  21 LF  Not Found  to  ???  handle A3\n" +
                            "Total 0327 70 1: 400 SY\nTotal 0520 1 10: 188 LF\n" +
                            "Warning: Pay Item \"0700 1 11\" Not Found in AEC_Merge.xml!", report);
            Assert.Equal(5, Form().dataGridViewSummary.Rows.Count);
        }

        [Fact]
        public void Takeoff_MeasuresATaggedMultilineAlongItsVertices()
        {
            session.Run("MLINE", "0,20", "30,20", "30,60", "");
            using (Transaction tr = session.Document.TransactionManager.StartTransaction())
            {
                DBObject curb = tr.GetObject(session.Document.Database.GetObjectId(false, new Handle(0xA0), 0), OpenMode.ForRead);
                tr.GetObject(Autodesk.AutoCAD.Internal.Utils.EntLast(), OpenMode.ForWrite).XData = curb.XData;
                tr.Commit();
            }
            string report = session.Run("QuantityTakeoffManager20", "UICLICK", "buttonCompute");

            Assert.Contains("0520 1 10  73.5 LF  CL Main 10+00.00 to 10+30.00 LT  handle ", report); // (30 + 40) x QF 1.05
        }

        [Fact]
        public void Takeoff_ForOneAlignment_KeepsOnlyItsObjects_InUpperCase()
        {
            session.Run("QuantityTakeoffManager20");
            Form().comboBoxAlignments.SelectedItem = "CL Side";
            Form().checkBoxOutputUpperCase.Checked = true;
            List<SummaryTableData> rows = Form().Compute();

            SummaryTableData row = Assert.Single(rows);
            Assert.Equal("CL SIDE", row.AlignmentName);
            Assert.Equal("A2", row.ObjectHandle);
            Assert.Equal("40", row.Length);
            Assert.Equal("5", row.Offset);
            Assert.Equal("RT", row.Side);
        }

        [Fact]
        public void Takeoff_WithXRefs_CountsATaggedLineInAnXRefsBlockOnce_RunAfterRun()
        {
            string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "xref-" + Guid.NewGuid().ToString("N"))).FullName;
            // an external reference whose model space inserts a block holding a curb line tagged as the classic Entity Manager tags it
            File.WriteAllText(Path.Combine(folder, "curbs.dwg"), "<Drawing><BlockTable><BlockTableRecord name=\"CURB\"><Line start=\"0,0\" end=\"20,0\">" +
                "<xdata app=\"PELTELINEntityManager\"><value code=\"1000\">PayItem=0520 1 10</value><value code=\"1000\">ComputeMethod=1,LF,ELEMENT_LENGTH*QF)</value></xdata>" +
                "<xdata app=\"AeccUiQTOEntityPayItemData\"><value code=\"1070\">2</value><value code=\"1000\">0520 1 10</value></xdata></Line></BlockTableRecord>" +
                "<BlockTableRecord name=\"*Model_Space\"><BlockReference block=\"CURB\" position=\"0,0\" /></BlockTableRecord></BlockTable></Drawing>");
            File.WriteAllText(Path.Combine(folder, "host.dwg"), "<Drawing><BlockTable><BlockTableRecord name=\"*Model_Space\" /><BlockTableRecord name=\"CURBS\" path=\"curbs.dwg\" /></BlockTable></Drawing>");
            session.Open(Path.Combine(folder, "host.dwg"));
            session.Run("QuantityTakeoffManager20");
            Form().checkBoxIncludeXrefs.Checked = true;
            Form().textBoxAecMergeFile.Text = Path.Combine(Path.GetDirectoryName(Tagged), "AEC_Merge.xml");
            Form().Compute();
            List<SummaryTableData> again = Form().Compute();
            Directory.Delete(folder, true);

            Assert.Equal(21, Assert.Single(again).QuantityP, 9); // 20 x QF 1.05
        }

        [Fact]
        public void Takeoff_WithoutItsPayItemFile_StopsAndLogs()
        {
            session.Run("QuantityTakeoffManager20");
            Form().textBoxAecMergeFile.Text = Path.Combine(Path.GetTempPath(), "no-such-AEC_Merge.xml");
            List<SummaryTableData> rows = Form().Compute();

            Assert.Empty(rows);
            Assert.True(QuantityTakeoffManager.ErrorsFound);
            Assert.Contains("Unable to Load Pay Item XML File", File.ReadAllText(QuantityTakeoffManager.LogFilePath));
        }

        [Fact]
        public void GetPSetData_PrintsTheEntityManagerProperties()
        {
            string printed = session.Run("GetPSetData", "50,10");

            Assert.Contains("--- Property Set: EMX20PropertySetDefinition ---\nItem Name = CURB\nPayItem Id = 0520 1 10\n" +
                            "Compute Method = 1,LF,ELEMENT_LENGTH*QF)\nUnit Of Measure = LF\nBlock = \nLayer = C-ROAD-CURB\n" +
                            "Alignment Name = CL Main\nAdhoc = ", printed);
        }

        private static PayItemData PayItem(string computeMethod, string quantityFactor = "1", string quantityValue = "0") =>
            new PayItemData { PayItemId = "0520 1 10", Description = "CURB", ComputeMethodData = { ComputeMethod = computeMethod, QuantityFactor = quantityFactor, QuantityValue = quantityValue } };

        [Fact]
        public void ComputePayItemQuantities_TakesTheQuantityValue_OrEvaluatesTheFormulaPlusExtraLength_OrExplainsTheFailure()
        {
            var data = new QuantityTakeoffObjectData { Length = 10, Area = 90, Count = 1 };
            PayItemData value = PayItem("1,LF,ELEMENT_LENGTH*QF)", "1.5", "12");
            PayItemData formula = PayItem("2,SY,ELEMENT_AREA/9*QF)", "2");
            formula.ComputeMethodData.ExtraLength = "5";
            data.PayItemDataList.AddRange(new[] { value, formula });
            QuantityTakeoffManager.ComputePayItemQuantities(data);

            var broken = new QuantityTakeoffObjectData();
            broken.PayItemDataList.Add(PayItem("1,LF,ELEMENT_LENGTH*RATE)"));
            Exception failure = Assert.Throws<Exception>(() => QuantityTakeoffManager.ComputePayItemQuantities(broken));

            Assert.Equal(18, value.ComputedQuantity, 9);
            Assert.Equal(25, formula.ComputedQuantity, 9);
            Assert.Contains("Pay Item Number: 0520 1 10", failure.Message);
            Assert.Contains("Rate property is blank", failure.Message);
        }

        [Fact]
        public void ApplyFormulaParameterOverrides_OverridesTheNamedVariablesOfThatPayItem_AndCyclesReachTheFormula()
        {
            var data = new QuantityTakeoffObjectData { Area = 90 };
            data.EntityManagerData.Cycles = "2";
            data.PayItemDataList.Add(PayItem("2,SY,ELEMENT_AREA/9*CYCLES*QF)"));
            data.FormulaParameterXData.FormulaParametersList.AddRange(new[]
            {
                new TypedValue(1000, "0334 1 13"), new TypedValue(1070, 1), new TypedValue(1000, "QF"), new TypedValue(1040, 9.0),
                new TypedValue(1000, "0520 1 10"), new TypedValue(1070, 2), new TypedValue(1000, "QF"), new TypedValue(1040, 1.5),
                new TypedValue(1000, "CYCLES"), new TypedValue(1040, 3.0), new TypedValue(1000, "RATE"), new TypedValue(1040, 7.0)
            });
            QuantityTakeoffManager.ApplyFormulaParameterOverrides(data);
            QuantityTakeoffManager.ComputePayItemQuantities(data);

            PayItemData payItem = data.PayItemDataList.Single();
            Assert.Equal("1.5", payItem.ComputeMethodData.QuantityFactor);
            Assert.Equal("", payItem.ComputeMethodData.Rate);
            Assert.Equal(45, payItem.ComputedQuantity, 9);
        }

        [Fact]
        public void SummaryTable_SidesRoundingAndOrder()
        {
            var takeoff = new QuantityTakeoffData();
            foreach (var (id, start, min, max) in new[] { ("B", "10+00", -3.2, -0.5), ("A", "12+00", 0.0, 4.0), ("A", "11+00", -2.0, 1.5), ("A", "09+00", 0.0, 0.0) })
            {
                var data = new QuantityTakeoffObjectData { StartStation = start, MinOffset = min, MaxOffset = max, Length = 12.36 };
                data.PayItemDataList.Add(new PayItemData { PayItemId = id });
                takeoff.QuantityTakeoffObjectsList.Add(data);
            }
            List<SummaryTableData> rows = SummaryTableDataLoader.GetSummaryTableData(takeoff, true);

            Assert.Equal(new[] { "A 09+00 ???", "A 11+00 LT/RT", "A 12+00 RT", "B 10+00 LT" }, rows.Select(r => r.PayItemNumber + " " + r.BeginStation + " " + r.Side));
            Assert.All(rows, r => Assert.Equal("12.4", r.Length));
        }
    }
}
