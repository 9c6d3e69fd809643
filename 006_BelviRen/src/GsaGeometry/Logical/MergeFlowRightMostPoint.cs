/*
 * Computes a merge-flow end point by copying the reference point farthest in one horizontal
 * direction, which a yes/no parameter selects. Then, only in Swapper mode, it shifts that point by
 * side times a layout separation parameter. A fixed label marks the result as the right point.
 */
using System;
using System.Collections.Generic;

using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;

using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Collection;

using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.MergeFlowRightMostPoint)]
    public class MergeFlowRightMostPoint : MergeFlow
    {
        public MergeFlowRightMostPoint() : base()
        {
            // Defaults to absolute mode, where the largest offset wins whatever the side.
            this.UseAbsoluteCoordinates = "Yes";
        }

        [Param("UseAbsoluteCoordinates",
            ParamAttribute.ParamTypeEnum.BoolYesNo,
            false, Category = "Logical Properties")]
        public string UseAbsoluteCoordinates { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.MergeFlowRightMostPoint;
        }

        protected override void SetEndPoint(SaPointBase Pt, IEnumerable<ISaPointBase> RefPts, double side,
            SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils)
        {
            bool IsSaS = SaRtUtils.GetHostIsSaS()();

            ISaPointBase Ret = null;
            // Only the first letter is tested, and case is ignored, so "yes" or "Y" give polarity
            // 1. Any other text uses side as the polarity, which reverses the comparison when side
            // is negative.
            double Polarity = (this.UseAbsoluteCoordinates.ToLower().StartsWith("y")) ? 1.0 : side;

            // For offsets -3, 1 and 2, polarity 1 picks 2 and polarity -1 picks -3. Ties keep the
            // earlier point.
            foreach (ISaPointBase RefPt in RefPts)
            {
                if (Mode == SaMode.Swapper && RefPt.ActualExistsForCalcInSaS()
                    || Mode != SaMode.Swapper && RefPt.Exists)
                {
                    if (Ret == null ||
                        (Polarity * RefPt.Offset > Polarity * Ret.Offset))
                    { Ret = RefPt; }
                }
            }

            if (Ret != null)
            {
                Pt.Offset = Ret.Offset;
                Pt.Elevation = Ret.Elevation;
                // Exists is copied rather than forced true. So in Swapper mode, a point chosen
                // through its SaS flag can leave Exists false while the SaS flag, copied when the
                // host is SaS, stays true.
                Pt.Exists = Ret.Exists;
                if (IsSaS) { Pt.SetActualExistsForCalcInSaS(Ret.ActualExistsForCalcInSaS()); }
            }
            else
            {
                Pt.Exists = false;
                Pt.SetActualExistsForCalcInSaS(false);
            }

            // That SaS flag lets such a point still receive the separation shift below.
            if (Mode == SaMode.Swapper
                && (Pt.Exists || (IsSaS && Pt.ActualExistsForCalcInSaS())))
            {
                double LayoutHorizSep = 0.0;

                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutHorizontalSeparation,
                    GetParentSubassembly(),
                    SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side),
                    out LayoutHorizSep);

                Pt.Offset += side * LayoutHorizSep;
            }
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetPointLabelText(string Id,
            GetPointCodesDelegate GetPointCodesMethod)
        {
            // The label ignores Id and the delegate and uses only PointId.
            return string.Format("({0}) - (RightPt)", this.PointId);
        }
    }
}
