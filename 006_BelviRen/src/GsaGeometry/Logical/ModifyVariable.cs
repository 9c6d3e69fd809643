/*
 * Sets a named variable, instead of a parameter, to a value resolved from NewValue while the
 * geometry flow runs, then defers point creation to the single-virtual-point base. The write uses
 * SetVariableValue under the same gate as the parameter version: the reference point must exist,
 * and layout mode needs the yes flag plus the host or reference-point check. After the base call,
 * virtual points are retagged as variable-modify points. GetModifiedVariablesImplement exposes the
 * target name, and FindErrors rejects a blank name or value.
 */
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using ParamAttribute = BelviRen.ParamAttribute;
using ParamTypeEnum = BelviRen.ParamAttribute.ParamTypeEnum;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.ModifyVariable)]
    [GeometrySubcategory("Calculations")]
    public class ModifyVariable : SingleVirtualPointFlowBase
    {
        [Param("Variable Name", ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("New Value", ParamTypeEnum.NewParamValue, Category = "Logical Properties")]
        public string NewValue { get; set; }

        [Param("Apply In LayoutMode", ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }


        public ModifyVariable()
            : base()
        {
            this.VariableName = string.Empty;
            this.NewValue = string.Empty;
            // The layout-mode flag defaults to on. GetGeometry treats any text whose first letter
            // is y or Y as yes.
            this.ApplyInLayoutMode = "Yes";
        }

        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            // Whitespace-only names yield an empty array, so no variable is reported as modified.
            // A real name is returned untrimmed.
            if (!string.IsNullOrEmpty(this.VariableName.Trim()))
            {
                return new string[] { this.VariableName };
            }
            else
            {
                return new string[0];
            }
        }

        public override IEnumerable<string> FindErrors()
        {
            List<string> myErrors = new List<string>();

            IEnumerable<string> baseErrors = base.FindErrors();

            // Both checks can fire together, giving two messages before any base messages.
            if (this.VariableName.Trim() == string.Empty)
            {
                myErrors.Add(Properties.Resources.RequiredVariableNameNotSpecified);
            }

            if (this.NewValue.Trim() == string.Empty)
            {
                myErrors.Add(Properties.Resources.NewValueIsNotSpecified);
            }

            if (baseErrors != null) if (baseErrors.Count() > 0)
                {
                    myErrors.AddRange(baseErrors);
                }

            return myErrors;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool pt1Exists = false;
            var ptref = SaRtUtils.GetRefPoint()(this.RefPoint, out pt1Exists);

            // The trailing notes give the two halves. In layout mode both the yes flag and the
            // host or reference-point condition must hold; outside it only pt1Exists below
            // matters.
            if ((Mode != SaMode.LayoutMode) // Not layout mode
                || (this.ApplyInLayoutMode.ToLower().StartsWith("y")
                    && (!SaRtUtils.GetHostIsSaS()()
                        || ptref.ActualExistsForCalcInSaS()))) // Not SAS or exists for calc in SAS.
            {
                if (pt1Exists)
                {
                    // The side is fetched inline here and passed to GetParamValue, so NewValue is
                    // resolved for the current side before it is stored. RefPoint must parse as an
                    // integer, or int.Parse throws.
                    SaRtUtils.SetVariableValue()(this.VariableName,
                                            SaRtUtils.GetParamValue()(this.NewValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()()),
                                            GetParentSubassembly());
                }
            }

            // Points are built after the variable write and regardless of whether it ran.
            bool geomSuccess = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if (Points != null) if (Points.Count() > 0)
                {
                    foreach (var p in Points)
                    {
                        // Non-virtual points the base might return keep their own type.
                        if (p.IsVirtual)
                        {
                            p.PointType = PointTypeEnum.Flow_ModifyVariable;
                        }
                    }
                }

            return geomSuccess;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ModifyVariable;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Example: NewValue "0.5" and VariableName "Slope" give "ModVar: 0.5 => Slope".
            return string.Format("ModVar: {0} => {1}", this.NewValue, this.VariableName);
        }
    }
}
