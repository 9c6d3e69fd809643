using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Replaces the top operand x with |x|.
    /// </summary>
    [Serializable]
    public class AbsoluteValue : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return Math.Abs(PopValue(stack, ActiveSubassembly, SaRtUtils));
        }

        public AbsoluteValue() : base() { }
        public AbsoluteValue(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "abs";
        }
        protected override object CloneImplement()
        {
            return new AbsoluteValue();
        }
    }
}
