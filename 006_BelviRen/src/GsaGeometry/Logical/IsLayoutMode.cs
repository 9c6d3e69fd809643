using System;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;

using static BelviRen.GsaGeometry.GsaGeometryHelper;
namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Executes a section of the subassembly footprint only when it is running within SaS Layout mode.
    /// </summary>
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.IsLayoutMode)]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    public class IsLayoutMode : ConditionalBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="IsLayoutMode"/> class.
        /// </summary>
        public IsLayoutMode()
        {
        }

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
            // The condition is true only in layout mode, so the guarded part of the footprint is
            // skipped in design mode.
            return Mode == SaMode.Layout;
        }

        /// <summary>
        /// Gets the geometry type code for this instance.
        /// </summary>
        /// <returns>
        /// The geometry type code for this instance.
        /// </returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IsLayoutMode;
        }

        /// <summary>
        /// Gets the name of the condition that the infrastructure displays in the user interface tree.
        /// </summary>
        /// <returns></returns>
        protected override string GetConditionName()
        {
            return string.Format("IsLayoutMode?");
        }

        /// <summary>
        /// Checks the condition in layout mode.
        /// </summary>
        /// <returns></returns>
        protected override bool CheckConditionInLayoutMode()
        {
            // Returning true makes the condition be evaluated in layout mode as well; otherwise
            // this check could never pass.
            return true;
        }
    }
}
