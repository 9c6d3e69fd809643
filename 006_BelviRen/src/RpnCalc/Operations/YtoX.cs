/*
 * Raises the lower of the top two stack operands to the power of the top one.
 */
using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class YtoX : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var x = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            var y = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // x is the exponent popped first and y is the base, so pushing 2 then 3 gives 2^3 = 8;
            // a negative base with a fractional exponent gives NaN.
            return Math.Pow(y, x);
        }

		public YtoX() : base(){	}
        public YtoX(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 2;
        protected override string ToStringImplement()
        {
            return "YtoX";
        }
        protected override object CloneImplement()
        {
            return new YtoX();
        }
    }
}
