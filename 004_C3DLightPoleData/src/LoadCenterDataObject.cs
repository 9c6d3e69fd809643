/*
 * Holds one load center's position and identifying text and writes a list of them to an Excel
 * workbook through ClosedXML, once the user confirms a file in a save dialog. Paging follows the
 * light pole report: each sheet starts with a merged title row and a bordered header row, then
 * holds up to 58 data rows. A new sheet begins once the row counter passes 60. Seven columns, A to
 * G, carry number, easting, northing, baseline, station, offset and pay item, with left alignment
 * set cell by cell. Saving and the optional open step come only after all rows are built in
 * memory.
 */
using ClosedXML.Excel;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace C3DLightPoleData
{
    public class LoadCenterDataObject
    {
        public string strDBObjectId { get; set; }
        public string loadCenterNumber { get; set; }
        public double northing { get; set; }
        public double easting { get; set; }
        public string alignment { get; set; }
        public string station { get; set; }
        public string offset { get; set; }
        public double latitude { get; set; }
        public double longitude { get; set; }
        public string payItemNumber { get; set; }

        #region Write Report

        // write my data
        public static void WriteLoadCenterDataReport(List<LoadCenterDataObject> loadCenters, string folderPath)
        {
            // Cancel on the dialog ends the method with no workbook built. folderPath only sets
            // the starting folder, and only when that folder exists.
            SaveFileDialog saveFileDialog = new SaveFileDialog();
            // Check if the directory exists
            if (System.IO.Directory.Exists(folderPath))
            {
                saveFileDialog.InitialDirectory = folderPath;
            }
            // This is the name first offered. The path the user confirms is what SaveAs and the
            // open step use.
            saveFileDialog.FileName = "LoadCenterDataTable.xlsx";
            DialogResult result = saveFileDialog.ShowDialog();
            if (result == DialogResult.OK)
            {
                var wb = new XLWorkbook();
                // currRow is the 1-based row of the next write, and WSNum names the sheets Sheet1,
                // Sheet2 and so on.
                int currRow = 1;
                int WSNum = 1;
                var ws = wb.Worksheets.Add("Sheet" + WSNum);
                // Font, size and alignment set on the worksheet style are taken on by cells
                // written to this sheet later.
                ws.Style.Font.SetFontName("PELTELIN");
                ws.Style.Font.SetFontSize(9);
                ws.Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);
                foreach (LoadCenterDataObject loadCenter in loadCenters)
                {
                    string Range = "";
                    string cellName = "";
                    // Data occupies rows 3 to 60, so each sheet takes 58 load centers. For
                    // example, 60 load centers put 58 on Sheet1 and 2 on Sheet2, each sheet with
                    // its own title and headings.
                    if (currRow > 60)
                    {
                        currRow = 1;
                        WSNum++;
                        ws = wb.Worksheets.Add("Sheet" + WSNum);
                    }
                    // This runs for the first item on each sheet. With an empty list no title or
                    // headings are written, and a blank Sheet1 is saved.
                    if (currRow == 1)
                    {
                        // Merging A1:G1 makes the title span the seven report columns.
                        var headerRow = ws.Range("A1:G1").Row(1);
                        headerRow.Merge();

                        Range = "A1:G1";
                        var headerRange = ws.Range(Range);
                        headerRange.Style.Border.SetBottomBorder(XLBorderStyleValues.Medium);
                        headerRange.Style.Border.SetTopBorder(XLBorderStyleValues.Medium);
                        headerRange.Style.Border.SetLeftBorder(XLBorderStyleValues.Medium);
                        headerRange.Style.Border.SetRightBorder(XLBorderStyleValues.Medium);

                        ws.Cell("A1").Value = "Load Center Data Table";
                        ws.Cell("A1").Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                        // Each column's width is set beside its heading. cellName holds the
                        // address reused for both the heading text and its alignment.
                        currRow++;
                        ws.Column("A").Width = 8.5;
                        cellName = "A" + currRow;
                        // The \r\n pair breaks the heading onto two lines inside the cell.
                        ws.Cell(cellName).Value = "Load\r\nCtr. No.";
                        ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                        ws.Column("B").Width = 11;
                        cellName = "B" + currRow;
                        ws.Cell(cellName).Value = "Easting";
                        ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                        ws.Column("C").Width = 11;
                        cellName = "C" + currRow;
                        ws.Cell(cellName).Value = "Northing";
                        ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                        ws.Column("D").Width = 13;
                        cellName = "D" + currRow;
                        ws.Cell(cellName).Value = "Baseline";
                        ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                        ws.Column("E").Width = 13;
                        cellName = "E" + currRow;
                        ws.Cell(cellName).Value = "Station";
                        ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                        ws.Column("F").Width = 13;
                        cellName = "F" + currRow;
                        ws.Cell(cellName).Value = "Offset";
                        ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                        ws.Column("G").Width = 11;
                        cellName = "G" + currRow;
                        ws.Cell(cellName).Value = "Pay\r\nItem";
                        ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                        // Heading cells get inner and outer borders, and currRow then moves to 3,
                        // the first data row.
                        Range = "A" + currRow + ":G" + currRow;
                        var headerRowRange = ws.Range(Range);
                        headerRowRange.Style.Border.SetBottomBorder(XLBorderStyleValues.Medium);
                        headerRowRange.Style.Border.SetTopBorder(XLBorderStyleValues.Medium);
                        headerRowRange.Style.Border.SetLeftBorder(XLBorderStyleValues.Medium);
                        headerRowRange.Style.Border.SetRightBorder(XLBorderStyleValues.Medium);
                        headerRowRange.Style.Border.SetInsideBorder(XLBorderStyleValues.Medium);
                        currRow++;
                    }
                    // Data cells follow the heading order. cellName is rebuilt for each column of
                    // the current row.
                    cellName = "A" + currRow;
                    ws.Cell(cellName).Value = loadCenter.loadCenterNumber;
                    ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                    cellName = "B" + currRow;
                    // Format and value are separate, so setting the format before the value gives
                    // the same result. 00.00 shows two decimals and at least two integer digits,
                    // so 1234.5 displays as 1234.50 and 7.1 as 07.10.
                    ws.Cell(cellName).Style.NumberFormat.Format = "00.00";
                    ws.Cell(cellName).Value = loadCenter.easting;
                    ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                    cellName = "C" + currRow;
                    ws.Cell(cellName).Style.NumberFormat.Format = "00.00";
                    ws.Cell(cellName).Value = loadCenter.northing;
                    ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                    cellName = "D" + currRow;
                    ws.Cell(cellName).Value = loadCenter.alignment;
                    ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                    cellName = "E" + currRow;
                    ws.Cell(cellName).Value = loadCenter.station;
                    ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                    cellName = "F" + currRow;
                    ws.Cell(cellName).Value = loadCenter.offset;
                    ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                    cellName = "G" + currRow;
                    ws.Cell(cellName).Value = loadCenter.payItemNumber;
                    ws.Cell(cellName).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);

                    // Each data row is boxed on every side and between cells, matching the heading
                    // row.
                    Range = "A" + currRow + ":G" + currRow;
                    var dataRowRange = ws.Range(Range);
                    dataRowRange.Style.Border.SetBottomBorder(XLBorderStyleValues.Medium);
                    dataRowRange.Style.Border.SetTopBorder(XLBorderStyleValues.Medium);
                    dataRowRange.Style.Border.SetLeftBorder(XLBorderStyleValues.Medium);
                    dataRowRange.Style.Border.SetRightBorder(XLBorderStyleValues.Medium);
                    dataRowRange.Style.Border.SetInsideBorder(XLBorderStyleValues.Medium);



                    // A write to row 60 leaves currRow at 61, so the next load center goes to a
                    // new sheet.
                    currRow++;

                }

                // Only saving and opening are guarded. Any exception is reported in a message box,
                // and the method returns normally.
                try
                {
                    wb.SaveAs(saveFileDialog.FileName);
                    // The open prompt is offered only when the saved file is found on disk.
                    if (File.Exists(saveFileDialog.FileName))
                    {
                        DialogResult openExcel = MessageBox.Show("Report Created, would you like to open the report?", "Report Created", MessageBoxButtons.YesNo);
                        if (openExcel == DialogResult.Yes)
                        {

                            Process p = new Process();
                            p.StartInfo.FileName = saveFileDialog.FileName;
                            // Shell execute hands the .xlsx to the application registered for its
                            // type instead of starting it as a program.
                            p.StartInfo.UseShellExecute = true;
                            p.Start();
                        }
                    }


                }
                catch (Exception ex)
                {
                    MessageBox.Show("Report could not be created:\r\n" + ex.Message);
                }


            }
        }
        #endregion
    }
}
