/*
 * Moves a slope from a default value toward a target value by no more than a tolerance, and writes
 * the result to a named variable, a named parameter, or both. GetGeometry first decides whether to
 * run from the mode, the reference point and ApplyInLayoutMode. It then resolves the three inputs
 * through GetParamValue and computes the limited slope. Whether or not it ran, the base flow point
 * is returned with its virtual points marked as variable-modifying. GetModifiedVariablesImplement
 * and GetModifiedParamsImplement report the same targets that GetGeometry writes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils.Conversion;

namespace BelviRen.GsaGeometry.Logical
{
    #region ApplySlopeTolerance

    [Serializable]
    [GeometrySubcategory("Calculations")]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.ApplySlopeTolerance)]
    public class ApplySlopeTolerance : SingleVirtualPointFlowBase
    {
        /// <summary>
        /// ApplyInLayoutMode defaults to "Yes" here. With equal default and target slopes of 0.0,
        /// the computed result is 0.0 until the inputs are changed.
        /// </summary>
        public ApplySlopeTolerance()
        {
            this.VariableName = string.Empty;
            this.ParamName = string.Empty;
            this.DefaultSlope = "0.0";
            this.TargetSlope = "0.0";
            this.Tolerance = "0.01";
            this.ApplyInLayoutMode = "Yes";
        }

        #region Public Properties

        [Param("Default Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public string DefaultSlope { get; set; }

        [Param("Target Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public string TargetSlope { get; set; }

        [Param("Tolerance", ParamAttribute.ParamTypeEnum.Distance, false, Category = "Geometry")]
        public string Tolerance { get; set; }

        /// <summary>
        /// Either this name or ParamName must be non-blank for the calculation to run.
        /// </summary>
        [Param("Calculated Slope Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Calculated Slope Target Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ParamName { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode
        {
            get;
            set;
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Trim is called on the name, so it must not be null; a blank name reports no modified
        /// variable.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            if (!string.IsNullOrEmpty(this.VariableName.Trim()))
            {
                return new string[] { this.VariableName };
            }

            return new string[0];
        }

        protected override IEnumerable<string> GetModifiedParamsImplement()
        {
            if (!string.IsNullOrEmpty(this.ParamName.Trim()))
            {
                return new string[] { this.ParamName };
            }

            return new string[0];
        }

        #endregion

        #region Public Methods

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.ApplySlopeTolerance;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // With the constructor defaults and a variable named S, this reads
            // "ApplySlopeTolerance: 0.0->0.0,0.01 => S". The parameter name is shown only when the
            // variable name is blank.
            return string.Format("ApplySlopeTolerance: {0}->{1},{2} => {3}", this.DefaultSlope, this.TargetSlope, this.Tolerance, string.IsNullOrWhiteSpace(this.VariableName) ? this.ParamName : this.VariableName);
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points, out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links, out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            double side = SaRtUtils.GetSide()();
            bool refPointExists = false;
            var refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out refPointExists);
            bool runningInLPS = SaRtUtils.GetHostIsSaS()();
            double calculatedSlope = double.NaN;

            bool shouldExecute = false;

            if (Mode == Enumerations.SaMode.Layout)
            {
                // Read as: (running in SaS and the point actually exists for calculation there) or
                // the reference point exists. Only then is ApplyInLayoutMode resolved and parsed
                // as a bool.
                if (runningInLPS && refPoint.ActualExistsForCalcInSaS() || refPointExists)
                {
                    // RefPoint must hold an integer, since Int32.Parse throws otherwise; the same
                    // holds for each GetParamValue call below.
                    bool applyInLpsMode = SaRtUtils.ParseBool()(SaRtUtils.GetParamValue()(this.ApplyInLayoutMode, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaRtUtils.GetSide()()), null);

                    if (applyInLpsMode)
                    {
                        shouldExecute = true;
                    }
                }
            }
            else
            {
                if (refPointExists)
                {
                    shouldExecute = true;
                }
            }

            if (shouldExecute)
            {
                bool good = false;

                if (!string.IsNullOrWhiteSpace(this.VariableName) || !string.IsNullOrWhiteSpace(this.ParamName))
                {
                    double defaultSlope = double.NaN;
                    double targSlope = double.NaN;

                    double value = double.NaN;

                    // Each input is resolved to a string and parsed in turn. If any of the three
                    // fails, good stays false and nothing is written.
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DefaultSlope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out value))
                    {
                        defaultSlope = value;
                        value = double.NaN;
                        targSlope = double.NaN;

                        if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.TargetSlope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out value))
                        {
                            targSlope = value;
                            value = double.NaN;

                            double tol = 0.0;

                            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Tolerance, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out value))
                            {
                                // The tolerance's sign is ignored, so -0.5 acts like 0.5.
                                tol = System.Math.Abs(value);

                                double diff = targSlope - defaultSlope;

                                // A zero difference is handled separately because dir divides by
                                // the absolute difference; otherwise dir is +1 or -1.
                                if (diff != 0)
                                {
                                    double dir = diff / System.Math.Abs(diff);

                                    // Example: default 2.0, target 5.0 and tolerance 0.5 give a
                                    // diff of 3.0, which exceeds tol, so the result is 2.0 + 0.5 =
                                    // 2.5. With target 2.3, the diff of 0.3 is within tolerance
                                    // and the result is 2.3.
                                    if (System.Math.Abs(diff) > tol)
                                    {
                                        calculatedSlope = defaultSlope + (dir * tol);
                                    }
                                    else
                                    {
                                        calculatedSlope = targSlope;
                                    }
                                }
                                else
                                {
                                    calculatedSlope = defaultSlope;
                                }

                                good = true;
                            }
                        }
                    }
                }

                if (good)
                {
                    // Both setters are called with whichever names were given; only one of them
                    // needs to be non-blank to reach this point.
                    SaRtUtils.SetVariableValue()(this.VariableName, calculatedSlope, this.GetParentSubassembly());
                    SaRtUtils.SetParamValue()(this.ParamName, calculatedSlope, this.GetParentSubassembly());
                }
            }

            // The base point is built whether or not the slope was applied.
            bool result = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if (Points != null && Points.Count() > 0)
            {
                foreach (var pt in Points)
                {
                    if (pt.IsVirtual)
                    {
                        pt.PointType = SaGeometryBase.PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }

            return result;
        }

        #endregion
    }

    #endregion
}
