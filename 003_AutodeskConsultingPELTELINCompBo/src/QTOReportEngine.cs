/*
 * Turns a chosen report template into Excel workbooks. GenerateFiles starts Excel and maps the
 * template name to a report object and a unit token. It keeps the project's pay item groups whose
 * formula unit contains that token and that have items. It then either writes one summary workbook
 * or copies the template to one .xls per group and fills it. Existing targets are listed and must
 * be confirmed before they are overwritten, Excel is closed in a finally block, and errors are
 * logged and shown rather than thrown out of GenerateFiles.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Text;
using System.Xml;
using Common.Logging;
using NetOffice.ExcelApi;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    #region Properties
    /// <summary>
    /// Callers set SourceFile, TargetFolder and ReportFile before GenerateFiles; ReportFile is both
    /// the template's file name in the XLS folder and the key that picks the report type.
    /// </summary>
    public class QTOReportEngine
    {
        public String ReportFile { get; set; }         
        public String SourceFile { get; set; }  
        public String TargetFolder { get; set; }

        #endregion

        #region Static.

        private static readonly ILog _logger = LogManager.GetLogger(typeof(QTOReportEngine));
        #endregion

        
        /// <summary>
        /// Maps an exact template file name, case and spaces included, to a new report object and
        /// sets unitOfMeasure to the upper-case token its groups must contain. The summary template
        /// leaves unitOfMeasure as passed, and any other name returns null without touching it.
        /// </summary>
        public static IPayItemSpreadSheet GetReportClassItem(string item, ref string unitOfMeasure, string version)
        {
            IPayItemSpreadSheet payItemSpreadSheet = null;
            switch(item)
            {
                case "Florida700-050-01_Area_Computations.xls":
                    unitOfMeasure = "AREA";
                    payItemSpreadSheet = new AreaComputationsReport();
                    break;

                case "Florida700-050-02_Curb_and_Gutter_Computations.xls":
                    unitOfMeasure = "LENGTH";
                    payItemSpreadSheet = new CurbAndGutterReport();
                    break;

                case "Florida700-050-03_Linear-Weight-Hour-Day-Each.xls":
                    // Two tokens joined by a semicolon; GenerateFiles takes every group for this
                    // report, so the string is never compared there.
                    unitOfMeasure = "AREA;LENGTH";
                    payItemSpreadSheet = new LinearWeigthHourDayEachReport();
                    break;

                case "Florida700-050-04_Volume_Measure.xls":
                    unitOfMeasure = "VOLUME";
                    payItemSpreadSheet = new VolumeMeasuresReport();
                    break;

                case "Florida700-050-05_LumpSum.xls":
                    unitOfMeasure = "LUMPSUM";
                    payItemSpreadSheet = new LumpSumReport();
                    break;

                case "Florida700-050-06_Weight_Measure_or_Liquid Volume.xls":
                    unitOfMeasure = "WEIGHT";
                    payItemSpreadSheet = new WeigthMeasureReport();
                    break;

                // No unit is set here because the summary report takes every group regardless of
                // unit.
                case "Florida700-050-10_Pay_Item_Summary.xls":
                    payItemSpreadSheet = new PayItemSummaryReport();
                    break;

                default:
                    break;
    
            }
            return payItemSpreadSheet;
        }




        /// <summary>
        /// Copies the template over any existing target, since overwrite is true. A missing
        /// template is skipped without error. Any IO error is logged and rethrown as an
        /// ApplicationException carrying the template error text.
        /// </summary>
        private static void CopyTemplateFile(string sourceFile, string groupName)
        {
            try
            {
                if (File.Exists(sourceFile))
                {
                    _logger.Info("Copying template file: " + sourceFile + " to " + groupName);
                    File.Copy(sourceFile, groupName, true);
                }
                else
                {
                    // ignore it
                }
            }
            catch (Exception ex)
            {
                // The log text names QTOReportSelectorForm, so search for that string when tracing
                // this error.
                _logger.Error("Error in QTOReportSelectorForm.CopyTemplateFile", ex);
                throw new ApplicationException(Resources.CompBooksReport_TemplateFileError_Message_Text, ex);
            }
        }



        /// <summary>
        /// Runs the whole report flow. Progress is reported as 1 before the per-group files are
        /// written and 100 after, so the worker must have progress reporting enabled. A No on the
        /// overwrite prompt returns early with nothing written.
        /// </summary>
        public void GenerateFiles(BackgroundWorker backgroundWorker)
        {
            ExcelWrapper excelObject = null;
            _logger.Debug("In GenerateFiles");
            try
            {
                string sourceFile = this.SourceFile;
                string targetDirectory = this.TargetFolder;
                string reportName = this.ReportFile;
                string unitOfMeasure = string.Empty;
                excelObject = new ExcelWrapper();
                // Excel is started first so its version can be logged; the finally block closes it
                // even on early return or error.
                excelObject.StartExcel();

                string version = excelObject.ExcelApp.Version;
                _logger.Debug("Loaded " + version + " of Excel");
               
                // ReportFile must be one of the names handled in GetReportClassItem; for any
                // other, ri is null and the next line throws into the catch block.
                IPayItemSpreadSheet ri = GetReportClassItem(this.ReportFile, ref unitOfMeasure, version);
                // SourceFile is set before any other member of the report object is used below.
                ri.SourceFile = sourceFile;
               
                // GetXLSFilePath returns an empty string when the template folder is not found,
                // which leads to the install-root error message at the end.
                string oPath = RuntimeSettings.GetXLSFilePath();
                if (!String.IsNullOrEmpty(oPath))
                {
                    string sourceDirectory = oPath;
                    string sourceFileName = System.IO.Path.Combine(sourceDirectory, reportName);
                    _logger.Debug("The soure file is: " + sourceFileName);

                    IList<string> existingTargetFiles = new List<string>();
                    // Build a list of applicable pay item groups
                    IList<PayItemGroup> applicableGroups = new List<PayItemGroup>();

                    foreach (var groupName in ri.QTOProject.PayItemGroups)
                    {
                        PayItemGroup group = groupName;
                        // The summary and Linear-Weight-Hour-Day-Each reports take every group,
                        // even ones with no formula unit or no items.
                        if (ri is PayItemSummaryReport || ri is LinearWeigthHourDayEachReport)
                        { 
                            // for Linear Weigth Hour Day reports,  process ALL UNIT TYPES
                            applicableGroups.Add(group);
                        }
                        else
                        {
                            if (group.FormulaUnit != null)
                            {
                                // Substring test on the upper-cased unit: a FormulaUnit of "Area"
                                // becomes "AREA" and matches the token of the area report, while
                                // "Length" does not.
                                if  (group.FormulaUnit.ToUpper().Contains(unitOfMeasure)) 
                                {
                                    // Each matching group's itemGroupDescription must be a key of
                                    // GroupPayItems; a missing key makes the indexer throw into
                                    // the outer catch. Groups with an empty item list are dropped.
                                    var items = ri.GroupPayItems[group.itemGroupDescription];
                                    if (items.Count > 0)
                                    {
                                        applicableGroups.Add(group);
                                    }
                                }
                            }
                        }
                    }

                    // Check to see if any files already exist
                    if (applicableGroups.Count > 0)
                    {
                        // The summary report writes one fixed-name workbook covering all
                        // applicable groups and handles its own overwrite prompt and completion
                        // message, so no progress is reported on this path.
                        if (ri is PayItemSummaryReport)
                        {
                            WritePayItemSummary(targetDirectory, sourceFileName, ri, applicableGroups);
                        }
                        else
                    
                       
                        // look for existing output files
                        {
                            foreach (var groupName in applicableGroups)
                            {
                                PayItemGroup group = groupName;
                                // One workbook per group, named from itemGroupID with spaces
                                // turned into hyphens: the ID "Item 1" gives "Item-1.xls".
                                string targetFileName =
                                    System.IO.Path.Combine(targetDirectory, group.itemGroupID.Replace(" ", "-") + ".xls");
                                // The replace runs on the whole path, folder included, in one
                                // left-to-right pass: "Item  1" (two spaces) gives "Item--1" and
                                // then "Item-1", but three spaces still leave "Item--1".
                                targetFileName = targetFileName.Replace("--", "-"); //avoid possible doble '--' char. 
                                // Files are only collected here; nothing is written until the user
                                // has seen the whole list and agreed.
                                if (System.IO.File.Exists(targetFileName))
                                {
                                    existingTargetFiles.Add(targetFileName);
                                }
                            }

                            if (existingTargetFiles.Count > 0)
                            {
                                _logger.Debug("Found existing files, prompting user to ovrewrite...");
                                // there are files which would be overwritten if we proceeded...
                                StringBuilder sb = new StringBuilder();
                                // A leading blank line makes the file names start on their own
                                // line in the message.
                                sb.AppendLine(string.Empty);
                                foreach (var existingTargetFile in existingTargetFiles)
                                {
                                    sb.AppendLine(Path.GetFileName(existingTargetFile));
                                }
                                // ask the user if they want to overwrite existing files.
                                if (
                                    System.Windows.Forms.MessageBox.Show(
                                        string.Format(
                                            Resources.CompBooksReport_FilesExist_Message_Text,
                                            sb.ToString()),
                                        Resources.CompBooksReport_ConfirmReplace_MessageBoxTitle_Text,
                                        System.Windows.Forms.MessageBoxButtons.YesNo,
                                        System.Windows.Forms.MessageBoxIcon.Question) !=
                                    System.Windows.Forms.DialogResult.Yes)
                                {
                                    _logger.Debug("User chose not to overwrite existing files.");
                                    // Returning here skips all writing; the finally block still
                                    // closes Excel.
                                    return;
                                }
                                else
                                {
                                    _logger.Debug("User chose to overwrite existing files.");
                                }
                            }

                            // do whatever is necessary to write the output files.
                            backgroundWorker.ReportProgress(1);

                            // OK, now that we know what groups apply,  call the method to create the files.
                            IList<string> generatedFiles = new List<string>();
                            foreach (var groupName in applicableGroups)
                            {
                                PayItemGroup group = groupName;
                                // The name is rebuilt with the same rules as in the existence
                                // check, so the prompt and the write refer to the same files.
                                string targetFileName =
                                    System.IO.Path.Combine(targetDirectory, group.itemGroupID.Replace(" ", "-") + ".xls");
                                targetFileName = targetFileName.Replace("--", "-"); //avoid possible doble '--' char. 
                                // A copy failure throws out of the loop, leaving files already
                                // written in place and going straight to the catch.
                                CopyTemplateFile(sourceFileName, targetFileName);

                                // Each copied template is filled through the one shared Excel
                                // instance, with the report object and the current group.
                                excelObject.FillWorkSheets(excelObject, targetFileName, ri, group);
                                // add the file to the list of files which will be reported.
                                generatedFiles.Add(targetFileName);
                            }

                            // Let the user know we've completed
                            StringBuilder sb1 = new StringBuilder{};
                            foreach (var generatedFile in generatedFiles)
                            {
                                sb1.AppendLine(Path.GetFileName(generatedFile));
                            }

                            // Progress goes straight from 1 to 100; nothing is reported per file.
                            backgroundWorker.ReportProgress(100);
                            if (sb1.Length > 0)
                            {
                                String msg = string.Format(
                                    Resources.CompBooksReport_FilesGenerated_Message_Text,
                                    targetDirectory, sb1.ToString());


                                System.Windows.Forms.MessageBox.Show(msg,
                                                                     Resources.
                                                                         CompBooksReport_ReportsComplete_MessageBoxTitle_Text,
                                                                     System.Windows.Forms.MessageBoxButtons.OK,
                                                                     System.Windows.Forms.MessageBoxIcon.Asterisk);

                            }
                        }
                    }
                    else
                    {

                        // Reached when no group passed the unit and item filters, for example a
                        // volume template on a project with only area groups.
                        System.Windows.Forms.MessageBox.Show(Resources.CompBooksReport_NoFilesGenerated_Message_Text,
                                                             Resources.CompBooksReport_ReportsComplete_MessageBoxTitle_Text,
                                                             System.Windows.Forms.MessageBoxButtons.OK,
                                                             System.Windows.Forms.MessageBoxIcon.Asterisk);
                    }

                }
                else
                {
                    Program.ShowErrorMessage(Resources.Application_InstallRootNotFound_ErrorMessage_Text);
                }
            }
            catch (Exception ex)
            {
                // Every failure in the flow ends here, including wrapped template copy errors and
                // errors rethrown by WritePayItemSummary. The user sees the message with its stack
                // trace, and the method returns normally.
                _logger.Error("Error in QTOReportSelectorForm.GenerateFiles", ex);
                var msg = ex.Message + Environment.NewLine + ex.StackTrace;
                Program.ShowErrorMessage(msg);
            }
            finally
            {
                if (excelObject != null)
                {
                    excelObject.Close();
                }
            }
        }



        private int ReadXmlFile(string source)
        {
            XmlDocument doc = new XmlDocument();
            // With a null XmlResolver, Load does not fetch external DTDs or entities referenced by
            // the file.
            doc.XmlResolver = null;
            doc.Load(source);

            XmlNodeList groupNodeList = doc.SelectNodes("//QTOProject/PayityemGroup/");
            XmlNodeList pItemNodes = doc.SelectNodes("//QTOProject/PayityemGroup/Items/Item");

            int pItemNodesCount = pItemNodes.Count;

            return pItemNodesCount;

        }

        /// <summary>
        /// Writes the single summary workbook into targetDirectory under the template's own name,
        /// confirming first if it exists. Unlike GenerateFiles, it rethrows after logging, leaving
        /// the caller's catch to show the error. It opens a second Excel instance of its own,
        /// closed in its finally block.
        /// </summary>
        private void WritePayItemSummary(string targetDirectory, string sourceFile, IPayItemSpreadSheet ri, IList<PayItemGroup> groups)
        {
            ExcelWrapper excelObject = null;
            try
            {
                string targetFileName = System.IO.Path.Combine(targetDirectory, "Florida700-050-10_Pay_Item_Summary.xls");
                // look for existing output files
                
                if (File.Exists(targetFileName))
                {
                    StringBuilder sb = new StringBuilder();
                    sb.AppendLine(string.Empty);
                    sb.AppendLine(Path.GetFileName(targetFileName));
                    // ask the user if they want to overwrite existing files.
                    if (
                        System.Windows.Forms.MessageBox.Show(string.Format(Resources.CompBooksReport_FilesExist_Message_Text, 
                        sb.ToString()), 
                        Resources.CompBooksReport_ConfirmReplace_MessageBoxTitle_Text, 
                        System.Windows.Forms.MessageBoxButtons.YesNo, 
                        System.Windows.Forms.MessageBoxIcon.Question) 
                        != System.Windows.Forms.DialogResult.Yes) 
                    {
                        // Declining returns without copying or filling, and GenerateFiles then
                        // ends too, since nothing follows the summary call there.
                        return;
                    }
                }

                // targetFileName already starts with targetDirectory; when it is a rooted path,
                // Path.Combine returns it unchanged, so the file filled below is the one copied.
                string targetFile = System.IO.Path.Combine(targetDirectory, targetFileName);

                // The template is copied before Excel is started and the copy filled.
                CopyTemplateFile(sourceFile, targetFileName);
                excelObject = new ExcelWrapper();
                excelObject.StartExcel();
                excelObject.FillPayItemSummary(excelObject, targetFile, ri, groups);

                // Here the full target path is passed where GenerateFiles passes a list of bare
                // file names.
                string msg = string.Format(Resources.CompBooksReport_FilesGenerated_Message_Text,
                                           targetDirectory, targetFileName);

                System.Windows.Forms.MessageBox.Show(msg,
                                                 Resources.CompBooksReport_ReportsComplete_MessageBoxTitle_Text,
                                                 System.Windows.Forms.MessageBoxButtons.OK,
                                                 System.Windows.Forms.MessageBoxIcon.Asterisk);
                
            }
            catch (Exception ex)
            {
                _logger.Error("Error caught in WritePayItemSummary",ex);
                throw;
            }
            finally
            {
                if (excelObject != null)
                {
                    excelObject.Close();
                }
            }
        }

    }

}
