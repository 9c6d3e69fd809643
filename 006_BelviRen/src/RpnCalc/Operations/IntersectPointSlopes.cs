using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Intersects two lines, each given by a point and a slope.
    /// </summary>
    [Serializable]
    public class IntersectPointSlopes : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // x1, y1, m1, x2, y2, m2 are pushed in that order. The intersection's x is pushed back and
            // its y is returned, so they leave in the order x, y: (0,0) m 1 and (4,0) m -1 give 2, 2.
            var m2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var y2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var m1 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var y1 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x1 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            if (m1 == m2) return double.NaN;
            var x = (y2 - y1 + m1 * x1 - m2 * x2) / (m1 - m2);
            stack.Push(new Scalar(x, RefPtId));
            return y1 + m1 * (x - x1);
        }

        public IntersectPointSlopes() : base() { }
        public IntersectPointSlopes(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 6;
        protected override string ToStringImplement()
        {
            return "intersectps";
        }
        protected override object CloneImplement()
        {
            return new IntersectPointSlopes();
        }
    }
}
