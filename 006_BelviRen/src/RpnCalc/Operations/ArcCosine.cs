using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// Arc cosine, in degrees (0.5 gives 60).
    /// </summary>
    [Serializable]
    public class ArcCosine : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            return Math.Acos(PopValue(stack, ActiveSubassembly, SaRtUtils)) * 180.0 / Math.PI;
        }

        public ArcCosine() : base() { }
        public ArcCosine(int RefPtId) : base(RefPtId) { }
        public override int NumArgs => 1;
        protected override string ToStringImplement()
        {
            return "acos";
        }
        protected override object CloneImplement()
        {
            return new ArcCosine();
        }
    }
}
