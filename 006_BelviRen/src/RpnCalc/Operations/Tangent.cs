/*
 * Evaluates the top stack operand as an angle in degrees and returns its tangent.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class Tangent : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var angleDeg = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // need to convert from degrees to radians
            var angleRad = (angleDeg * Math.PI / 180.0);
            // For 45 degrees the result is about 1; at 90 degrees the radian value is not exactly
            // pi/2, so Math.Tan returns a very large finite number instead of infinity.
            return Math.Tan(angleRad);
        }

		public Tangent() : base(){ }
        public Tangent(int RefPtId) : base(RefPtId) { }

        public override int NumArgs => 1;

        protected override string ToStringImplement()
        {
            return $"tan";
        }

        protected override object CloneImplement()
        {
            return new Tangent();
        }
    }
}
