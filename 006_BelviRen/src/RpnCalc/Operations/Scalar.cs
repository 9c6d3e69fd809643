using System;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// A number on the stack. Value keeps the text as written (a unit suffix included) and is
    /// converted when evaluated.
    /// </summary>
    [Serializable]
    public class Scalar : RpnOperationBase
    {
        public Scalar() : base() { }
        public Scalar(int RefPtId) : base(RefPtId) { }
        public Scalar(double value) : base(value) { }
        public Scalar(double value, int RefPtId) : base(value, RefPtId) { }
        protected override string ToStringImplement()
        {
            return Value ?? string.Empty;
        }
        protected override object CloneImplement()
        {
            return new Scalar();
        }
    }
}
