using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The distance between two points.
    /// </summary>
    [Serializable]
    public class DistanceBetweenPoints : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // x, y, x2, y2 are pushed in that order: (0,0)-(3,4) gives 5.
            var y2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var y = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            return Math.Sqrt((x2 - x) * (x2 - x) + (y2 - y) * (y2 - y));
        }

        public DistanceBetweenPoints() : base() { }
        public DistanceBetweenPoints(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 4;
        protected override string ToStringImplement()
        {
            return "dist";
        }
        protected override object CloneImplement()
        {
            return new DistanceBetweenPoints();
        }
    }
}
