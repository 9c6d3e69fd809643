/*
 * Turns a log-file check into a condition. The Filename parameter is resolved through the runtime
 * parameter lookup at the parent subassembly, current point, reference point and side. The
 * resulting string is passed to LogFileUtilities.ContainsEntries, whose answer becomes the
 * condition result. The layout-mode hook reports false, and the remaining overrides give the type
 * code and display name.
 */
using System;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Logical Path given by the Boolean expression: Log File has entries
    /// </summary>
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.LogFileHasEntries)]
    [GeometrySubcategory("Conditions")]
    [Serializable]
    public class LogFileHasEntries : ConditionalBase
    {
        public LogFileHasEntries()
        {
            this.Filename = string.Empty;
        }

        [Param("Filename", ParamAttribute.ParamTypeEnum.GenericString, Category = "Misc")]
        public string Filename { get; set; }

        /// <summary>
        /// Whatever string GetParamValue returns, an empty one included, goes straight to
        /// ContainsEntries, with no check of its own here. RefPoint must hold an integer, or
        /// int.Parse throws before the lookup; Mode is ignored.
        /// </summary>
        protected override bool EvaluateCondition(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            string a = SaRtUtils.GetParamValue().Invoke(this.Filename,
                                                                GetParentSubassembly(),
                                                                SaRtUtils.GetPoint(),
                                                                int.Parse(this.RefPoint),
                                                                SaRtUtils.GetSide().Invoke());

            return BelviRen.SaUtils.LogFileUtilities.ContainsEntries(a);
        }

        protected override bool CheckConditionInLayoutMode()
        {
            return false;
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.LogFileHasEntries;
        }

        protected override string GetConditionName()
        {
            return string.Format("LogFileHasEntries?");
        }
    }
}
