/*
 * Replaces the operand on top of the stack with its reciprocal. That operand is evaluated first,
 * so it consumes any operands of its own.
 */
using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class Reciprocal : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
		{
            double val = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // A zero operand, including negative zero, yields positive infinity instead of
            // dividing; for example 4 gives 0.25.
            return val == 0 ? Double.PositiveInfinity : 1 / val;
        }
        


        public Reciprocal()	: base()
		{
        }
        public Reciprocal(int RefPtId) : base(RefPtId){ }

        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "1/x";
        }
        protected override object CloneImplement()
        {
            return new Reciprocal();
        }
    }
}
