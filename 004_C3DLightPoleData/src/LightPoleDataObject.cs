/*
 * Holds one light pole's attributes as properties and writes a list of them to an Excel workbook
 * through ClosedXML, after the user confirms a file in a save dialog. Northing, easting, latitude
 * and longitude are doubles; the rest are strings. The report is paged: each worksheet gets a
 * merged title row, a bordered header row, then up to 58 data rows, and a new sheet starts once
 * the row counter passes 60. The workbook lives only in memory until SaveAs. After that the user
 * may open it with the program associated with the file type.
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
    public class LightPoleDataObject
    {
        public string strDBObjectId { get; set; }
        public string armLength { get; set; }
        public string circuitNumber { get; set; }
        public string foundationType { get; set; }
        public string loadCenterNumber { get; set; }
        public string luminaireCCT { get; set; }
        public string luminaireIESDistributionType { get; set; }
        public string luminaireLumens { get; set; }
        public string luminaireMakeModel { get; set; }
        public string luminaireMountingHeight { get; set; }
        public string luminaireTilt { get; set; }
        public string luminaireType { get; set; }
        public string luminaireVoltage { get; set; }
        public string luminaireWattage { get; set; }
        public string maintainingAgency { get; set; }
        public string numberOfLuminaires { get; set; }
        public string poleNumber { get; set; }
        public string poleOwner { get; set; }
        public string poleType { get; set; }
        public double northing { get; set; }
        public double easting { get; set; }
        public double latitude { get; set; }
        public double longitude { get; set; }
        public string alignment { get; set; }
        public string station { get; set; }
        public string offset { get; set; }
        public string armRise { get; set; }
        public string payItemNumber { get; set; }

        #region Write Report

        // write my data
        public static void WriteLightPoleDataReport(List<LightPoleDataObject> lightPoles, string folderPath)
        {
            // The workbook is built only after the dialog returns OK, so cancelling writes nothing
            // and shows no message. folderPath only seeds the dialog's starting folder, and it is
            // skipped when the folder does not exist.
            SaveFileDialog saveFileDialog = new SaveFileDialog();
            // Check if the directory exists
            if (System.IO.Directory.Exists(folderPath))
            {
                saveFileDialog.InitialDirectory = folderPath;
            }
            // This is only the name the dialog first offers. The path the user confirms replaces
            // it and is what SaveAs and the open step below use.
            saveFileDialog.FileName = "LightPoleDataTable.xlsx";
            DialogResult result = saveFileDialog.ShowDialog();
            if (result == DialogResult.OK)
            {
                var wb = new XLWorkbook();
                // currRow is the 1-based row for the next write on the current sheet, and WSNum
                // numbers the sheets Sheet1, Sheet2 and so on.
                int currRow = 1;
                int WSNum = 1;
                var ws = wb.Worksheets.Add("Sheet" + WSNum);
                // Font, size and left alignment are set on the worksheet style so cells written to
                // it later take them on.
                ws.Style.Font.SetFontName("PELTELIN");
                ws.Style.Font.SetFontSize(9);
                ws.Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);
                foreach (LightPoleDataObject lightPole in lightPoles)
                {
                    string Range = "";
                    // Row 1 holds the title and row 2 the headings, so data fills rows 3 to 60,
                    // which is 58 poles per sheet. For example, 130 poles put 58 on Sheet1, 58 on
                    // Sheet2 and 14 on Sheet3.
                    if (currRow > 60)
                    {
                        currRow = 1;
                        WSNum++;
                        ws = wb.Worksheets.Add("Sheet" + WSNum);
                    }
                    // This is true for the first pole placed on each sheet, so the title, widths
                    // and headings are written once per sheet. With an empty list none of this
                    // runs, and a blank Sheet1 is still saved.
                    if (currRow == 1)
                    {

                        // Merging A1:W1 lets the title in A1 span all 23 report columns. The
                        // border calls below outline the merged block.
                        var headerRow = ws.Range("A1:W1").Row(1);
                        headerRow.Merge();

                        Range = "A1:W1";
                        var headerRange = ws.Range(Range);
                        headerRange.Style.Border.SetBottomBorder(XLBorderStyleValues.Medium);
                        headerRange.Style.Border.SetTopBorder(XLBorderStyleValues.Medium);
                        headerRange.Style.Border.SetLeftBorder(XLBorderStyleValues.Medium);
                        headerRange.Style.Border.SetRightBorder(XLBorderStyleValues.Medium);

                        ws.Cell("A1").Value = "Lighting Data Table";
                        currRow++;
                        // Widths are stored per worksheet, so they are set again each time a new
                        // sheet begins.
                        ws.Column("A").Width = 4.15;
                        ws.Column("B").Width = 11.0;
                        ws.Column("C").Width = 11.0;
                        ws.Column("D").Width = 8.45;
                        ws.Column("E").Width = 9.45;
                        ws.Column("F").Width = 8.45;
                        ws.Column("G").Width = 18.45;
                        ws.Column("H").Width = 6.45;
                        ws.Column("I").Width = 6.45;
                        ws.Column("J").Width = 6.45;
                        ws.Column("K").Width = 9.57;
                        ws.Column("L").Width = 11.3;
                        ws.Column("M").Width = 14.6;
                        ws.Column("N").Width = 9.71;
                        ws.Column("O").Width = 4.45;
                        ws.Column("P").Width = 7.0;
                        ws.Column("Q").Width = 4.6;
                        ws.Column("R").Width = 8.75;
                        ws.Column("S").Width = 8.75;
                        ws.Column("T").Width = 6.15;
                        ws.Column("U").Width = 6.15;
                        ws.Column("V").Width = 6.3;
                        ws.Column("W").Width = 10.87;

                        // The \r\n pairs put line breaks inside the heading text so it stacks in
                        // the cell. Column letters here must stay in step with the data cells
                        // written below.
                        ws.Cell("A" + currRow).Value = "Pole\r\nNo.";
                        ws.Cell("B" + currRow).Value = "Easting";
                        ws.Cell("C" + currRow).Value = "Northing";
                        ws.Cell("D" + currRow).Value = "Baseline";
                        ws.Cell("E" + currRow).Value = "Station";
                        ws.Cell("F" + currRow).Value = "Offset";
                        ws.Cell("G" + currRow).Value = "Foundation";
                        ws.Cell("H" + currRow).Value = "Arm\r\nLength";
                        ws.Cell("I" + currRow).Value = "Arm\r\nRise";
                        ws.Cell("J" + currRow).Value = "Mount\r\nHeight";
                        ws.Cell("K" + currRow).Value = "Quantity\r\nLuminaires";
                        ws.Cell("L" + currRow).Value = "Type";
                        // The escaped backslash puts a single backslash in the heading text.
                        ws.Cell("M" + currRow).Value = "Make\\Model";
                        ws.Cell("N" + currRow).Value = "Lumens";
                        ws.Cell("O" + currRow).Value = "IES\r\nDist\r\nType";
                        ws.Cell("P" + currRow).Value = "CCT(K)";
                        ws.Cell("Q" + currRow).Value = "Tilt\r\n(deg)";
                        ws.Cell("R" + currRow).Value = "Luminaire\r\nWatts";
                        ws.Cell("S" + currRow).Value = "Luminaire\r\nVolts";
                        ws.Cell("T" + currRow).Value = "Load\r\nCenter\r\nNo.";
                        ws.Cell("U" + currRow).Value = "Circuit\r\nNo.";
                        ws.Cell("V" + currRow).Value = "Maint.\r\nAgency";
                        ws.Cell("W" + currRow).Value = "Pay Item";
                        // Inside borders as well as outer ones give each heading cell its own box.
                        // currRow then moves to 3, the first data row.
                        Range = "A" + currRow + ":W" + currRow;
                        var headerRowRange = ws.Range(Range);
                        headerRowRange.Style.Border.SetBottomBorder(XLBorderStyleValues.Medium);
                        headerRowRange.Style.Border.SetTopBorder(XLBorderStyleValues.Medium);
                        headerRowRange.Style.Border.SetLeftBorder(XLBorderStyleValues.Medium);
                        headerRowRange.Style.Border.SetRightBorder(XLBorderStyleValues.Medium);
                        headerRowRange.Style.Border.SetInsideBorder(XLBorderStyleValues.Medium);
                        currRow++;
                    }
                    // Each data row fills columns A to W in the same order as the headings.
                    ws.Cell("A" + currRow).Value = lightPole.poleNumber;

                    // Easting and northing are doubles, so they are stored as numbers rather than
                    // text. The 00.00 format shows two decimals and at least two integer digits:
                    // 5.678 displays as 05.68 and 612345.678 as 612345.68.
                    ws.Cell("B" + currRow).Value = lightPole.easting;
                    ws.Cell("B" + currRow).Style.NumberFormat.Format = "00.00";

                    ws.Cell("C" + currRow).Value = lightPole.northing;
                    ws.Cell("C" + currRow).Style.NumberFormat.Format = "00.00";

                    ws.Cell("D" + currRow).Value = lightPole.alignment;

                    ws.Cell("E" + currRow).Value = lightPole.station;

                    ws.Cell("F" + currRow).Value = lightPole.offset;

                    ws.Cell("G" + currRow).Value = lightPole.foundationType;

                    ws.Cell("H" + currRow).Value = lightPole.armLength;

                    ws.Cell("I" + currRow).Value = lightPole.armRise;

                    ws.Cell("J" + currRow).Value = lightPole.luminaireMountingHeight;

                    ws.Cell("K" + currRow).Value = lightPole.numberOfLuminaires;

                    ws.Cell("L" + currRow).Value = lightPole.luminaireType;

                    ws.Cell("M" + currRow).Value = lightPole.luminaireMakeModel;

                    ws.Cell("N" + currRow).Value = lightPole.luminaireLumens;

                    ws.Cell("O" + currRow).Value = lightPole.luminaireIESDistributionType;

                    ws.Cell("P" + currRow).Value = lightPole.luminaireCCT;

                    ws.Cell("Q" + currRow).Value = lightPole.luminaireTilt;

                    ws.Cell("R" + currRow).Value = lightPole.luminaireWattage;

                    ws.Cell("S" + currRow).Value = lightPole.luminaireVoltage;

                    ws.Cell("T" + currRow).Value = lightPole.loadCenterNumber;

                    ws.Cell("U" + currRow).Value = lightPole.circuitNumber;

                    ws.Cell("V" + currRow).Value = lightPole.maintainingAgency;

                    ws.Cell("W" + currRow).Value = lightPole.payItemNumber;

                    // Each data row is boxed on every side and between cells, the same way as the
                    // heading row.
                    Range = "A" + currRow + ":W" + currRow;
                    var dataRowRange = ws.Range(Range);
                    dataRowRange.Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Left);
                    dataRowRange.Style.Border.SetBottomBorder(XLBorderStyleValues.Medium);
                    dataRowRange.Style.Border.SetTopBorder(XLBorderStyleValues.Medium);
                    dataRowRange.Style.Border.SetLeftBorder(XLBorderStyleValues.Medium);
                    dataRowRange.Style.Border.SetRightBorder(XLBorderStyleValues.Medium);
                    dataRowRange.Style.Border.SetInsideBorder(XLBorderStyleValues.Medium);



                    // After a write to row 60 this makes currRow 61, so the check at the top of
                    // the loop starts a new sheet for the next pole.
                    currRow++;

                }

                // Only saving and opening are guarded. Any exception here is shown in a message
                // box, and the method then returns normally.
                try
                {
                    wb.SaveAs(saveFileDialog.FileName);
                    // The open prompt appears only when the file is found on disk after saving.
                    if (File.Exists(saveFileDialog.FileName))
                    {
                        DialogResult openExcel = MessageBox.Show("Report Created, would you like to open the report?", "Report Created", MessageBoxButtons.YesNo);
                        if (openExcel == DialogResult.Yes)
                        {

                            Process p = new Process();
                            p.StartInfo.FileName = saveFileDialog.FileName;
                            // With shell execute, the .xlsx is opened by the application
                            // registered for that file type rather than being started as a
                            // program.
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
