/*
 * Yields true only when the runtime utilities report both that the current point lies on the first
 * region and that it is the first station on that region, which together mark the first station of
 * the first region. The other overrides supply the type code, the display name and a false
 * layout-mode flag.
 */
using System;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Logical Path given by the Boolean expression: On First Region AND Is First Station on Region
    /// </summary>
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.IsFirstStationOnCorridor)]
    [GeometrySubcategory("Conditions")]
    [Serializable]
    public class IsFirstStationOnCorridor : ConditionalBase
    {
        public IsFirstStationOnCorridor()
        {
        }

        protected override bool EvaluateCondition(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // The && short-circuits, so when the first-region delegate yields false the station
            // delegate is never invoked and the result is false; Mode is not consulted.
            return SaRtUtils.IsOnFirstRegion().Invoke() && SaRtUtils.IsFirstStationOnRegion().Invoke();
        }

        /// <summary>
        /// Returns false here, whereas IsNaN in this document returns true from the same hook.
        /// </summary>
        protected override bool CheckConditionInLayoutMode()
        {
            return false;
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.IsFirstStationOnCorridor;
        }

        protected override string GetConditionName()
        {
            return string.Format("IsFirstStationOnCorridor?");
        }
    }
}
