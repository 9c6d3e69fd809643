/*
 * Builds a curb cross-section around one reference point. The result is two named points (flowline
 * and back of curb), an upper and a lower link traced through masked intermediate points, and an
 * optional closed shape. CurbBase.GetGeometry reads the side and origin, then asks the derived
 * class's GetPointsImplement for two point chains. It turns the chains into masked points, links
 * and a shape, moving the named points onto the profile. Curb_CaltransTypeA1_6 turns its dimension
 * parameters into those chains with two rounded corners, and Curb_CaltransTypeA1_8 only changes
 * its default dimensions. The remaining overrides keep the extra point, link and shape IDs in step
 * for labels, renumbering and seeding.
 */
using SybeTraAppUtils.Collections;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.MicroCad;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;


namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>
    /// Abstract curb geometry whose GetGeometry holds all the output assembly; a derived class
    /// supplies only the profile chains through GetPointsImplement.
    /// </summary>
    [Serializable]
    [GeometrySubcategory("Structural")]
    public abstract class CurbBase : PointGeometryBase
    {
        /// <summary>
        /// IDs start as "-1" until SetMyPointIds, SetMyLinkIds and SetMyShapeIds assign real ones.
        /// The dxFromVert default matches the initial UnadjPosDxFromVert.
        /// </summary>
        public CurbBase()
        {
            UpperLinkCodes = "TopCurb";
            UpperLinkId = "-1";
            LowerLinkCodes = string.Empty;
            LowerLinkId = "-1";
            ShapeCodes = "Curb";  // Shape code as expected by SSA
            ShapeId = "-1";
            OmitShape = "No";

            BackPointId = "-1";
            BackPointCodes = "BackOfCurb";

            PointCodes = "Flowline";
            dxFromVert = "0.0001";
        }

        /// <summary>
        /// Handled alongside the inherited PointId in labels, ID lists, offsetting and seeding, so
        /// the curb owns two point IDs.
        /// </summary>
        [Param("Back Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string BackPointId { get; set; }

        [Param("Back Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes", ForceDefaultValueOnNew = true)]
        public string BackPointCodes { get; set; }

        [Param("Upper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string UpperLinkId { get; set; }

        [Param("Upper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes", ForceDefaultValueOnNew = true)]
        public string UpperLinkCodes { get; set; }

        [Param("Lower Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LowerLinkId { get; set; }

        [Param("Lower Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes", ForceDefaultValueOnNew = true)]
        public string LowerLinkCodes { get; set; }

        [Param("Shape Id", ParamAttribute.ParamTypeEnum.ShapeId, true, Category = "_Identity")]
        public string ShapeId { get; set; }

        [Param("Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes", ForceDefaultValueOnNew = true)]
        public string ShapeCodes { get; set; }

        /// <summary>
        /// Only a value whose lowercase form starts with "y" suppresses the shape in GetGeometry;
        /// any other text keeps it.
        /// </summary>
        [Param("Omit Shape", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string OmitShape { get; set; }

        /// <summary>
        /// Resolved per call in GetGeometry, and its absolute value is stored in
        /// UnadjPosDxFromVert, so the sign entered here is ignored.
        /// </summary>
        [Param("Offset From Vertical", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category="Geometry")]
        public virtual string dxFromVert { get; set; }

        /// <summary>
        /// Origin and OriginExists hold the reference point of the current GetGeometry call.
        /// </summary>
        protected bool OriginExists = false;
        protected ISaPointBase Origin = new SaPointBase();
        /// <summary>
        /// Set from the runtime at the start of each GetGeometry call; derived profiles multiply
        /// horizontal widths by it to mirror the curb.
        /// </summary>
        protected double side = 1.0;
        /// <summary>
        /// Overwritten only when dxFromVert parses, so a failed parse keeps the value from the
        /// initializer or an earlier call.
        /// </summary>
        protected double UnadjPosDxFromVert = 0.0001;

        /// <summary>
        /// Must return two chains. Element 0 runs from the outer back corner back toward the
        /// origin, and element 1 runs from the origin side to the back of curb, with its last point
        /// being the back-of-curb location. An empty element 1 means the profile failed, and
        /// FlowlinePointIdx indexes element 1 or is negative to leave the flowline on the origin.
        /// </summary>
        protected abstract IEnumerable<Point>[] GetPointsImplement(SubassemblyRuntimeUtilities SaRtUtils, out int FlowlinePointIdx);

        public override bool AllowAddLink()
        {
            return false;
        }

        public override bool ExcludeOutputParams()
        {
            return true;
        }

        /// <summary>
        /// Renames only PointId and PointCodes for display and returns true for them; every other
        /// property keeps its own name and returns false.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            bool retVal = true;
            if (propertyName == "PointId")
            {
                NewDisplayName = "FlowLine Point Id";
            }
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "FlowLine  Point Codes";
            }
            else
            {
                NewDisplayName = propertyName;
                retVal = false;
            }
            return retVal;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Always returns true. Points always holds the flowline and back-of-curb points, while
        /// Links and Shapes are null unless the origin exists and the profile was built.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Side and Origin must be stored before GetPointsImplement runs, because the derived
            // profile reads both fields.
            this.side = SaRtUtils.GetSide().Invoke();
            Origin = SaRtUtils.GetRefPoint().Invoke(this.RefPoint,out OriginExists);
            SaPointBase FL = new SaPointBase();
            FL.Exists = this.OriginExists;
            FL.GeometryId = this.GeometryId;
            FL.Id = Int32.Parse(this.PointId);
            FL.FromPoint(Origin.ToPoint());
            // RefPoint and the ID strings go through Int32.Parse, so a non-integer value raises
            // FormatException here rather than producing a missing point.
            FL.Codes = SaRtUtils.GetParamValue().Invoke(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), this.side );
            FL.SetGeom(this);
            SaPointBase BOC = new SaPointBase();
            BOC.Exists = this.OriginExists;
            BOC.GeometryId = this.GeometryId;
            BOC.Id = Int32.Parse(this.BackPointId);
            BOC.FromPoint(Origin.ToPoint());
            BOC.Codes = SaRtUtils.GetParamValue().Invoke(this.BackPointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), this.side);
            BOC.SetGeom(this);
            List<SaPointBase> pointslist = new List<SaPointBase>();
            pointslist.Add(FL);
            pointslist.Add(BOC);
            
            // FL and BOC start on the reference point with its existence flag; the profile below
            // then repositions them.
            if (OriginExists)
            {
                // Set Independent Variables ...
                double dFromVert = 0.0;
                // When the resolved text does not parse, UnadjPosDxFromVert is left unchanged.
                if ( ConversionUtils.TryParseDouble( SaRtUtils.GetParamValue().Invoke( this.dxFromVert, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side ), out dFromVert ) )
                {
                    UnadjPosDxFromVert = Math.Abs ( dFromVert );
                }

                // Get Profile Points...
                int FlowlinePointIdx = -1;
                IEnumerable<Point>[] profilePoints = GetPointsImplement(SaRtUtils,out FlowlinePointIdx);
                
                
                List<SaPointBase> CurbPointList = new List<SaPointBase>();
                List<SaPointBase> BackCurbPointList = new List<SaPointBase>();
                // The derived classes leave both lists empty when the fillet fails; then, as without
                // an origin, no back-of-curb point, links or shape are made.
                bool isProfileCreated = this.OriginExists && profilePoints[1].Count() > 0;
                // Failure path: the flowline keeps the origin position and existence, the
                // back-of-curb point is marked missing, and nothing else is emitted.
                if (!isProfileCreated)
                {
                    BOC.Exists = false;
                    Points = pointslist.Cast<ISaPointBase>().ToArray();
                    Links = null;
                    Shapes = null;
                    return true;
                }
                // A negative index keeps the flowline on the origin, which is the case for the
                // Caltrans profiles since they never set it.
                FL.FromPoint( FlowlinePointIdx < 0 ? Origin.ToPoint() : profilePoints[1].ElementAt( FlowlinePointIdx ) );
                // Every element-0 point becomes a masked point with Id -2, so it feeds the links
                // without being a named output point.
                for ( int i = 0; i < profilePoints[0].Count(); i++ )
                {
                    SaPointBase newPt = new SaPointBase();
                    newPt.Exists = isProfileCreated;
                    newPt.GeometryId = this.GeometryId;
                    newPt.Id = -2;
                    newPt.FromPoint( profilePoints[0].ElementAt( i ) );
                    newPt.SetGeom( this );
                    newPt.PointType = PointTypeEnum.Masked;
                    CurbPointList.Add( newPt );
                }
                // The last element-1 point is skipped here because it is used only as the
                // back-of-curb position.
                for ( int i = 0; i < profilePoints[1].Count() -1 ; i++ )
                {
                    SaPointBase newPt = new SaPointBase();
                    newPt.Exists = isProfileCreated;
                    newPt.GeometryId = this.GeometryId;
                    newPt.Id = -2;
                    newPt.FromPoint( profilePoints[1].ElementAt( i ) );
                    newPt.SetGeom( this );
                    newPt.PointType = PointTypeEnum.Masked;
                    BackCurbPointList.Add( newPt );
                }
                BOC.Exists = isProfileCreated;
                BOC.FromPoint(profilePoints[1].Last());

                pointslist.AddRange(CurbPointList);
                pointslist.AddRange(BackCurbPointList);

                List<ISaLinkBase> LinkList = new List<ISaLinkBase>();
                SaLinkBase UpperLink = new SaLinkBase();
                UpperLink.Id = Int32.Parse(this.UpperLinkId);
                UpperLink.Codes = SaRtUtils.GetParamValue().Invoke(this.UpperLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), this.side);
                UpperLink.GeometryId = this.GeometryId;
                // Hidden when the trimmed uppercase value starts with "Y", or when the untrimmed
                // uppercase value starts with "T".
                UpperLink.IsHidden = this.IsHidden.ToUpper().Trim().StartsWith("Y") || this.IsHidden.ToUpper().StartsWith("T");
                UpperLink.Exists = isProfileCreated;
                // The upper link runs from the origin to the last masked back-curb point. That
                // point is removed from the list before AddMidpoints so it is not also a midpoint.
                // For A1_6 the link ends at pt6 and the back-of-curb point sits TauDrop above it.
                UpperLink.P0 = Origin;
                UpperLink.P1 = BackCurbPointList.Last();
                BackCurbPointList.RemoveAt(BackCurbPointList.Count - 1);
                UpperLink.LinkType = LinkTypeEnum.Normal;
                UpperLink.AddMidpoints(BackCurbPointList.ToArray());
                LinkList.Add(UpperLink);
                SaLinkBase LowerLink = new SaLinkBase();
                LowerLink.Id = Int32.Parse(this.LowerLinkId);
                LowerLink.Codes = SaRtUtils.GetParamValue().Invoke(this.LowerLinkCodes, this.GetParentSubassembly(),SaRtUtils.GetPoint(),Int32.Parse(this.RefPoint), this.side );
                LowerLink.GeometryId = this.GeometryId;
                LowerLink.IsHidden = this.IsHidden.ToUpper().Trim().StartsWith("Y") || this.IsHidden.ToUpper().StartsWith("T");
                LowerLink.Exists = isProfileCreated;
                LowerLink.P1 = Origin;
                // The lower link starts at the first element-0 point and ends at the origin; the
                // remaining points become midpoints. With the upper link this closes the outline,
                // for A1_6 going origin → … → pt6 → pt5 → pt3 → origin.
                LowerLink.P0 = CurbPointList.First();
                CurbPointList.RemoveAt(0);
                LowerLink.LinkType = LinkTypeEnum.Normal;
                LowerLink.AddMidpoints(CurbPointList.ToArray());
                LinkList.Add(LowerLink);
                Links = LinkList.ToArray();
                // Hookup corners in shape if not omitted from getting output...
                if ( !OmitShape.ToLower().StartsWith("y") )
                {
                    SaShapeBase SS1 = new SaShapeBase();
                    SS1.GeometryId = this.GeometryId;
                    SS1.Id = Int32.Parse(this.ShapeId);
                    // Shape codes are resolved with int.MaxValue in place of the parsed RefPoint,
                    // and the side is fetched from the runtime again instead of using the stored
                    // field.
                    SS1.Codes = SaRtUtils.GetParamValue().Invoke(this.ShapeCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, SaRtUtils.GetSide().Invoke());
                    SS1.Exists = isProfileCreated;
                    // The shape is built from both links, so it exists only when they do.
                    SS1.SetSaLinks(LinkList);
                    Shapes = new ISaShapeBase[] { SS1 };
                }
                else
                {
                    Shapes = null;
                }
            }
            else
            {
                // Without an origin, the flowline and back-of-curb points are still returned, both
                // flagged as not existing.
                Links = null;
                Shapes = null;
            }
            Points = pointslist.Cast<ISaPointBase>().ToArray();
            return true;
        }

        /// <summary>
        /// A back-point label reads "(id)", plus " Codes: …" when the code list is not blank; any
        /// other ID is delegated to the base label.
        /// </summary>
        public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string LabelText = string.Empty;
            if (Id == BackPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + BackPointId + ")");
                if (BackPointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(BackPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                LabelText = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else
            {
                LabelText = base.GetPointLabelText(Id, GetPointCodesMethod);
            }
            return LabelText;
        }

        /// <summary>
        /// Link labels use square brackets. An ID that matches neither link yields an empty string,
        /// with no fallback to the base class.
        /// </summary>
        public override string GetLinkLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string LabelText = string.Empty;
            if (Id == this.UpperLinkId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("[" + this.UpperLinkId + "]");
                if (this.UpperLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.UpperLinkCodes, this.GetParentSubassembly(),null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                LabelText = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.LowerLinkId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("[" + this.LowerLinkId + "]");
                if (this.LowerLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.LowerLinkCodes, this.GetParentSubassembly(),null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                LabelText = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return LabelText;
        }

        /// <summary>
        /// Shape labels use braces, and an unmatched ID gives an empty string.
        /// </summary>
        public override string GetShapeLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string LabelText = string.Empty;
            if (Id == this.ShapeId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("{" + this.ShapeId + "}");
                if (this.ShapeCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.ShapeCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                LabelText = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return LabelText;
        }

        /// <summary>
        /// Union removes duplicates, so a back-point ID equal to PointId appears only once.
        /// </summary>
        public override List<string> GetMyPointIds()
        {
            return base.GetMyPointIds().Union(new string[] { this.BackPointId }).ToList();
        }
        public override List<string> GetMyLinkIds()
        {
            return (new string[] { this.UpperLinkId, this.LowerLinkId }).ToList(); 
        }
        public override List<string> GetMyShapeIds()
        {
            return (new string[] { this.ShapeId }).ToList();
        }
        /// <summary>
        /// Adds Offset only to IDs at or above StartAt, and leaves non-numeric IDs untouched. The
        /// base call then handles the inherited PointId the same way.
        /// </summary>
        public override void OffsetPointIds(Int32 Offset, Int32 StartAt)
        {
            Int32 tempId = -1;
            if ( Int32.TryParse( this.BackPointId, out tempId ) ) 
            {
                if (tempId >= StartAt)
                {
                    tempId += Offset;
                    this.BackPointId = tempId.ToString();
                }
            }
            base.OffsetPointIds(Offset, StartAt);
        }
        /// <summary>
        /// Applies the same rule to the lower and upper link IDs separately; one can shift while
        /// the other stays below StartAt.
        /// </summary>
        public override void OffsetLinkIds(Int32 Offset, Int32 StartAt)
        {
            Int32 tempId = -1;
            if (Int32.TryParse(this.LowerLinkId, out tempId)) 
            {
                if (tempId >= StartAt)
                {
                    tempId += Offset;
                    this.LowerLinkId = tempId.ToString();
                }
            }
            if (Int32.TryParse(this.UpperLinkId, out tempId))
            {
                if (tempId >= StartAt)
                {
                    tempId += Offset;
                    this.UpperLinkId = tempId.ToString();
                }
            }
        }
        public override void OffsetShapeIds(Int32 Offset, Int32 StartAt)
        {
            Int32 tempId = -1;
            if (Int32.TryParse(this.ShapeId, out tempId)) 
            {
                if (tempId >= StartAt)
                {
                    tempId += Offset;
                    this.ShapeId = tempId.ToString();
                }
            }
        }

        // Override these to automatically set point associated Ids 
        public override void SetMyPointIds(Int32 seed)
        {
            // Seed 10 gives flowline 10 and back point 11, so the caller should reserve two
            // consecutive point IDs.
            this.PointId = seed.ToString();
            this.BackPointId = (seed + 1).ToString();
        }
        public override void SetMyLinkIds(Int32 seed)
        {
            // Seed 20 gives upper link 20 and lower link 21.
            this.UpperLinkId = seed.ToString();
            seed += 1;
            this.LowerLinkId = seed.ToString();

        }
        public override void SetMyShapeIds(Int32 seed)
        {
            this.ShapeId = seed.ToString();
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

    }

    /// <summary>
    /// Caltrans A1-6 curb profile. Defaults are a 14" total height H1, a 6" exposed height H2, 7.5"
    /// top width W1, a 1.5" face batter W2 and 0.5" corner radius R.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.BasicEdition)]
    [GeometrySubcategory("CalTrans")]
    [GeometryTypeCode(BelviRen.Enumerations.GeometryTypeCodeEnum.Curb_CaltransTypeA1_6)]
    public class Curb_CaltransTypeA1_6 : CurbBase
    {
        /// <summary>
        /// BackCurbDz copies the R string, so by default the back-of-curb point sits one radius
        /// above the rounded back corner.
        /// </summary>
        public Curb_CaltransTypeA1_6()
        {
            H1 = "14\"";
            H2 = "6\"";
            W1 = "7.5\"";
            W2 = "1.5\"";
            R = "0.5\"";
            NumSegs = "4";
            this.BackCurbDz = R;
            this.ShapeCodes = "CurbTypeA1-6";
        }

        [Param("H1", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string H1 { get; set; }

        [Param("H2", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string H2 { get; set; }

        [Param("W1", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string W1 { get; set; }

        [Param("W2", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string W2 { get; set; }

        [Param("R", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string R { get; set; }

        [Param("Number of Curve Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
        public string NumSegs { get; set; }
        [Param("Back of Curb Vertical Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string BackCurbDz { get; set; }
        /// <summary>
        /// Keeps the base locks and, outside the Professional and Ultimate editions, also locks the
        /// dimension parameters; NumSegs stays editable in every edition.
        /// </summary>
        public override IEnumerable<string> GetLockedProperties(FeatureSetEnum featureSet)
        {
            IEnumerable<string> baseLocked = base.GetLockedProperties(featureSet);
            var GetLockedProperties = new List<string>();
            if (!baseLocked.IsNullOrEmpty())
            {
                GetLockedProperties.AddRange(baseLocked);
            }
            if (featureSet != FeatureSetEnum.ProfessionalEdition &&
                featureSet != FeatureSetEnum.UltimateEdition)
            {
                GetLockedProperties.Add("H1");
                GetLockedProperties.Add("H2");
                GetLockedProperties.Add("W1");
                GetLockedProperties.Add("W2");
                GetLockedProperties.Add("R");
                GetLockedProperties.Add("BackCurbDz");
            }

            return GetLockedProperties.ToArray();
        }
        /// <summary>
        /// Fills both chains only when the face fillet succeeds. Otherwise it returns two empty
        /// lists, which CurbBase treats as a failed profile.
        /// </summary>
        protected override IEnumerable<Point>[] GetPointsImplement(SubassemblyRuntimeUtilities SaRtUtils, out int FlowlinePointIdx)
        {
            List<Point> CurbPoints = new List<Point>();
            List<Point> BackCurbPoints = new List<Point>();
            IEnumerable<Point>[] retVal = new IEnumerable<Point>[] { CurbPoints, BackCurbPoints };
            double TauCurbHeight = 0.0;
            double TightCurbHeight = 0.0;
            double dWidth = 0.0;
            double bWidth = 0.0;
            double dRadius = 0.0;
            double TauDrop = 0.0;
            double parsedVal = 0.0;

            FlowlinePointIdx = -1;

            // Heights and radius use absolute values, so a negative entry behaves like a positive
            // one; a failed parse leaves the value at zero.
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(H1, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(RefPoint), side), out parsedVal))
            {
                TauCurbHeight = Math.Abs(parsedVal);
            }
            parsedVal = 0.0;
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(H2, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(RefPoint), side), out parsedVal))
            {
                TightCurbHeight = Math.Abs(parsedVal);
            }
            parsedVal = 0.0;


            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.R, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out parsedVal))
            {
                dRadius = Math.Abs(parsedVal);
            }

            parsedVal = 0.0;

            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.W1, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out parsedVal))
            {
                // Widths keep their sign and are multiplied by side, so the profile mirrors for
                // side -1.
                dWidth = this.side * parsedVal;
            }

            parsedVal = 0.0;

            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(W2, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(RefPoint), side), out parsedVal))
            {
                bWidth = side * parsedVal;
            }

            parsedVal = 0.0;
            // Defaults to 4 segments when NumSegs does not parse. A parsed value is made positive
            // and raised to at least 2, so 0.5 becomes 2.
            double dSegs = 4;
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.NumSegs, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out parsedVal))
            {
                dSegs = Math.Abs(parsedVal);
                if ( dSegs < 2 )
                {
                    dSegs = 2;
                }
            }
            Vector cornerOffset = new Vector(bWidth, TightCurbHeight);
            // Rise over run of the curb face, not an angle: 6 / 1.5 = 4 for the A1-6 defaults.
            // With zero batter it becomes ±9999, signed by the width, to stand for a near-vertical
            // face.
            double dCurbSlopeRadians = (bWidth == 0.0) ? (dWidth / Math.Abs(dWidth)) * 9999 : TightCurbHeight / bWidth;

            Point p0 = Origin.ToPoint();

            Point fcArcCenter = new Point(0.0, 0.0);
            Point fcArcStart = new Point(0.0, 0.0);
            Point fcArcEnd = new Point(0.0, 0.0);
            Point fcPoint = new Point(0.0, 0.0);

            // Point on the top surface used for the fillet. For side 1 with the A1-6 defaults it
            // is p0 + (1.5 + (7.5 - 1.5) / 2, 6) = p0 + (4.5, 6).
            Point p1 = p0 + cornerOffset + (new Vector(((dWidth - bWidth) / 2.0), 0.0));

            // Fillets the face line of slope dCurbSlopeRadians against a zero-slope line with
            // radius R; a false result skips every point below.
            if ( GsaGeometryHelper.FilletCurve( p0, p1, dCurbSlopeRadians, 0.0, dRadius, out fcArcCenter, out fcArcStart, out fcArcEnd,out fcPoint ) )
            {
                parsedVal = 0.0;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(BackCurbDz, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(RefPoint), side), out parsedVal))
                {
                    // Not made absolute, so a negative BackCurbDz places the back-of-curb point
                    // below pt6.
                    TauDrop = parsedVal;
                }
                // The arc center is added to the chain only when it lies above the origin's
                // elevation.
                if ( fcArcCenter.Y > p0.Y )
                {
                    BackCurbPoints.Add( fcArcCenter );
                }
                BackCurbPoints.AddRange( GsaGeometryHelper.SweepCurve( dRadius, fcArcEnd, fcArcCenter, fcArcStart, dSegs ).ToArray() );
                BackCurbPoints.Add(fcArcStart);
                // The small vertical offset takes the sign of dWidth, so it always points toward
                // the back of the curb.
                double tempdpos = UnadjPosDxFromVert * dWidth / Math.Abs(dWidth);
                Vector cornerOffset2 = new Vector(tempdpos, TightCurbHeight - TauCurbHeight);
                // Traced for side 1 with the A1-6 defaults: pt3 = p0 + (0.0001, -8), pt5 = p0 +
                // (7.4999, -8), pt6 = p0 + (7.5, 5.5), pt7 = p0 + (7.0, 6.0) and pt8 = p0 + (7.0,
                // 5.5).
                Point pt3 = p0 + cornerOffset2;
                Point pt5 = pt3 + new Vector(dWidth - (2 * tempdpos), 0.0);
                Point pt6 = pt5 + new Vector(tempdpos, TauCurbHeight - dRadius);
                Point pt7 = pt6 + new Vector(-1 * dRadius * dWidth / Math.Abs(dWidth), dRadius);
                // pt8 is exactly R from both pt7 and pt6, so the sweep rounds the top back corner
                // between those two points.
                Point pt8 = pt7 + new Vector(0.0, -1 * dRadius);
                BackCurbPoints.Add(pt7);
                BackCurbPoints.AddRange(GsaGeometryHelper.SweepCurve(dRadius, pt8, pt7, pt6, dSegs).ToArray());
                BackCurbPoints.Add(pt6);
                // The final element-1 point is the back-of-curb position, pt6 raised by TauDrop;
                // with the defaults that is p0 + (7.5, 6.0).
                BackCurbPoints.Add(pt6 + new Vector(0.0, TauDrop));
                // The element-0 chain runs down the back face and along the bottom (pt6, pt5,
                // pt3), and CurbBase closes it to the origin with the lower link.
                CurbPoints.Add(pt6);
                CurbPoints.Add(pt5);
                CurbPoints.Add(pt3);
            }

            return retVal;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Curb_CaltransTypeA1_6;
        }
    }

    /// <summary>
    /// Same profile and parameters as A1-6, with only different defaults and its own type code.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.BasicEdition)]
    [GeometrySubcategory("CalTrans")]
    [GeometryTypeCode(BelviRen.Enumerations.GeometryTypeCodeEnum.Curb_CaltransTypeA1_8)]
    public class Curb_CaltransTypeA1_8 : Curb_CaltransTypeA1_6
    {
        /// <summary>
        /// Runs after the A1-6 constructor, so R, NumSegs and BackCurbDz keep the A1-6 defaults.
        /// The face slope becomes 8 / 2 = 4.
        /// </summary>
        public Curb_CaltransTypeA1_8()
        {
            H1 = "16\"";
            H2 = "8\"";
            W1 = "8\"";
            W2 = "2\"";
            this.ShapeCodes = "CurbTypeA1-8";
        }
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Curb_CaltransTypeA1_8;
        }
    }

}
