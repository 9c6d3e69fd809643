/*
 * Finds two points on chosen target links, a low point and a high point. It projects each sampled
 * link vertex along a slope line onto a vertical at a set offset, then keeps the vertices with the
 * lowest and highest projected elevations. GetGeometry evaluates the slope, offset, superelevation
 * and offset-target parameters. In test mode it draws a layout preview; otherwise it searches the
 * links that GetTargetLinks gathers by code and id, minus excluded ids. ProjectPtToVerticalBySlope
 * gives the projected elevation for each vertex, and the point-id methods treat PointId as the low
 * point and HighPointId as the high point.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry.Points_Simple;
using BelviRen.GsaGeometry.Sections;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities;
using SybeTraAppUtils.Conversion;

namespace BelviRen.GsaGeometry.Logical
    {
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.ProjectLinkPointsToVertical)]
    [GeometrySubcategory("Calculations")]
    public class ProjectLinkPointsToVertical : SinglePointFlowBase
        {
        /// <summary>
        /// Sets defaults for every parameter. HighPointId starts as "-1" so that int.Parse in
        /// GetGeometry still succeeds before ids are assigned. Superelevation starts as the
        /// DoNotUse name in text form.
        /// </summary>
        public ProjectLinkPointsToVertical() : base()
            {
            // Set default values.
            HighPointId = "-1";
            TargetLinkId = string.Empty;
            TargetLinkCodes = string.Empty;
            Slope = "0.0";
            Offset = "0.0";
            MinSampledOffset = string.Empty;
            MaxSampledOffset = string.Empty;
            OffsetTarget = string.Empty;
            Superelevation = SuperelevationTypeEnum.DoNotUse.ToString();
            ExcludedTargetLinkIds = string.Empty;
            }

        [Param("High Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string HighPointId
            { get; set; }


        /// <summary>
        /// Holds a comma-separated list of link ids, which is evaluated through the parameter
        /// resolver before splitting.
        /// </summary>
        [Param("Target Link Ids", ParamAttribute.ParamTypeEnum.LinkIdList, Category = "Geometry")]
        public string TargetLinkId
            { get; set; }


        [Param("Target Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Geometry")]
        public string TargetLinkCodes
            { get; set; }


        /// <summary>
        /// Holds link ids that are removed from the target set after both the code and id lists are
        /// collected.
        /// </summary>
        [Param("Excluded Link Ids", ParamAttribute.ParamTypeEnum.LinkIdList, Category = "Geometry")]
        public string ExcludedTargetLinkIds
            { get; set; }


        [Param("Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string Slope
            { get; set; }


        [Param("Superelevation", ParamAttribute.ParamTypeEnum.Superelevation, false, Category = "Geometry")]
        public virtual string Superelevation
            { get; set; }


        [Param("Offset", ParamAttribute.ParamTypeEnum.Distance, false, Category = "Geometry")]
        public string Offset
            { get; set; }


        /// <summary>
        /// Holds the lower bound on point offsets that the search samples; when it is left blank,
        /// no lower bound applies.
        /// </summary>
        [Param("Min Sampled Offset", ParamAttribute.ParamTypeEnum.Distance, false, Category = "Geometry")]
        public string MinSampledOffset
            { get; set; }


        [Param("Max Sampled Offset", ParamAttribute.ParamTypeEnum.Distance, false, Category = "Geometry")]
        public string MaxSampledOffset
            { get; set; }


        [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget
            { get; set; }


        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
            {
            return GeometryTypeCodeEnum.ProjectLinkPointsToVertical;
            }

        

        /// <summary>
        /// Adds this geometry's own errors first and the base class errors after them. At least one
        /// of the link id list and the link code list must be given, and both slope and offset must
        /// be non-blank.
        /// </summary>
        public override IEnumerable<string> FindErrors()
            {
            List<string> Errors = new List<string>();

            var I = base.FindErrors();

            if (string.IsNullOrWhiteSpace(TargetLinkId) && string.IsNullOrWhiteSpace(TargetLinkCodes))
                {
                Errors.Add(BelviRen.Properties.Resources.RequiredTargetLinkNotSpecified);
                }
            if (Slope.Trim() == string.Empty)
                {
                Errors.Add(BelviRen.Properties.Resources.RequiredSlopeNotSpecified);
                }
            if (Offset.Trim() == string.Empty)
                {
                Errors.Add(BelviRen.Properties.Resources.RequiredOffsetNotSpecified);
                }
            if (I != null && I.Count() > 0)
                {
                Errors.AddRange(I);
                }

            return Errors;
            }


        /// <summary>
        /// Returns the names of properties to hide for this geometry. LayoutDeltaElevation is not
        /// listed, because test mode reads it.
        /// </summary>
        public override IEnumerable<string> GetHiddenPropertyNames()
            {
            return new System.Collections.Generic.List<string>() { "LayoutDeltaOffset", "PointCodes", "PointCodesOut", "PointElevationOut", "PointOffsetOut", "SlopeOut" }; ;
            }


        /// <summary>
        /// Shows the inherited PointId property under the name "Low Point Id". For any other name
        /// it returns false and leaves the name unchanged.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
            {
            bool DoOverride = false;

            NewDisplayName = propertyName;

            if (propertyName == "PointId")
                {
                DoOverride = true;
                NewDisplayName = "Low Point Id";
                }

            return DoOverride;
            }

        public override bool IsGetGeometryImplemented()
            {
            return true;
            }

        /// <summary>
        /// Always returns true. The two points start at the reference point and keep that position
        /// whenever no target vertex is found.
        /// </summary>
        public override bool GetGeometry(
                                        SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
                                        out IEnumerable<ISaPointBase> Points, 
                                        out IEnumerable<ISaLinkBase> Links, 
                                        out IEnumerable<ISaShapeBase> Shapes
                                        )
            {
            //Set Parameter Sign
            double MySide = SaRtUtils.GetSide()();
            bool RefPointExists;
            // Point existence follows the reference point, so a missing reference point makes both
            // output points non-existent.
            ISaPointBase RefPt = SaRtUtils.GetRefPoint()(RefPoint, out RefPointExists);
            double side = SaRtUtils.GetSide()();

            SaPointBase HiPt = new SaPointBase() { Id = int.Parse(HighPointId) };
            SaPointBase LoPt = new SaPointBase() { Id = int.Parse(PointId) };
            Points = new ISaPointBase[] { LoPt, HiPt };
            Links = null;
            Shapes = null;
            
            // Any IsHidden value starting with y or Y, such as "Yes", hides the points.
            var IsCurrentPointHidden = IsHidden.ToUpper().StartsWith("Y");

            foreach (var P in Points.Cast<SaPointBase>())
                {
                P.GeometryId = GeometryId;
                P.SetGeom(this);
                P.Exists = RefPointExists;
                P.IsHidden = IsCurrentPointHidden;
                P.PointType = PointTypeEnum.Normal;
                // Both points are first placed on the reference point, so they keep a defined
                // position if the search finds nothing.
                P.FromPoint((RefPt.ToPoint()));
                }

            double SlopeValue = 0.0;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(
                                Slope,
                                GetParentSubassembly(),
                                SaRtUtils.GetPoint(),
                                int.Parse(RefPoint),
                                side
                                ),
                                out SlopeValue
                                );
            double OffsetValue = 0.0;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(
                                Offset,
                                GetParentSubassembly(),
                                SaRtUtils.GetPoint(),
                                int.Parse(RefPoint),
                                side
                                ),
                                out OffsetValue
                                );

            // Flips the signs for the mirrored side. For example, an offset of 3 and a slope of
            // 0.02 on side -1 become -3 and -0.02.
            OffsetValue *= side;
            SlopeValue *= side;

            if (Mode != SaMode.Test)
                {
                // Superelevation and the offset target are only evaluated outside test mode.
                double SuperRange = SaRtUtils.ResolveSuper()(
                                        SaRtUtils.GetParamValue()(
                                                                Superelevation, 
                                                                GetParentSubassembly(),
                                                                SaRtUtils.GetPoint(), 
                                                                int.Parse(RefPoint), 
                                                                side
                                                                ), 
                                        GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()(), 
                                        GetParentSubassembly()
                                        );


                // A resolved superelevation value replaces the side-signed slope as it stands; NaN
                // leaves the slope from the Slope parameter.
                if (!double.IsNaN(SuperRange)) SlopeValue = SuperRange;

                // The offset target, when it resolves to a number, replaces the side-signed offset
                // without a side multiplier. Any exception here keeps the offset that was already
                // computed.
                try
                    {
                    string OffsetTargetName = SaRtUtils.GetParamValue()(OffsetTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide);

                    if (OffsetTargetName != string.Empty)
                        {
                        if (OffsetTargetName.ToUpper() != Double.NaN.ToString().ToUpper())
                            {
                            double Tmp = double.NaN;
                            if (ConversionUtils.TryParseDouble(OffsetTargetName, out Tmp))
                                {
                                if (Tmp != double.NaN)
                                    OffsetValue = Tmp;
                                }
                            }
                        }
                    }
                catch (Exception)
                    {
                    ;
                    }
                }

            if (Mode == SaMode.Test)
                {
                // Test mode draws a layout preview on the last collected target link instead of
                // searching vertices.
                IEnumerable<ISaLinkBase> TargetLinks = GetTargetLinks(SaRtUtils);

                // Takes the last link in the list. Id-listed links are appended after code-matched
                // links, so an id-listed link wins when any resolves. A link that is not an
                // SaLinkBase yields null and no preview is drawn.
                ISaLinkBase TargetLink = (TargetLinks != null && TargetLinks.Count() > 0) ? TargetLinks.Last() as SaLinkBase : null;

                if(TargetLink != null)
                    {
                    SaPointBase GapPt = new SaPointBase() { Id = -1 };
                    GapPt.GeometryId = GeometryId;
                    GapPt.SetGeom(this);
                    GapPt.Exists = RefPointExists;
                    GapPt.IsHidden = IsCurrentPointHidden;
                    GapPt.PointType = PointTypeEnum.ConstructionPoint;
                    // Places the construction point halfway along the link. For example, P0 (0,0)
                    // and P1 (4,-2) give (2,-1).
                    GapPt.FromPoint(TargetLink.P0.ToPoint() + 0.5 * (TargetLink.P1.ToPoint() - TargetLink.P0.ToPoint()));
                    double DeltaElevation = 0.0;
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(
                                        LayoutDeltaElevation,
                                        GetParentSubassembly(),
                                        SaRtUtils.GetPoint(),
                                        int.Parse(RefPoint), 
                                        side
                                        ), 
                                        out DeltaElevation
                                        );
                    // Places the high point DeltaElevation above the midpoint and the low point
                    // the same distance below it. For example, 1.5 at (2,-1) gives a high point at
                    // (2,0.5) and a low point at (2,-2.5).
                    Vector v = new Vector(0.0, DeltaElevation);

                    HiPt.FromPoint(GapPt.ToPoint() + v);
                    LoPt.FromPoint(GapPt.ToPoint() - v);
                    // Adds the construction point to the returned points, which grow from two to
                    // three.
                    Points = Points.Union(new ISaPointBase[] { GapPt });

                    SaLinkBase TargetPointExtensionLine = new SaLinkBase()
                                                            {
                                                            Id = -1,
                                                            LinkType = LinkTypeEnum.TargetPointExtensionLine,
                                                            GeometryId = GeometryId,
                                                            P0 = GapPt,
                                                            P1 = HiPt
                                                            };

                    SaLinkBase TargetPointExtensionLine2 = new SaLinkBase()
                                                            {
                                                            Id = -1,
                                                            LinkType = LinkTypeEnum.TargetPointExtensionLine,
                                                            GeometryId = GeometryId,
                                                            P0 = GapPt,
                                                            P1 = LoPt
                                                            };

                    // Both preview links start at the construction point, one running to the low
                    // point and one to the high point.
                    Links = new ISaLinkBase[] { TargetPointExtensionLine2, TargetPointExtensionLine };
                    }
                }
            else if (RefPointExists)
                {
                //To handle PointsToVertical subassemblies that have multiple links we need to sort
                //the return points by offsets and take the max/min of the offset from the list way
                //the the original done used just the Reference Links.
                //this could give bad readings if there were a discontinuity in the last
                //link selected relative to his previous links but it should work to handle multiple links
                double zHiOffSet = double.NaN;
                // NaN means no vertex has been sampled yet, so the first vertex in range sets both
                // the high and the low point.
                double zLoOffSet = double.NaN;

                var TargetLinks = GetTargetLinks(SaRtUtils);

                // With no target links, both points stay on the reference point and still exist,
                // because Exists was taken from the reference point.
                if (TargetLinks.Count() > 0)
                    {
                    //Added a MinSampledOffset and MaxSampledOffset to allow the using only the points on the
                    //leftor right of a section
                    Func<ISaPointBase, bool> IsInOffsetRange = null;
                    // Unparsed or NaN bounds keep these extremes, so every vertex passes. The
                    // bounds are compared with the raw vertex offsets and are not multiplied by
                    // side.
                    double XMin = double.MinValue;
                    double XMax = double.MaxValue;
                    double tmp = double.NaN;
                    if (double.TryParse(SaRtUtils.GetParamValue()(MinSampledOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide), out tmp) && !double.IsNaN(tmp))
                        XMin = tmp;

                    tmp = double.NaN;
                    if (double.TryParse(SaRtUtils.GetParamValue()(MaxSampledOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide), out tmp) && !double.IsNaN(tmp))
                        XMax = tmp;

                    // Links whose Exists flag is false are skipped entirely.
                    foreach (var L in TargetLinks.Where(l => l.Exists))
                        {
                        var pts = L.GetAllPoints();
                        // Builds the range test once, on the first existing link; it reads XMin
                        // and XMax, which are already fixed by then.
                        if (IsInOffsetRange == null)
                            IsInOffsetRange = (p) => XMin <= p.Offset && p.Offset <= XMax;

                        foreach (var x in pts.Where(IsInOffsetRange))
                            {


                            // The vertex itself, not its projection, becomes the high or low
                            // point. The projected elevation only ranks the vertices.
                            var e = ProjectPtToVerticalBySlope(OffsetValue, SlopeValue, x.ToPoint());
                            // The comparison is strict, so on equal projected elevations the
                            // vertex met first is kept. Because of this, a link collected twice
                            // does not change the result.
                            if (double.IsNaN(zHiOffSet) || e > zHiOffSet)
                                {
                                HiPt.FromPoint(x.ToPoint());
                                zHiOffSet = e;
                                }
                            if (double.IsNaN(zLoOffSet) || e < zLoOffSet)
                                {
                                LoPt.FromPoint(x.ToPoint());
                                zLoOffSet = e;
                                }

                            }
                        }
                    }
                }
            return true;
            }


        /// <summary>
        /// Collects links matching any listed code, then links named by id, then removes excluded
        /// ids. A link that matches both a code and an id appears twice.
        /// </summary>
        IEnumerable<ISaLinkBase> GetTargetLinks(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
            {
            double MySide = SaRtUtils.GetSide()();


            List<ISaLinkBase> TargetLinks = new List<ISaLinkBase>();

            // Add all links with the specified Code to the TargetLinks collection...
            if (!string.IsNullOrWhiteSpace(TargetLinkCodes))
                {
                // Evaluates the code list through the parameter resolver, then splits it on commas
                // and trims each entry, so "a, b" gives "a" and "b".
                var tgtCodes = SaRtUtils.GetParamValue()(TargetLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide).Split(",".ToCharArray()).Select(s => s.Trim()).ToArray();
                if (tgtCodes.Count() > 0)
                    {
                    // Keeps a link as soon as its Codes contain any one of the listed codes.
                    IEnumerable<ISaLinkBase> TgtLinksByCode = SaRtUtils.GetLinksCollection()().Where(l =>
                                                                                                    {
                                                                                                    bool AddIt = false;
                                                                                                    foreach (var SSCode in tgtCodes)
                                                                                                        {
                                                                                                        if (l.Codes.Contains(SSCode))
                                                                                                            {
                                                                                                            AddIt = true;
                                                                                                            break;
                                                                                                            }
                                                                                                        }
                                                                                                    return AddIt;
                                                                                                    });

                    if (TgtLinksByCode.Count() > 0)
                        {
                        TargetLinks.AddRange(TgtLinksByCode);
                        }
                    }
                }


            // Add all specified TargetLinks to the TargetLinks collection...
            if (!string.IsNullOrWhiteSpace(TargetLinkId))
                {
                var TargetLinkIds = SaRtUtils.GetParamValue()(TargetLinkId, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide).Split(",".ToCharArray()).Select(s => s.Trim()).ToArray();
                foreach (var outLinkId in TargetLinkIds)
                    {
                    // GetLink() returns null if the specified link is not found.
                    ISaLinkBase TgtLink = SaRtUtils.GetLink()(outLinkId);
                    if (TgtLink != null)
                        {
                        TargetLinks.Add(TgtLink);
                        }
                    }

                }

            // Exclusions are only applied when something was collected.
            if (TargetLinks.Count > 0)
                {
                var ExcludedLinkIds = SaRtUtils.GetParamValue()(ExcludedTargetLinkIds,
                                                                    GetParentSubassembly(),
                                                                    SaRtUtils.GetPoint(),
                                                                    int.Parse(RefPoint),
                                                                    MySide
                                                                    )
                                                                    .Split(",".ToCharArray())
                                                                    .Select(s => s.Trim())
                                                                    .ToArray();

                // Compares each link id, as text, with the trimmed excluded entries. For example,
                // "4, 7" removes links 4 and 7.
                var FilteredTLinks = TargetLinks.Where(l => !ExcludedLinkIds.Contains(l.Id.ToString())).ToArray();

                // The list is rebuilt from the filtered copy, so when every link is excluded an
                // empty list is returned.
                TargetLinks.Clear();

                if (FilteredTLinks.Count() > 0)
                    {
                    TargetLinks.AddRange(FilteredTLinks);
                    }
                }

            return TargetLinks;
            }


        /// <summary>
        /// Gives the elevation at offset vx on the line of slope m through p. For example, vx 5, m
        /// -0.02 and p (2,10) give b1 = 10.04 and a result of 9.94, which is a drop of 0.06 over
        /// the 3 units from x 2 to x 5.
        /// </summary>
        private double ProjectPtToVerticalBySlope(double vx, double m, System.Windows.Point p)
            {
            //To project a point we use a vertical pt [ v = (vx, mx + b) ]
            //First get b point para to our slope that has the point in question
            // we now have two parralell lines the target (y = mx +b) and our
            // (y = mx+ b1)

            // find y intersect
            double b1 = (p.Y - m * p.X);

            return m * vx + b1;
            }


        /// <summary>
        /// HighPointId takes the number after the seed, so seed 4 gives 5.
        /// </summary>
        public override void SetMyPointIds(int seed)
            {
            base.SetMyPointIds(seed);
            HighPointId = (seed + 1).ToString();
            }


        /// <summary>
        /// Lists the low point first, then the high point.
        /// </summary>
        public override List<string> GetMyPointIds()
            {
            return new string[] { PointId, HighPointId }.ToList();
            }


        /// <summary>
        /// Shifts each numeric id that is at or above StartAt by Offset. For example, HighPointId 7
        /// with StartAt 5 and Offset 3 becomes 10. Non-numeric ids and ids below StartAt are left
        /// as they are.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
            {
            int Id = -1;

            if (int.TryParse(HighPointId, out Id) && Id >= StartAt)
                {
                Id += Offset;
                HighPointId = Id.ToString();
                }

            if (int.TryParse(PointId, out Id) && Id >= StartAt)
                {
                Id += Offset;
                PointId = Id.ToString();
                }
            }


        public override bool UseGetLabelText()
            {
            return true;
            }


        /// <summary>
        /// Labels the low point as "(3) - LoPt" and the high point in the same style. Any other id
        /// gets an empty label. If both ids are equal, the low label wins.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
            {
            string LabelText = string.Empty;

            if (Id == PointId)
                {
                LabelText = string.Format("({0}) - LoPt", PointId);
                }
            else if (Id == HighPointId)
                {
                LabelText = string.Format("({0}) - HiPt", HighPointId);
                }

            return LabelText;
            }
        }

    }
