/*
 * Evaluates the top stack operand as an angle in degrees and returns its sine.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class Sine : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var angleDeg = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // need to convert from degrees to radians
            var angleRad = (angleDeg * Math.PI / 180.0);
            // After conversion the angle is in radians, so 30 degrees becomes about 0.5236 and
            // yields about 0.5; exact values such as sin 180 = 0 come out only approximately.
            return Math.Sin(angleRad);
        }

		public Sine() : base(){ }
        public Sine(int RefPtId) : base(RefPtId){ }
        public override int NumArgs => 1;

        protected override string ToStringImplement()
        {
            return $"sin";
        }

        protected override object CloneImplement()
        {
            return new Sine();
        }
    }
}
