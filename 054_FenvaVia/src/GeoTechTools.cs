using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Gis.Map.Platform;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using PELTELIN.CADD.Common.Xml.Data;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using CDDS = Autodesk.AutoCAD.GraphicsSystem;
using System.Windows.Forms;
using Autodesk.Civil.Settings;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using Exception = System.Exception;
using Properties = GeotechToolsCore.Properties;
using FenvaVia.Dialog;

namespace FenvaVia
{
    #region Geotech Powerline Tools
    /// <summary>
    /// Static helpers for the geotech commands. Each method works on the active document and opens
    /// its own transactions, so callers do not need to hold one open, except to use the objects
    /// GetAlignmentByName and GetSurfaces return.
    /// </summary>
    class GeoTechTools
    {
        /// <summary>
        /// Returns the records that lack all three kinds of location: grid northing/easting,
        /// latitude/longitude, and alignment/station/offset. Each such borehole adds three lists,
        /// in that order, and each list holds the borehole id followed by one message. A record
        /// that has any one complete group adds nothing. The result is null rather than empty when
        /// no record is reported.
        /// </summary>
        public static List<List<string>> CheckLocationInfo (BoreHolesXmlData boreHolesXMLData)
        {
            List<List<string>> errorStringList = new List<List<string>>();

            foreach (BoreHole bore in boreHolesXMLData.BoreHoles)
            {
                // Counts how many of the three location groups are incomplete for this borehole,
                // so it ranges from 0 to 3.
                int count = 0;
                List<string> locationDataError = new List<string>();
                List<string> geoDataError = new List<string>();
                List<string> alignmentDataError = new List<string>();

                // Only an exact empty string counts as missing here; whitespace-only text passes
                // this check.
                if (bore.Location.Northing == "" || bore.Location.Easting == "")
                {
                    string northingError = "";
                    string eastingError = "";
                    if (bore.Location.Northing == "")
                    {
                        northingError = "northing";
                    }
                    if (bore.Location.Easting == "")
                    {
                        eastingError = "easting";
                    }
                    // The id goes first so that each error list can be shown as an id followed by
                    // its message.
                    locationDataError.Add(bore.BoreholeId);
                    // Picks one message from the two flags. For example, only easting empty gives
                    // "No easting data provided", and both empty gives "No northing/easting data
                    // provided".
                    if (northingError == "")
                    {
                        locationDataError.Add("No " + eastingError + " data provided");
                    }
                    else
                    {
                        if (eastingError == "")
                        {
                            locationDataError.Add("No " + northingError + " data provided");
                        }
                        else
                        {
                            locationDataError.Add("No " + northingError + "/" + eastingError + " data provided");
                        }
                    }
                    count++;
                }

                // Same pattern as the grid check, applied to the latitude/longitude pair and
                // collected in its own list.
                if (bore.Location.Latitude == "" || bore.Location.Longitude == "")
                {
                    string northingError = "";
                    string eastingError = "";
                    if (bore.Location.Latitude == "")
                    {
                        northingError = "northing";
                    }
                    if (bore.Location.Longitude == "")
                    {
                        eastingError = "easting";
                    }
                    geoDataError.Add(bore.BoreholeId);
                    if (northingError == "")
                    {
                        geoDataError.Add("No " + eastingError + " data provided");
                    }
                    else
                    {
                        if (eastingError == "")
                        {
                            geoDataError.Add("No " + northingError + " data provided");
                        }
                        else
                        {
                            geoDataError.Add("No " + northingError + "/" + eastingError + " data provided");
                        }
                    }
                    count++;
                }
                // Any one of the three alignment fields being empty marks the whole group
                // incomplete; the message then lists each field that is missing.
                if (bore.Station == "" || bore.Alignment == "" || bore.Offset == "")
                {
                    string alignmentError = "Incomplete Alignment/Station/Offset data: ";
                    string stationError = "";
                    string alignmentNameError = "";
                    string offsetError = "";
                    if (bore.Alignment == "")
                    {
                        alignmentNameError = "alignment";
                    }
                    if (bore.Station == "")
                    {
                        stationError = "station";
                    }
                    if (bore.Offset == "")
                    {
                        offsetError = "offset";
                    }
                    alignmentDataError.Add(bore.BoreholeId);
                    // Messages accumulate rather than branch. For example, a missing station and
                    // offset give "Incomplete Alignment/Station/Offset data: Station: Not provided
                    // Offset: Not provided ".
                    if (alignmentNameError != "")
                    {
                        alignmentError += "Alignment: Not provided ";
                    }
                    if (stationError != "")
                    {
                        alignmentError += "Station: Not provided ";
                    }
                    if (offsetError != "")
                    {
                        alignmentError += "Offset: Not provided ";
                    }
                    alignmentDataError.Add(alignmentError);
                    count++;
                }

                // The count only exceeds 2 when all three groups failed. A bore with grid
                // coordinates present but no latitude/longitude and no station has a count of 2
                // and is not reported.
                if (count > 2) // Adding all lists of records that seems to bad
                {
                    errorStringList.Add(locationDataError);
                    errorStringList.Add(geoDataError);
                    errorStringList.Add(alignmentDataError);
                }
            }

            // Callers can test the result for null to tell whether any borehole needs attention.
            if (errorStringList.Count > 0) // If any of the records seems to be bad return them
            {
                return errorStringList;
            }
            else
            {
                return null;
            }
        }
        /// <summary>
        /// Returns the folder that holds the current drawing's file, taken from the database file
        /// name.
        /// </summary>
        internal static string GetPath()
        {
            Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Autodesk.AutoCAD.DatabaseServices.Database acCurDb = acDoc.Database;
            Autodesk.AutoCAD.EditorInput.Editor acEd = acDoc.Editor;
            // Reads the file name from CurrentDocument rather than from acDoc;
            // Path.GetDirectoryName strips the file name and keeps the folder.
            string currentDocumentPath = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.CurrentDocument.Database.Filename;
            string directoryPath = System.IO.Path.GetDirectoryName(currentDocumentPath);
            return directoryPath;
        }
        internal static string GetCoordinateSystem()
        {
            // Returns the coordinate system code of the current Map 3D map. CheckLocationXML and
            // ConvertLocationXML compare it as a plain string with the zone held in each borehole
            // record.
            string coordinateSystemId = AcMapMap.GetCurrentMap().CoordinateSystemId;
            return coordinateSystemId;
        }

        /// <summary>
        /// Finds an alignment by name in the active Civil document and returns it still open for
        /// read, or null when none matches. Callers that keep using the object should hold an outer
        /// transaction; SetSampleLineData and ConvertLocationXML do.
        /// </summary>
        internal static Alignment GetAlignmentByName(string alignmentName)
        {
            ObjectIdCollection alignmentIds;
            Alignment alignment = null;

            DocumentCollection acDocMgr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;
            Database acCurDb = acDocMgr.MdiActiveDocument.Database;

            CivilDocument civilDocument = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument;
            using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acCurDb.TransactionManager.StartTransaction())
            {
                alignmentIds = civilDocument.GetAlignmentIds();
                foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId alignmentId in alignmentIds)
                {
                    Autodesk.Civil.DatabaseServices.Alignment loadedAlignment = acTrans.GetObject(alignmentId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Alignment;
                    string name = loadedAlignment.Name;
                    // The match ignores case and stops at the first hit, so "Main" finds an
                    // alignment named "MAIN". When two alignments differ only in case, the one
                    // enumerated first wins.
                    if (loadedAlignment.Name.ToLower() == alignmentName.ToLower())
                    {
                        alignment = loadedAlignment;
                        break;
                    }
                }
                // Committed, so the alignment passes to the caller's transaction and stays open
                // until that one ends (with none, it is closed on return).
                acTrans.Commit();
            }
            return alignment;
        }
        /// <summary>
        /// Lists the names of all alignments in the drawing, in enumeration order, for use as
        /// dropdown entries.
        /// </summary>
        internal static List<string> GetAlignmentNames()
        {
            List<string> alignmentNames = new List<string>();
            DocumentCollection acDocMgr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;
            Document activeDocument = acDocMgr.MdiActiveDocument;
            Database database = activeDocument.Database;
            ObjectIdCollection alignmentIds = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.GetAlignmentIds();
            using (Autodesk.AutoCAD.DatabaseServices.Transaction transaction = database.TransactionManager.StartTransaction())
            {
                // The placeholder is always entry 0, so a list from a drawing with no alignments
                // still has one item.
                alignmentNames.Add("None Selected");
                foreach (ObjectId alignmentId in alignmentIds)
                {
                    Autodesk.Civil.DatabaseServices.Alignment alignment = (Autodesk.Civil.DatabaseServices.Alignment)transaction.GetObject(alignmentId, OpenMode.ForRead);
                    alignmentNames.Add(alignment.Name);
                }
                transaction.Commit();
            }
            return alignmentNames;

        }

