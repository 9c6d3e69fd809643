using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using PELTELIN.CADD.Common.Xml.Data;
using Xunit;

namespace GeotechDataManager.Tests
{
    public class LabTestsFormTests
    {
        static LabTest Test(string type, string start) => new LabTest { SampleType = type, StartDepth = start, SampleNumber = type + start };

        [Fact]
        public void Save_writes_the_three_grids_back_sorted_by_start_depth()
        {
            var labTests = new List<LabTest> { Test("Sample", "10"), Test("Core", "2"), Test("Other", "1"), Test("Undisturbed", "5"), Test("Sample", "3") };
            using (var form = new LabTestsForm(labTests))
            {
                form.Show();
                var grids = form.Controls.Find("dataGridViewSampleData", true).Concat(form.Controls.Find("dataGridViewCoreData", true))
                    .Concat(form.Controls.Find("dataGridViewUndisturbedData", true)).Cast<DataGridView>();
                Assert.Equal(new[] { 2, 1, 1 }, grids.Select(g => g.Rows.Cast<DataGridViewRow>().Count(r => !r.IsNewRow)));

                var captions = Workbooks.AnsweringMessageBoxes(() => ((Button)form.Controls.Find("buttonSave", true).Single()).PerformClick());

                Assert.Equal(new[] { "Geotechnical Data Manager" }, captions);
                Assert.False(form.Visible);
            }
            // "Other" fits no grid and is dropped; depths sort as numbers (2, 3, 5, 10), not as text.
            Assert.Equal(new[] { "Core2", "Sample3", "Undisturbed5", "Sample10" }, labTests.Select(t => t.SampleNumber));
        }
    }
}
