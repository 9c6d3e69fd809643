/*
 * Performs a string replacement as a flow step and writes the result to a target variable and a
 * target parameter. The original text, the old value and the new value are each resolved through
 * the runtime parameter lookup, and every match of the old value is replaced by the new one.
 * GetGeometry decides from the mode, the reference point and the host whether to calculate. It
 * then always defers to the base class for its points and marks the virtual ones as
 * variable-modifying. FindErrors and the modified-name methods report which names the step writes
 * and which settings are missing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using BelviRen.Properties;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable, MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition), GeometryTypeCode(GeometryTypeCodeEnum.Replace), GeometrySubcategory("Strings")]
    public class Replace : SingleVirtualPointFlowBase
    {
        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Target Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ParamName { get; set; }

        [Param("Original String", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string OriginalString { get; set; }

        [Param("Old Value", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string OldValue { get; set; }

        [Param("New Value", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string NewValue { get; set; }

        public Replace()
            : base()
        {
            VariableName = string.Empty;
            NewValue = string.Empty;
            OldValue = string.Empty;
            OriginalString = string.Empty;
            ApplyInLayoutMode = "Yes";
            ParamName = string.Empty;
        }

        /// <summary>
        /// Only a non-blank name is reported, so a name made only of spaces counts as none. The
        /// same rule holds for ParamName below.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            if (!string.IsNullOrEmpty(VariableName.Trim()))
                return new string[] { VariableName };
            else
                return new string[0];
        }

        protected override IEnumerable<string> GetModifiedParamsImplement()
        {
            if (!string.IsNullOrEmpty(ParamName.Trim()))
                return new string[] { ParamName };
            else
                return new string[0];
        }

        /// <summary>
        /// Either target is enough, but at least one must be named. Old Value is checked as raw
        /// text, before any quote stripping in CalcValue. Base errors are appended after the local
        /// ones.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var result = new List<string>();
            var baseErrors = base.FindErrors();
            if (VariableName.Trim() == string.Empty && ParamName.Trim() == string.Empty)
                result.Add(Resources.TargetVariableOrParamNameNotSpecified);
            if (OldValue.Trim() == string.Empty)
                result.Add("Old Value (Required) is not specified.");
            if (baseErrors != null && baseErrors.Count() > 0)
                result.AddRange(baseErrors);

            return result;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Replace;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Always returns true, and GetGeometry writes only on a true result. RefPoint goes through
        /// int.Parse here, so it must hold an integer string. Example: original A-B-C, old value -,
        /// new value '_' gives new text _ and the result A_B_C.
        /// </summary>
        private bool CalcValue(SubassemblyRuntimeUtilities SaRtUtils, out string Result)
        {
            var blRetVal = true;
            Result = string.Empty;

            var side = SaRtUtils.GetSide()();
            var originalStr = SaRtUtils.GetParamValue()(OriginalString, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            var oldStr = SaRtUtils.GetParamValue()(OldValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            if (oldStr.Length >= 2 && oldStr.StartsWith("'") && oldStr.EndsWith("'"))
            {
                // A value of exactly two quotes becomes empty; a lone quote character has Length
                // 1, starts and ends with a quote, and is left as it is.
                if (oldStr.Length == 2)
                    oldStr = string.Empty;
                else
                    oldStr = oldStr.Substring(1, oldStr.Length - 2);
            }

            var newStr = SaRtUtils.GetParamValue()(NewValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            // The new value gets the same quote stripping as the old one, so two quotes alone
            // replace each match with nothing.
            if (newStr.Length >= 2 && newStr.StartsWith("'") && newStr.EndsWith("'"))
            {
                if (newStr.Length == 2)
                    newStr = string.Empty;
                else
                    newStr = newStr.Substring(1, newStr.Length - 2);
            }

            Result = originalStr.Replace(oldStr, newStr);

            return blRetVal;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool pntFound = false;
            var pt = SaRtUtils.GetRefPoint()(RefPoint, out pntFound);
            // Outside LayoutPoints mode the step runs whenever the point is found and the SaS
            // check passes. In LayoutPoints mode ApplyInLayoutMode must also start with y, in
            // either case. When the host is SaS, the reference point must also report
            // ActualExistsForCalcInSaS.
            if ((Mode != SaMode.LayoutPoints || ApplyInLayoutMode.ToLower().StartsWith("y")) && pntFound &&
                (!SaRtUtils.GetHostIsSaS()() || pt.ActualExistsForCalcInSaS()))
            {
                var result = string.Empty;
                if (CalcValue(SaRtUtils, out result))
                {
                    // Both targets get the same text, and a target name left empty is still passed
                    // to its setter.
                    SaRtUtils.SetVariableValue()(VariableName, result, GetParentSubassembly());
                    SaRtUtils.SetParamValue()(ParamName, result, GetParentSubassembly());
                }
            }

            // This runs even when the calculation was skipped, so the step still yields the base
            // class's points.
            var baseRetVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if (Points != null && Points.Count() > 0)
            {
                foreach (var p in Points)
                {
                    // Only virtual points are retyped; other points keep the type the base gave
                    // them.
                    if (p.IsVirtual)
                        p.PointType = PointTypeEnum.Flow_ModifyVariable;
                }
            }

            return baseRetVal;
        }


        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // The label is built from the raw property text, not from resolved values.
            string result = string.Format("Replace: {0}:'{2}'->'{1}' => {3}", OriginalString, OldValue, NewValue, VariableName);
            return result;
        }


    }
}
