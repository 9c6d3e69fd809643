/*
 * When the parent subassembly is in debug mode, GetGeometry resolves a message prefix and a value
 * through the runtime parameter lookup, joins them and posts the result to the command history. It
 * then asks the base class for its geometry and retypes the virtual points it returns as
 * warning-message flow points. The posted text is kept in a field so that the label text produced
 * later can show it. That field is cleared at the start of each GetGeometry call, so the label
 * reflects only the latest evaluation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Properties;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [MinimumFeatureSetAttribute(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCodeAttribute(GeometryTypeCodeEnum.PostDebugMessage)]
    [GeometrySubcategory("Messaging")]
    public class PostDebugMessage : SingleVirtualPointFlowBase, IDebugModeComponent
    {
        /// <summary>
        /// Holds the last posted text. Empty means nothing was posted during the last GetGeometry
        /// call, and GetNonGeometryLabelText then drops its parenthesized suffix.
        /// </summary>
        private string _CachedMessage = string.Empty;

        /// <summary>
        /// By default posting in layout mode is on and posting under an SaS host is off. Both text
        /// fields start empty, so the label starts without a suffix.
        /// </summary>
        public PostDebugMessage()
            : base()
        {
            Message = string.Empty;
            PostInSaS = "No";
            PostInLayoutMode = "Yes";
            Value = string.Empty;
        }

        [Param("Message Prefix", ParamAttribute.ParamTypeEnum.MessageText, Category = "Misc")]
        public string Message { get; set; }

        /// <summary>
        /// Value accepts any of the listed bool, double, int, string, superelevation or XRecordKey
        /// data types. Its resolved text is appended directly after Message, with no separator.
        /// </summary>
        [Param("Value", false, true, true, true,
            new ParamDataTypeEnum[] {
            ParamDataTypeEnum.Bool,
            ParamDataTypeEnum.BoolEnabledDisabled,
            ParamDataTypeEnum.BoolOnOff,
            ParamDataTypeEnum.BoolRightLeft,
            ParamDataTypeEnum.BoolYesNo,
            ParamDataTypeEnum.Double,
            ParamDataTypeEnum.DoubleAngle,
            ParamDataTypeEnum.DoubleGrade,
            ParamDataTypeEnum.DoubleNonNegative,
            ParamDataTypeEnum.DoubleNonNegativeNonZero,
            ParamDataTypeEnum.DoubleNonPositive,
            ParamDataTypeEnum.DoubleNonPositiveNonZero,
            ParamDataTypeEnum.DoubleNonZero,
            ParamDataTypeEnum.DoublePercent,
            ParamDataTypeEnum.Int,
            ParamDataTypeEnum.IntNonNegative,
            ParamDataTypeEnum.IntNonNegativeNonZero,
            ParamDataTypeEnum.IntNonPositive,
            ParamDataTypeEnum.IntNonPositiveNonZero,
            ParamDataTypeEnum.IntNonZero,
            ParamDataTypeEnum.String,
            ParamDataTypeEnum.SuperElevation,
            ParamDataTypeEnum.XRecordKey },
            null)]
        public string Value { get; set; }

        /// <summary>
        /// Yes/No flags are stored as strings and read by checking whether the lowercased text
        /// starts with "y". So "Yes" or "y" counts as yes, and anything else, including an empty
        /// string, counts as no.
        /// </summary>
        [Param("PostInSaS", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string PostInSaS { get; set; }

        [Param("Post In Layout Mode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string PostInLayoutMode { get; set; }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Cleared first so that a call which posts nothing does not leave an earlier message
            // in the label.
            _CachedMessage = string.Empty;
            // Outside layout mode this gate always passes. In layout mode PostInLayoutMode must be
            // yes, and under an SaS host PostInSaS must be yes as well. Example: layout mode,
            // PostInLayoutMode "Yes", SaS host, PostInSaS "No" gives no post.
            if (Mode != SaMode.LayoutMode || (PostInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || PostInSaS.ToLower().StartsWith("y"))))
            {

                var success = false;
                var pt = SaRtUtils.GetRefPoint()(RefPoint, out success);
                // Posting also requires the parent's DebugMode and a resolved reference point.
                // Under an SaS host that point must also report ActualExistsForCalcInSaS.
                if (GetParentSubassembly().DebugMode && success && (!SaRtUtils.GetHostIsSaS()() || pt.ActualExistsForCalcInSaS()))
                {
                    // RefPoint is parsed as an int here, so the lookup receives the numeric point
                    // id together with the point accessor and the current side.
                    var msg = SaRtUtils.GetParamValue()(Message, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
                    var val = SaRtUtils.GetParamValue()(Value, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
                    // Example: Message "Width=" with Value resolving to "3.5" posts "Width=3.5".
                    _CachedMessage = msg + val;
                    SaRtUtils.PostMessageToCommandHistory()(_CachedMessage);
                }
            }
            // The base geometry is built whether or not a message was posted.
            var retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (var point in Points)
                {
                    // Only virtual points are retyped; any other points from the base keep their
                    // type.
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
            // Example: with a cached message "Width=3.5" the label is "PostDebugMsg (Width=3.5)";
            // with nothing posted it is just "PostDebugMsg".
            return "PostDebugMsg" + (_CachedMessage == string.Empty ? string.Empty : string.Format(" ({0})", _CachedMessage));
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.PostDebugMessage;
        }

    }
}
