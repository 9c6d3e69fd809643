/*
 * Checks vertical clearance between pipes meeting at the current structure. Pipes are opened
 * read-only and split by flow direction, and every inflowing pipe is compared with every
 * outflowing pipe. The clearance of a pair is the bottom of the inflowing pipe at its end point
 * minus the top of the outflowing pipe at its start point. The smallest clearance is recorded on
 * the part under "Pipe To Pipe Clearance". An error message naming a pair is set when the smallest
 * clearance falls below the configured minimum.
 */
using Autodesk.Civil.DatabaseServices;
using PipeNetworkRule;
using System;
using System.Collections.Generic;
using C3DStructure=Autodesk.Civil.DatabaseServices.Structure;
using C3DPipe = Autodesk.Civil.DatabaseServices.Pipe;

namespace JalreTec
{
    public class MinimumPipeToPipeClearanceRule : RuleTemplate
    {
        protected override void ValidateRuleImplement(Autodesk.Civil.Runtime.PipeNetworkState networkState)
        {
            if (networkState == null)
                return;
            // Read only access.
            C3DStructure structure = Utilities.CreateReadOnlyEntity(networkState.CurrentStructureId) as C3DStructure;
            if (structure == null)
            {
                return;
            }

            // With fewer than two connected pipes, nothing is recorded on the part.
            if (structure.ConnectedPipesCount >= 2)
            {
                // 2 lists, to sort by elevation.
                var outPipes = new List<C3DPipe>(structure.ConnectedPipesCount);
                var inPipes = new List<C3DPipe>(structure.ConnectedPipesCount);

                // Required minimum vertical gap, read from the rule parameter of the same name.
                double minClearance = networkState.ParamsDouble["Pipe To Pipe Clearance"].Value;

                for (int i = 0; i < structure.ConnectedPipesCount; i++)
                {
                    var pipeId = structure.get_ConnectedPipe(i);
                    // Invalid ids are skipped, so such a pipe belongs to neither list.
                    if (pipeId.IsValid)
                    {
                        var pipe = Utilities.CreateReadOnlyEntity(pipeId) as C3DPipe;
                        if (pipe != null)
                        {
                            // The flow test uses the connection index i, so it must match the
                            // index used for get_ConnectedPipe.
                            if (structure.IsConnectedPipeFlowingIn(i))
                            {
                                inPipes.Add(pipe);
                                // Re-sorting after each add keeps inflowing pipes in ascending
                                // end-point elevation, and outflowing pipes in ascending
                                // start-point elevation.
                                inPipes.Sort(new PipeListSorter(false));
                            }
                            else
                            {
                                outPipes.Add(pipe);
                                outPipes.Sort(new PipeListSorter(true));
                            }
                        }
                    }
                }

                // Sentinel that is recorded as is when either list is empty, because then no pair
                // is compared.
                double minPipeClearance = double.MaxValue;
                string expression = string.Empty;
                foreach (var pipe in inPipes)
                {
                    // End-point bottom is used for the inflowing pipe.
                    double pipeBottom = CommonUtils.GetPipeBottom(pipe, pipe.EndPoint.Z);

                    foreach (var outPipe in outPipes)
                    {
                        double outPipeTop = CommonUtils.GetPipeTop(outPipe, outPipe.StartPoint.Z);
                        // Example: an inflow end at Z 100 with OD 1 has its bottom at 99.5, and an
                        // outflow start at Z 98 with OD 1 has its top at 98.5. The clearance is
                        // 1.0, which violates a minimum of 1.5.
                        double pipeClearance = pipeBottom - outPipeTop;

                        if (Utilities.FuzzyLessThan(pipeClearance, minClearance))
                        {
                            string errMsg = "{0} to {1} pipe clearance violated.";
                            errMsg = string.Format(errMsg, pipe.Name, outPipe.Name);
                            // Only the violating pair with the smallest clearance so far sets the
                            // message. A non-violating pair can never sit below a violating one,
                            // so the final message names the overall tightest pair whenever it
                            // violates.
                            if (Utilities.FuzzyLessThan(pipeClearance, minPipeClearance))
                            {
                                minPipeClearance = pipeClearance;
                                expression = errMsg;
                            }
                        }
                        else
                        {
                            // Non-violating pairs still lower the recorded minimum, so the stored
                            // value is the smallest clearance across all pairs.
                            if (Utilities.FuzzyLessThan(pipeClearance, minPipeClearance))
                            {
                                minPipeClearance = pipeClearance;
                            }
                        }
                    }
                }

                

                // Record the current distance value.
                networkState.SetDoubleOnCurrentPart("Pipe To Pipe Clearance", minPipeClearance);

                if (!string.IsNullOrEmpty(expression))
                {
                    networkState.SetErrorMsgOnCurrentPart("Pipe To Pipe Clearance", expression);
                }
            }
        }

        /// <summary>
        /// With useStartPoint set, orders two pipes by start-point elevation: the result is
        /// negative when pipe1 starts lower, zero when equal, and positive otherwise.
        /// </summary>
        public int PipeZCompare(C3DPipe pipe1, C3DPipe pipe2, bool useStartPoint)
        {
            if (useStartPoint)
            {
                var z1 = pipe1.StartPoint.Z;
                return z1.CompareTo(pipe2.StartPoint.Z);
            }
            else
            {
                return pipe1.CompareTo(pipe2);
            }
        }
    }
}
