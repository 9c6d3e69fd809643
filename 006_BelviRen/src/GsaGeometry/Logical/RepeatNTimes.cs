/*
 * Runs a repeater whose loop count comes from the n property, resolved through the runtime
 * parameter lookup and parsed as an integer. CheckCondition resolves the count on its first call
 * only, then compares uj against the cached _n on every later call. GetLayoutNumIterations
 * resolves the count again on each call and falls back to 0.
 */
using System;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.SaGeometryBase;
using System.Linq;
using BelviRen.Utilities;
using BelviRen.Parameters;


namespace BelviRen.GsaGeometry.Logical
{
    [Serializable, MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition), GeometryTypeCode(GeometryTypeCodeEnum.RepeatNTimes)]
    public class RepeatNTimes : RepeaterBase
    {
        /// <summary>
        /// Holds -1 until the count is first resolved, and stays -1 when n does not parse as an
        /// integer.
        /// </summary>
        int _n = -1;
        private bool nChecked = false;

        [Param("n", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string n { get; set; }

        public RepeatNTimes()
            : base()
        {
            n = "2";
        }

        protected override bool CheckCondition
            (SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils)
        {
            if (!nChecked)
            {
                int refPtId = 0;
                // A RefPoint that is not an integer falls back to point id 1 for the lookup.
                if (!int.TryParse(RefPoint, out refPtId))
                    refPtId = 1;
                _n = GetN(SaRtUtils, refPtId);
                nChecked = true;
            }

            return uj < _n;
        }

        protected override int GetLayoutNumIterations(SubassemblyRuntimeUtilities SaRtUtils, int refPtId)
        {
            return GetN(SaRtUtils, refPtId, 0);
        }

        private int GetN(SubassemblyRuntimeUtilities SaRtUtils, int refPtId, int defaultValue = -1)
        {
            var nStr = SaRtUtils.GetParamValue()(n, GetParentSubassembly(), SaRtUtils.GetPoint(), refPtId, SaRtUtils.GetSide()());
            int result = 0;
            if (int.TryParse(nStr, out result))
                return result;
            return defaultValue;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.RepeatNTimes;
        }
    }
}
