using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The direction from the first point to the second, in degrees from the X axis.
    /// </summary>
    [Serializable]
    public class AngleFromTwoPoints : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // x, y, x2, y2 are pushed in that order: (0,0)-(1,1) gives 45.
            var y2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x2 = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var y = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            return Math.Atan2(y2 - y, x2 - x) * 180.0 / Math.PI;
        }

        public AngleFromTwoPoints() : base() { }
        public AngleFromTwoPoints(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 4;
        protected override string ToStringImplement()
        {
            return "ang2";
        }
        protected override object CloneImplement()
        {
            return new AngleFromTwoPoints();
        }
    }
}
