using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Changes the sign of the top operand.
    /// </summary>
    [Serializable]
    public class Opposite : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return -PopValue(stack, ActiveSubassembly, SaRtUtils);
        }

        public Opposite() : base() { }
        public Opposite(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "+/-";
        }
        protected override object CloneImplement()
        {
            return new Opposite();
        }
    }
}
