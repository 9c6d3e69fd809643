/*
 * Each time geometry is built, GetGeometry posts a resolved message to the command history,
 * subject to layout-mode and SaS gating. It then lets the base class build its geometry and marks
 * the returned virtual points as warning-message flow points. Unlike PostDebugMessage it does not
 * depend on debug mode and keeps no copy of the posted text, so its label never changes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Properties;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometryTypeCodeAttribute(GeometryTypeCodeEnum.PostToCommandHistory)]
    [MinimumFeatureSetAttribute(FeatureSetEnum.StandardEdition)]
    [GeometrySubcategory("Messaging")]
    public class PostToCommandHistory : SingleVirtualPointFlowBase
    {
        public PostToCommandHistory()
            : base()
        {
            Message = string.Empty;
            PostInSaS = "No";
            PostInLayoutMode = "Yes";
        }

        [Param("Message", ParamAttribute.ParamTypeEnum.MessageText, Category = "Misc")]
        public string Message { get; set; }

        [Param("PostInSaS", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string PostInSaS { get; set; }

        [Param("Post In Layout Mode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string PostInLayoutMode { get; set; }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // This is the same gate as in PostDebugMessage. It always passes outside layout mode.
            // In layout mode PostInLayoutMode must start with "y", and under an SaS host PostInSaS
            // must too.
            if (Mode != SaMode.LayoutMode || (PostInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || PostInSaS.ToLower().StartsWith("y"))))
            {
                var success = false;
                var pt = SaRtUtils.GetRefPoint()(RefPoint, out success);
                // The reference point must resolve, and under an SaS host it must also report
                // ActualExistsForCalcInSaS. Otherwise nothing is posted, but the geometry is still
                // built below.
                if (success && (!SaRtUtils.GetHostIsSaS()() || pt.ActualExistsForCalcInSaS()))
                {
                    // Message is passed through GetParamValue with the numeric RefPoint, the point
                    // accessor and the current side. The returned text is what gets posted.
                    SaRtUtils.PostMessageToCommandHistory()(SaRtUtils.GetParamValue()(Message, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()));
                }
            }
            // Geometry is built after any posting, whether or not a message went out.
            var retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (var point in Points)
                {
                    // Only virtual points get the warning-message type; other points keep theirs.
                    if (point.IsVirtual)
                    {
                        point.PointType = PointTypeEnum.Flow_PostWarningMessage;
                    }
                }
            }
            return retVal;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            return "PostToCmdHist";
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.PostToCommandHistory;
        }
    }
}
