using System;

namespace BelviRen.RpnCalc.Operations
{
    /// <summary>
    /// 1 when the lower operand is not equal to the top one, otherwise 0.
    /// </summary>
    [Serializable]
    public class IsNotEqualTo : RpnConditionalBase
    {
        public IsNotEqualTo() : base() { }
        public IsNotEqualTo(int RefPtId) : base(RefPtId) { }
        protected override bool Compare(double x, double y)
        {
            return x != y;
        }
        protected override string ToStringImplement()
        {
            return "!=";
        }
        protected override object CloneImplement()
        {
            return new IsNotEqualTo();
        }
    }
}
