/*
 * Copies a value that another subassembly stored in a global cache into a named variable, and adds
 * that variable-modifying flow point to the subassembly. GetGeometry works out the lookup key from
 * the parent subassembly's corridor and its baseline or assembly id, the current station, a side
 * flag, and the resolved target subassembly and output-parameter names. It then writes any value
 * found with SetVariableValue. The base class's geometry runs after the lookup whether or not a
 * value was found. FindErrors and GetNonGeometryLabelText read the same string properties for
 * validation and display.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Enumerations;
using SybeTraAppUtils.ObjectSystemUtils.Attributes;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.SaGeometryBase;
using BelviRen.GsaGeometry.Logical;
using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.Properties;
using SybeTraAppUtils.Conversion;
using BelviRen.SaUtils;
using BelviRen.Classes.ElementsProperties;

namespace BelviRen.GsaGeometry
{
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.GetCachedValue)]
    [GeometrySubcategory("Misc")]
    [Serializable]
    public class GetCachedValue : SingleVirtualPointFlowBase
    {
        #region Element (postback) parameters
        #region Postback local, custom, parameters
        /// <summary>
        /// FindErrors reports an error when this is blank; the cached value is written to the
        /// variable with this name.
        /// </summary>
        [Param(
            "Variable Name",
            ParamAttribute.ParamTypeEnum.VarName,
            Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        /// <summary>
        /// Stored as an expression and resolved with GetParamValue at geometry time, so the text
        /// here can be a literal or a reference; the trimmed result is part of the cache key.
        /// </summary>
        [Param(
            "Target Subassembly Name",
            false,
            true,
            true,
            false,
            new ParamDataTypeEnum[] { ParamDataTypeEnum.String },
            Category = "Misc")]
        public string TargetSubassemblyName { get; set; }

        /// <summary>
        /// Held as text even though the parameter is typed Int, because it is resolved like the
        /// other parameters and only then parsed; a result that does not parse counts as 0.
        /// </summary>
        [Param(
            "Target Subassembly Side",
            false,
            true,
            true,
            false,
            new ParamDataTypeEnum[] { ParamDataTypeEnum.Int },
            Category = "Misc")]
        public string TargetSubassemblySide { get; set; }

        [Param(
            "Target Output Parameter Name",
            false,
            true,
            true,
            false,
            new ParamDataTypeEnum[] { ParamDataTypeEnum.String },
            Category = "Misc")]
        public string TargetOutputParameterName { get; set; }

        /// <summary>
        /// Only the first letter matters: any value whose lower-case form starts with "y" ("Yes",
        /// "yes", "Y") enables the lookup outside runtime mode.
        /// </summary>
        [Param(
            "Apply In LayoutMode",
            ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }
        #endregion Postback local, custom, parameters
        #endregion Element (postback) parameters

        #region Constructor

        public GetCachedValue()
        {
            // All three start empty rather than null, because FindErrors and the label text call
            // Trim on them without a null check.
            VariableName =
                TargetSubassemblyName =
                TargetOutputParameterName =
                string.Empty;
            TargetSubassemblySide = "0";

            ApplyInLayoutMode = YesNoEnum.Yes.ToString();
        }
        #endregion Constructor

        #region Error checking
        /// <summary>
        /// Local problems are listed first and the base class's errors are appended after them, so
        /// a blank variable name is always the first message when present.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> Errors = new List<string>();

            IEnumerable<string> BaseErrors = base.FindErrors();

            // local error checking
            if (VariableName.Trim() == string.Empty)
            {
                Errors.Add(Resources.RequiredVariableNameNotSpecified);
            }


            if (TargetSubassemblyName.Trim() == string.Empty)
            {
                Errors.Add(Resources.TargetSubassemblyNameNotSpecified);
            }


            if (TargetOutputParameterName.Trim() == string.Empty)
            {
                Errors.Add(Resources.TargetOutputParameterNameNotSpecified);
            }

            if (BaseErrors != null && BaseErrors.Count() > 0)
            {
                Errors.AddRange(BaseErrors);
            }

            return Errors;
        }
        #endregion Error checking

        #region Geometry
        public override bool GetGeometry
            (
                SaMode Mode,
                SubassemblyRuntimeUtilities SaRtUtils,
                out IEnumerable<ISaPointBase> Points,
                out IEnumerable<ISaLinkBase> Links,
                out IEnumerable<ISaShapeBase> Shapes
            )
        {
            bool RefPointRelativePlus = false;

            // Only the RefPointRelativePlus flag and the point's Id are used below; when the flag
            // is false, no lookup happens and only the base geometry runs.
            ISaPointBase RefPnt = SaRtUtils.GetRefPoint()(RefPoint, out RefPointRelativePlus);

            // Runtime always reads the cache. In layout mode it needs ApplyInLayoutMode set to
            // yes, and then either a host that is not SaS or a reference point that actually
            // exists for calculation in SaS.
            if (
                (Mode == SaMode.Runtime) ||
                (ApplyInLayoutMode.ToLower().StartsWith("y") &&
                (
                    (!SaRtUtils.GetHostIsSaS()()) ||
                    RefPnt.ActualExistsForCalcInSaS()
                ))
                )
            {
                if (RefPointRelativePlus)
                {
                    Subassembly Sub = GetParentSubassembly();

                    long CorridorId = Sub.CorridorId;

                    // At runtime the key uses the baseline id; in layout mode it uses the assembly
                    // id, so the two modes read different cache entries for the same subassembly.
                    long TargetId = (Mode == SaMode.Runtime) ?
                        Sub.BaselineId :
                        Sub.AssemblyId;

                    double Side = SaRtUtils.GetSide()();

                    // This local hides the property of the same name, which is why the property is
                    // reached through this. Here the stored expression is resolved and trimmed.
                    string TargetSubassemblyName = SaRtUtils.GetParamValue()(
                        this.TargetSubassemblyName,
                        GetParentSubassembly(),
                        SaRtUtils.GetPoint(),
                        RefPnt.Id,
                        Side
                        ).Trim();

                    string OuputParameterName = SaRtUtils.GetParamValue()(
                        this.TargetOutputParameterName,
                        GetParentSubassembly(),
                        SaRtUtils.GetPoint(),
                        RefPnt.Id,
                        Side
                        ).Trim();

                    int TargetSubassemblySideInt = 0;

                    {
                        int Dummy = 0;

                        // Dummy is copied only on a successful parse, so text such as "abc" leaves
                        // the side at 0 instead of taking TryParse's output.
                        if
                        (
                            int.TryParse
                            (
                                SaRtUtils.GetParamValue()(
                                    this.TargetSubassemblySide,
                                    GetParentSubassembly(),
                                    SaRtUtils.GetPoint(),
                                    RefPnt.Id,
                                    Side
                                 ),
                                out Dummy
                            )
                        )
                        {
                            TargetSubassemblySideInt = Dummy;
                        }
                    }


                    // True when the parsed side equals YES2ndSide. For any other value except
                    // AUTO, it follows the current side and is true only when Side is exactly 1.0,
                    // so AUTO never picks the second side on its own.
                    bool IsTargetSub2ndSide = (TargetSubassemblySideInt == (int)YesNoAutoSidesEnum.YES2ndSide) ||
                        ((TargetSubassemblySideInt != (int)YesNoAutoSidesEnum.AUTO) && (Side == 1.0));


                    // An empty resolved name skips the cache entirely and gives null, the same
                    // result as a cache miss.
                    string Val = (TargetSubassemblyName == string.Empty || OuputParameterName == string.Empty) ?
                        null :
                        BelviRen.SaUtils.GlobalStaticCache.GetCachedValue(
                                                                CorridorId,
                                                                TargetId,
                                                                SaRtUtils.GetCurrentStation()(),
                                                                IsTargetSub2ndSide,
                                                                TargetSubassemblyName,
                                                                OuputParameterName);


                    // On null the variable keeps whatever value it already had; nothing is
                    // cleared.
                    if (Val != null)
                    {
                        SaRtUtils.SetVariableValue()(VariableName, Val, GetParentSubassembly());
                    }
                } // if (RefPointRelativePlus) //
            }

            bool Succeeded = base.GetGeometry
                (
                    Mode,
                    SaRtUtils,
                    out Points,
                    out Links,
                    out Shapes
                );

            // Every virtual point returned by the base class is retyped as a variable-modifying
            // flow point; real points keep their type.
            if (Points != null && Points.Count() > 0)
            {
                foreach (ISaPointBase CurrentPoint in Points)
                {
                    if (CurrentPoint.IsVirtual)
                    {
                        CurrentPoint.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }

            return Succeeded;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }
        #endregion Geometry

        #region Virtual method overridees
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.GetCachedValue;
        }
        #endregion Virtual method overridees

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Blank names show as "???"; for example names "Lane" and "Width", side "0" and
            // variable "W" give "GetCachedValue: Lane:Width(0) => W". The raw expressions are
            // shown, not resolved values.
            return string.Format
                (
                    "GetCachedValue: {0}:{1}({2}) => {3}",
                    TargetSubassemblyName.Trim() == string.Empty ? "???" : TargetSubassemblyName,
                    TargetOutputParameterName.Trim() == string.Empty ? "???" : TargetOutputParameterName,
                    TargetSubassemblySide,
                    VariableName
                );
        }
    } // class GetCachedValue //
}
