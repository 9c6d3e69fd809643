using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Runtime;
using PipeNetworkRule;
using Exception = System.Exception;

namespace JalreTec
{
    /// <summary>
    /// Flags structures whose rim-to-sump height is over the "Maximum Structure Depth" parameter.
    /// </summary>
    public class StructureDepthRule : RuleTemplate
    {
        protected override void ValidateRuleImplement(Autodesk.Civil.Runtime.PipeNetworkState networkState)
        {
            if (networkState == null)
            {
                return;
            }

            // Open the current structure
            var structure = Utilities.CreateReadOnlyEntity(networkState.CurrentStructureId) as Autodesk.Civil.DatabaseServices.Structure;
            if (structure == null)
            {
                return;
            }

            double maxStructDepth = networkState.ParamsDouble["Maximum Structure Depth"].Value;

            if (structure.RimToSumpHeight > maxStructDepth)
            {
                // Calculate the structure depth violation
                var structDepthDifference = structure.RimToSumpHeight - (maxStructDepth);
                // Rounds to two places. Example: 3.456 becomes 3.46; the "#.00" format also gives
                // ".46" for values below 1.
                structDepthDifference = Convert.ToDouble(structDepthDifference.ToString("#.00"));
                string errMsg = "Maximum Structure Depth exceeded by " + structDepthDifference;
                networkState.SetErrorMsgOnCurrentPart("Maximum Structure Depth", errMsg);             
            }
            // Rim to sump in height is is stored as a value in the networkState:
            // This allows the variable to be set with Target tags
            var tmpStructDepth = Convert.ToDouble(structure.RimToSumpHeight.ToString("#.00"));
            networkState.SetDoubleOnCurrentPart("Maximum Structure Depth", tmpStructDepth);
        }
    }
}
