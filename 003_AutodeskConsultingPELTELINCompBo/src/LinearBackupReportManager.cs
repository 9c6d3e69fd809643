/*
 * Builds an Excel backup report, grouped by pay item, from hatches in the active drawing, and adds
 * text labels that link hatches to alignments. The report runs as one chain: a dialog, hatch
 * selection, a check of each hatch's alignment, grouping report items by pay item into the shared
 * dictionary, and then writing each group onto a copy of the template's first sheet before saving
 * a copy of the workbook. Labelling writes extended data onto each hatch: its alignment handle, an
 * item id and the handle of its last label. Each label text gets the handle of its hatch. The
 * report and the duplicate-label check later read these cross-references back.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using NetOffice.ExcelApi.Enums;
using System.Windows.Forms;
using System.IO;
using System.Text;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil.DatabaseServices;
using Common.Logging;
using System.Diagnostics;
using Autodesk.AutoCAD.ApplicationServices.Core;
using NetOffice.ExcelApi;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    public class LinearBackupReportManager
    {
        private static readonly ILog _logger = LogManager.GetLogger(typeof(LinearBackupReportManager));

        Autodesk.AutoCAD.ApplicationServices.Document _doc = null;

        // <PayItem, <row info> >
        IDictionary<string, IList<LinearBackupReportItem>> _linearReportDictionary;

        public LinearBackupReportManager()
        {
            _doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        }

        public void AddLabelsAndGenerateReport()
        {
        }

        public void GenerateReport()
        {
            ExcelWrapper excelWrapper = new ExcelWrapper();
            try
            {
                LinearBackupReportForm reportForm = new LinearBackupReportForm();
                // Nothing is selected or written unless the user confirms the dialog, and Excel is
                // not started in that case.
                if (AcApp.ShowModalDialog(reportForm) == System.Windows.Forms.DialogResult.OK)
                {
                    _linearReportDictionary = new Dictionary<string, IList<LinearBackupReportItem>>();
                    ObjectIdCollection ids = null;
                    // Auto selection passes null, so the collector searches the drawing itself.
                    // Otherwise it filters the hatches the user picks.
                    if (reportForm.AutoSelectObjects)
                    {
                        ids = EntityCollector.GetAllHatchesWithAreaIds(null);
                    }
                    else
                    {
                        ids = EntityCollector.GetAllHatchesWithAreaIds(EntityCollector.GetPeltelinHatchEntities());
                    }

                    if (ids != null && ids.Count > 0)
                    {
                        // Validation comes before Excel is started, so a hatch with an
                        // unresolvable alignment stops the run after only an error message.
                        if (ValidateAlignments(ids))
                        {
                            excelWrapper.StartExcel();
                            // The dictionary must be filled before WriteLinearBackupReport, which
                            // reads it.
                            CreateReportDictionary(ids, reportForm.DatabaseName);

                            string path = RuntimeSettings.GetXLSFilePath();
                            // The template workbook is expected in the configured XLS folder under
                            // this fixed name. If it is missing, the install-root error is shown
                            // instead.
                            path += @"\PELTELINLinearBackupReport.xls";
                            System.IO.FileInfo info = new System.IO.FileInfo(path);
                            if (info.Exists)
                            {
                                NetOffice.ExcelApi.Workbook workbook2 = excelWrapper.OpenWorkBook(path);

                                // Create a sheet for each pay item
                                WriteLinearBackupReport(workbook2);

                                string savepath = this.GetSaveFilePath();
                                if (!string.IsNullOrEmpty(savepath))
                                {
                                    // SaveCopyAs writes to the chosen path and leaves the opened
                                    // template as it is.
                                    workbook2.SaveCopyAs(savepath);
                                    AcadUtils.WriteMessage(string.Format(Resources.LinearBackupReport_ReportCompleted_Prompt_Text, savepath));
                                }
                                else
                                {
                                    AcadUtils.WriteMessage(Resources.LinearBackupReport_ReportCancelled_Prompt_Text);
                                }
                            }
                            else
                            {
                                Program.ShowErrorMessage(Resources.Application_InstallRootNotFound_ErrorMessage_Text);
                            }
                        }
                    }
                    else
                    {
                        AcadUtils.WriteMessage(Resources.Application_NoHatches_Selected);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error("Caught error in GenerateReport", ex);
                // The error is logged and rethrown, so callers still see the failure. The finally
                // block below closes Excel either way.
                throw;
            }
            finally
            {
                excelWrapper.Close();
            }
        }

        protected string GetSaveFilePath()
        {
            // An empty string is returned when the dialog is cancelled, and GenerateReport treats
            // that as a cancelled save.
            string filepath = string.Empty;
            SaveFileDialog saveFileDialog = new SaveFileDialog();
            saveFileDialog.Title = Resources.LinearBackupReport_SaveReport_SaveFileDialog_Text;
            saveFileDialog.Filter = Resources.LinearBackupReport_SelectFilter_SaveFileDialog_Filter;
            saveFileDialog.InitialDirectory = Environment.CurrentDirectory;
            if (saveFileDialog.ShowDialog() == DialogResult.OK)
            {
                filepath = saveFileDialog.FileName;
            }

            return filepath;
        }

        protected void WriteLinearBackupReport(NetOffice.ExcelApi.Workbook workbook)
        {
            try
            {
                // Copying into a SortedDictionary orders the pay items by id, so sheets are
                // created in sorted order rather than in the order the hatches were found.
                SortedDictionary<string, IList<LinearBackupReportItem>> reportDictionary = new SortedDictionary<string, IList<LinearBackupReportItem>>(this._linearReportDictionary);
                NetOffice.ExcelApi.Worksheet xlWorkSheet = null;
                // Assumes that the excel file was already open.
                IList<LinearBackupReportItem> payItems;
                int rowOffset = 0;
                foreach (string payitemId in reportDictionary.Keys)
                {
                    payItems = reportDictionary[payitemId];
                    // The offset restarts for each pay item because every pay item gets its own
                    // sheet. For example, the third item of a group goes to its attribute row plus
                    // 2.
                    rowOffset = 0;
                    foreach (LinearBackupReportItem item in payItems)
                    {
                        // This is called for every item. The first item of a pay item creates the
                        // sheet, and later items find that sheet again by name.
                        xlWorkSheet = CreatePayItemSheet(item.PayItemId, workbook);

                        Type itemType = item.GetType();
                        // Cell positions come from ExcelCellValueAttribute on the item's
                        // properties. Properties without the attribute are not written.
                        foreach (System.Reflection.PropertyInfo prop in itemType.GetProperties())
                        {
                            object[] attrs = prop.GetCustomAttributes(typeof(ExcelCellValueAttribute), false);
                            if (attrs.Length > 0)
                            {
                                ExcelCellValueAttribute att = attrs[0] as ExcelCellValueAttribute;
                                if (att != null)
                                {
                                    if (att.AdjustRowCount)
                                    {
                                        // Row-adjusted properties form the table body, one row per
                                        // item.
                                        xlWorkSheet.Cells[att.Row + rowOffset, att.Column].Value2 = prop.GetValue(item, null);
                                    }
                                    else
                                    {
                                        // Fixed-row properties go to the same cell for every item,
                                        // so the last item of the group leaves its value there.
                                        xlWorkSheet.Cells[att.Row, att.Column].Value2 = prop.GetValue(item, null);
                                    }
                                }
                            }
                        }
                        rowOffset++;
                    }
                }

                // Delete the source sheet
                xlWorkSheet = workbook.Sheets[1] as NetOffice.ExcelApi.Worksheet;
                // Sheet 1 is the template that CreatePayItemSheet copies. New sheets are always
                // added after it, so index 1 still points to it here, and it is removed from the
                // output.
                xlWorkSheet.Delete();
            }
            catch (Exception ex)
            {
                _logger.Error("Caught error in WriteLinearBackupReport", ex);
                throw;
            }
        }

        /// <summary>
        /// Creates a worksheet if not found for the payitemId
        /// </summary>
        /// <param name="payItemId"></param>
        /// <param name="workBook"></param>
        /// <returns></returns>
        protected NetOffice.ExcelApi.Worksheet CreatePayItemSheet(string payItemId, NetOffice.ExcelApi.Workbook workBook)
        {
            NetOffice.ExcelApi.Worksheet tempSheet = workBook.Worksheets[1] as NetOffice.ExcelApi.Worksheet;
            // Excel sheet indexes start at 1. The search compares each sheet's name with the pay
            // item id.
            for (int i = 1; i <= workBook.Worksheets.Count; i++)
            {
                tempSheet = workBook.Worksheets[i] as NetOffice.ExcelApi.Worksheet;
                Debug.WriteLine(tempSheet.Name);
                if (tempSheet.Name == payItemId)
                {
                    // Found the worksheet
                    return tempSheet;
                }
            }

            // Copy the source sheet, not a sheet already filled for another pay item.
            tempSheet = workBook.Worksheets[1] as NetOffice.ExcelApi.Worksheet;
            // Passing Type.Missing for Before and the last sheet for After places the copy at the
            // end, which is why the next line can take the last sheet as the new one.
            tempSheet.Copy(Type.Missing, workBook.Worksheets[workBook.Worksheets.Count]);
            tempSheet = workBook.Worksheets[workBook.Worksheets.Count] as NetOffice.ExcelApi.Worksheet;
            tempSheet.Name = payItemId;
            return tempSheet;
        }

        public bool AddLabels()
        {
            LinearBackupReportAddLabels addLabelsForm = new LinearBackupReportAddLabels();
            if (AcApp.ShowModalDialog(addLabelsForm) == DialogResult.OK)
            {
                ObjectIdCollection ids = null;
                // Auto selection takes every PELTELIN hatch, while manual selection asks the user
                // to pick.
                if (addLabelsForm.AutoSelectObjects)
                {
                    ids = EntityCollector.GetAllPeltelinHatchEntities();
                }
                else
                {
                    ids = EntityCollector.GetPeltelinHatchEntities();
                }

                int labelsAdded = 0;
                int hatchHasLabel = 0;

                using (Transaction trans = AcadUtils.StartTransaction())
                {
                    foreach (ObjectId id in ids)
                    {
                        Hatch hatch = trans.GetObject(id, OpenMode.ForWrite) as Hatch;

                        try
                        {
                            // Hatches that already have a label, found through the HatchHandle
                            // back-reference on existing texts, are counted and left alone, so
                            // running the command again does not duplicate labels.
                            if (!HatchHasAssociatedLabel(hatch, trans))
                            {
                                if (AddLabel(hatch, trans, addLabelsForm.AlignmentId, addLabelsForm.LayerId, addLabelsForm.TextStyleId, addLabelsForm.TextAlignment, addLabelsForm.TextHeight, addLabelsForm.TextRotation, addLabelsForm.AddAreaLabel))
                                {
                                    // 2 labels if area label is added.
                                    if (addLabelsForm.AddAreaLabel)
                                    {
                                        // The count assumes the area label was created whenever
                                        // the id label was, because AddLabel's return value
                                        // reflects only the id label.
                                        labelsAdded += 2;
                                    }
                                    else
                                    {
                                        labelsAdded++;
                                    }
                                }
                            }
                            else
                            {
                                hatchHasLabel++;
                            }
                        }
                        finally
                        {
                            if (hatch != null) { hatch.Dispose(); }
                        }
                    }
                    // One commit covers all hatches, so the extended data and texts from the whole
                    // run are written together.
                    trans.Commit();
                }

                if (hatchHasLabel > 0)
                {
                    AcadUtils.Editor.WriteMessage("\n" + string.Format(Resources.LinearBackupReportAddLabels_FoundNHatchesWithLabels_AcadPrompt_Text, hatchHasLabel));
                }
                AcadUtils.Editor.WriteMessage("\n" + string.Format(Resources.LinearBackupReportAddLabels_AddNLabels_AcadPrompt_Text, labelsAdded));

                // True means the dialog was confirmed, even if no label was added.
                return true;
            }
            else
            {
                return false;
            }
        }

        public bool AddLabel(Hatch hatch, Transaction trans, ObjectId alignmentId, ObjectId layerId, ObjectId textStyleId,
                                TextHorizontalMode horzMode, double textHeight, double rotation, bool addAreaLabel)
        {
            bool result = false;
            // An existing item id on the hatch is reused, so relabelling keeps the same id.
            // Otherwise a new id is generated.
            string id = GenerateId(hatch);
            // The alignment handle and item id must be on the hatch before the report runs,
            // because CreateLinearReportItem and ValidateAlignments read them back.
            SetXDataOnHatch(ref hatch, alignmentId, id);

            // Compute center of gravity of the hatch.  This point will be the base for the label.
            Point3d pt = AcadUtils.GetHatchMidPoint(hatch);

            string labelText = string.Format(Resources.LinearBackupReportAddLabels_LabelText_Text, id);
            ObjectId textId = AcadUtils.AddDBText(trans, pt, labelText, layerId, textStyleId, textHeight, rotation, horzMode);
            if (textId.IsValid)
            {
                result = true;
                // The text gets a back-reference to the hatch's handle, which
                // HatchHasAssociatedLabel uses to detect existing labels.
                SetXDataOnText(textId, hatch, trans);
            }

            if (addAreaLabel)
            {
                // The area label sits one text height plus a quarter below the id label. For
                // example, a height of 4 moves it down by 5 units.
                pt = new Point3d(pt.X, pt.Y - (textHeight + textHeight * .25), pt.Z);

                // The hatch area is taken as square feet and divided by 9 to give square yards.
                // For example, 900 becomes 100 SY. A failed area read gives 0.
                double sqyd = GetHatchArea(hatch) / 9.0;
                string formattedValue = AcadUtils.FormatAreaValue(sqyd);
                labelText = formattedValue + " SY";
                textId = AcadUtils.AddDBText(trans, pt, labelText, layerId, textStyleId, textHeight, rotation, horzMode);
                SetXDataOnText(textId, hatch, trans);
            }

            // Update the hatch so that the hatch references the last added text.
            if (textId.IsValid)
            {
                AcadUtils.SetXData(hatch, Resources.Application_XDATA_ApplicationName_Text, "TextHandle", textId.Handle.ToString());
            }

            // The result reports only whether the id label was created.
            return result;
        }

        protected void CreateReportDictionary(ObjectIdCollection ids, string databaseName)
        {
            using (Transaction trans = AcadUtils.StartTransaction())
            {
                foreach (ObjectId id in ids)
                {
                    // Each hatch is disposed in the finally block, and the transaction is
                    // committed once after the loop.
                    Hatch hatch = trans.GetObject(id, OpenMode.ForWrite) as Hatch;
                    try
                    {
                        string handle = hatch.Handle.ToString();
                        double area = 0.0;
                        try
                        {
                            area = hatch.Area;
                        }
                        catch (Exception ex)
                        {
                            System.Diagnostics.Debug.WriteLine(ex.Message);
                        }

                        LinearBackupReportItem reportItem = CreateLinearReportItem(hatch, databaseName);
                        // A null item is skipped. A hatch whose alignment cannot be resolved
                        // throws instead, which ends the report.
                        if (reportItem != null)
                        {
                            // The first item of a pay item creates that pay item's list. Later
                            // items are appended, keeping the order in which the hatches were
                            // read.
                            if (!_linearReportDictionary.ContainsKey(reportItem.PayItemId))
                            {
                                IList<LinearBackupReportItem> payItems = new List<LinearBackupReportItem>();
                                _linearReportDictionary.Add(reportItem.PayItemId, payItems);
                            }
                            IList<LinearBackupReportItem> items = _linearReportDictionary[reportItem.PayItemId];
                            items.Add(reportItem);
                        }
                    }
                    finally
                    {
                        if (hatch != null) { hatch.Dispose(); }
                    }
                }

                trans.Commit();
            }
        }

        /// <summary>
        /// Returns 0 when the area cannot be computed, so the report shows a zero area instead of
        /// failing. The error is logged.
        /// </summary>
        protected double GetHatchArea(Hatch hatch)
        {
            double area = 0.0;
            try
            {
                area = hatch.Area;
            }
            catch (Exception ex)
            {
                _logger.Error("Could not compute hatch area for hatch: " + hatch.ObjectId.ToString(), ex);
                System.Diagnostics.Debug.WriteLine(ex.Message);
            }
            return area;
        }

        #region Add label methods
        private bool HatchHasAssociatedLabel(Hatch hatch, Transaction trans)
        {
            bool result = false;
            Handle hHandle = hatch.Handle;
            // All PELTELIN texts in the drawing are scanned for every hatch, so the cost grows
            // with hatches times texts.
            ObjectIdCollection textIds = EntityCollector.GetAllPeltelinTextEntities();
            foreach (ObjectId id in textIds)
            {
                if (id.IsValid)
                {
                    DBText dbText = trans.GetObject(id, OpenMode.ForRead) as DBText;
                    if (dbText != null)
                    {
                        Dictionary<string, string> eed = AcadUtils.GetRegAppEED(dbText, EntityCollector.APPLICATION_NAME);
                        string strHandle = string.Empty;
                        if (eed.TryGetValue("HatchHandle", out strHandle))
                        {
                            // Handles are compared as strings, matching the form SetXDataOnText
                            // stores.
                            if (hHandle.ToString().CompareTo(strHandle) == 0)
                            {
                                result = true;
                                break;
                            }
                        }
                    }
                    // Texts are disposed as the loop moves on. On a match the loop breaks before
                    // this line.
                    if (dbText != null) { dbText.Dispose(); }
                }
            }
            return result;
        }
        #endregion Add label methods

        //------------------------------------------------------
        // Linear Report Utility Methods
        protected LinearBackupReportItem CreateLinearReportItem(Hatch hatch, string databaseName)
        {
            LinearBackupReportItem reportItem = null;

            // Get the XDATA for the hatch
            Dictionary<string, string> kvDict = AcadUtils.GetRegAppEED(hatch, Resources.Application_XDATA_ApplicationName_Text);
            string payItemId = kvDict["PayItem"];

            // doc-note the computemethod currenty in the format of computemethod,uom
            if (payItemId != null)
            {
                reportItem = new LinearBackupReportItem();
                double offset;
                string station;

                Point3d location = AcadUtils.GetHatchMidPoint(hatch);

                // The alignment is resolved from the hex handle string stored on the hatch and
                // disposed right after its name and the station and offset are read.
                Alignment alignment = GetAlignment(kvDict["AlignmentId"]);
                if (alignment != null)
                {
                    GetStationAndOffset(alignment, AcadUtils.GetHatchMidPoint(hatch), out station, out offset);
                    reportItem.AlignmentName = alignment.Name;
                    alignment.Dispose();

                    reportItem.Area = AcadUtils.FormatAreaValue(GetHatchArea(hatch) / 9.0);
                    reportItem.AreaId = kvDict["AreaId"];
                    reportItem.DatabaseName = databaseName;
                    // Easting and northing are the X and Y of the hatch midpoint, written as
                    // unformatted strings.
                    reportItem.Easting = AcadUtils.GetHatchMidPoint(hatch).X.ToString();
                    reportItem.Northing = AcadUtils.GetHatchMidPoint(hatch).Y.ToString();
                    reportItem.Offset = AcadUtils.FormatDistanceValue(offset);
                    reportItem.PayItemDescription = kvDict["Description"];
                    reportItem.PayItemId = payItemId;
                    reportItem.Shape = "Shape";          // Staff said they don't want us supporting this field.
                    reportItem.Station = station;
                    // Extract the unit of measure from the computemethod.
                    string computemethod = kvDict["ComputeMethod"];
                    // ComputeMethod holds a method and a unit separated by a comma. "AREA,SY"
                    // gives SY, while a value without exactly two non-empty parts leaves the unit
                    // unset.
                    string[] parts = computemethod.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    if (parts.Length == 2)
                    {
                        reportItem.UnitOfMeasure = parts[1];
                    }
                }
                else
                {
                    string alignmentPointer = "Area Id" + kvDict["AreaId"];
                    // ValidateAlignments normally catches this first. This throw covers a hatch
                    // whose alignment cannot be resolved here.
                    throw new ApplicationException(string.Format(Resources.LinearBackupReport_InvalidReferencedAlignments_Exception_Text, alignmentPointer));
                }
            }

            return reportItem;
        }

        protected void GetStationAndOffset(Alignment alignment, Point3d pt, out string station, out double offset)
        {
            try
            {
                offset = 0.0;
                double sta = 0.0;
                station = string.Empty;
                if (alignment != null)
                {
                    // StationOffset projects the point onto the alignment and fills the raw
                    // station and the perpendicular offset. The station is then formatted with
                    // station equations applied.
                    alignment.StationOffset(pt.X, pt.Y, ref sta, ref offset);
                    station = alignment.GetStationStringWithEquations(sta);
                }
            }
            catch (Exception ex)
            {
                _logger.Error("Error getting station and offset", ex);
                throw;
            }
        }

        protected Alignment GetAlignment(string alignmentId)
        {
            Alignment alignment = null;

            // The stored handle is hexadecimal text, as written by SetXDataOnHatch. For example,
            // "2A3" parses to 675.
            long l = System.Convert.ToInt64(alignmentId, 16);
            Handle lineWorkHandle = new Handle(l);
            // Passing false means a handle that is not found is not created. An invalid or erased
            // id makes the method return null.
            ObjectId id = AcadUtils.Database.GetObjectId(false, lineWorkHandle, 0);
            if (id.IsValid && !id.IsErased)
            {
                using (Transaction trans = id.Database.TransactionManager.StartTransaction())
                {
                    alignment = trans.GetObject(id, OpenMode.ForRead) as Alignment;
                    trans.Commit();
                }
            }
            // Callers dispose the returned alignment themselves.
            return alignment;
        }

        private string GenerateId(Hatch hatch)
        {

            Dictionary<string, string> kvDict = AcadUtils.GetRegAppEED(hatch, EntityCollector.APPLICATION_NAME);
            if (kvDict.ContainsKey(Resources.Application_ItemId_XDATA_Key_Text))
            {
                return kvDict[Resources.Application_ItemId_XDATA_Key_Text];
            }
            else
            {
                long result = 1;
                // Each GUID byte is increased by one so no factor is zero. The product, minus the
                // current tick count, is formatted as lowercase hex.
                foreach (byte b in Guid.NewGuid().ToByteArray())
                    result *= b + 1;
                return string.Format("{0:x}", result - DateTime.Now.Ticks);
            }
        }
        #region XData methods
        protected void SetXDataOnHatch(ref Hatch hatch, ObjectId id, string areaId)
        {
            Autodesk.AutoCAD.DatabaseServices.Entity entity = hatch;

            // This will be the anchor point.  If the alignment is renamed in the drawing, we can't be
            // sure the pointer to the alignment in the XDATA will be valid.
            IntPtr intPtr = id.OldIdPtr;
            // Handle object id can be resolved per session and is further persistent between sessions.
            string alignmentId = id.Handle.ToString();

            // The alignment is stored by handle, which stays the same across sessions, and
            // GetAlignment parses it back into an ObjectId.
            AcadUtils.SetXData(hatch, Resources.Application_XDATA_ApplicationName_Text, Resources.Application_AlignmentId_XDATA_Key_Text, alignmentId);
            AcadUtils.SetXData(hatch, Resources.Application_XDATA_ApplicationName_Text, Resources.Application_ItemId_XDATA_Key_Text, areaId);
        }

        protected void SetXDataOnText(ObjectId id, Hatch hatch, Transaction trans)
        {
            if (id.IsValid)
            {
                DBText text = trans.GetObject(id, OpenMode.ForWrite) as DBText;

                if (text != null)
                {
                    // Texts that are not DBText are skipped, and only a valid id is opened.
                    AcadUtils.SetXData(text, Resources.Application_XDATA_ApplicationName_Text, Resources.Application_HatchHandle_XDATA_Key_Text, hatch.Handle.ToString());
                }
            }
        }
        #endregion XData methods

        protected bool ValidateAlignments(ObjectIdCollection ids)
        {
            bool result = true;
            StringBuilder alignmentList = new StringBuilder();

            // Validation:  All hatches must have an associated alignment.
            using (Transaction trans = AcadUtils.StartTransaction())
            {
                foreach (ObjectId id in ids)
                {
                    Hatch hatch = trans.GetObject(id, OpenMode.ForRead) as Hatch;

                    try
                    {
                        Dictionary<string, string> kvDict = AcadUtils.GetRegAppEED(hatch, Resources.Application_XDATA_ApplicationName_Text);
                        if (kvDict != null)
                        {
                            // Hatches with no AlignmentId entry are not reported here.
                            if (kvDict.ContainsKey("AlignmentId"))
                            {
                                Alignment alignment = GetAlignment(kvDict["AlignmentId"]);

                                try
                                {
                                    if (alignment == null)
                                    {
                                        string alignmentPointer = "Area Id" + kvDict["AreaId"];
                                        // Every unresolved hatch is added to the list, so one
                                        // message names all failing area ids instead of only the
                                        // first.
                                        alignmentList.Append(alignmentPointer + "\n");
                                    }
                                }
                                finally
                                {
                                    if (alignment != null) { alignment.Dispose(); }
                                }
                            }
                        }
                    }
                    finally
                    {
                        if (hatch != null) { hatch.Dispose(); }
                    }
                }

                trans.Commit();
            }

            // The error is shown here and false is returned, so GenerateReport stops without
            // throwing.
            if (alignmentList.Length > 0)
            {
                string exceptionMessage = String.Format(Resources.LinearBackupReport_InvalidReferencedAlignments_Exception_Text, alignmentList.ToString());
                Program.ShowErrorMessage(exceptionMessage);
                result = false;
            }

            return result;
        }
    }
}
