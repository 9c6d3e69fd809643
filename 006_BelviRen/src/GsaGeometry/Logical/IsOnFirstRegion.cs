/*
 * Wraps the runtime's on-first-region test as a condition whose result is the delegate's answer.
 * It reports a false layout-mode flag, its own type code and the display name "IsOnFirstRegion?".
 */
using System;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Logical Path given by the Boolean expression: On First Region
    /// </summary>
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.IsOnFirstRegion)]
    [GeometrySubcategory("Conditions")]
    [Serializable]
    public class IsOnFirstRegion : ConditionalBase
    {
        public IsOnFirstRegion()
        {
        }

        protected override bool EvaluateCondition(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // Mode is ignored; the same delegate forms the first operand of the AND in
            // IsFirstStationOnCorridor.
            return SaRtUtils.IsOnFirstRegion().Invoke();
        }

        protected override bool CheckConditionInLayoutMode()
        {
            return false;
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.IsOnFirstRegion;
        }

        protected override string GetConditionName()
        {
            return string.Format("IsOnFirstRegion?");
        }
    }
}
