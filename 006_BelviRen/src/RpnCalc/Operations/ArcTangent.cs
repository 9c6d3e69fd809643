using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Arc tangent, in degrees (1 gives 45).
    /// </summary>
    [Serializable]
    public class ArcTangent : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return Math.Atan(PopValue(stack, ActiveSubassembly, SaRtUtils)) * 180.0 / Math.PI;
        }

        public ArcTangent() : base() { }
        public ArcTangent(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "atan";
        }
        protected override object CloneImplement()
        {
            return new ArcTangent();
        }
    }
}
