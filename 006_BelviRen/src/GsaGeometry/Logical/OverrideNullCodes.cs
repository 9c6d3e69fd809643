/*
 * Sets the parent subassembly's null point code from a resolved parameter whenever the reference
 * point is found. Only in Construction mode on an SaS host does it also emit one virtual
 * construction point, offset from the reference point by the layout deltas. The code is applied as
 * a side effect of GetGeometry, so it takes effect only when geometry is requested, whatever the
 * mode. No links or shapes are produced, and the result is always true.
 */
using System;
using System.Collections.Generic;

namespace BelviRen.GsaGeometry.Logical
{
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.OverrideNullCodes)]
    [GeometrySubcategory("Misc")]
    [Serializable]
    public class OverrideNullCodes : SingleVirtualPointFlowBase
    {
        public OverrideNullCodes()
        {
            NullPointCode = string.Empty;
        }

        [Param("NullPointCode", ParamAttribute.ParamTypeEnum.GenericString, Category = "Codes")]
        public string NullPointCode { get; set; }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.OverrideNullCodes;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points, out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links, out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            bool b = true;
            bool pRefPointWasFound = false;
            BelviRen.SaGeometryBase.ISaPointBase pRefPoint = SaRtUtils.GetRefPoint().Invoke(this.RefPoint, out pRefPointWasFound);
            double AtSide = SaRtUtils.GetSide().Invoke();

            // The null code is set before, and independently of, the mode check below; when the
            // reference point is not found, the parent's code is left as it was.
            if (pRefPointWasFound)
            {
                Subassembly parentSubassembly = this.GetParentSubassembly();
                string nullCode = SaRtUtils.GetParamValue().Invoke(this.NullPointCode, parentSubassembly, SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide);
                parentSubassembly.SetNullPointCode(nullCode);
            }

            // A point is returned only in Construction on an SaS host; every other case yields
            // null Points.
            if ((Mode == Enumerations.SaMode.Construction)
                && SaRtUtils.GetHostIsSaS().Invoke())
            {
                BelviRen.SaGeometryBase.SaPointBase p = new BelviRen.SaGeometryBase.SaPointBase();
                double dOffset = 0.0;
                double dElevation = 0.0;
                // Both deltas start at 0.0 and are filled by parsing their resolved parameters.
                // Example: reference offset 5 and elevation 100, side -1, and deltas 2 and 3 give
                // offset 3 and elevation 103.
                CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(
                    SaRtUtils.GetParamValue()
                            .Invoke(this.LayoutDeltaOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide),
                    out dOffset);

                CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(
                    SaRtUtils.GetParamValue()
                            .Invoke(this.LayoutDeltaElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide),
                    out dElevation);

                // Only the offset delta is scaled by the side; the elevation delta applies as given.
                p.Offset = pRefPoint.Offset + (AtSide * dOffset);
                p.Elevation = pRefPoint.Elevation + dElevation;
                p.IsVirtual = true;
                p.Id = -1;
                p.SetGeom(this);
                p.GeometryId = this.GeometryId;
                p.PointType = BelviRen.SaGeometryBase.PointTypeEnum.ConstructionPoint;
                Points = new BelviRen.SaGeometryBase.ISaPointBase[] { p };
            }
            else
            {
                Points = null;
            }

            Links = null;
            Shapes = null;

            return b;
        }

        /// <summary>
        /// Returns fixed text that does not include the resolved null code.
        /// </summary>
        public override string GetNonGeometryLabelText()
        {
            return "OverrideNullCodes()";
        }
    }
}
