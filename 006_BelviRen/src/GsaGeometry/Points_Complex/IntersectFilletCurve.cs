using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using SybeTraAppUtils.Conversion;
using BelviRen;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using System.Windows;
using SybeTraAppUtils.Collections;

namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>A fillet curve intersected by a sloped line, producing an intersection point and splitting the curve link.</summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.IntersectFilletCurve)]
    public class IntersectFilletCurve : FilletCurve
    {
        /// <summary>The first tangent point in Cross-Section UVW space.</summary>
        private ISaPointBase _TanP0;
        /// <summary>The second tangent point in Cross-Section UVW space.</summary>
        private ISaPointBase _TanP1;

        /// <summary>Initializes a new instance of the IntersectFilletCurve class.</summary>
        public IntersectFilletCurve()
            : base()
        {
            RefPoint2 = "-1";
            LineSlope = "0.0";
            UseClosestIntersection = "Yes";
            LineLinkCodes = string.Empty;
            LineLinkId = "-1";

            IntPointId = "-1";
            IntPointCodes = string.Empty;

            CurveLink2Codes = string.Empty;
            CurveLink2Id = "-1";

            SlopeRefPoint = "-1";
        }
        #region --  Identity/Usage/Codes Properties  -----------------------------------------------------------------
        /// <summary>Gets or sets the Line Link Codes.</summary>
        [Param("Line Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LineLinkCodes { get; set; }

        /// <summary>Gets or sets the Line Link Id.</summary>
        [Param("Line Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LineLinkId { get; set; }

        /// <summary>Gets or sets the Curve Link 2 Codes.</summary>
        [Param("Curve Link 2 Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string CurveLink2Codes { get; set; }

        /// <summary>Gets or sets the Curve Link 2 Id.</summary>
        [Param("Curve Link 2 Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string CurveLink2Id { get; set; }

        #endregion ---  Identity/Usage/Codes Properties  ---------------------------------------------------------------

        #region --  Calculation Properties  --------------------------------------------------------------------------
        /// <summary>Gets or sets the slope of the line.</summary>
        [Param("Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string LineSlope { get; set; }

        /// <summary>Gets or sets the Id of the point defining the slope of the line.</summary>
        [Param("Slope Reference Point Id", ParamAttribute.ParamTypeEnum.PointId, Category = "_References")]
        public string SlopeRefPoint { get; set; }
        #endregion --  Calculation Properties  -----------------------------------------------------------------------


        #region --  Logical Properties  ------------------------------------------------------------------------------
        /// <summary>Gets or sets whether to use the closest intersection</summary>
        [Param("Use Closest Intersection", ParamAttribute.ParamTypeEnum.BoolYesNo, false, Category = "Logical Properties")]
        public virtual string UseClosestIntersection { get; set; }


        #endregion --  Logical Properties  ---------------------------------------------------------------------------

        #region --  Output Properties  -------------------------------------------------------------------------------
        /// <summary>Gets or sets the Intersection Point Id.</summary>
        [Param("Intersection Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string IntPointId { get; set; }

        /// <summary>Gets or sets the IntPoint Codes.</summary>
        [Param("Intersection Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string IntPointCodes { get; set; }

        #endregion --  Output Properties  ----------------------------------------------------------------------------

        #region --  Interface Overrides  -----------------------------------------------------------------------------

        /// <summary>Gets the PropertyGridDisplayName for properties that get a new name.</summary>
        /// <param name="propertyName">Name of the property being examined.</param>
        /// <param name="NewDisplayName">The name of the property as it should show in Property Grids.</param>
        /// <returns>True if property needs to be renamed in Property Grids, false otherwise.</returns>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = String.Empty;
            switch (propertyName)
            {
                case "RefPoint":
                    NewDisplayName = "Curve Reference Point 1 Id"; break;

                case "RefPoint2":
                    NewDisplayName = "Curve Reference Point 2 Id"; break;

                case "IncludeLinks":
                    NewDisplayName = "Include Links"; break;

                case "LinkId":
                    NewDisplayName = "Curve Link 1 Id"; break;

                case "LinkCodes":
                    NewDisplayName = "Curve Link 1 Codes"; break;
            }
            return NewDisplayName != String.Empty;
        }

        /// <summary>Gets all reference point ids of the base geometry plus the slope reference point id.</summary>
        /// <returns>IEnumerable of string of all reference point ids.</returns>
        public override IEnumerable<string> GetMyRefPointIds()
        {
            return base.GetMyRefPointIds().Union(new string[] { SlopeRefPoint });
        }

        /// <summary>Saves tangent points to private vars for later use.</summary>
        /// <param name="tp0">The first tangent point in Cross-Section UVW space.</param>
        /// <param name="tp1">The second tangent point in Cross-Section UVW space.</param>
        protected override void CacheTanPoints(ISaPointBase tp0, ISaPointBase tp1)
        {
            _TanP0 = tp0; _TanP1 = tp1;
        }

        /// <summary>Gets the geometric representation of an element.</summary>
        /// <param name="Mode">The mode from which this request is being made. Add statements to your code to check
        /// the value of this flag(Design, Build, Render and PostBack would be handled differently if geometry for each
        /// were different but not for most uses.</param>
        /// <param name="SaRtUtils">A collection of delegates and application scope information for GSA subassemblies.</param>
        /// <param name="Points">OUTPUT: the set of points returned from the element.</param>
        /// <param name="Links">OUTPUT: the set of Links returned form the element.</param>
        /// <param name="Shapes">OUTPUT: the set of shapes returned form the element.</param>
        /// <returns>True if success, false if it failed.</returns>
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            //do the base call to get the fillet and end points
            bool retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            bool slopeSuccess = false;
            ISaPointBase sp = SaRtUtils.GetRefPoint()(SlopeRefPoint, out slopeSuccess);
            bool includeLinks = IncludeLinks.ToLowerInvariant().StartsWith("y");
            ISaPointBase intP = new SaPointBase();
            intP.Id = int.Parse(IntPointId);
            intP.GeometryId = this.GeometryId;
            intP.Codes = SaRtUtils.GetParamValue()(IntPointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
            intP.SetGeom(this);
            // The point exists only when both tangent points exist and the slope reference
            // resolved. Later math failures still clear it in the failed block.
            intP.Exists = !P0Exists || !P1Exists ? false : slopeSuccess;
            List<ISaPointBase> pts = new List<ISaPointBase>();
            pts.Add(intP);
            if (P0Exists && P1Exists)
            {
                if (slopeSuccess && !failed)
                {
                    double slope = 0;
                    double slopeToUse = 0;
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LineSlope, this.GetParentSubassembly(), 
                        SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out slope))
                    {
                        slopeToUse = slope;
                    }
                    else
                    {
                        failed = true;
                    }
                    // The slope is flipped by side, so a mirrored subassembly uses the reflected
                    // line. This is applied even after a parse failure, but in that case failed is
                    // set and the value is not used.
                    slopeToUse *= side;
                    if (!failed)
                    {
                        System.Windows.Vector v = new System.Windows.Vector(CtrPnt.X, CtrPnt.Y);
                        slope = 0;
                        double x1 = 1;
                        // The line direction is taken as (1, slope). A slope given as a ratio
                        // therefore always has a nonzero x step, so a vertical line cannot be
                        // expressed here.
                        double y1 = slopeToUse * x1;
                        System.Windows.Vector d = new System.Windows.Vector(x1, y1);
                        double Dr2 = d.LengthSquared;
                        Point PTmCp = sp.ToPoint();
                        PTmCp -= v;
                        // The direction vector is added to the centre-relative anchor point to get
                        // a second point on the line. pp1 and pp2 come out identical here.
                        Point pp1 = PTmCp + d;
                        Point pp2 = Point.Add(PTmCp, d);
                        // D is the two-dimensional cross product of the line's anchor point and a
                        // second point one direction step along it, both taken relative to the
                        // circle centre. Its magnitude divided by |d| is the distance from the
                        // centre to the line.
                        double D = PTmCp.X * pp2.Y - pp1.X * PTmCp.Y;
                        // This is the standard line-circle discriminant r²|d|² − D². A negative
                        // value means the line misses the circle, zero means it is tangent, and a
                        // positive value gives two crossings. With r = 2, d = (1,1) and D = 0 it
                        // is 4·2 − 0 = 8.
                        double discriminant = Math.Pow(r, 2) * Dr2 - Math.Pow(D, 2);
                        // crt is the sign of the direction's y component, taken as +1 when y is
                        // zero. It keeps the two roots ordered consistently, so a flat line (slope
                        // 0) still yields two distinct x values.
                        double crt = y1 < 0 ? -1 : 1;
                        if (discriminant < 0)
                        {
                            failed = true;
                        }
                        else
                        {
                            if (discriminant == 0)
                            {
                                double a = (D * y1) / Dr2;
                                double b = (-1 * D * x1) / Dr2;
                                // In the tangent case the point stays relative to the centre and v
                                // is never added back, unlike the two-root branch below. The
                                // on-arc test and the output both receive it in that
                                // centre-relative frame.
                                Point ip = new Point(a, b);
                                if (_IsPointOnArc(ip))
                                {
                                    intP.FromPoint(ip);
                                }
                                else
                                {
                                    failed = true;
                                }
                            }
                            else
                            {
                                double a = ((D * y1) + (crt * x1 * Math.Sqrt(discriminant))) / (Dr2);
                                double b = ((-1 * D * x1) + (Math.Abs(y1) * Math.Sqrt(discriminant))) / (Dr2);
                                double ax = ((D * y1) - (crt * x1 * Math.Sqrt(discriminant))) / (Dr2);
                                double bx = ((-1 * D * x1) - (Math.Abs(y1) * Math.Sqrt(discriminant))) / (Dr2);
                                Point ip1 = new Point(a, b);
                                Point ip2 = new Point(ax, bx);

                                // The roots were solved with the centre at the origin, so the
                                // centre offset is added back before the arc test and before
                                // output.
                                ip1 += v;
                                ip2 += v;

                                bool onArc1 = _IsPointOnArc(ip1);
                                bool onArc2 = _IsPointOnArc(ip2);
                                // When both roots lie on the arc, the choice is made by distance
                                // from the slope reference point. UseClosestIntersection "Yes"
                                // picks the nearer root, anything else picks the farther one, and
                                // equal distances pick ip2.
                                if (onArc1 && (onArc2 != false))
                                {
                                    System.Windows.Vector vipl1 = ip1 - sp.ToPoint();
                                    System.Windows.Vector vipl2 = ip2 - sp.ToPoint();
                                    bool useClosest = this.UseClosestIntersection.ToLowerInvariant().StartsWith("y");
                                    Point useIp;
                                    if (useClosest)
                                    {
                                        useIp = vipl1.Length < vipl2.Length ? ip1 : ip2;
                                    }
                                    else
                                    {
                                        useIp = vipl1.Length > vipl2.Length ? ip1 : ip2;
                                    }
                                    intP.FromPoint(useIp);
                                }
                                else if (onArc1)
                                {
                                    intP.FromPoint(ip1);
                                }
                                else if (onArc2)
                                {
                                    intP.FromPoint(ip2);
                                }
                                else
                                {
                                    failed = true;
                                }
                            }
                        }
                    }

                }
            }
            // On failure the intersection and both tangent points are reset to the origin and
            // marked non-existent. Deferred non-construction points are dropped and all links are
            // discarded. This branch dereferences the cached tangent points, so CacheTanPoints
            // must already have run during the base call.
            if (failed)
            {
                intP.FromPoint(new System.Windows.Point());
                intP.Exists = false;
                this._TanP0.FromPoint(new System.Windows.Point());
                this._TanP1.FromPoint(new System.Windows.Point());
                this._TanP0.Exists = false;
                this._TanP1.Exists = false;
                if (Links != null)
                {
                    // Construction points and non-deferred points are kept, so only the deferred
                    // output of the failed fillet is removed.
                    var pdel = Points.Where(p => p.IsDeferred && p.PointType != PointTypeEnum.ConstructionPoint).ToArray();
                    Points = Points.Except(pdel).ToArray();
                    Links = null;
                }

            }
            else
            {
                if (slopeSuccess && IncludeLinks.ToLowerInvariant().StartsWith("y"))//need to create links on either side of cord
                {
                    if (!Links.IsNullOrEmpty())
                    {
                        SaLinkBase l1 = new SaLinkBase();
                        l1.P0 = sp;
                        l1.P1 = intP;
                        l1.Codes = SaRtUtils.GetParamValue()(LineLinkCodes, this.GetParentSubassembly(), 
                            SaRtUtils.GetPoint(), -1, side);
                        l1.Id = int.Parse(LineLinkId);
                        l1.GeometryId = this.GeometryId;
                        l1.Exists = true;

                        SaLinkBase l0 = Links.First() as SaLinkBase;
                        List<ISaPointBase> mpdel = new List<ISaPointBase>();
                        bool onBoundry = false;
                        double tanTheta = CalcTheta(CtrPnt, intP.ToPoint());
                        bool onFirst = false;
                        // The swap writes to ThetaStart and ThetaEnd themselves, so the element's
                        // stored values stay swapped after this call returns.
                        if (this.IsReversed)
                        {
                            double tmp = ThetaStart;
                            ThetaStart = ThetaEnd;
                            ThetaEnd = tmp;
                        }
                        // backwards means the arc runs toward decreasing angle. The midpoints past
                        // the crossing are then those with angle at or below the crossing angle,
                        // instead of at or above it.
                        bool backwards = this.ThetaEnd < this.ThetaStart;
                        // Once the first midpoint at or past the crossing angle is found, it and
                        // every later midpoint move to the second curve link. This assumes the
                        // midpoints are in order along the arc.
                        foreach (var mid in l0.GetMidPoints())
                        {
                            double pTheta = CalcTheta(CtrPnt, mid.ToPoint());
                            if (onBoundry)
                            {
                                mpdel.Add(mid);
                            }
                            else if (backwards && pTheta <= tanTheta || !backwards && pTheta >= tanTheta)
                            {
                                // A midpoint lying exactly at the crossing angle duplicates the
                                // intersection point. It is still removed from the first link, but
                                // it is not copied to the second link.
                                onFirst = pTheta == tanTheta;
                                onBoundry = true;
                                mpdel.Add(mid);
                            }
                        }
                        l0.RemoveMidpoints(mpdel);
                        // The first curve link is shortened to end at the intersection. The second
                        // curve link then runs from the intersection to the second tangent point.
                        l0.P1 = intP;
                        if (onFirst)
                        {
                            mpdel.RemoveAt(0);
                        }

                        SaLinkBase l2 = new SaLinkBase();
                        l2.P0 = intP;
                        l2.P1 = this._TanP1;
                        l2.Codes = SaRtUtils.GetParamValue()(CurveLink2Codes, this.GetParentSubassembly(), 
                            SaRtUtils.GetPoint(), -1, side);
                        l2.Id = int.Parse(CurveLink2Id);
                        l2.GeometryId = this.GeometryId;
                        l2.Exists = true;
                        l2.AddMidpoints(mpdel);
                        Links = null;
                        // The output order is first curve link, second curve link, then the line
                        // link from the slope reference point to the intersection.
                        Links = new ISaLinkBase[3] { l0, l2, l1 };
                    }

                }
            }
            // Union drops duplicate references, so the intersection point is added once even if it
            // is already present.
            Points = Points.Union(pts).ToArray();
            // The tangent caches are cleared so that a later call cannot reuse points from this
            // evaluation.
            _TanP0 = null;
            _TanP1 = null;
            return retVal;
        }

        /// <summary>Determines whether a point is within the arc meaning it is between tanp0 and tanp1 inclusive.</summary>
        /// <param name="p">The point to test.</param>
        /// <returns>True if point is inside arc.</returns>
        private bool _IsPointOnArc(Point p)
        {
            Vector tanp0v = _TanP0.ToPoint() - CtrPnt;
            Vector tanp1v = _TanP1.ToPoint() - CtrPnt;
            Vector ptv = p - CtrPnt;

            // Angles are signed and measured in degrees from the first tangent direction, within
            // ±180°. The test therefore treats the arc as the shorter angular range between the
            // tangent directions, wherever it lies relative to the ±π cut.
            double atan0 = 0.0;
            double atan1 = Vector.AngleBetween(tanp0v, tanp1v);
            double atanp = Vector.AngleBetween(tanp0v, ptv);

            bool retVal = IsOnOrBetween(atan0, atanp, atan1);

            return retVal;
        }

        /// <summary>
        /// The check is inclusive at both ends and accepts the bounds in either order. With bounds
        /// 1 and 3, for example, the values 1, 2 and 3 are all inside.
        /// </summary>
        private bool IsOnOrBetween(double bound0, double testVal, double bound1)
        {
            bool retVal = false;
            if(bound0<bound1)
            {
                retVal = bound0<=testVal && testVal<=bound1;
            }
            else
            {
                retVal = bound1 <= testVal && testVal <= bound0;
            }
            return retVal;
        }

        /// <summary>Gets the Label Display Text for a link identified by Link Id and passed in by value.</summary>
        /// <param name="Id">ID of the link we want to get the value for.</param>
        /// <returns>A label string.</returns>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = string.Empty;
            System.Text.StringBuilder cl = null;
            if (Id == this.LinkId)
            {
                retVal = base.GetLinkLabelText(Id, GetPointCodesMethod);
            }
            else if (Id == this.CurveLink2Id)
            {
                cl = new StringBuilder();
                cl = cl.Append("[" + this.CurveLink2Id + "]");
                if (this.CurveLink2Codes.Trim() != String.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.CurveLink2Codes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    cl = cl.Append(" Codes: " + codes);
                }
                retVal = cl.ToString();
                cl.Length = 0;
                cl = null;
            }
            else if (Id == this.LineLinkId)
            {
                cl = new StringBuilder();
                cl = cl.Append("[" + this.LineLinkId + "]");
                if (this.LineLinkCodes.Trim() != String.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.LineLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    cl = cl.Append(" Codes: " + codes);
                }
                retVal = cl.ToString();
                cl.Length = 0;
                cl = null;
            }
            return retVal;
        }

        /// <summary>Gets all Link Ids for this geometry by calling GetMyLinkIds() from the base class and then
        /// adding the new ones.</summary>
        /// <returns>List of Link Ids.</returns>
        public override List<string> GetMyLinkIds()
        {
            return base.GetMyLinkIds().Union(new string[] { CurveLink2Id, LineLinkId }).ToList();
        }

        /// <summary>Set Ids for all links based on the passed in seed.</summary>
        /// <param name="seed">The number to start with.</param>
        public override void SetMyLinkIds(int seed)
        {
            // The ids come from a single seed in a fixed order: curve link 1, then curve link 2,
            // then the line link. GetLinkLabelText and OffsetLinkIds rely on this layout.
            LinkId = seed.ToString();
            CurveLink2Id = (seed + 1).ToString();
            LineLinkId = (seed + 2).ToString();
        }

        /// <summary>Offset link Ids (if needed) based on the provided parameters.</summary>
        /// <param name="Offset">Value to be added to Id.</param>
        /// <param name="StartAt">Bottom limit.</param>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int link;
            // Only the first link id is tested against StartAt. All three ids are then rebuilt as
            // consecutive values from the offset seed, so any custom gaps between them are lost.
            if (int.TryParse(LinkId, out link))
            {
                if (link >= StartAt)
                {
                    link += Offset;
                    SetMyLinkIds(link);
                }
            }
        }
        /// <summary>Gets all Points Ids for this geometry by calling GetMyPointIds() from the base class and then
        /// adding the new ones.</summary>
        /// <returns>List of Point Ids.</returns>
        public override List<string> GetMyPointIds()
        {
            return base.GetMyPointIds().Union(new string[] { IntPointId }).ToList();
        }


        /// <summary>Set Ids for all points based on the passed in seed.</summary>
        /// <param name="seed">The number to start with.</param>
        public override void SetMyPointIds(int seed)
        {
            // The point ids are consecutive: seed, seed+1, seed+2. The intersection point always
            // takes the third id.
            PointId = seed.ToString();
            Point2Id = (seed + 1).ToString();
            IntPointId = (seed + 2).ToString();
        }

        /// <summary>Offset Point Ids (if needed) based on the provided parameters.</summary>
        /// <param name="Offset">Value to be added to Id.</param>
        /// <param name="StartAt">Bottom limit.</param>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            int Pt2 = -1;
            if (int.TryParse(Point2Id, out Pt2))
            {
                if (Pt2 >= StartAt)
                {
                    Pt2 += Offset;
                    Point2Id = Pt2.ToString();
                    // The intersection id is rebuilt as Point2Id + 1 to keep it consecutive, and
                    // the base class then offsets the remaining ids.
                    IntPointId = (Pt2 + 1).ToString();
                }
            }
            base.OffsetPointIds(Offset, StartAt);
        }

        /// <summary>Gets the Label Display Text for a point identified by Point Id and passed in by value.</summary>
        /// <param name="Id">ID of the point we want to get the value for.</param>
        /// <returns>A label string.</returns>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = String.Empty;
            if (Id == IntPointId)
            {
                StringBuilder p = new StringBuilder();
                p = p.Append("(" + this.IntPointId + ")");
                if (this.IntPointCodes.Trim() != String.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.IntPointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    p = p.Append(" Codes: " + codes);
                }
                retVal = p.ToString();
                p.Length = 0;
                p = null;
            }
            else
            {
                retVal = base.GetPointLabelText(Id,GetPointCodesMethod);
            }
            return retVal;
        }

        /// <summary>Gets my GeometryTypeCode.</summary>
        /// <returns>A GeometryTypeCodeEnum.</returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IntersectFilletCurve;
        }
        #endregion --  Interface Overrides  --------------------------------------------------------------------------

    }
}
