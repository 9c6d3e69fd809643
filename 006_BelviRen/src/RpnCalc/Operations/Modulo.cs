using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The remainder of the lower operand divided by the top one (7, 3 gives 1).
    /// </summary>
    [Serializable]
    public class Modulo : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var y = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            return x % y;
        }

        public Modulo() : base() { }
        public Modulo(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 2;
        protected override string ToStringImplement()
        {
            return "%";
        }
        protected override object CloneImplement()
        {
            return new Modulo();
        }
    }
}
