/*
 * Joins two resolved strings around a resolved delimiter and writes the text to a target variable
 * and/or parameter of the parent subassembly while geometry is evaluated. GetGeometry decides
 * whether the step runs. CalcValue looks up Value0, Delimiter and Value1 through the runtime
 * parameter lookup and concatenates them. The base class then supplies the virtual points, which
 * are retagged as variable-modifying flow points. FindErrors and the GetModified* overrides track
 * the same two targets.
 */
using BelviRen.DataAccess.Provider;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Helpers;
using ReadableNameAttribute = BelviRen.Enumerations.ReadableNameAttribute;
using System.Windows;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.DynamicMethods;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.CombineStrings)]
    [GeometrySubcategory("Strings")]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    public class CombineStrings : SingleVirtualPointFlowBase
    {
        /// <summary>
        /// Every string property starts non-null because the Trim calls in FindErrors and the
        /// GetModified* methods would throw on null.
        /// </summary>
        public CombineStrings()
        {
            VariableName = string.Empty;
            Value0 = string.Empty;
            Value1 = string.Empty;
            Delimiter = ", ";
            ApplyInLayoutMode = "Yes";
            ParamName = string.Empty;
        }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Target Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ParamName { get; set; }

        [Param("Value 0", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string Value0 { get; set; }

        [Param("Value 1", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string Value1 { get; set; }

        [Param("Delimiter", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string Delimiter { get; set; }

        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            if (!string.IsNullOrEmpty(VariableName.Trim()))
                return new[] { VariableName };
            return new string[0];
        }

        protected override IEnumerable<string> GetModifiedParamsImplement()
        {
            if (!string.IsNullOrEmpty(ParamName.Trim()))
                return new[] { ParamName };
            return new string[0];
        }

        /// <summary>
        /// Delimiter is not validated, so an empty delimiter is accepted and the two values are
        /// joined directly. Base errors follow the step's own errors.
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

        protected override BelviRen.Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.CombineStrings;
        }
        
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }
        
        /// <summary>
        /// Always returns true. Each of the three texts is resolved with the parent subassembly,
        /// the current point, RefPoint as an integer and the side, then placed in the order Value0,
        /// Delimiter, Value1, so "A", ", " and "B" give "A, B". int.Parse throws if RefPoint is not
        /// an integer string.
        /// </summary>
        private bool CalcValue(SubassemblyRuntimeUtilities SaRtUtils, out string Result)
        {
            var success = true;
            Result = string.Empty;
            var side = SaRtUtils.GetSide()();
            var value0Text = SaRtUtils.GetParamValue()(Value0, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            var value1Text = SaRtUtils.GetParamValue()(Value1, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            var delimiterText = SaRtUtils.GetParamValue()(Delimiter, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            Result = string.Format("{0}{1}{2}", value0Text, delimiterText, value1Text);
            return success;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points,
                                         out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var success = false;
            var refPointActual = SaRtUtils.GetRefPoint()(RefPoint, out success);
            // Here the SaS host check applies in every mode, not only in Layout mode. Any
            // write-back needs a successful lookup and, on an SaS host, a reference point that
            // exists for calculation.
            if (Mode != SaMode.Layout || ApplyInLayoutMode.ToLower().StartsWith("y"))
            {
                if (success)
                {
                    if (!SaRtUtils.GetHostIsSaS()() || refPointActual.ActualExistsForCalcInSaS())
                    {
                        var calcResult = string.Empty;

                        if (CalcValue(SaRtUtils, out calcResult))
                        {
                            // The joined text goes to both targets unchanged, and an empty target
                            // name is passed through just like a set one.
                            SaRtUtils.SetVariableValue()(VariableName, calcResult, this.GetParentSubassembly());
                            SaRtUtils.SetParamValue()(ParamName, calcResult, this.GetParentSubassembly());
                        }
                    }
                }
            }

            var getResult = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            // Virtual points are retagged on every call, whether or not text was written, and the
            // base result is what the method returns.
            if (Points != null && Points.Count() > 0)
                foreach (var pt in Points)
                {
                    if (pt.IsVirtual)
                        pt.PointType = PointTypeEnum.Flow_ModifyVariable;
                }
            return getResult;
        }

        #region ISaFlowControl Members

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Only VariableName is shown as the target, even when just ParamName is set, and the
            // texts appear unresolved; for example "CombineStrings: A<, >B => Names".
            return string.Format("CombineStrings: {0}<{1}>{2} => {3}", Value0, Delimiter, Value1, VariableName);
        }

        #endregion
    }
}
