using System;
using System.Collections.Generic;


using BelviRen.Enumerations;
using BelviRen.Misc;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;
using BelviRen.SaUtils;
using BelviRen.Parameters;
using SybeTraUiAttributes;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometryTypeCodeAttribute(GeometryTypeCodeEnum.ClearCachedOutputParameters)]
    [GeometrySubcategory("Misc")]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    public class ClearCachedOutputParameters : SingleVirtualPointFlowBase
    {
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.ClearCachedOutputParameters; }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            //We'll get the geometry of the results after the fact (simpler post-processing)
            var result = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            //We're not constructing a thing, we're just wiping a global cache
            if (this.OriginExists)
            {
                var sa = GetParentSubassembly();

                //Clear the cached output parameters of the baseline at runtime, of the assembly otherwise
                GlobalStaticCache.ClearBaselineCache(sa.CorridorId, Mode != SaMode.Runtime ? sa.AssemblyId : sa.BaselineId);
            }

            return result;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            return "ClearCachedOutputParams()";
        }
    }
}
