using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// The angle of the direction (x, y), in degrees, from the operands y and x.
    /// </summary>
    [Serializable]
    public class ArcTangent2 : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // y is pushed first and x last: 1, -1 gives 135.
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var y = PopValue(stack, ActiveSubassembly, SaRtUtils);
            return Math.Atan2(y, x) * 180.0 / Math.PI;
        }

        public ArcTangent2() : base() { }
        public ArcTangent2(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 2;
        protected override string ToStringImplement()
        {
            return "atan2";
        }
        protected override object CloneImplement()
        {
            return new ArcTangent2();
        }
    }
}
