/*
 * Stops conditional processing at runtime when its reference point exists, and shows an
 * error-message marker in Construction mode. GetGeometry always calls the base class first and
 * returns that flag. In Construction mode it keeps the base points and retypes the first one. In
 * every other mode it discards all output and, if the reference point exists, posts a stop with an
 * empty message through the runtime utilities.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System.Windows;
using BelviRen.Geometry.Extensions;
using BelviRen.Enumerations;
using BelviRen.Properties;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometrySubcategory("Flow Control")]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.StopProcessingConditional)]
    public class StopProcessingConditional : SingleVirtualPointFlowBase
    {
        public StopProcessingConditional()
            : base()
        {
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.StopProcessingConditional;
        }

        public override bool GetGeometry(BelviRen.Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points, out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links, out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            bool rtn = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Mode == BelviRen.Enumerations.SaMode.Construction)
            {
                // Set the Special point to a Error message to reflect its real behaviour.
                if (Points.Count() > 0)
                {
                    // Only the first point is retyped; any others keep the base class's type.
                    Points.First().PointType = BelviRen.SaGeometryBase.PointTypeEnum.Flow_PostErrorMessage;
                }
            }
            else
            {
                // Outside Construction mode no points, links or shapes are returned, even though
                // the base class built them.
                Points = null;
                Links = null;
                Shapes = null;

                bool bExists = false;
                SaRtUtils.GetRefPoint()(RefPoint, out bExists);

                if (bExists)
                {
                    // If the reference point is missing, no stop is posted.
                    SaRtUtils.PostStopConditionalError()(string.Empty);
                }
            }
            return rtn;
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
            return string.Format("StopProcessingConditional");
        }
    }
}
