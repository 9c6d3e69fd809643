/*
 * Reads a geotechnical workbook with ClosedXML and turns its sheets into one BoreHolesXmlData
 * holding a BoreHole per valid borehole row. GetBorholeData drives the work. It loads the
 * borehole, material, blow count and fluid loss sheets through ExcelUtilities.ImportExcel, and the
 * three lab sheets through GetLabData. It then runs the Validate methods, and attaches each child
 * row to the borehole whose ID matches exactly. The Validate results are gathered into warning
 * message boxes after the import, so the user sees child rows whose borehole ID has no match and
 * borehole rows with a blank ID.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using ClosedXML.Excel;
using PELTELIN.CADD.Common.Xml.Data;
using PELTELIN.CADD.Reports;

namespace GeotechDataManager {
    /// <summary>
    /// Stateless holder for the row types and the static import steps; no instance is needed
    /// because every member shown is static or nested.
    /// </summary>
    internal class BoreholeExcelImporter {
        /// <summary>
        /// One row of the "Boreholes" sheet, kept entirely as text so cell values pass through to
        /// BoreHole unchanged; it is private and only GetBorholeData uses it.
        /// </summary>
        class BoreholeData : IComparable<BoreholeData> {
            public string BoreholeId { get; set; } = string.Empty;
            public string BoreholeType { get; set; } = string.Empty;
            public string BoreholeDate { get; set; } = string.Empty;
            public string Elevation { get; set; } = string.Empty;
            public string VerticalDatum { get; set; } = string.Empty;
            public string CasingLength { get; set; } = string.Empty;
            public string GroutQuantity { get; set; } = string.Empty;
            public string Driller { get; set; } = string.Empty;
            public string Company { get; set; } = string.Empty;
            public string HammerType { get; set; } = string.Empty;
            public string Rig { get; set; } = string.Empty;
            public string Alignment { get; set; } = string.Empty;
            public string Station { get; set; } = string.Empty;
            public string Offset { get; set; } = string.Empty;
            public string StatePlaneZone { get; set; } = string.Empty;
            public string Northing { get; set; } = string.Empty;
            public string Easting { get; set; } = string.Empty;
            public string Latitude { get; set; } = string.Empty;
            public string Longitude { get; set; } = string.Empty;
            public string WaterElevationType { get; set; } = string.Empty;
            public string ZeroHourWaterDepth { get; set; } = string.Empty;
            public string ZeroHourWaterDate { get; set; } = string.Empty;
            public string TwentyFourWaterDepth { get; set; } = string.Empty;
            public string TwentyFourWaterDate { get; set; } = string.Empty;
            public string SeasonHiWaterDepth { get; set; } = string.Empty;
            public string ArtesianDepth { get; set; } = string.Empty;
            public string ArtesianHead { get; set; } = string.Empty;
            /// <summary>
            /// Orders boreholes by the text of their ID, for example "B-10" before "B-2", because
            /// the string comparison works character by character.
            /// </summary>
            public int CompareTo(BoreholeData b) {
                return BoreholeId.CompareTo(b.BoreholeId);
            }
        }

        /// <summary>
        /// One row of the "Materials" sheet; rows are tied to a borehole only by BoreholeId and
        /// carry their own StratumId.
        /// </summary>
        public class StratumData : IComparable<StratumData> {
            public string BoreholeId { get; set; } = string.Empty;
            public string StratumId { get; set; } = string.Empty;
            public string ElevationType { get; set; } = string.Empty;
            /// <summary>
            /// NaN marks a depth that was never set; Double.CompareTo places NaN before every
            /// number, so unset depths sort first.
            /// </summary>
            public double Depth { get; set; } = Double.NaN;
            public string AASHTO { get; set; } = string.Empty;
            public string USCS { get; set; } = string.Empty;
            public string SoilDescription { get; set; } = string.Empty;
            public string SoilPattern { get; set; } = string.Empty;
            /// <summary>
            /// Strata order by numeric depth, so 2.5 sorts before 10.0, unlike the text-based order
            /// of lab rows.
            /// </summary>
            public int CompareTo(StratumData b) {
                return Depth.CompareTo(b.Depth);
            }
        }

        /// <summary>
        /// One row of the "BlowCounts" sheet; Count stays text, so a non-numeric entry in that
        /// column is carried through as written.
        /// </summary>
        public class BlowCountData : IComparable<BlowCountData> {
            public string BoreholeId { get; set; } = string.Empty;
            public double Depth { get; set; } = Double.NaN;
            public string Count { get; set; } = string.Empty;
            public int CompareTo(BlowCountData b) {
                return Depth.CompareTo(b.Depth);
            }
        }

        /// <summary>
        /// One row of the "FluidLosses" sheet; unlike strata, both numbers default to 0.0 rather
        /// than NaN.
        /// </summary>
        public class FluidLossData : IComparable<FluidLossData> {
            public string BoreholeId { get; set; } = string.Empty;
            public double Depth { get; set; } = 0.0;
            public double Percentage { get; set; } = 0.0;
            public int CompareTo(FluidLossData b) {
                return Depth.CompareTo(b.Depth);
            }
        }

        /// <summary>
        /// One row of a lab sheet, filled by GetLabData rather than ImportExcel; Sample1 to Sample7
        /// are positional columns whose meaning depends on SampleType.
        /// </summary>
        public class LabData : IComparable<LabData> {
            public string BoreholeId { get; set; } = string.Empty;
            public string SampleId { get; set; } = string.Empty;
            public string SampleType { get; set; } = string.Empty;
            /// <summary>
            /// Depths are kept as text, exactly as the cell rendered them, so the import does no
            /// numeric parsing of lab intervals.
            /// </summary>
            public string StartDepth { get; set; } = string.Empty;
            public string EndDepth { get; set; } = string.Empty;
            public string Sample1 { get; set; } = string.Empty;
            public string Sample2 { get; set; } = string.Empty;
            public string Sample3 { get; set; } = string.Empty;
            public string Sample4 { get; set; } = string.Empty;
            public string Sample5 { get; set; } = string.Empty;
            public string Sample6 { get; set; } = string.Empty;
            public string Sample7 { get; set; } = string.Empty;
            /// <summary>
            /// Compares the StartDepth strings, not numbers, so the order follows the text of the
            /// depth.
            /// </summary>
            public int CompareTo(LabData b) {
                return StartDepth.CompareTo(b.StartDepth);
            }
        }

        /// <summary>
        /// Opens the workbook, reads every used row after the first from the named sheet, and tags
        /// each row with sampleType, which also decides how many trailing Sample columns are read.
        /// </summary>
        private static List<LabData> GetLabData(string excelFilePath, string sheetName, string sampleType) {
            List<LabData> LabDatas = new List<LabData>() { };
            using (XLWorkbook workbook = new XLWorkbook(excelFilePath)) {
                // First throws when no sheet has exactly this name; GetBorholeData catches that
                // exception and reports it in its error box.
                IXLWorksheet worksheet = workbook.Worksheets.Where(w => w.Name == sheetName).First();
                // The first used row is treated as the header and skipped; a sheet holding only a
                // header gives an empty list.
                var rows = worksheet.RowsUsed().Skip(1);
                foreach (var row in rows) {
                    LabData data = new LabData();
                    // Columns are read by position: 1 is the borehole ID, 2 the sample ID, 3 and 4
                    // the start and end depths, and 5 to 9 the Sample1 to Sample5 values.
                    data.BoreholeId = row.Cell(1).Value.ToString();
                    data.SampleId = row.Cell(2).Value.ToString();
                    data.SampleType = sampleType;
                    data.StartDepth = row.Cell(3).Value.ToString();
                    data.EndDepth = row.Cell(4).Value.ToString();
                    data.Sample1 = row.Cell(5).Value.ToString();
                    data.Sample2 = row.Cell(6).Value.ToString();
                    data.Sample3 = row.Cell(7).Value.ToString();
                    data.Sample4 = row.Cell(8).Value.ToString();
                    data.Sample5 = row.Cell(9).Value.ToString();
                    // "Sample" rows read one extra column (10), "Undisturbed" rows read two (10
                    // and 11), and "Core" rows read none, so for cores Sample6 and Sample7 stay
                    // empty strings.
                    if (sampleType == "Sample") 
                    { data.Sample6 = row.Cell(10).Value.ToString(); }
                    else if (sampleType == "Undisturbed") 
                    { data.Sample6 = row.Cell(10).Value.ToString(); data.Sample7 = row.Cell(11).Value.ToString(); }
                    LabDatas.Add(data);
                }
            }
            // The workbook is disposed on leaving the using block; the returned objects hold only
            // copied strings.
            return LabDatas;            
        }

        /// <summary>
        /// Imports every sheet, builds the BoreHole tree, then shows up to three message boxes
        /// (error, removed rows, unmatched IDs) before returning the possibly partial result.
        /// </summary>
        public static BoreHolesXmlData GetBorholeData(string excelFilePath) {
            BoreHolesXmlData bhxml = new BoreHolesXmlData();
            // These lists start empty, not null, so the reporting code after the catch can read
            // Count even when an exception stopped the import before validation ran.
            List<string> strataErrs      = new List<string>() { }, 
                         blowCountErrs   = new List<string>() { },
                         fluidErrs       = new List<string>() { },
                         sampleErrs      = new List<string>() { },
                         coreErrs        = new List<string>() { },
                         undisturbedErrs = new List<string>() { },
                         boreholeErrs    = new List<string>() { };
            string         wMsg          = "";
            // The sheet lists start as null; if a sheet fails to load, the catch is taken before
            // any later code dereferences them.
            List<BoreholeData> boreholeDatas     = null;
            List<StratumData>  stratumDatas      = null;
            List<BlowCountData>    blowCountDatas    = null;
            List<FluidLossData>    fluidLossDatas    = null;
            List<LabData>          sampleData        = null;
            List<LabData>          coreData          = null;
            List<LabData>          undisturbedData   = null;

            try {
                // Sheet names are fixed; a workbook missing any of these seven sheets ends in the
                // catch block with no boreholes added.
                boreholeDatas     = ExcelUtilities.ImportExcel<BoreholeData>(excelFilePath, "Boreholes");
                stratumDatas      = ExcelUtilities.ImportExcel<StratumData>(excelFilePath, "Materials");
                blowCountDatas    = ExcelUtilities.ImportExcel<BlowCountData>(excelFilePath, "BlowCounts");
                fluidLossDatas    = ExcelUtilities.ImportExcel<FluidLossData>(excelFilePath, "FluidLosses");

                // The third argument becomes each row's SampleType and selects the column layout
                // in GetLabData.
                sampleData        = GetLabData(excelFilePath, "SampleData", "Sample");
                coreData          = GetLabData(excelFilePath, "CoreData", "Core");
                undisturbedData   = GetLabData(excelFilePath, "Undisturbed", "Undisturbed");

                // Validation runs after all sheets load but before any BoreHole is built, so its
                // warnings still appear if building later throws.
                strataErrs          = ValidateStrataData(boreholeDatas, stratumDatas);
                blowCountErrs       = ValidateBlowCountData(boreholeDatas, blowCountDatas);
                fluidErrs           = ValidateFluidLossData(boreholeDatas, fluidLossDatas);
                sampleErrs          = ValidateSampleLabData(boreholeDatas, sampleData);
                coreErrs            = ValidateCoreLabData(boreholeDatas, coreData);
                undisturbedErrs     = ValidateUndisturbedLabData(boreholeDatas, undisturbedData);
                // Collects the positions of borehole rows with a blank ID; the loop below skips
                // the same rows.
                boreholeErrs        = ValidateBoreholeData(boreholeDatas);

                // Each borehole row is mapped field by field, then its child rows are pulled by
                // exact, case-sensitive ID match; with duplicate IDs, each copy receives every
                // matching child row.
                foreach (BoreholeData boreholeData in boreholeDatas) {
                    BoreHole borehole = new BoreHole();
                    borehole.BoreholeId                                     = boreholeData.BoreholeId;
                    borehole.Type                                           = boreholeData.BoreholeType;                    
                    borehole.BoringDate                                     = boreholeData.BoreholeDate;
                    borehole.Location.Elevation                             = boreholeData.Elevation;
                    borehole.Location.VerticalDatum                         = boreholeData.VerticalDatum;
                    borehole.Description.CasingLength                       = boreholeData.CasingLength;                    
                    borehole.Description.GroutQuantity                      = boreholeData.GroutQuantity;
                    borehole.Description.Driller                            = boreholeData.Driller;
                    borehole.Description.Hammer                             = boreholeData.HammerType;
                    borehole.Description.Rig                                = boreholeData.Rig;
                    borehole.Alignment                                      = boreholeData.Alignment;
                    borehole.Station                                        = boreholeData.Station;
                    borehole.Offset                                         = boreholeData.Offset;
                    borehole.Location.StatePlaneZone                        = boreholeData.StatePlaneZone;
                    borehole.Location.Northing                              = boreholeData.Northing;
                    borehole.Location.Easting                               = boreholeData.Easting;                    
                    borehole.Location.Latitude                              = boreholeData.Latitude;
                    borehole.Location.Longitude                             = boreholeData.Longitude;                    
                    borehole.Description.WaterElevationType                 = boreholeData.WaterElevationType;
                    borehole.Description.ZeroHourWaterDepth                 = boreholeData.ZeroHourWaterDepth;
                    borehole.Description.ZeroHourWaterDate                  = boreholeData.ZeroHourWaterDate;
                    borehole.Description.TwentyFourWaterDepth               = boreholeData.TwentyFourWaterDepth;
                    borehole.Description.TwentyFourWaterDate                = boreholeData.TwentyFourWaterDate;
                    borehole.Description.SeasonHiWaterDepth                 = boreholeData.SeasonHiWaterDepth;
                    borehole.Description.ArtesianDepth                      = boreholeData.ArtesianDepth;
                    borehole.Description.ArtesianHead                       = boreholeData.ArtesianHead;
                    // Child rows keep the order in which they came from the sheet; nothing here
                    // sorts them, even though the row types implement IComparable.
                    List<Stratum> strata                                = stratumDatas.Where(x => x.BoreholeId == borehole.BoreholeId).
                    Select(x => new Stratum() {
                        StratumId                                           = x.StratumId,
                        Depth                                               = x.Depth,
                        ElevationType                                       = x.ElevationType,
                        SoilPattern                                         = x.SoilPattern,
                        SoilDescription                                     = x.SoilDescription,
                        USCS                                                = x.USCS,
                        AASHTO                                              = x.AASHTO
                    }).ToList();
                    borehole.Strata                                         = strata;
                    List<BlowCount> blowCounts                          = blowCountDatas.Where(x => x.BoreholeId == borehole.BoreholeId).
                    Select(x => new BlowCount() {
                        Depth                                               = x.Depth,
                        Count                                               = x.Count
                    }).ToList();
                    borehole.BlowCounts                                     = blowCounts;
                    List<FluidLoss> fluidLossData                       = fluidLossDatas.Where(x => x.BoreholeId == borehole.BoreholeId).
                    Select(x => new FluidLoss() {
                        Depth                                               = x.Depth,
                        Percentage                                          = x.Percentage
                    }).ToList();
                    borehole.FluidLosses                                    = fluidLossData;
                    // Each of the three lab sheets is projected the same way into LabTest, with
                    // SampleType keeping the rows distinguishable once merged.
                    List<LabTest> labTestData1                          = sampleData.Where(x => x.BoreholeId == borehole.BoreholeId).
                    Select(x => new LabTest() {
                        SampleNumber                                        = x.SampleId,
                        SampleType                                          = x.SampleType,
                        StartDepth                                          = x.StartDepth,
                        EndDepth                                            = x.EndDepth,
                        Sample1                                             = x.Sample1,
                        Sample2                                             = x.Sample2,
                        Sample3                                             = x.Sample3,
                        Sample4                                             = x.Sample4,
                        Sample5                                             = x.Sample5,
                        Sample6                                             = x.Sample6,
                        Sample7                                             = x.Sample7
                    }).ToList();
                    List<LabTest> labTestData2                          = coreData.Where(x => x.BoreholeId == borehole.BoreholeId).
                    Select(x => new LabTest() {
                        SampleNumber                                        = x.SampleId,
                        SampleType                                          = x.SampleType,
                        StartDepth                                          = x.StartDepth,
                        EndDepth                                            = x.EndDepth,
                        Sample1                                             = x.Sample1,
                        Sample2                                             = x.Sample2,
                        Sample3                                             = x.Sample3,
                        Sample4                                             = x.Sample4,
                        Sample5                                             = x.Sample5,
                        Sample6                                             = x.Sample6,
                        Sample7                                             = x.Sample7
                    }).ToList();
                    List<LabTest> labTestData3                          = undisturbedData.Where(x => x.BoreholeId == borehole.BoreholeId).
                    Select(x => new LabTest() {
                        SampleNumber                                        = x.SampleId,
                        SampleType                                          = x.SampleType,
                        StartDepth                                          = x.StartDepth,
                        EndDepth                                            = x.EndDepth,
                        Sample1                                             = x.Sample1,
                        Sample2                                             = x.Sample2,
                        Sample3                                             = x.Sample3,
                        Sample4                                             = x.Sample4,
                        Sample5                                             = x.Sample5,
                        Sample6                                             = x.Sample6,
                        Sample7                                             = x.Sample7
                    }).ToList();                    
                    // Lab tests are appended in sheet order: sample rows first, then core, then
                    // undisturbed.
                    borehole.LabTests.AddRange(labTestData1); 
                    borehole.LabTests.AddRange(labTestData2);
                    borehole.LabTests.AddRange(labTestData3);                    
                    // A row with an empty ID is still built but then dropped, so blank rows in the
                    // sheet never reach the output; ValidateBoreholeData counts these for the
                    // warning.
                    if (borehole.BoreholeId != "") { bhxml.BoreHoles.Add(borehole); };
                }
            }
            catch (System.Exception e) {
                // Any failure while loading, validating or building ends here; boreholes already
                // added stay in bhxml and are still returned.
                MessageBox.Show("Error: " + e.Message);
            }
            // Each non-empty error list adds a titled block; for IDs "B-7" and "B-9" this appends
            // "\nMaterials: \nB-7, B-9\n".
            if (strataErrs.Count > 0) {
                wMsg += "\nMaterials: \n"; 
                // The loop variable is unused; cnt indexes the list, so every ID is followed by ",
                // ".
                int cnt = 0; foreach (string _ in strataErrs) { wMsg += strataErrs[cnt] + ", "; cnt++; }
                // The last two characters, the trailing ", ", are cut off and replaced by a
                // newline; this relies on the list being non-empty, which the guard ensures.
                wMsg = wMsg.Substring(0, wMsg.Length - 2) + "\n";
            }
            if (blowCountErrs.Count > 0) {
                wMsg += "\nBlow Counts: \n"; 
                int cnt = 0; foreach (string _ in blowCountErrs) { wMsg += blowCountErrs[cnt] + ", "; cnt++; }
                wMsg = wMsg.Substring(0, wMsg.Length - 2) + "\n";
            }
            if (fluidErrs.Count > 0) {
                wMsg += "\nFluid Losses: \n"; 
                int cnt = 0; foreach (string _ in fluidErrs) { wMsg += fluidErrs[cnt] + ", "; cnt++; }
                wMsg = wMsg.Substring(0, wMsg.Length - 2) + "\n";
            }
            if (sampleErrs.Count > 0) {
                wMsg += "\nSample Data: \n"; 
                int cnt = 0; foreach (string _ in sampleErrs) { wMsg += sampleErrs[cnt] + ", "; cnt++; }
                wMsg = wMsg.Substring(0, wMsg.Length - 2) + "\n";
            }
            if (coreErrs.Count > 0) {
                wMsg += "\nCore Data: \n"; 
                int cnt = 0; foreach (string _ in coreErrs) { wMsg += coreErrs[cnt] + ", "; cnt++; }
                wMsg = wMsg.Substring(0, wMsg.Length - 2) + "\n";
            }
            if (undisturbedErrs.Count > 0) {
                wMsg += "\nUndisturbed: \n"; 
                int cnt = 0; foreach (string _ in undisturbedErrs) { wMsg += undisturbedErrs[cnt] + ", "; cnt++; }
                wMsg = wMsg.Substring(0, wMsg.Length - 2) + "\n";
            }
            // The removed-row warning reports only how many borehole rows had a blank ID, not
            // which ones.
            if (boreholeErrs.Count > 0) {
                MessageBox.Show("Warning!\n\n" + boreholeErrs.Count().ToString() + " non-borehole data entrie(s) removed from the Borehole tab", "Removed Data!", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            // wMsg is non-empty only when at least one child sheet named an ID missing from the
            // borehole list, so one combined warning covers all six child sheets.
            if (wMsg.Length > 0) {
                MessageBox.Show("Warning!\n\nThe following Borehole IDs were encountered that have no matching Borehole ID defined on the Borehole tab: \n" + wMsg, "Ambiguous Data!", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            // Returns an empty BoreHolesXmlData when loading failed before the loop; callers see
            // no exception.
            return bhxml;
        }

        /// <summary>
        /// Returns each distinct borehole ID used on the Materials sheet that no borehole row has,
        /// in order of first appearance.
        /// </summary>
        private static List<string> ValidateStrataData(List<BoreholeData> boreholes, List<StratumData> strata) {
            List<string> wMsgIds = new List<string> { }; ;
            List<string> ids;
            foreach (StratumData stratumData in strata) {
                // This scans all boreholes for each stratum row, so the work grows as rows times
                // boreholes.
                ids = boreholes.Where(x => x.BoreholeId == stratumData.BoreholeId)
                  .Select(x => x.BoreholeId).ToList();
                // Contains keeps the result distinct, so ten strata with the same unknown ID
                // produce one entry. A stratum with a blank ID counts as unmatched unless some
                // borehole row also has a blank ID.
                if (ids.Count <= 0) { if (!wMsgIds.Contains(stratumData.BoreholeId)) wMsgIds.Add(stratumData.BoreholeId); }
            }
            return wMsgIds;
        }

        /// <summary>
        /// Same check as ValidateStrataData, applied to the BlowCounts rows.
        /// </summary>
        private static List<string> ValidateBlowCountData(List<BoreholeData> boreholes, List<BlowCountData> blowCounts) {
            List<string> wMsgIds = new List<string> { };
            List<string> ids;
            foreach (BlowCountData blowCountData in blowCounts) {
                ids = boreholes.Where(x => x.BoreholeId == blowCountData.BoreholeId)
                    .Select(x => x.BoreholeId).ToList();
                if (ids.Count <= 0) { if (!wMsgIds.Contains(blowCountData.BoreholeId)) wMsgIds.Add(blowCountData.BoreholeId); }
            }            
            return wMsgIds;
        }

        /// <summary>
        /// Same check as ValidateStrataData, applied to the FluidLosses rows.
        /// </summary>
        private static List<string> ValidateFluidLossData(List<BoreholeData> boreholes, List<FluidLossData> fluidLosses) {
            List<string> wMsgIds = new List<string> { };
            List<string> ids;
            foreach (FluidLossData fluidLossData in fluidLosses) {
                ids = boreholes.Where(x => x.BoreholeId == fluidLossData.BoreholeId)
                    .Select(x => x.BoreholeId).ToList();
                if (ids.Count <= 0) { if (!wMsgIds.Contains(fluidLossData.BoreholeId)) wMsgIds.Add(fluidLossData.BoreholeId); }
            }
            return wMsgIds;
        }

        /// <summary>
        /// Same check, applied to rows from the SampleData sheet.
        /// </summary>
        private static List<string> ValidateSampleLabData(List<BoreholeData> boreholes, List<LabData> labData) {
            List<string> wMsgIds = new List<string> { };
            List<string> ids;
            foreach (LabData sampleLabData in labData) {
                ids = boreholes.Where(x => x.BoreholeId == sampleLabData.BoreholeId)
                    .Select(x => x.BoreholeId).ToList();
                if (ids.Count <= 0) { if (!wMsgIds.Contains(sampleLabData.BoreholeId)) wMsgIds.Add(sampleLabData.BoreholeId); }
            }
            return wMsgIds;
        }

        /// <summary>
        /// Same check, applied to rows from the CoreData sheet.
        /// </summary>
        private static List<string> ValidateCoreLabData(List<BoreholeData> boreholes, List<LabData> labData) {
            List<string> wMsgIds = new List<string> { };
            List<string> ids;
            foreach (LabData coreLabbData in labData) {
                ids = boreholes.Where(x => x.BoreholeId == coreLabbData.BoreholeId)
                    .Select(x => x.BoreholeId).ToList();
                if (ids.Count <= 0) { if (!wMsgIds.Contains(coreLabbData.BoreholeId)) wMsgIds.Add(coreLabbData.BoreholeId); }
            }
            return wMsgIds;
        }

        /// <summary>
        /// Same check, applied to rows from the Undisturbed sheet.
        /// </summary>
        private static List<string> ValidateUndisturbedLabData(List<BoreholeData> boreholes, List<LabData> labData) {
            List<string> wMsgIds = new List<string> { };
            List<string> ids;
            foreach (LabData undisturbedLabData in labData) {
                ids = boreholes.Where(x => x.BoreholeId == undisturbedLabData.BoreholeId)
                    .Select(x => x.BoreholeId).ToList();
                if (ids.Count <= 0) { if (!wMsgIds.Contains(undisturbedLabData.BoreholeId)) wMsgIds.Add(undisturbedLabData.BoreholeId); }
            }
            return wMsgIds;
        }

        /// <summary>
        /// Returns, as strings, the 1-based positions within the imported borehole list of rows
        /// whose ID is empty; only the count is shown to the user.
        /// </summary>
        private static List<string> ValidateBoreholeData(List<BoreholeData> boreholes) {
            List<string> invalidBoreholesRowIndexes = new List<string>() {};            
            // cnt advances for every row, so in a list of IDs "B-1", "", "B-3" the result is
            // ["2"].
            int cnt = 1; foreach (BoreholeData boreholeData in boreholes) {
                // Only an exactly empty string counts; an ID of spaces passes here and is kept by
                // the loop in GetBorholeData.
                if (boreholeData.BoreholeId == "") { invalidBoreholesRowIndexes.Add(cnt.ToString()); }
                cnt++;
            }           
            return invalidBoreholesRowIndexes;
        }

    }    
}
