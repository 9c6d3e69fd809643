using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Divides the lower operand by the top one.
    /// </summary>
    [Serializable]
    public class Divide : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // x is pushed first and y last, so 6, 3 gives 2; a zero divisor gives an infinity (or NaN for 0/0).
            var y = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            return x / y;
        }

        public Divide() : base() { }
        public Divide(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 2;
        protected override string ToStringImplement()
        {
            return "/";
        }
        protected override object CloneImplement()
        {
            return new Divide();
        }
    }
}
