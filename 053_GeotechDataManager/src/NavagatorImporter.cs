/*
 * Reads an Excel workbook of borehole records into BoreHolesXmlData. Each row of the "Boreholes"
 * sheet becomes one BoreHole, and matching rows of the "Materials" sheet become that borehole's
 * strata. IsValidSpreadSheet checks the same workbook first: it throws when a required sheet or
 * BoreholeId column is absent and collects per-row numeric-format errors. GetBoreHoleData does no
 * such checks, so the validator's guarantees only apply when it has run on the same file first. In
 * every loop, column positions come from ColumnHeaderMapper, which returns -1 for a header it
 * cannot find, and a missing optional column simply leaves its field unset.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ClosedXML.Excel;
using PELTELIN.CADD.Common.Xml.Data;

namespace GeotechDataManager
{
    /// <summary>
    /// Stateless; every member is static and each call opens and disposes its own workbook, so
    /// nothing is shared between calls.
    /// </summary>
    class NavagatorImporter
    {
        /// <summary>
        /// Structural problems (missing sheet or BoreholeId column) throw at once, while bad cell
        /// values are appended to errorsList and scanning continues. The result is true only when
        /// errorsList is empty afterwards, so entries the caller already put in the list also make
        /// it return false.
        /// </summary>
        public static bool IsValidSpreadSheet(string fileName, List<string> errorsList)
        {
            // The workbook is disposed on every exit path, including the exceptions thrown below.
            using (var xlWorkBook = new XLWorkbook(fileName))
            {
                // Check for Boreholes Worksheet
                if (!xlWorkBook.TryGetWorksheet("Boreholes", out IXLWorksheet boreholesWorksheet))
                {
                    throw new Exception("Worksheet Boreholes does not exist.");
                }

                // The header row is read once per sheet, and each column number is looked up by
                // header text. A -1 for an optional column turns its check off instead of raising
                // an error.
                var boreholesWorksheetHeaderData = ColumnHeaderMapper.LoadColumnHeaderData(boreholesWorksheet);
                var boreholeIdColumnNumber = ColumnHeaderMapper.GetColumnNumber("BoreholeId", boreholesWorksheetHeaderData);
                var zeroHourWaterDepthColumnNumber = ColumnHeaderMapper.GetColumnNumber("ZeroHourWaterDepth", boreholesWorksheetHeaderData);
                var twentyFourWaterDepthColumnNumber = ColumnHeaderMapper.GetColumnNumber("TwentyFourWaterDepth", boreholesWorksheetHeaderData);
                var seasonHiWaterDepthColumnNumber = ColumnHeaderMapper.GetColumnNumber("SeasonHiWaterDepth", boreholesWorksheetHeaderData);

                // BoreholeId is the only required column here, because the row loop below uses it
                // to decide where the data ends.
                if (boreholeIdColumnNumber == -1)
                {
                    throw new Exception("BoreholeId column does not exist in the Boreholes Worksheet.");
                }

                // Row 1 holds the headers, so data starts at row 2. The loop stops at the first
                // row whose BoreholeId cell is blank or whitespace. With ids in rows 2 and 3 and a
                // blank in row 4, only rows 2–3 are checked, and anything below the gap is
                // ignored.
                var currentRowNumber = 2;
                while (!String.IsNullOrWhiteSpace(boreholesWorksheet.Cell(currentRowNumber, boreholeIdColumnNumber).GetString()))
                {
                    if (zeroHourWaterDepthColumnNumber != -1)
                    {
                        var zeroHourWaterDepthString = boreholesWorksheet.Cell(currentRowNumber, zeroHourWaterDepthColumnNumber).GetString();

                        // A blank cell or the literal "GNE" passes without parsing; any other text
                        // must parse with double.TryParse under the current culture. For example,
                        // "12.5" passes and "12 ft" is reported.
                        if (!String.IsNullOrWhiteSpace(zeroHourWaterDepthString) && zeroHourWaterDepthString != "GNE")
                        {
                            if(!double.TryParse(zeroHourWaterDepthString, out _))
                            {
                                errorsList.Add("Error on Sheet: " + boreholesWorksheet.Name + " Borehole Id: " + boreholesWorksheet.Cell(currentRowNumber, boreholeIdColumnNumber).GetString() + ", Zero Hour Water Depth Must be a Numeric Value.");
                            }
                        }
                    }
                    if (twentyFourWaterDepthColumnNumber != -1)
                    {
                        var twentyFourWaterDepthString = boreholesWorksheet.Cell(currentRowNumber, twentyFourWaterDepthColumnNumber).GetString();

                        // Same rule as the zero-hour depth: blank or "GNE" is accepted, anything
                        // else must be numeric.
                        if (!String.IsNullOrWhiteSpace(twentyFourWaterDepthString) && twentyFourWaterDepthString != "GNE")
                        {
                            if (!double.TryParse(twentyFourWaterDepthString, out _))
                            {
                                errorsList.Add("Error on Sheet: " + boreholesWorksheet.Name + " Borehole Id: " + boreholesWorksheet.Cell(currentRowNumber, boreholeIdColumnNumber).GetString() + ", Twenty Four Hour Water Depth Must be a Numeric Value.");
                            }
                        }
                    }

                    if (seasonHiWaterDepthColumnNumber != -1)
                    {
                        var seasonalHighWaterDepthString = boreholesWorksheet.Cell(currentRowNumber, seasonHiWaterDepthColumnNumber).GetString();

                        // Unlike the two depth checks above, only a blank cell is exempt here, so
                        // "GNE" in this column is reported as an error.
                        if (!String.IsNullOrWhiteSpace(seasonalHighWaterDepthString))
                        {
                            if (!double.TryParse(seasonalHighWaterDepthString, out _))
                            {
                                errorsList.Add("Error on Sheet: " + boreholesWorksheet.Name + " Borehole Id: " + boreholesWorksheet.Cell(currentRowNumber, boreholeIdColumnNumber).GetString() + ", Season Hi Water Depth Must be a Numeric Value.");
                            }
                        }
                    }

                    currentRowNumber++;
                }

                // Check for Materials Worksheet
                if (!xlWorkBook.TryGetWorksheet("Materials", out IXLWorksheet materialsWorksheet))
                {
                    throw new Exception("Worksheet Materials does not exist.");
                }

                // The Materials sheet is checked after all Boreholes rows, so a missing Materials
                // sheet still throws even when Boreholes errors were already collected.
                var materialsWorksheetHeaderData = ColumnHeaderMapper.LoadColumnHeaderData(materialsWorksheet);
                var materialsWorksheetBoreholeIdColumnNumber = ColumnHeaderMapper.GetColumnNumber("BoreholeId", materialsWorksheetHeaderData);
                var depthColumnNumber = ColumnHeaderMapper.GetColumnNumber("Depth", materialsWorksheetHeaderData);

                if (materialsWorksheetBoreholeIdColumnNumber == -1)
                {
                    throw new Exception("BoreholeId column does not exist in the Materials Worksheet.");
                }

                // The row counter is reused and reset to row 2; the end-of-data rule again depends
                // only on the BoreholeId cell being non-blank.
                currentRowNumber = 2;
                while (!String.IsNullOrWhiteSpace(materialsWorksheet.Cell(currentRowNumber, materialsWorksheetBoreholeIdColumnNumber).GetString()))
                {
                    if (depthColumnNumber != -1)
                    {
                        var depthString = materialsWorksheet.Cell(currentRowNumber, depthColumnNumber).GetString();

                        // There is no blank exemption for Depth: an empty cell fails TryParse and
                        // is reported. The check only runs when a Depth column exists.
                        if (!double.TryParse(depthString, out _))
                        {
                            errorsList.Add("Error on Sheet: " + materialsWorksheet.Name + " Borehole Id: " + materialsWorksheet.Cell(currentRowNumber, materialsWorksheetBoreholeIdColumnNumber).GetString() + ", Stratum Depth (ft) Must be a Numeric Value.");
                        }
                    }

                    currentRowNumber++;
                }

                // Counts the whole list, not just the errors added by this call.
                return errorsList.Count > 0 ? false : true;
            }
        }

        /// <summary>
        /// Builds one BoreHole per Boreholes row, in sheet order, with text fields copied as cell
        /// strings. None of these values are parsed or validated here. A borehole whose optional
        /// columns are absent keeps only the defaults set below and its id.
        /// </summary>
        public static BoreHolesXmlData GetBoreHoleData(string filePath)
        {
            var boreHolesXmlData = new BoreHolesXmlData();

            using (var workbook = new XLWorkbook(filePath))
            {
                // The sheet is fetched by name with no existence check; IsValidSpreadSheet is
                // where a missing sheet or BoreholeId column is reported.
                var boreholesWorksheet = workbook.Worksheet("Boreholes");
                var boreholesWorksheetHeaderData = ColumnHeaderMapper.LoadColumnHeaderData(boreholesWorksheet);
                var boreholeIdColumnNumber = ColumnHeaderMapper.GetColumnNumber("BoreholeId", boreholesWorksheetHeaderData);
                var alignmentColumnNumber = ColumnHeaderMapper.GetColumnNumber("Alignment", boreholesWorksheetHeaderData);
                var stationColumnNumber = ColumnHeaderMapper.GetColumnNumber("Station", boreholesWorksheetHeaderData);
                var offsetColumnNumber = ColumnHeaderMapper.GetColumnNumber("Offset", boreholesWorksheetHeaderData);
                var eastingColumnNumber = ColumnHeaderMapper.GetColumnNumber("Easting", boreholesWorksheetHeaderData);
                var northingColumnNumber = ColumnHeaderMapper.GetColumnNumber("Northing", boreholesWorksheetHeaderData);
                var latitudeColumnNumber = ColumnHeaderMapper.GetColumnNumber("Latitude", boreholesWorksheetHeaderData);
                var longitudeColumnNumber = ColumnHeaderMapper.GetColumnNumber("Longitude", boreholesWorksheetHeaderData);
                var elevationColumnNumber = ColumnHeaderMapper.GetColumnNumber("Elevation", boreholesWorksheetHeaderData);
                var waterElevationTypeColumnNumber = ColumnHeaderMapper.GetColumnNumber("WaterElevationType", boreholesWorksheetHeaderData);
                var zeroHourWaterDepthColumnNumber = ColumnHeaderMapper.GetColumnNumber("ZeroHourWaterDepth", boreholesWorksheetHeaderData);
                var zeroHourWaterDateColumnNumber = ColumnHeaderMapper.GetColumnNumber("ZeroHourWaterDate", boreholesWorksheetHeaderData);
                var twentyFourWaterDepthColumnNumber = ColumnHeaderMapper.GetColumnNumber("TwentyFourWaterDepth", boreholesWorksheetHeaderData);
                var twentyFourWaterDateColumnNumber = ColumnHeaderMapper.GetColumnNumber("TwentyFourWaterDate", boreholesWorksheetHeaderData);
                var seasonHiWaterDepthColumnNumber = ColumnHeaderMapper.GetColumnNumber("SeasonHiWaterDepth", boreholesWorksheetHeaderData);
                var seasonHiWaterDateColumnNumber = ColumnHeaderMapper.GetColumnNumber("SeasonHiWaterDate", boreholesWorksheetHeaderData);

                // Same row rule as the validator: data starts at row 2 and stops at the first
                // blank BoreholeId.
                var currentRowNumber = 2;
                while (!String.IsNullOrWhiteSpace(boreholesWorksheet.Cell(currentRowNumber, boreholeIdColumnNumber).GetString()))
                {
                    var boreHole = new BoreHole();

                    // These four values are assigned to every borehole before any cell is read,
                    // since the spreadsheet has no columns for them.
                    boreHole.Type = "Auger"; // Needed Default Value
                    boreHole.Description.Hammer = "N/A"; // Needed Default Value
                    boreHole.Location.StatePlaneZone = "None"; // Needed Default Value
                    boreHole.Location.VerticalDatum = "NAVD88"; // Needed Default Value

                    // The id is stored exactly as the cell text, without trimming.
                    // LoadMaterialData matches Materials rows against this exact string.
                    boreHole.BoreholeId = boreholesWorksheet.Cell(currentRowNumber, boreholeIdColumnNumber).GetString();

                    if (alignmentColumnNumber != -1) boreHole.Alignment = boreholesWorksheet.Cell(currentRowNumber, alignmentColumnNumber).GetString();

                    if (stationColumnNumber != -1) boreHole.Station = boreholesWorksheet.Cell(currentRowNumber, stationColumnNumber).GetString();

                    if (offsetColumnNumber != -1) boreHole.Offset = boreholesWorksheet.Cell(currentRowNumber, offsetColumnNumber).GetString();

                    if (eastingColumnNumber != -1) boreHole.Location.Easting = boreholesWorksheet.Cell(currentRowNumber, eastingColumnNumber).GetString();

                    if(northingColumnNumber != -1) boreHole.Location.Northing = boreholesWorksheet.Cell(currentRowNumber, northingColumnNumber).GetString();

                    if (latitudeColumnNumber != -1) boreHole.Location.Latitude = boreholesWorksheet.Cell(currentRowNumber, latitudeColumnNumber).GetString();

                    if (longitudeColumnNumber != -1) boreHole.Location.Longitude = boreholesWorksheet.Cell(currentRowNumber, longitudeColumnNumber).GetString();

                    if (elevationColumnNumber != -1) boreHole.Location.Elevation = boreholesWorksheet.Cell(currentRowNumber, elevationColumnNumber).GetString();

                    if (waterElevationTypeColumnNumber != -1) boreHole.Description.WaterElevationType = boreholesWorksheet.Cell(currentRowNumber, waterElevationTypeColumnNumber).GetString();

                    if (zeroHourWaterDepthColumnNumber != -1) boreHole.Description.ZeroHourWaterDepth = boreholesWorksheet.Cell(currentRowNumber, zeroHourWaterDepthColumnNumber).GetString();

                    if (zeroHourWaterDateColumnNumber != -1)
                    {
                        // BoringDate takes the same cell text as the zero-hour water date. When
                        // the ZeroHourWaterDate column is absent, BoringDate is left unset.
                        boreHole.BoringDate = boreholesWorksheet.Cell(currentRowNumber, zeroHourWaterDateColumnNumber).GetString(); // BoringDate Same as ZeroWaterDate Assignment
                        boreHole.Description.ZeroHourWaterDate = boreholesWorksheet.Cell(currentRowNumber, zeroHourWaterDateColumnNumber).GetString();
                    }

                    if (twentyFourWaterDepthColumnNumber != -1) boreHole.Description.TwentyFourWaterDepth = boreholesWorksheet.Cell(currentRowNumber, twentyFourWaterDepthColumnNumber).GetString();

                    if (twentyFourWaterDateColumnNumber != -1) boreHole.Description.TwentyFourWaterDate = boreholesWorksheet.Cell(currentRowNumber, twentyFourWaterDateColumnNumber).GetString();

                    if (seasonHiWaterDepthColumnNumber != -1) boreHole.Description.SeasonHiWaterDepth = boreholesWorksheet.Cell(currentRowNumber, seasonHiWaterDepthColumnNumber).GetString();

                    if (seasonHiWaterDateColumnNumber != -1) boreHole.Description.SeasonHiWaterDate = boreholesWorksheet.Cell(currentRowNumber, seasonHiWaterDateColumnNumber).GetString();

                    // Materials is fetched inside the row loop, once per borehole.
                    var materialsWorksheet = workbook.Worksheet("Materials");

                    // Strata must be attached before the borehole is added to the result. Each
                    // call rescans the whole Materials sheet, so the work grows with boreholes
                    // times material rows.
                    LoadMaterialData(boreHole, materialsWorksheet);

                    boreHolesXmlData.BoreHoles.Add(boreHole);
                    currentRowNumber++;
                }
            }

            return boreHolesXmlData;
        }

        /// <summary>
        /// Appends to borehole.Strata every Materials row whose BoreholeId equals the borehole's id
        /// and whose Depth parses as a number, in sheet order. If several Boreholes rows share an
        /// id, each of them receives the same strata.
        /// </summary>
        private static void LoadMaterialData(BoreHole borehole, IXLWorksheet materialsWorksheet)
        {
            var boreholeId = borehole.BoreholeId;

            // Header positions are looked up again on every call, because this method receives
            // only the worksheet.
            List<ColumnHeaderData> headerDataList = ColumnHeaderMapper.LoadColumnHeaderData(materialsWorksheet);
            var boreholeIdColumn = ColumnHeaderMapper.GetColumnNumber("BoreholeId", headerDataList);
            var stratumIdColumn = ColumnHeaderMapper.GetColumnNumber("StratumId", headerDataList);
            var elevationTypeColumn = ColumnHeaderMapper.GetColumnNumber("ElevationType", headerDataList);
            var depthColumn = ColumnHeaderMapper.GetColumnNumber("Depth", headerDataList);
            var aashtoColumn = ColumnHeaderMapper.GetColumnNumber("AASHTO", headerDataList);
            var uscsColumn = ColumnHeaderMapper.GetColumnNumber("USCS", headerDataList);
            var soilDescriptionColumn = ColumnHeaderMapper.GetColumnNumber("SoilDescription", headerDataList);

            int currentRowNumber = 2;

            // The scan covers rows 2 down to the first blank BoreholeId. Rows below a gap are
            // never read, even when they match the id.
            while (!String.IsNullOrWhiteSpace(materialsWorksheet.Cell(currentRowNumber, boreholeIdColumn).GetString()))
            {
                // The comparison is exact and case-sensitive on the untrimmed cell text. For
                // example, "B-1 " or "b-1" will not match a borehole whose id is "B-1".
                if (materialsWorksheet.Cell(currentRowNumber, boreholeIdColumn).GetString() == boreholeId)
                {
                    // Without a Depth column no stratum is created for any row, so every borehole
                    // ends up with empty strata.
                    if (depthColumn != -1)
                    { 
                        // A row whose trimmed depth text does not parse is skipped silently here,
                        // rather than reported as in IsValidSpreadSheet. Example rows: B-1 depth
                        // 5, B-2 depth 3, B-1 depth "x", B-1 depth 12. Borehole B-1 gets two
                        // strata, with depths 5 and 12, in that order.
                        if(double.TryParse(materialsWorksheet.Cell(currentRowNumber, depthColumn).GetString().Trim(), out _))
                        {
                            var stratum = new Stratum();

                            // The depth stored is read through the cell's GetDouble, not taken
                            // from the TryParse result above, which only decides whether the row
                            // is kept.
                            stratum.Depth = materialsWorksheet.Cell(currentRowNumber, depthColumn).GetDouble();

                            if (stratumIdColumn != -1)
                            {
                                // Text fields are trimmed, unlike the BoreholeId comparison above.
                                // A missing optional column leaves that stratum field unset.
                                stratum.StratumId = materialsWorksheet.Cell(currentRowNumber, stratumIdColumn).GetString().Trim();
                            }
                            if (aashtoColumn != -1)
                            {
                                stratum.AASHTO = materialsWorksheet.Cell(currentRowNumber, aashtoColumn).GetString().Trim();
                            }
                            if (uscsColumn != -1)
                            {
                                stratum.USCS = materialsWorksheet.Cell(currentRowNumber, uscsColumn).GetString().Trim();
                            }
                            if (soilDescriptionColumn != -1)
                            {
                                stratum.SoilDescription = materialsWorksheet.Cell(currentRowNumber, soilDescriptionColumn).GetString().Trim();
                            }
                            if (elevationTypeColumn != -1)
                            {
                                stratum.ElevationType = materialsWorksheet.Cell(currentRowNumber, elevationTypeColumn).GetString().Trim();
                            }

                            // Strata are appended without sorting or de-duplication, so their
                            // order follows the sheet rows.
                            borehole.Strata.Add(stratum);
                        }
                    }
                }

                currentRowNumber++;
            }
        }
    }
}
