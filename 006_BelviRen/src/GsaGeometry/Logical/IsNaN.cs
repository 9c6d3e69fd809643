/*
 * Tests whether a user-entered value, once resolved, fails to give a number. Value is resolved
 * through the runtime parameter lookup at the parent subassembly, current point, reference point
 * and side, then parsed to a double. A string that does not parse counts as NaN, and so does one
 * that parses to NaN.
 */
using System;
using System.Linq;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Logical Path given by the Boolean expression: Value is Not a Number
    /// </summary>
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.IsNaN)]
    [Serializable]
    public class IsNaN : ConditionalBase
    {
        public IsNaN()
        {
            Value = string.Empty;
        }

        [Param("Value", ParamAttribute.ParamTypeEnum.Any, false, Category = "Logical Properties")]
        public string Value { get; set; }

        /// <summary>
        /// Example: a resolved string "abc" fails to parse, b stays NaN and the result is true;
        /// "2.5" parses, b becomes 2.5 and the result is false. RefPoint must hold an integer, or
        /// int.Parse throws before the lookup.
        /// </summary>
        protected override bool EvaluateCondition(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            string a = SaRtUtils.GetParamValue().Invoke(Value,
                                                                GetParentSubassembly(),
                                                                SaRtUtils.GetPoint(),
                                                                int.Parse(this.RefPoint),
                                                                SaRtUtils.GetSide().Invoke());
            // b is assigned only on a successful parse, so whatever TryParseDouble writes into c
            // on failure cannot change the answer.
            double b = double.NaN;
            double c = double.NaN;
            if (CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(a, out c))
            {
                b = c;
            }

            return double.IsNaN(b);
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.IsNaN;
        }

        protected override string GetConditionName()
        {
            return string.Format("IsNaN?");
        }

        /// <summary>
        /// Among the conditions in this document, this is the only one returning true from this
        /// hook.
        /// </summary>
        protected override bool CheckConditionInLayoutMode()
        {
            return true;
        }
    }
}
