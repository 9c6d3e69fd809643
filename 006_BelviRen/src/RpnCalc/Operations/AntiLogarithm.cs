using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Ten to the power of the top operand.
    /// </summary>
    [Serializable]
    public class AntiLogarithm : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return Math.Pow(10.0, PopValue(stack, ActiveSubassembly, SaRtUtils));
        }

        public AntiLogarithm() : base() { }
        public AntiLogarithm(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "antilog";
        }
        protected override object CloneImplement()
        {
            return new AntiLogarithm();
        }
    }
}
