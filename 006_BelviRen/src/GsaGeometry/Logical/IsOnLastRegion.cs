/*
 * Wraps the runtime's on-last-region test as a condition whose result is the delegate's answer. It
 * reports a false layout-mode flag, its own type code and the display name "IsOnLastRegion?".
 */
using System;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Logical Path given by the Boolean expression: On Last Region
    /// </summary>
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.IsOnLastRegion)]
    [GeometrySubcategory("Conditions")]
    [Serializable]
    public class IsOnLastRegion : ConditionalBase
    {
        public IsOnLastRegion()
        {
        }

        protected override bool EvaluateCondition(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // Mode is ignored; the result comes straight from the delegate supplied by SaRtUtils.
            return SaRtUtils.IsOnLastRegion().Invoke();
        }

        protected override bool CheckConditionInLayoutMode()
        {
            return false;
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.IsOnLastRegion;
        }

        protected override string GetConditionName()
        {
            return string.Format("IsOnLastRegion?");
        }
    }
}