        /// <summary>
        /// Reads the XML file directly and returns the distinct non-empty alignment names used by
        /// its BoreHole elements that have no alignment of that name in the drawing. The result is
        /// empty when every name is found.
        /// </summary>
        internal static List<string> ValidateAlignments(string filepath)
        {
            List<string> missisngAlignments = new List<string>();

            XDocument document = XDocument.Load(filepath);
            // Every BoreHole element needs an Alignment attribute, since Value is read without a
            // null check. Distinct makes each name appear once however many boreholes use it.
            List<string> boreholeAlignments = document.Descendants("BoreHole").Select(item => item.Attribute("Alignment").Value).Distinct().ToList();
            List<string> alignmentNames = GetAlignmentNames();
            foreach (string alignment in boreholeAlignments)
            {
                // Boreholes with an empty alignment are not checked; they have no name to look up.
                if (alignment != "")
                {
                    // List.Contains compares case-sensitively, so a name that differs from a
                    // drawing alignment only in case is reported as missing here, while
                    // GetAlignmentByName would still find it.
                    if (!alignmentNames.Contains(alignment))
                    {
                        missisngAlignments.Add(alignment);
                    }
                }

            }
            return missisngAlignments; 
        }
        /// <summary>
        /// Decides how sample lines get their alignment: from the XML when every borehole names
        /// one, or from the user otherwise. It shows a message box for the case and returns its tag
        /// string: "Using XML Data", "Mixed" or "Select Alignment".
        /// </summary>
        internal static string CheckAlignmentInData (BoreHolesXmlData boreHoleXMLData)
        {
            int fileCount = 0;
            int alignmentCount = 0;
            string useAlignments;
            List<string> obsAlignment = new List<string>();
            foreach (BoreHole bore in boreHoleXMLData.BoreHoles)
            {
                // fileCount counts every borehole and alignmentCount only those with a non-empty
                // alignment; comparing the two decides the case below.
                fileCount++;
                if (bore.Alignment != "")
                {
                    alignmentCount++;
                    // Collects each distinct alignment name; only its count is used, to tell
                    // "some" from "none".
                    if (!obsAlignment.Contains(bore.Alignment))
                    {
                        obsAlignment.Add(bore.Alignment);
                    }
                }
            }

            // With 3 boreholes all naming an alignment, the counts are 3 and 3, giving "Using XML
            // Data". An empty record set also gives 0 and 0 and lands here.
            if (fileCount == alignmentCount)
            {
                useAlignments = "Using XML Data";
                MessageBox.Show("All Boreholes contain alignment data. \n \n Alignment data will be used to place Sample Lines", "Alignment Information.", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            else if (obsAlignment.Count > 0 && !(fileCount == alignmentCount))
            {
                MessageBox.Show("Mixed alignment data! \n \n Make sure all Boreholes have alignments or make a xml file per alignment.", "Alignment Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning); // Info on Alignment_Warning
                useAlignments = "Mixed";
            }
            else
            {
                MessageBox.Show("Select alignment in dropdown", "Alignment Information", MessageBoxButtons.OK, MessageBoxIcon.Information); // Info on Alignment_Information
                useAlignments = "Select Alignment";
            }
            return useAlignments;
        }
        /// <summary>
        /// Returns every surface in the drawing, sorted by name and opened for read. As with
        /// GetAlignmentByName, the objects are only meant to be used inside the caller's
        /// transaction.
        /// </summary>
        internal static List<Autodesk.Civil.DatabaseServices.Surface> GetSurfaces()
        {
            List<Autodesk.Civil.DatabaseServices.Surface> surfaces = new List<Autodesk.Civil.DatabaseServices.Surface>();
            DocumentCollection acDocMgr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;
            Document activeDocument = acDocMgr.MdiActiveDocument;
            Database database = activeDocument.Database;
            ObjectIdCollection surfIds = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.GetSurfaceIds();
            Autodesk.Civil.DatabaseServices.Surface surface;
            using (Autodesk.AutoCAD.DatabaseServices.Transaction transaction = database.TransactionManager.StartTransaction())
            {
                foreach (ObjectId surfId in surfIds)
                {
                    surface = (Autodesk.Civil.DatabaseServices.Surface)transaction.GetObject(surfId, OpenMode.ForRead);
                    surfaces.Add(surface);
                }
                // Sorted by name for display, while the surfaces are open. Committed, so they pass
                // to the caller's transaction (with none, they are closed on return).
                surfaces = surfaces.OrderBy(x => x.Name).ToList();
                transaction.Commit();
            }
            return surfaces;
        }

        /// <summary>
        /// Samples a surface's elevation at the point's X and Y; the Z of the point is ignored. It
        /// returns the elevation, -999.9 when the point lies off the surface, or NaN when the id
        /// does not open as a surface.
        /// </summary>
        internal static double CalculateElevationFromSurface(Point3d point, ObjectId surfaceId, string boreholeID)
        {
            double elevation = double.NaN;
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;

            // An open-close transaction does not join the transaction manager's stack, so this
            // read is independent of any transaction the caller holds.
            using (Autodesk.AutoCAD.DatabaseServices.Transaction tr = acCurDb.TransactionManager.StartOpenCloseTransaction())
            {
                Autodesk.Civil.DatabaseServices.Surface surface = tr.GetObject(surfaceId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Surface;
                if (surface != null)
                {
                    try
                    {
                        elevation = surface.FindElevationAtXY(point.X, point.Y);
                    }
                    catch (PointNotOnEntityException)
                    {
                        // Place3DBorehole checks for this exact value and turns it into an
                        // elevation of 0 plus a message.
                        elevation = -999.9;
                    }
                }
                else
                {
                    // The elevation stays NaN in this case, so the caller receives NaN.
                    acDoc.Editor.WriteMessage("Invalid surface object.");
                }

                tr.Commit();
            }

            return elevation;
        }

        /// <summary>
        /// Completes each borehole's location in place and returns one [id, message] list for each
        /// borehole that failed, or null when none did. Grid coordinates take priority, then
        /// latitude/longitude, then alignment/station/offset; the first group that is fully present
        /// drives the conversion. A borehole whose zone does not pass CheckLocationXML is not
        /// converted at all.
        /// </summary>
        internal static List<List<string>> ConvertLocationXML(string filePath, BoreHolesXmlData boreHoleXMLData)
        {
            List<List<string>> errorList = null;

            foreach (BoreHole bore in boreHoleXMLData.BoreHoles)
            {
                List<string> error = new List<string>();
                string boreholeID = bore.BoreholeId;
                string alignment = bore.Alignment;
                string station = bore.Station;
                string offset = bore.Offset;
                string easting = bore.Location.Easting;
                string northing = bore.Location.Northing;
                string statePlaneXML = bore.Location.StatePlaneZone;
                string latitude = bore.Location.Latitude;
                string longitude = bore.Location.Longitude;
                string zoneXML = bore.Location.StatePlaneZone;
                // The drawing's coordinate system code; it is stored into records converted from
                // latitude/longitude or station and used in messages.
                string zoneCAD = GetCoordinateSystem();
                // Skips conversion when the record's zone does not match the drawing's; see
                // CheckLocationXML for the matching rule.
                if (CheckLocationXML(zoneXML))
                {
                    Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                    Database acCurDb = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
                    ObjectIdCollection alignmentIds = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.GetAlignmentIds();


                    double stationOut = 0, offsetOut = 0;

                    using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acDoc.Database.TransactionManager.StartTransaction())
                    {
                        // The drawing must have geographic location data assigned; GeoDataObject
                        // is opened directly, with no check.
                        Autodesk.AutoCAD.DatabaseServices.GeoLocationData gld = (Autodesk.AutoCAD.DatabaseServices.GeoLocationData)acTrans.GetObject(acCurDb.GeoDataObject, OpenMode.ForRead);
                        // Branch one: grid coordinates plus a zone are present, so
                        // latitude/longitude are derived from them, and station/offset too when an
                        // alignment is named.
                        if (!string.IsNullOrWhiteSpace(northing) && !string.IsNullOrWhiteSpace(easting) && !string.IsNullOrWhiteSpace(statePlaneXML))
                        {
                            if (!string.IsNullOrWhiteSpace(alignment))
                            {
                                // Called inside acTrans, so the alignment stays open until this
                                // transaction ends.
                                Autodesk.Civil.DatabaseServices.Alignment AlignObj = GetAlignmentByName(alignment);
                                if (AlignObj != null)
                                {
                                    // StationOffset throws for a point beyond the alignment's ends.
                                    try
                                    {
                                        // Station and offset are written as plain numbers, for
                                        // example "1234.5". That form has no '+', which the
                                        // station/offset branch of a later run would need.
                                        AlignObj.StationOffset(Convert.ToDouble(easting), Convert.ToDouble(northing), ref stationOut, ref offsetOut);
                                        bore.Station = stationOut.ToString();
                                        bore.Offset = offsetOut.ToString();
                                    }
                                    catch
                                    {
                                        error.Add(boreholeID);
                                        error.Add("Outside bounds of " + alignment);
                                    }
                                }
                                else
                                {
                                    error.Add(boreholeID);
                                    error.Add("No alignment found named " + alignment + "");
                                }
                            }
                            Point3d localPoint = new Point3d(Convert.ToDouble(easting), Convert.ToDouble(northing), 0);
                            // The result holds longitude in X and latitude in Y, hence the crossed
                            // assignments below.
                            Point3d latLonAlt = gld.TransformToLonLatAlt(localPoint);
                            bore.Location.Latitude = latLonAlt.Y.ToString();
                            bore.Location.Longitude = latLonAlt.X.ToString();
                        }
                        else if (!string.IsNullOrWhiteSpace(latitude) && !string.IsNullOrWhiteSpace(longitude))
                        {
                            // Longitude goes in X and latitude in Y, the order
                            // TransformFromLonLatAlt expects.
                            Point3d latLonAltPoint = new Point3d(Convert.ToDouble(longitude), Convert.ToDouble(latitude), 0);
                            Point3d localPoint = gld.TransformFromLonLatAlt(latLonAltPoint);
                            bore.Location.Easting = localPoint.X.ToString();
                            bore.Location.Northing = localPoint.Y.ToString();
                            bore.Location.StatePlaneZone = zoneCAD;
                            if (!string.IsNullOrWhiteSpace(alignment))
                            {
                                // A transformed point with a zero or negative coordinate is
                                // reported as outside the drawing's zone, and no station is
                                // computed for it.
                                if (localPoint.Y > 0 && localPoint.X > 0)
                                {
                                    Autodesk.Civil.DatabaseServices.Alignment AlignObj = GetAlignmentByName(alignment);
                                    if (AlignObj != null)
                                    {
                                        try
                                        {
                                            AlignObj.StationOffset(localPoint.X, localPoint.Y, ref stationOut, ref offsetOut);
                                            bore.Station = stationOut.ToString();
                                            bore.Offset = offsetOut.ToString();
                                        }
                                        catch
                                        {
                                            error.Add(boreholeID);
                                            error.Add("Outside bounds of " + alignment);
                                        }
                                    }
                                    else
                                    {
                                        error.Add(boreholeID);
                                        error.Add("No alignment found named " + alignment + "");
                                    }
                                }
                                else
                                {
                                    error.Add(boreholeID);
                                    error.Add("Outside bounds of " + zoneCAD);
                                }
                            }
                        }
                        else if (!string.IsNullOrWhiteSpace(station) && !string.IsNullOrWhiteSpace(offset) && !string.IsNullOrWhiteSpace(alignment))
                        {
                            Autodesk.Civil.DatabaseServices.Alignment AlignObj = GetAlignmentByName(alignment);

                            if (AlignObj != null)
                            {
                                try
                                {

                                    double noff = 0, eff = 0;
                                    String loc;
                                    // The station must contain '+'. For example, "12+34.5" splits
                                    // into "12" and "34.5", which are joined as "1234.5". A
                                    // station without '+' throws on pairs[1], and the catch below
                                    // reports it.
                                    string[] pairs = station.Split('+');
                                    loc = pairs[0] + pairs[1];
                                    // PointLocation returns easting then northing through the ref
                                    // arguments, the reverse of the noff/eff declaration order.
                                    AlignObj.PointLocation(Convert.ToDouble(loc), Convert.ToDouble(offset), ref eff, ref noff);
                                    bore.Location.Easting = eff.ToString();
                                    bore.Location.Northing = noff.ToString();
                                    bore.Location.StatePlaneZone = zoneCAD;

                                    Autodesk.AutoCAD.Geometry.Point3d localPoint = new Point3d(eff, noff, 0);
                                    Autodesk.AutoCAD.Geometry.Point3d latLonAlt = gld.TransformToLonLatAlt(localPoint);
                                    bore.Location.Latitude = latLonAlt.Y.ToString();
                                    bore.Location.Longitude = latLonAlt.X.ToString();
                                }
                                catch
                                {
                                    error.Add(boreholeID);
                                    error.Add("Error with Alignment " + alignment + " or Station " + station + "");
                                }
                            }
                            else
                            {
                                error.Add(boreholeID);
                                error.Add("No alignment found named " + alignment + "");
                            }
                        }
                        else
                        {
                            // None of the three location groups is fully present.
                            error.Add(boreholeID);
                            error.Add("No location data found");
                        }
                    }
                }
                else
                {
                    error.Add(boreholeID);
                    error.Add("Outside bounds of " + zoneCAD);
                }
                // The list is created only on the first failure, so the method returns null when
                // every borehole succeeded. Each failed borehole adds exactly one two-item list.
                if (error.Count > 0)
                {
                    if (errorList == null)
                    {
                        errorList = new List<List<string>>();
                    }
                    errorList.Add(error);
                }
            }
            return errorList;
        }
        /// <summary>
        /// Returns false only when the record's zone is non-empty, differs from the drawing's, and
        /// neither its first two nor its last two characters occur anywhere in the drawing's code.
        /// For example, "AB-CD" against "CD-EF" passes, because "CD" occurs in the drawing's code.
        /// </summary>
        internal static bool CheckLocationXML(string statePlaneXML)
        {
            int i = 0;
            string zoneCAD = GetCoordinateSystem();
            if (statePlaneXML != zoneCAD)
            {
                // An empty zone in the record is treated as a match.
                if (statePlaneXML != "")
                {
                    // A zone of fewer than two characters makes Substring throw, so non-empty
                    // zones need at least two characters.
                    string firstTwo = statePlaneXML.Substring(0, 2);
                    string lastTwo = statePlaneXML.Substring(statePlaneXML.Length - 2, 2);
                    if (!zoneCAD.Contains(firstTwo))
                    {
                        if (!zoneCAD.Contains(lastTwo))
                        {
                            i = i + 1;
                        }
                    }

                }
            }
            // i is only ever 0 or 1; it flags the single mismatch case.
            if (i == 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// Copies one block definition from a drawing file found on the host's search paths into
        /// the active drawing. If the file does not contain that block, nothing is copied.
        /// </summary>
        internal static void ImportBlock(string file, string blockName)
        {
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            // A side database with no document attached; it is disposed when the using ends.
            using (Database sourceDB = new Database(false, true))
            {
                // The ".dwg" extension is added here, so callers pass the file name without it.
                string file2 = HostApplicationServices.Current.FindFile(file + ".dwg", sourceDB, FindFileHint.Default);
                sourceDB.ReadDwgFile(file2, FileShare.ReadWrite, true, "");
                ObjectIdCollection idColl = new ObjectIdCollection();
                using (Transaction tx = sourceDB.TransactionManager.StartTransaction())
                {
                    acDoc.LockDocument();
                    BlockTable bt = (BlockTable)tx.GetObject(sourceDB.BlockTableId, OpenMode.ForRead);
                    if (bt.Has(blockName))
                    {
                        // Only the definition's id is collected; WblockCloneObjects brings the
                        // objects it depends on along with it.
                        idColl.Add(bt[blockName]);
                    }
                    tx.Commit();
                }
                if (idColl.Count > 0)
                {
                    Database destinationDB = acDoc.Database;
                    IdMapping mapping = new IdMapping();
                    // With DuplicateRecordCloning.Ignore, a definition already in the drawing is
                    // kept. Calling this for every borehole therefore leaves the first imported
                    // version in place, and a changed definition in the file does not replace it.
                    sourceDB.WblockCloneObjects(idColl, destinationDB.BlockTableId, mapping, DuplicateRecordCloning.Ignore, false);
                }
            }
        }
        /// <summary>
        /// Draws each borehole as a symbol block chosen by its Type, with the borehole id as a text
        /// label, at its grid coordinates with Z set to 0. It returns the block and text ids, two
        /// per drawn borehole. Boreholes with any other Type are skipped.
        /// </summary>
        internal static ObjectIdCollection Place2DBorehole(BoreHolesXmlData boreHoleXMLData, double scale)
        {
            ObjectIdCollection borePointIds = new ObjectIdCollection();
            foreach (BoreHole bore in boreHoleXMLData.BoreHoles)
            {
                // Easting and Northing must already hold numeric text, as ConvertLocationXML
                // leaves them.
                Point3d point = new Point3d(Convert.ToDouble(bore.Location.Easting), Convert.ToDouble(bore.Location.Northing), 0);
                // Type names are matched case-sensitively, so "auger" falls through all four
                // branches.
                if (bore.Type == "Auger")
                {
                    ImportBlock("geotech", "AugerBore");
                    borePointIds.Add(InsertBlock(bore, point, "AugerBore", scale, "Core", -99999));
                    // The label sits up and to the right of the symbol by a tenth of the scale; a
                    // scale of 20 puts it at (x + 2, y + 2).
                    borePointIds.Add(Text2D(bore.BoreholeId, point, scale / 10));

                }
                else if (bore.Type == "SPT")
                {
                    ImportBlock("geotech", "SPT_Bore");
                    borePointIds.Add(InsertBlock(bore, point, "SPT_Bore", scale, "Core", -99999));
                    borePointIds.Add(Text2D(bore.BoreholeId, point, scale / 10));
                }
                else if (bore.Type == "Cone")
                {
                    ImportBlock("geotech", "CPT");
                    borePointIds.Add(InsertBlock(bore, point, "CPT", scale, "Core", -99999));
                    borePointIds.Add(Text2D(bore.BoreholeId, point, scale / 10));
                }
                else if (bore.Type == "Other")
                {
                    // This type reads its block from a different file, and offsets its label by
                    // the full scale rather than a tenth.
                    ImportBlock("BoreHOLE", "SPT_Bore");
                    borePointIds.Add(InsertBlock(bore, point, "SPT_Bore", scale, "Core", -99999));
                    borePointIds.Add(Text2D(bore.BoreholeId, point, scale));
                }
            }
            return borePointIds;
        }
        /// <summary>
        /// Draws each borehole in 3D: one solid per stratum stacked down from a top elevation, a
        /// point at the top, and a block for each groundwater depth that parses as a number.
        /// Surface problems are appended to surfaceError for the caller to show. It returns every
        /// created id.
        /// </summary>
        internal static ObjectIdCollection Place3DBorehole(BoreHolesXmlData boreHoleXMLData, CheckBox surfaceUsed, string surface, List<string> surfaceError)
        {
            ObjectIdCollection borePointIds = new ObjectIdCollection();
            ObjectIdCollection solidIds;
            foreach (BoreHole bore in boreHoleXMLData.BoreHoles)
            {
                double borePointElevation = 0;
                Point3d borePoint3d;
                // When the checkbox is set, the top elevation comes from the named surface;
                // otherwise it comes from the record's Elevation.
                if (surfaceUsed.Checked)
                {
                    Point3d surfacePoint = new Point3d(Convert.ToDouble(bore.Location.Easting), Convert.ToDouble(bore.Location.Northing), 0);
                    // The surface is looked up by name again for every borehole; an unmatched name
                    // gives the null id from GetSurfaceID.
                    ObjectId surfaceID = GetSurfaceID(surface);
                    borePointElevation = CalculateElevationFromSurface(surfacePoint, surfaceID, bore.BoreholeId);
                    // Elevation is written before the sentinel check, so a borehole off the
                    // surface keeps "-999.9" as its stored Elevation even though it is drawn at 0.
                    bore.Location.Elevation = borePointElevation.ToString();
                    if (borePointElevation == -999.9)
                    {
                        borePointElevation = 0;
                        surfaceError.Add(bore.BoreholeId + ": Not Located on a surface \nBorehole Elevation set to 0\n");
                    }
                }
                else
                {
                    // An empty Elevation draws at 0 and writes "0" back, so that
                    // SetPropertySetData can later parse it for the water rows.
                    if (bore.Location.Elevation != "")
                    {
                        borePointElevation = Convert.ToDouble(bore.Location.Elevation);
                    }
                    else
                    {
                        bore.Location.Elevation = borePointElevation.ToString();
                    }

                }

                borePoint3d = new Point3d(Convert.ToDouble(bore.Location.Easting), Convert.ToDouble(bore.Location.Northing), borePointElevation);

                // The same record is passed as both borehole arguments; CreateNewCylinder uses one
                // for property data and the other for its strata.
                solidIds = CreateNewCylinder(bore, borePoint3d, bore, surfaceUsed);
                // Water blocks are drawn only when the depth text parses as a number; blank or
                // non-numeric depths are skipped.
                if (double.TryParse(bore.Description.TwentyFourWaterDepth, out double twentyFourWaterDepth))
                {                    
                    borePointIds.Add(CreateNewWater(bore, borePoint3d, twentyFourWaterDepth, surfaceUsed, 
                        borePointElevation, "24hr-Elevation"));
                }
                if (double.TryParse(bore.Description.ZeroHourWaterDepth, out double zeroHourWaterDepth))
                {
                    borePointIds.Add(CreateNewWater(bore, borePoint3d, zeroHourWaterDepth, surfaceUsed, 
                        borePointElevation, "0hr-Elevation"));
                }
                // Water block ids are added before the solid ids for each borehole.
                foreach (ObjectId objectId in solidIds) 
                {
                    borePointIds.Add(objectId);
                }
            }
            return borePointIds;
        }

        /// <summary>
        /// Inserts a reference to blockName at the point on the given layer and scale, in the
        /// current space, and returns its id. When the drawing lacks the definition, it first tries
        /// to load a drawing file of the same name as that block. References on layer "Core" also
        /// get the "BoreHole" property set.
        /// </summary>
        internal static Autodesk.AutoCAD.DatabaseServices.ObjectId InsertBlock(BoreHole boreHoleXMLData, Point3d point, string blockName, double scale, string layer, int color)
        {
            Scale3d blockScale = new Scale3d(scale);
            ObjectId blockId = new Autodesk.AutoCAD.DatabaseServices.ObjectId();
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            Editor acEd = acDoc.Editor;
            using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acCurDb.TransactionManager.StartTransaction())
            {
                Autodesk.AutoCAD.DatabaseServices.BlockTable bt;
                bt = (Autodesk.AutoCAD.DatabaseServices.BlockTable)acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead);

                if (bt.Has(blockName) != true)
                {
                    try
                    {
                        // Searches the host's paths for a file named after the block, for example
                        // "CPT.dwg" for the block "CPT".
                        string filePath = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.FindFile(blockName + ".dwg", acCurDb, FindFileHint.Default);

                        using (Autodesk.AutoCAD.DatabaseServices.Database blockDb = new Autodesk.AutoCAD.DatabaseServices.Database(false, true))
                        {
                            blockDb.ReadDwgFile(filePath, FileOpenMode.OpenForReadAndAllShare, true, "");
                            // Inserts the whole file as a block definition named blockName; the
                            // final argument keeps blockDb usable until it is disposed.
                            acCurDb.Insert(blockName, blockDb, true);
                        }
                    }
                    catch
                    {
                        // After this message the method goes on, and bt[blockName] below throws
                        // because the definition is still missing.
                        acEd.WriteMessage("\nThe Block '" + blockName + "' was not found.");
                    }
                }

                using (Autodesk.AutoCAD.DatabaseServices.BlockReference blockRef = new Autodesk.AutoCAD.DatabaseServices.BlockReference(point, bt[blockName]))
                {
                    // Uses the current space, so blocks land in paper space when a layout is
                    // active, unlike the solids, points and text, which always go to model space.
                    BlockTableRecord currSpace = (Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)acTrans.GetObject(acCurDb.CurrentSpaceId, OpenMode.ForWrite);
                    currSpace.AppendEntity(blockRef);
                    // The layer must already exist in the drawing; the name is not created here.
                    blockRef.Layer = layer;

                    // -99999 is the value callers pass to leave the reference's default color
                    // unchanged.
                    if (color != -99999)
                    {
                        blockRef.ColorIndex = color;
                    }

                    // The id is read after AppendEntity, which is what gives the new reference its
                    // id.
                    blockId = blockRef.ObjectId;
                    blockRef.ScaleFactors = blockScale;
                    acTrans.AddNewlyCreatedDBObject(blockRef, true);
                    if (layer == "Core")
                    {
                        // AttachPropertySet opens its own nested transaction on the reference;
                        // this works because the reference was already added to acTrans.
                        AttachPropertySet(boreHoleXMLData, blockRef.Id, "BoreHole", null, "");
                    }
                }
                acTrans.Commit();

            }
            return blockId;
        }

        /// <summary>
        /// Builds one solid cylinder per stratum, stacked from the top point downward, so each
        /// stratum spans its own depth range below the one above. A point marks the top. Each solid
        /// is colored by stratum id, placed on the cylinder layer from settings, and given the
        /// "Lithography" property set. It returns the point id followed by one id per stratum.
        /// </summary>
        internal static ObjectIdCollection CreateNewCylinder(BoreHole borehole, Point3d point, BoreHole bore, CheckBox surfaceUsed)
        {
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            Editor ed = acDoc.Editor;
            ObjectIdCollection objectIds = new ObjectIdCollection();
            double elevation = point.Z;
            double temporaryElevation = 0;
            int stratumCount = 0;

            using (DocumentLock docLock = acDoc.LockDocument())
            {
                foreach (Stratum stratum in bore.Strata)
                {
                    Autodesk.AutoCAD.DatabaseServices.ObjectId retObjId = new Autodesk.AutoCAD.DatabaseServices.ObjectId();
                    // The solid is centered on its own height, so its center lies half a depth
                    // below that stratum's top.
                    double cylinderElevation = (((stratum.Depth / 2) * -1));
                    try
                    {
                        // The marker point is created once, before the first solid.
                        if (stratumCount == 0)
                        {
                            objectIds.Add(CreatePoint(point));
                        }
                        // A displacement from the origin to the stratum's center. With a top at
                        // 100 and depths 5 then 3, the centers are 97.5 (spanning 100 to 95) and
                        // then 100 - 5 - 1.5 = 93.5 (spanning 95 to 92).
                        Vector3d vector = new Vector3d(point.X, point.Y, (elevation + temporaryElevation + cylinderElevation));
                        using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acDoc.TransactionManager.StartTransaction())
                        {

                            Autodesk.AutoCAD.DatabaseServices.BlockTable acBlkTbl;
                            Autodesk.AutoCAD.DatabaseServices.BlockTableRecord acBlkTblRec;

                            acBlkTbl = (Autodesk.AutoCAD.DatabaseServices.BlockTable)acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead);
                            acBlkTblRec = (Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)acTrans.GetObject(acBlkTbl[Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                            Autodesk.AutoCAD.DatabaseServices.Solid3d solidCylinder = new Autodesk.AutoCAD.DatabaseServices.Solid3d();
                            // Boolean operations can only be applied to regions or intelligent solids that have history recording enabled
                            solidCylinder.RecordHistory = true;
                            // CreateFrustum builds the solid centered on the origin along Z, with
                            // height equal to the stratum depth and equal radii, which makes it a
                            // cylinder.
                            solidCylinder.CreateFrustum(stratum.Depth, 1.25, 1.25, 1.25);
                            if (stratum.StratumId != "")
                            {
                                // Only ids "1" through "12" get a color from GETStratumColor; any
                                // other non-empty id gets the unset Color that method starts with.
                                solidCylinder.Color = GETStratumColor(stratum.StratumId);
                            }
                            else
                            {
                                solidCylinder.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 195, 255);
                            }
                            acBlkTblRec.AppendEntity(solidCylinder);
                            acTrans.AddNewlyCreatedDBObject(solidCylinder, true);
                            // Moving the solid after it was added shifts it from the origin to the
                            // stratum's position.
                            solidCylinder.TransformBy(Matrix3d.Displacement(vector));
                            solidCylinder.Layer = Properties.Settings.Default.LayerCylinder;

                            AttachPropertySet(borehole, solidCylinder.Id, "Lithography", stratum, "");
                            acTrans.Commit();
                            retObjId = solidCylinder.Id;
                        }
                        stratumCount++;
                        // Running depth below the top, used to place the next stratum.
                        temporaryElevation += (stratum.Depth * -1);
                    }
                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                    {
                        ed.WriteMessage("\nError: " + ex.Message);
                    }
                    // When a stratum failed, the null id is still added, and the running depth is
                    // not advanced, so the next stratum is placed where this one would have been.
                    objectIds.Add(retObjId);
                }
            }
            return objectIds;
        }

        /// <summary>
        /// Places one groundwater block at the top elevation minus the depth, picks the block and
        /// layer by comparing waterType with the settings values, and attaches the water-table
        /// property set. It returns the block id. The null id is returned when waterType matches
        /// neither setting.
        /// </summary>
        internal static ObjectId CreateNewWater(BoreHole borehole, Point3d point, double depth, CheckBox surfaceUsed, double evevation, string waterType)
        {
            // All five water blocks are imported on every call; ImportBlock keeps definitions
            // already in the drawing.
            ImportBlock(Properties.Settings.Default.BlockFileName, Properties.Settings.Default.Block24hrWaterElev);
            ImportBlock(Properties.Settings.Default.BlockFileName, Properties.Settings.Default.Block0hrWaterElev);
            ImportBlock(Properties.Settings.Default.BlockFileName, Properties.Settings.Default.Block24hrWater);
            ImportBlock(Properties.Settings.Default.BlockFileName, Properties.Settings.Default.Block0hrWater);
            ImportBlock(Properties.Settings.Default.BlockFileName, Properties.Settings.Default.Block024WaterSide);
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database database = doc.Database;
            Editor editor = doc.Editor;
            double elevation = point.Z;
            ObjectId blockId = new ObjectId();
            // The water mark sits below the top by the depth; a top of 100 and a depth of 4.5 give
            // a Z of 95.5.
            double waterElevation = depth * -1;
            Autodesk.AutoCAD.Geometry.Point3d waterPoint = new Autodesk.AutoCAD.Geometry.Point3d(point.X, point.Y, (elevation + waterElevation));
            using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = doc.TransactionManager.StartTransaction())
            {
                // Place3DBorehole passes "24hr-Elevation" or "0hr-Elevation", so these settings
                // need to hold those strings for any block to be inserted.
                if (waterType == Properties.Settings.Default.WaterType24)
                {
                    blockId = InsertBlock(borehole, waterPoint, Properties.Settings.Default.Block24hrWater, 1, Properties.Settings.Default.Layer24hr, -99999);
                }
                else if (waterType == Properties.Settings.Default.WaterType0)
                {
                    blockId = InsertBlock(borehole, waterPoint, Properties.Settings.Default.Block0hrWater, 1, Properties.Settings.Default.Layer0hr, -99999);
                }

                // The waterType is passed on, because SetPropertySetData picks its water branches
                // by waterType rather than by set name.
                AttachPropertySet(borehole, blockId, Properties.Settings.Default.PropertySetWaterTable, null, waterType);

                acTrans.Commit();
            }
            return blockId;
        }

        /// <summary>
        /// Adds a single-line text label in model space, offset from the point by scale on both X
        /// and Y, with Z set to 0. It returns the text's id.
        /// </summary>
        internal static ObjectId Text2D(string text, Point3d point, double scale)
        {
            ObjectId objectId;
            double X = point.X + scale;
            double Y = point.Y + scale;
            Point3d retPoint = new Point3d(X, Y, 0.0);

            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;

            using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acCurDb.TransactionManager.StartTransaction())
            {
                BlockTable acBlkTbl;
                BlockTableRecord acBlkTblRec;

                acBlkTbl = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead) as BlockTable;
                acBlkTblRec = acTrans.GetObject(acBlkTbl[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                DBText text1 = new DBText();
                text1.SetDatabaseDefaults();
                // The text height is fixed and does not follow the scale argument.
                text1.Height = 3.2772;
                text1.Position = retPoint;
                text1.TextString = text;

                // The layer name comes from settings and must already exist in the drawing.
                text1.Layer = Properties.Settings.Default.Layer2DBlock;

                acBlkTblRec.AppendEntity(text1);
                acTrans.AddNewlyCreatedDBObject(text1, true);
                acTrans.Commit();
                objectId = text1.ObjectId;
            }
            return objectId;
        }

        /// <summary>
        /// Adds a point entity in model space on the point layer from settings and returns its id.
        /// </summary>
        internal static ObjectId CreatePoint(Point3d point)
        {
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            ObjectId objectId;
            using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acCurDb.TransactionManager.StartTransaction())
            {
                Autodesk.AutoCAD.DatabaseServices.BlockTable acBlkTbl;
                Autodesk.AutoCAD.DatabaseServices.BlockTableRecord acBlkTblRec;

                acBlkTbl = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.BlockTable;
                acBlkTblRec = acTrans.GetObject(acBlkTbl[Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace], OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.BlockTableRecord;

                using (DBPoint dbPoint = new DBPoint(point))
                {
                    {
                        dbPoint.Layer = Properties.Settings.Default.LayerPoint;
                    }
                    acBlkTblRec.AppendEntity(dbPoint);
                    acTrans.AddNewlyCreatedDBObject(dbPoint, true);
                    objectId = dbPoint.Id;
                }
                // These are drawing-wide point display settings, so every call resets how all
                // points in the drawing are shown; a point display mode of 0 draws a dot.
                acCurDb.Pdmode = 0;
                acCurDb.Pdsize = 1;

                // Commit the changes and dispose of the transaction
                acTrans.Commit();
            }
            return objectId;
        }

        /// <summary>
        /// Finds a surface by exact, case-sensitive name and returns its id. The loop does not stop
        /// at a match, so with duplicate names the last one enumerated wins. It returns the null id
        /// when none matches.
        /// </summary>
        internal static ObjectId GetSurfaceID(string name)
        {
            ObjectId objectId;
            objectId = new ObjectId();
            DocumentCollection acDocMgr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;
            Document activeDocument = acDocMgr.MdiActiveDocument;
            Database database = activeDocument.Database;
            ObjectIdCollection surfIds = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.GetSurfaceIds();
            using (Autodesk.AutoCAD.DatabaseServices.Transaction transaction = database.TransactionManager.StartTransaction())
            {
                foreach (ObjectId surfId in surfIds)
                {
                    Autodesk.Civil.DatabaseServices.Surface surface = (Autodesk.Civil.DatabaseServices.Surface)transaction.GetObject(surfId, OpenMode.ForRead);
                    if (surface.Name == name)
                    {
                        objectId = surface.Id;
                    }
                }
                transaction.Commit();
            }
            return objectId;
        }
        /// <summary>
        /// Gives an object the named property set with values from the borehole. The values are
        /// written as defaults on the shared definition before the set is added, so the new set
        /// starts with them. It returns the definition's id.
        /// </summary>
        internal static ObjectId AttachPropertySet(BoreHole borehole, ObjectId objectID, string propertySetName, Stratum stratum, string waterType)
        {
            ObjectId psdId;
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            var acEd = acDoc.Editor;

            using (var acTrans = acCurDb.TransactionManager.StartTransaction())
            {
                // The entity is opened for write because adding a property set modifies it.
                Autodesk.AutoCAD.DatabaseServices.DBObject obj = acTrans.GetObject(objectID, OpenMode.ForWrite, false, false);
                // The definition must exist in the drawing; if it does not, this is the null id
                // and SetPropertySetData fails when it opens it.
                ObjectId psetId = GetPropertySetDefinitionIdByName(propertySetName);
                psdId = psetId;
                // This has to run before AddPropertySet. The definition's defaults are overwritten
                // on every call, so the values must be in place when the set is created.
                SetPropertySetData(borehole, psetId, propertySetName, stratum, waterType);
                PropertyDataServices.AddPropertySet(obj, psetId);

                acTrans.Commit();
            }
            return psdId;
        }
        /// <summary>
        /// Returns the id of a property set definition by name from the drawing's definition
        /// dictionary, or the null id when absent.
        /// </summary>
        internal static ObjectId GetPropertySetDefinitionIdByName(string psdName)
        {
            var psdId = ObjectId.Null;
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            Autodesk.AutoCAD.DatabaseServices.TransactionManager transManager = acCurDb.TransactionManager;
            using (var tr = transManager.StartTransaction())
            {
                var dico = new DictionaryPropertySetDefinitions(acCurDb);
                if (dico.Has(psdName, tr))
                {
                    psdId = dico.GetAt(psdName);
                }
                tr.Commit();
            }
            return psdId;
        }

        /// <summary>
        /// Writes borehole values into the definition's property defaults by position, so the
        /// definition's properties must be in the order these indexes assume. The branch is chosen
        /// by type for boreholes, strata and labels, and by waterType for water marks. Because
        /// these defaults are shared, each later call overwrites them.
        /// </summary>
        internal static void SetPropertySetData(BoreHole borehole, ObjectId propertySetId, string type, Stratum stratum, string waterType)
        {
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            Autodesk.AutoCAD.DatabaseServices.TransactionManager transManager = acCurDb.TransactionManager;
            using (Transaction tr = acCurDb.TransactionManager.StartTransaction())
            {
                var psdDef = tr.GetObject(propertySetId, OpenMode.ForWrite) as PropertySetDefinition;
                PropertyDefinitionCollection propDefCol = psdDef.Definitions;
                // The "BoreHole" branch needs at least 22 properties in the definition.
                if (type == "BoreHole")
                {
                    double maxDepth = 0;

                    // Total depth is the sum of the stratum depths; strata of 5 and 3 give "8".
                    foreach (Stratum str in borehole.Strata)
                    {
                        maxDepth = maxDepth + str.Depth;
                    };
                    propDefCol[0].DefaultData = borehole.BoreholeId;
                    propDefCol[1].DefaultData = borehole.Type;
                    propDefCol[2].DefaultData = maxDepth.ToString();
                    propDefCol[3].DefaultData = borehole.Alignment;
                    propDefCol[4].DefaultData = borehole.Station;
                    propDefCol[5].DefaultData = borehole.Offset;
                    propDefCol[6].DefaultData = borehole.Location.StatePlaneZone;
                    propDefCol[7].DefaultData = borehole.Location.Latitude;
                    propDefCol[8].DefaultData = borehole.Location.Longitude;
                    propDefCol[9].DefaultData = borehole.Location.Northing;
                    propDefCol[10].DefaultData = borehole.Location.Easting;
                    propDefCol[11].DefaultData = borehole.Location.Elevation;

                    propDefCol[12].DefaultData = borehole.Description.ZeroHourWaterDepth;
                    propDefCol[13].DefaultData = borehole.Description.ZeroHourWaterDate;
                    propDefCol[14].DefaultData = borehole.Description.TwentyFourWaterDepth;
                    propDefCol[15].DefaultData = borehole.Description.TwentyFourWaterDate;

                    propDefCol[16].DefaultData = borehole.BoringDate;
                    propDefCol[17].DefaultData = borehole.Description.Driller;
                    propDefCol[18].DefaultData = borehole.Description.Hammer;
                    propDefCol[19].DefaultData = borehole.Description.ArtesianDepth;
                    propDefCol[20].DefaultData = borehole.Description.ArtesianHead;
                    propDefCol[21].DefaultData = borehole.Description.GroutQuantity.ToString();
                }
                else if (type == "Lithography")
                {
                    propDefCol[0].DefaultData = borehole.BoreholeId;
                    propDefCol[1].DefaultData = stratum.Depth.ToString();
                    propDefCol[2].DefaultData = stratum.StratumId;
                    propDefCol[3].DefaultData = stratum.AASHTO;
                    propDefCol[4].DefaultData = stratum.USCS;
                    propDefCol[5].DefaultData = stratum.SoilDescription;
                }
                else if (waterType == "24hr-Elevation")
                {
                    propDefCol[0].DefaultData = borehole.BoreholeId;
                    propDefCol[1].DefaultData = borehole.Description.TwentyFourWaterDepth;
                    propDefCol[2].DefaultData = borehole.Description.TwentyFourWaterDate;
                    // The water elevation is the top elevation minus the depth; "100" and "4.5"
                    // give "95.5". Both strings must parse, which Place3DBorehole ensures by
                    // writing Elevation and only calling this for depths that parse.
                    propDefCol[3].DefaultData = (double.Parse(borehole.Location.Elevation) - double.Parse(borehole.Description.TwentyFourWaterDepth)).ToString();
                    propDefCol[4].DefaultData = "24hr - Elevation";
                }
                else if (waterType == "0hr-Elevation")
                {
                    propDefCol[0].DefaultData = borehole.BoreholeId;
                    propDefCol[1].DefaultData = borehole.Description.ZeroHourWaterDepth;
                    propDefCol[2].DefaultData = borehole.Description.ZeroHourWaterDate;
                    propDefCol[3].DefaultData = (double.Parse(borehole.Location.Elevation) - double.Parse(borehole.Description.ZeroHourWaterDepth)).ToString();
                    propDefCol[4].DefaultData = "0hr - Elevation";
                }
                else if (waterType == "Geotech-Water-Lables24")
                {
                    propDefCol[0].DefaultData = borehole.Description.TwentyFourWaterDate;
                }
                else if (waterType == "Geotech-Water-Lables0")
                {
                    propDefCol[0].DefaultData = borehole.Description.ZeroHourWaterDate;
                }
                else if (type == "Geotech-Strata-Lables")
                {
                    propDefCol[0].DefaultData = stratum.StratumId;
                }
                else if (type == "Geotech-Lables")
                {
                    propDefCol[0].DefaultData = borehole.BoreholeId;
                }

                tr.Commit();
            }
        }

        /// <summary>
        /// Collects the given objects into a new selectable group whose name is built from the
        /// current time, so each run makes a separate group.
        /// </summary>
        internal static void GroupItems(ObjectIdCollection ids)
        {
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            Editor ed = acDoc.Editor;
            // The name is "Geotech" followed by month, day, year, hour, minute and second digits,
            // so groups differ only when created in different seconds.
            var strGroupName = "Geotech" + DateTime.Now.ToString("MMddyyyyHHmmss");

            using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acCurDb.TransactionManager.StartTransaction())
            {
                Autodesk.AutoCAD.DatabaseServices.DBDictionary groupDict;
                // Get the group dictionary
                groupDict = (Autodesk.AutoCAD.DatabaseServices.DBDictionary)acTrans.GetObject(acCurDb.GroupDictionaryId, OpenMode.ForRead);
                // Validate the provided symbol table name
                try
                {
                    // A failed name check only writes a message; the group is still created under
                    // that name.
                    SymbolUtilityServices.ValidateSymbolName(strGroupName, false);
                }
                catch
                {
                    ed.WriteMessage("\nInvalid group name.");
                }

                Autodesk.AutoCAD.DatabaseServices.Group acGroup = new Autodesk.AutoCAD.DatabaseServices.Group(strGroupName, true);
                // The dictionary was opened for read and must be upgraded before SetAt adds the
                // group to it.
                groupDict.UpgradeOpen();
                ObjectId grId = groupDict.SetAt(strGroupName, acGroup);

                acTrans.AddNewlyCreatedDBObject(acGroup, true);
                // The group must be added to the transaction before objects are inserted into it.
                acGroup.InsertAt(0, ids);

                acTrans.Commit();

            }
        }

