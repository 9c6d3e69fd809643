/*
 * Posts an instruction that tells the runtime to skip ahead to a target code, and marks its
 * virtual point as a warning marker. In any mode other than Construction, GetGeometry checks that
 * the reference point exists and resolves TargetCode against it. When the resolved code is
 * non-empty, it hands a skipToCode special instruction to the runtime utilities before the base
 * class builds the point. FindErrors and ValidatePlatform merge their own messages with the base
 * class results. GetNonGeometryLabelText resolves the same code to build the label shown in place
 * of geometry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System.Windows;
using BelviRen.Properties;
using BelviRen.Geometry.Extensions;
using BelviRen.Enumerations;
using TordaVel;    

namespace BelviRen.GsaGeometry.Logical.Intellassembly
{
    [Serializable]
    [GeometrySubcategory("Intellassembly")]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.UltimateEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.SkipToIntellassemblyTargetByCode)]
    public class SkipToIntellassemblyTargetByCode : SingleVirtualPointFlowBase
    {
        public SkipToIntellassemblyTargetByCode()
            : base()
        {
            // Defaults to empty, which FindErrors reports as a missing target code until a value
            // is set.
            TargetCode = "";
        }

        [Param("Targets Code", ParamAttribute.ParamTypeEnum.CodeList, Category = "Logical Properties")]
        public string TargetCode { get; set; }        

        public override bool GetGeometry
            (BelviRen.Enumerations.SaMode Mode,
             GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
             out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points,
             out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links,
             out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            // In Construction mode no instruction is posted, and only the base geometry is
            // produced.
            if (Mode != BelviRen.Enumerations.SaMode.Construction)
            {
                bool bRefPointExistsFlag = false;
                // Only the existence flag is used here; the returned point is discarded.
                SaRtUtils.GetRefPoint()(this.RefPoint, out bRefPointExistsFlag);
                if (bRefPointExistsFlag)
                {
                    // TargetCode goes through GetParamValue with the parent subassembly, the
                    // reference point index and the current side, and the resolved string is what
                    // gets posted.
                    string target = SaRtUtils.GetParamValue()(this.TargetCode,
                        this.GetParentSubassembly(),
                        SaRtUtils.GetPoint(),
                        int.Parse(this.RefPoint),
                        SaRtUtils.GetSide()());
                    // An empty resolved value posts no instruction.
                    if (target != string.Empty)
                    {
                        SaRtUtils.SetIntellassemblySpecialInstruction()(new SpecialInstruction(SpecialInstruction.SpecialInstructionEnum.skipToCode, new IConvertible[] { target })); 
                    }
                }
            }
            bool rtn = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            // Only points flagged IsVirtual are retyped; any other points keep the type the base
            // class gave them.
            if ((Points != null) && (Points.Count() > 0))
            {
                foreach (var pt in Points)
                {
                    if (pt.IsVirtual)
                    {
                        pt.PointType = BelviRen.SaGeometryBase.PointTypeEnum.Flow_PostWarningMessage;
                    }
                }
            }


            return rtn;
        }

        public override IEnumerable<string> FindErrors()
        {
            List<string> rtn_errors = new List<string>();
            IEnumerable<string> base_errors = base.FindErrors();
            // A code made only of whitespace counts as missing, and this message is listed before
            // any base errors.
            if (this.TargetCode.Trim() == string.Empty)
            {
                rtn_errors.Add(BelviRen.Properties.Resources.TargetCodeIsNotSpecified);
            }
            if ((base_errors != null) && (base_errors.Count() > 0))
            {
                rtn_errors.AddRange(base_errors);
            }
            return rtn_errors;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.SkipToIntellassemblyTargetByCode;
        }

        public override string GetNonGeometryLabelText()
        {            
            // No runtime utilities are passed in here, so they are taken from the parent
            // subassembly, and the code is resolved the same way GetGeometry does it.
            GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils = this.GetParentSubassembly().GetSubassemblyRuntimeUtilities();
            string target = SaRtUtils.GetParamValue()(this.TargetCode,
                        this.GetParentSubassembly(),
                        SaRtUtils.GetPoint(),
                        int.Parse(this.RefPoint),
                        SaRtUtils.GetSide()());
            return string.Format("Skip to Intellassembly Target: code = {0}", target );
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override IEnumerable<string> ValidatePlatform(string PlatformDescriptor)
        {
            List<string> rtn_errors = new List<string>();
            IEnumerable<string> base_errors = base.ValidatePlatform(PlatformDescriptor);
            if ((base_errors != null) && base_errors.Count() > 0)
            {
                rtn_errors.AddRange(base_errors);
            }
            
            // A descriptor ending with the checked suffix gets an unsupported-component message,
            // appended after the base errors.
            if (PlatformDescriptor.EndsWith("2009"))
            {
                rtn_errors.Add("Component is unsupported by the AutoCAD Civil 3D 2009 compatible runtime files.");
            }
            
            return rtn_errors;
        }
    }
}
