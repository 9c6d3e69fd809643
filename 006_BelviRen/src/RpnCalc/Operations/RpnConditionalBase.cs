using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Compares the lower operand x with the top operand y and gives 1 when the comparison holds,
    /// otherwise 0.
    /// </summary>
    [Serializable]
    public abstract class RpnConditionalBase : RpnOperationBase
    {
        protected RpnConditionalBase() : base() { }
        protected RpnConditionalBase(int RefPtId) : base(RefPtId) { }

        protected abstract bool Compare(double x, double y);

        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var y = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            return Compare(x, y) ? 1.0 : 0.0;
        }

        public override int NumArgs => 2;
    }
}
