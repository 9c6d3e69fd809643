/*
 * Measures the cross slopes of existing pavement at each corridor station and writes them to a CSV
 * report at the end of the corridor region. DrawImplement reads the parameters and scans the
 * drawing across the section for pavement-edge and lane-line entities, optionally narrowing the
 * search width to the nearest search-limit entities. It then passes pairs of edge points to
 * CalculateLaneSlopeReport, which samples the target surface at each break point, can draw
 * corridor points and links, and adds one row of rounded slopes per station to the shared
 * oParamsStringGlobal collection. When the current station equals the region end station,
 * OutputSlopeReport expands the tags in the file name, writes a header and every collected row,
 * and opens the file if it is a .csv.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Runtime;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using ApplicationServices = Autodesk.AutoCAD.ApplicationServices.Core;
using PointCollection = Autodesk.Civil.DatabaseServices.PointCollection;

namespace CydaTro;

    /// <summary>
    /// The three *Implement overrides each call the SATemplate base first and then add this
    /// subassembly's own targets, parameters and geometry.
    /// </summary>
    public class CydaTro : SATemplate
    {
        /// <summary>
        /// Default pavement-edge layer names, separated by commas. DrawImplement splits this value
        /// at the commas, and "none" or an empty value leaves the layer list empty.
        /// </summary>
        private const string ExistPavementLayerDefault = "PavtAsphalt_ep, PavtConcrete_ep";

        /// <summary>
        /// Default lane-line layer names, split at commas in the same way as the pavement layers.
        /// "none" or an empty value gives no lane-line layers.
        /// </summary>
        private const string LaneLineLayerDefault = "LaneLine_ep";

        /// <summary>
        /// Layer names for search-limit entities. They are read only when UseSearchLimits is
        /// non-zero.
        /// </summary>
        private const string SearchLimitLayerDefault = "SearchLimit";

        /// <summary>
        /// Entity type names passed to every Scan call together with the layer list of that scan.
        /// </summary>
        private const string SearchEntitiesDefault = "LINE,LWPOLYLINE,POLYLINE,ARC,AEC_SVFIGURE";

        /// <summary>
        /// Read from the shared code table in the constructor, so it cannot be a const. It is the
        /// fallback for the LinkCode parameter, which is the code given to each drawn link.
        /// </summary>
        private string LinkCodeDefault;

        private const string GeometryLogFilenameDefault = ".\\@corr\\@sa_SlopeReport.csv";

        /// <summary>
        /// With 0 the left and right search widths stay as given. Any other value replaces each of
        /// them with the offset of the nearest search-limit entity on that side, when one is found.
        /// </summary>
        private const int UseSearchLimitsDefault = 0;

        /// <summary>
        /// When non-zero, every Scan call receives true for its xref flag.
        /// </summary>
        private const int TargetXrefsDefault = 1;

        /// <summary>
        /// When non-zero, each measured segment also becomes two corridor points and a link, in
        /// addition to its slope in the report row.
        /// </summary>
        private const int DrawLinksDefault = 1;

        /// <summary>
        /// Number of decimals passed to Math.Round for each slope before it is formatted.
        /// </summary>
        private const int RoundingDecimalPointsDefault = 1;

        /// <summary>
        /// A value of 1 inserts a baseline point among the pavement-edge points and 2 inserts one
        /// among the lane-line points. Any other value inserts nothing.
        /// </summary>
        private const int TreatInsertionAsLaneDefault = 0;

        /// <summary>
        /// Default width, in drawing units, searched to the right of the baseline.
        /// </summary>
        private const double RightSearchDefault = 100;

        /// <summary>
        /// Default width, in drawing units, searched to the left of the baseline.
        /// </summary>
        private const double LeftSearchDefault = 100;

        /// <summary>
        /// Default distance below which a pavement edge counts as lying on its nearest inner lane
        /// line and is dropped as a break point.
        /// </summary>
        private const double PavementToLaneLineToleranceDefault = 1;

        /// <summary>
        /// Rebound to corridorState.ParamsStringGlobal on every draw. CalculateLaneSlopeReport adds
        /// one row per station, keyed by the station value, and OutputSlopeReport writes the rows
        /// out in index order.
        /// </summary>
        public ParamStringCollection oParamsStringGlobal;

        public CydaTro()
        {
            LinkCodeDefault = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Top.Code;
        }

        /// <summary>
        /// Registers the two target slots that the corridor lets the user map. The name
        /// "TargetSurface" must match the ParamsSurface lookup in DrawImplement, which records an
        /// error and draws nothing when that target cannot be read.
        /// </summary>
        protected override void GetLogicalNamesImplement(CorridorState corridorState)
        {
            base.GetLogicalNamesImplement(corridorState);
            ParamLongCollection paramsLong = corridorState.ParamsLong;
            ParamLong paramLong = paramsLong.Add("TargetSurface", (int)ParamLogicalNameType.Surface);
            paramLong.DisplayName = "Surface Target";
            paramLong = paramsLong.Add("WidthTarget", (int)ParamLogicalNameType.OffsetTarget);
            paramLong.DisplayName = "Width Target";
        }

        /// <summary>
        /// Declares every user parameter with its default. DrawImplement reads each one back by the
        /// same name, so a renamed parameter here silently falls back to the default in
        /// DrawImplement unless the read is renamed too.
        /// </summary>
        protected override void GetInputParametersImplement(CorridorState corridorState)
        {
            base.GetInputParametersImplement(corridorState);
            ParamDoubleCollection paramsDouble = corridorState.ParamsDouble;
            ParamLongCollection paramsLong = corridorState.ParamsLong;
            ParamStringCollection paramsString = corridorState.ParamsString;
            paramsDouble.Add("LeftSearch", LeftSearchDefault);
            paramsDouble.Add("RightSearch", RightSearchDefault);
            paramsDouble.Add("PavementToLaneLineTolerance", PavementToLaneLineToleranceDefault);
            paramsLong.Add("UseSearchLimits", UseSearchLimitsDefault);
            paramsLong.Add("TargetXRefEntities", TargetXrefsDefault);
            paramsLong.Add("DrawLinks", DrawLinksDefault);
            paramsLong.Add("RoundingDecimalPoints", RoundingDecimalPointsDefault);
            paramsLong.Add("TreatInsertionAsLane", TreatInsertionAsLaneDefault);
            paramsString.Add("SearchEntities", SearchEntitiesDefault);
            paramsString.Add("SearchLimitLayer", SearchLimitLayerDefault);
            paramsString.Add("OuterStructureLayer", ExistPavementLayerDefault);
            paramsString.Add("LaneLineLayer", LaneLineLayerDefault);
            paramsString.Add("LinkCode", LinkCodeDefault);
            paramsString.Add("GeometryLogFilename", GeometryLogFilenameDefault);
        }

        protected override void DrawImplement(CorridorState corridorState)
        {
            Database workingDatabase = HostApplicationServices.WorkingDatabase;
            TransactionManager transactionManager = workingDatabase.TransactionManager;
            ParamSurfaceCollection paramsSurface = corridorState.ParamsSurface;
            ParamOffsetTargetCollection paramsOffsetTarget = corridorState.ParamsOffsetTarget;
            ParamDoubleCollection paramsDouble = corridorState.ParamsDouble;
            ParamStringCollection paramsString = corridorState.ParamsString;
            ParamLongCollection paramsLong = corridorState.ParamsLong;
            PointCollection points = corridorState.Points;
            LinkCollection links = corridorState.Links;
            // Rows added by CalculateLaneSlopeReport go into this collection, and
            // OutputSlopeReport writes whatever rows it holds when the end station is drawn.
            oParamsStringGlobal = corridorState.ParamsStringGlobal;
            double pavementToLaneLineTolerance;

            // Every parameter read below follows one pattern: a lookup that throws is caught, the
            // VB error state is set and then cleared, and a fallback value is used so that drawing
            // continues.
            try
            {
                pavementToLaneLineTolerance = paramsDouble.Value("PavementToLaneLineTolerance");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                pavementToLaneLineTolerance = 100.0;
                ProjectData.ClearProjectError();
            }
            double rightSearch;

            try
            {
                rightSearch = paramsDouble.Value("RightSearch");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                rightSearch = RightSearchDefault;
                ProjectData.ClearProjectError();
            }
            double leftSearch;
            try
            {
                leftSearch = paramsDouble.Value("LeftSearch");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                leftSearch = LeftSearchDefault;
                ProjectData.ClearProjectError();
            }

            string vGeometryLogFilename;
            try
            {
                vGeometryLogFilename = paramsString.Value("GeometryLogFilename");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                vGeometryLogFilename = GeometryLogFilenameDefault;
            }
            int vDrawLinks;

            try
            {
                vDrawLinks = paramsLong.Value("DrawLinks");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                vDrawLinks = DrawLinksDefault;
            }
            long vRoundingDecimalPoints;

            try
            {
                vRoundingDecimalPoints = paramsLong.Value("RoundingDecimalPoints");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                vRoundingDecimalPoints = RoundingDecimalPointsDefault;
            }

            long targetXrefs;

            try
            {
                targetXrefs = paramsLong.Value("TargetXRefEntities");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                targetXrefs = TargetXrefsDefault;
            }

            string vLinkCode;
            try
            {
                vLinkCode = paramsString.Value("LinkCode");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                vLinkCode = LinkCodeDefault;
            }

            string sParamSearchLimitLayer;

            try
            {
                sParamSearchLimitLayer = paramsString.Value("SearchLimitLayer");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                sParamSearchLimitLayer = ExistPavementLayerDefault;
            }

            // Starts empty, so a blank search-limit value leaves the search-limit branch below
            // switched off.
            var sParamsSearchLimitLayer = new string[0];

            if (sParamSearchLimitLayer.Length > 0 && sParamSearchLimitLayer != "")
            {
                // Each name is trimmed of surrounding spaces, so "A, B" gives "A" and "B".
                sParamsSearchLimitLayer = sParamSearchLimitLayer.Split(",");
                for (int k = 0; k < sParamsSearchLimitLayer.Length; k++)
                    sParamsSearchLimitLayer[k] = sParamsSearchLimitLayer[k].Trim(' ');
            }

            long useSearchLimits;
            try
            {
                useSearchLimits = paramsLong.Value("UseSearchLimits");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                useSearchLimits = UseSearchLimitsDefault;
            }
            long vTreatInsertionAsLane;
            try
            {
                vTreatInsertionAsLane = paramsLong.Value("TreatInsertionAsLane");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                vTreatInsertionAsLane = TreatInsertionAsLaneDefault;
                ProjectData.ClearProjectError();
            }
            bool bUseSearchLimits;
            // Any non-zero stored value switches search limits on, not only 1.
            if (useSearchLimits == 0L)
            {
                bUseSearchLimits = false;
            }
            else
            {
                bUseSearchLimits = true;
            }

            string sOuterStructureLayer;
            try
            {
                sOuterStructureLayer = paramsString.Value("OuterStructureLayer");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                sOuterStructureLayer = ExistPavementLayerDefault;
            }

            string[] ExistingPavementObject;
            ExistingPavementObject = new string[0];

            // "none" in any letter case, or an empty value, leaves the pavement layer array empty.
            if (sOuterStructureLayer.Length > 0 && sOuterStructureLayer.ToLower() != "none")
            {
                ExistingPavementObject = sOuterStructureLayer.Split(",");
            }

            string sLaneLineLayer;

            try
            {
                sLaneLineLayer = paramsString.Value("LaneLineLayer");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                sLaneLineLayer = LaneLineLayerDefault;
            }

            string[] LaneLineObject;
            LaneLineObject = new string[0];

            // The same "none" rule applies to the lane-line layers.
            if (sLaneLineLayer.Length > 0 && sLaneLineLayer.ToLower() != "none")
            {
                LaneLineObject = sLaneLineLayer.Split(",");
            }

            string sSearchEntities;
            try
            {
                sSearchEntities = paramsString.Value("SearchEntities");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                sSearchEntities = SearchEntitiesDefault;
            }

            var SearchLayerArr = new string[0];

            // "none" or an empty value passes an empty entity-type list to every scan.
            if (sSearchEntities.Length > 0 && sSearchEntities.ToLower() != "none")
            {
                SearchLayerArr = sSearchEntities.Split(",");
            }

            // In Layout mode no target or drawing entity is read. A flat link from offset 5 to
            // offset -5 at elevation 0 gives the subassembly visible geometry.
            if (corridorState.Mode == CorridorMode.Layout)
            {
                points.Add(5.0, 0.0, "");
                points.Add(-5.0, 0.0, "");
                links.Add(points[0], points[1], "");
            }
            else
            {
                ObjectId dTargetSurfaceID;
                try
                {
                    // Without a readable surface target, no slope can be sampled. The error is
                    // recorded and the method returns, so this station adds no row and cannot
                    // trigger the report.
                    dTargetSurfaceID = paramsSurface.Value("TargetSurface");
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordError(corridorState,
                        CorridorError.LogicalNameNotFound,
                        "TargetSurface",
                        "CydaTro");
                    ProjectData.ClearProjectError();
                    return;
                }

                ObjectId dOriginAlignmentID = default;
                var iOrigin = new PointInMem();
                // Fills in the baseline alignment id and the insertion point. iOrigin.Elevation
                // later becomes the reference elevation that surface samples are measured from.
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, ref dOriginAlignmentID, ref iOrigin);
                var align = (Alignment)transactionManager.GetObject(dOriginAlignmentID, OpenMode.ForRead, false, true);
                // No layers are excluded from any scan in this method.
                var excludeLayers = new string[0];
                double foundDistance = 0.0;
                string sScanText;

                if (bUseSearchLimits && sParamsSearchLimitLayer.Length > 0 && sParamsSearchLimitLayer[0] != "")
                {
                    var searchLimitObjs = new ObjectIdCollection();
                    var searchLimitPts = new Point3dCollection();

                    // left side search limit
                    sScanText = "";
                    // Scans only the left side, because the right distance is 0, for entities on
                    // the search-limit layers.
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.Scan(align, corridorState.CurrentStation, leftSearch, 0.0,
                        sParamsSearchLimitLayer, SearchLayerArr, excludeLayers, ref searchLimitPts, ref searchLimitObjs,
                        targetXrefs != 0, ref sScanText);
                    if (searchLimitPts != null && searchLimitPts.Count > 0)
                    {
                        sScanText = "left";
                        // The direction text selects the left rule. For example, limits at offsets
                        // -75 and -40 give -40, the nearest one on the left, so leftSearch becomes
                        // 40. If none qualifies, the width stays unchanged.
                        if (findClosestPoint(corridorState, ref dOriginAlignmentID, searchLimitPts, leftSearch,
                                ref foundDistance, ref sScanText, true))
                            leftSearch = Math.Abs(foundDistance);
                    }

                    // right side search limit
                    sScanText = "";
                    // Scans only the right side, because the left distance is 0. The same point
                    // and id collections are passed again by ref.
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.Scan(align, corridorState.CurrentStation, 0.0, rightSearch,
                        sParamsSearchLimitLayer, SearchLayerArr, excludeLayers, ref searchLimitPts, ref searchLimitObjs,
                        targetXrefs != 0, ref sScanText);
                    if (searchLimitPts != null && searchLimitPts.Count > 0)
                    {
                        sScanText = "right";
                        // The smallest non-negative offset wins. For example, limits at 30 and 60
                        // make rightSearch 30.
                        if (findClosestPoint(corridorState, ref dOriginAlignmentID, searchLimitPts, rightSearch,
                                ref foundDistance, ref sScanText, true))
                            rightSearch = foundDistance;
                    }
                }

                var ExistingPaveObjs = new ObjectIdCollection();
                var ExistingPavePts = new Point3dCollection();
                sScanText = "";
                // Collects pavement-edge points across the whole, possibly narrowed, section.
                // CalculateLaneSlopeReport later reads them as pairs: left edge, then right edge
                // of each pavement structure.
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.Scan(align, corridorState.CurrentStation, leftSearch, rightSearch,
                    ExistingPavementObject, SearchLayerArr, excludeLayers, ref ExistingPavePts, ref ExistingPaveObjs,
                    targetXrefs != 0, ref sScanText);

                var LaneLineObjs = new ObjectIdCollection();
                var LaneLinePts = new Point3dCollection();
                sScanText = "";
                // Collects lane-line points over the same width. They become interior break points
                // of the pavement structure they fall inside.
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.Scan(align, corridorState.CurrentStation, leftSearch, rightSearch,
                    LaneLineObject, SearchLayerArr, excludeLayers, ref LaneLinePts, ref LaneLineObjs,
                    targetXrefs != 0, ref sScanText);

                // A baseline point is added as an extra break point. In mode 2 it splits a
                // pavement structure at the alignment even where no lane line is drawn. In mode 1
                // it adds one to the edge count that the pairing check below sees.
                if (vTreatInsertionAsLane == 1L | vTreatInsertionAsLane == 2L)
                {
                    double insertOffset = 0.0;
                    int insertIndex = 0;
                    double insertStation;
                    double insertX = 0.0;
                    double insertY = 0.0;

                    if (vTreatInsertionAsLane == 1L)
                    {
                        // insertIndex counts the leading points whose offset from the alignment is
                        // not positive, so the baseline point goes in just before the first point
                        // to its right. For example, offsets -12, -3, 4, 15 give index 2. If no
                        // point lies to the right, the point is appended at the end.
                        foreach (Point3d currentItem in ExistingPavePts)
                        {
                            insertStation = corridorState.CurrentStation;
                            align.StationOffset(currentItem.X, currentItem.Y, 0.0, ref insertStation, ref insertOffset);
                            if (insertOffset > 0.0)
                            {
                                break;
                            }

                            insertIndex = checked(insertIndex + 1);
                        }

                        // Computes the plan position of offset 0 at the current station. The
                        // point's Z is set to 0.
                        align.PointLocation(corridorState.CurrentStation, 0.0, ref insertX, ref insertY);
                        var point3d = new Point3d(insertX, insertY, 0.0);
                        ExistingPavePts.Insert(insertIndex, point3d);
                        // The alignment id is inserted at the same index so that the id collection
                        // stays parallel to the point collection.
                        ExistingPaveObjs.Insert(insertIndex, align.ObjectId);
                    }
                    else
                    {
                        foreach (Point3d currentItem in LaneLinePts)
                        {
                            insertStation = corridorState.CurrentStation;
                            align.StationOffset(currentItem.X, currentItem.Y, 0.0, ref insertStation, ref insertOffset);
                            if (insertOffset > 0.0)
                            {
                                break;
                            }

                            insertIndex = checked(insertIndex + 1);
                        }

                        align.PointLocation(corridorState.CurrentStation, 0.0, ref insertX, ref insertY);
                        var point3d = new Point3d(insertX, insertY, 0.0);
                        LaneLinePts.Insert(insertIndex, point3d);
                        LaneLineObjs.Insert(insertIndex, align.ObjectId);
                    }
                }

                if (ExistingPaveObjs != null)
                {
                    // Edges are consumed two at a time, so an odd count, or no edge at all,
                    // records a warning and this station adds no row.
                    if (ExistingPaveObjs.Count % 2 != 0 | ExistingPaveObjs.Count <= 0)
                    {
                        string message = "Odd number of lane edges detected ("
                                         + ExistingPaveObjs.Count
                                         + "), ";
                        corridorState.RecordError(0, CorridorErrorLevel.Warning, message, "Existing Lane Slope", true);
                    }
                    else
                    {
                        // Passes the origin elevation so that surface samples are taken relative
                        // to the insertion point.
                        CalculateLaneSlopeReport(corridorState, dOriginAlignmentID, dTargetSurfaceID, ExistingPaveObjs,
                            ExistingPavePts, LaneLineObjs, LaneLinePts, vDrawLinks, pavementToLaneLineTolerance, iOrigin.Elevation,
                            vLinkCode, vRoundingDecimalPoints);
                    }
                }

                // Only the station that matches the region end within 1E-10 writes the report.
                // That report contains every row the shared collection holds at that moment.
                if (Math.Abs(corridorState.CurrentStation - corridorState.CurrentRegionEndStation) < 1E-10)
                {
                    OutputSlopeReport(corridorState, align, vGeometryLogFilename);
                }
            }
        }

        /// <summary>
        /// Takes the pavement edges as pairs (0-1, 2-3, ...) and builds each structure's break
        /// points from its edges and the lane lines strictly inside it. It samples the surface at
        /// every break point, and appends one slope per segment to a row that begins with the
        /// station. For two structures the row might read "&lt;station&gt;,-0.02,-0.02,", with a
        /// trailing comma.
        /// </summary>
        private void CalculateLaneSlopeReport(
            CorridorState corridorState,
            ObjectId oAlignmentId,
            ObjectId oTargetSurfaceId,
            ObjectIdCollection ExistingPaveObjs,
            Point3dCollection ExistingPavePts,
            ObjectIdCollection LaneLineObjs,
            Point3dCollection LaneLinePts,
            int vDrawLinks,
            double pavementToLaneLineTolerance,
            double originElevation,
            string LinkCode,
            long vRoundingDecimalPoints)
        {
            string listRow = "";

            double currentStation = corridorState.CurrentStation;
            // Each row starts with the station, formatted to 2 decimals by the shared converter,
            // followed by a comma.
            listRow = listRow + PELTELINSubAssemblyUtilities.FDOTSAUtilities.ConvertStationValueToString(ref currentStation, 2) + ",";
            TransactionManager transactionManager = HostApplicationServices.WorkingDatabase.TransactionManager;
            Alignment align;
            using (Transaction transaction = transactionManager.StartTransaction())
            {
                align = (Alignment)transaction.GetObject(oAlignmentId, OpenMode.ForRead, false, true);
            }
            var oFilteredLaneLines = new ObjectIdCollection();
            var pCorridorPoints = corridorState.Points;
            var pCorridorLinks = corridorState.Links;
            double station = 0.0;
            double offset = 0.0;
            double elevation = 0.0;

            try
            {
                int lastPaveIndex = checked(ExistingPaveObjs.Count - 1);
                // Steps by 2 because items i and i+1 describe one structure. DrawImplement has
                // already rejected an odd count.
                for (int i = 0; i <= lastPaveIndex; i = checked(i + 2))
                {
                    var pFilteredLaneLinePts = new Point3dCollection();
                    var ExistingPavementPoints = new Point3dCollection();
                    // A failure at any stage below shows a message box and processing goes on with
                    // whatever has been collected, so a row can hold fewer slopes than there are
                    // segments.
                    try
                    {
                        ExistingPavementPoints.Add(ExistingPavePts[i]);
                        ExistingPavementPoints.Add(ExistingPavePts[checked(i + 1)]);
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Interaction.MsgBox(ex.Message);
                        ProjectData.ClearProjectError();
                    }

                    try
                    {
                        foreach (Point3d item in LaneLinePts)
                        {
                            // A tolerance of 0 keeps lane lines strictly between the two edge
                            // offsets. A lane line lying exactly on an edge is left out, and the
                            // edge point stands for it.
                            if (pointInsidePavementStructure(corridorState, ref align, item, ExistingPavementPoints, 0.0))
                            {
                                pFilteredLaneLinePts.Add(item);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Interaction.MsgBox(ex.Message);
                        ProjectData.ClearProjectError();
                    }

                    var pTrimmedLaneLinePts = new Point3dCollection();
                    try
                    {
                        // With no lane line inside, the structure is measured as a single segment
                        // from edge to edge.
                        if (pFilteredLaneLinePts.Count <= 0)
                        {
                            pTrimmedLaneLinePts.Add(ExistingPavementPoints[0]);
                            pTrimmedLaneLinePts.Add(ExistingPavementPoints[1]);
                        }
                        else
                        {
                            // A pavement edge is kept as a break point only when it is farther
                            // than the tolerance from the nearest lane line, so an edge with a
                            // lane line painted on it is not counted twice. Both lie on the section
                            // line, so their distance is the across-road distance.
                            if (ExistingPavementPoints[0].DistanceTo(pFilteredLaneLinePts[0]) > pavementToLaneLineTolerance)
                                pTrimmedLaneLinePts.Add(ExistingPavementPoints[0]);

                            foreach (Point3d item2 in pFilteredLaneLinePts)
                            {
                                pTrimmedLaneLinePts.Add(item2);
                            }

                            // For example, take edges at -12 and 0, lane lines at -11.5 and -6,
                            // and a tolerance of 1. The left edge is 0.5 from -11.5 and is
                            // dropped, while the right edge is 6 from -6 and is kept, giving break
                            // points -11.5, -6 and 0.
                            if (ExistingPavementPoints[1].DistanceTo(
                                         pFilteredLaneLinePts[checked(pFilteredLaneLinePts.Count - 1)]) >
                                pavementToLaneLineTolerance)
                                pTrimmedLaneLinePts.Add(ExistingPavementPoints[1]);
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Interaction.MsgBox(ex.Message);
                        ProjectData.ClearProjectError();
                    }

                    try
                    {
                        // Count - 2 is the start of the last segment. With fewer than two break
                        // points the loop does not run and this structure adds no slope.
                        int lastSegmentIndex = checked(pTrimmedLaneLinePts.Count - 2);
                        for (int j = 0; j <= lastSegmentIndex; j = checked(j + 1))
                        {
                            // Converts the segment's start point to station and offset, then
                            // samples the target surface there.
                            align.StationOffset(pTrimmedLaneLinePts[j].X, pTrimmedLaneLinePts[j].Y, ref station, ref offset);
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(
                                oTargetSurfaceId,
                                oAlignmentId,
                                station,
                                offset,
                                ref elevation);
                            // Subtracting the origin elevation places the drawn points relative to
                            // the insertion point. The subtraction cancels out of the slope,
                            // because both ends lose the same amount.
                            elevation -= originElevation;
                            var currOffsetInLane = offset;
                            var currLaneElev = elevation;
                            Autodesk.Civil.DatabaseServices.Point corridorPoint = null;
                            if (vDrawLinks != 0L)
                            {
                                // corridorPoint stays null when links are off. It is read only in
                                // the matching branch below, which then links it to the segment's
                                // end point.
                                corridorPoint = pCorridorPoints.Add(offset, elevation, "");
                            }

                            align.StationOffset(pTrimmedLaneLinePts[checked(j + 1)].X, pTrimmedLaneLinePts[checked(j + 1)].Y,
                                ref station, ref offset);
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(
                                oTargetSurfaceId,
                                oAlignmentId,
                                station,
                                offset,
                                ref elevation);
                            elevation -= originElevation;
                            var nextOffsetInLane = offset;
                            var nextLaneElev = elevation;
                            if (vDrawLinks != 0L)
                            {
                                var corridorPoint2 = pCorridorPoints.Add(offset, elevation, "");
                                // Each segment gets its own pair of points, so adjacent segments
                                // draw separate points at their shared break point.
                                pCorridorLinks.Add(corridorPoint, corridorPoint2, LinkCode);
                            }

                            // The slope is rise over run across the road.
                            double slope = (nextLaneElev - currLaneElev) / (nextOffsetInLane - currOffsetInLane);
                            // The sign is flipped for segments left of the baseline, so that a
                            // surface falling away from the centre reads negative on both sides.
                            // Edges at -12 and 0 with elevations -0.24 and 0 give 0.24 / 12 =
                            // 0.02, which becomes -0.02. The mirror segment from 0 to 12, falling
                            // to -0.24, gives -0.02 directly.
                            if (currOffsetInLane < 0.0 && nextOffsetInLane <= 0.0)
                            {
                                slope *= -1;
                            }

                            int decimals = checked((int)vRoundingDecimalPoints);
                            // Math.Round rounds exact midpoints to the even digit. For example,
                            // with 2 decimals 0.0249 becomes 0.02.
                            slope = Math.Round(slope, decimals);
                            // Written with a point and without an exponent (1E-05), whatever the culture.
                            listRow += FormatDecimalString(slope.ToString("0.###############", CultureInfo.InvariantCulture),
                                           checked((int)vRoundingDecimalPoints)) +
                                       ",";
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Interaction.MsgBox(ex.Message);
                        ProjectData.ClearProjectError();
                    }
                }

                // The key is the station converted to text by the VB runtime. Each draw that
                // reaches this line adds one row.
                oParamsStringGlobal.Add(Conversions.ToString(corridorState.CurrentStation), listRow);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox(ex.Message);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Pads a whole number n to "n.00…" with the requested decimals; a value containing a dot is
        /// returned split-and-rejoined, so it keeps the digits Math.Round left and is not padded.
        /// </summary>
        private string FormatDecimalString(string inputString, int numberDecimalPlaces)
        {
            if (!inputString.Contains("."))
            {
                string wholeNum = inputString;
                string decimalsStr = string.Empty.PadRight(numberDecimalPlaces, '0');
                return wholeNum + "." + decimalsStr;
            }

            // Split at "." that represents a floating point number
            var tokensArray =
                inputString.Split(".");
            string wholeNumber = tokensArray[0];
            string decimalStr = tokensArray[1];

            return wholeNumber + "." + decimalStr;
        }

        //  Output slope report file
        //  writes the rows collected in "oParamsStringGlobal" to the report file
        //  line-by-line.
        private void OutputSlopeReport(CorridorState corrState, Alignment align, string fileName)
        {
            // get the folder of the current drawing
            string inputCadFile = ApplicationServices.Application.DocumentManager.MdiActiveDocument.Name;
            // FileInfo on the active document's name supplies the folder that ".\" in the template
            // resolves to.
            var inputfile = new FileInfo(inputCadFile);
            string dwgPath = inputfile.DirectoryName;

            string postfix = "-";
            // Station region in log
            double stationDigits = Math.Round(corrState.CurrentRegionStartStation, 2);
            var strStationRange = postfix + stationDigits;
            stationDigits = Math.Round(corrState.CurrentRegionEndStation, 2);
            strStationRange += "-" + stationDigits;
            string folder = dwgPath + "\\"; //folder where the drawing resides

            // Inserting the range into the name gives each corridor region its own report file.
            fileName = fileName.Replace(".csv", strStationRange + ".csv");

            // a leading ".\" in the file name is replaced with the folder of the drawing
            // containing the corridor
            if (fileName.Contains(".\\"))
                fileName = fileName.Replace(".\\", folder);

            // check to see if fileName contains "@corr" and replace it with the name of the corridor
            if (fileName.ToLower().Contains("@corr"))
                fileName = fileName.Replace("@corr", corrState.CurrentCorridorName);

            // check to see if @sa has been included - this would be replaced by the name of the subassembly
            // if this tag is included in the logfilename.
            if (fileName.ToLower().Contains("@sa_"))
                fileName = fileName.Replace("@sa", GetType().Name);

            FileInfo fileinfo;
            try
            {
                //create variable of type FileInfo that uses fileName
                fileinfo = new FileInfo(fileName);
            }
            catch (Exception ex)
            {
                // FileInfo throws for a path it cannot accept. The error is recorded on the
                // corridor and no report is written.
                ProjectData.SetProjectError(ex);
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordError(corrState,
                    CorridorError.ParameterNotFound,
                    " Geometry log filename not legal : " + fileName + " : " + ex.Message,
                    "CydaTro");

                ProjectData.ClearProjectError();
                return;
            }

            //  Now ensure that the directory exists before writing to the log file
            folder = fileinfo.DirectoryName;
            // In the default template the corridor name is a subfolder, so that folder is created
            // when it does not exist yet.
            var dirinfo = new DirectoryInfo(folder);
            if (!dirinfo.Exists)
            {
                try
                {
                    Directory.CreateDirectory(folder);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordError(corrState,
                        CorridorError.ParameterNotFound,
                        " Unable to create Geometry output folder " + folder + ": " + ex.Message,
                        "FenteRen");

                    ProjectData.ClearProjectError();
                    return;
                }
            }

            // Opens the current assembly only to read its name. The transaction is disposed in the
            // finally block, even if the read fails.
            Transaction myTransaction = ApplicationServices.Application.DocumentManager.MdiActiveDocument.TransactionManager
                .StartTransaction();
            Autodesk.Civil.DatabaseServices.Assembly oCurrentAssembly;
            string sAssemblyName;
            try
            {
                oCurrentAssembly = (Autodesk.Civil.DatabaseServices.Assembly)myTransaction.GetObject(
                    corrState.CurrentAssemblyId,
                    OpenMode.ForRead);
                sAssemblyName = oCurrentAssembly.Name;
            }
            finally
            {
                if (myTransaction != null)
                    myTransaction.Dispose();
            }

            // This StreamWriter constructor overwrites an existing file, so redrawing the same
            // region replaces its earlier report rather than appending to it.
            var streamOut = new StreamWriter(fileName);
            // The header has four lines: corridor name, baseline alignment name, station range,
            // and a blank line.
            streamOut.WriteLine("Corridor Name: " + corrState.CurrentCorridorName);
            streamOut.WriteLine("Baseline Alignment: " + align.Name);
            stationDigits = corrState.CurrentRegionStartStation;
            string text = "Station Range: " + PELTELINSubAssemblyUtilities.FDOTSAUtilities.ConvertStationValueToString(ref stationDigits, 2);
            stationDigits = corrState.CurrentRegionEndStation;
            streamOut.WriteLine(text + " to " + PELTELINSubAssemblyUtilities.FDOTSAUtilities.ConvertStationValueToString(ref stationDigits, 2));
            streamOut.WriteLine(" ");

            checked
            {
                // Writes the rows one per line in the collection's index order, then closes the
                // writer before the file is opened below.
                int lastRowIndex = oParamsStringGlobal.Count - 1;
                for (int j = 0; j <= lastRowIndex; j++)
                    streamOut.WriteLine(oParamsStringGlobal[j].Value);
                streamOut.Close();
            }

            //  Finally open the output file, if it is a .csv: a report named otherwise is written, not started
            if (Path.GetExtension(fileName).ToLower() != ".csv") return;
            var startInfo = new ProcessStartInfo();
            startInfo.FileName = fileName;
            startInfo.UseShellExecute = true;
            // UseShellExecute hands the file to whatever program the system associates with .csv
            // files.
            Process.Start(startInfo);
        }

        /// <summary>
        /// Returns true when currPt's offset lies strictly inside any edge pair of Pts, read as
        /// (0,1), (2,3), ..., and farther than the tolerance from both edges of that pair. With
        /// edges at -12 and 0 and a tolerance of 0, a point at -6 is inside but one at -12 is not.
        /// With a tolerance of 1, -11.5 is not inside either.
        /// </summary>
        public bool pointInsidePavementStructure(CorridorState corridorstate, ref Alignment align,
            Point3d currPt, Point3dCollection Pts, double pavementToLaneLineTolerance)
        {
            var workingDatabase = HostApplicationServices.WorkingDatabase;
            double offset = 0.0;
            double station;

            var tmDatabase = workingDatabase.TransactionManager;
            using (var tr = tmDatabase.StartTransaction())
            {
                // StationOffset writes to station by ref, so station is reset to the current
                // station before each call.
                station = corridorstate.CurrentStation;
                align.StationOffset(currPt.X, currPt.Y, 0.0, ref station, ref offset);
                checked
                {
                    int lastEdgeIndex = Pts.Count - 1;
                    double leftEdgeOffset = 0.0;
                    double rightEdgeOffset = 0.0;
                    for (int i = 0; i <= lastEdgeIndex; i += 2)
                    {
                        station = corridorstate.CurrentStation;
                        align.StationOffset(Pts[i].X, Pts[i].Y, 0.0, ref station, ref leftEdgeOffset);
                        station = corridorstate.CurrentStation;
                        align.StationOffset(Pts[checked(i + 1)].X, Pts[checked(i + 1)].Y, 0.0, ref station, ref rightEdgeOffset);
                        // The first pair that contains the point decides the result, and later
                        // pairs are not checked.
                        if (offset > leftEdgeOffset & offset < rightEdgeOffset &&
                            Math.Abs(offset - leftEdgeOffset) > pavementToLaneLineTolerance &&
                            Math.Abs(offset - rightEdgeOffset) > pavementToLaneLineTolerance)
                            return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// For "left" returns the non-positive offset nearest the baseline, for "right" the smallest
        /// non-negative one, otherwise the point nearest the baseline. foundDistance is left at
        /// 999999999999999.0 when nothing qualifies, and the return value then is false.
        /// </summary>
        public bool findClosestPoint(CorridorState corridorstate, ref ObjectId oAlignmentId, Point3dCollection pts,
            double searchDistance, ref double foundDistance, ref string direction, bool allowDuplicatePt = true)
        {
            bool found = false;
            // Sentinel larger than any expected offset. Any non-positive offset beats it under the
            // "left" rule, and any non-negative offset under the "right" rule.
            double smallest = 999999999999999.0;
            int index = 0;
            double offset = 0.0;
            double station;

            var workingDatabase = HostApplicationServices.WorkingDatabase;
            var tr = workingDatabase.TransactionManager;
            using (var t = tr.StartTransaction())
            {
                var align = (Alignment)t.GetObject(oAlignmentId, OpenMode.ForRead, false, true);
                foreach (Point3d pointIntersectInMem in pts)
                {
                    station = corridorstate.CurrentStation;
                    align.StationOffset(pointIntersectInMem.X, pointIntersectInMem.Y, 0.0, ref station, ref offset);
                    // For example, "left" with offsets -75, -40 and 10 ignores 10 and keeps -40.
                    if (direction.ToLower() == "left")
                    {
                        if (Math.Abs(offset) < Math.Abs(smallest) & offset <= 0.0)
                        {
                            smallest = offset;
                            found = true;
                        }

                        continue;
                    }

                    if (direction.ToLower() == "right")
                    {
                        // For example, "right" with offsets -5, 60 and 30 ignores -5 and keeps 30.
                        if (offset < smallest & offset >= 0.0)
                        {
                            smallest = offset;
                            found = true;
                        }

                        continue;
                    }

                    double distance = Math.Abs(offset);
                    if (distance < smallest)
                    {
                        smallest = offset;
                        found = true;
                    }
                }
            }

            // Copied out even when nothing qualified, so callers check the return value before
            // using it.
            foundDistance = smallest;
            return found;
        }

        /// <summary>
        /// Walks pts in collection order and stops at the first point that is not nearer than the
        /// best distance so far. The last nearer point is returned if its distance is at least
        /// searchDistanceMinimum and below searchDistance. For example, distances 9, 5, 3, 4, 1
        /// stop at 4 and return the point at distance 3, with foundIndex 2, not the later point at
        /// distance 1.
        /// </summary>
        public bool connectorFound(Point3d pt, Point3dCollection pts, double searchDistance,
            double searchDistanceMinimum, ref Point3d connectorPt, ref int foundIndex, bool allowDuplicatePt = true)
        {
            bool found = false;
            double smallest = 999999999999999.0;
            int index = 0;
            // Z is dropped from both points so that only the plan distance counts.
            var currentPoint = new Point3d(pt.X, pt.Y, 0.0);

            foreach (Point3d point3d in pts)
            {
                var point3dZ0 = new Point3d(point3d.X, point3d.Y, 0.0);
                double currentDistance = Math.Abs(point3dZ0.DistanceTo(currentPoint));
                if (currentDistance < smallest)
                {
                    if (point3d.X == pt.X)
                    {
                        if (allowDuplicatePt)
                            smallest = currentDistance;
                    }
                    else
                    {
                        smallest = currentDistance;
                    }

                    // index counts the nearer points seen so far, including a same-X point whose
                    // distance was not taken.
                    index = checked(index + 1);
                }
                else
                    break;
            }

            bool result;
            if (smallest < searchDistance && smallest >= searchDistanceMinimum)
            {
                // index - 1 is the position of the last nearer point counted during the walk.
                connectorPt = pts[checked(index - 1)];
                foundIndex = checked(index - 1);
                result = true;
            }
            else
            {
                result = false;
            }

            return result;
        }
    }
