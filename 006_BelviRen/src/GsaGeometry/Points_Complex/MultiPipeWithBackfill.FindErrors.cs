/*
 * Validates the settings. A blank or whitespace-only pipes target adds the required-target
 * resource message first, then any errors from the base class follow, and an empty list means no
 * errors were found.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    public partial class MultiPipeWithBackfill
    {
        /// <summary>
        /// Finds the errors.
        /// </summary>
        /// <returns></returns>
        public override IEnumerable<string> FindErrors()
        {
            List<string> ret = new List<string>();
            var baseProbs = base.FindErrors();

            if (PipesTarget.Trim() == string.Empty)
            {
                ret.Add(Properties.Resources.RequiredMultiPipeTargetNotSpecified);
            }

            if ((baseProbs != null) && (Enumerable.Count(baseProbs) > 0))
            {
                ret.AddRange(baseProbs);
            }

            return ret;
        }
    }
}
