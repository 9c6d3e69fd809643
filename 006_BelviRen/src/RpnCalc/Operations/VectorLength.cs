/*
 * Returns the length of the 2D vector formed from the top two stack operands, with y on top and x
 * beneath it.
 */
using System;
using System.Collections.Generic;
using System.Windows;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class VectorLength : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var y = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            var x = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            var vec = new Vector(x, y);
            // Vector.Length is sqrt(x*x + y*y), so x = 3 and y = 4 give 5; swapping the operands
            // does not change the result.
            return vec.Length;
        }

		public VectorLength() : base(){ }
        public VectorLength(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 2;
        protected override string ToStringImplement()
        {
            return "len";
        }
        protected override object CloneImplement()
        {
            return new VectorLength();
        }
    }
}
