using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Base-10 logarithm of the top operand.
    /// </summary>
    [Serializable]
    public class Logarithm : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return Math.Log10(PopValue(stack, ActiveSubassembly, SaRtUtils));
        }

        public Logarithm() : base() { }
        public Logarithm(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "log";
        }
        protected override object CloneImplement()
        {
            return new Logarithm();
        }
    }
}
