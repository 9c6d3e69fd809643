/*
 * Computes the slope between two points taken from four stack operands. They are pushed as x, y,
 * x2, y2, so y2 is on top and popped first.
 */
using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class SlopeFromPoints : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
			Subassembly ActiveSubassembly,
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var y2 = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            var x2 = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            var y = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            var x = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            var dx = x2 - x;
            var dy = y2 - y;
            // A vertical segment gives signed infinity: positive when dy is zero or positive, so
            // two identical points also give positive infinity.
            if (dx == 0)
                return dy >= 0 ?
                    Double.PositiveInfinity : Double.NegativeInfinity;
            // For points (1, 2) and (3, 6), dx is 2 and dy is 4, giving 2.
            return dy / dx;
        }
        
		public SlopeFromPoints() : base(){ }
        public SlopeFromPoints(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 4;
        protected override string ToStringImplement()
        {
            return "slope";
        }
        protected override object CloneImplement()
        {
            return new SlopeFromPoints();
        }

        

    }
}
