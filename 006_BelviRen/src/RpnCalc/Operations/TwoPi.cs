using System;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
	/// pushes a "Scalar" (convertible double) representing twice Pi onto the stack
	/// </summary>
    [Serializable]
    public class TwoPi : RpnOperationBase
    {
        /// <summary>
        /// A constant with no operands. The value 2π ≈ 6.2832 is fixed by the base constructor.
        /// </summary>
        public TwoPi() : base(2.0 * Math.PI) { }
		public TwoPi(int RefPtId) : base(2.0*Math.PI, RefPtId) { }
        protected override string ToStringImplement()
        {
            return "2pi";
        }
        protected override object CloneImplement()
        {
            return new TwoPi();
        }
    }
}
