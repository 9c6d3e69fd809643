/*
 * Resolves a superelevation value for the current side from a target object named by the alignment
 * target parameter, and writes it to a variable. The value is taken at the current station or at
 * an overridden one. The sign can be flipped. When nothing is resolved, Default Value is parsed
 * instead, and if that also fails, NaN is written. As in the other flow steps, the base
 * GetGeometry always runs afterwards and its virtual points are marked as variable-modifying.
 */
using System;
using System.Collections.Generic;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.SaGeometryBase;
using System.Linq;
using BelviRen.Aecos;
using BelviRen.Parameters;
using BelviRen.Utilities;
using SybeTraAppUtils.Conversion;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable, MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition), GeometryTypeCode(GeometryTypeCodeEnum.ResolveSuperOnTarget), GeometrySubcategory("Calculations")]
    public class ResolveSuperOnTarget : SingleVirtualPointFlowBase
    {
        [Param("Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Alignment Target Parameter Name", ParamAttribute.ParamTypeEnum.TargetAlignment, false, Category = "Target Parameters")]
        public string AlignmentTarget { get; set; }

        [Param("Station Override", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, false, Category = "Geometry")]
        public string StationOverride { get; set; }

        [Param("Default Value", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, false, Category = "Geometry")]
        public string DefaultValue { get; set; }

        [Param("Superelevation", ParamAttribute.ParamTypeEnum.Superelevation, false, Category = "Geometry")]
        public virtual string Superelevation { get; set; }

        [Param("Flip Super", ParamAttribute.ParamTypeEnum.AnyBool, Category = "Logical Properties")]
        public string FlipSuper { get; set; }

        public ResolveSuperOnTarget()
            : base()
        {
            VariableName = string.Empty;
            AlignmentTarget = string.Empty;
            StationOverride = string.Empty;
            Superelevation = string.Empty;
            DefaultValue = "NaN";
            FlipSuper = "False";
        }

        /// <summary>
        /// Only the variable name is required; the target, station and superelevation settings are
        /// not checked here.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var result = new List<string>();
            var baseErrors = base.FindErrors();
            if (VariableName.Trim() == string.Empty)
                result.Add(Properties.Resources.RequiredVariableNameNotSpecified);
            if (baseErrors != null && baseErrors.Count() > 0)
                result.AddRange(baseErrors);

            return result;
        }

        /// <summary>
        /// Removes every occurrence of two backslashes followed by XP from the stored text and then
        /// trims it. The result is the name looked up as a Target parameter.
        /// </summary>
        private string GetTargetParamName()
        {
            return AlignmentTarget.Replace("\\\\XP", string.Empty).Trim();
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool pntFound = false;
            var pt = SaRtUtils.GetRefPoint()(RefPoint, out pntFound);
            // Outside LayoutPoints mode only the point lookup matters. In LayoutPoints mode the
            // host must not be SaS, or the point must report ActualExistsForCalcInSaS. Unlike the
            // similar steps, there is no layout-mode switch.
            if (pntFound && (Mode != SaMode.LayoutPoints || (!SaRtUtils.GetHostIsSaS()() || pt.ActualExistsForCalcInSaS())))
            {
                var corName = GetParentSubassembly().CorridorId;
                var baselineName = GetParentSubassembly().BaselineId;
                var assmeblyName = GetParentSubassembly().AssemblyId;

                var offset = SaRtUtils.GetSide()();
                double result = double.NaN;

                var side = SaRtUtils.GetSide()();
                // A blank Superelevation skips target resolution and leaves result NaN, so the
                // default is used. So does one that is a trailing part of the DoNotUse name, such
                // as the full name.
                if (Superelevation.Trim() != string.Empty)
                    if (!SuperelevationTypeEnum.DoNotUse.ToString().EndsWith(Superelevation))
                    {
                        // Calculate the superelevation from the target object:
                        var alname = GetTargetParamName();
                        ParameterBase paramAlObj = GetParentSubassembly().GetExternalParametersSrc().GetParameter(alname, SaParamTypeEnum.Target);
                        // Without a runtime value on the target parameter, nothing is resolved and
                        // the default applies.
                        if (paramAlObj.RuntimeValue != null)
                        {
                            var targetcorobj = paramAlObj.RuntimeValue;
                            var calcStation = double.NaN;
                            // An override that resolves to text that does not parse leaves
                            // calcStation NaN, and that NaN is passed on as is. Only an empty
                            // override falls back to the current station.
                            if (StationOverride.Trim() != string.Empty)
                            {
                                var st = double.NaN;
                                if (SaRtUtils.GetParamValue()(StationOverride, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side).TryParseDouble(out st))
                                    calcStation = st;
                            }
                            else
                                calcStation = SaRtUtils.GetCurrentStation()();
                            result = SaRtUtils.ResolveSuperOnTarget()(targetcorobj, Superelevation, calcStation, side, GetParentSubassembly());
                            // The flip applies only to a target-resolved value, so the default is
                            // never negated. Example: 0.02 with Flip Super true gives -0.02.
                            if (SaRtUtils.ParseBool()(SaRtUtils.GetParamValue()(FlipSuper, GetParentSubassembly(), SaRtUtils.GetPoint(), pt.Id, SaRtUtils.GetSide()()), null))
                                result *= -1.0;
                        }
                    }
            
                // NaN here means either that resolution was skipped or that the resolver itself
                // returned NaN.
                if (double.IsNaN(result))
                {
                    var potential = double.NaN;
                    if (SaRtUtils.GetParamValue()(DefaultValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side).TryParseDouble(out potential))
                        result = potential;
                }

                // The value is written even when it is still NaN.
                SaRtUtils.SetVariableValue()(VariableName, result, GetParentSubassembly());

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
            return GeometryTypeCodeEnum.ResolveSuperOnTarget;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            string result = string.Format("Tgt SE: {0}=>{1}", GetTargetParamName(), VariableName);
            return result;
        }

    }
}
