/*
 * Checks the clearance between each pipe connected to the current structure and the structure's
 * inner wall against the "Side Clearance" rule parameter. For each valid connected pipe it takes
 * the pipe's outer half-size (inner radius plus wall) and the structure's inner half-width, which
 * depends on the part type. It stores the difference on the current part under "Side Clearance"
 * and adds an error message when the difference is below the parameter. All pipes write to the
 * same key, so the stored value is the one from the last pipe reached.
 */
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
    /// Overrides only the validation hook, so it reads entities and records values and messages on
    /// the network state without editing the drawing.
    /// </summary>
    public class SideClearanceRule : RuleTemplate
    {
        // Left in case network rule is in a package with other network rules.
        protected override void ValidateRuleImplement(Autodesk.Civil.Runtime.PipeNetworkState networkState)
        {
            // Without a network state there is nothing to inspect, so the rule silently reports
            // nothing.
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
			
			// Check for Connected pipes
			if (structure.ConnectedPipesCount > 0)
			{
				// Pipes are reached by index from 0 to ConnectedPipesCount minus 1, and each index
				// is resolved to an id through GetConnectedPipe.
				for (var i=0; i<structure.ConnectedPipesCount; i++)
				{
					var connectedPipeId = structure.GetConnectedPipe(i);
					// Invalid ids and ids that do not open as a Pipe are skipped without any
					// message.
					if (connectedPipeId.IsValid)
					{
						Pipe pipe = Utilities.CreateReadOnlyEntity(connectedPipeId) as Pipe; 
					
						if (pipe != null)
						{
                            // get the max allowed structure size for the junction
                            var maxAllowedSideClearance = networkState.ParamsDouble["Side Clearance"].Value;
                            // get the pipe diameter
                            var pipeDiameter = pipe.InnerDiameterOrWidth / 2 + pipe.WallThickness;

                            // Holds a half-width like the pipe value above, so the two subtract
                            // directly. Example: pipe inner 1.0 and wall 0.1 gives 0.6; a circular
                            // structure with inner 4.0 gives 2.0; the clearance is 1.4.
                            double structureDiameter;
                            switch (structure.PartType)
                            {
                                case PartType.CircularStructure:
                                    structureDiameter = structure.InnerDiameterOrWidth / 2;
                                    break;
                                case PartType.RectangularStructure:
                                    // A rectangular structure starts from its outer half-width and
                                    // subtracts its "Thickness" part field divided by 12. Example:
                                    // width 5 and thickness 6 give 2.5 - 0.5 = 2.0.
                                    structureDiameter = structure.DiameterOrWidth / 2;
                                    try
                                    {
                                        var dataField = structure.PartData.GetDataFieldBy("Thickness");
                                        structureDiameter = structureDiameter - ((double)dataField.Value) / 12.0;
                                    }
                                    catch { }
                                    break;
                                default:
                                    // Any other part type leaves the whole method, so the
                                    // remaining pipes are not checked and nothing is stored.
                                    return;
                            }
                            // calculate the structure sidewise clearance
                            var currentSideClearance = structureDiameter - pipeDiameter;
                            
                            // The parameter acts as a lower bound: a smaller clearance is a
                            // violation, and an equal one passes.
                            if (currentSideClearance < maxAllowedSideClearance)
                            {
                                // Both branches store the same difference, so a zero or negative
                                // clearance (pipe wider than the opening) is recorded as is.
                                if (Utilities.FuzzyGreaterThan(currentSideClearance, 0.0))
                                {
                                    networkState.SetDoubleOnCurrentPart("Side Clearance", currentSideClearance);
                                }
                                else
                                {
                                    networkState.SetDoubleOnCurrentPart("Side Clearance", currentSideClearance);
                                }
                                networkState.SetErrorMsgOnCurrentPart("Side Clearance", "Structure side clearance is violated");
                            }
                            else
                            {
                                // Stored on the passing path too, so every checked pipe overwrites
                                // the value kept on the part.
                                networkState.SetDoubleOnCurrentPart("Side Clearance", currentSideClearance);
                            }
						}
					}
				}
			}
        }
    }
}
