/*
 * Draws a pseudo-random double between a minimum and a maximum and writes it to a target variable
 * and a target parameter of the parent subassembly. Both bounds are stored as text and resolved
 * through the runtime parameter lookup on every GetGeometry call, so they can differ from one call
 * to the next. A value is drawn only when the reference point resolves, the layout-mode gate
 * passes and both bounds parse. The base geometry is then built and its virtual points are marked
 * as variable-modifying flow points. FindErrors reports a missing target and blank bounds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Properties;
using SybeTraAppUtils.Conversion;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [MinimumFeatureSetAttribute(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCodeAttribute(GeometryTypeCodeEnum.RandomNumber)]
    [GeometrySubcategory("Calculations")]
    public class RandomNumber : SingleVirtualPointFlowBase
    {
        public RandomNumber()
            : base()
        {
            // The default range is 0.0 to 1.0, and by default a value is drawn in layout mode too.
            MinValue = "0.0";
            MaxValue = "1.0";
            ApplyInLayoutMode = "Yes";
            ParamName = string.Empty;
            VariableName = string.Empty;
        }

        [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Target Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ParamName { get; set; }

        /// <summary>
        /// Both bounds are text typed as DeltaDistance and are not parsed until GetGeometry
        /// resolves them.
        /// </summary>
        [Param("Min Value", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Logical Properties")]
        public string MinValue { get; set; }

        [Param("Max Value", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Logical Properties")]
        public string MaxValue { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode { get; set; }

        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();
            var baseErrors = base.FindErrors();
            // Either a variable name or a parameter name satisfies the target check. A name of
            // only whitespace counts as blank.
            if ((VariableName.Trim() == string.Empty) && (ParamName.Trim() == string.Empty))
            {
                errors.Add(Resources.TargetVariableOrParamNameNotSpecified);
            }
            // Only blank bounds are reported here. Text that later fails to parse, or a minimum
            // above the maximum, is not reported.
            if(MinValue.Trim() == string.Empty)
            {
                errors.Add(Resources.RequiredMinValueNotSpecified);
            }
            if (MaxValue.Trim() == string.Empty)
            {
                errors.Add(Resources.RequiredMaxValueNotSpecified);
            }
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                errors.AddRange(baseErrors);
            }
            return errors;

        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var success = false;
            var pt = SaRtUtils.GetRefPoint()(RefPoint, out success);
            // Outside layout mode the gate always passes. In layout mode ApplyInLayoutMode must
            // start with "y", and under an SaS host the reference point must report
            // ActualExistsForCalcInSaS.
            if (Mode != SaMode.LayoutMode || (ApplyInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || pt.ActualExistsForCalcInSaS())))
            {
                if (success)
                {
                    // NaN marks a bound that did not parse. If either bound stays NaN, nothing is
                    // written and the targets keep their previous values.
                    var minVal = double.NaN;
                    var maxVal = double.NaN;
                    var tempVal = double.NaN;
                    // Each bound is resolved through GetParamValue with the numeric RefPoint and
                    // the current side, then parsed; tempVal is reused for both parses.
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(MinValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()), out tempVal))
                    {
                        minVal = tempVal;
                    }
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(MaxValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()), out tempVal))
                    {
                        maxVal = tempVal;
                    }
                    // A value is drawn only when both bounds parsed.
                    if ((!double.IsNaN(minVal) && (!double.IsNaN(maxVal))))
                    {
                        // A new Random is created on each call, and NextDouble returns a value in
                        // [0, 1).
                        var rand = new Random();
                        tempVal = rand.NextDouble();
                        // This scales the unit draw into the range. With min 2 and max 5, a draw
                        // of 0.4 gives 0.4 * 3 + 2 = 3.2. With min 5 and max 2 the distance is -3,
                        // so the same draw gives 3.8.
                        var distance = maxVal - minVal;
                        tempVal = tempVal * distance;
                        tempVal = tempVal + minVal;
                        // The same value goes to both targets, and a blank name is passed on
                        // unchanged.
                        SaRtUtils.SetVariableValue()(VariableName, tempVal, GetParentSubassembly());
                        SaRtUtils.SetParamValue()(ParamName, tempVal, GetParentSubassembly());
                    }
                }
            }
            // The base geometry is built whether or not a value was drawn.
            var retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (var point in Points)
                {
                    if (point.IsVirtual)
                    {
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
            return GeometryTypeCodeEnum.RandomNumber;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // The label shows the unresolved bound text and the variable name, for example
            // "RandomNumber: 0.0:1.0 => Width".
            return string.Format("RandomNumber: {0}:{1} => {2}", MinValue, MaxValue, VariableName);
        }
    }
}
