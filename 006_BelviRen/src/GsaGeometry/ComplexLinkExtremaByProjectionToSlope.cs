/*
 * Produces a single point: the highest or lowest of the listed links' points, measured across a
 * line of given slope. GetGeometry gathers, in list order, the existing end points of each
 * existing link plus the midpoints of complex links. In construction mode it ranks them by signed
 * distance from the sloped line, using DistanceToLine, and picks among the tied extreme points by
 * first or last. In layout mode it places the point at the centroid of the gathered points,
 * shifted by the layout deltas. The string properties are the user parameters; the numeric ones
 * pass through the runtime parameter lookup before they are parsed.
 */
#region Using

using System;
using System.Collections.Generic;
using System.Linq;

using System.Windows;

using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;
using BelviRen.TxtHlpr;
using static BelviRen.GsaGeometry.GsaGeometryHelper;


#endregion // Using

namespace BelviRen.GsaGeometry
{
    #region ComplexLinkExtremaByProjectionToSlope

    /// <summary>
    /// Complex geometry type.  Each string in the LinkIds string MUST refer to a complex link.
    /// </summary>
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.ComplexLinkExtremaByProjectionToSlope)]
    [GeometrySubcategory("Complex")]
    [GeometrySubcategory("Misc")]
    public class ComplexLinkExtremaByProjectionToSlope : BelviRen.GsaGeometry.Points_Complex.PointGeometryBase, IRequiresSetDefaultValuesInEditor
    {
        #region Constructor

        /// <summary>
        /// Default constructor
        /// </summary>
        public ComplexLinkExtremaByProjectionToSlope()
            : base()
        {
            // Defaults: no links, the first of the highest points, a flat projection line and side
            // adjustment off. SetDefaultValues later replaces the 1.0 layout deltas with the
            // stored settings.
            this.LinkIds = string.Empty;
            this.HighestLowest = HighestLowestEnum.Highest.ToString();
            this.FirstLast = FirstLastEnum.First.ToString();
            this.Slope = "0.0";

            this.LayoutDeltaElevation = "1.0";
            this.LayoutDeltaOffset = "1.0";

            this.AdjustSlope = "No";
        }

        #endregion // Constructor
      
        #region GetGeometry

        /// <summary>
        /// Always returns true and exactly one point, with no links or shapes; whether the point is
        /// usable is carried by OutPt.Exists. PointId and RefPoint must parse as integers, or
        /// int.Parse throws.
        /// </summary>
        public override bool GetGeometry(
            SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // The SaRtUtils getters return delegates, hence the double call; Side is passed to
            // every parameter lookup and may also flip the slope sign.
            double Side = SaRtUtils.GetSide()();

            bool RefPointValid = false;
            // RefPointValid feeds the output's Exists flag in both modes.
            var RefPointVal = SaRtUtils.GetRefPoint()(this.RefPoint, out RefPointValid);

            // for the drawing only...
            var OutPt = new SaPointBase();
            OutPt.Id = int.Parse(this.PointId);
            OutPt.GeometryId = this.GeometryId;
            OutPt.SetGeom(this);
            OutPt.PointType = PointTypeEnum.Normal;
            OutPt.Codes = SaRtUtils.GetParamValue()(this.PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side);
            // In layout mode this stays the final Exists value, so a layout point exists whenever
            // the reference point is valid, even if no link yields a point.
            OutPt.Exists = RefPointValid;
            OutPt.FromPoint(RefPointVal.ToPoint()); // always start with initial value for an invalid zero length link...

            // Get Link List.
            var LinkIdList =
                from s in this.LinkIds.Split(",".ToCharArray())
                let s2 = s.Trim()
                where s2 != string.Empty
                select s2;

            // Points collect link by link: P0, then midpoints, then P1, so a point shared by
            // consecutive links appears twice. For example, LinkIds " 3, ,7" yields links "3" and
            // "7", because the query above trims entries and drops blank ones.
            var MyPts = new List<Point>();
            double Slope = 0.0;
            // Slope is the dy/dx of the projection line.
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Slope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side), out Slope);
            // Any value starting with Y or y enables this. With Side -1, a slope of 0.02 becomes
            // -0.02, mirroring the line.
            if (this.AdjustSlope.ToUpper().StartsWith("Y"))
            {
                Slope *= SaRtUtils.GetSide()();
            }

            // Create an initial offset vector for each point if necessary
            Vector OffsetVctr = new Vector(0.0, 0.0);

            // The layout deltas are read only in layout mode; construction ignores them.
            if (Mode == SaMode.Layout)
            {
                double LayoutOffset = 0.0;
                double LayoutElevation = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side), out LayoutOffset);
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side), out LayoutElevation);
                OffsetVctr = new Vector(LayoutOffset, LayoutElevation);
            }

            // Get List of Points from Links
            foreach (string link in LinkIdList)
            {
                // Get the Link
                var MyLink = SaRtUtils.GetLink()(link) as SaLinkBase;

                // A link that is missing or is not an SaLinkBase casts to null and is skipped, as
                // is a link that does not exist.
                if ((MyLink != null) && (MyLink.Exists)) // must be valid that way...
                {
                    // Add Link Endpoints to Points List
                    if (MyLink.P0 != null && MyLink.P0.Exists) MyPts.Add(MyLink.P0.ToPoint());

                    // Add Link Midpoints to Points List
                    if (MyLink.IsComplex())
                    {
                        // Midpoints are filtered only for null and keep the order GetMidPoints
                        // returns.
                        MyPts.AddRange(
                            from p in MyLink.GetMidPoints()
                            where p != null
                            select p.ToPoint());
                    }

                    if (MyLink.P1 != null && MyLink.P1.Exists) MyPts.Add(MyLink.P1.ToPoint());
                }
            }

            // perform calculations

            if (Mode == SaMode.Layout)
            {
                // GetCentroid cannot take an empty list, so with no points the layout point stays
                // on the reference point. Example: points (0,0) and (4,2) with deltas 1.0/1.0 give
                // centroid (2,1), shifted to (3,2).
                if (MyPts.Count > 0)
                {
                    OutPt.FromPoint(GetCentroid(MyPts) + OffsetVctr);
                }
            }
            else // Construction
            {
                // Without a valid reference point or any gathered point, OutPt keeps the reference
                // position and Exists is set false below.
                if ((RefPointValid) && MyPts.Count > 0)
                {
                    // Distance to Line Points...
                    List<Point> Lows = new List<Point>();
                    List<Point> Highs = new List<Point>();

                    // The NaN starting values are never compared; the first point overwrites them
                    // through FirstOne, since any comparison with NaN would be false.
                    double HighestHighDistance = double.NaN;
                    double LowestLowDistance = double.NaN;

                    // The line passes through the origin rather than the reference point. Moving a
                    // parallel line shifts every distance by the same amount, so the ranking and
                    // the chosen point are unchanged.
                    var InitPoint1 = new Point(0.0, 0.0); // distances to points relative to this point.
                    bool FirstOne = true; // special case for min-max...

                    double NewPointDistance;

                    foreach (Point p in MyPts)
                    {
                        // Example: slope 0.02 and p = (10, 1) give (1 - 0.2) / sqrt(1.0004) ≈
                        // 0.7998. With slope 0 the distance is just Y, so Highest picks the top
                        // elevation.
                        NewPointDistance = DistanceToLine(InitPoint1, Slope, p);

                        if (FirstOne == true)
                        {
                            FirstOne = false;
                            HighestHighDistance = NewPointDistance;
                            LowestLowDistance = NewPointDistance;
                            Highs.Add(p);
                            Lows.Add(p);
                        }
                        else
                        {
                            // This tracks the largest signed distance, the highest point above
                            // the sloped line; equal values add to the tie list.
                            if (NewPointDistance > HighestHighDistance)
                            {
                                HighestHighDistance = NewPointDistance;
                                Highs.Clear();
                                Highs.Add(p);
                            }
                            else
                            {
                                // Ties use exact double equality. Tied points stay in gathering
                                // order, which is what First and Last choose between.
                                if (NewPointDistance == HighestHighDistance)
                                {
                                    Highs.Add(p);
                                }
                                // otherwise ignore point...
                            }

                            // This tracks the smallest signed distance, the lowest point below
                            // the sloped line.
                            if (NewPointDistance < LowestLowDistance)
                            {
                                LowestLowDistance = NewPointDistance;
                                Lows.Clear();
                                Lows.Add(p);
                            }
                            else
                            {
                                if (NewPointDistance == LowestLowDistance)
                                {
                                    Lows.Add(p);
                                }
                                // otherwise ignore point...
                            }
                        }
                    }

                    // we've gone through all the points, now we need to decide which point to output...

                    HighestLowestEnum hlEnum = (HighestLowestEnum)Enum.Parse(typeof(HighestLowestEnum), HighestLowest);
                    // HighestLowest and FirstLast must hold enum member names, as the constructor
                    // stores them, or Enum.Parse throws.
                    FirstLastEnum flEnum = (FirstLastEnum)Enum.Parse(typeof(FirstLastEnum), FirstLast);

                    // This is the fallback position. The first point always goes into both Highs
                    // and Lows, so with points present neither list is empty here.
                    var TempPoint = RefPointVal.ToPoint();

                    // find out which points to use...

                    if (hlEnum == HighestLowestEnum.Highest)
                    {
                        if (Highs.Count() > 0)
                        {
                            // Example: if two points tie for highest, one from link "3" and then
                            // one from link "7", First takes the one from "3" and Last the one
                            // from "7".
                            TempPoint = (flEnum == FirstLastEnum.First) ? Highs.First() : Highs.Last();
                        }
                    }
                    else
                    {
                        if (Lows.Count() > 0)
                        {
                            TempPoint = (flEnum == FirstLastEnum.First) ? Lows.First() : Lows.Last();
                        }
                    }

                    OutPt.FromPoint(TempPoint);
                }

                // The position is set before this, but Exists is false when the reference point is
                // invalid or no link yielded a point.
                OutPt.Exists = (RefPointValid == true) && (MyPts.Count() > 0);
            }

            Points = new ISaPointBase[] { OutPt }; // always output just the one point...
            // Links and Shapes are null rather than empty, so callers must allow for null.
            Links = null;
            Shapes = null;

            return true;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ComplexLinkExtremaByProjectionToSlope;
        }

        /// <summary>
        /// Plain mean of X and of Y, so a point gathered twice carries double weight. Average
        /// throws on an empty sequence, so the caller passes at least one point.
        /// </summary>
        Point GetCentroid(IEnumerable<Point> pts)
        {
            double avgX = pts.Average(p => p.X);
            double avgY = pts.Average(p => p.Y);
            return new Point(avgX, avgY);
        }

        /// <summary>
        /// Calculates actual distance from a point on a line, given an x-y slope, and a point we're interested in
        /// </summary>
        private double DistanceToLine(Point PtOnLine, double dydx, Point PtToProject)
        {
            // Writes the line as a*x + b*y + c = 0, with a = slope, b = -1 and c = y0 - slope*x0.
            // Negating the usual formula gives (y - slope*x - c) / sqrt(slope² + 1), which is
            // positive above the line and negative below it.
            double aVal = dydx;
            double bVal = -1;
            double cVal = PtOnLine.Y - (dydx * PtOnLine.X);

            double topPortion = (aVal * PtToProject.X) + (bVal * PtToProject.Y) + cVal;
            // Because b is -1, denom is at least 1, so no finite slope divides by zero.
            double denom = Math.Sqrt((aVal * aVal) + (bVal * bVal));

            return -topPortion / denom;
        }

        #endregion // GetGeometry

        #region HighestLowest

        /// <summary>
        /// Any member other than Highest selects from the lowest points.
        /// </summary>
        [Param("Highest/Lowest", ParamAttribute.ParamTypeEnum.HighestLowest, Category = "Logical Properties")]
        public string HighestLowest
        {
            get;
            set;
        }

        #endregion // HighestLowest

        #region FirstLast

        /// <summary>
        /// Any member other than First takes the last tied point.
        /// </summary>
        [Param("Resolve Multiple By", ParamAttribute.ParamTypeEnum.FirstLast, Category = "Logical Properties")]
        public string FirstLast
        {
            get;
            set;
        }

        #endregion // FirstLast

        #region Slope

        /// <summary>
        /// Resolved through GetParamValue, then parsed as the projection line's dy/dx.
        /// </summary>
        [Param("Projection Slope", ParamAttribute.ParamTypeEnum.Slope, Category = "Geometry")]
        private string Slope
        {
            get;
            set;
        }

        #endregion // Slope

        #region AdjustSlope

        /// <summary>
        /// Only the first character is checked: a value starting with Y, in either case, enables
        /// the side sign flip.
        /// </summary>
        [Param("Adjust Slope for Side", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        private string AdjustSlope
        {
            get;
            set;
        }

        #endregion // AdjustSlope

        #region LinkIds

        /// <summary>
        /// Comma-separated link ids. Entries are trimmed and blanks ignored, and their order sets
        /// the gathering order and so the result of First/Last ties.
        /// </summary>
        [Param("Link Ids", ParamAttribute.ParamTypeEnum.LinkIdList, Category = "_References")]
        public string LinkIds
        {
            get;
            set;
        }

        #endregion // LinkIds

        #region Layout Support

        #region LayoutDeltaOffset

        /// <summary>
        /// Added to the centroid's offset (X), in layout mode only.
        /// </summary>
        [Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset
        {
            get;
            set;
        }

        #endregion // LayoutDeltaOffset

        #region LayoutDeltaElevation

        /// <summary>
        /// Added to the centroid's elevation (Y), in layout mode only.
        /// </summary>
        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation
        {
            get;
            set;
        }

        /// <summary>
        /// Replaces the constructor's 1.0 layout deltas with the stored default settings, converted
        /// to text.
        /// </summary>
        public void SetDefaultValues()
        {
            this.LayoutDeltaElevation = Settings.Default.DefaultDeltaElevation.ToString();
            this.LayoutDeltaOffset = Settings.Default.DefaultDeltaOffset.ToString();
        }

        #endregion // LayoutDeltaElevation

        #endregion // Layout Support
    }

    #endregion // ComplexLinkExtremaByProjectionToSlope
}
