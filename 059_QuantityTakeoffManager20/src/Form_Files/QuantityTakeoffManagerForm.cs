using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using PELTELIN.CADD.Reports.Core.Report_Data_Classes;

namespace QuantityTakeoffManager20
{
    /// <summary>
    /// The Quantity Takeoff Manager window: choose the alignment ("All" or one by name), whether external references
    /// count, the pay item file (empty: AEC_Merge.xml beside the drawing) and upper-case output, then compute. The
    /// summary rows fill the grid, and the report (rows, totals by pay item and warnings) goes to the command line.
    /// </summary>
    public class QuantityTakeoffManagerForm : Form
    {
        internal readonly ComboBox comboBoxAlignments = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 220 };
        internal readonly CheckBox checkBoxIncludeXrefs = new CheckBox { Text = "Include XRef Files", AutoSize = true };
        internal readonly CheckBox checkBoxOutputUpperCase = new CheckBox { Text = "Output Upper Case", AutoSize = true };
        internal readonly TextBox textBoxAecMergeFile = new TextBox { Width = 300 };
        internal readonly Button buttonCompute = new Button { Text = "Compute Quantities", AutoSize = true };
        internal readonly DataGridView dataGridViewSummary = new DataGridView { Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false };

        public QuantityTakeoffManagerForm()
        {
            Text = "Quantity Takeoff Manager 2.0";
            Size = new Size(900, 500);
            var options = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true };
            options.Controls.AddRange(new Control[]
            {
                new Label { Text = "Alignment:", AutoSize = true }, comboBoxAlignments, checkBoxIncludeXrefs, checkBoxOutputUpperCase,
                new Label { Text = "AEC_Merge.xml:", AutoSize = true }, textBoxAecMergeFile, buttonCompute
            });
            Controls.Add(dataGridViewSummary);
            Controls.Add(options);
            buttonCompute.Click += (sender, e) => Compute();
            InitializeAlignmentsComboBox();
        }

        /// <summary>"All", then the active drawing's alignments by name; "All" is selected.</summary>
        internal void InitializeAlignmentsComboBox()
        {
            comboBoxAlignments.Items.Clear();
            comboBoxAlignments.Items.Add("All");
            foreach (var alignment in Utilities.GetAlignments())
            {
                comboBoxAlignments.Items.Add(alignment.Name);
            }
            comboBoxAlignments.SelectedIndex = 0;
        }

        internal List<SummaryTableData> Compute()
        {
            var quantityTakeoffData = new QuantityTakeoffData();
            QuantityTakeoffManager.ComputeQuantityTakeoff((string)comboBoxAlignments.SelectedItem, checkBoxIncludeXrefs.Checked, quantityTakeoffData, textBoxAecMergeFile.Text);
            List<SummaryTableData> rows = SummaryTableDataLoader.GetSummaryTableData(quantityTakeoffData, checkBoxOutputUpperCase.Checked);
            dataGridViewSummary.DataSource = rows;

            var ed = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor;
            ed.WriteMessage("\nQuantity takeoff: " + rows.Count + " row(s).");
            foreach (SummaryTableData row in rows)
            {
                ed.WriteMessage($"\n{row.PayItemNumber}  {row.QuantityP:0.##} {row.UnitOfMeasure}  {row.AlignmentName} {row.BeginStation} to {row.EndStation} {row.Side}  handle {row.ObjectHandle}");
            }
            foreach (var total in rows.GroupBy(row => new { row.PayItemNumber, row.UnitOfMeasure }))
            {
                ed.WriteMessage($"\nTotal {total.Key.PayItemNumber}: {total.Sum(row => row.QuantityP):0.##} {total.Key.UnitOfMeasure}");
            }
            foreach (EventViewerData message in QuantityTakeoffManager.EventViewerMessageList)
            {
                ed.WriteMessage("\nWarning: " + message.Message);
            }
            return rows;
        }
    }
}
