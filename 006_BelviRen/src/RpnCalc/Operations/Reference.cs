using System;
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Strings;

namespace BelviRen.RpnCalc.Operations
{
    [Serializable]
    public class Reference : RpnOperationBase
    {
        /// <summary>
        /// Resolves a named variable or parameter. It first looks for a matching write operation
        /// deeper in the stack, then falls back to the parameter lookup.
        /// </summary>
        public override double Eval(Stack<RpnOperationBase> stack, 
			Subassembly ActiveSubassembly, 
			GsaGeometry.GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var ret = double.NaN;
            // look for a reference to a variable or parameter that may be defined ahead on the stack
            #region look for write var / write param
            var stackClone = RpnUtils.CloneStack(stack);
            bool foundResult = false;
            bool SearchingVars = Value.Contains(@"\\UV"),
                 SearchingParams = Value.Contains(@"\\XP");
            var keyStringFound = false;
            if (SearchingParams || SearchingVars)
            {
                const string varKey = @"\\UV";
                const string paramKey = @"\\XP";
                string key = SearchingVars ? varKey : paramKey;
                // The name is the text after the last occurrence of the key. Variable keys take
                // priority when Value contains both keys.
                string keyString = Value.Split(key).Last();


                // temporarily replace the set value methods so that evaluating
                // the stack ahead does not write any values
                var overrideParam = SaRtUtils.SetParamValue();
                var overrideVar = SaRtUtils.SetVariableValue();
                // Both setters become no-ops while the write operation is evaluated, so looking up
                // a value never stores it. The originals are restored after the loop.
                SaRtUtils.OverrideSetValueMethods((st, val, sa) => { }, (st, val, sa) => { });
                try
                {
                #region while unfound


                do
                {
                    if (stackClone.Count > 0)
                    {
                        var rpnOp = stackClone.Pop();
                        // Names compare case-insensitively. Only a write of the matching kind
                        // counts, so a parameter write never satisfies a variable reference.
                        if (rpnOp.Value.ToLowerInvariant() == keyString.ToLowerInvariant() 
							&& ((SearchingVars && rpnOp is WriteToVariable) || (SearchingParams && rpnOp is WriteToParameter)))
                        {
                            ret = rpnOp.Eval(stackClone, ActiveSubassembly, SaRtUtils);
                            keyStringFound = true;
                            foundResult = true;
                        }
                    }
                    else
                    {
                        // Running out of entries ends the search without a value, which leads to
                        // the fallback lookup.
                        foundResult = true;
                    }
                } while (!foundResult);
                #endregion
                }
                finally
                {
                // restore set value delegates to original references
                SaRtUtils.OverrideSetValueMethods(overrideParam, overrideVar);
                }
            }
            #endregion


            // if we did not succeed at locating known values in the stack ahead of and connected to the
            // ref operation, look for a single instance of a variable with that name...
            if (!keyStringFound)
            {
                // The fallback also runs when Value has neither key. If the looked-up text does
                // not parse as a number, the result stays NaN.
                var xstr = SaRtUtils.GetParamValue()(Value.ToString(), ActiveSubassembly,
                    SaRtUtils.GetPoint(), RefPtId, SaRtUtils.GetSide()());
                double res;
                if (ConversionUtils.TryParseDouble(xstr, out res))
                {
                    ret = res;
                }
            }
            return ret;
        }

        public Reference() : base() { }
        public Reference(int RefPtId) : base(RefPtId) { }

        public override int NumArgs => 0;
        protected override string ToStringImplement()
        {
            return $"ref: {Value ?? string.Empty}";
        }
        protected override object CloneImplement()
        {
            return new Reference();
        }
        public override bool CanRefVarOrParam()
        {
            return true;
        }
    }
}
