/*
 * Lets the user pick curves in the active AutoCAD drawing and lists each one in a grid with its
 * layer, that layer's linetype, its colour and its length, along with a running total. The pick
 * loop in ButtonSelectEntity_Click fills entCollection. UpdateGrid then rebinds the grid to a copy
 * of that list, renumbers each entry's Index and recomputes the total, so every change to the list
 * must be followed by UpdateGrid. The text of ButtonConverter also records the current unit: while
 * it offers miles, lengths are raw drawing units shown as feet, and otherwise they are miles.
 * Selecting grid rows recolours curves through UpdateSelection, and Reset or closing the form
 * restores each curve's recorded colour.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Text;
using Autodesk.AutoCAD.LayerManager;
using Autodesk.AutoCAD.Geometry;
using TalvoVio;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using System.Drawing;

namespace MelvoVik
{
    public class LineForm : Form
    {
        /// <summary>
        /// Added to only from the pick loop in ButtonSelectEntity_Click.
        /// </summary>
        public ObjectIdCollection ExternalCollection = new ObjectIdCollection();
        /// <summary>
        /// Master list of picked curves. The grid binds to a copy of it, so removals must be made
        /// here and then followed by UpdateGrid before they show.
        /// </summary>
        public List<PELTELINEntity> entCollection = new List<PELTELINEntity>();
        /// <summary>
        /// Counter that UpdateGrid resets to 0 and uses to renumber each entry's Index, so three
        /// entries get 0, 1 and 2.
        /// </summary>
        int index = 0;
        /// <summary>
        /// Last curve picked, kept so the pick loop can report and highlight it.
        /// </summary>
        Curve curveEntity = null;

        internal System.Windows.Forms.Button ButtonConverter;
        internal System.Windows.Forms.Button ButtonReset;
        internal System.Windows.Forms.Button ButtonCreate;
        internal System.Windows.Forms.Button ButtonSave;
        internal System.Windows.Forms.Button ButtonSelectEntity;
        private System.Windows.Forms.DataGridView DataGridTotals;
        private System.Windows.Forms.TextBox txtbox_total;
        private System.Windows.Forms.Label label1;
        private System.ComponentModel.IContainer components = null;

        // Constructor
        public LineForm()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Also overrides the AllowUserToOrderColumns = true set in InitializeComponent.
        /// </summary>
        private void LineForm_Load(object sender, EventArgs e)
        {
            // Disable column sorting
            foreach (DataGridViewColumn c in DataGridTotals.Columns)
            {
                c.SortMode = DataGridViewColumnSortMode.NotSortable;
            }
            // Disable column reorder
            DataGridTotals.AllowUserToOrderColumns = false;
            // Grid is read-only
            DataGridTotals.ReadOnly = true;
            // Change width of columns based on grid size
            DataGridTotals.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            // Select full row on click
            DataGridTotals.SelectionMode = DataGridViewSelectionMode.FullRowSelect;

            // The grid is empty at load, so every action button except Select Entity starts
            // disabled; UpdateGrid enables them once rows exist.
            if (DataGridTotals.Rows.Count <= 0)
            {
                ButtonConverter.Enabled = false;
                ButtonSave.Enabled = false;
                ButtonCreate.Enabled = false;
                ButtonReset.Enabled = false;
            }
        }
        /// <summary>
        /// Returns the linetype assigned to the named layer, not the entity's own linetype. The
        /// lookup runs in a read-only transaction that is never committed. Returns an empty string
        /// when the layer is missing or the layer's linetype id is not in the Linetype table.
        /// </summary>
        private string GetLineType(string layer)
        {
            //Get the current document and database, and start a transaction
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            Database acCurDB = doc.Database;

            string lineType = string.Empty;

            // Started while the pick loop's transaction is still open, so this transaction nests
            // inside it.
            using (Transaction acTrans_LT = acCurDB.TransactionManager.StartTransaction())
            {
                // Open the Layer table for read
                LayerTable acLyrTbl;
                acLyrTbl = acTrans_LT.GetObject(acCurDB.LayerTableId,
                                                OpenMode.ForRead) as LayerTable;

                // Check for layer name
                if (acLyrTbl.Has(layer) == true)
                {
                    LayerTableRecord acLyrTblRec;
                    acLyrTblRec = acTrans_LT.GetObject(acLyrTbl[layer],
                                                       OpenMode.ForRead) as LayerTableRecord;

                    // Open the Linetype table for read
                    LinetypeTable acLinTbl;
                    acLinTbl = acTrans_LT.GetObject(acCurDB.LinetypeTableId,
                                                    OpenMode.ForRead) as LinetypeTable;
                    // Check for linetype name
                    if (acLinTbl.Has(acLyrTblRec.LinetypeObjectId) == true)
                    {
                        LinetypeTableRecord acLinTblRec;
                        acLinTblRec = acTrans_LT.GetObject(acLyrTblRec.LinetypeObjectId,
                                                           OpenMode.ForRead) as LinetypeTableRecord;
                        lineType = acLinTblRec.Name;
                    }
                }
            }
            return lineType;
        }
        /// <summary>
        /// Hides the form and prompts for curves again and again until the user cancels or picks
        /// something that is not a curve. Each new curve becomes a PELTELINEntity in entCollection,
        /// and the grid is rebuilt once at the end. The document stays locked for the whole loop.
        /// </summary>
        private void ButtonSelectEntity_Click(object sender, EventArgs e)
        {
            // Get objects required
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            Editor ed = doc.Editor;

            try
            {
                using (DocumentLock docLock = doc.LockDocument())
                {
                    using (Transaction tr = db.TransactionManager.StartTransaction())
                    {
                        // The form stays hidden while picking, and the finally block shows it
                        // again even after an exception.
                        this.Hide();
                        bool done = false;
                        int counter = 0;
                        // The first prompt reads "Select an object"; counter switches later
                        // prompts to "Select another object".
                        string msg = "Select an object";
                        while (done == false)
                        {
                            if (counter > 0)
                            {
                                msg = "Select another object";
                            }
                            // A null result ends the loop without a message.
                            SelectedEntity selEntity = PromptForEntityEndingEventHandler.GetEntity(doc, tr, msg);
                            if (selEntity != null)
                            {
                                Curve curve = selEntity.SelectedObject as Curve;
                                // Anything that is not a Curve, or a pick flagged Remove, ends the
                                // whole loop with a message rather than just being skipped.
                                if (!ReferenceEquals(curve, null)
                                    && !selEntity.Remove)
                                {
                                    PELTELINEntity peltelinEntity = new PELTELINEntity();
                                    peltelinEntity.ObjectId = curve.ObjectId;
                                    peltelinEntity.Layer = curve.Layer;
                                    peltelinEntity.LineType = GetLineType(peltelinEntity.Layer);
                                    peltelinEntity.Color = curve.Color;
                                    // Length is the arc length from the start to EndParam, in
                                    // drawing units. While the button still offers miles the value
                                    // is kept as it is; otherwise it is divided by 5280, so 10560
                                    // units become 2 miles.
                                    if (ButtonConverter.Text.ToLower().Contains("miles"))
                                    {
                                        peltelinEntity.Length = curve.GetDistanceAtParameter(curve.EndParam);
                                    }
                                    else
                                    {
                                        peltelinEntity.Length = curve.GetDistanceAtParameter(curve.EndParam) / 5280;
                                    }
                                    if (entCollection != null)
                                    {
                                        // A curve picked twice is recognised by ObjectId and added
                                        // only once, though it is still reported and highlighted
                                        // again.
                                        if (!CollectionContains(entCollection, peltelinEntity))
                                        {
                                            entCollection.Add(peltelinEntity);
                                        }
                                    }
                                    else
                                    {
                                        entCollection.Add(peltelinEntity);
                                    }
                                    if (selEntity.Remove)
                                    {
                                        ExternalCollection.Add(curve.Id);
                                    }
                                    // Store curve entity in global variable
                                    curveEntity = curve;
                                    // Prints the curve's own Linetype, which can differ from the
                                    // layer linetype stored in LineType, for example when it reads
                                    // "ByLayer".
                                    ed.WriteMessage("{0}Selected {1} on Layer: {2} with LineType: {3} and Color: {4}{5}", Environment.NewLine,
                                        curveEntity.ObjectId, curveEntity.Layer, curveEntity.Linetype, curveEntity.Color, Environment.NewLine);
                                    // Only the highlight changes here; the colour stays the same
                                    // until a grid row is selected.
                                    curveEntity.Highlight();
                                }
                                else
                                {
                                    done = true;
                                    ed.WriteMessage("{0}No entity selected, or selected entity could not be processed.{1}", Environment.NewLine,
                                        Environment.NewLine);
                                }
                            }
                            else
                            {
                                done = true;
                            }
                            counter++;
                        }
                        tr.Dispose();
                    }
                }
                // Runs after the lock and the transaction are released, and only if no exception
                // occurred.
                UpdateGrid();
            }
            catch (Exception ex)
            {
                MessageBox.Show($"{ex.Message}");
            }
            finally
            {
                Show();
            }
        }
        /// <summary>
        /// Linear scan that matches on ObjectId alone and ignores the other fields; it stops at the
        /// first match.
        /// </summary>
        private bool CollectionContains(List<PELTELINEntity> entCollection, PELTELINEntity peltelinEntity)
        {
            bool found = false;
            foreach (PELTELINEntity ent in entCollection)
            {
                if (ent.ObjectId == peltelinEntity.ObjectId)
                {
                    found = true;
                    break;
                }
            }
            return found;
        }
        /// <summary>
        /// Rebuilds the grid from entCollection in this order: unbind, drop the previous length
        /// column, bind a fresh copy, hide the raw columns, add a formatted length column, renumber
        /// Index, sum the total. Called after every change to the list or to the unit.
        /// </summary>
        private void UpdateGrid()
        {
            // Clear grid first
            DataGridTotals.DataSource = null;
            // The length column of the previous refresh goes too, or it would take the Length property's binding.
            if (DataGridTotals.Columns.Contains("LengthInUnit")) DataGridTotals.Columns.Remove("LengthInUnit");
            double Total = 0.00;

            // The BindingList wraps a new List, so deleting a grid row does not remove it from
            // entCollection. The items themselves are shared, so an in-place unit conversion on
            // entCollection shows up here.
            DataGridTotals.DataSource = new BindingList<PELTELINEntity>(entCollection.ToList());
            // These names are PELTELINEntity property names; if one is renamed, the lookup returns
            // null and setting Visible throws.
            DataGridTotals.Columns["ObjectId"].Visible = false;
            DataGridTotals.Columns["Color"].Visible = false;
            DataGridTotals.Columns["Index"].Visible = false;
            DataGridTotals.Columns["Length"].Visible = false;

            // The visible length column is bound to the same Length property but formatted per
            // unit: feet to three decimals, miles to two to five, so 10560.1234 ft shows as
            // 10560.123 and 2.5 miles as 2.50.
            DataGridViewTextBoxColumn column0 = new DataGridViewTextBoxColumn();
            column0.Name = "LengthInUnit";
            if (ButtonConverter.Text.Contains("Miles"))
            {
                column0.HeaderText = "Length (ft)";
                column0.DefaultCellStyle.Format = "0.###";
            }
            else
            {
                column0.HeaderText = "Length (miles)";
                column0.DefaultCellStyle.Format = "0.00###";
            }
            column0.DataPropertyName = "Length";

            DataGridTotals.Columns.Add(column0);


            // Both branches give the same result, numbering entries 0, 1, 2 in list order; the
            // Delete-key handler matches rows by this number.
            index = 0;
            foreach (PELTELINEntity ent in entCollection)
            {

                if (index == 0)
                {
                    ent.Index = index;
                    index++;
                }
                else
                {
                    ent.Index = index++;
                }
                // Total is in whatever unit Length currently holds, so 1.5 + 0.75 miles shows
                // 2.250.
                Total += ent.Length;
            }

            txtbox_total.Text = Total.ToString("0.000");

            // Button state follows the row count, so clearing the list disables everything but
            // Select Entity.
            if (DataGridTotals.Rows.Count <= 0)
            {
                ButtonConverter.Enabled = false;
                ButtonSave.Enabled = false;
                ButtonCreate.Enabled = false;
                ButtonReset.Enabled = false;
            }
            else
            {
                ButtonConverter.Enabled = true;
                ButtonSave.Enabled = true;
                ButtonCreate.Enabled = true;
                ButtonReset.Enabled = true;
            }

        }
        /// <summary>
        /// Switches units by converting every stored Length in place and swapping the button label,
        /// which is the only record of the current unit. For example, 10560 ft becomes 2 miles, and
        /// converting back multiplies by 5280.
        /// </summary>
        private void ButtonConverter_Click(object sender, EventArgs e)
        {
            if (ButtonConverter.Text.Contains("Miles"))
            {
                ButtonConverter.Text = "Convert to Feet";
                foreach (PELTELINEntity ent in entCollection)
                {
                    ent.Length = ent.Length / 5280;
                }
            }
            else
            {
                ButtonConverter.Text = "Convert to Miles";
                foreach (PELTELINEntity ent in entCollection)
                {
                    ent.Length = ent.Length * 5280;
                }
            }
            UpdateGrid();
        }
        private void ButtonSave_Click(object sender, EventArgs e)
        {
            CsvFileWriter(DataGridTotals);
        }
        /// <summary>
        /// Asks for a file name, writes a header, one line per grid row and a total line as UTF-8,
        /// then opens the file. Nothing is written if the dialog is cancelled.
        /// </summary>
        private void CsvFileWriter(DataGridView DGV)
        {
            string CSVpath = "";
            SaveFileDialog dlg = new SaveFileDialog();
            dlg.Filter = "CSV (*.csv)|*.csv";
            dlg.FileName = "Output.csv";
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                // Delete the file if it exists.
                if (File.Exists(CSVpath))
                {
                    try
                    {
                        File.Delete(CSVpath);
                    }
                    catch (IOException iox)
                    {
                        System.Windows.Forms.MessageBox.Show("It wasn't possible to write the data to the disk." + iox.Message);
                    }
                }


                int iColCount = DGV.ColumnCount;
                string strHeader = "";
                // One slot for the header, one per row and one for the total, so 3 rows give 5
                // lines.
                string[] strArr = new string[DGV.RowCount + 2];

                // Construct CSV data here
                strHeader += DGV.Columns["Layer"].Name.ToString() + ",";
                // The header uses column names rather than header text, and the header and every
                // data line end with a trailing comma.
                strHeader += DGV.Columns["LineType"].Name.ToString() + ",";
                strHeader += DGV.Columns["Length"].Name.ToString() + ",";
                // The last slot is still empty at this point; it later becomes a line holding only
                // a comma, followed by "Total," and the text box value.
                strArr[0] += strHeader;

                // Cells 1, 2 and 4 are picked by position. A change to the property order of
                // PELTELINEntity or to the added length column shifts which values land under the
                // Layer, LineType and Length header. The cell values are unformatted, so lengths
                // are written at full precision.
                for (int i = 1; (i - 1) < DGV.RowCount; i++)
                {
                    for (int j = 0; j < iColCount; j++)
                    {
                        if (DGV.Rows[i - 1].Cells[j].Value != null)
                        {
                            switch (j)
                            {
                                case 1:
                                case 2:
                                case 4:
                                    strArr[i] = strArr[i] + DGV.Rows[i - 1].Cells[j].Value.ToString() + ",";
                                    break;
                            }
                        } // end if (DGV.Rows[i - 1].Cells[j].Value != null)
                    } // end inner for loop
                } // end outer for loop

                // Add a row with total at end
                strArr[DGV.RowCount + 1] += ",\r\nTotal," + txtbox_total.Text;
                // WriteAllLines overwrites any existing file at the chosen path.
                File.WriteAllLines(dlg.FileName, strArr, Encoding.UTF8);
                // Hands the saved file to Process.Start so it opens right after writing.
                System.Diagnostics.Process.Start(dlg.FileName);
            }
        }
        /// <summary>
        /// Table creation lives in PELTELINTables, which receives the live list with lengths in the
        /// current unit.
        /// </summary>
        private void ButtonCreate_Click(object sender, EventArgs e)
        {
            PELTELINTables.CreateTable(entCollection);
        }
        /// <summary>
        /// The order matters: CleanUpDoc reads colours from the grid rows, so it must run before
        /// the list is cleared and the grid is rebuilt.
        /// </summary>
        private void ButtonReset_Click(object sender, EventArgs e)
        {
            CleanUpDoc();
            entCollection.Clear();
            UpdateGrid();
        }
        /// <summary>
        /// Reads ObjectId and Color from the hidden grid cells, so it only works while the grid
        /// still holds the rows. With an empty grid it only redraws the screen.
        /// </summary>
        private void CleanUpDoc()
        {
            if (DataGridTotals.Rows.Count > 0)
            {
                foreach (DataGridViewRow row in DataGridTotals.Rows)
                {
                    // Every listed curve gets back the Color recorded when it was picked.
                    UpdateSelection((ObjectId)row.Cells["ObjectId"].Value, (Autodesk.AutoCAD.Colors.Color)row.Cells["Color"].Value, false);
                }
            }
            Application.UpdateScreen();
        }
        /// <summary>
        /// Sets one curve's colour in its own locked transaction, forces a redraw, optionally
        /// highlights the curve and commits. Used for selection colouring, deletion and clean-up.
        /// </summary>
        private void UpdateSelection(ObjectId objId, Autodesk.AutoCAD.Colors.Color color, bool highlight)
        {
            // Get objects required
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            Editor ed = doc.Editor;
            using (DocumentLock docLock = doc.LockDocument())
            {
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    // Opened for write because its Color is changed.
                    Curve curve = tr.GetObject(objId, OpenMode.ForWrite) as Curve;
                    curve.Color = color;
                    // Flushes graphics so the new colour is drawn before the transaction commits.
                    doc.TransactionManager.EnableGraphicsFlush(true);
                    doc.TransactionManager.QueueForGraphicsFlush();
                    doc.TransactionManager.FlushGraphics();
                    Application.UpdateScreen();
                    if (highlight)
                    {
                        curve.Highlight();
                    }
                    tr.Commit();
                }
            }
        }
        private void LineForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Make sure selected entities clear when form is closed
            // Clear selection
            CleanUpDoc();
            // Clears the shared flag in Commands after the colours are restored.
            Commands.IsWindowRunning = false;
        }

        /// <summary>
        /// Selected rows turn their curves red and highlighted; all other listed curves go back to
        /// the colour they had when picked. Each row opens its own lock and transaction, so the
        /// cost grows with the row count.
        /// </summary>
        private void DataGridTotals_SelectionChanged(object sender, EventArgs e)
        {
            if (DataGridTotals.Rows.Count > 0)
            {
                // change entity color from selection
                foreach (DataGridViewRow row in DataGridTotals.Rows)
                {
                    if (row.Selected)
                    {
                        UpdateSelection((ObjectId)row.Cells["ObjectId"].Value,
                            Autodesk.AutoCAD.Colors.Color.FromColor(Color.Red), true);
                    }
                    else
                    {
                        UpdateSelection((ObjectId)row.Cells["ObjectId"].Value,
                        (Autodesk.AutoCAD.Colors.Color)row.Cells["Color"].Value, false);
                    }
                }
            }
            Application.UpdateScreen();
        }
        /// <summary>
        /// Returns the ByLayer colour (index 256) for any id; objid is not read.
        /// </summary>
        private Autodesk.AutoCAD.Colors.Color ReturnColorToByLayer(ObjectId objid)
        {
            Autodesk.AutoCAD.Colors.Color byLayer = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256);
            return byLayer;
        }
        /// <summary>
        /// On Delete, removes each selected row's entity from entCollection and restores that
        /// curve's colour. Rows are matched through the Index cell set by UpdateGrid. The list is
        /// walked through ToArray because items are removed during the loop.
        /// </summary>
        private void DataGridTotals_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Delete)
            {
                foreach (DataGridViewRow dataRow in DataGridTotals.SelectedRows)
                {
                    foreach (PELTELINEntity ent in entCollection.ToArray())
                    {
                        // Compared as strings; Index values are unique after UpdateGrid, so at
                        // most one entity matches each row.
                        if (dataRow.Cells["Index"].Value.ToString() == ent.Index.ToString())
                        {
                            UpdateSelection(ent.ObjectId, ent.Color, false);
                            entCollection.Remove(ent);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The grid removes the row only from its bound copy; rebinding here refreshes numbering,
        /// the total and button state from entCollection.
        /// </summary>
        private void DataGridTotals_UserDeletedRow_1(object sender, DataGridViewRowEventArgs e)
        {
            UpdateGrid();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds and lays out the controls and wires all event handlers. The grid is anchored on
        /// all four sides, so it resizes with the form while the buttons stay put.
        /// </summary>
        private void InitializeComponent()
        {
            this.ButtonConverter = new System.Windows.Forms.Button();
            this.ButtonReset = new System.Windows.Forms.Button();
            this.ButtonCreate = new System.Windows.Forms.Button();
            this.ButtonSave = new System.Windows.Forms.Button();
            this.ButtonSelectEntity = new System.Windows.Forms.Button();
            this.DataGridTotals = new System.Windows.Forms.DataGridView();
            this.txtbox_total = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.DataGridTotals)).BeginInit();
            this.SuspendLayout();
            // 
            // ButtonConverter
            // 
            this.ButtonConverter.Location = new System.Drawing.Point(15, 102);
            this.ButtonConverter.Name = "ButtonConverter";
            this.ButtonConverter.Size = new System.Drawing.Size(112, 23);
            this.ButtonConverter.TabIndex = 17;
            this.ButtonConverter.Text = "Convert to Miles";
            this.ButtonConverter.UseVisualStyleBackColor = true;
            this.ButtonConverter.Click += new System.EventHandler(this.ButtonConverter_Click);
            // 
            // ButtonReset
            // 
            this.ButtonReset.Location = new System.Drawing.Point(14, 189);
            this.ButtonReset.Name = "ButtonReset";
            this.ButtonReset.Size = new System.Drawing.Size(112, 23);
            this.ButtonReset.TabIndex = 16;
            this.ButtonReset.Text = "Reset";
            this.ButtonReset.UseVisualStyleBackColor = true;
            this.ButtonReset.Click += new System.EventHandler(this.ButtonReset_Click);
            // 
            // ButtonCreate
            // 
            this.ButtonCreate.Location = new System.Drawing.Point(14, 160);
            this.ButtonCreate.Name = "ButtonCreate";
            this.ButtonCreate.Size = new System.Drawing.Size(112, 23);
            this.ButtonCreate.TabIndex = 12;
            this.ButtonCreate.Text = "Create Table";
            this.ButtonCreate.UseVisualStyleBackColor = true;
            this.ButtonCreate.Click += new System.EventHandler(this.ButtonCreate_Click);
            // 
            // ButtonSave
            // 
            this.ButtonSave.Location = new System.Drawing.Point(14, 131);
            this.ButtonSave.Name = "ButtonSave";
            this.ButtonSave.Size = new System.Drawing.Size(112, 23);
            this.ButtonSave.TabIndex = 11;
            this.ButtonSave.Text = "Save to CSV";
            this.ButtonSave.UseVisualStyleBackColor = true;
            this.ButtonSave.Click += new System.EventHandler(this.ButtonSave_Click);
            // 
            // ButtonSelectEntity
            // 
            this.ButtonSelectEntity.ForeColor = System.Drawing.SystemColors.ControlText;
            this.ButtonSelectEntity.Location = new System.Drawing.Point(14, 12);
            this.ButtonSelectEntity.Name = "ButtonSelectEntity";
            this.ButtonSelectEntity.Size = new System.Drawing.Size(112, 87);
            this.ButtonSelectEntity.TabIndex = 9;
            this.ButtonSelectEntity.Text = "Select Entity";
            this.ButtonSelectEntity.UseVisualStyleBackColor = true;
            this.ButtonSelectEntity.Click += new System.EventHandler(this.ButtonSelectEntity_Click);
            // 
            // DataGridTotals
            // 
            this.DataGridTotals.AllowUserToAddRows = false;
            this.DataGridTotals.AllowUserToOrderColumns = true;
            this.DataGridTotals.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.DataGridTotals.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.DataGridTotals.Location = new System.Drawing.Point(133, 12);
            this.DataGridTotals.Name = "DataGridTotals";
            this.DataGridTotals.Size = new System.Drawing.Size(315, 200);
            this.DataGridTotals.TabIndex = 18;
            this.DataGridTotals.SelectionChanged += new System.EventHandler(this.DataGridTotals_SelectionChanged);
            this.DataGridTotals.UserDeletedRow += new System.Windows.Forms.DataGridViewRowEventHandler(this.DataGridTotals_UserDeletedRow_1);
            this.DataGridTotals.KeyDown += new System.Windows.Forms.KeyEventHandler(this.DataGridTotals_KeyDown);
            // 
            // txtbox_total
            // 
            this.txtbox_total.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.txtbox_total.Location = new System.Drawing.Point(286, 215);
            this.txtbox_total.Name = "txtbox_total";
            this.txtbox_total.ReadOnly = true;
            this.txtbox_total.Size = new System.Drawing.Size(100, 20);
            this.txtbox_total.TabIndex = 19;
            // 
            // label1
            // 
            this.label1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(236, 215);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(44, 20);
            this.label1.TabIndex = 20;
            this.label1.Text = "Total";
            // 
            // LineForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(467, 239);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.txtbox_total);
            this.Controls.Add(this.DataGridTotals);
            this.Controls.Add(this.ButtonConverter);
            this.Controls.Add(this.ButtonReset);
            this.Controls.Add(this.ButtonCreate);
            this.Controls.Add(this.ButtonSave);
            this.Controls.Add(this.ButtonSelectEntity);
            this.Name = "LineForm";
            this.ShowIcon = false;
            this.Text = "PELTELIN Line Calculator - v1.00.0005";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.LineForm_FormClosing);
            this.Load += new System.EventHandler(this.LineForm_Load);
            ((System.ComponentModel.ISupportInitialize)(this.DataGridTotals)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
