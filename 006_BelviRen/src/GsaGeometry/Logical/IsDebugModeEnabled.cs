/*
 * Branches on the parent subassembly's DebugMode flag, using the ConditionalBase layout of a true
 * point and a false point. The condition is evaluated in every mode, Normal included, so the
 * branch not taken is switched off there too. The true label reads "IsDebugEnabled?".
 */
using System;
using BelviRen.Enumerations;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [BelviRen.GsaGeometry.MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.IsDebugModeEnabled)]
    public class IsDebugModeEnabled : ConditionalBase
    {

        public IsDebugModeEnabled() :
            base()
        {
        }

        protected override bool EvaluateCondition(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return GetParentSubassembly().DebugMode;
        }
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IsDebugModeEnabled;
        }
        protected override string GetConditionName()
        {
            return string.Format("IsDebugEnabled?");
        }

        protected override bool CheckConditionInLayoutMode()
        {
            return true;
        }
    }
}
