/*
 * Evaluates the top stack operand, stores it in the parameter named by this operation's Value, and
 * returns it for later operations.
 */
using System.Collections.Generic;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.RpnCalc.Operations
{
    [System.Serializable]
    public class WriteToParameter : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            double val = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // NaN and infinities are returned but never stored, so the reciprocal of zero leaves
            // the parameter unchanged.
            if (!double.IsNaN(val) && !double.IsInfinity(val))
            {

                // write to parameter value named after this operation
                SaRtUtils.SetParamValue()(Value.ToString(), val, ActiveSubassembly);
            }
            return val;
        }

        public override int NumArgs => 1;

        public WriteToParameter() : base()
		{
        }
		public WriteToParameter(int RefPtId) : base(RefPtId){ }
        protected override string ToStringImplement()
        {
            return $"writepar->{Value ?? string.Empty}";
        }
        protected override object CloneImplement()
        {
            return new WriteToParameter();
        }
        public override bool ValueIsVarName() => true;
    }
}
