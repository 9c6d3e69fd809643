using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Duplicates the top operand.
    /// </summary>
    [Serializable]
    public class Duplicate : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            stack.Push(new Scalar(x, RefPtId));
            return x;
        }

        public Duplicate() : base() { }
        public Duplicate(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "dup";
        }
        protected override object CloneImplement()
        {
            return new Duplicate();
        }
    }
}
