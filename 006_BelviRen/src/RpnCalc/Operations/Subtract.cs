/*
 * Subtracts the top stack operand from the one beneath it, evaluating each in turn so that nested
 * operations consume their own operands.
 */
using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class Subtract : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
			Subassembly ActiveSubassembly,
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var y = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            var x = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // y is the top value and x the lower one, so pushing 10 then 3 gives 10 - 3 = 7, not
            // -7.
            return x - y;
        }

		public Subtract() : base(){ }
        public Subtract(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 2;
        protected override string ToStringImplement()
        {
            return "-";
        }
        protected override object CloneImplement()
        {
            return new Subtract();
        }
    }
}
