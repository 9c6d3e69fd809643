using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Cosine of an angle given in degrees.
    /// </summary>
    [Serializable]
    public class Cosine : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // The angle is in degrees: 60 gives 0.5.
            return Math.Cos(PopValue(stack, ActiveSubassembly, SaRtUtils) * Math.PI / 180.0);
        }

        public Cosine() : base() { }
        public Cosine(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "cos";
        }
        protected override object CloneImplement()
        {
            return new Cosine();
        }
    }
}
