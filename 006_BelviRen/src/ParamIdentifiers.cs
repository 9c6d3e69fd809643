using System;
using System.Linq;

namespace BelviRen
{
    /// <summary>
    /// Contains an enumeration of all identifiers that are used in prefixing 
    /// a parameter in a GSA expression
    /// </summary>
    public class ParamIdentifiers
    {
        /// <summary>
        /// Used in GetRuntimeObject. When a GPI string is split with parameter values we need 
        /// to use this so that the string is not split in the middle of a parameter name
        /// </summary>
        public const string ParamStringDelimiter = "|";

        /// <summary>
        /// Used to escape reference identifiers that are not meant to be parsed out
        /// </summary>
        public const string RefEscapeSequence = "\\\\";
        
        #region Parameter Prefixes

        /// <summary>
        /// Used as a prefix when a parameter is an Internal Variable
        /// </summary>
        public const string InternalVariableIdentifier= @"\\UV";

        /// <summary>
        /// Used as a prefix when a parameter is an External Parameter
        /// </summary>
        public const string ExternalParameterIdentifier = @"\\XP";
        #endregion

        #region Target Parameter Identifiers

        /// <summary>
        /// Used as a point reference within a target parameter
        /// </summary>
        public const string PntRefIdentifier = @"\\PT(";

        /// <summary>
        /// Used within a target reference to denote an offset
        /// </summary>
        public const string PntOffsetIdentifier = ")" + @".OFFSET";

        /// <summary>
        /// Used within a target reference to denote an elevation
        /// </summary>
        public const string PntElevationIdentifier = ")" + @".ELEVATION"; // always keep this string in sync with MulitTarget.cs's ELEVATION, removing \\ at the start

        /// <summary>
        /// Takes a string list of codes, and unions their positions designated as point targets                                                                               
        /// </summary>
        public const string CodesIdentifier = ")" + @".CODES";

        /// <summary>
        /// Used as a opening modifier to target indicating that subsequent parameters not separated by a "|" are
        /// modifiers
        /// </summary>
        public const string ModifierStart = @"\\MOD[";
        /// <summary>
        /// Used as a closing modifier to target indicating that subsequent parameters not separated by a "|" are
        /// modifiers
        /// </summary>
        public const string ModifierEnd = @"]";
        #endregion

        #region Offset Target Parameter Identifiers
        /// <summary>
        /// Used within a target reference to denote an elevation when specifying a target for the start elevation of an offset parameter
        /// </summary>
        public const string ElevFromOffsetTargetIdentifier = @"::Z";
        /// <summary>
        /// Used within a target reference to denote a station when specifying a target for the start station of an offset parameter
        /// </summary>
        public const string StartStationFromOffsetTargetIdentifier = @"::START";
        /// <summary>
        /// Used within a target reference to denote a station when specifying a target for the end station of an offset parameter
        /// </summary>
        public const string EndStationFromOffsetTargetIdentifier = @"::END";
        /// <summary>
        /// Used within a target reference to denote a name when specifying a target for the name of an offset parameter
        /// </summary>
        public const string NameFromOffsetTargetIdentifier = @"::NAME";
        /// <summary>
        /// Used within a target reference to denote a layer when specifying a target for the layer name of an offset parameter
        /// </summary>
        public const string LayerNameFromOffsetTargetIdentifier = @"::LAYER";
        /// <summary>
        /// Used within a target reference to denote a description when specifying a target for the name of an offset parameter
        /// </summary>
        public const string DescFromOffsetTargetIdentifier = @"::DESC";
        /// <summary>
        /// Used within a target reference to denote a design elevation style when specifying a target for the name of an offset parameter
        /// </summary>
        public const string StyleNameFromOffsetTargetIdentifier = @"::STYLE";

        #endregion

        #region Baseline Point / Link Target / Special Target Parameter Identifiers

        /// <summary>
        /// Used as a special target reference
        /// </summary>
        public const string SpecialTarget = @"\\ST(";

        /// <summary>
        /// Used as a link reference within a target parameter
        /// </summary>
        public const string LinkRefIdentifier = @"\\LI(";

        /// <summary>
        /// Used with a point or link target to obtain the slope value
        /// </summary>
        public const string SlopeIdentifier = ")" + @".SLOPE";

        /// <summary>
        /// Used as a station value at the current cross-section station
        /// </summary>
        public const string CurrentStationIdentifier = @"\\BASELINE.STATION";

        /// <summary>
        /// Used as a radius value at the current cross-section
        /// </summary>
        public const string CurrentCurveRadiusIdentifier = @"\\BASELINE.RADIUS";
        #endregion

