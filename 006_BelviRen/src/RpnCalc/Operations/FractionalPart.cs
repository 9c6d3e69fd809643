using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The fractional part of the top operand.
    /// </summary>
    [Serializable]
    public class FractionalPart : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // -2.75 gives -0.75.
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            return x - Math.Truncate(x);
        }

        public FractionalPart() : base() { }
        public FractionalPart(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "fp";
        }
        protected override object CloneImplement()
        {
            return new FractionalPart();
        }
    }
}
