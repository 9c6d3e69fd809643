/*
 * Computes an elevation change along a catenary (hanging-cable) curve, writes it into a named
 * subassembly variable, and then lets the base flow class emit its point. The curve is
 * a·cosh((x−x0)/a), with its lowest point halfway along the span. It is shifted so the span start
 * is at zero, so the stored value is the rise or drop relative to the span ends. FindErrors checks
 * the raw parameter strings. GetGeometry resolves them at run time, computes and stores the value,
 * then calls the base and retypes any virtual points it returns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

using BelviRen.Properties;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;

using SybeTraAppUtils.Collections;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Envelopes;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Its work is a side effect: before the base class builds its geometry, the variable named by
    /// DeltaElevationVariableName receives the computed elevation difference.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.DeltaElevationByCatenaryCurve)]
    [GeometrySubcategory("Calculations")]
    public class DeltaElevationByCatenaryCurve : SingleVirtualPointFlowBase
    {

        #region Parameters
        /// <summary>
        /// Target variable for the result; FindErrors rejects a blank name.
        /// </summary>
        [Param("Delta Elevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string DeltaElevationVariableName { get; set; }

        /// <summary>
        /// Position along the span where the elevation is evaluated, measured from the span start
        /// at x = 0.
        /// </summary>
        [Param("Horizontal Distance", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string HorizontalDistance { get; set; }

        /// <summary>
        /// Full span length; the curve's lowest point is placed at half of it.
        /// </summary>
        [Param("Horizontal Distance To End", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string HorizontalDistanceToEnd { get; set; }

        /// <summary>
        /// Scale of the curve in a·cosh(x/a); larger values give a flatter curve with less sag.
        /// Zero is rejected because it is a divisor.
        /// </summary>
        [Param("a", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string a { get; set; }


        /// <summary>
        /// Outside Calc mode, the computation runs only when this value starts with "y" in any
        /// case.
        /// </summary>
        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }
        #endregion

        #region Constructor
        /// <summary>
        /// The defaults describe a 200 span with a = 100, evaluated at the start, where the result
        /// is 0. The variable name is left blank and must be filled in to pass FindErrors.
        /// </summary>
        public DeltaElevationByCatenaryCurve()
        {
            this.DeltaElevationVariableName = string.Empty;

            this.HorizontalDistance = "0.0";
            this.HorizontalDistanceToEnd = "200.0";
            this.a = "100.0";
            this.ApplyInLayoutMode = "Yes";
        }
        #endregion Constructor

        #region Overrides
        /// <summary>
        /// This class's errors come first and the base errors are appended after them; an empty
        /// list means no problems were found.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> errors = new List<string>();

            IEnumerable<string> e = base.FindErrors();



            if (this.DeltaElevationVariableName.Trim() == string.Empty)
            {
                errors.Add(Resources.RequiredDeltaElevationVariableNameNotSpecified);
            }


            if (this.HorizontalDistance.Trim() == string.Empty)
            {
                errors.Add(Resources.RequiredHorizontalDistanceNotSpecified);
            }
            if (this.HorizontalDistanceToEnd.Trim() == string.Empty)
            {
                errors.Add(Resources.RequiredHorizontalDistanceToEndNotSpecified);
            }
            if (this.a.Trim() == string.Empty)
            {
                errors.Add(Resources.Required_a_NotSpecified);
            }


            // Only a value that parses as a literal number can be checked here. A value that
            // resolves to zero at run time is instead skipped by the a != 0 test in GetGeometry,
            // which leaves the variable unset.
            if (this.a.Trim() != string.Empty)
            {
                double av = Double.NaN;
                if (ConversionUtils.TryParseDouble(this.a, out av))
                {
                    if (av == 0.0)
                    {
                        errors.Add(Resources.ValueFor_a_CannotBeZero);
                    }
                }
            }

            if (e != null)
            {
                if (e.Count() > 0)
                {
                    errors.AddRange(e);
                }
            }

            return errors;
        }
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.DeltaElevationByCatenaryCurve;
        }

        /// <summary>
        /// The three inputs go through GetParamValue with the parent subassembly, point, reference
        /// point and side before parsing; RefPoint must hold an integer or Int32.Parse throws.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool hasRef = false;
            ISaPointBase Ref1 = SaRtUtils.GetRefPoint().Invoke(this.RefPoint, out hasRef);

            // Calc mode always computes. Layout mode also needs ApplyInLayoutMode, and on a SaS
            // host the reference point must report ActualExistsForCalcInSaS. The ||
            // short-circuits, so that call happens only on a SaS host.
            if (Mode == SaMode.Calc || (this.ApplyInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS().Invoke() || Ref1.ActualExistsForCalcInSaS())))
            {
                if (hasRef)
                {
                    double d = Double.NaN;
                    double dist2end = Double.NaN;
                    // Each value starts as NaN and is overwritten only on a successful parse. Any
                    // unparsed input therefore stays NaN, the check below skips the calculation,
                    // and the variable keeps its previous value.
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.HorizontalDistanceToEnd, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaRtUtils.GetSide().Invoke()), out d))
                    {
                        dist2end = d;
                    }

                    double dist = Double.NaN;
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.HorizontalDistance, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaRtUtils.GetSide().Invoke()), out d))
                    {
                        dist = d;
                    }

                    double a = Double.NaN;
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.a, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaRtUtils.GetSide().Invoke()), out d))
                    {
                        a = d;
                    }



                    if ((!Double.IsNaN(dist2end)) && (!Double.IsNaN(dist)) && (!Double.IsNaN(a)))
                    {
                        if (a != 0)
                        {
                            // Worked example with dist2end = 200 and a = 100: x0 = 100, and y0 =
                            // 100·cosh(−1) ≈ 154.31, which is the curve height at x = 0.
                            double x0 = dist2end / 2.0;
                            double y0 = this.CalcCatenaryCurveZ(a, 0.0, x0, 0.0);

                            // Subtracting y0 makes the result zero at both span ends and negative
                            // between them. At dist = 100 with the example values, zi =
                            // 100·cosh(0) − 154.31 ≈ −54.31, the deepest sag.
                            double zi = this.CalcCatenaryCurveZ(a, dist, x0, -1.0 * y0);

                            SaRtUtils.SetVariableValue().Invoke(this.DeltaElevationVariableName, zi, this.GetParentSubassembly());
                        }
                    }
                }
            }








            // The base runs whether or not the variable was set, and its return value is passed
            // through unchanged.
            bool ret = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if (Points != null)
            {
                if (Points.Count() > 0)
                {
                    foreach (ISaPointBase p in Points)
                    {
                        // Virtual points are retyped as variable-modifying flow points, replacing
                        // whatever type the base assigned.
                        if (p.IsVirtual)
                        {
                            p.PointType = PointTypeEnum.Flow_ModifyVariable;
                        }
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Catenary height at x for a curve whose vertex is at x0, raised or lowered by y0.
        /// </summary>
        private double CalcCatenaryCurveZ(double a, double x, double x0, double y0)
        {
            return a * Math.Cosh((x - x0) / a) + y0;
        }

        /// <summary>
        /// Label for layout display, naming the target variable.
        /// </summary>
        public override string GetNonGeometryLabelText()
        {
            return string.Format("dZ: Catenary Curve => {0}", this.DeltaElevationVariableName);
        }
        #endregion Overrides
    }
}
