/*
 * Looks up a named marked point at the current station and writes its X and Y into two user-named
 * variables. GetGeometry first lets the base class build its points, links and shapes. It then
 * evaluates the marked point name through the subassembly's parameter evaluation and, at runtime,
 * retypes the virtual points as variable-modifying flow points. Only after that, and only when the
 * reference point exists, does it read the marked point's coordinates. FindErrors checks the
 * definition before use, and GetNonGeometryLabelText summarises the name and its targets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils.Conversion;
using System.Windows;
using BelviRen.Enumerations;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [GeometryTypeCode(GeometryTypeCodeEnum.GetMarkedPointCoordinates)]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometrySubcategory("Marked Point")]
    public class GetMarkedPointCoordinates 
        : BelviRen.GsaGeometry.Logical.SingleVirtualPointFlowBase
    {
        /// <summary>
        /// Strings start empty rather than null, so the Trim calls and the emptiness checks in
        /// FindErrors work. Reading the coordinates outside runtime is off by default.
        /// </summary>
        public GetMarkedPointCoordinates()
        {
            OffsetVariableName = string.Empty;
            ElevationVariableName = string.Empty;
            MarkedPointName = string.Empty;
            ApplyInLayoutMode = "No";
        }

        /// <summary>
        /// May hold an expression, which GetGeometry evaluates before the lookup. FindErrors
        /// rejects a blank value, and any value containing the \\MOD[ sequence in any letter case.
        /// </summary>
        [Param("Marked Point Name", ParamAttribute.ParamTypeEnum.MarkedPointName, false, Category = "Misc")]
        public string MarkedPointName { get; set; }

        /// <summary>
        /// An empty name means the X coordinate is not written. FindErrors requires at least one of
        /// the two target names.
        /// </summary>
        [Param("Offset Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string OffsetVariableName { get; set; }

        [Param(" Elevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ElevationVariableName { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode { get; set; }

        #region Overrides
        protected override BelviRen.Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.GetMarkedPointCoordinates;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Holds the marked point name as last evaluated by GetGeometry, so it changes on every
        /// call.
        /// </summary>
        private string CachedActualMarkedPointName = string.Empty;

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            double side = SaRtUtils.GetSide()();
            // The base output is passed through unchanged. The only later change is to the point
            // types of its virtual points.
            base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            bool getGeometryResult = true;
            bool refPointExists = false;
            // When the reference point does not exist, no variables are written, but the method
            // still returns true.
            SaRtUtils.GetRefPoint()(this.RefPoint, out refPointExists);

            double deltaOffset = double.NaN;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaOffset, this.GetParentSubassembly(),
                SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out deltaOffset);
            double deltaElevation = double.NaN;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaElevation, this.GetParentSubassembly(),
                SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out deltaElevation);

            // RefPoint goes through int.Parse, so a non-integer RefPoint throws here rather than
            // yielding a default.
            string actualMarkedPointName = SaRtUtils.GetParamValue()(this.MarkedPointName, this.GetParentSubassembly(), SaRtUtils.GetPoint(),
                int.Parse(this.RefPoint), side);
            CachedActualMarkedPointName = actualMarkedPointName;
            // At runtime, every virtual point produced by the base becomes Flow_ModifyVariable.
            // Non-virtual points keep their type.
            if (Mode == SaMode.Runtime && Points != null && Points.Count() > 0)
            {
                foreach (var point in Points)
                {
                    if (point.IsVirtual)
                    {
                        point.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }
            if (refPointExists)
            {
                // At runtime the coordinates are always read; outside runtime only when
                // ApplyInLayoutMode starts with "y" after trimming and lowercasing, so "Yes", "
                // yes" and "y" all enable it.
                if (Mode == SaMode.Runtime ||
                    ApplyInLayoutMode.Trim().ToLowerInvariant().StartsWith("y"))
                {
                    Point markedPointCoordinates = new Point();
                    // The station comes from the parent subassembly's own runtime utilities. If
                    // the lookup returns false, both variables are left untouched.
                    if (SaRtUtils.GetMarkedPoint()(actualMarkedPointName, GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()(), out markedPointCoordinates))
                    {
                        if (OffsetVariableName != string.Empty)
                        {
                            SaRtUtils.SetVariableValue()(this.OffsetVariableName, markedPointCoordinates.X, this.GetParentSubassembly());
                        }
                        if (this.ElevationVariableName != string.Empty)
                        {
                            SaRtUtils.SetVariableValue()(this.ElevationVariableName, markedPointCoordinates.Y, this.GetParentSubassembly());
                        }
                    }
                }
            }
            // No branch changes this value, so success is reported even when nothing was written.
            return getGeometryResult;
        }

        public override IEnumerable<string> FindErrors()
        {
            //Tries to find errors in definition of this component.
            // (besides derived parameter errors which are collected in the base class)

            List<string> ret = new List<string>();
            // Base errors are appended after this component's own messages, so the
            // component-specific ones come first.
            IEnumerable<string> baseErrors = base.FindErrors();
            if (MarkedPointName.Trim() == String.Empty)
            {
                ret.Add(Resources.MarkedPointNameNotSpecified);
            }
            if (MarkedPointName.Trim().ToUpper().Contains("\\\\MOD["))
            {
                ret.Add(Resources.MarkedPointNameNoModifier);
            }
            // With both targets empty, a successful lookup would have nowhere to write its result.
            if (OffsetVariableName == String.Empty && ElevationVariableName == String.Empty)
            {
                ret.Add(Resources.NoTargetVariablesSpecified);
            }

            if (baseErrors != null && baseErrors.Count() > 0)
            {
                ret.AddRange(baseErrors);
            }

            return ret;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // For example, name "MP1" with targets "Off" and "El" gives
            // "GetMarkedPointCoordinates: <MP1> => (Off, El)".
            return String.Format("GetMarkedPointCoordinates: <{0}> => ({1}, {2})",
                MarkedPointName, OffsetVariableName, ElevationVariableName);
        }
        #endregion
    }
}
