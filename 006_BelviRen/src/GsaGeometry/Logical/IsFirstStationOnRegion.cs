/*
 * Wraps the runtime's first-station-on-region test as a condition. EvaluateCondition passes the
 * delegate's answer through unchanged, and the remaining overrides give the type code, the display
 * name and a false layout-mode flag.
 */
using System;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Logical Path given by the Boolean expression: Is First Station on Region
    /// </summary>
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.IsFirstStationOnRegion)]
    [GeometrySubcategory("Conditions")]
    [Serializable]
    public class IsFirstStationOnRegion : ConditionalBase
    {
        public IsFirstStationOnRegion()
        {
        }

        /// <summary>
        /// Mode is ignored; the result rests entirely on the delegate from SaRtUtils, which
        /// IsFirstStationOnCorridor also uses as its second operand.
        /// </summary>
        protected override bool EvaluateCondition(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return SaRtUtils.IsFirstStationOnRegion().Invoke();
        }

        protected override bool CheckConditionInLayoutMode()
        {
            return false;
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.IsFirstStationOnRegion;
        }

        protected override string GetConditionName()
        {
            return string.Format("IsFirstStationOnRegion?");
        }
    }
}