        #region Requires support from SimpleLib::Alignment

        /// <summary>
        /// Current Date
        /// </summary>
        public const string CurrentDateIdentifier = @"\\CURRENT_DATE";

        /// <summary>
        /// Station Equation
        /// </summary>
        public const string SELiteralIdentifier = @"\SE";
        #endregion

        #region Current Alignment Knowledge Identifiers

        /// <summary>
        /// The current time (as formatted in the "en" CultureInfo and in the local timezone)
        /// </summary>
        public const string CurrentTimeIdentifier = @"\\CURRENT_TIME";

        /// <summary>
        /// The name of this computer: System.Environment.MachineName
        /// From: http://msdn.microsoft.com/en-us/library/system.environment.machinename.aspx
        /// </summary>
        public const string ComputerNameIdentifier = @"\\COMPUTER_NAME";

        /// <summary>
        /// The network domain name associated with the current user.
        /// </summary>
        public const string DomainIdentifier = @"\\DOMAIN";

        /// <summary>
        /// The current client username
        /// </summary>
        public const string CurrentUserIdentifier = @"\\CURRENT_USER";

        /// <summary>
        /// Current Cross Slope grade
        /// </summary>
        public const string CurrentGradeIdentifier = @"\\BASELINE.GRADE";

        /// <summary>
        /// Current Baseline Azimuth
        /// </summary>
        public const string CurrentAzimuthIdentifier = @"\\BASELINE.AZIMUTH";

        /// <summary>
        /// Current region start station
        /// </summary>
        public const string CurrentRegionStartStationIdentifier = @"\\REGION.START_STATION";

        /// <summary>
        /// Current region end station
        /// </summary>
        public const string CurrentRegionEndStationIdentifier = @"\\REGION.END_STATION";

        /// <summary>
        /// Current region length
        /// </summary>
        public const string CurrentRegionLengthIdentifier = @"\\REGION.LENGTH";

        /// <summary>
        /// Current region distance from start point
        /// </summary>
        public const string CurrentRegionDistanceFromStartIdentifier = @"\\REGION.DIST_FROM_START";

        /// <summary>
        /// Current baseline start station
        /// </summary>
        public const string CurrentBaselineStartStationIdentifier = @"\\BASELINE.START_STATION";

        /// <summary>
        /// Current baseline end station
        /// </summary>
        public const string CurrentBaselineEndStationIdentifier = @"\\BASELINE.END_STATION";

        /// <summary>
        /// Current baseline length
        /// </summary>
        public const string CurrentBaselineLengthIdentifier = @"\\BASELINE.LENGTH";

        /// <summary>
        /// Current baseline distance from start point
        /// </summary>
        public const string CurrentBaselineDistanceFromStartIdentifier = @"\\BASELINE.DIST_FROM_START";

        /// <summary>
        /// Current baseline instantaneous change in azimuth
        /// </summary>
        public const string CurrentAlignmentInstantaneousDeltaAzimuth = @"\\BASELINE.DELTA_AZ";

        /// <summary>
        /// Used as a function to denote that slope should be calculated on-the-fly from two (and
        /// only two) points specified within
        /// </summary>
        public const string SlopeFromPointsIdentifier = @"\\SLOPE(";
        #endregion

        #region Modifiers

        /// <summary>
        /// Used as a modifier to get the opposite of this value
        /// </summary>
        public const string OppositeModifier = @"-";

        /// <summary>
        /// Used as a function that returns the absolute value of its child value
        /// </summary>
        public const string AbsoluteValueModifier = @"ABS()";

        /// <summary>
        /// Used as a function that returns the reciprocal of its child value
        /// </summary>
        public const string ReciprocalModifier = @"1/X";

        /// <summary>
        /// Used as a function that returns the negative reciprocal of its child value
        /// </summary>
        public const string NegativeReciprocalModifier = "-" + ReciprocalModifier;

        /// <summary>
        /// Used as a function that returns the integral part of its child value
        /// </summary>
        public const string IntegralPartModifier = @"INT()";

        /// <summary>
        /// Used as a function that returns the fractional part of its child value
        /// </summary>
        public const string FractionalPartModifier = @"FRACT()";

        /// <summary>
        /// Used as a function that returns the square root of its child value
        /// </summary>
        public const string SquareRootModifier = @"SQRT()";

        /// <summary>
        /// Used as a modifier that multiplies its child value by itself
        /// </summary>
        public const string SquaredModifier = @"X^2";

