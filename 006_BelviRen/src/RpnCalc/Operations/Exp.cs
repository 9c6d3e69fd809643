using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// e to the power of the top operand.
    /// </summary>
    [Serializable]
    public class Exp : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return Math.Exp(PopValue(stack, ActiveSubassembly, SaRtUtils));
        }

        public Exp() : base() { }
        public Exp(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "e^x";
        }
        protected override object CloneImplement()
        {
            return new Exp();
        }
    }
}
