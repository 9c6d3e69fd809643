/*
 * Base for dike profiles: it builds a closed outline of points, two links and an optional shape
 * that hang off a reference point, while a derived class supplies the profile points. GetGeometry
 * stores the side and reference point in protected fields and resolves the level-line slope before
 * calling GetPointsImplement, which reads those fields. That order matters, because the derived
 * class sees whatever values were stored at the time. The last returned point becomes the back
 * base point, the earlier ones become masked midpoints of the upper link, and a lower link runs
 * back to the origin to close the outline. The remaining members keep link and shape ids
 * consistent when the host renumbers or labels them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Media;

using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;

using SybeTraAppUtils.Conversion;

namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>
    /// Derived classes provide their dimension parameters and GetPointsImplement; the outline,
    /// links, shape and id handling live here.
    /// </summary>
    [Serializable]
    [GeometrySubcategory("Structural")]
    public abstract class Dike_Base : PointGeometryBase
    {
        /// <summary>
        /// Set by GetGeometry from the reference-point lookup; when false, GetGeometry emits only
        /// the back base point.
        /// </summary>
        protected bool OriginExists;
        /// <summary>
        /// Reference point for the current call, replaced on every GetGeometry; GetPointsImplement
        /// measures its offsets from it.
        /// </summary>
        protected ISaPointBase Origin = new SaPointBase();
        /// <summary>
        /// Side multiplier from the runtime; derived classes multiply horizontal offsets by it so
        /// the dike mirrors across sides.
        /// </summary>
        protected double side = 1.0;
        /// <summary>
        /// Level-line slope multiplied by side. A derived class multiplies it by a signed x offset
        /// and gets the same vertical drop on either side.
        /// </summary>
        protected double SideAdjustedLevelLineSlope;

        /// <summary>
        /// Link and shape ids start at -1 until SetMyLinkIds and SetMyShapeIds assign them. The
        /// upper link is coded Top_Dike, the lower link has no codes, and the shape is shown by
        /// default.
        /// </summary>
        public Dike_Base()
        {
            LevelLineSlope = "0.0";

            UpperLinkCodes = "Top_Dike";
            UpperLinkId = "-1";

            LowerLinkCodes = String.Empty;
            LowerLinkId = "-1";

            ShapeCodes = "Dike";
            ShapeId = "-1";

            OmitShape = "No";
        }

        #region Parameters
        [Param("Level Line Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string LevelLineSlope { get; set; }

        [Param("Upper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string UpperLinkId { get; set; }

        [Param("Upper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string UpperLinkCodes { get; set; }

        [Param("Lower Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LowerLinkId { get; set; }

        [Param("Lower Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LowerLinkCodes { get; set; }

        [Param("Shape Id", ParamAttribute.ParamTypeEnum.ShapeId, true, Category = "_Identity")]
        public string ShapeId { get; set; }

        [Param("Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string ShapeCodes { get; set; }

        [Param("Omit Shape", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string OmitShape { get; set; }
        #endregion

        #region Standard Stuff

        /// <summary>
        /// The link set is fixed at the upper and lower link, so the host may not add links.
        /// </summary>
        public override bool AllowAddLink()
        {
            return false;
        }
        public override bool ExcludeOutputParams()
        {
            return true;
        }

        /// <summary>
        /// The inherited point id and codes are relabelled for the back base point, because that
        /// point ends at the dike's back edge. Any other property keeps its name, and the method
        /// returns false.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            bool bRet = true;

            if (propertyName == "PointId")
            {
                NewDisplayName = "Back Base Point Id";
            }
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "Back Base Point Codes";
            }
            else
            {
                NewDisplayName = propertyName;
                bRet = false;
            }

            return bRet;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Always returns true. Points is never null, while Links and Shapes are null when no dike
        /// is built.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            this.side = SaRtUtils.GetSide().Invoke();
            Origin = SaRtUtils.GetRefPoint().Invoke(this.RefPoint, out OriginExists);

            // The back base point is always emitted, even when nothing else is. It starts on the
            // reference point, with its existence flag.
            SaPointBase P = new SaPointBase();
            P.Exists = OriginExists;
            P.GeometryId = this.GeometryId;
            // PointId and RefPoint must hold integers or Int32.Parse throws.
            P.Id = Int32.Parse(this.PointId);
            P.FromPoint(Origin.ToPoint());
            P.Codes = SaRtUtils.GetParamValue().Invoke(this.PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaRtUtils.GetSide().Invoke());
            P.SetGeom(this);

            List<SaPointBase> NewPointList = new List<SaPointBase>();
            NewPointList.Add(P);

            double d = 0.0;

            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.LevelLineSlope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), this.side), out d))
            {
                SideAdjustedLevelLineSlope = side * d;
            }

            // A dike is built only when the adjusted slope's sign suits the side. With side ±1,
            // both branches reduce to a raw slope of zero or less. For example, side −1 with slope
            // −0.02 gives 0.02 ≥ 0 and passes, while slope +0.02 fails on either side. A side of 0
            // never passes.
            bool OriginIsAppropriateSide = (side < 0 && SideAdjustedLevelLineSlope >= 0) ||
                                            (side > 0 && SideAdjustedLevelLineSlope <= 0);

            if (OriginExists && OriginIsAppropriateSide)
            {
                //Do Real Points
                IEnumerable<Point> pts = GetPointsImplement(SaRtUtils);
                List<SaPointBase> MaskedPointList = new List<SaPointBase>();



                // Every point, both links and the shape share this flag, so they all exist or none
                // do.
                bool allExist = ((this.OriginExists) && (pts.Count() > 0));



                // All but the last profile point become masked points with id -2, serving only as
                // midpoints of the upper link.
                for (int i = 0; i < pts.Count() - 1; i++)
                {
                    SaPointBase NP = new SaPointBase();
                    NP.Exists = allExist;
                    NP.GeometryId = this.GeometryId;
                    NP.Id = -2;
                    NP.FromPoint(pts.ElementAt(i));
                    NP.SetGeom(this);
                    NP.PointType = PointTypeEnum.Masked;

                    MaskedPointList.Add(NP);
                }

                P.Exists = allExist;
                // The back base point moves from the origin to the last profile point, so it ends
                // the outline.
                P.FromPoint(pts.Last());

                NewPointList.AddRange(MaskedPointList);

                //Do Links
                List<ISaLinkBase> NewLinkList = new List<ISaLinkBase>();

                // The upper link runs from the origin through the masked points to the back base
                // point, tracing the dike top.
                SaLinkBase L1 = new SaLinkBase();

                L1.Id = Int32.Parse(this.UpperLinkId);
                L1.Codes = SaRtUtils.GetParamValue().Invoke(this.UpperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaRtUtils.GetSide().Invoke());
                L1.GeometryId = this.GeometryId;
                L1.IsHidden = (this.IsHidden.ToUpper().Trim().StartsWith("Y") || (this.IsHidden.ToUpper().StartsWith("T")));
                L1.Exists = allExist;
                L1.P0 = Origin;
                L1.P1 = P;
                L1.LinkType = LinkTypeEnum.Normal;
                L1.AddMidpoints(MaskedPointList.ToArray());

                NewLinkList.Add(L1);


                // The lower link runs straight from the back base point back to the origin and
                // closes the outline; it has no midpoints.
                SaLinkBase L2 = new SaLinkBase();

                L2.Id = Int32.Parse(this.LowerLinkId);
                L2.Codes = SaRtUtils.GetParamValue().Invoke(this.LowerLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaRtUtils.GetSide().Invoke());
                L2.GeometryId = this.GeometryId;
                L2.IsHidden = (this.IsHidden.ToUpper().Trim().StartsWith("Y") || (this.IsHidden.ToUpper().StartsWith("T")));
                L2.Exists = allExist;
                L2.P1 = Origin;
                L2.P0 = P;
                L2.LinkType = LinkTypeEnum.Normal;

                NewLinkList.Add(L2);

                Links = NewLinkList.ToArray();

                // The shape uses the same existence flag. If OmitShape starts with "y" in any
                // case, the shape is skipped and Shapes is null, while the links remain.
                bool ShapeExists = allExist;

                //Do Shapes
                if (!OmitShape.ToLower().StartsWith("y"))
                {
                    SaShapeBase MyShape = new SaShapeBase();
                    MyShape.GeometryId = this.GeometryId;
                    MyShape.Id = Int32.Parse(this.ShapeId);
                    // Int32.MaxValue is passed where the links pass RefPoint.
                    MyShape.Codes = SaRtUtils.GetParamValue().Invoke(this.ShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.MaxValue, SaRtUtils.GetSide().Invoke());
                    MyShape.Exists = ShapeExists;
                    // The shape is bounded by the two links, upper first, then lower.
                    MyShape.SetSaLinks(NewLinkList);
                    Shapes = new ISaShapeBase[]{MyShape};
                }
                else
                {
                    Shapes = null;
                }
            }
            else
            {
                // With no origin, or the wrong side, only the back base point is returned, on the
                // reference point and with its Exists flag.
                Links = null;
                Shapes = null;
            }

            //Points
            Points = NewPointList.Cast<ISaPointBase>().ToArray();

            return true;
        }

        /// <summary>
        /// For a matching id, returns "[id]" followed by the resolved codes when any are set;
        /// otherwise it returns an empty string. If the upper and lower ids are equal, the upper
        /// link's label wins.
        /// </summary>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string ret = string.Empty;

            if (Id == this.UpperLinkId)
            {
                StringBuilder labldsc = new StringBuilder();
                labldsc = labldsc.Append("[" + this.UpperLinkId + "]");

                if (this.UpperLinkCodes.Trim() != String.Empty)
                {
                    string linkcodes = GsaGeometryHelper.GetParamValueGseLayout(this.UpperLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    labldsc = labldsc.Append(" Codes: " + linkcodes);
                }
                ret = labldsc.ToString();

                labldsc.Length = 0;
                labldsc = null;
            }
            else if (Id == this.LowerLinkId)
            {
                StringBuilder labldsc = new StringBuilder();
                labldsc = labldsc.Append("[" + this.LowerLinkId + "]");

                if (this.LowerLinkCodes.Trim() != String.Empty)
                {
                    string linkcodes = GsaGeometryHelper.GetParamValueGseLayout(this.LowerLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    labldsc = labldsc.Append(" Codes: " + linkcodes);
                }
                ret = labldsc.ToString();

                labldsc.Length = 0;
                labldsc = null;
            }

            return ret;
        }

        /// <summary>
        /// Same pattern as the link labels, with braces around the shape id.
        /// </summary>
        public override string GetShapeLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string ret = string.Empty;

            if (Id == this.ShapeId)
            {
                StringBuilder labldsc = new StringBuilder();
                labldsc = labldsc.Append("{" + this.ShapeId + "}");

                if (this.ShapeCodes.Trim() != String.Empty)
                {
                    string shapecodes = GsaGeometryHelper.GetParamValueGseLayout(this.ShapeCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    labldsc = labldsc.Append(" Codes: " + shapecodes);
                }
                ret = labldsc.ToString();

                labldsc.Length = 0;
                labldsc = null;
            }

            return ret;
        }
        /// <summary>
        /// Upper first, then lower, the same order in which SetMyLinkIds assigns them.
        /// </summary>
        public override List<string> GetMyLinkIds()
        {
            return new string[] { this.UpperLinkId, this.LowerLinkId }.ToList();
        }

        public override List<string> GetMyShapeIds()
        {
            return new string[] { this.ShapeId }.ToList();
        }
        /// <summary>
        /// Each link id at or above StartAt is shifted by Offset, while lower or unparsable ids are
        /// left alone. Example: upper 3 and lower 4, with Offset 10 and StartAt 4, leave upper at 3
        /// and make lower 14.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int v = -1;

            if (Int32.TryParse(this.LowerLinkId, out v))
            {
                if (v >= StartAt)
                {
                    v += Offset;
                    this.LowerLinkId = v.ToString();
                }
            }

            if (Int32.TryParse(this.UpperLinkId, out v))
            {
                if (v >= StartAt)
                {
                    v += Offset;
                    this.UpperLinkId = v.ToString();
                }
            }
        }

        /// <summary>
        /// Same rule as OffsetLinkIds, applied to the single shape id.
        /// </summary>
        public override void OffsetShapeIds(int Offset, int StartAt)
        {
            int v = -1;

            if (Int32.TryParse(this.ShapeId, out v))
            {
                if (v >= StartAt)
                {
                    v += Offset;
                    this.ShapeId = v.ToString();
                }
            }
        }
        /// <summary>
        /// Uses two consecutive ids: seed for the upper link and seed + 1 for the lower.
        /// </summary>
        public override void SetMyLinkIds(int seed)
        {
            this.UpperLinkId = seed.ToString();
            seed += 1;
            this.LowerLinkId = seed.ToString();
        }


        public override void SetMyShapeIds(int seed)
        {
            this.ShapeId = seed.ToString();
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Returns absolute profile points in order, starting at the origin. There must be at least
        /// one, because the last one becomes the back base point. It is called only from
        /// GetGeometry, after Origin, side and SideAdjustedLevelLineSlope are set.
        /// </summary>
        protected abstract IEnumerable<Point> GetPointsImplement(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils);
        #endregion
    }
}
