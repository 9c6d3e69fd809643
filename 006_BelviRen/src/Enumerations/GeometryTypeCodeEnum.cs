namespace BelviRen.Enumerations
{
    /// <summary>
    /// Only Undefined has an explicit value. Every later member is numbered by position, so
    /// inserting or reordering members changes every value after it.
    /// </summary>
    [System.Serializable]
    public enum GeometryTypeCodeEnum
    {

        /// <summary>
        /// Undefined has to stay 0 so an unset code reads as Undefined.
        /// </summary>
        Undefined = /* IT MUST BE 0 */ 0,

        /// <summary>
        /// Origin is 1, Vertical is 2, and so on down the list.
        /// </summary>
        Origin,

        Vertical,

        NearVertical,

        SlopeOffset,

        SlopeDeltaOffset,

        SlopeElevation,

        SlopeDeltaElevation,

        OffsetElevation,

        OffsetDeltaElevation,

        ElevationDeltaOffset,

        DeltaElevationDeltaOffset,

        MarkedPointGet,

        MarkedPointSet,

        Daylight,

        StripSurface,

        OffsetOnSurface,

        DeltaOffsetOnSurface,

        MidPoint,

        Conditional,

        Rollback,

        Case,

        Link,

        Shape,

        InterpolatedPoint,

        IntersectSlopes,

        Ditch,

        ModifyVariable,

        ModifyParameter,

        MergeFlow,

        Perpendicular,

        PostWarningEventMessage,

        PostErrorEventMessage,

        Abort,

        TwoPointHeightArcLink,

        TwoPointRadiusArcLink,

        ThreePointArcLink,

        ParabolicLink,

        ComplexLink,

        AngleOffset,

        AngleDeltaOffset,

        AngleElevation,

        AngleDeltaElevation,

        AngleToSurface,
        
        AngleToLink,

        IntersectAngles,

        IntersectSlopesFromPoints,

        SlopeToSurface,

        MergeFlowLowestPoint,

        MergeFlowHighestPoint,

        MergeFlowRightMostPoint,

        MergeFlowLeftMostPoint,

        Pipe,

        AngleDistance,

        SlopeDistance,

        NullifyPath,

        StopProcessingConditional,

        CalculateValue,

        CalculateDistanceBetweenPoints,

        CalculateSlopeBetweenPoints,

        MarkedPointExists,

        MergeFlowInsideMostPoint,

        MergeFlowOutsideMostPoint,

        PointExists,

        BenchedDaylight,

        IntellassemblyOrigin,

        InvokeSubassembly,

        /// <summary>
        /// Members from here on, including the documented ones, continue the count from the member
        /// above.
        /// </summary>
        MultiPipeWithBackfill,

        /// <summary>
        /// Complex link with Extrema determined by projection to slope
        /// </summary>
        ComplexLinkExtremaByProjectionToSlope,

        /// <summary>
        /// Tracks the surface (Passthrough)
        /// Benched Daylight
        /// </summary>
        FollowSurface,

        /// <summary>
        /// For use within a conditional or iterator
        /// ends a of conditional or looping if the items in cases are use this to ensure items in 
        /// cases are not drawn
        /// </summary>
        EndOfSurface,

        DeltaAngleDistance,
        
        /// <summary>
        /// The repeater members are numbered consecutively in declaration order.
        /// </summary>
        RepeaterMaxIterations,
        RepeatUntilConditionIsTrue,
        RepeatWhileConditionIsTrue,
        RepeatUntilOutOfTargets,
        DeflectionAngleDistance,
        SortMultiTargetAtPoint,

        XRecordGet,
        XRecordSet,
        IsLayoutMode,
        IsRightSide,
        IsLeftSide,

        /// <summary>
        /// Point, link and shape members keep consecutive values; their order is part of the
        /// numbering.
        /// </summary>
        UncreatePoint,
        UncreateLink,
        UncreateShape,
        
        LayoutDeltaElevationDeltaOffset,
        XRecordSetMultipleFromVariables,
        XRecordSetMultipleFromParameters,
        XRecordGetMultipleToVariables,
        XRecordGetMultipleToParameters,
        CombineStrings,
        /// <summary>
        /// This creates a variable and assigns the coordinates to that variable, hence it being a Geometry Component
        /// </summary>
        GetMarkedPointCoordinates,

        /// <summary>
        /// See ConditionalComparatorEnum for comparator choces
        /// returns True if Virtual Point .. <Comparator> .. Surface as Y
        /// will return False if no Virtual Point exists
        /// </summary>
        /// Uses Virtual Marked Points
        CompareVirtualPointToSurface,
        
        MultiTargetCount,

        ShapeFromValidLinks,

        ProjectLinkPointsToVertical,

        ShapeWithRefPoint,

        ShapeFromValidLinksWithRefPoint,

        SetAttachmentPoint,

        PointsInSameLocation,

        CombineMultipleStrings,

        IsLicensed,

        PostToCommandHistory,

        AbortIntellassembly,

        SkipIntellassemblyTargets,

        SkipToIntellassemblyTargetByCode,

        /// <summary>
        /// Used in the Conditional Component, allows for compound AND statements
        /// The and looks thourgh a list until a condition fails
        /// </summary>
        And,

        /// <summary>
        /// Used in the Conditional Component, allows for compound AND statements
        /// The 'or' look thourgh a list until a condition passes
        /// </summary>
        Or,

        /// <summary>
        /// Inverts (sets to opposite) the value of the conditional statement
        /// </summary>
        Not,

        Sum,

        ResetIntellassemblyTargetPointer,

        SlopeToSurface2,

        IntellassemblyTargetCount,

        Comment,

        IntellassemblyEvents,

        MinMax,

        WidthToSurface,

        GetSECriticalRegion,

        InterpolateValue,

        Custom,

        FilletCurve,

        NormalizeString,

        DeltaElevationByCatenaryCurve,

        InsertBlock,

        ConstrainedCurve,

        RandomNumber,

        RPNCalculator,

        SuperelevatedTrack,

        ContactRail,

        IsBoolValueTrue,

        TargetIsSpecified,

        ComplexCurve,

        StructuralLayer,

        IntellassemblyCurrentTargetGroup,

        PostDebugMessage,

        ModifyPoint,

        CompareValues,

        GetCachedValue,

        IntersectFilletCurve,

        SubbaseToSurface,

        ClearCachedOutputParameters,

        /// <summary>
        /// The fixed curb and dike profiles form one consecutive block of numbers; adding one
        /// inside the block shifts everything after it.
        /// </summary>
        Curb_CaltransTypeA1_6,
        Curb_CaltransTypeA1_8,
        Curb_CaltransTypeA2_6,
        Curb_CaltransTypeA2_8,
        Curb_CaltransTypeA3_6,
        Curb_CaltransTypeA3_8,
        Curb_CaltransTypeB1_4,
        Curb_CaltransTypeB1_6,
        Curb_CaltransTypeB2_4,
        Curb_CaltransTypeB2_6,
        Curb_CaltransTypeB3_4,
        Curb_CaltransTypeB3_6,
        Curb_CaltransTypeB4,
        Curb_CaltransTypeE,
        Curb_CaltransTypeH,
        Dike_CaltransTypeA,
        Dike_CaltransTypeC,
        Dike_CaltransTypeD,
        Dike_CaltransTypeE,
        Dike_CaltransTypeF,

        IsNaN,

        CalculateVirtualPointBySlopeToSurface,

        StructuralSubLayer,

        GetWorldCoordinates,

        /// <summary>
        /// Allows the user to override the null codes in the CRT export so that the
        /// 'virtual' points are created, which also allows them to have additional codes.
        /// </summary>
        OverrideNullCodes,

        IntersectLinks,

        SampledMultiLink,

        GetSubassemblyName,

        ComplexLinkFromMarkedPoints,

        ComplexLinkFromInvokedSubassemblyLinks,

        ResolveSuperOnTarget,

        ResolveSuperelevatedSlope,

        GetBaselineProperties,

        RepeatNTimes,

        GetRailCantInfo,

        CutFillShapesFromLinksAndSurface,


        RockShatter,

        StripSurfaceCriticalDepth,

        MultiPointLink,

        RestrictValueWithinLimits,

        CutFillShapesFromLinks,

        GenericShapesFromLinks,


        CantedTrack,

        StripSurfaceBetweenPoints,

        IsDebugModeEnabled,

        OffsetLinkParallel,

        GetCorridorProperties,

        SampleSlopeFromSurface,

        ApplySlopeTolerance,

        IsEqualTo,

        PostToLogFile,

        BuildString,

        GetShapeProperties,

        IsFirstStationOnCorridor,

        IsFirstStationOnRegion,

        IsOnFirstRegion,

        IsOnLastRegion,

        IsWithinBounds,

        LinkWithRefPoint,

        LogFileHasEntries,

        Replace,

        HideGeometry,

        GetDwgName,

        IntersectLineWithCircle,

        InsertMidpointOnLink,


        PointOnLink,

        ParsedComplexLink,

        LinkToText,

        /// <summary>
        /// New members belong after this one so existing values stay the same.
        /// </summary>
        MillAndOverlay,
    }

}
