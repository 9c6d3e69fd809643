using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{


    /// <summary>
    /// Provides a way to have multiple conditions (IF, ElseIf, Else).
    /// Each Case has it's body that is executed if this Case evaluates to true.
    /// ElseCase is always the last Case and is always true.
    /// </summary>
    [MinimumFeatureSet(global::BelviRen.Enumerations.FeatureSetEnum.StandardEdition), GeometryTypeCode(global::BelviRen.Enumerations.GeometryTypeCodeEnum.Case), global::System.Serializable()]
    public class Case : CaseBase
    {
    
        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        public Case()
            : base()
        {
            ApplyInLayoutMode = "No";
        }

        /// <summary>
        /// Only a value starting with "y" or "Y" enables the check in layout mode; any other text
        /// means no.
        /// </summary>
        protected override bool CheckConditionInLayoutMode()
        {
            return ApplyInLayoutMode.ToLower().StartsWith("y");
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Case;
        }	

    }
}
