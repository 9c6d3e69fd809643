using System;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;

using static BelviRen.GsaGeometry.GsaGeometryHelper;
namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Executes a section of the subassembly footprint only when it is to be constructed on the right side.
    /// </summary>
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.IsRightSide)]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    public class IsRightSide : ConditionalBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="IsRightSide"/> class.
        /// </summary>
        public IsRightSide()
        {
            ApplyInLayoutMode = "No";
        }

        /// <summary>
        /// Checks the condition in layout mode.
        /// </summary>
        /// <returns></returns>
        protected override bool CheckConditionInLayoutMode()
        {
            // The side check runs in layout mode only when ApplyInLayoutMode starts with "y" (any
            // case). The default is "No".
            return ApplyInLayoutMode.ToLower().StartsWith("y");
        }

        /// <summary>
        /// Gets or sets a value indicating whether to apply in layout mode.
        /// </summary>
        /// <value>
        /// The apply in layout mode.
        /// </value>
        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        /// <summary>
        /// This method is called to determine whether to call the acted-upon portion of the subassembly footprint.
        /// If the method returns true then the infrastructure will call the acted-upon portion of the footprint. If
        /// the method returns false then the infrastructure will skip the acted-upon portion of the subassembly footprint --
        /// at least until the next point in the tree of geometry instances where the infrastructure can again call
        /// this method.
        /// </summary>
        /// <param name="Mode">The mode in which the Corridor Modeling Engine is running. There are two modes
        /// during road design: Design and Layout. The subassembly footprint is normally sorted to run in layout mode first.</param>
        /// <param name="SaRtUtils">The Runtime utilities give the geometry access to runtime values such as the road
        /// name, the selected alignment, surface names and so forth. When Corridor Modeler is calling a geometry during
        /// road design, it provides a literal set of runtime services specific to the geometry within the subassembly
        /// footprint that is being run.
        /// This service block provides geometry APIs to actions such as getting a variable value -- which will actually
        /// obtain the value in the appropriate context for the running design operation, or writing a variable value, or
        /// getting a reference point, or getting a side value.</param>
        /// <returns></returns>
        protected override bool EvaluateCondition(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils)
        {
            // A positive side value means right-side construction; a side of zero counts as
            // neither left nor right.
            return SaRtUtils.GetSide()() > 0.0;
        }

        /// <summary>
        /// Gets the geometry type code for this instance.
        /// </summary>
        /// <returns>
        /// The geometry type code for this instance.
        /// </returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IsRightSide;
        }

        /// <summary>
        /// Gets the name of the condition that the infrastructure displays in the user interface tree.
        /// </summary>
        /// <returns></returns>
        protected override string GetConditionName()
        {
            return string.Format("IsRightSide?");
        }
    }
}
