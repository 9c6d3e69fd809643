/*
 * Aborts the running subassembly with a message when its reference point exists, then emits the
 * base flow point marked as an abort. The message is cleared when SilentAbort begins with "y".
 * Outside layout mode the abort depends on the reference point alone. In layout mode the abort
 * call is not reached, and ApplyInLayoutMode only decides whether the reference point is looked
 * up.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.Abort)]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.StandardEdition)]
    [GeometrySubcategory("Flow Control")]
	public class Abort : SingleVirtualPointFlowBase
	{
		public Abort()
		{
            this.Message = "Subassembly aborted!";
            this.ApplyInLayoutMode = "No";
            this.SilentAbort = "No";
		}

        [Param("Message", false, false, false, false, new Enumerations.ParamDataTypeEnum[] { Enumerations.ParamDataTypeEnum.String }, null, Category = "Misc")]
        public string Message
        {
            get;
            set;
        }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode
        {
            get;
            set;
        }

        [Param("Silent Abort", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string SilentAbort
        {
            get;
            set;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points, out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links, out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            // && binds before ||, so this reads: not in layout mode, or ApplyInLayoutMode starts
            // with "y" and the host is not SaS.
            if (Mode != Enumerations.SaMode.Layout || this.ApplyInLayoutMode.ToLower().StartsWith("y") && !SaRtUtils.GetHostIsSaS()())
            {
                bool refExists = false;
                var refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out refExists);

                if (refExists && Mode != Enumerations.SaMode.Layout)
                {
                    // A SilentAbort value starting with "y" in any case, such as "Yes", passes an
                    // empty message.
                    string theMessage = ((this.SilentAbort.ToLower().StartsWith("y")) ? string.Empty : this.Message);
                    SaRtUtils.AbortSubassembly()(theMessage);
                }
            }

            bool result = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            // Only the base method's virtual points are retyped as abort flow points; other points
            // keep their type.
            if (Points != null && Points.Count() > 0)
            {
                foreach (var pt in Points)
                {
                    if (pt.IsVirtual)
                    {
                        pt.PointType = SaGeometryBase.PointTypeEnum.Flow_Abort;
                    }
                }
            }

            return result;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.Abort;
        }

        public override string GetNonGeometryLabelText()
        {
            return "Abort!";
        }

        public override bool UseGetLabelText()
        {
            return true;
        }
    }
}
