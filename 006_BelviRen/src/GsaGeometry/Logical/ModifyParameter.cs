/*
 * Writes a value computed from NewValue into a named subassembly parameter as one step of the
 * geometry flow, then lets the single-virtual-point base build its point. GetGeometry resolves
 * NewValue through GetParamValue and passes the result to SetParamValue, but only when the
 * reference point exists and the layout-mode test allows it. Virtual points returned by the base
 * are then retagged as parameter-modify points. FindErrors requires both the name and the value
 * text.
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
    [GeometryTypeCode(GeometryTypeCodeEnum.ModifyParameter)]
    [GeometrySubcategory("Calculations")]
    public class ModifyParameter : SingleVirtualPointFlowBase
    {
        [Param("Param Name", ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ParamName { get; set; }

        [Param("New Value", ParamTypeEnum.NewParamValue, Category = "Logical Properties")]
        public string NewValue { get; set; }

        [Param("Apply In LayoutMode", ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }


        public ModifyParameter()
            : base()
        {
            // Empty strings rather than null, because FindErrors and GetModifiedParamsImplement
            // call Trim on these properties.
            this.ParamName = string.Empty;
            this.NewValue = string.Empty;
            // GetGeometry lower-cases this and checks only the first letter, so "Yes", "y" and
            // "yeah" all count as on, and any other text counts as off.
            this.ApplyInLayoutMode = "Yes";
        }

        protected override IEnumerable<string> GetModifiedParamsImplement()
        {
            // A blank or whitespace-only name reports no modified parameter. Otherwise the name is
            // returned as typed, including any surrounding spaces.
            if (!string.IsNullOrEmpty(this.ParamName.Trim()))
            {
                return new string[] { this.ParamName };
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

            if (this.ParamName.Trim() == string.Empty)
            {
                myErrors.Add(Properties.Resources.RequiredParamNameIsNotSpecified);
            }

            if (this.NewValue.Trim() == string.Empty)
            {
                myErrors.Add(Properties.Resources.NewValueIsNotSpecified);
            }

            // The base messages are appended after this class's own, so the missing-name and
            // missing-value messages lead the list.
            if (baseErrors != null) if (baseErrors.Count() > 0)
                {
                    myErrors.AddRange(baseErrors);
                }

            return myErrors;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var Side = SaRtUtils.GetSide()();
            bool pt1Exists = false;
            var ptref = SaRtUtils.GetRefPoint()(this.RefPoint, out pt1Exists);

            // Outside layout mode the assignment is always attempted. In layout mode it also needs
            // the yes flag, plus either a host for which GetHostIsSaS is false or a reference
            // point that passes ActualExistsForCalcInSaS.
            if ((Mode != SaMode.LayoutMode) // Not layout mode
                || (this.ApplyInLayoutMode.ToLower().StartsWith("y")
                    && (!SaRtUtils.GetHostIsSaS()()
                        || ptref.ActualExistsForCalcInSaS()))) // Not SAS or exists for calc in SAS.
            {
                // A missing reference point skips the write even when the mode test passed.
                // RefPoint must hold integer text, since int.Parse throws otherwise.
                if (pt1Exists)
                {
                    SaRtUtils.SetParamValue()(this.ParamName,
                                            SaRtUtils.GetParamValue()(this.NewValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                            GetParentSubassembly());
                }
            }

            // The base runs whether or not the write happened, so the flow point is produced
            // either way.
            bool geomSuccess = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if (Points != null) if (Points.Count() > 0)
                {
                    foreach (var p in Points)
                    {
                        if (p.IsVirtual)
                        {
                            p.PointType = PointTypeEnum.Flow_ModifyParameter;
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
            return GeometryTypeCodeEnum.ModifyParameter;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Example: NewValue "2*W" and ParamName "Width" give "ModParam: 2*W => Width".
            return string.Format("ModParam: {0} => {1}", this.NewValue, this.ParamName);
        }
    }
}
