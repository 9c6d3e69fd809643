using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The angle at a vertex between two points, in degrees (0 to 180).
    /// </summary>
    [Serializable]
    public class AngleFromThreePoints : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // x1, y1, x2, y2, x3, y3 are pushed in that order; the angle is measured at the second
            // point, from the first to the third: (1,0), (0,0), (0,1) gives 90.
            var y3 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x3 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var y2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var y1 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x1 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var a = Math.Atan2(y3 - y2, x3 - x2) - Math.Atan2(y1 - y2, x1 - x2);
            return Math.Abs(Math.IEEERemainder(a, 2.0 * Math.PI)) * 180.0 / Math.PI;
        }

        public AngleFromThreePoints() : base() { }
        public AngleFromThreePoints(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 6;
        protected override string ToStringImplement()
        {
            return "ang3";
        }
        protected override object CloneImplement()
        {
            return new AngleFromThreePoints();
        }
    }
}
