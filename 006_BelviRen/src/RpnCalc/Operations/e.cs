using System;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// pushes a "Scalar" (convertible double) representing e, the base of natural logarithms onto the stack
    /// </summary>
    [Serializable]
    public class e : RpnOperationBase
    {
        public e() : base(Math.E) { }
        public e(int RefPtId) : base(Math.E, RefPtId) { }
        protected override string ToStringImplement()
        {
            return "e";
        }
        protected override object CloneImplement()
        {
            return new e();
        }
    }
}
