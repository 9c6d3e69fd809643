/*
 * Finds where a line of a given slope from the reference point meets a target surface, and writes
 * that point's offset and elevation, and their changes from the reference point, into subassembly
 * variables and parameters. The work runs in GetGeometry only outside Preview mode and only when
 * the reference-point lookup reports hasRun. Slope and layout delta offset are evaluated as
 * parameter expressions, signed by side, and passed to the runtime's IntersectSurface delegate.
 * The base class builds the geometry afterwards, and its virtual points are marked as
 * variable-modifying flow points. FindErrors requires at least one result target and a target
 * surface name without a \\MOD[ modifier.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

using SybeTraAppUtils.Collections;
using SybeTraAppUtils.Conversion;

using BelviRen.Enumerations;
using BelviRen.Misc;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;

using static BelviRen.GsaGeometry.GsaGeometryHelper;

using SybeTraUiAttributes;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Registered under its own geometry type code in the Surface and Calculations subcategories,
    /// and limited to the professional feature set.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.CalculateVirtualPointBySlopeToSurface)]
    [GeometrySubcategory("Surface")]
    [GeometrySubcategory("Calculations")]
    public class CalculateVirtualPointBySlopeToSurface : SingleVirtualPointFlowBase
    {
        #region CTOR

        /// <summary>
        /// With a slope of 0.5 and a layout delta offset of 1.0, a side that is not negative keeps
        /// omitLayoutVector true in GetGeometry. All result targets start empty, so FindErrors
        /// reports a missing target until at least one is set.
        /// </summary>
        public CalculateVirtualPointBySlopeToSurface()
        {
            this.LayoutDeltaOffset = "1.0";
            this.TargetSurface = string.Empty;

            this.OffsetVariableName = string.Empty;
            this.OffsetParamName = string.Empty;
            this.ElevationParamName = string.Empty;
            this.ElevationVariableName = string.Empty;

            this.DeltaOffsetVariableName = string.Empty;
            this.DeltaOffsetParamName = string.Empty;
            this.DeltaElevationParamName = string.Empty;
            this.DeltaElevationVariableName = string.Empty;

            this.Slope = "0.5";
            this.AbortOnFail = "No";
            this.OnFailMessage = string.Empty;
            this.WriteNaNOnFail = "No";
        }

        #endregion

        #region PARAMS

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.CalculateVirtualPointBySlopeToSurface; }

        /// <summary>
        /// Each of the eight target names below is optional. An empty one is left out of the
        /// modified lists, but GetGeometry still passes it to its setter.
        /// </summary>
        [BelviRen.Param("Target Offset Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string OffsetVariableName { get; set; }

        [BelviRen.Param("Target Offset Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string OffsetParamName { get; set; }

        [BelviRen.Param("Target Elevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ElevationVariableName { get; set; }

        [BelviRen.Param("Target Elevation Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ElevationParamName { get; set; }

        [BelviRen.Param("Target DeltaOffset Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string DeltaOffsetVariableName { get; set; }

        [BelviRen.Param("Target DeltaOffset Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string DeltaOffsetParamName { get; set; }

        [BelviRen.Param("Target DeltaElevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string DeltaElevationVariableName { get; set; }

        [BelviRen.Param("Target DeltaElevation Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string DeltaElevationParamName { get; set; }

        [BelviRen.Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [BelviRen.Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public string TargetSurface { get; set; }

        /// <summary>
        /// Held as an expression string, not a number. On each run it is evaluated through
        /// GetParamValue and then parsed to a double. It is virtual, so derived types can override
        /// it.
        /// </summary>
        [BelviRen.Param("Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string Slope { get; set; }

        [BelviRen.Param("Abort subassembly on Fail", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string AbortOnFail { get; set; }

        [BelviRen.Param("On Fail Message", ParamAttribute.ParamTypeEnum.GenericString, Category = "Misc")]
        public string OnFailMessage { get; set; }

        [BelviRen.Param("Write NaN on Fail", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string WriteNaNOnFail { get; set; }

        /// <summary>
        /// Keeps only the non-null, non-empty variable targets. FindErrors unions this list with
        /// the parameter list to check that at least one target exists.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            return new string[]
                    {
                        this.OffsetVariableName,
                        this.ElevationVariableName,
                        this.DeltaOffsetVariableName,
                        this.DeltaElevationVariableName
                    }.Where(s => !string.IsNullOrEmpty(s)).ToArray();
        }

        /// <summary>
        /// This is the parameter counterpart of the variable list above, filtered the same way.
        /// </summary>
        protected override IEnumerable<string> GetModifiedParamsImplement()
        {
            return new string[]
                    {
                        this.OffsetParamName,
                        this.ElevationParamName,
                        this.DeltaOffsetParamName,
                        this.DeltaElevationParamName
                    }.Where(s => !string.IsNullOrEmpty(s)).ToArray();
        }

        #endregion

        /// <summary>
        /// The step's own errors come first, and base errors are appended after them. The modifier
        /// check runs on the trimmed, upper-cased name, so \\mod[ in any letter case is rejected.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();

            var baseErrors = base.FindErrors();

            if (GetModifiedParamsImplement().Union(GetModifiedVariablesImplement()).IsNullOrEmpty())
                errors.Add(Resources.TargetVariableOrParamNameNotSpecified);
            if (this.TargetSurface.Trim() == string.Empty)
                errors.Add(Resources.RequiredTargetSurfaceNotSpecified);
            if (this.TargetSurface.Trim().ToUpper().Contains("\\\\MOD["))   //Can't have modifiers!
                errors.Add(Resources.TargetSurfaceNoModifier);

            if (baseErrors != null && baseErrors.Count() > 0)
                errors.AddRange(baseErrors);

            return errors;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
                out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var hasRun = false;
            // GetRefPoint returns the reference point and sets hasRun. The calculation below needs
            // hasRun to be true and the mode not to be Preview.
            var refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out hasRun);
            // side is used as a sign factor. It multiplies the slope, the layout delta offset and
            // the written offsets.
            var side = SaRtUtils.GetSide()();

            if (Mode != SaMode.Preview && hasRun)
            {
                //Parse out the slope based on side
                double slope = 0.0;
                // int.Parse throws if RefPoint is not integer text. After signing on the next
                // line, a slope of 0.5 on side -1 becomes -0.5.
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Slope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side).ToString(), out slope);
                slope *= side;

                Point result = default(Point);

                double layoutDeltaOffset = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side).ToString(),
                        out layoutDeltaOffset);
                layoutDeltaOffset *= side;

                // The flag is true when the signed layout delta offset is positive, or is zero on
                // a side that is not negative. Otherwise the slope is negated. For example, side 1
                // with offset 1.0 gives 1.0, so the flag is true. Side -1 with offset 1.0 gives
                // -1.0, so the flag is false and a signed slope of -0.5 turns back to 0.5. Side -1
                // with offset 0 also gives false. The flag and the slope then go to
                // IntersectSurface with the reference point, and results are written only when it
                // reports a hit.
                bool omitLayoutVector = (!(side < 0) || layoutDeltaOffset != 0) && layoutDeltaOffset >= 0;
                if (!omitLayoutVector)
                    slope *= -1;

                //Do the actual work
                var pointFound = SaRtUtils.IntersectSurface()(TargetSurface, GetParentSubassembly(), refPoint.ToPoint(), slope,
                    omitLayoutVector, 1, out result);

                //Save results in variables and params
                if (pointFound)
                {
                    {
                        // Offsets are multiplied back by side, while elevations are not. Example
                        // with side 1, reference point at offset 2 and elevation 10, and a hit at
                        // (5, 11.5): offset 5, elevation 11.5, delta offset 3, delta elevation
                        // 1.5. Every setter is called, even when its target name is empty.
                        SaRtUtils.SetVariableValue()(this.OffsetVariableName, result.X * side, GetParentSubassembly());
                        SaRtUtils.SetParamValue()(this.OffsetParamName, result.X * side, GetParentSubassembly());
                        SaRtUtils.SetVariableValue()(this.ElevationVariableName, result.Y, GetParentSubassembly());
                        SaRtUtils.SetParamValue()(this.ElevationParamName, result.Y, GetParentSubassembly());

                        SaRtUtils.SetVariableValue()(this.DeltaOffsetVariableName, (result.X - refPoint.Offset) * side, GetParentSubassembly());
                        SaRtUtils.SetParamValue()(this.DeltaOffsetParamName, (result.X - refPoint.Offset) * side, GetParentSubassembly());
                        SaRtUtils.SetVariableValue()(this.DeltaElevationVariableName, (result.Y - refPoint.Elevation), GetParentSubassembly());
                        SaRtUtils.SetParamValue()(this.DeltaElevationParamName, (result.Y - refPoint.Elevation), GetParentSubassembly());
                    }
                }
            }

            //We'll get the geometry of the results after the fact (simpler post-processing)
            bool result2 = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            //Postprocessor requires this (e.g. where did an org point come from specified by an alt point with relative offset/elevation):
            if (Points != null && Points.Count() > 0)
            {
                // Only virtual points are retyped; any other points from the base keep their type.
                foreach (var point in Points)
                {
                    if (point.IsVirtual)
                        point.PointType = PointTypeEnum.Flow_ModifyVariable;
                }
            }

            // The base result is returned as is; whether the intersection found a point does not
            // change it.
            return result2;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // The label names the target surface, so several of these steps can be told apart.
            return string.Format("CalcVirtualPoint-SlopeToSurface: {0}", this.TargetSurface);
        }
    }
}
