/*
 * Shared string constants name geometry subcategories and property-grid categories, so every
 * caller uses one spelling. The string values are display text and often differ from the member
 * names. Some property categories deliberately share a value, so their items show up together
 * under one heading.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelviRen.GsaGeometry
{
	#region Subclass data

	/// <summary>
	/// Subcategory names for geometry. Compare against the constant, not the member name, because
	/// the text can differ: FlowControl is "Flow Control" and SubassemblyInvocation is "Subassembly
	/// Invocation", while RoundedSlope keeps no space.
	/// </summary>
	internal static class GeometrySubcategories
    {
        public const string Calculations = "Calculations";
        public const string FlowControl = "Flow Control";
        public const string Intellassembly = "Intellassembly";

        public const string Angle = "Angle";
        public const string Conditions = "Conditions";
        public const string Surface = "Surface";

        public const string Strings = "Strings";
        public const string Misc = "Misc";

        public const string Slope = "Slope";
        public const string RoundedSlope = "RoundedSlope";
        public const string SubassemblyInvocation = "Subassembly Invocation";
        public const string Pipes = "Pipes";

        public const string Messaging = "Messaging";
        public const string MarkedPoint = "Marked Point";

        public const string Straight = "Straight";
        public const string Intersections = "Intersections";
        public const string Curves = "Curves";

        public const string Interpolation = "Interpolation";
        public const string Shapes = "Shapes";

        public const string MultiTarget = "MultiTarget";
        public const string Structural = "Structural";
        public const string Rail = "Rail";

        public const string Target = "Target";
        public const string Curved = "Curved";

        public const string OffsetElevation = "OffsetElevation";
        public const string XRecord = "XRecord";

        public const string Origin = "Origin";
        public const string Complex = "Complex";

        public const string CalculatedShapes = "Calculated Shapes";

        public const string Daylight = "Daylight";
        public const string CalTrans = "CalTrans";
        public const string Layout = "Layout";
    }
    #endregion

    #region Property category data

    /// <summary>
    /// Category names for property-grid entries. Identity and Reference carry a leading underscore
    /// in their text, which any sort by string will take into account.
    /// </summary>
    internal static class PropertyCategories
    {
        public const string Identity = "_Identity";
        public const string Geometry = "Geometry";
        public const string Reference = "_References";
        public const string LayoutGeometry = "Layout Geometry";
        public const string OutputParameters = "Output Parameters";
        public const string TargetParameters = "Target Parameters";
        public const string Codes = "Codes";
        public const string Misc = "Misc";
        /// <summary>
        /// MarkedPointName has the same text as Misc, so marked-point names fall under the Misc
        /// category. Giving it its own text would split it off.
        /// </summary>
        public const string MarkedPointName = "Misc";
        public const string PostbackResultTargets = "Postback Result Targets";
        /// <summary>
        /// Operands, ValueSource, Operators, TestCases and Behavior all map to "Logical
        /// Properties", so they form a single category. Changing any one of them moves that group
        /// to a heading of its own.
        /// </summary>
        public const string Operands = "Logical Properties";
        public const string ValueSource = "Logical Properties";
        public const string Operators = "Logical Properties";
        public const string TestCases = "Logical Properties";
        public const string Behavior = "Logical Properties";
    }
    #endregion
}
