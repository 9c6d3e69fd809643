/*
 * Enforces clearances between connected pipes and the structure's top slab and floor.
 * IsStructureValid filters structures by part type, bounding shape, pipe count and slab thickness.
 * The two Validate methods measure each pipe at the end chosen by PipeFlow.UseStartPoint and
 * record the smallest distance and any error message on the part. They return the violating pipes
 * still open. Validation only records results and closes those pipes. Applying, in layout mode,
 * also moves each violating pipe end to the exact required clearance, first against the slab and
 * then against the floor.
 */
using Autodesk.Civil.DatabaseServices;
using PipeNetworkRule;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using C3DStructure = Autodesk.Civil.DatabaseServices.Structure;
using C3DPipe = Autodesk.Civil.DatabaseServices.Pipe;
using C3DApp = Autodesk.Civil.ApplicationServices.CivilApplication;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.Settings;
using Autodesk.Civil.ApplicationServices;

namespace JalreTec
{
    public class MinimumSlabClearanceRule : RuleTemplate
    {
        #region RuleTemplate Implementation

        /// <summary>
        /// Runs only in layout mode. It opens the structure for write and relocates the violating
        /// pipe ends.
        /// </summary>
        protected override void ApplyRuleImplement(Autodesk.Civil.Runtime.PipeNetworkState networkState)
        {
            if (networkState == null)
                return;
            if (!networkState.IsInLayoutMode)
                return;
            // The using block closes the structure after both passes.
            using (C3DStructure structure = Utilities.CreateWritableEntity(networkState.CurrentStructureId) as C3DStructure)
            {
                if (!IsStructureValid(structure))
                {
                    return;
                }

                var flows = ValidateBottomOfSlab(structure, networkState);
                foreach (var flow in flows)
                {
                    var pipe = flow.Pipe;
                    var clearance = networkState.ParamsDouble["Minimum Top Slab Clearance"].Value;
                    // Puts the pipe top exactly clearance below the slab. Example: slab bottom
                    // 100, OD 2 and clearance 0.5 give centre 98.5 and top 99.5.
                    var z = GetBottomOfSlab(structure) - (pipe.OuterDiameterOrWidth / 2.0) - clearance;
                    if (flow.UseStartPoint)
                    {
                        pipe.StartPoint = new Point3d(pipe.StartPoint.X, pipe.StartPoint.Y, z);
                    }
                    else
                    {
                        pipe.EndPoint = new Point3d(pipe.EndPoint.X, pipe.EndPoint.Y, z);
                    }
                    // Each pipe from a returned flow is still open for write and is closed here
                    // after its end is moved.
                    pipe.Dispose();
                }

                flows.Clear();

                // This pass runs after the slab pass and re-reads the pipes. A pipe end lowered
                // for the slab can therefore be raised here, and in a conflict the floor position
                // is kept.
                flows = ValidateTopOfFloor(structure, networkState);
                foreach (var flow in flows)
                {
                    var pipe = flow.Pipe;
                    var clearance = networkState.ParamsDouble["Minimum Floor Clearance"].Value;
                    // Puts the pipe bottom exactly clearance above the floor. Example: floor 95,
                    // OD 2 and clearance 0.5 give centre 96.5 and bottom 95.5.
                    var z = GetTopOfFloor(structure) + (pipe.OuterDiameterOrWidth / 2.0) + clearance;
                    if (flow.UseStartPoint)
                    {
                        pipe.StartPoint = new Point3d(pipe.StartPoint.X, pipe.StartPoint.Y, z);
                    }
                    else
                    {
                        pipe.EndPoint = new Point3d(pipe.EndPoint.X, pipe.EndPoint.Y, z);
                    }
                    pipe.Dispose();
                }
            }
        }

