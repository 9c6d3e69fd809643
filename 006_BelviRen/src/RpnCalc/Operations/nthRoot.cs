using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The n-th root of the lower operand, n being the top one.
    /// </summary>
    [Serializable]
    public class nthRoot : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // x, n gives the n-th root of x (27, 3 gives 3); an odd root of a negative number keeps its sign.
            var n = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            if (x < 0 && Math.Abs(n % 2) == 1) return -Math.Pow(-x, 1.0 / n);
            return Math.Pow(x, 1.0 / n);
        }

        public nthRoot() : base() { }
        public nthRoot(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 2;
        protected override string ToStringImplement()
        {
            return "nthroot";
        }
        protected override object CloneImplement()
        {
            return new nthRoot();
        }
    }
}
