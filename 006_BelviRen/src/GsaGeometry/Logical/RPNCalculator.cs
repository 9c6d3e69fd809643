/*
 * Evaluates a stored RPN stack against the parent subassembly and writes the result to a target
 * variable and a target parameter. The stack lives in a private field that the Stack property and
 * the IHasRPNStack accessors both go through, and the first read creates an empty stack.
 * GetGeometry evaluates only when the reference point resolves and the layout-mode gate allows it.
 * A failure's message goes into an error variable and can abort the subassembly. The base geometry
 * is then built and its virtual points are marked as variable-modifying flow points.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.RpnCalc;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Properties;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometryTypeCodeAttribute(GeometryTypeCodeEnum.RPNCalculator)]
    [GeometrySubcategory("Calculations")]
    [MinimumFeatureSetAttribute(FeatureSetEnum.BasicEdition)]
    public class RPNCalculator : SingleVirtualPointFlowBase, IHasRPNStack
    {

        /// <summary>
        /// Backing store shared by Stack, GetRpnStack and SetRpnStack. It stays null until the
        /// getter runs or a stack is set.
        /// </summary>
        private RpnStack _stack;

        public RPNCalculator()
            : base()
        {
            VariableName = string.Empty;
            ErrorMessageVariableName = string.Empty;
            // By default there is no evaluation in layout mode and no abort on error. Both targets
            // start blank, which FindErrors reports until one of them is filled in.
            ApplyInLayoutMode = "No";
            AbortOnError = "No";
            ParamName = string.Empty;
        }

        /// <summary>
        /// Reading Stack never returns null, because it goes through GetRpnStack. Writing it
        /// replaces the field directly.
        /// </summary>
        [Param("Stack", ParamAttribute.ParamTypeEnum.RpnStack, Category = "Logical Properties")]
        public RpnStack Stack
        {
            get
            {
                return GetRpnStack();
            }
            set
            {
                SetRpnStack(value);
            }
        }

        [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Target Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ParamName { get; set; }

        [Param("Error Message Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ErrorMessageVariableName { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode { get; set; }

        [Param("Abort On Error", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string AbortOnError { get; set; }

        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();
            var baseErrors = base.FindErrors();
            // Only one of the two targets is required. Names are trimmed first, so a name of only
            // whitespace counts as missing.
            if ((VariableName.Trim() == string.Empty) && (ParamName.Trim() == string.Empty))
            {
                errors.Add(Resources.TargetVariableOrParamNameNotSpecified);
            }
            // The missing-target error is listed before any errors from the base class.
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                errors.AddRange(baseErrors);
            }
            return errors;

        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var success = false;
            // The reference point is looked up before the gate, because in layout mode the SaS
            // check calls ActualExistsForCalcInSaS on it.
            var pt = SaRtUtils.GetRefPoint()(RefPoint, out success);
            // Outside layout mode the gate always passes. In layout mode ApplyInLayoutMode must
            // start with "y", and under an SaS host the reference point itself must report
            // ActualExistsForCalcInSaS; no separate SaS flag is read here.
            if (Mode != SaMode.LayoutMode || (ApplyInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || pt.ActualExistsForCalcInSaS())))
            {
                if (success)
                {
                    try
                    {
                        // One result is sent to both targets, and a blank target name is passed to
                        // its setter unchanged.
                        var calculatedValue = RpnUtils.EvalRPN(_stack, GetParentSubassembly(), SaRtUtils);
                        SaRtUtils.SetVariableValue()(VariableName, calculatedValue, GetParentSubassembly());
                        SaRtUtils.SetParamValue()(ParamName, calculatedValue, GetParentSubassembly());
                    }
                    catch (Exception ex)
                    {
                        // Any exception from the evaluation or from either setter lands here. Its
                        // message is stored in ErrorMessageVariableName, and an abort is requested
                        // only when AbortOnError starts with "y".
                        SaRtUtils.SetVariableValue()(ErrorMessageVariableName, ex.Message, GetParentSubassembly());
                        if (AbortOnError.ToLower().StartsWith("y"))
                        {
                            SaRtUtils.AbortSubassembly()(ex.Message);
                        }
                    }
                }
            }
            // The base geometry is built whether the evaluation was skipped, succeeded or failed.
            var retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (var point in Points)
                {
                    if (point.IsVirtual)
                    {
                        // Virtual points are marked as variable-modifying flow points; other
                        // points are left as they are.
                        point.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }
            return retVal;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.RPNCalculator;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // The label shows only the variable name. A calculator that targets only a parameter
            // shows "RpnCalculator=>" with nothing after the arrow.
            return string.Format("RpnCalculator=>{0}", VariableName);
        }

        public RpnStack GetRpnStack()
        {
            // Creates an empty stack on first read, so the getter always returns an instance and
            // later edits to it are kept in the field.
            if (_stack == null)
            {
                _stack = new RpnStack();
            }
            return _stack;
        }

        public void SetRpnStack(RpnStack stack)
        {
            _stack = stack;
        }

    }
}
