/*
 * Computes a merge-flow end point by copying the reference point that lies farthest from offset
 * zero, on either side. Then, only in Swapper mode, it shifts that point by side times a layout
 * separation parameter. A fixed label marks the result as the outside point.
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
    [GeometryTypeCode(GeometryTypeCodeEnum.MergeFlowOutsideMostPoint)]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    public class MergeFlowOutsideMostPoint : MergeFlow
    {
        public MergeFlowOutsideMostPoint() : base() { }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.MergeFlowOutsideMostPoint;
        }

        protected override void SetEndPoint(SaPointBase Pt, IEnumerable<ISaPointBase> RefPts, double side,
            SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils)
        {
            bool IsSaS = SaRtUtils.GetHostIsSaS()();

            ISaPointBase Ret = null;

            // A point counts if its SaS calculation flag is set in Swapper mode, or if its Exists
            // flag is set in any other mode. The strict comparison keeps the first of equal
            // absolute offsets, so offsets 3, -5 and 5 pick -5.
            foreach (ISaPointBase RefPt in RefPts)
            {
                if (Mode == SaMode.Swapper && RefPt.ActualExistsForCalcInSaS()
                    || Mode != SaMode.Swapper && RefPt.Exists)
                {
                    if (Ret == null ||
                        Math.Abs(RefPt.Offset) > Math.Abs(Ret.Offset))
                    { Ret = RefPt; }
                }
            }

            if (Ret != null)
            {
                Pt.Offset = Ret.Offset;
                Pt.Elevation = Ret.Elevation;
                // Exists is set to true here even when the chosen point only passed the
                // Swapper-mode flag check.
                Pt.Exists = true;
                if (IsSaS) { Pt.SetActualExistsForCalcInSaS(Ret.ActualExistsForCalcInSaS()); }
            }
            else
            {
                Pt.Exists = false;
                Pt.SetActualExistsForCalcInSaS(false);
            }

            // The shift is applied only to a result that exists. Note that int.Parse throws if
            // RefPoint is not an integer string.
            if (Mode == SaMode.Swapper
                && (Pt.Exists || (IsSaS && Pt.ActualExistsForCalcInSaS())))
            {
                double LayoutHorizSep = 0.0;

                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutHorizontalSeparation,
                    GetParentSubassembly(),
                    SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side),
                    out LayoutHorizSep);

                // For example, side -1 with a separation of 2.0 moves an offset of -5 to -7.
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
            // Id and the delegate are ignored, so the label depends only on PointId.
            return string.Format("({0}) - (OutsidePt)", this.PointId);
        }
    }
}
