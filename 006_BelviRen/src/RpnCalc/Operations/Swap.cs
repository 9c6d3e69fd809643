/*
 * Exchanges the top two stack values: both are evaluated, the former top goes back as a Scalar,
 * and the lower one is returned.
 */
using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class Swap : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var y = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            var x = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // The pushed Scalar holds only y's evaluated value; with 3 under 5, 5 is pushed back
            // and 3 is returned.
            stack.Push(new Scalar(y, RefPtId));
            return x;
        }

		public Swap() : base(){ }
        public Swap(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 2;
        protected override string ToStringImplement()
        {
            return "swap";
        }
        protected override object CloneImplement()
        {
            return new Swap();
        }
    }
}