        /// <summary>
        /// Read-only check. Both Validate calls are made only for their recorded values and
        /// messages on the part.
        /// </summary>
        protected override void ValidateRuleImplement(Autodesk.Civil.Runtime.PipeNetworkState networkState)
        {
            if (networkState == null)
                return;
            // Read only access.
            using (C3DStructure structure = Utilities.CreateReadOnlyEntity(networkState.CurrentStructureId) as C3DStructure)
            {
                if (!
                    IsStructureValid(structure))
                {
                    return;
                }

                // The Validate methods return their violating pipes still open, so each one is
                // closed here.
                foreach (var flow in ValidateBottomOfSlab(structure, networkState))
                    flow.Pipe.Dispose();
                foreach (var flow in ValidateTopOfFloor(structure, networkState))
                    flow.Pipe.Dispose();
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Returns true if the structure type requires analysis based on the following criteria:
        /// - Part type is storm drain manhole, culvert top slab, round or rectangular divider (part type = 102 has these values)
        /// - Bounding shape of structure is circular or rectangular
        /// - Connected pipes = 1 or more
        /// - Slab thickness is > 0 inches
        /// </summary>
        /// <param name="structure"></param>
        /// <returns></returns>
        protected bool IsStructureValid(C3DStructure structure)
        {
            if (structure == null)
                return false;

            // Check Part Type
            if ((int)structure.PartType != 102) // Part type contains rectangular and round top slab, storm drain manhole
                return false;

            // Check Shape Type
            if (structure.BoundingShape != Autodesk.Civil.DatabaseServices.BoundingShapeType.Cylinder && structure.BoundingShape != Autodesk.Civil.DatabaseServices.BoundingShapeType.Box)
                return false;

            // Check Connected Pipes
            if (structure.ConnectedPipesCount == 0)
                return false;

            // Check Slab Thickness
            try
            {
                // A missing slab thickness field passes this check; only a present field whose
                // value is exactly 0.0 rejects the structure.
                PartDataField slabFieldByPartData = structure.PartData.GetDataFieldBy(PartContextType.SlabThickness_fnl);
                if (slabFieldByPartData != null)
                {
                    if ((double)slabFieldByPartData.Value == 0.0)
                        return false;
                }
            }
            catch
            {
                // Any exception while reading or casting the field marks the structure as not
                // analysable.
                return false;
            }

            return true;
        }

        /// <summary>
        /// Slab bottom is computed as rim elevation minus rim-to-sump height, plus the
        /// SlabThickness_fnl value divided by 12, minus the slab thickness divided by 12. Example:
        /// Z 110, height 10, field 6 and thickness 8 give 110 - 10 + 0.5 - 0.6667 = 99.8333.
        /// </summary>
        protected double GetBottomOfSlab(C3DStructure structure)
        {
            PartDataField sumpDepthField = structure.PartData.GetDataFieldBy(PartContextType.SlabThickness_fnl);
            PartDataField mergedSlabThicknessField = structure.PartData.GetDataFieldBy(PartContextType.MergedSlabThickness_Y);

            double slabThickness = 0;


            // The merged thickness is used only when its field exists and is not list- or
            // range-driven.
            if (mergedSlabThicknessField != null && !(mergedSlabThicknessField.IsFromList || mergedSlabThicknessField.IsFromRange))
                slabThickness = (double)mergedSlabThicknessField.Value;
            // A zero or unset merged thickness falls back to FloorThickness, which is then also
            // divided by 12.
            if (slabThickness == 0.0)
                slabThickness = structure.FloorThickness;

            var z = 0.0;
            z = structure.Location.Z - structure.RimToSumpHeight + (sumpDepthField != null ? (double)sumpDepthField.Value : 0.0) / 12.0 - (slabThickness / 12.0);
            return z;
        }

        /// <summary>
        /// Top of floor is taken as the structure's sump elevation.
        /// </summary>
        protected double GetTopOfFloor(C3DStructure structure)
        {
            return structure.SumpElevation;
        }

        /// <summary>
        /// For each connected pipe, the distance is the slab bottom minus the pipe top at the
        /// flow-chosen end. The smallest distance is recorded under "Minimum Top Slab Clearance".
        /// Pipes closer than the clearance are returned still open for write, and the caller must
        /// close them. With no pipes, double.MaxValue is recorded.
        /// </summary>
        protected IList<PipeFlow> ValidateBottomOfSlab(C3DStructure structure, Autodesk.Civil.Runtime.PipeNetworkState networkState)
        {
            StringBuilder outOfRangePipes = new StringBuilder();
            double min = double.MaxValue;
            var pipeFlows = new List<PipeFlow>();

            var slabBottom = GetBottomOfSlab(structure);

            var clearance = networkState.ParamsDouble["Minimum Top Slab Clearance"].Value;

            for (int i = 0; i < structure.ConnectedPipesCount; i++)
            {
                // Pipes are opened for write even during validation, so the same list can be
                // edited by ApplyRuleImplement.
                C3DPipe pipe = Utilities.CreateWritableEntity(structure.get_ConnectedPipe(i)) as C3DPipe;
                if (pipe != null)
                {
                    PipeFlow flow = PipeFlow.CreatePipeFlow(structure, pipe, i);

                    // Get Clearance as distance between top of pipe and bottom of slab
                    double dist;                    
                    // The start or end top is picked by UseStartPoint, which follows flow
                    // direction and the in/out test.
                    if (flow.UseStartPoint)
                    {
                        dist = slabBottom - flow.StartPipeTop;
                    }
                    else
                    {
                        dist = slabBottom - flow.EndPipeTop;
                    }
                    

                    // Collect min slab for error message
                    if (Utilities.FuzzyLessThan(dist, min))
                    {
                        min = dist;
                    }

                    // A violating pipe stays open inside its flow and is appended as "name:
                    // formatted distance, " to the message.
                    if (Utilities.FuzzyLessThan(dist, clearance))
                    {
                        pipeFlows.Add(flow);
                        outOfRangePipes.Append(pipe.Name + ": " + CommonUtils.FormatDistanceValue(dist) + ", ");
                    }
                    else
                    {
                        // Non-violating pipes are closed here, because they are not returned.
                        pipe.Dispose();
                    }
                }
            }

            if (Utilities.FuzzyLessThan(min, clearance))
            {
                // Reaching this branch means at least one pipe was appended, so trimming the
                // trailing ", " is always possible. For example, "P1: 0.20', P2: 0.10', " becomes
                // "P1: 0.20', P2: 0.10'".
                string expression = outOfRangePipes.Remove(outOfRangePipes.Length - 2, 2).ToString();
                networkState.SetErrorMsgOnCurrentPart("Minimum Top Slab Clearance", "Minimum Top Slab Clearance Violated: " + expression);
            }
            // The minimum is recorded whether or not a violation occurred.
            networkState.SetDoubleOnCurrentPart("Minimum Top Slab Clearance", min);
            return pipeFlows;
        }

        /// <summary>
        /// Same flow as ValidateBottomOfSlab, but the distance is the pipe bottom at the chosen end
        /// minus the sump elevation. The result is recorded under "Minimum Floor Clearance", and
        /// violating pipes are returned still open for write.
        /// </summary>
        protected IList<PipeFlow> ValidateTopOfFloor(C3DStructure structure, Autodesk.Civil.Runtime.PipeNetworkState networkState)
        {
            StringBuilder outOfRangePipes = new StringBuilder();
            double min = double.MaxValue;
            var pipeFlows = new List<PipeFlow>();

            var floor = GetTopOfFloor(structure);

            var clearance = networkState.ParamsDouble["Minimum Floor Clearance"].Value;

            for (int i = 0; i < structure.ConnectedPipesCount; i++)
            {
                C3DPipe pipe = Utilities.CreateWritableEntity(structure.get_ConnectedPipe(i)) as C3DPipe;
                if (pipe != null)
                {                    
                    PipeFlow flow = PipeFlow.CreatePipeFlow(structure, pipe, i);

                    // Get Clearance as distance between bottom of pipe and top of floor
                    double dist;                    
                    if (flow.UseStartPoint)
                    {
                        if (Utilities.FuzzyGreaterThan(flow.StartPipeBottom, floor))
                        {
                            // Example: a bottom at 101 over a floor at 100 gives 1.0. A bottom
                            // below the floor gives a negative distance, which always counts as a
                            // violation when the clearance is non-negative.
                            dist = flow.StartPipeBottom - floor;
                        }
                        else
                        {
                            dist = flow.StartPipeBottom - floor;
                        }
                    }
                    else
                    {
                        if (Utilities.FuzzyGreaterThan(flow.EndPipeBottom, floor))
                        {
                            dist = flow.EndPipeBottom - floor;
                        }
                        else
                        {
                            dist = flow.EndPipeBottom - floor;
                        }
                    }

                    // Collect min floor cleareances for error message
                    if (Utilities.FuzzyLessThan(dist, min))
                    {
                        min = dist;
                    }

                    // Violators are kept open for the caller, and their formatted distances are
                    // collected for the message.
                    if (Utilities.FuzzyLessThan(dist, clearance))
                    {
                        pipeFlows.Add(flow);
                        outOfRangePipes.Append(pipe.Name + ": " + CommonUtils.FormatDistanceValue(dist) + ", ");
                    }
                    else
                    {
                        pipe.Dispose();
                    }
                }
            }

            if (Utilities.FuzzyLessThan(min, clearance))
            {
                string expression = outOfRangePipes.Remove(outOfRangePipes.Length - 2, 2).ToString();
                networkState.SetErrorMsgOnCurrentPart("Minimum Floor Clearance", "Minimum Floor Clearance Violated: " + expression);
            }
            networkState.SetDoubleOnCurrentPart("Minimum Floor Clearance", min);
            return pipeFlows;
        }

        #endregion
    }

    /// <summary>
    /// Pairs an open pipe with whether it flows into the structure, plus its top and bottom
    /// elevations at both ends.
    /// </summary>
    public class PipeFlow
    {
        #region Constructors

        public PipeFlow(C3DPipe pipe)
        {
            this.Pipe = pipe;
        }

        #endregion

        #region Properties

        public C3DPipe Pipe { get; set; }
        public bool FlowsIn { get; set; }
        public double StartPipeTop { get; set; }
        public double StartPipeBottom { get; set; }
        public double EndPipeTop { get; set; }
        public double EndPipeBottom { get; set; }
        /// <summary>
        /// Picks the pipe end for a check. For an inflowing pipe it is the downstream end: the end
        /// point for StartToEnd, the start point for EndToStart, and the end point otherwise. For
        /// an outflowing pipe it is the upstream end: the start point for StartToEnd, the end point
        /// for EndToStart, and the start point otherwise.
        /// </summary>
        public bool UseStartPoint
        {
            get
            {
                bool useStart = false;
                if (this.FlowsIn)
                {
                    if (this.Pipe.FlowDirection == FlowDirectionType.StartToEnd)
                    {
                        useStart = false;
                    }
                    else if (this.Pipe.FlowDirection == FlowDirectionType.EndToStart)
                    {
                        useStart = true;
                    }
                    else
                    {
                        useStart = false;
                    }
                }
                else // pipe flows out
                {
                    if (this.Pipe.FlowDirection == FlowDirectionType.StartToEnd)
                    {
                        useStart = true;
                    }
                    else if (this.Pipe.FlowDirection == FlowDirectionType.EndToStart)
                    {
                        useStart = false;
                    }
                    else
                    {
                        useStart = true;
                    }
                }
                return useStart;
            }
        }

        #endregion 

        #region Public Methods

        /// <summary>
        /// The top and bottom values are taken once at creation and do not follow later changes to
        /// the pipe's points. The pipeIndex must be the connection index on this structure for the
        /// flow test to match.
        /// </summary>
        public static PipeFlow CreatePipeFlow(C3DStructure structure, C3DPipe pipe, int pipeIndex)
        {
            return new PipeFlow(pipe)
            {
                FlowsIn = structure.IsConnectedPipeFlowingIn(pipeIndex),
                StartPipeBottom = CommonUtils.GetPipeBottom(pipe, pipe.StartPoint.Z),
                StartPipeTop = CommonUtils.GetPipeTop(pipe, pipe.StartPoint.Z),
                EndPipeBottom = CommonUtils.GetPipeBottom(pipe, pipe.EndPoint.Z),
                EndPipeTop = CommonUtils.GetPipeTop(pipe, pipe.EndPoint.Z)
            };
        }

        /// <summary>
        /// Treats z as a top-of-pipe elevation and sets the start point's centre half an outer
        /// diameter below it. For example, z 100 with OD 1 gives a centre of 99.5.
        /// </summary>
        public void SetNewPipeElevation(double z)
        {
            if (UseStartPoint)
            {
                var pipeZ = z - Pipe.OuterDiameterOrWidth / 2; // center pipe
                Pipe.StartPoint = new Point3d(Pipe.StartPoint.X, Pipe.StartPoint.Y, pipeZ);
            }
        }
        #endregion
    }
}
