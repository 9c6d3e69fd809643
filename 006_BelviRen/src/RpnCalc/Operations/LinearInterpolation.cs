using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Interpolates y at x on the line through (x1, y1) and (x2, y2).
    /// </summary>
    [Serializable]
    public class LinearInterpolation : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // x1, y1, x2, y2, x are pushed in that order: (0,0)-(10,2) at 2.5 gives 0.5.
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var y2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var y1 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x1 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            if (x2 == x1) return y1;
            return y1 + (x - x1) * (y2 - y1) / (x2 - x1);
        }

        public LinearInterpolation() : base() { }
        public LinearInterpolation(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 5;
        protected override string ToStringImplement()
        {
            return "interp";
        }
        protected override object CloneImplement()
        {
            return new LinearInterpolation();
        }
    }
}
