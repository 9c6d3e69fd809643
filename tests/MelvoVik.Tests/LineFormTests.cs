using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Host;
using MelvoVik;
using Xunit;

namespace MelvoVik.Tests
{
    // The line calculator opened by its command in the host on lines.xml (A1: 5280 ft on EDGE, A2: 2640 ft on CENTER,
    // DASHED), its buttons pressed with the prompts they show answered by script lines.
    public class LineFormTests : IDisposable
    {
        private readonly Session session = new Session();
        private readonly LineForm form;

        public LineFormTests()
        {
            session.Load(typeof(Commands).Assembly);
            session.Open(Path.Combine(Session.RepositoryRoot, "tests", "MelvoVik.Tests", "lines.xml"));
            string printed = session.Run("MelvoVik");
            form = Application.OpenForms.OfType<LineForm>().SingleOrDefault() ?? throw new InvalidOperationException("no line calculator: " + printed);
        }

        public void Dispose() => form.Close();

        private DataGridView Grid => form.Controls.OfType<DataGridView>().Single();
        private string Total => form.Controls.OfType<TextBox>().Single().Text;

        private T Entity<T>(string handle) where T : DBObject
        {
            Database db = session.Document.Database;
            using (Transaction tr = db.TransactionManager.StartTransaction())
                return (T)tr.GetObject(db.GetObjectId(false, new Handle(Convert.ToInt64(handle, 16)), 0), OpenMode.ForRead);
        }

        private string Pick(params string[] picks) => session.Click(form.ButtonSelectEntity.PerformClick, picks);

        [Fact]
        public void PickedCurvesAreListedWithLayerLayerLinetypeAndLengthAndTotalled()
        {
            string printed = Pick("A1", "A2", "A1");

            Assert.Equal(new[] { "EDGE Continuous 5280", "CENTER DASHED 2640" }, form.entCollection.Select(e => e.Layer + " " + e.LineType + " " + e.Length));
            Assert.Equal("7920.000", Total);
            Assert.Contains("Selected", printed);
            Assert.Single(Grid.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible && c.HeaderText == "Length (ft)"));
            Pick("A2");
            Assert.Equal(1, Grid.Columns.Cast<DataGridViewColumn>().Count(c => c.Visible && c.HeaderText.StartsWith("Length")));
        }

        [Fact]
        public void ConvertingSwitchesEveryLengthAndTheTotalBetweenFeetAndMiles()
        {
            Pick("A1", "A2");

            form.ButtonConverter.PerformClick();

            Assert.Equal("1.500", Total);
            Assert.Equal("Convert to Feet", form.ButtonConverter.Text);
            Pick("A1");
            Assert.Equal(new[] { 1, 0.5 }, form.entCollection.Select(e => e.Length));
            form.ButtonConverter.PerformClick();
            Assert.Equal("7920.000", Total);
        }

        [Fact]
        public void TableListsEachCurveAndTheTotalAtThePickedPoint()
        {
            Pick("A1", "A2");

            session.Click(form.ButtonCreate.PerformClick, "100,-50");

            Database db = session.Document.Database;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForRead);
                Table table = space.Cast<ObjectId>().Select(id => tr.GetObject(id, OpenMode.ForRead)).OfType<Table>().Single();
                Assert.Equal(4, table.Rows);
                Assert.Equal("CENTER|DASHED|2640.00", string.Join("|", Enumerable.Range(0, 3).Select(c => table.Cells[2, c].TextString)));
                Assert.Equal("7920.000", table.Cells[3, 2].TextString);
                Assert.Equal(100, table.Position.X);
            }
        }

        [Fact]
        public void SelectedRowsTurnTheirCurvesRedAndResetGivesThemBackTheirOwnColours()
        {
            Pick("A1", "A2");

            Grid.ClearSelection();
            Grid.Rows[1].Selected = true;

            Assert.Equal(Autodesk.AutoCAD.Colors.Color.FromRgb(255, 0, 0), Entity<Line>("A2").Color);
            Assert.True(Entity<Line>("A1").Color.IsByLayer);
            form.ButtonReset.PerformClick();
            // A2 was drawn green (colour 3), not ByLayer
            Assert.Equal(3, Entity<Line>("A2").ColorIndex);
            Assert.Empty(form.entCollection);
            Assert.False(form.ButtonSave.Enabled);
        }

        [Fact]
        public void ClosingLetsTheCommandOpenItAgain()
        {
            session.Run("MelvoVik");
            Assert.Single(Application.OpenForms.OfType<LineForm>());

            form.Close();
            session.Run("MelvoVik");

            Assert.False(form.Visible);
            Assert.Single(Application.OpenForms.OfType<LineForm>()).Close();
        }

        [Fact]
        public void SaveWritesLayerLinetypeAndLengthOfEachCurveAndTheTotalToTheChosenCsv()
        {
            Pick("A1", "A2");
            string csv = Path.Combine(Path.GetTempPath(), "line-calculator-" + Guid.NewGuid().ToString("N") + ".csv");
            // the save dialog is answered as a user would: the file name typed in, Save pressed
            var answer = new Timer { Interval = 200 };
            answer.Tick += (o, e) =>
            {
                Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Text == "Save As");
                if (dialog == null) return;
                answer.Stop();
                dialog.Controls.OfType<ComboBox>().Single(c => c.Text == "Output.csv").Text = csv;
                dialog.Controls.OfType<Button>().Single(b => b.Text == "Save").PerformClick();
            };
            answer.Start();
            Exception opening = Record.Exception(() => session.Click(form.ButtonSave.PerformClick));

            Assert.Equal(new[] { "Layer,LineType,Length,", "EDGE,Continuous,5280,", "CENTER,DASHED,2640,", ",", "Total,7920.000" }, File.ReadAllLines(csv));
            Assert.True(opening == null || opening is System.ComponentModel.Win32Exception, "" + opening);
            File.Delete(csv);
        }
    }
}
