/*
 * Branches on whether two parameter values are equal. They are compared numerically within a
 * tolerance when both parse as numbers, and as exact strings otherwise. Both values are resolved
 * through the runtime parameter lookup, and ApplyInLayoutMode decides whether ConditionalBase
 * evaluates the condition in Normal mode.
 */
using System;
using System.Linq;
using BelviRen.Enumerations;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [BelviRen.GsaGeometry.MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.IsEqualTo)]
    [System.Xml.Serialization.XmlType("IsEqualToConditional")]
    public class IsEqualTo : ConditionalBase
    {


        public IsEqualTo() :
            base()
        {
            // "Yes" makes the condition apply in Normal mode by default, unlike the
            // ConditionalBase default.
            ApplyInLayoutMode = "Yes";
            TestValue = string.Empty;
            DatumValue = string.Empty;
            Tolerance = "1E-8";
        }

        [Param("Test Value", ParamAttribute.ParamTypeEnum.ConditionalTestValue, false, Category = "Logical Properties")]
        public string TestValue { get; set; }

        [Param("Datum Value", ParamAttribute.ParamTypeEnum.ConditionalTestValue, false, Category = "Logical Properties")]
        public string DatumValue { get; set; }

        [Param("Tolerance", ParamAttribute.ParamTypeEnum.Distance, false, Category = "Logical Properties")]
        public string Tolerance { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        protected override bool EvaluateCondition(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            double Side = SaRtUtils.GetSide()();

            // The true-path id, which GetMyPointIds returns first, is passed as the point for the
            // parameter lookup.
            string t = SaRtUtils.GetParamValue()(TestValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(
                    GetMyPointIds().First()),
                                    Side);
            string d = SaRtUtils.GetParamValue()(DatumValue, GetParentSubassembly(),
                                            SaRtUtils.GetPoint(),
                                            int.Parse(GetMyPointIds().First()),
                                            Side);
            

            double testVal = double.NaN, dtmVal = double.NaN, tol = double.NaN;
            // double.TryParse follows the current culture, and a value that fails to parse becomes
            // NaN.
            if (!double.TryParse(t, out testVal)) testVal = double.NaN;
            if (!double.TryParse(d, out dtmVal)) dtmVal = double.NaN;


            // Equals is used because NaN == NaN is false, while NaN.Equals(NaN) is true.
            if (!(testVal.Equals(double.NaN) || dtmVal.Equals(double.NaN)))
            {
                var diff = testVal - dtmVal;
                tol = double.NaN;
                double tolVal = 0.0;
                // An unparseable tolerance leaves tolVal at 0, which demands exact equality; a
                // negative tolerance is used by its magnitude. Example: 3.0 against 3.000000001
                // differ by 1E-9, which is within 1E-8, so they count as equal.
                if (double.TryParse(SaRtUtils.GetParamValue()(Tolerance, GetParentSubassembly(), SaRtUtils.GetPoint(),
                    int.Parse(GetMyPointIds().First()),
                                                Side), out tol))
                {
                    tolVal = Math.Abs(tol);
                }
                return Math.Abs(diff) <= tolVal;
            }
            
            // Reached when either side is not numeric. The comparison is ordinal and
            // case-sensitive, so "5" against "five" is false and "abc" against "abc" is true.
            return t == d;
        }



        protected override bool CheckConditionInLayoutMode()
        {
            // Values such as "Yes", "y" or "YES" turn Normal-mode evaluation on.
            return ApplyInLayoutMode.ToLower().StartsWith("y");
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IsEqualTo;
        }



        protected override string GetConditionName()
        {
            // Blank values show as "Unspecified!", for example "'Width' == 'Unspecified!'?".
            return string.Format("'{0}' == '{1}'?", TestValue.Trim() == string.Empty ? "Unspecified!" : TestValue,
                DatumValue.Trim() == string.Empty ? "Unspecified!" : DatumValue);
        }
    }
}
