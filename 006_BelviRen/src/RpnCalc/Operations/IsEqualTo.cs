using System;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// 1 when the lower operand is equal to the top one, otherwise 0.
    /// </summary>
    [Serializable]
    public class IsEqualTo : RpnConditionalBase
    {
        public IsEqualTo() : base() { }
        public IsEqualTo(int RefPtId) : base(RefPtId) { }
        protected override bool Compare(double x, double y)
        {
            return x == y;
        }
        protected override string ToStringImplement()
        {
            return "==";
        }
        protected override object CloneImplement()
        {
            return new IsEqualTo();
        }
    }
}
