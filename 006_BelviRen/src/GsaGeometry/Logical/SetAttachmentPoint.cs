/*
 * Marks one point of the subassembly as the attachment point. GetGeometry builds the base geometry
 * first. It then takes the configured target point, or the reference point when no target is set,
 * and sets that point's IsAttachment flag. The TargetPoint setter turns zero and negative ids into
 * "-1", the value that selects the reference point.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Properties;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometryTypeCodeAttribute(GeometryTypeCodeEnum.SetAttachmentPoint)]
    [MinimumFeatureSetAttribute(FeatureSetEnum.BasicEdition)]
    [GeometrySubcategory("Misc")]
    public class SetAttachmentPoint : SingleVirtualPointFlowBase
    {
        public SetAttachmentPoint()
            : base()
        {
            // "-1" means no explicit target, so by default the reference point becomes the
            // attachment.
            TargetPoint = "-1";
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.SetAttachmentPoint;
        }

        private string _TargetPoint;
        [Param("Target Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string TargetPoint
        {
            get
            {
                return _TargetPoint;
            }
            set
            {
                // Blank and non-numeric text is stored as given; only integers of zero or less are
                // replaced. Example: "0" and "-5" become "-1", "7" stays "7", and "abc" stays
                // "abc".
                if (value.Trim() != string.Empty)
                {
                    int temp = int.MinValue;
                    if (int.TryParse(value, out temp))
                    {
                        if (temp <= 0)
                        {
                            value = "-1";
                        }
                    }
                }
                _TargetPoint = value;
            }
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Here the base geometry is built before this component's own step, and the base
            // result is returned unchanged at the end.
            var retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            var success = false;
            SaRtUtils.GetRefPoint()(RefPoint, out success);
            // In layout mode the attachment is set even when the reference point does not resolve.
            // In other modes it needs a resolved reference point.
            if (success || Mode == SaMode.LayoutMode)
            {
                // Falls back to RefPoint when the target is "-1" or blank. If GetPoint returns
                // null, no point is marked.
                var targetPoint = SaRtUtils.GetPoint()(((_TargetPoint == "-1") || (_TargetPoint.Trim() == string.Empty)) ? RefPoint : _TargetPoint);
                if (targetPoint != null)
                {
                    targetPoint.IsAttachment = true;
                }
            }

            return retVal;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            var retVal = string.Empty;
            var sb = new StringBuilder();
            sb.Append("Set Attachment Point: ");
            // Label example: a target of "7" gives "Set Attachment Point: (7)".
            sb = sb.Append("(" + TargetPoint + ")");
            retVal = sb.ToString();
            sb.Length = 0;
            sb = null;
            return retVal;
        }
    }

}
