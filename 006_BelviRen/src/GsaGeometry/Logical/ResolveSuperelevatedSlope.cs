/*
 * Works out a cross slope and writes it to a target variable, a target parameter, or both.
 * CalcValue tries three sources in order and stops at the first one that gives a number. The first
 * source is a superelevation resolved on the target object named by SE Offset Target. The second
 * is the Superelevation setting itself read as a value, and the last is Default Slope. The first
 * two are skipped entirely in LayoutPoints mode. GetGeometry decides whether to calculate, then
 * always runs the base GetGeometry and marks its virtual points as variable-modifying.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Conversion;
using BelviRen.Utilities;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable, GeometryTypeCode(GeometryTypeCodeEnum.ResolveSuperelevatedSlope), MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition), GeometrySubcategory("Calculations")]
    public class ResolveSuperelevatedSlope : SingleVirtualPointFlowBase
    {
        [Param("Default Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string DefaultSlope { get; set; }

        [Param("Superelevation", ParamAttribute.ParamTypeEnum.Superelevation, false, Category = "Geometry")]
        public virtual string Superelevation { get; set; }

        [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Target Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ParamName { get; set; }

        [Param("SE Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.TargetAlignment, false, Category = "Target Parameters")]
        public string SEOffsetTarget { get; set; }

        [Param("Station Override", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, false, Category = "Geometry")]
        public string StationOverride { get; set; }

        [Param("Apply Default In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyDefaultInLayoutMode { get; set; }

        [Param("Flip Super", ParamAttribute.ParamTypeEnum.AnyBool, Category = "Logical Properties")]
        public string FlipSuper { get; set; }

        public ResolveSuperelevatedSlope()
            : base()
        {
            DefaultSlope = "0.05";

            // With this default, the Superelevation text is a trailing part of the DoNotUse name,
            // so the literal fallback in CalcValue is skipped until the setting is changed.
            Superelevation = SuperelevationTypeEnum.DoNotUse.ToString();

            VariableName = string.Empty;

            ParamName = string.Empty;

            ApplyDefaultInLayoutMode = "Yes";

            SEOffsetTarget = string.Empty;

            StationOverride = string.Empty;

            FlipSuper = "False";
        }

        /// <summary>
        /// A blank or all-space name is not reported as modified; the same rule holds for ParamName
        /// below.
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
        /// At least one of the two targets must be named; no source setting is checked.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var result = new List<string>();
            var baseErrors = base.FindErrors();
            if (VariableName.Trim() == string.Empty && ParamName.Trim() == string.Empty)
                result.Add(Properties.Resources.TargetVariableOrParamNameNotSpecified);
            if (baseErrors != null && baseErrors.Count() > 0)
                result.AddRange(baseErrors);

            return result;
        }

        private string GetTargetParamName()
        {
            return SEOffsetTarget.Replace("\\\\XP", string.Empty).Trim();
        }

        /// <summary>
        /// Returns true only when a number was found, and GetGeometry writes only then. Each later
        /// source is tried only while the value is still NaN.
        /// </summary>
        private bool CalcValue(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out double Result)
        {
            Result = double.NaN;
            double result = double.NaN;
            var side = SaRtUtils.GetSide()();

            // Calculate the nominal superelevation from the target object:
            double potentialSEResult = double.NaN;
            // In LayoutPoints mode this block is skipped, so only Default Slope can supply the
            // value.
            if (Mode != SaMode.LayoutPoints)
            {
                var alname = GetTargetParamName();
                // A blank target name gives null here, and the IsNotNull check below treats that
                // as no target.
                ParameterBase paramAlObj = alname.IsNullOrWhitespace() ? null : GetParentSubassembly().GetExternalParametersSrc().GetParameter(alname, SaParamTypeEnum.Target);

                // The multiplier is computed once and applied to both the target value and the
                // literal superelevation value, but never to Default Slope. Example: Flip Super
                // true and a resolved 0.02 give -0.02, while a default of 0.05 stays 0.05.
                double multiplier = SaRtUtils.ParseBool()(SaRtUtils.GetParamValue()(FlipSuper, GetParentSubassembly(),
                    SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()), null) ? -1.0 : 1.0;

                if (paramAlObj.IsNotNull() && paramAlObj.RuntimeValue != null)
                {
                    var targetcorobj = paramAlObj.RuntimeValue;
                    var calcStation = double.NaN;
                    // An override that resolves to text that does not parse leaves calcStation
                    // NaN. Only an empty override uses the current station.
                    if (StationOverride.Trim() != string.Empty)
                    {
                        var st = double.NaN;
                        if (SaRtUtils.GetParamValue()(StationOverride, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side).TryParseDouble(out st))
                            calcStation = st;
                    }
                    else
                        calcStation = SaRtUtils.GetCurrentStation()();
                    result = SaRtUtils.ResolveSuperOnTarget()(targetcorobj, Superelevation, calcStation, side, GetParentSubassembly());
                    result *= multiplier;
                }

               // This is reached when no target was resolved or the resolver returned NaN. The
               // Superelevation text is then adjusted by AdjustSERefForLiteral and read as a
               // value, unless it is blank or a trailing part of the DoNotUse name.
               if (double.IsNaN(result))
                   if (!Superelevation.Trim().IsNullOrWhitespace())
                       if (!SuperelevationTypeEnum.DoNotUse.ToString().EndsWith(Superelevation.Trim()))
                           if (SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(Superelevation), GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side).TryParseDouble(out potentialSEResult))
                               {
                                   result = potentialSEResult;
                                   result *= multiplier;
                               }
            }

            // Default Slope is the last source and is read without the flip.
            if (double.IsNaN(result))
            {
                if (SaRtUtils.GetParamValue()(DefaultSlope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side).TryParseDouble(out potentialSEResult))
                    result = potentialSEResult;
            }

            Result = result;

            return !double.IsNaN(Result);
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool pntFound = false;
            var pt = SaRtUtils.GetRefPoint()(RefPoint, out pntFound);
            // Outside LayoutPoints mode only the point lookup matters. In LayoutPoints mode Apply
            // Default In LayoutMode must start with y, in either case, and the SaS check must
            // pass; CalcValue then yields only the default.
            if ((Mode != SaMode.LayoutPoints || (ApplyDefaultInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || pt.ActualExistsForCalcInSaS()))) && pntFound)
            {
                var result = double.NaN;
                if (CalcValue(Mode, SaRtUtils, out result))
                {
                    // Both targets get the same number, and nothing is written when CalcValue
                    // finds no value.
                    SaRtUtils.SetVariableValue()(VariableName, result, GetParentSubassembly());
                    SaRtUtils.SetParamValue()(ParamName, result, GetParentSubassembly());
                }
            }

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
            return GeometryTypeCodeEnum.ResolveSuperelevatedSlope;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // The doubled braces print as literal braces in the label.
            string result = string.Format("ResolveSE: {{...}} => v:{0}, p:{1}", VariableName, ParamName);
            return result;
        }
    }
}
