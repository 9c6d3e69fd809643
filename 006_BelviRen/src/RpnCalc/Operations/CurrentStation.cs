using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The station being built.
    /// </summary>
    [Serializable]
    public class CurrentStation : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return SaRtUtils.GetCurrentStation()();
        }

        public CurrentStation() : base() { }
        public CurrentStation(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 0;
        protected override string ToStringImplement()
        {
            return "sta";
        }
        protected override object CloneImplement()
        {
            return new CurrentStation();
        }
    }
}
