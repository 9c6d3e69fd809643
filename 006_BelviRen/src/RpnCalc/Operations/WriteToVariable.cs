/*
 * Evaluates the top stack operand, stores it in the variable named by this operation's Value, and
 * returns it for later operations.
 */
using System;
using System.Collections.Generic;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class WriteToVariable : RpnOperationBase
    {
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            double val = stack.Pop().Eval(stack, ActiveSubassembly, SaRtUtils);
            // Non-finite results, such as NaN from the square root of a negative number, are
            // returned but not stored.
            if (!double.IsNaN(val) && !double.IsInfinity(val))
            {
                // write to variable value
                SaRtUtils.SetVariableValue()(Value.ToString(), val, ActiveSubassembly);
            }
            return val;
		}
        public override int NumArgs => 1;

        public WriteToVariable() : base()
		{
        }
		public WriteToVariable(int RefPtId) : base(RefPtId){ }
        protected override string ToStringImplement()
        {
            return $"writevar->{Value ?? string.Empty}";
        }
        protected override object CloneImplement()
        {
            return new WriteToVariable();
        }
        public override bool ValueIsVarName() => true;
    }
}
