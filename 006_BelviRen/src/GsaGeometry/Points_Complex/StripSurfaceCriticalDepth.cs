/*
 * GetGeometry places a start and end point on a target surface, joins them with a main link,
 * shifts the surface profile between them by a delta elevation, and turns each stretch of that
 * profile into a shape coded cut or fill. Stretches break where the surface lies beyond a critical
 * depth from reference links of lower GeometryId, where it is not above an optional rock surface,
 * or inside a window between two exclusion targets. Parameters are strings resolved through the
 * runtime utilities on every call, and Origin is refreshed before anything reads it. Private
 * helpers compute the boundary points, and the id and label methods manage the start point and
 * link beside the inherited end point.
 */
using fastJSON;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Xml.Linq;
using BelviRen.Enumerations;
using SybeTraAppUtils.Conversion;
using BelviRen;
using BelviRen.Utilities;
using BelviRen.GsaGeometry.Links;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.ErrorHandling.GseInformation;

namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>
    /// Geometry element that owns two points (StartPointId plus the inherited PointId, which acts
    /// as the end point), one main link (LinkId) and any number of generated cut/fill shapes with
    /// their id -1 links and midpoints. AllowAddLink returns false and IsGetGeometryImplemented
    /// returns true.
    /// </summary>
    [Serializable()]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometrySubcategory("Surface")]
    [GeometryTypeCode(GeometryTypeCodeEnum.StripSurfaceCriticalDepth)]
    public class StripSurfaceCriticalDepth : PointGeometryBase, IRequiresSetDefaultValuesInEditor
    {
        // members
        protected Boolean OriginExists = false;
        /// <summary>
        /// Reference point resolved from RefPoint at the top of GetGeometry, with OriginExists
        /// receiving that lookup's existence flag. Both output points start at this location, and
        /// in Intellisection mode an extension link is drawn from it to the start point.
        /// </summary>
        protected ISaPointBase Origin;

        // public methods
        public StripSurfaceCriticalDepth()
        {
            // Defaults are strings because every parameter is resolved at runtime through
            // GetParamValue. Ids of -1 are placeholders until SetMyPointIds and SetMyLinkIds
            // assign numbers. The cut and fill link code defaults differ, which matters because a
            // run is split at a surface crossing only when the resolved cut and fill link codes
            // are different.
            DeltaOffset = "1.0";
            LinkId = "-1";
            LinkCodes = String.Empty;
            DeltaElevation = "-1.0";
            OffsetLimitTarget = String.Empty;
            TargetSurface = String.Empty;
            StartPointId = "-1";
            StartPointCodes = String.Empty;
            ReferenceLinkCodes = String.Empty;
            ReferenceLinkIds = String.Empty;
            CriticalDepth = "2.0";
            RockSubSurfaceSurface = String.Empty;
            ExcludeTarget1 = String.Empty;
            ExcludeTarget2 = String.Empty;
            CutShapeCodes = "STRIPCUT";
            FillShapeCodes = "STRIPFILL";
            CutLinkCodes = "STRIPCUT";
            FillLinkCodes = "STRIPFILL";
        }

        /// <summary>
        /// Replaces the constructor's DeltaOffset and DeltaElevation with the application settings
        /// values, converted to strings so they go through the same runtime resolution as typed
        /// values; every other parameter keeps its constructor default.
        /// </summary>
        public void SetDefaultValues()
        {
            DeltaOffset = Properties.Settings.Default.DefaultDeltaOffset.ToString();
            DeltaElevation = Properties.Settings.Default.DefaultStripSurfaceDeltaElevation.ToString();
        }

        // public poperties
        [Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public String TargetSurface { get; set; }

        /// <summary>
        /// Optional. When blank the rock test in GetGeometry is off; when set, profile points that
        /// are not above this surface, or every point if the surface returns none, are left out of
        /// the strips.
        /// </summary>
        [Param("Rock SubSurface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public String RockSubSurfaceSurface { get; set; }

        /// <summary>
        /// Reference links are selected by these codes and by ReferenceLinkIds together; the two
        /// result sets are concatenated, so a link matched by both appears twice in the reference
        /// polyline.
        /// </summary>
        [Param("Reference Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
        public String ReferenceLinkCodes { get; set; }

        /// <summary>
        /// Comma-separated link ids; entries that do not parse become -1 in GetIdFromString and are
        /// dropped with negative ids by the id &gt;= 0 filter in GetGeometry.
        /// </summary>
        [Param("Reference Link Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
        public String ReferenceLinkIds { get; set; }

        /// <summary>
        /// Must parse as an integer because GetGeometry calls int.Parse on it. SetMyPointIds gives
        /// it the seed and hands seed + 1 to the base class.
        /// </summary>
        [Param("Start Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public String StartPointId { get; set; }

        [Param("Start Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public String StartPointCodes { get; set; }

        /// <summary>
        /// Horizontal distance from the origin to the end point, multiplied by the side factor.
        /// Outside Intellisection mode it is used only when OffsetLimitTarget does not resolve to a
        /// number.
        /// </summary>
        [Param("Delta Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public String DeltaOffset { get; set; }

        [Param("Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public String LinkId { get; set; }

        [Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public String LinkCodes { get; set; }

        [Param("Cut Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public String CutShapeCodes { get; set; }

        [Param("Fill Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public String FillShapeCodes { get; set; }

        [Param("CutLink Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public String CutLinkCodes { get; set; }

        [Param("Fill Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public String FillLinkCodes { get; set; }

        /// <summary>
        /// When this resolves to a number, it replaces the delta offset result as the end point's
        /// offset, after being multiplied by the side factor.
        /// </summary>
        [Param("Offset Limit Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public String OffsetLimitTarget { get; set; }

        /// <summary>
        /// ExcludeTarget1 and ExcludeTarget2 form a window only when both are set and both resolve
        /// to numbers; profile points strictly inside that window are left out of the strips.
        /// </summary>
        [Param("Exclusion Limit Target 1 Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public String ExcludeTarget1 { get; set; }

        [Param("Exclusion Limit Target 2 Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public String ExcludeTarget2 { get; set; }

        /// <summary>
        /// Vertical shift applied to every strip point once the runs are built, and to both points
        /// in Intellisection mode; the constructor uses -1.0.
        /// </summary>
        [Param("Delta Elevation", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public String DeltaElevation { get; set; }

        /// <summary>
        /// Resolved and parsed in GetGeometry; a profile point is excluded when
        /// DeltaElevToLineString from it to the reference polyline is strictly greater than this
        /// value.
        /// </summary>
        [Param("Critical Depth", ParamAttribute.ParamTypeEnum.Distance, false, Category = "Geometry")]
        public String CriticalDepth { get; set; }

        /// <summary>
        /// Relabels the inherited PointCodes and PointId as the end point's, because StartPointId
        /// and StartPointCodes describe the other end; any other property name falls through to the
        /// base implementation.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            Boolean ret = false;

            if (propertyName == "PointCodes")
            {
                NewDisplayName = "End Point Codes";
                ret = true;
            }
            else if (propertyName == "PointId")
            {
                NewDisplayName = "End Point Id";
                ret = true;
            }
            else
            {
                ret = base.GetPropertyDisplayNameOverride(propertyName, out NewDisplayName);
            }

            return ret;
        }

        /// <summary>
        /// Collects this class's checks first and appends the base class's errors after them. The
        /// Trim calls need TargetSurface to be non-null; the constructor initialises it to an empty
        /// string.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> Results = new List<string>();
            IEnumerable<string> baseErrors = base.FindErrors();

            if (TargetSurface.Trim() == String.Empty)
            {
                Results.Add(Properties.Resources.RequiredTargetSurfaceNotSpecified);
            }

            // ToUpper makes the match case-insensitive, so a target surface name carrying the
            // \\MOD[ modifier in any letter case is reported with TargetSurfaceNoModifier.
            if (TargetSurface.Trim().ToUpper().Contains("\\\\MOD["))
            {
                Results.Add(Properties.Resources.TargetSurfaceNoModifier);
            }

            // The null and count checks let a base implementation that returns null or nothing
            // leave the list unchanged.
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                Results.AddRange(baseErrors);
            }

            return Results;
        }

        public override bool AllowAddLink()
        {
            return false;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.StripSurfaceCriticalDepth;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Builds the outputs in three stages: it positions the start and end points and the main
        /// link, gathers the reference polyline and the target surface profile, then cuts the
        /// profile into runs and turns each run into cut or fill shapes. Returns false only when
        /// the target surface has no elevation at one of the ends. Without an existing origin
        /// outside Intellisection mode it returns true with the two points and the main link but no
        /// shapes. RefPoint, StartPointId, PointId and LinkId must parse as integers.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            Boolean missingTarget = false;

            // Must run first: Origin and OriginExists are read by the positioning loop below and
            // by the Intellisection extension link.
            Origin = SaRtUtils.GetRefPoint()(RefPoint, out OriginExists);

            List<ISaPointBase> results = new List<ISaPointBase>();
            List<ISaLinkBase> linkResults = new List<ISaLinkBase>();
            List<ISaShapeBase> shapeResults = new List<ISaShapeBase>();

            SaPointBase startPoint = new SaPointBase();
            // Codes are passed through GetParamValue with the parent subassembly, the current
            // point, RefPoint and the side factor before being stored on the point.
            startPoint.Codes = SaRtUtils.GetParamValue()(StartPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
            startPoint.Id = int.Parse(StartPointId);

            SaPointBase endPoint = new SaPointBase();
            endPoint.Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
            endPoint.Id = int.Parse(PointId);

            results.Add(startPoint);
            results.Add(endPoint);

            // Both points start at the origin's position and take its existence flag; every later
            // step moves them from there.
            foreach (SaPointBase p in results)
            {
                p.GeometryId = GeometryId;
                p.SetGeom(this);
                p.Exists = OriginExists;
                p.FromPoint(Origin.ToPoint());
            }

            {
                // Main link from start to end. Its ends are the same objects as startPoint and
                // endPoint, so later moves of those points also move the link ends, and link.P0/P1
                // offsets are what the surface queries read.
                SaLinkBase link = new SaLinkBase();
                link.P0 = startPoint;
                link.P1 = endPoint;
                link.GeometryId = this.GeometryId;
                link.Id = int.Parse(LinkId);
                link.Codes = SaRtUtils.GetParamValue()(LinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
                link.LinkType = LinkTypeEnum.Normal;
                linkResults.Add(link);


                {
                    // Side factor from the runtime; it multiplies the delta offset and every
                    // resolved offset target, and is passed to GetParamValue for the geometry
                    // parameters.
                    Double SurfaceMultiplication = SaRtUtils.GetSide()();

                    Double DltOffset = 0;
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(DeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SurfaceMultiplication), out DltOffset);
                    // Example: a resolved DeltaOffset of 1.0 with a side factor of -1 gives an
                    // offset vector of (-1, 0).
                    Vector offsetVector = new Vector(SurfaceMultiplication * DltOffset, 0);

                    Double DltElevation = 0;
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(DeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SurfaceMultiplication), out DltElevation);
                    Vector elevationVector = new Vector(0, DltElevation);

                    // Intellisection mode skips all surface work: the end point moves by the delta
                    // offset, both points by the delta elevation, and an id -1 extension link
                    // joins the origin to the start point. No shapes are produced.
                    if (Mode == SaMode.Intellisection)
                    {
                        SaLinkBase link4 = new SaLinkBase();
                        link4.P0 = this.Origin;
                        link4.P1 = startPoint;
                        link4.GeometryId = GeometryId;
                        link4.Id = -1;
                        link4.LinkType = LinkTypeEnum.TargetPointExtensionLine;
                        linkResults.Add(link4);

                        endPoint.Translate(offsetVector);
                        startPoint.Translate(elevationVector);
                        endPoint.Translate(elevationVector);
                    }
                    else if (OriginExists)
                    {
                        if (Mode != SaMode.Intellisection)
                        {
                            // The end point's offset comes from OffsetLimitTarget when it resolves
                            // to a number; empty text or the NaN text leaves offsetLimit as NaN
                            // and the delta offset is used instead. Example: origin offset 5,
                            // delta offset 1, side factor -1 and no limit give an end offset of 4;
                            // a limit resolving to 12 on the same side gives -12.
                            String offsetLimitStr = SaRtUtils.GetParamValue()(OffsetLimitTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SurfaceMultiplication);
                            double offsetLimit = double.NaN;

                            if (offsetLimitStr != String.Empty)
                            {
                                if (offsetLimitStr != double.NaN.ToString())
                                {
                                    ConversionUtils.TryParseDouble(offsetLimitStr, out offsetLimit);
                                    offsetLimit *= SurfaceMultiplication;
                                }
                            }

                            endPoint.Offset = double.IsNaN(offsetLimit) ? endPoint.Offset + offsetVector.X : offsetLimit;
                        }
                        else
                        {
                            endPoint.Translate(offsetVector);
                        }


                        // Reference links come from ReferenceLinkIds and ReferenceLinkCodes;
                        // either may be empty. Only links that exist are taken at this stage.
                        List<ISaLinkBase> allLinks = new List<ISaLinkBase>();
                        if (!String.IsNullOrWhiteSpace(this.ReferenceLinkIds))
                        {
                            // Splitting on commas and mapping failures to -1 lets the id >= 0
                            // filter drop blanks and bad entries. Example: "3,x,-2,7" yields the
                            // ids 3 and 7.
                            Int32[] ids = (from id in this.ReferenceLinkIds.Split(",".ToCharArray())
                                           select GetIdFromString(id)).Where(id => id >= 0).ToArray();

                            // GetLink may yield null for an id with no link, so nulls are filtered
                            // out along with links that do not exist.
                            IEnumerable<ISaLinkBase> tempLinks = from lnk in (from id in ids select SaRtUtils.GetLink()(id.ToString()))
                                                                 where lnk != null && lnk.Exists == true
                                                                 select lnk;

                            if (tempLinks.Count() > 0)
                            {
                                allLinks.AddRange(tempLinks);
                            }
                        }

                        if (!String.IsNullOrWhiteSpace(this.ReferenceLinkCodes))
                        {
                            IEnumerable<ISaLinkBase> tempLinks = from lnk in SaRtUtils.GetAllLinks()()
                                                                 where lnk.Exists == true && LinkUtilities.ValidateLinkCodes(lnk.Codes, this.ReferenceLinkCodes)
                                                                 select lnk;

                            if (tempLinks.Count() > 0)
                            {
                                allLinks.AddRange(tempLinks);
                            }
                        }

                        // Keeps only links from geometries with a lower GeometryId that are not
                        // stale, have non-zero length and existing endpoints, then sorts them by
                        // their smaller end offset. AsParallel with orderby still yields that
                        // sorted order when materialised. Duplicates from the two selection lists
                        // are kept.
                        allLinks = (from l in allLinks.AsParallel()
                                    where l.GeometryId < this.GeometryId
                                    where !l.IsStale
                                    where l.Length() > 0.0
                                    where l.LinkEndpointsExist()
                                    where l.Exists
                                    orderby System.Math.Min(l.P0.Offset, l.P1.Offset)
                                    select l).ToList();

                        // Reference polyline: each link's points in increasing offset,
                        // concatenated in link order. The query is deferred, so every Count,
                        // ElementAt or enumeration below runs it again over allLinks, and
                        // reassigning pLine later changes what every later use sees.
                        IEnumerable<Point> pLine = (from l in allLinks
                                                    from p in l.GetAllPoints().OrderBy(p => p.Offset)
                                                    select p.ToPoint());

                        List<Point> pLineFinal = new List<Point>();

                        if (pLine.HasItems())
                        {
                            var temp = pLine.First();
                            pLineFinal.Add(temp);

                            for (int i = 1; i < pLine.Count(); i++)
                            {
                                var pt = pLine.ElementAt(i);

                                if (!pt.IsCoLocated(temp))
                                {
                                    pLineFinal.Add(pt);
                                    temp = pt;
                                }
                            }
                        }

                        {
                            // Each end takes the target surface elevation at its offset; a NaN
                            // result marks the target as missing, which skips all shape work and
                            // makes GetGeometry return false.
                            double elevStart = SaRtUtils.GetElevationOnSurface()(TargetSurface, startPoint.Offset);

                            if (!double.IsNaN(elevStart))
                            {
                                startPoint.Elevation = elevStart;
                            }
                            else
                            {
                                missingTarget = true;
                            }
                        }

                        {
                            double elevEnd = SaRtUtils.GetElevationOnSurface()(TargetSurface, endPoint.Offset);

                            if (!double.IsNaN(elevEnd))
                            {
                                endPoint.Elevation = elevEnd;
                            }
                            else
                            {
                                missingTarget = true;
                            }
                        }

                        if (!missingTarget)
                        {
                            // Left orientation means the strip runs toward decreasing offset; with
                            // equal offsets it is false and neither reordering branch below
                            // changes the surface points.
                            Boolean IsLeftOriented = (startPoint.Offset > endPoint.Offset);

                            // Surface profiles are fetched between the main link's ends, which are
                            // the start and end points just placed on the target surface.
                            IEnumerable<Point> SurfacePoints = (Mode == SaMode.Intellisection) ? new Point[0] : SaRtUtils.GetSurfacePoints()(TargetSurface, GetParentSubassembly(), link.P0.Offset, link.P1.Offset);
                            IEnumerable<Point> RockSurfacePoints = (Mode == SaMode.Intellisection) ? new Point[0] : SaRtUtils.GetSurfacePoints()(RockSubSurfaceSurface, GetParentSubassembly(), link.P0.Offset, link.P1.Offset);
                            // Rock points fetched for a blank rock surface name are ignored,
                            // because the rock clean-up and the rock test both require this flag.
                            Boolean isRockSurfaceDefined = !RockSubSurfaceSurface.IsNullOrWhitespace();

                            // Puts the target surface points in travel direction, start to end,
                            // reversing the list only when its first and last X disagree with that
                            // direction.
                            if (IsLeftOriented)
                            {
                                SurfacePoints = SurfacePoints.Count() > 1 && (SurfacePoints.First().X < SurfacePoints.Last().X) ? SurfacePoints.Reverse() : SurfacePoints;            //reverse the order if necessary
                            }
                            else if (startPoint.Offset < endPoint.Offset)
                            {
                                SurfacePoints = SurfacePoints.Count() > 1 && (SurfacePoints.First().X > SurfacePoints.Last().X) ? SurfacePoints.Reverse() : SurfacePoints;            //reverse the order if necessary   
                            }
                            List<Point> tempPointForSides = new List<Point>();

                            Double minOffset = Math.Min(startPoint.Offset, endPoint.Offset);
                            Double maxOffset = Math.Max(startPoint.Offset, endPoint.Offset);
                            Double criticalDepth = 0.0;
                            // Example: a critical depth of 2.0 excludes a profile point whose
                            // DeltaElevToLineString to the reference polyline is 2.5 and keeps one
                            // at exactly 2.0, because the test is strictly greater.
                            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(CriticalDepth, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SurfaceMultiplication), out criticalDepth);

                            // Only surface vertices strictly between the ends are kept, because
                            // the ends themselves come from startPoint and endPoint with their own
                            // elevations.
                            IEnumerable<Point> selectedSurfacePoints = SurfacePoints.Where(sp => sp.X > minOffset && sp.X < maxOffset);

                            foreach (Point sp in selectedSurfacePoints)
                            {
                                tempPointForSides.Add(sp);
                            }

                            // Profile from start to end along the target surface. Union drops
                            // repeated points while keeping first-seen order, so a surface vertex
                            // equal to an end point is listed once. Example: start (0,10),
                            // interior vertices (4,9) and (8,11), end (12,10) give four points in
                            // that order.
                            Point[] startEndPoints = new Point[] { startPoint.ToPoint() }.Union(tempPointForSides).Union(new Point[] { endPoint.ToPoint() }).Distinct().ToArray();
                            Boolean modificationOccuredToEndsForARock = false;

                            Double lastMinOffset = minOffset;
                            Double lastMaxOffset = maxOffset;

                            #region Apply Restriction Lines
                            // The exclusion window needs both target names. If the first does not
                            // resolve to a number, the second is never resolved and no window
                            // applies.
                            if (!ExcludeTarget1.IsNullOrWhitespace() && !ExcludeTarget2.IsNullOrWhitespace() && Mode != SaMode.Intellisection)
                            {
                                String excludeTarget1Str = SaRtUtils.GetParamValue()(ExcludeTarget1, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SurfaceMultiplication);
                                Double excludeTarget1Offset = double.NaN;

                                if (excludeTarget1Str != String.Empty)
                                {
                                    if (excludeTarget1Str != double.NaN.ToString() && ConversionUtils.TryParseDouble(excludeTarget1Str, out excludeTarget1Offset))
                                    {
                                        excludeTarget1Offset *= SurfaceMultiplication;
                                    }
                                }

                                if (!double.IsNaN(excludeTarget1Offset))
                                {
                                    String excludeTarget2Str = SaRtUtils.GetParamValue()(ExcludeTarget2, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SurfaceMultiplication);
                                    Double excludeTarget2Offset = double.NaN;

                                    if (excludeTarget2Str != String.Empty)
                                    {
                                        if (excludeTarget2Str != double.NaN.ToString() && ConversionUtils.TryParseDouble(excludeTarget2Str, out excludeTarget2Offset))
                                        {
                                            excludeTarget2Offset *= SurfaceMultiplication;
                                        }
                                    }

                                    // Example: targets resolving to 6 and 3 with side factor 1
                                    // give a window from 3 to 6, and profile points with 3 < X < 6
                                    // are then excluded.
                                    modificationOccuredToEndsForARock = !double.IsNaN(excludeTarget2Offset);

                                    if (modificationOccuredToEndsForARock)
                                    {
                                        lastMinOffset = Math.Min(excludeTarget1Offset, excludeTarget2Offset);
                                        lastMaxOffset = Math.Max(excludeTarget1Offset, excludeTarget2Offset);
                                    }
                                }
                            }
                            #endregion Apply Restriction Lines

                            // Each inner list is one run of consecutive profile points that pass
                            // all tests; a run is closed whenever an excluded point is met.
                            List<List<Point>> BottomSurfacePoints = new List<List<Point>>();
                            tempPointForSides = new List<Point>();

                            #region Clean Up Surface Points

                            // Inserts profile vertices at the rock surface's lowest and highest X
                            // when either lies strictly inside the start–end span, so the profile
                            // has a point at each rock edge where the rock test can switch.
                            if (isRockSurfaceDefined && RockSurfacePoints.HasItems())
                            {
                                Point rockPtyCleanUp1 = RockSurfacePoints.First().X < RockSurfacePoints.Last().X ? RockSurfacePoints.First() : RockSurfacePoints.Last();
                                Point rockPtyCleanUp2 = RockSurfacePoints.First().X > RockSurfacePoints.Last().X ? RockSurfacePoints.First() : RockSurfacePoints.Last();

                                Point Pty = startEndPoints.First();
                                Double xRange1 = Math.Min(Pty.X, startEndPoints.Last().X);
                                Double xRange2 = Math.Max(Pty.X, startEndPoints.Last().X);
                                Boolean mod1Condition = (rockPtyCleanUp1.X > xRange1 && rockPtyCleanUp1.X < xRange2);
                                Boolean mod2Condition = (rockPtyCleanUp2.X > xRange1 && rockPtyCleanUp2.X < xRange2);

                                if (mod1Condition || mod2Condition)
                                {

                                    var updatedPts = new List<Point>();
                                    updatedPts.Add(startEndPoints.First());

                                    // Walks each profile segment and, when a rock end X lies
                                    // strictly inside it, inserts a point at that X with its
                                    // elevation interpolated on the profile before the insertions,
                                    // then appends the segment's end.
                                    for (int j = 1; j < startEndPoints.Count(); j++)
                                    {
                                        var pStart = startEndPoints.ElementAt(j - 1);
                                        var pEnd = startEndPoints.ElementAt(j);

                                        Double rangeMin = Math.Min(pStart.X, pEnd.X);
                                        Double rangeMax = Math.Max(pStart.X, pEnd.X);

                                        if (mod1Condition && rangeMin < rockPtyCleanUp1.X && rockPtyCleanUp1.X < rangeMax)
                                        {
                                            updatedPts.Add(new Point(rockPtyCleanUp1.X, LineStringUtilities.ElevOnSurface(rockPtyCleanUp1.X, startEndPoints, true)));
                                        }

                                        if (mod2Condition && rangeMin < rockPtyCleanUp2.X && rockPtyCleanUp2.X < rangeMax)
                                        {
                                            updatedPts.Add(new Point(rockPtyCleanUp2.X, LineStringUtilities.ElevOnSurface(rockPtyCleanUp2.X, startEndPoints, true)));
                                        }

                                        updatedPts.Add(pEnd);

                                    }
                                    startEndPoints = updatedPts.ToArray();
                                }
                            }

                            // These flags record which tests excluded the previous point, so the
                            // next kept point can compute its entry boundary with the same tests.
                            var pPtyInsertion = false;
                            var dpPtyInsertion = false;
                            var pdPtyInsertion = false;
                            var appendPty = false;

                            for (int i = 0; i < startEndPoints.Count(); i++)
                            {
                                Point dp = startEndPoints.ElementAt(i);
                                // Rock test: true when a rock surface is named and either it
                                // returned no points or dp is not above it.
                                var critDepthHelper = isRockSurfaceDefined && (RockSurfacePoints.IsNullOrEmpty() || !LineStringUtilities.IsAboveSurface(dp, RockSurfacePoints, false));
                                // Critical depth test: true when DeltaElevToLineString from dp to
                                // the reference polyline exceeds criticalDepth.
                                var critDepthHelper2 = (LineStringUtilities.DeltaElevToLineString(dp, pLine, true) > criticalDepth);
                                // Exclusion test: true only when both exclusion offsets resolved
                                // and dp lies strictly inside the window.
                                var fillRestrictionCondition = (modificationOccuredToEndsForARock && dp.X > lastMinOffset && dp.X < lastMaxOffset);
                                var horizPtAppend = critDepthHelper || critDepthHelper2 || fillRestrictionCondition;
                                if (horizPtAppend)
                                {

                                    // An excluded point closes the open run, if any. The boundary
                                    // from each test that fired is computed between the run's last
                                    // point and dp, and the candidate closest to dp is appended
                                    // before the run is stored. Further excluded points in a row
                                    // do nothing, because the new run stays empty.
                                    if (tempPointForSides.HasItems())
                                    {
                                        var refPt = tempPointForSides.Last();
                                        Point middlePt = new Point();
                                        Boolean middlePtyCondition = false;

                                        if (critDepthHelper)
                                        {
                                            middlePtyCondition = CalcMidpointAtRockSurfaceEnd(Math.Min(refPt.X, dp.X), Math.Max(refPt.X, dp.X), RockSurfacePoints, SurfacePoints, out middlePt);
                                        }

                                        Point midpoint = new Point();
                                        Boolean midpointCondition = false;

                                        if (critDepthHelper2)
                                        {
                                            midpointCondition = CalcMidpointAtCriticalDepth(refPt, dp, criticalDepth, pLine, out midpoint);
                                        }

                                        Boolean angleCondition = false;
                                        Point angle = new Point();

                                        // Exit boundary for the window: the window edge on the
                                        // side the run comes from, at the target surface elevation
                                        // there. Example: window 3–6 and a last kept point at X 2
                                        // give a boundary at X 3.
                                        if (fillRestrictionCondition)
                                        {
                                            if (refPt.X <= lastMinOffset)
                                            {
                                                double angleVal = LineStringUtilities.ElevOnSurface(lastMinOffset, SurfacePoints, false);

                                                if (!double.IsNaN(angleVal))
                                                {
                                                    angle = new Point(lastMinOffset, angleVal);
                                                    angleCondition = true;
                                                }
                                            }
                                            else if (refPt.X >= lastMaxOffset)
                                            {
                                                double angleVal = LineStringUtilities.ElevOnSurface(lastMaxOffset, SurfacePoints, false);

                                                if (!double.IsNaN(angleVal))
                                                {
                                                    angle = new Point(lastMaxOffset, angleVal);
                                                    angleCondition = true;
                                                }
                                            }
                                        }

                                        var potentialPoints = new List<Point>();

                                        if (middlePtyCondition)
                                        {
                                            potentialPoints.Add(middlePt);
                                        }
                                        if (midpointCondition)
                                        {
                                            potentialPoints.Add(midpoint);
                                        }

                                        if (angleCondition)
                                        {
                                            potentialPoints.Add(angle);
                                        }

                                        if (potentialPoints.HasItems())
                                        {
                                            var closeEnough = this.GetClosestPoint(dp, potentialPoints);
                                            tempPointForSides.Add(closeEnough);
                                        }

                                        // The stored run is this same list object; a fresh list is
                                        // then started for the next kept points.
                                        BottomSurfacePoints.Add(tempPointForSides);

                                        tempPointForSides = null;
                                        tempPointForSides = new List<Point>();
                                    }
                                }
                                else
                                {
                                    // A kept point right after an excluded one opens a new run.
                                    // Its entry boundary is computed between the previous point
                                    // and dp using the previous point's flags, and the candidate
                                    // closest to dp is added before dp itself.
                                    if (appendPty && i > 0)
                                    {
                                        var transitionPt = startEndPoints.ElementAt(i - 1);
                                        var appendPt = new Point();
                                        var appendPtCondition = false;

                                        if (pPtyInsertion)
                                        {
                                            appendPtCondition = CalcMidpointAtRockSurfaceEnd(Math.Min(transitionPt.X, dp.X), Math.Max(transitionPt.X, dp.X), RockSurfacePoints, SurfacePoints, out appendPt);
                                        }

                                        var appendPt2 = new Point();
                                        var appendPt2Condition = false;

                                        if (dpPtyInsertion)
                                        {
                                            appendPt2Condition = CalcMidpointAtCriticalDepth(transitionPt, dp, criticalDepth, pLine, out appendPt2);
                                        }

                                        var appendPt3 = new Point();
                                        var appendPt3Condition = false;

                                        if (pdPtyInsertion)
                                        {
                                            if (transitionPt.X <= lastMinOffset)
                                            {
                                                var val = LineStringUtilities.ElevOnSurface(lastMinOffset, SurfacePoints, true);

                                                if (!double.IsNaN(val))
                                                {
                                                    appendPt3 = new Point(lastMinOffset, val);
                                                    appendPt3Condition = true;
                                                }
                                            }
                                            else if (transitionPt.X >= lastMaxOffset)
                                            {
                                                var val = LineStringUtilities.ElevOnSurface(lastMaxOffset, SurfacePoints, true);

                                                if (!double.IsNaN(val))
                                                {
                                                    appendPt3 = new Point(lastMaxOffset, val);
                                                    appendPt3Condition = true;
                                                }
                                            }
                                        }

                                        var potentialPoints = new List<Point>();
                                        if (appendPtCondition)
                                        {
                                            potentialPoints.Add(appendPt);
                                        }

                                        if (appendPt2Condition)
                                        {
                                            potentialPoints.Add(appendPt2);
                                        }

                                        if (appendPt3Condition)
                                        {
                                            potentialPoints.Add(appendPt3);
                                        }

                                        if (potentialPoints.HasItems())
                                        {
                                            var closeEnough = this.GetClosestPoint(dp, potentialPoints);
                                            tempPointForSides.Add(closeEnough);
                                        }
                                    }

                                    tempPointForSides.Add(dp);
                                }

                                // Saved after every point so the next iteration knows whether, and
                                // by which tests, the previous point was excluded.
                                pPtyInsertion = critDepthHelper;
                                dpPtyInsertion = critDepthHelper2;
                                pdPtyInsertion = fillRestrictionCondition;
                                appendPty = horizPtAppend;
                            }
                            // A run still open at the end, meaning the tail of the profile was
                            // kept, is stored as well.
                            if (tempPointForSides.HasItems())
                            {
                                BottomSurfacePoints.Add(tempPointForSides);
                            }

                            tempPointForSides = null;

                            // If every profile point was excluded there are no runs, and the
                            // points keep their surface positions with no shapes or main link
                            // midpoints.
                            if (BottomSurfacePoints.HasItems())
                            {
                                for (int i = 0; i < BottomSurfacePoints.Count; i++)
                                {
                                    List<Point> plist = BottomSurfacePoints[i];

                                    for (int j = 0; j < plist.Count; j++)
                                    {
                                        // Shifts every run by the delta elevation vector. Point is
                                        // a struct, so each element is reassigned rather than
                                        // modified in place.
                                        plist[j] = plist[j] + elevationVector;
                                    }
                                }

                                // The start and end points move onto the shifted runs; they are
                                // set again after the crossing trims below, which can change the
                                // runs' outer ends.
                                startPoint.FromPoint(BottomSurfacePoints.First().First());
                                endPoint.FromPoint(BottomSurfacePoints.Last().Last());


                                for (int i = 0; i < BottomSurfacePoints.Count; i++)
                                {
                                    List<Point> plist = BottomSurfacePoints[i];

                                    // Adds a vertical closing edge at each run end: when the
                                    // shifted end is not exactly at the target surface elevation,
                                    // the surface point at the same X is put before it (start) or
                                    // after it (end). Example: a run ending at (12, 9) over
                                    // surface elevation 10 gains (12, 10) as its last point.
                                    if (plist.First().Y != LineStringUtilities.ElevOnSurface(plist.First().X, SurfacePoints, false))
                                    {
                                        plist.Insert(0, new Point(plist.First().X, LineStringUtilities.ElevOnSurface(plist.First().X, SurfacePoints, false)));
                                    }

                                    if (plist.Last().Y != LineStringUtilities.ElevOnSurface(plist.Last().X, SurfacePoints, false))
                                    {
                                        plist.Add(new Point(plist.Last().X, LineStringUtilities.ElevOnSurface(plist.Last().X, SurfacePoints, false)));
                                    }
                                }
                                #endregion Clean Up Surface Points
                                if (startPoint.Exists && endPoint.Exists)
                                {
                                    #region Check If Shape Crosses (Vertical - Examine Transitions)
                                    // Trims the first and last runs against the reference polyline
                                    // when its end is level, within tolerance, with the run's
                                    // outer end, replacing the run up to the first crossing with
                                    // the reference polyline's own points.
                                    if (pLine.HasNOrMoreItems(2))
                                    {
                                        // pLine runs in increasing offset; reversing it for a
                                        // left-oriented strip makes it run in travel direction
                                        // like the runs.
                                        if (IsLeftOriented)
                                        {
                                            pLine = pLine.Reverse();
                                        }

                                        // Compares the reference polyline's first point with the
                                        // first run's first point, which after the insert above is
                                        // the target surface point at the run start.
                                        if (LineStringUtilities.Tolerance >= Math.Abs(pLine.First().Y - BottomSurfacePoints.First().First().Y))
                                        {
                                            for (int i = 1; i < pLine.Count(); i++)
                                            {
                                                Point temp = new Point();

                                                // The first reference segment crossing the first run
                                                // gives the split: reference points before the
                                                // crossing in travel direction, the crossing itself,
                                                // then run points after it replace the first run.
                                                if (LineStringUtilities.IntersectLineString(pLine.ElementAt(i - 1), pLine.ElementAt(i), BottomSurfacePoints.First(), true, out temp))
                                                {
                                                    var firstElems = pLine.Where(p => IsLeftOriented ? (p.X > temp.X) : (p.X < temp.X));
                                                    var lastElems = BottomSurfacePoints.First().Where(p => IsLeftOriented ? (p.X < temp.X) : (p.X > temp.X));
                                                    BottomSurfacePoints[0] = firstElems.Union(new Point[] { temp }).Union(lastElems).Distinct().ToList();

                                                    break;
                                                }
                                            }
                                        }

                                        // Same trim at the far end, walking the reference polyline
                                        // backwards from its last segment; the last run becomes
                                        // its points before the crossing, the crossing, then
                                        // reference points beyond it.
                                        if (LineStringUtilities.Tolerance >= Math.Abs(pLine.Last().Y - BottomSurfacePoints.Last().Last().Y))
                                        {
                                            for (int i = pLine.Count() - 2; i >= 0; i--)
                                            {
                                                Point temp = new Point();
                                                if (LineStringUtilities.IntersectLineString(pLine.ElementAt(i + 1), pLine.ElementAt(i), BottomSurfacePoints.Last(), true, out temp))
                                                {
                                                    var firstElems = pLine.Where(p => IsLeftOriented ? (p.X < temp.X) : (p.X > temp.X));
                                                    var lastElems = BottomSurfacePoints.Last().Where(p => IsLeftOriented ? (p.X > temp.X) : (p.X < temp.X));

                                                    BottomSurfacePoints[BottomSurfacePoints.Count() - 1] = lastElems.Union(new Point[] { temp }).Union(firstElems).Distinct().ToList();

                                                    break;
                                                }
                                            }
                                        }
                                    }
                                    #endregion Check If Shape Crosses (Vertical - Examine Transitions)


                                    // Refreshed because the trims above can change the first point
                                    // of the first run and the last point of the last run.
                                    startPoint.FromPoint(BottomSurfacePoints.First().First());
                                    endPoint.FromPoint(BottomSurfacePoints.Last().Last());


                                    // Code strings are resolved once here and reused for every
                                    // shape and link produced below.
                                    String cutPolyString = SaRtUtils.GetParamValue()(CutShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
                                    String fillPolyString = SaRtUtils.GetParamValue()(FillShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
                                    String cutLinkString = SaRtUtils.GetParamValue()(CutLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
                                    String fillLinkString = SaRtUtils.GetParamValue()(FillLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());


                                    List<double[]> tbv_noConstraint = new List<double[]>();


                                    // Each run becomes one or two closed shapes: the run (plist)
                                    // forms one side and the target surface between the run's ends
                                    // forms the other.
                                    foreach (List<Point> plist in BottomSurfacePoints)
                                    {
                                        Point p_min = plist.First();
                                        Point p_max = plist.Last();


                                        Double indComponent_minXPt = Math.Min(p_min.X, p_max.X);
                                        Double indComponent_maxXPt = Math.Max(p_min.X, p_max.X);

                                        #region Determine 
                                        // Scans from each end of the run for the first point not
                                        // lying on the target surface; a positive
                                        // DeltaElevToLineString sets the flag. These flags choose
                                        // cut or fill codes.
                                        Boolean startFromNeg = false;
                                        for (int i = 0; i < plist.Count(); i++)
                                        {
                                            var elevPt = plist.ElementAt(i);
                                            var elevHelper = LineStringUtilities.DeltaElevToLineString(elevPt, SurfacePoints, true);
                                            if (elevHelper != 0)
                                            {
                                                startFromNeg = (elevHelper > 0);

                                                break;
                                            }
                                        }

                                        Boolean endFromNeg = false;
                                        for (int i = plist.Count() - 1; i >= 0; i--)
                                        {
                                            var elevPt = plist.ElementAt(i);
                                            var elevHelper = LineStringUtilities.DeltaElevToLineString(elevPt, SurfacePoints, true);
                                            if (elevHelper != 0)
                                            {
                                                endFromNeg = (elevHelper > 0);

                                                break;
                                            }
                                        }

                                        // The run's two ends sit on different sides of the target
                                        // surface when the flags differ.
                                        Boolean exceedCheck = (startFromNeg != endFromNeg);

                                        #endregion Determine 

                                        // Surface side of the shape: target surface vertices
                                        // strictly inside the run's X range, closed by the run's
                                        // ends. Both branches give a list starting at the run's
                                        // last point and ending at its first. Example: a run from
                                        // X 0 to X 10 over vertices at 3 and 7 gives the last
                                        // point, 7, 3, then the first point.
                                        var largeSideVertices = new List<Point>(SurfacePoints.Where(sp => indComponent_minXPt < sp.X && sp.X < indComponent_maxXPt));

                                        if (largeSideVertices.HasItems())
                                        {
                                            if ((p_min - largeSideVertices.First()).Length < (p_max - largeSideVertices.First()).Length)
                                            {
                                                largeSideVertices.Insert(0, p_min);
                                                largeSideVertices.Add(p_max);

                                                largeSideVertices.Reverse();
                                            }
                                            else
                                            {
                                                largeSideVertices.Insert(0, p_max);
                                                largeSideVertices.Add(p_min);
                                            }
                                        }
                                        else
                                        {
                                            // With no vertices between the ends, the surface side
                                            // is just the straight edge from the run's last point
                                            // back to its first.
                                            largeSideVertices.Insert(0, p_max);
                                            largeSideVertices.Add(p_min);
                                        }

                                        var Comps = new List<Tuple<Boolean, IEnumerable<Point>, IEnumerable<Point>>>();

                                        // A run whose ends straddle the surface is split in two,
                                        // but only when the cut and fill link codes differ, at the
                                        // first point inside the run's X range where the target
                                        // surface meets the reference polyline. Without such a
                                        // point, or with equal codes, the run stays one shape
                                        // coded by startFromNeg.
                                        if (exceedCheck && cutLinkString != fillLinkString)
                                        {
                                            IEnumerable<Point> intPts = null;
                                            Boolean isExceedCheck2 = true;

                                            if (LineStringUtilities.IntersectSurfaces(SurfacePoints, pLine, out intPts))
                                            {
                                                var filteredIntPts = intPts.Where(p => (indComponent_minXPt <= p.X && p.X <= indComponent_maxXPt));

                                                if (filteredIntPts.HasItems())
                                                {
                                                    // Point is a struct, so setting Y changes only this
                                                    // copy: splitPoint takes the run's elevation at the
                                                    // split X and forFirstSetNegOffset the surface
                                                    // side's.
                                                    var splitPoint = filteredIntPts.First();
                                                    Double smallSideElevSplit = LineStringUtilities.ElevOnSurface(splitPoint.X, largeSideVertices, true);
                                                    Double largerSideElevSplit = LineStringUtilities.ElevOnSurface(splitPoint.X, plist, true);
                                                    splitPoint.Y = largerSideElevSplit;
                                                    Point forFirstSetNegOffset = new Point(splitPoint.X, smallSideElevSplit);

                                                    // Both sides are divided at the split X, with points
                                                    // exactly at it going to both halves. The split
                                                    // points are then added at the ends facing the
                                                    // split, in an order set by the travel direction, so
                                                    // each half stays one continuous loop.
                                                    List<Point> firstSideForSurface = plist.Where(p => p.X <= splitPoint.X).ToList();       //maxima side
                                                    List<Point> secondSideForSurface = plist.Where(p => p.X >= splitPoint.X).ToList();      //minima side

                                                    List<Point> firstSideForLarge = largeSideVertices.Where(p => p.X <= splitPoint.X).ToList();   //maxima side
                                                    List<Point> secondSideForLarge = largeSideVertices.Where(p => p.X >= splitPoint.X).ToList();  //minima side

                                                    if (IsLeftOriented)
                                                    {
                                                        firstSideForSurface.Insert(0, splitPoint);
                                                        firstSideForLarge.Add(forFirstSetNegOffset);

                                                        secondSideForSurface.Add(splitPoint);
                                                        secondSideForLarge.Insert(0, forFirstSetNegOffset);
                                                    }
                                                    else
                                                    {
                                                        secondSideForSurface.Insert(0, splitPoint);
                                                        secondSideForLarge.Add(forFirstSetNegOffset);

                                                        //first set
                                                        firstSideForSurface.Add(splitPoint);
                                                        firstSideForLarge.Insert(0, forFirstSetNegOffset);
                                                    }

                                                    // cond1 belongs to the lower-X half, so it takes the
                                                    // flag of whichever run end has the lower X: the end
                                                    // for a left-oriented strip, the start otherwise.
                                                    // The other half gets the opposite code.
                                                    Boolean cond1 = IsLeftOriented ? endFromNeg : startFromNeg;
                                                    Boolean cond2 = !cond1;

                                                    Comps.Add(new Tuple<Boolean, IEnumerable<Point>, IEnumerable<Point>>(cond1, firstSideForSurface, firstSideForLarge));
                                                    Comps.Add(new Tuple<Boolean, IEnumerable<Point>, IEnumerable<Point>>(cond2, secondSideForSurface, secondSideForLarge));
                                                    isExceedCheck2 = false;
                                                }
                                            }

                                            if (isExceedCheck2)
                                            {
                                                Comps.Add(new Tuple<Boolean, IEnumerable<Point>, IEnumerable<Point>>(startFromNeg, plist, largeSideVertices));
                                            }
                                        }
                                        else
                                        {
                                            Comps.Add(new Tuple<Boolean, IEnumerable<Point>, IEnumerable<Point>>(startFromNeg, plist, largeSideVertices));
                                        }
                                        #region Adjust Point Positions

                                        /* In the next step, this will examine the various points to see whether they need to be shifted.
                                         * This produces theoretically duplicate points. We address that before submitting
                                         * to output.
                                         */

                                        if (Comps.HasItems())
                                        {
                                            // Comps holds one or two entries per run; only the
                                            // first and the last entry are checked for a vertical
                                            // edge at their outer end.
                                            for (int c = 0; c < Comps.Count; c++)
                                            {
                                                IEnumerable<Point> firstCollection;
                                                var finCond = Comps.ElementAt(c);

                                                // Item2 is the run side and Item3 the surface side;
                                                // PointComparer drops repeated points before
                                                // anything is output.
                                                firstCollection = finCond.Item2.Distinct(new PointComparer()).ToArray();
                                                var reorderedsecondCollection = finCond.Item3.Distinct(new PointComparer()).ToArray();
                                                Double tolerance_1 = 0.0000000001;

                                                if (firstCollection.HasNOrMoreItems(2))
                                                {
                                                    #region Potential Skip
                                                    // When the first shape starts with a vertical edge
                                                    // (first two X within 1e-10) that crosses the
                                                    // reference polyline, and the run side meets that
                                                    // polyline at least twice, the run side is rebuilt:
                                                    // first point, crossing on the vertical edge,
                                                    // reference points up to the second crossing, that
                                                    // crossing, then the run points beyond it.
                                                    if (c == 0 && Math.Abs((firstCollection.First() - firstCollection.ElementAt(1)).X) < tolerance_1)
                                                    {
                                                        Point IntPtOnVert = new Point();

                                                        if (LineStringUtilities.IntersectLineString(firstCollection.First(), firstCollection.ElementAt(1), pLine, true, out IntPtOnVert))
                                                        {
                                                            IEnumerable<Point> intPts = null;

                                                            if (LineStringUtilities.IntersectSurfaces(firstCollection, pLine, out intPts) && intPts.HasItems() && intPts.HasNOrMoreItems(2))
                                                            {
                                                                var newMaxPointArr = new List<Point>();
                                                                newMaxPointArr.Add(firstCollection.First());
                                                                newMaxPointArr.Add(IntPtOnVert);
                                                                foreach (var mPt in pLine.Where(p3 => LineStringUtilities.IsInProjectedBoundsX(p3, IntPtOnVert, intPts.ElementAt(1), false)))
                                                                {
                                                                    if (!mPt.IsCoLocated(IntPtOnVert))
                                                                    {
                                                                        newMaxPointArr.Add(mPt);
                                                                    }
                                                                }
                                                                newMaxPointArr.Add(intPts.ElementAt(1));
                                                                foreach (var landPt in firstCollection.Where(p2 => LineStringUtilities.IsInProjectedBoundsX(p2, intPts.ElementAt(1), firstCollection.Last(), true)).Where(p2 => !p2.IsCoLocated(intPts.ElementAt(1))).ToArray())
                                                                {
                                                                    newMaxPointArr.Add(landPt);
                                                                }

                                                                firstCollection = newMaxPointArr.Distinct(new PointComparer()).ToArray();
                                                            }
                                                        }
                                                    }
                                                    // Mirror case for the last shape ending in a
                                                    // vertical edge: run points up to the second-to-last
                                                    // crossing with the reference polyline, that
                                                    // crossing, the reference points back to the
                                                    // vertical edge's crossing, that crossing, then the
                                                    // last point. With a single shape both checks can
                                                    // apply to it.
                                                    if (c == Comps.Count - 1 && Math.Abs((firstCollection.Last() - firstCollection.SecondToLast()).X) < tolerance_1)
                                                    {
                                                        Point IntPtOnVert = new Point();
                                                        if (LineStringUtilities.IntersectLineString(firstCollection.SecondToLast(), firstCollection.Last(), pLine, true, out IntPtOnVert))
                                                        {
                                                            IEnumerable<Point> intPts = null;

                                                            if (LineStringUtilities.IntersectSurfaces(firstCollection, pLine, out intPts) && intPts.HasItems() && intPts.HasNOrMoreItems(2))
                                                            {
                                                                var newMinPointArr = new List<Point>();
                                                                Point SecondToLastIntersection = intPts.SecondToLast();
                                                                var arrToGoThrough = firstCollection.Where(p2 => LineStringUtilities.IsInProjectedBoundsX(p2, firstCollection.First(), SecondToLastIntersection, true)).Where(p2 => !p2.IsCoLocated(SecondToLastIntersection)).ToArray();
                                                                foreach (var pt in arrToGoThrough)
                                                                {
                                                                    newMinPointArr.Add(pt);
                                                                }
                                                                newMinPointArr.Add(SecondToLastIntersection);
                                                                foreach (var mPt in pLine.Where(p2 => LineStringUtilities.IsInProjectedBoundsX(p2, IntPtOnVert, SecondToLastIntersection, false)))
                                                                {
                                                                    if (!mPt.IsCoLocated(IntPtOnVert))
                                                                    {
                                                                        newMinPointArr.Add(mPt);
                                                                    }
                                                                }
                                                                newMinPointArr.Add(IntPtOnVert);
                                                                newMinPointArr.Add(firstCollection.Last());
                                                                firstCollection = newMinPointArr.Distinct(new PointComparer()).ToArray();
                                                            }
                                                        }
                                                    }
                                                    #endregion Potential Skip
                                                }

                                                // Drops consecutive co-located points, which the
                                                // rebuilds and inserted split and boundary points
                                                // can create; repeats that are not adjacent are
                                                // kept.
                                                if (firstCollection.HasNOrMoreItems(2))
                                                {
                                                    var ordinaryFinalCollection = new List<Point>();
                                                    ordinaryFinalCollection.Add(firstCollection.First());

                                                    for (int i = 1; i < firstCollection.Count(); i++)
                                                    {
                                                        if (!firstCollection.ElementAt(i).IsCoLocated(firstCollection.ElementAt(i - 1)))
                                                        {
                                                            ordinaryFinalCollection.Add(firstCollection.ElementAt(i));
                                                        }
                                                    }

                                                    firstCollection = ordinaryFinalCollection.ToArray();
                                                }

                                                Double minOffsetArr = double.NaN;
                                                Double maxOffsetArr = double.NaN;

                                                {
                                                    List<ISaLinkBase> shapeLinks = new List<ISaLinkBase>();
                                                    // Run-side points become midpoint objects tied to
                                                    // this geometry, and each consecutive pair becomes
                                                    // an id -1 extension link coded cut or fill by the
                                                    // shape's flag.
                                                    var midpoints = firstCollection.Select(p => LineStringUtilities.ToMidPoint(p, this, true)).ToArray();

                                                    if (midpoints.HasItems())
                                                    {
                                                        minOffsetArr = midpoints.First().Offset;
                                                        maxOffsetArr = minOffsetArr;
                                                    }

                                                    for (int i = 1; i < midpoints.Count(); i++)
                                                    {
                                                        SaLinkBase link3 = new SaLinkBase();
                                                        link3.P0 = midpoints.ElementAt(i - 1);
                                                        link3.P1 = midpoints.ElementAt(i);


                                                        link3.GeometryId = GeometryId;
                                                        link3.Id = -1;
                                                        link3.LinkType = LinkTypeEnum.TargetPointExtensionLine;
                                                        link3.Codes = finCond.Item1 ? cutLinkString : fillLinkString;


                                                        shapeLinks.Add(link3);

                                                        minOffsetArr = Math.Min(minOffsetArr, link3.P1.Offset);
                                                        maxOffsetArr = Math.Max(maxOffsetArr, link3.P1.Offset);
                                                    }

                                                    // don't forget to load the points!!!! This was the source of a strange
                                                    // duplication problem. 
                                                    if (midpoints.HasItems())
                                                    {
                                                        // The midpoint objects also go into the point
                                                        // results, because the shape links reference them.
                                                        results.AddRange(midpoints);
                                                    }

                                                    midpoints = null;

                                                    // Surface-side points are converted the same way,
                                                    // but their links get no codes; only the shape's
                                                    // codes mark it as cut or fill.
                                                    var arbitraryMidpt = reorderedsecondCollection.Select(p => LineStringUtilities.ToMidPoint(p, this, true)).ToArray();

                                                    for (int i = 1; i < arbitraryMidpt.Count(); i++)
                                                    {
                                                        SaLinkBase link3 = new SaLinkBase();
                                                        link3.P0 = arbitraryMidpt.ElementAt(i - 1);
                                                        link3.P1 = arbitraryMidpt.ElementAt(i);


                                                        link3.GeometryId = GeometryId;
                                                        link3.Id = -1;
                                                        link3.LinkType = LinkTypeEnum.TargetPointExtensionLine;

                                                        shapeLinks.Add(link3);
                                                    }


                                                    // don't forget to load the points!!!! This was the source of a strange
                                                    // duplication problem. 
                                                    if (arbitraryMidpt.HasItems())
                                                    {
                                                        results.AddRange(arbitraryMidpt);
                                                    }


                                                    // One shape per entry, built from its run-side and
                                                    // surface-side links and coded with the cut shape
                                                    // codes when Item1 is true and the fill codes
                                                    // otherwise.
                                                    SaShapeBase shape = new SaShapeBase();
                                                    shape.GeometryId = this.GeometryId;
                                                    shape.SetSaLinks(shapeLinks);
                                                    shape.Codes = finCond.Item1 ? cutPolyString : fillPolyString;
                                                    shapeResults.Add(shape);


                                                    tbv_noConstraint.Add(new double[] { minOffsetArr, maxOffsetArr });
                                                }
                                            }
                                        }
                                        #endregion Adjust Point Positions
                                    }

                                    // Main link midpoints: each run point except the strip's outer
                                    // ends, plus target surface vertices in each gap between
                                    // consecutive runs, so the main link follows the shifted
                                    // strips and the surface across excluded stretches. The run
                                    // lists are modified here, after the shapes above were built
                                    // from them.
                                    List<Point> linkMidpointCandidates = new List<Point>();

                                    if (BottomSurfacePoints.HasItems() && SurfacePoints.HasItems())
                                    {
                                        int bottomCount = BottomSurfacePoints.Count;

                                        for (int i = 0; i < bottomCount; i++)
                                        {
                                            List<Point> plist = BottomSurfacePoints.ElementAt(i);

                                            if (plist.HasItems())
                                            {
                                                // The first run loses its first point and the last
                                                // run its last. With a single run only this branch
                                                // runs; its last point is then removed by the
                                                // co-location filter below, because endPoint sits on
                                                // it.
                                                if (i == 0)
                                                {
                                                    plist.RemoveAt(0);
                                                }
                                                else
                                                {
                                                    if (BottomSurfacePoints.ElementAt(i - 1).HasItems())
                                                    {
                                                        // Surface vertices between the previous run's last X
                                                        // and this run's first X fill the gap left by
                                                        // excluded profile points.
                                                        var betweenPts = SurfacePoints.Where(p => LineStringUtilities.IsValueInLimits(p.X, BottomSurfacePoints.ElementAt(i - 1).Last().X, plist.First().X));

                                                        if (betweenPts.HasItems())
                                                        {
                                                            linkMidpointCandidates.AddRange(betweenPts);
                                                        }
                                                    }

                                                    if (i == bottomCount - 1)
                                                    {
                                                        plist.RemoveAt(plist.Count - 1);
                                                    }
                                                }

                                                linkMidpointCandidates.AddRange(plist);
                                            }
                                        }
                                    }

                                    if (linkMidpointCandidates.HasItems())
                                    {
                                        Point linkP0 = link.P0.ToPoint();
                                        Point linkP1 = link.P1.ToPoint();

                                        // Candidates at the main link's own ends are dropped
                                        // before conversion to midpoints.
                                        link.AddMidpoints(linkMidpointCandidates.Where(p => !p.IsCoLocated(linkP0) && !p.IsCoLocated(linkP1)).Select(p => LineStringUtilities.ToMidPoint(p, this, true)).ToArray());
                                    }
                                }
                            }
                            else
                            {
                                // Reached when either end had no target elevation: the end point
                                // and the main link are marked as not existing, and the start
                                // point's flag takes the value of missingTarget.
                                startPoint.Exists = missingTarget;
                                endPoint.Exists = false;
                                link.Exists = false;
                            }
                        }
                    }
                }
            }

            Points = results;
            Links = linkResults;
            Shapes = shapeResults;

            // False only when a target elevation was missing; the three output lists are returned
            // in every case.
            return !missingTarget;
        }

        /// <summary>
        /// Euclidean nearest point to refPt; on a tie the earlier element wins because OrderBy is
        /// stable. Callers pass a non-empty list, since First throws on an empty one.
        /// </summary>
        private Point GetClosestPoint(Point refPt, IEnumerable<Point> pts)
        {
            var orderedSet = from p in pts
                             orderby (refPt - p).Length
                             select p;

            return orderedSet.First();
        }

        /// <summary>
        /// Finds where segment P0–P1 lies exactly CritDepthBelowRef below the reference polyline
        /// RefPts and returns that point on the segment. It gathers the reference vertices strictly
        /// between the two X values plus one neighbour on each side, then solves each gathered
        /// reference segment against the segment's line. With no reference vertex strictly inside
        /// the X range nothing is gathered, and it returns false with a NaN point.
        /// </summary>
        private Boolean CalcMidpointAtCriticalDepth(Point P0, Point P1, Double CritDepthBelowRef, IEnumerable<Point> RefPts, out Point pOut)
        {
            var status = false;

            var minPoint = P0.X < P1.X ? P0 : P1;
            var maxPoint = P0.X < P1.X ? P1 : P0;

            var temp = new List<Point>();

            // The vertex before the first in-range one is added with it, and the first vertex
            // after the range ends the scan. Index 0 can only enter as such a preceding vertex.
            for (int i = 1; i < RefPts.Count(); i++)
            {
                bool condA = false;
                bool condB = false;

                var candidate = RefPts.ElementAt(i);

                if (candidate.X > minPoint.X && candidate.X < maxPoint.X) //condition to make sure we're only processing x = minPt.X<x<maxPt.X
                {
                    condA = true;
                }
                else if (temp.HasItems())
                {
                    condB = true;
                }

                if (condA || condB)
                {
                    if (temp.IsEmpty())
                    {
                        temp.Add(RefPts.ElementAt(i - 1));
                    }

                    temp.Add(candidate);
                }

                if (condB)
                {
                    break;
                }
            }

            Point pRet = new Point(double.NaN, double.NaN);

            // Segment line y = m x + b; a vertical segment gives an infinite m.
            Vector mV = P0 - P1;
            double m = mV.X == 0 ? double.PositiveInfinity : mV.Y / mV.X;
            double b = P0.Y - (m * P0.X);


            for (int i = 1; i < temp.Count(); i++)
            {
                var p1 = temp.ElementAt(i - 1);
                var p2 = temp.ElementAt(i);

                Vector obstructionSText = p2 - p1;
                double slopeOSText = obstructionSText.X == 0.0 ? double.PositiveInfinity : obstructionSText.Y / obstructionSText.X;
                double bText = p1.Y - (slopeOSText * p1.X);

                if (!Double.IsInfinity(slopeOSText))
                {
                    // Solves m x + b + d = s x + bText, which is where the reference segment is d
                    // above the segment's line. Example: P0 (0,10), P1 (10,0) give m = -1, b = 10;
                    // a flat reference at y 12 gives s = 0, bText = 12; with d = 4, x = (4 + 10 -
                    // 12) / (0 - (-1)) = 2 and y = 8, which is 4 below 12. Vertical reference
                    // segments are skipped.
                    double intersectedX = (((CritDepthBelowRef + b) - (bText)) / (slopeOSText - m));

                    if (LineStringUtilities.IsInProjectedBoundsX(intersectedX, p1, p2, true))
                    {
                        pRet.X = intersectedX;
                        // The returned point lies on P0–P1, not on the reference line, and the
                        // first reference segment whose X range holds the solution wins.
                        pRet.Y = ((pRet.X - P0.X) * m) + P0.Y;

                        status = true;
                    }
                }

                if (status)
                {
                    break;
                }
            }

            pOut = status ? pRet : new Point(double.NaN, double.NaN);

            return status;
        }

        /// <summary>
        /// Looks for the rock surface's first point X, then its last point X, inside [xMin, xMax]
        /// inclusive, and returns the target surface point at that X. It fails with a NaN point
        /// when neither end is in range or the surface has no elevation there. Example: rock from X
        /// 4 to 20 and a range of 2–6 give the surface point at X 4.
        /// </summary>
        private Boolean CalcMidpointAtRockSurfaceEnd(Double xMin, Double xMax, IEnumerable<Point> RockSurfacePts, IEnumerable<Point> surfacePts, out Point pOut)
        {
            var status = false;
            pOut = new Point(double.NaN, double.NaN);

            var firstRockPt = RockSurfacePts.First();
            var lastRockPt = RockSurfacePts.Last();

            Double xVal = double.NaN;
            Double yVal = double.NaN;

            if (xMin <= firstRockPt.X && firstRockPt.X <= xMax)
            {
                xVal = firstRockPt.X;
            }
            else if (xMin <= lastRockPt.X && lastRockPt.X <= xMax)
            {
                xVal = lastRockPt.X;
            }

            if (!double.IsNaN(xVal))
            {
                yVal = LineStringUtilities.ElevOnSurface(xVal, surfacePts, false);
                status = !double.IsNaN(yVal);
            }

            if (status)
            {
                pOut = new Point(xVal, yVal);
            }

            return status;
        }

        /// <summary>
        /// Start point id first, then the inherited end point id.
        /// </summary>
        public override List<string> GetMyPointIds()
        {
            return (new[] { StartPointId, PointId }).ToList();
        }
        /// <summary>
        /// Example: seed 10 makes StartPointId 10 and passes 11 to the base class.
        /// </summary>
        public override void SetMyPointIds(int seed)
        {
            StartPointId = seed.ToString();

            seed++;

            base.SetMyPointIds(seed);
        }
        /// <summary>
        /// Shifts StartPointId by Offset when it parses and is at least StartAt, so id 7 with
        /// StartAt 5 and Offset 3 becomes 10; ids below StartAt or not numeric stay unchanged. The
        /// base class then handles its own ids.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {

            Int32 id = -1;

            if (Int32.TryParse(StartPointId, out id))
            {
                if (id >= StartAt)
                {
                    id += Offset;
                    StartPointId = id.ToString();
                }
            }

            base.OffsetPointIds(Offset, StartAt);
        }
        /// <summary>
        /// Same rule for the single LinkId; no base call is made here.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {

            Int32 id = -1;

            if (Int32.TryParse(LinkId, out id))
            {
                if (id >= StartAt)
                {
                    id += Offset;
                    LinkId = id.ToString();
                }
            }
        }
        public override List<String> GetMyLinkIds()
        {
            return new List<string>() { LinkId };
        }
        /// <summary>
        /// The one link id takes the seed directly.
        /// </summary>
        public override void SetMyLinkIds(int seed)
        {
            LinkId = seed.ToString();
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Labels the end point through the base class and the start point here; any other id gets
        /// an empty string. Example: StartPointId 4 with codes resolving to TOP gives "(4) Codes:
        /// TOP".
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string labelText = String.Empty;

            if (Id == PointId)
            {
                labelText = base.GetPointLabelText(Id, GetPointCodesMethod);
            }
            else if (Id == StartPointId)
            {
                StringBuilder sb = new StringBuilder();

                sb = sb.Append("(" + StartPointId + ")");

                if (StartPointCodes.Trim() != String.Empty)
                {
                    String codes = GsaGeometryHelper.GetParamValueGseLayout(StartPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                labelText = sb.ToString();

                sb.Length = 0;
                sb = null;
            }

            return labelText;
        }

        /// <summary>
        /// Only the main link gets a label, "[id]" followed by its resolved codes when any are set;
        /// every other id returns an empty string.
        /// </summary>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string labelText = String.Empty;
            StringBuilder sb = null;

            if (Id == LinkId)
            {
                sb = new StringBuilder();

                sb = sb.Append("[" + LinkId + "]");

                if (LinkCodes.Trim() != String.Empty)
                {
                    String codes = GsaGeometryHelper.GetParamValueGseLayout(LinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                labelText = sb.ToString();

                sb.Length = 0;
                sb = null;
            }

            return labelText;
        }

        /// <summary>
        /// Returns -1 for text that is not an integer, which the id &gt;= 0 filter in GetGeometry
        /// then discards.
        /// </summary>
        private int GetIdFromString(string id)
        {
            int v = -1;

            if (!Int32.TryParse(id, out v))
            {
                v = -1;
            }

            return v;
        }
    }
}