        /// <summary>
        /// Maps an AASHTO soil class to a display color by prefix, ignoring case. For example,
        /// "A-2-4(0)" becomes "a-2-4(0)" and matches the "a-2-4" branch. An unmatched class returns
        /// the unset Color the method starts with.
        /// </summary>
        internal static Autodesk.AutoCAD.Colors.Color GETAASHTOStratumColor(string AASHTO)
        {
            Autodesk.AutoCAD.Colors.Color stratumColor = new Autodesk.AutoCAD.Colors.Color();
            string AASHTOCLEAN = AASHTO.ToLower();
            if (AASHTOCLEAN.StartsWith("a-1-a"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(240, 240, 240);
            }
            else if (AASHTOCLEAN.StartsWith("a-1-b"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 5);
            }
            else if (AASHTOCLEAN.StartsWith("a-2-4"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 3);
            }
            else if (AASHTOCLEAN.StartsWith("a-2-5"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 1);
            }
            else if (AASHTOCLEAN.StartsWith("a-2-6"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 2);
            }
            else if (AASHTOCLEAN.StartsWith("a-2-7"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 6);
            }
            else if (AASHTOCLEAN.StartsWith("a-3"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 165, 0);
            }
            else if (AASHTOCLEAN.StartsWith("a-4"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 4);
            }
            else if (AASHTOCLEAN.StartsWith("a-5"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(148, 0, 211);
            }
            else if (AASHTOCLEAN.StartsWith("a-6"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(140, 88, 44);
            }
            else if (AASHTOCLEAN.StartsWith("a-7-5"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(200, 176, 125);
            }
            else if (AASHTOCLEAN.StartsWith("a-7-6"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(192, 192, 192);
            }
            else if (AASHTOCLEAN.StartsWith("a-8"))
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 192, 203);
            }
            return stratumColor;
        }

        /// <summary>
        /// Maps a USCS soil symbol to a display color by exact, case-insensitive match. "SM"
        /// matches "sm", while a combined symbol not listed, such as "SM-ML", falls to the default
        /// color.
        /// </summary>
        internal static Autodesk.AutoCAD.Colors.Color GetUSCSStratumColor(string uscs)
        {
            Autodesk.AutoCAD.Colors.Color stratumColor = new Autodesk.AutoCAD.Colors.Color();
            switch (uscs.ToLower())
            {
                case "ch":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(240, 240, 240);
                    break;
                case "cl":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 5);
                    break;
                case "gc":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 3);
                    break;
                case "gp":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 1);
                    break;
                case "gp-gc":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 2);
                    break;
                case "gp-gm":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 6);
                    break;
                case "gw":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 165, 0);
                    break;
                case "gw-gc":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 4);
                    break;
                case "gw-gm":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(148, 0, 211);
                    break;
                case "mh":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(140, 88, 44);
                    break;
                case "ml":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(200, 176, 125);
                    break;
                case "ol":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(192, 192, 192);
                    break;
                case "oh":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 192, 203);
                    break;
                case "pt":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 135, 0);
                    break;
                case "sc":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(176, 176, 176);
                    break;
                case "sm":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 240, 240);
                    break;
                case "sp":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(225, 225, 225);
                    break;
                case "sp-sc":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 0, 240);
                    break;
                case "sp-sm":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 240, 0);
                    break;
                case "sw":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(240, 0, 0);
                    break;
                case "sw-sc":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(225, 225, 225);
                    break;
                case "sw-sm":
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(240, 0, 240);
                    break;
                default:
                    stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(75, 75, 75);
                    break;
            }
            return stratumColor;
        }

        /// <summary>
        /// Maps a stratum id from "1" to "12" to a fixed RGB color, using exact string matches. Any
        /// other id, including " 1" or "01", returns the unset Color the method starts with.
        /// </summary>
        internal static Autodesk.AutoCAD.Colors.Color GETStratumColor(string stratum)
        {
            Autodesk.AutoCAD.Colors.Color stratumColor = new Autodesk.AutoCAD.Colors.Color();
            if (stratum == "1")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 0, 255);
            }
            else if (stratum == "2")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 255, 0);
            }
            else if (stratum == "3")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 0, 0);
            }
            else if (stratum == "4")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 255, 0);
            }
            else if (stratum == "5")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 0, 255);
            }
            else if (stratum == "6")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 165, 0);
            }
            else if (stratum == "7")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 255, 255);
            }
            else if (stratum == "8")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(148, 0, 211);
            }
            else if (stratum == "9")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(140, 88, 44);
            }
            else if (stratum == "10")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(200, 176, 125);
            }
            else if (stratum == "11")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(192, 192, 192);
            }
            else if (stratum == "12")
            {
                stratumColor = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 192, 203);
            }
            return stratumColor;
        }

        /// <summary>
        /// Splits the boreholes by alignment name and builds a sample line group for each distinct
        /// name, one sample line per borehole. left and right are the sample line widths on each
        /// side of the alignment.
        /// </summary>
        internal static void SetSampleLineData(BoreHolesXmlData boreHoleXMLData, double left, double right, string surfaceName)
        {
            // Distinct is case-sensitive and includes the empty name, so boreholes without an
            // alignment form their own subset.
            var alignments = boreHoleXMLData.BoreHoles.Select(item => item.Alignment).Distinct();
            int count = alignments.Count();

            for (int i = 0; i < count; i++)
            {
                // The query is deferred, so each ElementAt re-evaluates Distinct over the current
                // records; the records are not changed inside the loop.
                var subset = valuesOfAlignmentSubsetOfData(boreHoleXMLData, alignments.ElementAt(i));
                SetSampleLineData(subset, alignments.ElementAt(i), left, right, surfaceName);
            }
        }

        /// <summary>
        /// Returns a new record set holding the same BoreHole objects whose alignment equals the
        /// name exactly; the objects are shared, not copied.
        /// </summary>
        private static BoreHolesXmlData valuesOfAlignmentSubsetOfData(BoreHolesXmlData boreHoleXMLData, string alignmentName)
        {
            BoreHolesXmlData subset = new BoreHolesXmlData();
            foreach (BoreHole bore in boreHoleXMLData.BoreHoles)
            {
                if (bore.Alignment == alignmentName)
                {
                    subset.BoreHoles.Add(bore);
                }
            }
            return subset;
        }
        /// <summary>
        /// Creates a newly numbered sample line group on the named alignment, adds one sample line
        /// at each borehole's station, and turns on sampling for the named TIN surface. All of this
        /// is in one transaction, so any exception discards the whole group for this alignment.
        /// </summary>
        internal static void SetSampleLineData(BoreHolesXmlData boreHoleXMLData, string alignment, double left, double right, string surfaceName)
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database database = doc.Database;
            using (Autodesk.AutoCAD.DatabaseServices.Transaction transaction = database.TransactionManager.StartTransaction())
            {
                // Opened inside this transaction, so the alignment stays usable for every call
                // below until the transaction ends.
                Autodesk.Civil.DatabaseServices.Alignment AlignObj = GetAlignmentByName(alignment);
                try
                {
                    // A name that matches no alignment leaves AlignObj null; the first use of it
                    // throws into the catch, which aborts.
                    var sampleLineGroupNumber = GetNextSampleLineGroupNumber(AlignObj);
                    if (alignment != null)
                    {
                        // The name ends in "-" plus a number, for example prefix + "Main" + "-" +
                        // 3. GetNextSampleLineGroupNumber reads that trailing number back on later
                        // runs.
                        var sampleLineGroupName = Properties.Settings.Default.SampleLineGroupeName + alignment + "-" + sampleLineGroupNumber.ToString();

                        Autodesk.Civil.DatabaseServices.SampleLineGroup sampleLineGroup = GetOrCreateSampleLineGroup(transaction, AlignObj, sampleLineGroupName);

                        // Falls back to the last label style enumerated when none has this name.
                        var sampelLineLabelStyle = GetSampleLineLabelStyleByName
                            (transaction, sampleLineGroup.Id, Properties.Settings.Default.SampleLineStyleName);

                        // A newly created group has no sample lines yet, so this normally starts
                        // at 1.
                        var sampleLineNumber = GetNextSampleLineNumber(AlignObj, sampleLineGroupName);


                        var labelStyleId = sampelLineLabelStyle.Id;

                        var labelGroups = SampleLineLabelGroup.Create(sampleLineGroup.Id, labelStyleId);

                        foreach (BoreHole bore in boreHoleXMLData.BoreHoles)
                        {
                            Point3d pointFromBore = new Point3d(Convert.ToDouble(bore.Location.Easting), Convert.ToDouble(bore.Location.Northing), 0);
                            double station = 0, offset = 0;
                            // The station is recomputed from the grid coordinates rather than read
                            // from the record; a point beyond the alignment's ends throws and
                            // aborts the whole group.
                            AlignObj.StationOffset(pointFromBore.X, pointFromBore.Y, ref station, ref offset);
                            // The left width is negated so that it lies on the left side of the
                            // alignment. Widths of 50 and 50 give offsets of 50 (right) and -50
                            // (left). Note the argument order is right, then left.
                            AddSampleLineToSampleLineGroup(transaction, AlignObj, sampleLineGroup, station, right, left * -1,
                                Properties.Settings.Default.SampleLineName + alignment + sampleLineNumber.ToString());
                            sampleLineNumber++;
                        }
                        // The section sources are read after the sample lines exist, so they list
                        // the surfaces the new group can sample.
                        SectionSourceCollection sectionSources = sampleLineGroup.GetSectionSources();
                        ObjectId sourceId;
                        {
                            sourceId = ObjectId.Null;
                            foreach (SectionSource ss in sectionSources)
                            {
                                // Only a source with the given name that is also a TIN surface is
                                // styled and sampled; other surface types with that name are left
                                // off.
                                if (ss.SourceName.ToString() == surfaceName)
                                {
                                    if (ss.SourceType == SectionSourceType.TinSurface)
                                    {
                                        sourceId = ss.SourceId;
                                        Autodesk.Civil.DatabaseServices.TinSurface tinSurf = transaction.GetObject(ss.SourceId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.TinSurface;

                                        ss.StyleId = GetSectionStyleByName(transaction, Properties.Settings.Default.SectionStyle);

                                        ss.IsSampled = true;

                                    }
                                }
                            }
                            // The only commit. It runs after every sample line and the surface
                            // setting are in place.
                            transaction.Commit();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Aborting removes the group and every sample line created in this call, but
                    // leaves other alignments' groups already committed.
                    transaction.Abort();
                }
            }
        }
        /// <summary>
        /// Returns the alignment's sample line group with exactly this name, opened for read, or
        /// creates one and returns it opened for write. Since callers build the name from the next
        /// free number, a new group is the usual result.
        /// </summary>
        public static Autodesk.Civil.DatabaseServices.SampleLineGroup GetOrCreateSampleLineGroup(Autodesk.AutoCAD.DatabaseServices.Transaction transaction,
            Autodesk.Civil.DatabaseServices.Alignment alignment, string sampleLineGroupName)
        {
            Autodesk.Civil.DatabaseServices.SampleLineGroup sampleLineGroup = null;

            ObjectIdCollection sampleLineGroupIds = alignment.GetSampleLineGroupIds();

            foreach (ObjectId sampleLineGroupId in sampleLineGroupIds)
            {
                Autodesk.Civil.DatabaseServices.SampleLineGroup existingSampleLineGroup = transaction.GetObject(sampleLineGroupId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.SampleLineGroup;
                if (existingSampleLineGroup != null && existingSampleLineGroup.Name == sampleLineGroupName)
                {
                    return existingSampleLineGroup;
                }
            }

            ObjectId newSampleLineGroupId = Autodesk.Civil.DatabaseServices.SampleLineGroup.Create(sampleLineGroupName, alignment.Id);

            sampleLineGroup = transaction.GetObject(newSampleLineGroupId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.SampleLineGroup;

            return sampleLineGroup;
        }
        /// <summary>
        /// Creates a straight two-point sample line across the alignment at the given station, from
        /// the left offset point to the right offset point, and applies the sample line style from
        /// settings.
        /// </summary>
        public static void AddSampleLineToSampleLineGroup(Autodesk.AutoCAD.DatabaseServices.Transaction transaction, Autodesk.Civil.DatabaseServices.Alignment alignment,
            Autodesk.Civil.DatabaseServices.SampleLineGroup sampleLineGroup, double station, double rightOffset, double leftOffset, string sampleLineName)
        {
            // Get the start and end points of the sample line

            double northingLeftOffsetAtStation = 0d;
            double eastingLeftOffsetAtStation = 0d;
            // PointLocation turns a station and a signed offset into easting and northing through
            // the ref arguments.
            alignment.PointLocation(station, leftOffset, ref eastingLeftOffsetAtStation, ref northingLeftOffsetAtStation);
            Autodesk.AutoCAD.Geometry.Point2d leftOffsetAtStation = new Autodesk.AutoCAD.Geometry.Point2d(eastingLeftOffsetAtStation, northingLeftOffsetAtStation);

            double northingRightOffsetAtStation = 0d;
            double eastingRightOffsetAtStation = 0d;
            alignment.PointLocation(station, rightOffset, ref eastingRightOffsetAtStation, ref northingRightOffsetAtStation);
            Autodesk.AutoCAD.Geometry.Point2d rightOffsetAtStation = new Autodesk.AutoCAD.Geometry.Point2d(eastingRightOffsetAtStation, northingRightOffsetAtStation);

            Autodesk.AutoCAD.Geometry.Point2dCollection vertices = new Autodesk.AutoCAD.Geometry.Point2dCollection();
            // Vertices are added left then right, which sets the line's direction.
            vertices.Add(leftOffsetAtStation);
            vertices.Add(rightOffsetAtStation);


            ObjectId sampleLineId = Autodesk.Civil.DatabaseServices.SampleLine.Create(sampleLineName, sampleLineGroup.Id, vertices);
            Autodesk.Civil.DatabaseServices.SampleLine sampleLine = transaction.GetObject(sampleLineId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.SampleLine;
            Autodesk.Civil.DatabaseServices.Styles.SampleLineStyle sampleLineStyle = GetSampleLineStyleByName(transaction, Properties.Settings.Default.SampleLineStyleName);
            // The style is null only when the drawing has no sample line styles; otherwise a
            // missing name falls back to the last style enumerated.
            if (sampleLineStyle != null)
            {
                sampleLine.StyleId = sampleLineStyle.Id;
            }
        }
        /// <summary>
        /// Returns the sample line style with this exact name. When none matches, it returns the
        /// last style examined, or null when the drawing has none.
        /// </summary>
        public static Autodesk.Civil.DatabaseServices.Styles.SampleLineStyle GetSampleLineStyleByName(Autodesk.AutoCAD.DatabaseServices.Transaction transaction
            , string sampleLineStyleName)
        {
            Autodesk.Civil.DatabaseServices.Styles.SampleLineStyle sampleLineStyle = null;
            Autodesk.Civil.DatabaseServices.Styles.SampleLineStyleCollection sampleLineStyles = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.Styles.SampleLineStyles;
            foreach (ObjectId styleId in sampleLineStyles)
            {
                sampleLineStyle = transaction.GetObject(styleId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.SampleLineStyle;
                if (sampleLineStyle != null && sampleLineStyle.Name == sampleLineStyleName)
                {
                    return sampleLineStyle;
                }
            }

            return sampleLineStyle;
        }
        /// <summary>
        /// Returns the sample line label style with this exact name, falling back to the last one
        /// examined, or null when there are none. The group id argument is not consulted.
        /// </summary>
        public static Autodesk.Civil.DatabaseServices.Styles.LabelStyle GetSampleLineLabelStyleByName(Autodesk.AutoCAD.DatabaseServices.Transaction transaction
            , ObjectId sampeLineGroupId, string labelStyleName)
        {
            Autodesk.Civil.DatabaseServices.Styles.LabelStyle labelStyle = null;
            Autodesk.Civil.DatabaseServices.Styles.LabelStylesSampleLineRoot labelStyles = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.Styles.LabelStyles.SampleLineLabelStyles;
            foreach (ObjectId labelId in labelStyles.LabelStyles)
            {
                labelStyle = transaction.GetObject(labelId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.LabelStyle;
                if (labelStyle != null && labelStyle.Name == labelStyleName)
                {
                    return labelStyle;
                }
            }
            return labelStyle;
        }
        /// <summary>
        /// Returns one more than the largest trailing number among the alignment's sample line
        /// group names, or 1 when it has none. For example, groups ending "-1" and "-4" give 5.
        /// Every group name on the alignment must end in "-" followed by an integer, or Int32.Parse
        /// throws.
        /// </summary>
        private static int GetNextSampleLineGroupNumber(Autodesk.Civil.DatabaseServices.Alignment alignment)
        {

            int count = 1;
            List<int> lineNumbers = new List<int>();
            Database db = Application.DocumentManager.MdiActiveDocument.Database;
            Autodesk.AutoCAD.DatabaseServices.TransactionManager transManager = db.TransactionManager;
            // Returning inside the using disposes the transaction without a commit, which aborts
            // it; only reads happen here, so nothing is lost.
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                ObjectIdCollection sampleLineGroupIds = alignment.GetSampleLineGroupIds();
                foreach (ObjectId sampleLineGroupId in sampleLineGroupIds)
                {
                    SampleLineGroup sampleLineGroup = tr.GetObject(sampleLineGroupId, OpenMode.ForRead) as SampleLineGroup;
                    string groupName = sampleLineGroup.Name;
                    string[] mySplit = groupName.Split('-');
                    lineNumbers.Add(Int32.Parse(mySplit[(mySplit.Length - 1)]));
                }

                if (lineNumbers.Count > 0)
                {
                    // Sorting and then taking Last gives the maximum, so gaps are not reused;
                    // numbers 1 and 4 produce 5, not 2.
                    lineNumbers.Sort();
                    count = lineNumbers.Last() + 1;
                }
                return count;
            }
        }
        /// <summary>
        /// Returns one more than the largest trailing number among the sample lines in the named
        /// group, or 1 when the group has none or does not exist. Each line name must end in "-"
        /// followed by an integer for Int32.Parse.
        /// </summary>
        private static int GetNextSampleLineNumber(Autodesk.Civil.DatabaseServices.Alignment alignment, string sampleLineGroupName)
        {

            int count = 1;
            List<int> lineNumbers = new List<int>();
            Database db = Application.DocumentManager.MdiActiveDocument.Database;
            Autodesk.AutoCAD.DatabaseServices.TransactionManager transManager = db.TransactionManager;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                ObjectIdCollection sampleLineGroupIds = alignment.GetSampleLineGroupIds();
                foreach (ObjectId sampleLineGroupId in sampleLineGroupIds)
                {
                    SampleLineGroup sampleLineGroup = tr.GetObject(sampleLineGroupId, OpenMode.ForRead) as SampleLineGroup;
                    if (sampleLineGroup.Name == sampleLineGroupName)
                    {
                        ObjectIdCollection sampleLineIds = sampleLineGroup.GetSampleLineIds();
                        foreach (ObjectId sampleLineId in sampleLineIds)
                        {
                            SampleLine sampleLine = tr.GetObject(sampleLineId, OpenMode.ForRead) as SampleLine;
                            string groupName = sampleLine.Name;
                            string[] mySplit = groupName.Split('-');
                            lineNumbers.Add(Int32.Parse(mySplit[(mySplit.Length - 1)]));
                        }
                    }
                }

                if (lineNumbers.Count > 0)
                {
                    lineNumbers.Sort();
                    count = lineNumbers.Last() + 1;
                }
                return count;
            }
        }
        /// <summary>
        /// Returns the id of the section style with this exact name. When none matches, it falls
        /// back to the last style examined; the drawing needs at least one section style, since
        /// sectionStyle is dereferenced without a check.
        /// </summary>
        private static ObjectId GetSectionStyleByName(Autodesk.AutoCAD.DatabaseServices.Transaction transaction, string sectionStyleName)
        {
            Autodesk.Civil.DatabaseServices.Styles.SectionStyle sectionStyle = null;

            Autodesk.Civil.DatabaseServices.Styles.SectionStyleCollection sectionStyles = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.Styles.SectionStyles;
            foreach (ObjectId styleId in sectionStyles)
            {
                sectionStyle = transaction.GetObject(styleId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.SectionStyle;

                if (sectionStyle != null && sectionStyle.Name == sectionStyleName)
                {
                    return sectionStyle.Id;
                }
            }
            return sectionStyle.Id;
        }

        /// <summary>
        /// Queues a REGENALL command on the active document; it runs after the current command
        /// returns, not during this call.
        /// </summary>
        internal static void Regen()
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            // The trailing space acts as Enter to finish the command. The arguments activate the
            // document, skip wrapping up an inactive document, and echo the command.
            doc.SendStringToExecute("REGENALL ", true, false, true);
        }

        #endregion Geotech Powerline Tools
    }

}
