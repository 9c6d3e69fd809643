using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Adds the top two operands.
    /// </summary>
    [Serializable]
    public class Add : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var y = PopValue(stack, ActiveSubassembly, SaRtUtils);
            var x = PopValue(stack, ActiveSubassembly, SaRtUtils);
            return x + y;
        }

        public Add() : base() { }
        public Add(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 2;
        protected override string ToStringImplement()
        {
            return "+";
        }
        protected override object CloneImplement()
        {
            return new Add();
        }
    }
}
