/*
 * Computes one number from two operands and an arithmetic operator, then writes it to a target
 * variable and/or parameter of the parent subassembly while geometry is evaluated. GetGeometry
 * decides whether the step runs. CalcValue resolves both operands through the runtime parameter
 * lookup and applies the operator that GetOperatorType picks. The base class then produces the
 * virtual points, which are retagged as variable-modifying flow points. FindErrors and the
 * GetModified* overrides report the same targets that the write-back uses.
 */
using BelviRen.DataAccess.Provider;
using BelviRen.Equations;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using BelviRen.Helpers;
using ReadableNameAttribute = BelviRen.Enumerations.ReadableNameAttribute;
using System.Windows;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.DynamicMethods;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.CalculateValue)]
    [GeometrySubcategory("Calculations")]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    public class CalculateValue : SingleVirtualPointFlowBase
    {
        /// <summary>
        /// String properties start non-null because the Trim calls in FindErrors and the
        /// GetModified* methods would throw on null.
        /// </summary>
        public CalculateValue()
        {
            VariableName = string.Empty;
            ParamName = string.Empty;
            Value0 = string.Empty;
            Value1 = string.Empty;
            Operator = "+";
            ApplyInLayoutMode = "Yes";
            ParamName = String.Empty;
        }

        [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Target Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ParamName { get; set; }

        [Param("Value 0", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Logical Properties")]
        public string Value0 { get; set; }

        [Param("Value 1", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Logical Properties")]
        public string Value1 { get; set; }

        [Param("Operator", ParamAttribute.ParamTypeEnum.BasicArithmeticOperator, Category = "Logical Properties")]
        public string Operator { get; set; }

        /// <summary>
        /// GetGeometry treats any value beginning with "y" or "Y" as yes, and anything else,
        /// including "true", as no.
        /// </summary>
        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode { get; set; }

        /// <summary>
        /// A whitespace-only name counts as unset, but a set name is reported untrimmed, the same
        /// text SetVariableValue later receives.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            if (!string.IsNullOrEmpty(VariableName.Trim()))
                return new[]{VariableName};
            return new string[0];
        }

        protected override IEnumerable<string> GetModifiedParamsImplement()
        {
            if (!string.IsNullOrEmpty(ParamName.Trim()))
                return new[] { ParamName };
            return new string[0];
        }

        /// <summary>
        /// The step's own problems are listed before the base class's, even though base.FindErrors
        /// runs first. At least one target must be named and both operand texts must be non-blank,
        /// while Operator is not checked.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();

            var baseErrors = base.FindErrors();

            if (VariableName.Trim() == string.Empty && ParamName.Trim() == string.Empty)
                errors.Add(Properties.Resources.TargetVariableOrParamNameNotSpecified);

            if (Value0.Trim() == string.Empty)
                errors.Add(Properties.Resources.ValueZeroIsNotSpecified);
            if (Value1.Trim() == string.Empty)
                errors.Add(Properties.Resources.ValueOneIsNotSpecified);

            if (baseErrors != null && baseErrors.Count() > 0)
                errors.AddRange(baseErrors);

            return errors;
        }

        /// <summary>
        /// Scans OperatorTypeEnum fields in declaration order and returns the first one whose
        /// display override text contains the given text as a substring, or Addition if none does.
        /// Every field needs an EnumDisplayValueOverrideAttribute, since First() throws on an empty
        /// sequence.
        /// </summary>
        private OperatorTypeEnum GetOperatorType(string selectedOperatorText)
        {
            var selOperator = OperatorTypeEnum.Addition;

            //get all the possible display strings
            foreach (var opField in typeof (OperatorTypeEnum).GetFields(BindingFlags.Static | BindingFlags.Public | BindingFlags.GetField))
            {
                var overridesForThis = opField.GetCustomAttributes(typeof (EnumDisplayValueOverrideAttribute), true).Cast<EnumDisplayValueOverrideAttribute>();

                var overrideTextForThis = overridesForThis.First().GetOverrideText();

                if (overrideTextForThis.Contains(selectedOperatorText))
                {
                    selOperator = (OperatorTypeEnum)opField.GetValue(null);
                    break;
                }
            }
            return selOperator;
        }

        /// <summary>
        /// Returns true only when Result ends up as a number. Each operand text is looked up with
        /// the parent subassembly, the current point, RefPoint as an integer and the side, then
        /// parsed as a double.
        /// </summary>
        private bool CalcValue(SubassemblyRuntimeUtilities SaRtUtils, out double Result)
        {
            Result = double.NaN;

            var side = SaRtUtils.GetSide()();
            var val0 = double.NaN;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Value0, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val0);
            var val1 = double.NaN;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Value1, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val1);

            // If either operand is NaN, no operator is applied and Result stays NaN, so nothing is
            // written back.
            if (!double.IsNaN(val0) && !double.IsNaN(val1))
            {
                switch (GetOperatorType(Operator))
                {
                    case OperatorTypeEnum.Addition:
                        Result = val0 + val1;
                        break;
                    case OperatorTypeEnum.Division:
                        // A zero divisor yields float.MaxValue rather than infinity, so 6 / 0
                        // gives about 3.4e38.
                        Result = val1 == 0 ? float.MaxValue : val0/val1;
                        break;
                    case OperatorTypeEnum.Exponent:
                        // A negative base with a fractional exponent, for example (-8)^0.5, gives
                        // NaN and therefore a false return.
                        Result = Math.Pow(val0, val1);
                        break;
                    case OperatorTypeEnum.Modulus:
                        // For doubles, x % 0 is NaN, so a zero divisor here makes the method
                        // return false, unlike division above.
                        Result = val0%val1;
                        break;
                    case OperatorTypeEnum.Multiplication:
                        Result = val0*val1;
                        break;
                    case OperatorTypeEnum.Subtraction:
                        Result = val0 - val1;
                        break;
                }
            }

            return !double.IsNaN(Result);
        }

        /// <summary>
        /// The write-back needs the reference point lookup to succeed. Beyond that it runs in any
        /// non-Layout mode, while Layout mode also needs ApplyInLayoutMode to be yes and, on an SaS
        /// host, a reference point that exists for calculation. The base geometry is built
        /// regardless, and its result is returned, not the calculation's.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points,
                                         out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var success = false;
            var refPointActual = SaRtUtils.GetRefPoint()(RefPoint,out success);
            if (Mode != SaMode.Layout || (ApplyInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || refPointActual.ActualExistsForCalcInSaS())))
            {
                if (success)
                {
                    var calcResult = double.NaN;

                    if (CalcValue(SaRtUtils, out calcResult))
                    {
                        // Both targets get the same value, and either name may be empty as long as
                        // FindErrors found the other set.
                        SaRtUtils.SetVariableValue()(VariableName, calcResult, this.GetParentSubassembly());
                        SaRtUtils.SetParamValue()(ParamName, calcResult, this.GetParentSubassembly());
                    }
                }
            }
            
            var getResult = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            
            // Virtual points are retagged on every call, whether or not a value was written.
            if (Points != null && Points.Count() > 0)
                foreach (var pt in Points)
                {
                    if (pt.IsVirtual)
                        pt.PointType = PointTypeEnum.Flow_ModifyVariable;
                }
            return getResult;
        }

        #region ISaFlowControl Members
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override BelviRen.Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.CalculateValue;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Shows the raw operand texts rather than resolved values, and names VariableName as
            // the target unless it is blank, then ParamName; for example "CalculateValue: Width +
            // 2 => W2".
            return string.Format("CalculateValue: {0} {1} {2} => {3}", Value0, Operator, Value1, (string.IsNullOrWhiteSpace(VariableName) ? ParamName : VariableName));
        }
        #endregion
    }
}
