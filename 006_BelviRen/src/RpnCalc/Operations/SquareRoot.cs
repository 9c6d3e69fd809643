/*
 * Replaces the top stack operand with its square root, evaluating that operand first.
 */
using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class SquareRoot : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var x = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // Math.Sqrt returns NaN for a negative input, so -4 gives NaN, and a following write
            // to a variable or parameter will not store it.
            return Math.Sqrt(x);
        }

		public SquareRoot() : base(){ }
        public SquareRoot(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "sqrt";
        }
        protected override object CloneImplement()
        {
            return new SquareRoot();
        }
    }
}
