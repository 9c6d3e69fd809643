using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The side the subassembly is being applied on (-1 left, 1 right).
    /// </summary>
    [Serializable]
    public class CurrentSide : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return SaRtUtils.GetSide()();
        }

        public CurrentSide() : base() { }
        public CurrentSide(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 0;
        protected override string ToStringImplement()
        {
            return "side";
        }
        protected override object CloneImplement()
        {
            return new CurrentSide();
        }
    }
}