        /// <summary>
        /// Used as a modifier that raises its child value by an exponent
        /// </summary>
        public const string ExponentModifier = @"X^";

        /// <summary>
        /// Used as a function that adds an amount to its child if its child 
        /// is greater than zero, and subtracts an amount to its child if it
        /// is less than zero. Amount to add
        /// is specified as the following value within this node's parentheses,
        /// separated by commas.
        /// </summary>
        public const string BumpModifier = @"BUMP(";

        /// <summary>
        /// Used as a function that returns the sine of its child value
        /// </summary>
        public const string SinModifier = @"SIN()";

        /// <summary>
        /// Used as a function that returns the cosine of its child value
        /// </summary>
        public const string CosModifier = @"COS()";

        /// <summary>
        /// Used as a function that returns the tangent of its child value
        /// </summary>
        public const string TanModifier = @"TAN()";

        /// <summary>
        /// Used as a function that returns the arcsine of its child value
        /// </summary>
        public const string AsinModifier = @"ASIN()";

        /// <summary>
        /// Used as a function that returns the arcosine of its child value
        /// </summary>
        public const string AcosModifier = @"ACOS()";

        /// <summary>
        /// Used as a function that returns the arctangent of its child value
        /// </summary>
        public const string AtanModifier = @"ATAN()";

        /// <summary>
        /// Used as a function that returns the arctangent of its child value using two signs of its arguments to determine the quadrant
        /// </summary>
        public const string Atan2Modifier = @"ATAN2()";

        /// <summary>
        /// Used as a function that returns the rounded value of its child value
        /// </summary>
        public const string RoundModifier = @"RND(";

        /// <summary>
        /// Used as a function that returns a string representation of a number.
        /// </summary>
        public const string FormatModifier = @"FMT(";


        /// <summary>
        /// Used as a modifier that gives the negative absolute value of this value.
        /// </summary>
        public const string NegativeAbsoluteValueModifier = @"-ABS()";

        /// <summary>
        /// Used as a modifier that multiplies this value by -1 or 1, depending upon the alignment units.
        /// </summary>
        public const string SideModifier = @"*SIDE()";

        /// <summary>
        /// Used as a modifier to indicate the nth intersection
        /// </summary>
        public const string nthIntersectionModifier = @"*nTH(";

        /// <summary>
        /// Used as a modifier to add Origin.OffsetXY to Target.OffsetXY
        /// </summary>
        public const string AddOriginOffsetModifier = @"+ORIGIN.OFFSET";

        /// <summary>
        /// Used as a modifier to subtract Origin.OffsetXY From Target.OffsetXY
        /// </summary>
        public const string SubtractOriginOffsetModifier = @"-ORIGIN.OFFSET";

        /// <summary>
        /// Used as a modifier to add Origin.Elevation to Target.Elevation
        /// </summary>
        public const string AddOriginElevationModifier = @"+ORIGIN.ELEVATION";

        /// <summary>
        /// Used as a modifier to subtract Origin.Elevation From Target.Elevation. Origin
        /// is the Offset XY / elevation of the parent offset left / right alignment.
        /// </summary>
        public const string SubtractOriginElevationModifier = @"-ORIGIN.ELEVATION";

        #endregion

        #region Current Index Identifiers

        /// <summary>
        /// Identifies the current y-index in a two dimesional array of LinkTargets
        /// </summary>
        public const string CurrentIndexIdentifier = "n";

        /// <summary>
        /// Identifies that the current parameter value is to be obtained by referencing the nth
        /// parameter in a list of order
        /// </summary>
        public const string nthPointOffsetIdentifier = @"\\PT(n).OFFSET";

        /// <summary>
        /// Identifies that the current parameter value is to be obtained by referencing the nth
        /// parameter in a list of order
        /// </summary>
        public const string nthPointElevationIdentifier = @"\\PT(n).ELEVATION";
        #endregion

        #region User-defined functions

        /// <summary>
        /// Calculate the current side (-1 or 1) depending upon the Alignment's Offset units
        /// </summary>
        public const string CurrentSideIdentifier = @"\\SIDE()";
        #endregion

        #region IAssemblyTarget Parameter Identifiers

        /// <summary>
        /// Indicates that the target is obtained from the interface assembly's current offset across the cross-section
        /// </summary>
        public const string IAssyTargetIdentifier = @"\\IASSYTARGET";


        // We have to append one of the following onto the ending of the .FNAME parameter to refer to one of the resulting values

        /// <summary>
        /// Used as an opening bracket
        /// </summary>
        public const string IAssyTargetOpenBracket = @"[";
        
