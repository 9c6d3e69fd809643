/*
 * Adds every operation left on the stack, evaluating each and skipping comment entries, and leaves
 * the stack empty.
 */
using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class SumStack : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
		{
            var val = 0.0;
            // Pop runs before the count check, so an empty stack throws InvalidOperationException
            // rather than returning zero.
            do
            {
                var xop = stack.Pop();
                if (xop is RpnComment)
                    continue;
                // Operands consumed inside a nested evaluation count only through that operation's
                // result, not again on their own.
                val += xop.Eval(stack, ActiveSubassembly, SaRtUtils);
            } while (stack.Count > 0);

            return val;
        }

		public SumStack() : base(){ }
        public SumStack(int RefPtId) : base(RefPtId) { }

        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return $"sum stack";
        }
        protected override object CloneImplement()
        {
            return new SumStack();
        }
    }
}
