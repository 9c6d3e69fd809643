using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Removes the top operand; nothing is pushed in its place.
    /// </summary>
    [Serializable]
    public class Drop : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // The operand is evaluated so that an operation dropped takes its own operands with it.
            PopValue(stack, ActiveSubassembly, SaRtUtils);
            return double.NaN;
        }

        public Drop() : base() { }
        public Drop(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        public override bool ResultExpected => false;
        protected override string ToStringImplement()
        {
            return "drop";
        }
        protected override object CloneImplement()
        {
            return new Drop();
        }
    }
}
