using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The integral part of the top operand.
    /// </summary>
    [Serializable]
    public class IntegralPart : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // -2.75 gives -2.
            return Math.Truncate(PopValue(stack, ActiveSubassembly, SaRtUtils));
        }

        public IntegralPart() : base() { }
        public IntegralPart(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "ip";
        }
        protected override object CloneImplement()
        {
            return new IntegralPart();
        }
    }
}
