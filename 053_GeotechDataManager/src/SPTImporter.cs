/*
 * Checks and imports boring logs from an Excel workbook, with one borehole per worksheet and the
 * sheet named SoilTypes skipped. IsValidSpreadSheet adds a message to the caller's list for each
 * value that fails its check. GetBoreHoleData reads the same fixed cell layout into BoreHole
 * objects: single values in column D from row 3, custom labels from row 17, and blow counts,
 * strata and lab tests as rows from row 4 down to the first blank key cell. Each method opens the
 * file on its own, so running validation before import is left to the caller.
 */
using System;
using System.Collections.Generic;
using ClosedXML.Excel;
using PELTELIN.CADD.Common.Xml.Data;

namespace GeotechDataManager
{
    public class SPTImporter
    {
        /// <summary>
        /// Returns true only when errorsList is empty at the end. Messages already in the list
        /// passed in also make it return false, because the list is appended to and never cleared.
        /// </summary>
        public static bool IsValidSpreadSheet(string fileName, List<string> errorsList)
        {
            using (var wb = new XLWorkbook(fileName))
            {
                foreach (var w in wb.Worksheets)
                {
                    if (w.Name == "SoilTypes")
                    {
                        continue;
                    }
                    // A blank cell passes; only a non-blank value that double.TryParse rejects is
                    // reported. The checked cells are elevation D7, casing length D12, and the
                    // water depths D13, D14 and D15, with D15 reported before D14.
                    if (!string.IsNullOrWhiteSpace(w.Cell(7, "D").GetString()))
                    {
                        if (!double.TryParse(w.Cell(7, "D").GetString(), out double val))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + ", Elevation Must be a Numeric Value.");
                        }
                    }
                    if (!string.IsNullOrWhiteSpace(w.Cell(12, "D").GetString()))
                    {
                        if (!double.TryParse(w.Cell(12, "D").GetString(), out double val))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + ", Casing Length Must be a Numeric Value.");
                        }
                    }
                    if (!string.IsNullOrWhiteSpace(w.Cell(13, "D").GetString()))
                    {
                        if (!double.TryParse(w.Cell(13, "D").GetString(), out double val))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + ", Zero Hour Water Depth Must be a Numeric Value.");
                        }
                    }
                    if (!string.IsNullOrWhiteSpace(w.Cell(15, "D").GetString()))
                    {
                        if (!double.TryParse(w.Cell(15, "D").GetString(), out double val))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + ", Twenty Four Hour Water Depth Must be a Numeric Value.");
                        }
                    }
                    if (!string.IsNullOrWhiteSpace(w.Cell(14, "D").GetString()))
                    {
                        if (!double.TryParse(w.Cell(14, "D").GetString(), out double val))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + ", Season Hi Water Depth Must be a Numeric Value.");
                        }
                    }
                    // Blow count rows start at row 4 and end at the first blank depth in column F.
                    // Validating the same rows that LoadBlowCountData reads is what lets it call
                    // GetDouble on F. A depth with an empty count in G is reported.
                    int i = 4;
                    while (!string.IsNullOrWhiteSpace(w.Cell(i, "F").GetString()))
                    {
                        if (!double.TryParse(w.Cell(i, "F").GetString(), out double val))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + " Row:  " + i.ToString() + ", Blow Count Depth (ft) Must be a Numeric Value.");
                        }
                        if (string.IsNullOrWhiteSpace(w.Cell(i, "G").GetString()))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + " Row:  " + i.ToString() + ", Blow Count Value (ft) Can Not be Left Blank.");
                        }
                        i++;
                    }
                    i = 4;
                    while (!string.IsNullOrWhiteSpace(w.Cell(i, "I").GetString()))
                    {
                        if (!double.TryParse(w.Cell(i, "I").GetString(), out double val))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + " Row: " + i.ToString() + ", Stratum Depth (ft) Must be a Numeric Value.");
                        }
                        i++;
                    }
                    i = 4;
                    // Lab test rows are keyed on the sample type in column M, not on the depths. A
                    // row with a type but a blank start or end depth is therefore reported as
                    // non-numeric.
                    while (!string.IsNullOrWhiteSpace(w.Cell(i, "M").GetString()))
                    {
                        double start;
                        if (!double.TryParse(w.Cell(i, "N").GetString(), out start))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + " Row: " + i.ToString() + ", Lab Testing Start Depth Must be a Numeric Value.");
                        }
                        if (!double.TryParse(w.Cell(i, "O").GetString(), out double end))
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + " Row: " + i.ToString() + ", Lab Testing End Depth Must be a Numeric Value.");
                        }
                        // A failed TryParse leaves its value at 0, so this comparison can add a
                        // second message for the same row. For example, start 5 with an unparsable
                        // end gives end 0, and both messages are added.
                        if (end < start)
                        {
                            errorsList.Add("Error on Sheet: " + w.Name + " Row: " + i.ToString() + ", Lab Testing End Depth Can Not be Less Than Start Depth.");
                        }
                        i++;
                    }
                }
            }
            return errorsList.Count > 0 ? false : true;
        }
        public static BoreHolesXmlData GetBoreHoleData(string filename)
        {
            BoreHolesXmlData boreHolesXmlData = new BoreHolesXmlData();
            using (var wb = new XLWorkbook(filename))
            {
                foreach (var w in wb.Worksheets)
                {
                    if (w.Name == "SoilTypes")
                    {
                        continue;
                    }
                    // Only sheets whose B1 reads yes or no, in any letter case, become boreholes.
                    // Other sheets are passed over with no message, and the yes or no value itself
                    // is not copied into the borehole.
                    if (w.Cell(1, 2).GetString().ToLower() == "yes" || w.Cell(1, 2).GetString().ToLower() == "no")
                    {
                        BoreHole borehole = new BoreHole();
                        borehole.Type = "SPT";
                        // Identifier, station, alignment, offset and boring date are copied as
                        // display strings from D3 to D6 and D8 without parsing. D7 is read
                        // separately as the elevation in LoadLocationData.
                        borehole.BoreholeId = w.Cell(3, "D").GetString();
                        borehole.Station = w.Cell(4, "D").GetString();
                        borehole.Alignment = w.Cell(5, "D").GetString();
                        borehole.Offset = w.Cell(6, "D").GetString();
                        borehole.BoringDate = w.Cell(8, "D").GetString();
                        LoadDescriptionData(borehole, w);
                        LoadLocationData(borehole, w);
                        LoadBlowCountData(borehole, w);
                        LoadStratumData(borehole, w);
                        LoadLabTestingData(borehole, w);
                        boreHolesXmlData.BoreHoles.Add(borehole);
                    }
                }
            }
            return boreHolesXmlData;
        }
        private static void LoadDescriptionData(BoreHole borehole, IXLWorksheet workSheet)
        {
            // Every description value is stored as the cell's text. The casing and water depths
            // that validation parsed stay strings here as well.
            borehole.Description.Driller = workSheet.Cell(9, "D").GetString();
            // A blank hammer cell D10 falls back to "auto".
            if (string.IsNullOrWhiteSpace(workSheet.Cell(10, "D").GetString()))
            {
                borehole.Description.Hammer = "auto";
            }
            else
            {
                borehole.Description.Hammer = workSheet.Cell(10, "D").GetString();
            }
            borehole.Description.Rig = workSheet.Cell(11, "D").GetString();
            borehole.Description.CasingLength = workSheet.Cell(12, "D").GetString();
            borehole.Description.ZeroHourWaterDepth = workSheet.Cell(13, "D").GetString();
            borehole.Description.SeasonHiWaterDepth= workSheet.Cell(14, "D").GetString();
            borehole.Description.TwentyFourWaterDepth = workSheet.Cell(15, "D").GetString();
            borehole.Description.GroutQuantity = workSheet.Cell(16, "D").GetString();
            // Custom description labels run from row 17 down for as long as either C or D is
            // non-blank. A label with no value, or a value with no label, is still kept, and the
            // first row with both cells blank ends the list.
            int i = 17;
            while (!string.IsNullOrWhiteSpace(workSheet.Cell(i, "C").GetString()) || !string.IsNullOrWhiteSpace(workSheet.Cell(i, "D").GetString()))
            {
                string label = workSheet.Cell(i, "C").GetString();
                string value = workSheet.Cell(i, "D").GetString();
                BoreHoleCustomLabel bhcl = new BoreHoleCustomLabel();
                bhcl.Label = label;
                bhcl.Value = value;
                borehole.Description.CustomLabels.Add(bhcl);
                i++;
            }
        }
        private static void LoadLocationData(BoreHole borehole, IXLWorksheet workSheet)
        {
            // Elevation comes from D7 and is kept as text. IsValidSpreadSheet checks only that a
            // non-blank value parses.
            borehole.Location.Elevation = workSheet.Cell(7, "D").GetString();
        }
        private static void LoadBlowCountData(BoreHole borehole, IXLWorksheet workSheet)
        {
            int i = 4;
            while (!string.IsNullOrWhiteSpace(workSheet.Cell(i, "F").GetString()))
            {
                BlowCount bc = new BlowCount();
                // The depth is read as a number, but the count in G stays text, so non-numeric
                // counts pass through as written.
                bc.Depth = workSheet.Cell(i, "F").GetDouble();
                bc.Count = workSheet.Cell(i, "G").GetString();
                borehole.BlowCounts.Add(bc);
                i++;
            }
        }
        private static void LoadStratumData(BoreHole borehole, IXLWorksheet workSheet)
        {
            int i = 4;
            while (!string.IsNullOrWhiteSpace(workSheet.Cell(i, "I").GetString()))
            {
                Stratum strat = new Stratum();
                strat.Depth = workSheet.Cell(i, "I").GetDouble();
                strat.SoilPattern = workSheet.Cell(i, "J").GetString();
                strat.SoilDescription = workSheet.Cell(i, "K").GetString();
                borehole.Strata.Add(strat);
                i++;
            }
        }
        private static void LoadLabTestingData(BoreHole borehole, IXLWorksheet workSheet)
        {
            int i = 4;
            while (!string.IsNullOrWhiteSpace(workSheet.Cell(i, "M").GetString()))
            {
                LabTest lt = new LabTest();
                lt.SampleType = workSheet.Cell(i, "M").GetString();
                // Start and end depths stay strings here, even though validation parses them and
                // compares them. Columns P through W supply the sample number and seven sample
                // values as text.
                lt.StartDepth = workSheet.Cell(i, "N").GetString();
                lt.EndDepth = workSheet.Cell(i, "O").GetString();
                lt.SampleNumber = workSheet.Cell(i, "P").GetString();
                lt.Sample1 = workSheet.Cell(i, "Q").GetString();
                lt.Sample2 = workSheet.Cell(i, "R").GetString();
                lt.Sample3 = workSheet.Cell(i, "S").GetString();
                lt.Sample4 = workSheet.Cell(i, "T").GetString();
                lt.Sample5 = workSheet.Cell(i, "U").GetString();
                lt.Sample6 = workSheet.Cell(i, "V").GetString();
                lt.Sample7 = workSheet.Cell(i, "W").GetString();
                // Each test can take up to two extra label and value pairs, from AJ:AK and AL:AM.
                // A pair is added only when its label cell is non-blank, and its value may be
                // empty.
                if (!string.IsNullOrWhiteSpace(workSheet.Cell(i, "AJ").GetString()))
                {
                    BoreHoleCustomLabel bhcl = new BoreHoleCustomLabel();
                    bhcl.Label = workSheet.Cell(i, "AJ").GetString();
                    bhcl.Value = workSheet.Cell(i, "AK").GetString();
                    lt.CustomLabels.Add(bhcl);
                }
                if (!string.IsNullOrWhiteSpace(workSheet.Cell(i, "AL").GetString()))
                {
                    BoreHoleCustomLabel bhcl = new BoreHoleCustomLabel();
                    bhcl.Label = workSheet.Cell(i, "AL").GetString();
                    bhcl.Value = workSheet.Cell(i, "AM").GetString();
                    lt.CustomLabels.Add(bhcl);
                }
                // Tests are added in row order, so LabTests follows the sheet's order of rows and
                // is not sorted by depth.
                borehole.LabTests.Add(lt);
                i++;
            }
        }
    }
}
