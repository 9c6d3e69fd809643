using System;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// pushes a "Scalar" (convertible double) representing Pi onto the stack
    /// </summary>
    [Serializable]
    public class Pi : RpnOperationBase
    {
        public Pi() : base(Math.PI) { }
        public Pi(int RefPtId) : base(Math.PI, RefPtId) { }
        protected override string ToStringImplement()
        {
            return "pi";
        }
        protected override object CloneImplement()
        {
            return new Pi();
        }
    }
}
