/*
 * Evaluates to true when the named target parameter of the parent subassembly exists among its
 * external parameters, is a TargetParameter, and has a runtime value. When FailOnTargetMissed
 * parses as true, a second check also requires the target expression, prefixed with "\\XP" if it
 * lacks it, to evaluate to a number. The condition is never checked in layout mode. FindErrors
 * reports a blank target name ahead of the base class's errors.
 */
using System.Linq;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using BelviRen.Properties;
using SybeTraAppUtils.Conversion;
using System.Collections.Generic;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// OBSOLETE -- use OR condition with an [IsSpecified] expression
    /// </summary>
    [MinimumFeatureSet(global::BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition), GeometrySubcategory("Target"), GeometryTypeCode(global::BelviRen.Enumerations.GeometryTypeCodeEnum.TargetIsSpecified), global::System.Serializable()]
    public class TargetIsSpecified : ConditionalBase
    {


        public TargetIsSpecified()
            : base()
        {
            // An empty target name makes the condition false until one is set.
            TargetParameter = string.Empty;
            FailOnTargetMissed = "Yes";

        }

        [Param("Target Parameter", ParamAttribute.ParamTypeEnum.AnyTargetParam, Category = "Logical Properties")]
        public string TargetParameter { get; set; }

        [Param("Fail On Target Missed", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string FailOnTargetMissed { get; set; }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override bool CheckConditionInLayoutMode()
        {
            // Fixed at false, where Case lets the user choose through ApplyInLayoutMode.
            return false;
        }

        protected override bool EvaluateCondition(Enumerations.SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils)
        {
            bool condValue = false;

            // A null or empty target name leaves the result false, and the second check is
            // skipped.
            if (TargetParameter != null && TargetParameter != string.Empty)
            {
                ParameterBase testValue =
                    this.GetParentSubassembly().GetExternalParametersSrc().GetParameter(TargetParameter);

                if (testValue != null)
                {
                    // Parameters of any other kind leave the result false, even when they have a
                    // runtime value.
                    if (testValue is TargetParameter)
                    {
                        condValue = (testValue.RuntimeValue != null);
                    }
                }

                // The second check runs only after the first has passed, so it can turn true into
                // false but never the reverse.
                if(condValue && SaRtUtils.ParseBool()(FailOnTargetMissed, null))
                {
                    double no_target = double.NaN;
                    string targetValue = TargetParameter;

                    // make sure we get xxPdark.cutx/fill

                    if (!targetValue.StartsWith("\\\\XP"))
                    {
                        targetValue = "\\\\XP" + targetValue;
                    }

                        // Always true here, because the outer check has already excluded an empty
                        // name.
                        if (TargetParameter != string.Empty)
                    {
                        double parseResult;
                        // RefPoint must parse as an integer, or int.Parse throws; a result that
                        // does not parse as a number leaves no_target at NaN.
                        if (ConversionUtils.TryParseDouble(
                            SaRtUtils.GetParamValue()(targetValue, this.GetParentSubassembly(), SaRtUtils.GetPoint(),
                                                      int.Parse(RefPoint), SaRtUtils.GetSide()()), out parseResult))
                        {
                            no_target = parseResult;
                        }
                    }

                    // A target value that parses to NaN counts the same as a missed target.
                    condValue = !double.IsNaN(no_target);
                    
                }
            }
            return condValue;
            
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.TargetIsSpecified;
        }

        protected override string GetConditionName()
        {
            // A blank or whitespace-only name shows as "Unspecified!" in the displayed condition
            // name.
            return string.Format("Target '{0}' Is Specified?",
                                 (TargetParameter.Trim() == string.Empty
                                      ? "Unspecified!"
                                      : TargetParameter));
        }

        public override global::System.Collections.Generic.IEnumerable<string> FindErrors()
        {
            List<string> result = new List<string>();

            IEnumerable<string> baseErrors = base.FindErrors();

            if (TargetParameter.Trim() == string.Empty)
            {
                result.Add(Resources.TargetParameterNotSpecified);
            }

            if (baseErrors != null && baseErrors.Count() > 0)
            {
                result.AddRange(baseErrors);
            }

            return result;
        }
    }
}
