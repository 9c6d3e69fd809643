/*
 * Extension method on ComplexCondition that gives back an empty string sequence, whatever
 * IsExternal is passed.
 */
using System.Collections.Generic;

namespace BelviRen.GsaGeometry
{
    internal static class GsaDbExtensionMethods
    {
        public static IEnumerable<string> GetComplexConditionParamRefs(this ComplexCondition cc, bool IsExternal)
        {
            return new string[]{};
        }
    }  
}
