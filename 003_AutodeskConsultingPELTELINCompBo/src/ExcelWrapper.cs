/*
 * Fills Excel pay item workbooks from templates through NetOffice; StartExcel must run before any
 * workbook is opened, and Close quits that same instance. FillWorkSheets handles one pay item
 * group and FillPayItemSummary handles a list of groups. Each one opens the template, works out
 * how many extra pages the row count needs, duplicates a template sheet with CreateCopy, writes
 * the values, then saves and closes the workbook. Rows travel as semicolon-joined strings, while
 * cell locations from IPayItemSpreadSheet arrive as "row,column" strings that are parsed where
 * they are used. The total formulas depend on the sheet names set during copying.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using NetOffice.ExcelApi;
using LateBindingApi.Core;
using Common.Logging;
using System.Diagnostics;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    public class ExcelWrapper
    {
        private static readonly ILog _logger = LogManager.GetLogger(typeof(ExcelWrapper));//Create instance of Logger
        /// <summary>
        /// Set by StartExcel or the ExcelApp setter and cleared by Close; OpenWorkBook needs it to
        /// be set.
        /// </summary>
        private Application _excelApp;

        public ExcelWrapper()
        {
            _logger.Info("Initializing Api COMObject Support");
            // Runs in the constructor, so it always happens before StartExcel creates the Excel
            // Application object.
            Factory.Initialize();//Initialize Factory to support Late Binding method calling
        }


        public Application ExcelApp
        {
            get { return _excelApp; }
            set { _excelApp = value; }
        }
        public void Close()
        {
            _logger.Info("Closing excel");
            // The null check and the reset below make a second Close, or a Close before
            // StartExcel, do nothing.
            if (_excelApp != null)
            {
                _excelApp.Quit();
                _excelApp.Dispose();
                _excelApp = null;
            }
        }

        public Workbook OpenWorkBook(string fileName)
        {
            _logger.Info("OpenWorkBook:" + fileName);
            return _excelApp.Workbooks._Open(fileName);
        }
        
        public void StartExcel()
        {
            _logger.Info("Starting application");
            _excelApp = new NetOffice.ExcelApi.Application();
            // Alerts are off so that Excel does not stop on confirmation prompts, such as the one
            // a sheet Delete normally raises in WriteValues.
            _excelApp.DisplayAlerts = false;
        }

        public string ReadCellValue(Workbook book, int row, int column)
        {
            _logger.Info("ReadCellValue:" + row.ToString() + column.ToString());
            // Reads only from the book's first sheet, and activates that sheet before taking the
            // cell.
            Worksheet workSheet = book.Sheets[1] as Worksheet;
            workSheet.Activate();
            Range range = workSheet.Cells[row, column];
            string value = range.Value2.ToString();
            return value;
        }

        public void CreateCopy(Workbook workBook, int copies, int sheetToCopy, bool hasEndingSheet)
        {
            _logger.Info("CreateCopy called");
            for (int i = 0; i < copies; i++)
            {
                // The source sheet is looked up by index on every pass. Copies land at or near the
                // end of the book, so a low index such as 1 or 2 keeps pointing at the same
                // template sheet.
                Worksheet workSheet = workBook.Worksheets[sheetToCopy] as Worksheet;
                string name;
                if (hasEndingSheet)
                {
                    // Copy with only a Before argument inserts ahead of the last sheet, so the
                    // ending sheet stays last and the copy sits at Count - 1. Example: with 3
                    // sheets the copy becomes sheet 3 of 4 and is named 'Sheet 3'.
                    workSheet.Copy(workBook.Worksheets[workBook.Worksheets.Count]);
                    workSheet = workBook.Worksheets[workBook.Worksheets.Count - 1] as Worksheet;
                    name = workSheet.Name;
                    workSheet.Name = "Sheet " + (workBook.Worksheets.Count - 1);
                }
                else
                {
                    // Type.Missing for Before and the last sheet as After appends the copy.
                    // Example: with 2 sheets the copy becomes sheet 3, named 'Sheet 3', which
                    // matches the names the formulas in WriteSheetTotals use.
                    workSheet.Copy(Type.Missing, workBook.Worksheets[workBook.Worksheets.Count]);
                    workSheet = workBook.Worksheets[workBook.Worksheets.Count] as Worksheet;
                    name = workSheet.Name;
                    workSheet.Name = "Sheet " + workBook.Worksheets.Count;
                    Debug.WriteLine(workSheet.Name);
                }
            }
        }
                                
        public void FillWorkSheets(ExcelWrapper excel, string groupFileName, IPayItemSpreadSheet cg, PayItemGroup group)
        {
            _logger.Info("FillWorkSheets called, " + groupFileName);
            Workbook workBook = null;
            try
            {
                // Opened through the passed wrapper, whose Excel instance must already be running;
                // the finally block closes the book even if writing fails.
                workBook = excel.OpenWorkBook(groupFileName);
                int pagesCount = 0;
                IList<string> items = cg.GroupPayItems[group.itemGroupDescription];
                                
                // Extra pages are made only when the items exceed the template's capacity.
                // Example: 85 items, 20 first-page rows and 30 rows per further sheet give ceil(65
                // / 30) = 3 further pages. One is subtracted because the template's sheet 2
                // already is one, so two copies of sheet 2 are appended.
                if((items.Count > cg.TotalRows))
                {
                    double count = ((double)(items.Count - cg.FirstPageTotalRows)/(double)cg.TotalRowsPerSheet);
                    pagesCount = (int)Math.Ceiling(count);
                    pagesCount--;
                }

                Worksheet workSheet = workBook.Worksheets[1] as Worksheet;

                if (pagesCount >= 1)
                {
                    // The copies must exist before WriteValues runs, because WritePages fills
                    // every sheet from 2 to the end and WriteSheetTotals takes the second and last
                    // sheet names.
                    CreateCopy(workBook, pagesCount, 2, false);
                }
                
                WriteValues(cg, items, workBook, group);

                workSheet = workBook.Worksheets[1] as Worksheet;
                // Sheet 1 is made active before saving, so the saved file opens on the first page.
                workSheet.Activate();
                workBook.Save();
            }
            finally
            {
                if (workBook != null)
                {
                    // Closed without saving because Save has already run; if an exception was
                    // thrown, unsaved changes are dropped.
                    workBook.Close(false);
                }
            }
        }

        public void FillPayItemSummary(ExcelWrapper excel, string groupFileName, IPayItemSpreadSheet cg, IList<PayItemGroup> groups)
        {
            _logger.Info("FillPayItemSummary called, " + groupFileName);
            Workbook workBook = null;
            try
            {
                workBook = excel.OpenWorkBook(groupFileName);
                int pagesCount = 0;

                if ( (groups.Count > cg.TotalRows))
                {
                    if (cg is PayItemSummaryReport)
                    {
                        // For a summary report the whole group count is divided and nothing is
                        // subtracted afterwards. Example: 70 groups at 30 rows per sheet give
                        // ceil(2.33) = 3 copies.
                        double count = ((double)(groups.Count) / (double)cg.TotalRowsPerSheet); //Because first sheet is fully used by the headers
                        pagesCount = (int)Math.Ceiling(count);
                    }
                    else
                    {
                        // Same page arithmetic as FillWorkSheets: groups beyond the first page,
                        // rounded up to whole sheets, minus the sheet the template already holds.
                        double count = ((double)(groups.Count - cg.FirstPageTotalRows) / (double)cg.TotalRowsPerSheet);
                        pagesCount = (int)Math.Ceiling(count);
                        pagesCount--;
                    }
                }

                Worksheet workSheet = workBook.Worksheets[1] as Worksheet;

                if (pagesCount >= 1)
                {
                    if (cg is PayItemSummaryReport)
                    {
                        // The second template sheet is renamed before copying so that its name
                        // stays clear of the 'Sheet n' names CreateCopy assigns, since Excel
                        // rejects duplicate sheet names. It is renamed again after writing.
                        workSheet = workBook.Sheets[2] as Worksheet;
                        workSheet.Name = "Sheet X";
                    }
                    // Copies of sheet 1 go in before the last sheet, so the template's ending
                    // sheet stays last.
                    CreateCopy(workBook, pagesCount, 1, true);
                }
                WriteGroupValues(cg, workBook, groups);

                if (cg is PayItemSummaryReport)
                {
                    // The ending sheet, still last, takes the next number in the sequence, e.g.
                    // 'Sheet 5' in a five-sheet book.
                    workSheet = workBook.Sheets[workBook.Sheets.Count] as Worksheet;
                    workSheet.Name = "Sheet " + workBook.Sheets.Count;
                }

                workSheet = workBook.Worksheets[1] as Worksheet;
                workSheet.Activate();
                workBook.Save();
            }
            finally
            {
                if (workBook != null)
                {
                    workBook.Close(false);
                }
            }
        }

        /// <summary>
        /// Turns a 1-based column number into a letter for A1 references: 1 gives 'A', 4 gives 'D'.
        /// Only 1 to 26 map to a letter, because a single character is returned.
        /// </summary>
        private char GetColumnAlpha(int columnIndex)
        {
            //Letter A has Unicode index as 65
            int unicode = columnIndex + 64;
            return Convert.ToChar(unicode);
        }

        private void WriteValues(IPayItemSpreadSheet ri, IList<string> items, Workbook workBook, PayItemGroup group)
        {
            // Sheet 2 is the continuation template. When every item fits on the first page it is
            // deleted before totals are written, so WriteSheetTotals sees a one-sheet book.
            if (items.Count < ri.FirstPageTotalRows)
            {
                Worksheet secondWorkSheet = workBook.Sheets[2] as Worksheet;
                secondWorkSheet.Delete();
            }

            WriteFirstPage(ri, items, workBook, group);

            if (items.Count > ri.FirstPageTotalRows)
            {
                WritePages(ri, items, workBook, group);
            }
        }

        private void WriteGroupValues(IPayItemSpreadSheet ri, Workbook workBook, IList<PayItemGroup> groups)
        {
            IList<string> items = new List<string>();
            // Each group is flattened to 'unit;id;description;quantity', so WriteSummaryPages can
            // map the fields to columns in order.
            foreach (PayItemGroup group in groups)
            {
                StringBuilder groupDetails = new StringBuilder();
                groupDetails.Append(group.unitOfMeasure);
                groupDetails.Append(";");
                groupDetails.Append(group.itemGroupID);
                groupDetails.Append(";");
                groupDetails.Append(group.itemGroupDescription);
                groupDetails.Append(";");
                groupDetails.Append(group.estimatedQuantity);
                items.Add(groupDetails.ToString());
            }
            if (items.Count > 0)
            {
                WriteSummaryPages(ri, workBook, items);
            }
        }

        private void WriteUnitsOfMeasure(IPayItemSpreadSheet ri, PayItemGroup group, Worksheet sheet)
        {
            IList<string> unitOfMeasure = ri.UnitOfMesaure;
            foreach (string unit in unitOfMeasure)
            {
                // Each entry is a "row,column" pair, and every listed cell gets the group's unit
                // in parentheses.
                string[] splittedOne = unit.Split(",".ToCharArray());
                if (splittedOne.Length > 0)
                {
                    int row = int.Parse(splittedOne[0]);
                    int column = int.Parse(splittedOne[1]);
                    sheet.Cells[row, column].Value2 = "(" + group.unitOfMeasure + ")";
                }
            }
        }

        private void WriteSheetTotals(IPayItemSpreadSheet ri, PayItemGroup group, Worksheet sheet)
        {
            Workbook workBook = sheet.Parent as Workbook;
            // A summary report gets no formulas here; other reports choose between a cross-sheet
            // formula and a single-sheet formula by the sheet count.
            if (ri is PayItemSummaryReport)
            {
            }
            else
            {
                if (workBook.Sheets.Count > 1)
                {
                    Worksheet firstSheet = workBook.Sheets[2] as Worksheet;
                    Worksheet lastSheet = workBook.Sheets[workBook.Sheets.Count] as Worksheet;
                    // Example: a first-page total at 40,4, a page total at 50,4 and sheets 'Sheet
                    // 2' to 'Sheet 4' give =SUM('Sheet 1'!D40, SUM('Sheet 2:Sheet 4'!D50)). This
                    // relies on the first sheet being named 'Sheet 1' and on the names CreateCopy
                    // gives.
                    string formula = "=SUM('Sheet 1'!{0}, SUM('{1}:{2}'!{3}))";
                    IList<string> cells = ri.ProjectGrandTotalCells;
                    // ctr pairs each two-part first-page total with the entry at the same position
                    // in PageTotalCells and ProjectGrandTotalCells; it advances only for entries
                    // with exactly two parts.
                    int ctr = 0;
                    for (int i = 0; i < ri.FirstPageTotalCells.Count; i++)
                    {
                        string cell = ri.FirstPageTotalCells[i];
                        string[] splittedOne = cell.Split(",".ToCharArray());
                        if (splittedOne.Length == 2)
                        {
                            int row = int.Parse(splittedOne[0]);
                            int column = int.Parse(splittedOne[1]);

                            char alpha = GetColumnAlpha(column);
                            string workSheetCell = alpha + row.ToString();

                            string[] secondArray = ri.PageTotalCells[ctr].Split(",".ToCharArray());
                            column = int.Parse(secondArray[1]);
                            char secondAlpha = GetColumnAlpha(column);
                            // The row part is used as text directly, so only the column needs
                            // converting to a letter.
                            string workSheetSecondCell = secondAlpha + secondArray[0];

                            string expression = string.Format(formula, workSheetCell, firstSheet.Name, lastSheet.Name, workSheetSecondCell);
                            string grandCell = ri.ProjectGrandTotalCells[ctr++];
                            splittedOne = grandCell.Split(",".ToCharArray());
                            if (splittedOne.Length == 2)
                            {
                                row = int.Parse(splittedOne[0]);
                                column = int.Parse(splittedOne[1]);
                                sheet.Cells[row, column].Value2 = expression;
                            }
                        }
                    }
                }
                else
                {
                    Worksheet lastSheet = workBook.Sheets[workBook.Sheets.Count] as Worksheet;
                    // With a single sheet each total sums its own column over the first page's
                    // data rows, e.g. =SUM(D10:D40) for column 4 with rows 10 to 40.
                    string formula = "=SUM({0}:{1})";
                    foreach (string cell in ri.FirstPageTotalCells)
                    {
                        string[] splittedOne = cell.Split(",".ToCharArray());
                        if (splittedOne.Length == 2)
                        {
                            int row = int.Parse(splittedOne[0]);
                            int column = int.Parse(splittedOne[1]);
                            char alpha = GetColumnAlpha(column);
                            // The formula sums the range of data rows from the first to the last.
                            string expression = string.Format(formula, alpha.ToString() + ri.FirstPageStartingRow, alpha.ToString() + ri.FirstPageEndingRow);
                            sheet.Cells[row, column].Value2 = expression;
                        }
                    }
                    formula = "=SUM({0}:{1})";
                    // Grand totals use the same first-page range in their own column, because no
                    // other sheet contributes.
                    foreach (string cell in ri.ProjectGrandTotalCells)
                    {
                        string[] splittedOne = cell.Split(",".ToCharArray());
                        if (splittedOne.Length == 2)
                        {
                            int row = int.Parse(splittedOne[0]);
                            int column = int.Parse(splittedOne[1]);
                            char alpha = GetColumnAlpha(column);
                            string expression = string.Format(formula, alpha.ToString() + ri.FirstPageStartingRow, alpha.ToString() + ri.FirstPageEndingRow);
                            sheet.Cells[row, column].Value2 = expression;
                        }
                    }
                }
            }
        }

        private void WriteFirstPage(IPayItemSpreadSheet ri, IList<string> items, Workbook workBook, PayItemGroup group)
        {
            Worksheet workSheet = workBook.Worksheets[1] as Worksheet;
            WriteItemDescription(ri, group, workSheet);
            WriteItemId(ri, group, workSheet);
            WriteSheetTotals(ri, group, workSheet);
            int lastWrittenRow = ri.FirstPageStartingRow;
            int count = ri.FirstPageTotalRows;
            // The row count is capped by both the page capacity and the item count, e.g. 12 items
            // on a 20-row page write 12 rows.
            if (items.Count < ri.FirstPageTotalRows)
            {
                count = items.Count;
            }
                               
            for (int i = 0; i < count; i++)
            {
                string[] splittedValues = items[i].Split(";".ToCharArray());
                // Field 0 of each item string is skipped: the n-th column receives field n, so an
                // item needs one field more than there are columns.
                int j = 1;
                IList<int> columns = ri.GetColumnIndexes(group);
                foreach (int column in columns)
                {
                    workSheet.Cells[lastWrittenRow, column].Value2 = splittedValues[j++];
                }
                lastWrittenRow++;
            }

            WriteUnitsOfMeasure(ri, group, workSheet);
        }

        private void WriteItemDescription(IPayItemSpreadSheet ri, PayItemGroup group, Worksheet sheet)
        {
            // PayItemDescription is a "row,column" pair; RemoveEmptyEntries drops empty parts
            // before parsing.
            string[] splitted = ri.PayItemDescription.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
            if (splitted.Length > 0)
            {
                int row = int.Parse(splitted[0]);
                int column = int.Parse(splitted[1]);
                sheet.Cells[row, column].Value2 = group.itemGroupDescription;
            }
        }

        private void WriteItemId(IPayItemSpreadSheet ri, PayItemGroup group, Worksheet sheet)
        {
            string[] splitted = ri.PayItemId.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
            if (splitted.Length > 0)
            {
                int row = int.Parse(splitted[0]);
                int column = int.Parse(splitted[1]);
                sheet.Cells[row, column].Value2 = group.itemGroupID;
            }
        }

        private void WritePages(IPayItemSpreadSheet ri, IList<string> items, Workbook workBook, PayItemGroup group)
        {
            // rowDiff + 1 rows fit on each continuation sheet, e.g. rows 8 to 37 give 30.
            int rowDiff = ri.PageEndingRow - ri.PageStartingRow;
            // Continues where the first page stopped and carries across sheets, so each sheet
            // takes the next unwritten item.
            int startIndex = ri.FirstPageTotalRows;
            int count = workBook.Sheets.Count;
            for (int i = 2; i <= count; i++)
            {
                int startingRow = ri.PageStartingRow;
                Worksheet sheet = workBook.Worksheets[i] as Worksheet;
                WriteItemDescription(ri, group, sheet);
                WriteItemId(ri, group, sheet);
                WriteUnitsOfMeasure(ri, group, sheet);
                for (int j = 0; j < rowDiff + 1; j++)
                {
                    // When the items run out, the remaining sheets still get heading and unit
                    // cells but no rows.
                    if (startIndex < items.Count)
                    {
                        string[] splittedValues = items[startIndex++].Split(";".ToCharArray());
                        int k = 1;
                        foreach (int col in ri.GetColumnIndexes(group))
                        {
                            sheet.Cells[startingRow, col].Value2 = splittedValues[k++];
                        }
                        startingRow++;
                    }
                    else
                    { 
                        break;
                    }
                }
            }
        }

        private void WriteSummaryPages(IPayItemSpreadSheet ri, Workbook workBook, IList<string> items)
        {
            // Unlike WritePages, filling starts on sheet 1 with the first item, and the rows per
            // sheet are capped by the item count.
            int rowDiff = ri.PageEndingRow - ri.PageStartingRow;
            int startIndex = ri.FirstPageTotalRows;
            int count = workBook.Sheets.Count;
            int itemIndex = 0;
            if (items.Count < rowDiff)
            {
                rowDiff = items.Count;
            }
            for (int i = 1; i <= count; i++)
            {
                Worksheet sheet = workBook.Worksheets[i] as Worksheet;

                int startingRow = ri.PageStartingRow;
                if(itemIndex <= items.Count)
                {
                    // Runs rowDiff + 1 times, filling PageStartingRow through PageEndingRow on
                    // each sheet.
                    for (int j = 0; j <= rowDiff; j++)
                    {
                        if (itemIndex < items.Count)
                        {
                            string[] splittedValues = items[itemIndex++].Split(";".ToCharArray());
                            // k starts at 0, so all four summary fields go in order to the columns
                            // GetColumnIndexes returns for a null group.
                            int k = 0;
                            foreach (int col in ri.GetColumnIndexes(null))
                            {
                                sheet.Cells[startingRow, col].Value2 = splittedValues[k++];
                            }
                            startingRow++;
                        }
                        else
                        {
                            break;
                        }
                    }
                }
            }
        }
    }
}
