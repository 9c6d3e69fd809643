using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Arc sine, in degrees (0.5 gives 30).
    /// </summary>
    [Serializable]
    public class ArcSine : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return Math.Asin(PopValue(stack, ActiveSubassembly, SaRtUtils)) * 180.0 / Math.PI;
        }

        public ArcSine() : base() { }
        public ArcSine(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "asin";
        }
        protected override object CloneImplement()
        {
            return new ArcSine();
        }
    }
}
