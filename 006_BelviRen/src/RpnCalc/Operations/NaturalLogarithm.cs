using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Natural logarithm of the top operand.
    /// </summary>
    [Serializable]
    public class NaturalLogarithm : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return Math.Log(PopValue(stack, ActiveSubassembly, SaRtUtils));
        }

        public NaturalLogarithm() : base() { }
        public NaturalLogarithm(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "ln";
        }
        protected override object CloneImplement()
        {
            return new NaturalLogarithm();
        }
    }
}
