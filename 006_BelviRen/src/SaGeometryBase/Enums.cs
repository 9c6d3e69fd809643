namespace BelviRen.SaGeometryBase
{
    /// <summary>
    /// Values may be stored or compared by their order, so add new members at the end.
    /// </summary>
    public enum LinkTypeEnum
    {
        Normal,
        Conditional,
        Rollback,
        TargetPointExtensionLine, // The link connecting a target to a point rather than to an offset elevation. Target reference will be in Codes.
        MergeFlow,
        DaylightCut,
        DaylightFill,
        InvokeSubassemblyExtension,
        Masked,
        Targeted,
        Virtual
    }

    /// <summary>
    /// undefined is the first member, so it is the default value.
    /// </summary>
    public enum PureLogicalTypeEnum
    {
        undefined,
        Abort,
        SetVarOrParam,
        PostErrorOrWarning
    }

    // Some are for indicating conditional results for controlling loop behavior in graph traversal
    public enum PointTypeEnum
    {
        Normal,                    // Points: standard point - any cogo-type point never used by a conditional.
        Origin,                    // Points: Representing an invoked localization origin in a subassembly.
        Flow_PostWarningMessage,   // Points: Calculator that posts results of a calculation to the alert log as warnings.
        Flow_PostErrorMessage,     // Points: Calculator that posts results of a calculation to the alert log as errors.
        Flow_TruePath,             // Points: Terminus of the path proceeding to the left - indicates a true result from a comparison or function call.
        Flow_FalsePath,            // Points: Terminus of the path proceeding to the right - indicates a false result from a comparison or function call.
        Flow_RollbackTarget,       // Points: A point indicating the source of a rollback from a subassembly loop.
        Flow_ModifyVariable,       // Points: Used in place of rollback to set a variable on the control parameter in a loop on its next iteration.
        Flow_ModifyParameter,      // Points: A rolled-back merge or conditional result targeting a control parameter.
        Flow_Abort,                // Points: A calculator signalling to a subassembly that it should stop rendering due to an issue in the calculation.
        MarkedPoint_Get,           // Points: a calculator indicating that a marker should be retrieved and marker name information should be filled in.
        MarkedPoint_Set,           // Points: a calculator indicating that a marker should be stored using marker name information provided.
        InvokeSubassemblyEndPoint, // Points: representing the terminus of a vertex connecting an extension line to a target link.
        Masked,                    // Points: the previous point is masked, and should be ignored for the marker processing
        ConstructionPoint,         // Points: Presented in the GsaGeomExtensionFrame as a visual guide, but ignored during invocation.
        Flow_EndOfSurface,         // Points: Calculator that decides which terminus link endpoint to follow with a new surface template.
        Flow_EndOfSurface_LookOpposite, // Points: Calculator that decides which terminus link endpoint to follow with a new surface template.
        /// <summary>
        /// Marks the origin of an Intellassembly.
        /// </summary>
        IntellassemblyOrigin,

        //These effect rolling back a subassembly loop. The influence of the point
        //is on the NEXT ITERATION through the subassembly, NOT the current one.
        Flow_UncreatePoint, //This point gets rolled back to its starting condition, as if it
                            //never existed. Replacement for ModifyVariable because moving the
                            //dependee point retriggers the superfluous link creation again. By uncreating
                            //we allow the existing links to be moved, then the dependee point created fresh
                            //and properly linked to the moved parent links.
        IntellassemblyPreProcessLoopPoint,
        // Kinds the components give their points that the list above did not name.
        Conditional_BranchPath,    // Points: a branch point of a conditional's path.
        Conditional_FalsePath,     // Points: the point a conditional's false path starts from.
        EndOfSurface,              // Points: the end of a surface, looking in the positive direction.
        EndOfSurface_Neg,          // Points: the end of a surface, looking in the negative direction.
        ExtrapolationPoint,        // Points: a point extrapolated beyond the data it comes from.
        InterpolationPoint,        // Points: a point interpolated between data points.
        Flow_ModifyXRecord,        // Points: the flow point of a step that changes a drawing record.
        Flow_ModifyAssemblyParameter, // Points: the flow point of a step that changes an assembly parameter.
        OffsetSensor2D_At,         // Points: an offset sensor at a target.
        OffsetSensor2D_Default,    // Points: an offset sensor at its default place, with no target.
        Phantom,                   // Points: a point that stands in for geometry that is not made.
        PhantomBottom,             // Points: the bottom counterpart of a phantom point.
        WireframePoint,            // Points: a point drawn only as part of a wireframe.
    }
}