        /// <summary>
        /// Used to provide the target's elevation
        /// </summary>
        public const string IAssyTargetElevationIdentifier = @"].ELEVATION()";
        
        /// <summary>
        /// Used to provide the target's offset
        /// </summary>
        public const string IAssyTargetOffsetIdentifier = @"].OFFSET()";

        /// <summary>
        /// Used to provide the target's width
        /// </summary>
        public const string IAssyTargetWidthIdentifier = @"].WIDTH()";

        /// <summary>
        /// Used to provide a string vaue of a xRecord attribute
        /// </summary>
        public const string IAssyTargetXRecordIdentifier = @"].XATTRIB_KEY(";

        /// <summary>
        /// Used to provide the target's code
        /// </summary>
        public const string IAssyTargetCodeIdentifier = @"].CODE()";

        /// <summary>
        /// Used to provide the target's layer name
        /// </summary>
        public const string IAssyTargetLayerIdentifier = @"].LAYER()";

        /// <summary>
        /// Used to provide the target's Type
        /// </summary>
        public const string IAssyTargetTypeIdentifier = @"].GET_TYPE()";

        /// <summary>
        /// Used to provide the target's Style Name
        /// </summary>
        public const string IAssyTargetStyleNameIdentifier = @"].STYLE_NAME()";

        /// <summary>
        /// Used as a closing parenthesis
        /// </summary>
        public const string IAssyTargetCloseParen = @")";

        // We have to prepend one of the following onto the beginning of the .FNAME parameter to indicate how to re-mark the target before trying to get its value

        /// <summary>
        /// Used when the Layout Mode target's locus positions are to be used (as opposed to target's design position)
        /// </summary>
        public const string IAssyTargetLayoutModeValueIdentifier = @"<LMV=";

        /// <summary>
        /// Close bracket for &lt;LMV
        /// </summary>
        public const string IAssyTargetCloseLayoutModeValueBracket = @">";

        // We have to append on of the following to the ending of the .FNAME parameter to indicate how to search for the target vertex

        /// <summary>
        /// Used to indicate that the interface assembly should look forward (+X) to find the next code starting from the current X-offset
        /// from Datum
        /// </summary>
        public const string IAssyLookForwardToCode = @"~>";
        /// <summary>
        /// Used to indicate that the interface assembly should look backward (-X) to find the next code starting from the current X-offset
        /// from Datum
        /// </summary>
        public const string IAssyLookBackToCode = @"~<";
        /// <summary>
        /// Used to indicate that the interface assembly should look for the target at the current offset from Datum
        /// </summary>
        public const string IAssyLookAtCurrentOffsetForCode = @"~";
        /// <summary>
        /// Used to indicate that the assembly should look for the next target beyond the outside of a pair of targets which have the same offset
        /// </summary>
        public const string IAssyLookAtNextTargetWithDifferentOffset = @"!>";

        /// <summary>
        /// Used to indicate that the assembly should look for the previous target beyond the outside of a pair of targets which have the same offset
        /// </summary>
        public const string IAssyLookAtPreviousTargetWithDifferentOffset = @"!<";
        
        /// <summary>
        /// The code can contain a wildcard that will match any character
        /// </summary>
        public const string IAssyCodeWildcard = @"*";
        /// <summary>
        /// The delimiter used to separate search parameters
        /// </summary>
        public const string IAssyLookAtXAttribDelimiter = @"|";
        /// <summary>
        /// The new way to express searching through XAttributes for a name
        /// </summary>
        public const string IAssyLookAtXAttribIdentifier = @"^";


        /// <summary>
        /// Used when an IAssyTarget parameter is to be evaluated by checking whether it is null
        /// (or, not.. that it has a target at all)
        /// </summary>
        public const string IAssyTargetIsNullIdentifier = @"].IS_NULL()";
        #endregion

        #region Reverse Polish Notation
        /// <summary>
        /// Identifies that the value of this parameter should be calculated as a Reverse Polish Notation Equation
        /// Format: \\RPN:expression
        /// </summary>
        public const string RPNReferenceIdentifier = @"\\RPN:";

        /// <summary>
        /// The delimiter used to separate the terms of a Reverse Polish Notation Equation
        /// Format: \\RPN:expression
        /// </summary>
        public const string RPNReferenceDelimiter = @"||";
        #endregion

        #region NullCodeIdentifier

        /// <summary>
        /// Used to indicate that "" should be passed to an Interface Assembly rather than the evaluated value.
        /// </summary>
        public const string NullCodeIdentifier = @"\\NULLCODE";
        #endregion

    }
}
