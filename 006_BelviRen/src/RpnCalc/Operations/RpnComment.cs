using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// A comment (its text in Value). It takes no part in the calculation: an operation that pops
    /// it gets the entry beneath it instead.
    /// </summary>
    [Serializable]
    public class RpnComment : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return stack.Count > 0 ? PopValue(stack, ActiveSubassembly, SaRtUtils) : double.NaN;
        }

        public RpnComment() : base() { }
        public RpnComment(int RefPtId) : base(RefPtId) { }
        public override bool ResultExpected => false;
        protected override string ToStringImplement()
        {
            return "//" + (Value ?? string.Empty);
        }
        protected override object CloneImplement()
        {
            return new RpnComment();
        }
    }
}
