/*
 * Clamps a number into an optional range and writes the result to a target variable. GetGeometry
 * resolves Value, Min and Max through the runtime parameter lookup. A missing or unparseable bound
 * is replaced by the widest double limit on that side, and the variable is written only when Value
 * itself parses. FindErrors requires a target name, a value and at least one bound. The base
 * GetGeometry always runs afterwards, and its virtual points are marked as variable-modifying.
 */
using System;
using System.Collections.Generic;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities;
using SybeTraAppUtils.Conversion;
using System.Linq;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable, MinimumFeatureSet(FeatureSetEnum.StandardEdition), GeometryTypeCode(GeometryTypeCodeEnum.RestrictValueWithinLimits), GeometrySubcategory("Calculations")]
    public class RestrictValueWithinLimits : SingleVirtualPointFlowBase
    {
        [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Value", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Logical Properties")]
        public string SrcValue { get; set; }

        [Param("Min Value", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Logical Properties")]
        public string Min { get; set; }

        [Param("Max Value", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Logical Properties")]
        public string Max { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode { get; set; }

        public RestrictValueWithinLimits()
            : base()
        {
            VariableName = string.Empty;
            SrcValue = string.Empty;
            Min = string.Empty;
            Max = string.Empty;
            ApplyInLayoutMode = "Yes";
        }

        public override IEnumerable<string> FindErrors()
        {
            var result = new List<string>();
            var baseErrors = base.FindErrors();
            if (VariableName.Trim() == string.Empty)
                result.Add(Properties.Resources.TargetVariableNameIsNotSpecified);
            if (SrcValue.Trim() == string.Empty)
                result.Add(Properties.Resources.ValueZeroIsNotSpecified.Replace(" 0", string.Empty));
            // Either bound may be missing, because GetGeometry then uses an open limit on that
            // side.
            if (Min.Trim() == string.Empty && Max.Trim() == string.Empty)
                result.Add("Either Min, Max, or both should be specified.");

            // baseErrors is collected and added to the result.
            result.AddRange(baseErrors);
            return result;
        }

        /// <summary>
        /// Reports only the variable, since this step writes no parameter.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            if (!string.IsNullOrEmpty(VariableName.Trim()))
                return new[] { VariableName };
            else
                return new string[0];
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool pntFound = false;
            var pt = SaRtUtils.GetRefPoint()(RefPoint, out pntFound);
            // In LayoutPoints mode Apply In LayoutMode must start with y, in either case, and the
            // SaS check must pass. Outside that mode only the point lookup matters.
            if ((Mode != SaMode.LayoutPoints || (ApplyInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || pt.ActualExistsForCalcInSaS()))) && pntFound)
            {
                var result = double.NaN;
                double dOffset = SaRtUtils.GetSide()();

                double dMin = double.MinValue;
                // Reassigning after a failed parse restores the open bound, whatever the parse
                // left in dMin, so an empty Min means no lower limit. The same holds for dMax with
                // double.MaxValue.
                if (!SaRtUtils.GetParamValue()(Min, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), dOffset).TryParseDouble(out dMin))
                    dMin = double.MinValue;

                double dMax = double.MaxValue;
                if (!SaRtUtils.GetParamValue()(Max, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), dOffset).TryParseDouble(out dMax))
                    dMax = double.MaxValue;

                double dSrc = double.NaN;
                // A value that does not parse stays NaN and skips the write below, so this step
                // leaves the variable untouched.
                if (!SaRtUtils.GetParamValue()(SrcValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), dOffset).TryParseDouble(out dSrc))
                    dSrc = double.NaN;

                if (!double.IsNaN(dSrc))
                {
                    // Min is tested first, so when Min is above Max it wins: Min 5, Max 3 and
                    // value 4 give 5. In a normal range, Min 0 and Max 10 turn value 12 into 10
                    // and value -2 into 0, while value 7 stays 7.
                    if (dSrc < dMin)
                        result = dMin;
                    else if (dSrc > dMax)
                        result = dMax;
                    else
                        result = dSrc;

                    SaRtUtils.SetVariableValue()(VariableName, result, GetParentSubassembly());
                }
            }

            // This runs whether or not the variable was written.
            var baseRetVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (var p in Points)
                {
                    if (p.IsVirtual)
                        p.PointType = PointTypeEnum.Flow_ModifyVariable;
                }
            }

            return baseRetVal;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.RestrictValueWithinLimits;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // The label is built from the raw property text, and a blank bound is shown as a
            // placeholder instead of its text.
            string result = string.Format("RestrictValue: {0}::{{{1}...{2}}} => {3}", SrcValue, Min.IsNullOrWhitespace() ? "-" + 'ì' : Min, Max.IsNullOrWhitespace() ? 'ì'.ToString() : Max, VariableName);
            return result;
        }



    }
}
