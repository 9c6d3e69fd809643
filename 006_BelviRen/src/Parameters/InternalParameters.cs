/*
 * A parameter list that reports itself as the internal-parameters collection and shows its label
 * followed by its item count in parentheses.
 */
using BelviRen.Properties;
using System;
using System.Linq;

namespace BelviRen.Parameters
{
    [Serializable]
    public class InternalParameters : ParameterList
    {
  
        protected override bool IsInternalParamsCollectionImplement()
        {
            return true;
        }

        protected override string GetDisplayName()
        {
            return string.Format(Resources.InternalVariables + " ({0})", Items.Count().ToString());
        }      
     }
}
