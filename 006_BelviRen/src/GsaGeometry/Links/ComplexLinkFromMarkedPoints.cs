/*
 * Builds a complex link through marked points looked up at the current station, plus one center
 * point that sits outside the base class point list. GetGeometry fills _LinkPoints from the
 * evaluated marked point ids. In layout mode, when that leaves the list empty, it falls back to a
 * straight two-point segment built from the layout deltas. It then calls the base GetGeometry and
 * appends the center point to the returned points. GetMyPointIds, SetMyPointIds, OffsetPointIds
 * and GetPointLabelText each handle CenterPointId apart from the base ids, so the center point is
 * numbered, shifted and labelled together with the link's own points.
 */
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using LayoutGeometryHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace BelviRen.GsaGeometry.Links
{
    [Serializable()]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(BelviRen.Enumerations.GeometryTypeCodeEnum.ComplexLinkFromMarkedPoints)]
    public class ComplexLinkFromMarkedPoints : ComplexLinkWithRefPointBase
    {
        /// <summary>
        /// Expression that evaluates to comma-separated marked point ids; points are added to the
        /// link in the listed order.
        /// </summary>
        [Param("Marked Point List", ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Codes")]
        public string MarkedPointList {
            get;
            set;
        }

        /// <summary>
        /// Expression that evaluates to the marked point id that places the center point whenever
        /// the layout fallback is not used.
        /// </summary>
        [Param("Center Marked Point", ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Codes")]
        public string CenterMarkedPoint
        {
            get;
            set;
        }

        /// <summary>
        /// Id of the center point, held as text and parsed with int.Parse in GetGeometry; the
        /// constructor default is "-1".
        /// </summary>
        [Param("Center Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string CenterPointId
        {
            get;
            set;
        }

        /// <summary>
        /// Codes used only in the center point's label text.
        /// </summary>
        [Param("Center Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string CenterPointCodes
        {
            get;
            set;
        }

        /// <summary>
        /// Start delta offset and elevation are added to the origin to give the fallback segment's
        /// first point.
        /// </summary>
        [Param("Layout Start Point Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutStartPointDeltaOffset
        {
            get;
            set;
        }

        [Param("Layout Start Point Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutStartPointDeltaElevation
        {
            get;
            set;
        }

        /// <summary>
        /// End deltas are added to the start point, not to the origin, to give the fallback's
        /// second point. The default end offset of 1 keeps the two points apart when every other
        /// delta is 0.
        /// </summary>
        [Param("Layout End Point Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutEndPointDeltaOffset
        {
            get;
            set;
        }

        [Param("Layout End Point Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutEndPointDeltaElevation
        {
            get;
            set;
        }

        /// <summary>
        /// Rebuilt by each GetGeometry call and returned by GetLinkPoints.
        /// </summary>
        private List<Point> _LinkPoints = new List<Point>();

        public ComplexLinkFromMarkedPoints()
            : base()
        {
            this.MarkedPointList = string.Empty;
            this.CenterMarkedPoint = string.Empty;
            this.CenterPointCodes = string.Empty;
            this.CenterPointId = "-1";
            this.LayoutStartPointDeltaElevation = "0";
            this.LayoutStartPointDeltaOffset = "0";
            this.LayoutEndPointDeltaElevation = "0";
            this.LayoutEndPointDeltaOffset = "1";
        }

        public override bool GetGeometry(
            BelviRen.Enumerations.SaMode Mode, 
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, 
            out IEnumerable<ISaLinkBase> Links, 
            out IEnumerable<ISaShapeBase> Shapes)
        {
            this._LinkPoints.Clear();
            bool refFound = false;
            this.OriginOverride = SaRtUtils.GetRefPoint()(this.RefPoint, out refFound);
            this.OriginExistsOverride = refFound;

            bool suppressLayoutGeometry = false;
            Vector layoutGeomLocalOffsetV = new Vector();
            double side = SaRtUtils.GetSide()();

            if (refFound) // IF the attachment point is found
            {
                // Marked points are gathered only when GetHostIsSaS reports false; otherwise the
                // list stays empty at this point.
                if (!SaRtUtils.GetHostIsSaS()()) // AND the VSS runtime engine is not the host
                {
                    // construct the linkpoint list from the expression which evaluates to point ids, separated by comma
                    string ids = SaRtUtils.GetParamValue()(this.MarkedPointList, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
                    // Each id is trimmed and looked up at the current station. Splitting always
                    // yields at least one entry, so the list is non-empty whenever this branch
                    // runs.
                    string[] idsA = ids.Split(",".ToCharArray()).Select(s => s.Trim()).ToArray();
                    foreach (string id in idsA)
                    {
                        Point ptemp = new Point();
                        SaRtUtils.GetMarkedPoint()(id, SaRtUtils.GetCurrentStation()(), out ptemp);

                        this._LinkPoints.Add(ptemp);
                    }
                }

                // If in layout geometry mode, suppress drawing the linkpoints - instead this link will be linear based on the delta points
                if (Mode == SaMode.Layout && this._LinkPoints.Count == 0)
                {
                    // Reached only in layout mode with no marked points, which here means the host
                    // check skipped gathering. Both the segment and the center point are then
                    // taken from the evaluated deltas.
                    suppressLayoutGeometry = true;
                    double llsdo = 0;
                    double llsde = 0;
                    double lledo = 0;
                    double lledl = 0;

                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutStartPointDeltaOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out llsdo);
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutStartPointDeltaElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out llsde);
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutEndPointDeltaOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out lledo);
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutEndPointDeltaElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out lledl);
                    var layoutLocalOffsetV = new Vector(llsdo, llsde);
                    var layoutLocalOffsetV2 = new Vector(lledo, lledl);

                    this._LinkPoints.Add(this.OriginOverride.ToPoint() + layoutLocalOffsetV);
                    this._LinkPoints.Add(this.OriginOverride.ToPoint() + layoutLocalOffsetV + layoutLocalOffsetV2);
                    // Division binds before addition, so this is the start offset plus half the
                    // end delta, which is the segment midpoint relative to the origin. With the
                    // defaults, the start (0,0) and end delta (1,0) give points at the origin and
                    // at origin+(1,0), with the center at origin+(0.5,0).
                    layoutGeomLocalOffsetV = layoutLocalOffsetV + layoutLocalOffsetV2 / 2;
                }
            }

            IEnumerable<ISaPointBase> pts;
            // The base geometry is built first and the center point is appended after its points,
            // so the center point is the last entry in Points.
            bool retVal = base.GetGeometry(Mode, SaRtUtils, out pts, out Links, out Shapes);

            List<ISaPointBase> ptl = pts.ToList();
            pts = null;

            // ADD THE CENTER POINT
            SaPointBase cp = new SaPointBase();

            // int.Parse throws if CenterPointId is not an integer; SetMyPointIds writes a plain
            // number into it.
            cp.Id = int.Parse(this.CenterPointId);
            cp.GeometryId = this.GeometryId;
            cp.SetGeom(this);
            // The center point exists only when the reference point was found; otherwise it is
            // still created, at OriginOverride.
            cp.Exists = refFound;
            if (refFound)
            {
                Point ptemp = new Point();
                // With the layout fallback, the center sits at the segment midpoint. In every
                // other found case, including an empty link list, it comes from the evaluated
                // CenterMarkedPoint looked up at the current station.
                if (suppressLayoutGeometry)
                {
                    ptemp = this.OriginOverride.ToPoint() + layoutGeomLocalOffsetV;
                }
                else
                {
                    string id = SaRtUtils.GetParamValue()(this.CenterMarkedPoint, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
                    SaRtUtils.GetMarkedPoint()(id.Trim(), SaRtUtils.GetCurrentStation()(), out ptemp);
                }

                cp.FromPoint(ptemp);
            }
            else
            {
                cp.FromPoint(this.OriginOverride.ToPoint());
            }
            ptl.Add(cp);

            Points = ptl;
            return retVal;
        }

        protected override IEnumerable<Point> GetLinkPoints()
        {
            return this._LinkPoints;
        }

        protected override BelviRen.Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return BelviRen.Enumerations.GeometryTypeCodeEnum.ComplexLinkFromMarkedPoints;
        }

        public override IEnumerable<string> FindErrors()
        {
            List<string> Errors = new List<string>();
            IEnumerable<string> BaseErrors = base.FindErrors();

            // A blank list is an error. Otherwise, unless the trimmed list starts with a
            // backslash, it needs at least two comma-separated entries: "12" fails and "12,14"
            // passes. Entries are counted before trimming, so "12," also counts as two.
            if (this.MarkedPointList.Trim() == string.Empty)
            {
                Errors.Add(BelviRen.Properties.Resources.MarkedPointListRequiredNotSpecified);
            }
            else if (
                (!this.MarkedPointList.Trim().StartsWith("\\"))
                && this.MarkedPointList.Split(",".ToCharArray()).Count() < 2
                )
            {
                Errors.Add(BelviRen.Properties.Resources.MarkedPointListMustContainAtLeastTwo);
            }

            // Base errors come after this class's own errors.
            if (BaseErrors != null && BaseErrors.Count() > 0)
            {
                Errors.AddRange(BaseErrors);
            }

            return Errors;
        }

        public override List<string> GetMyPointIds()
        {
            // ComplexLinksFromMarkedPointes have a center point associated with them which is not part of the
            // base class point list.  It does need to be included as it is an actual point on the drawing and
            // must be validated and have its Id set where necessary.
            List<string> idl = base.GetMyPointIds();
            // The center id is appended after the base ids, the same order in which SetMyPointIds
            // numbers it.
            idl.Add(this.CenterPointId);
            return idl;
        }

        public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = string.Empty;

            // The id is compared as text, so only an exact string match gets the center label.
            if (Id == this.CenterPointId)
            {
                System.Text.StringBuilder stb = new System.Text.StringBuilder();
                // The label is the id in parentheses, followed by " Codes: " and the evaluated
                // codes when CenterPointCodes is not blank.
                stb = stb.Append("(" + this.CenterPointId + ")");

                // this.CenterPointCodes gives codes to the center point, which are used to identify it in the SaS_GINTel module...
                if (this.CenterPointCodes != null && this.CenterPointCodes.Trim() != string.Empty)
                {
                    // The codes are evaluated with no point and a side of 1.
                    string tcs = GsaGeometryHelper.GetParamValueGseLayout(this.CenterPointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    stb = stb.Append(" Codes: " + tcs);
                }
                retVal = stb.ToString();
                stb.Length = 0;
                stb = null;
            }
            else
            {
                retVal = base.GetPointLabelText(Id, GetPointCodesMethod);
            }

            return retVal;
        }

        public override void SetMyPointIds(int seed)
        {
            base.SetMyPointIds(seed);
            // With seed 10 and three base ids, the center point gets id 13, the value just past
            // the base count from the seed.
            seed += base.GetMyPointIds().Count; // make sure to increment the ID list for these in local list
            this.CenterPointId = seed.ToString();
        }

        public override void OffsetPointIds(int Offset, int StartAt)
        {
            base.OffsetPointIds(Offset, StartAt);

            int str = -1;
            // The center id shifts only when it parses and is at or above StartAt. With StartAt 12
            // and Offset 5, 13 becomes 18, while 11 stays as it is, and so does the default -1
            // when StartAt is 0.
            if (int.TryParse(this.CenterPointId, out str) && str >= StartAt)
            {
                str += Offset;
                this.CenterPointId = str.ToString();
            }
        }
    }
}
