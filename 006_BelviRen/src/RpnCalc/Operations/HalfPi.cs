using System;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// pushes a "Scalar" (convertible double) representing half of Pi onto the stack
    /// </summary>
    [Serializable]
    public class HalfPi : RpnOperationBase
    {
        public HalfPi() : base(Math.PI / 2.0) { }
        public HalfPi(int RefPtId) : base(Math.PI / 2.0, RefPtId) { }
        protected override string ToStringImplement()
        {
            return "pi/2";
        }
        protected override object CloneImplement()
        {
            return new HalfPi();
        }
    }
}
