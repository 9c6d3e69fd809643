using System;
using System.Collections.Generic;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// A random number from 0 (included) to 1 (excluded).
    /// </summary>
    [Serializable]
    public class Random : RpnOperationBase
    {
        private static readonly System.Random Generator = new System.Random();

        public override double Eval(Stack<RpnOperationBase> stack,
            Subassembly ActiveSubassembly,
            GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            lock (Generator)
            {
                return Generator.NextDouble();
            }
        }

        public Random() : base() { }
        public Random(int RefPtId) : base(RefPtId) { }
        protected override string ToStringImplement()
        {
            return "random";
        }
        protected override object CloneImplement()
        {
            return new Random();
        }
    }
}
