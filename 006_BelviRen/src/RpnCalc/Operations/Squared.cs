/*
 * Replaces the top stack operand with its square, evaluating that operand first so that its own
 * operands are consumed from the same stack.
 */
using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class Squared : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var x = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // The sign is lost, so -3 and 3 both give 9; very large inputs overflow to positive
            // infinity.
            return Math.Pow(x, 2.0);
        }

		public Squared() : base(){ }
        public Squared(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "x^2";
        }
        protected override object CloneImplement()
        {
            return new Squared();
        }
    }
}
