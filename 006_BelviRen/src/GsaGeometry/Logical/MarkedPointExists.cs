using System;
using System.Linq;
using System.Collections.Generic;
using BelviRen.Enumerations;
using System.Windows;
using BelviRen.SaGeometryBase;
using BelviRen.Properties;
using SybeTraAppUtils.ErrorHandling;

using static BelviRen.GsaGeometry.GsaGeometryHelper;
namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Executes a section of the subassembly footprint only when a particular marked point exists at a specified
    /// station value.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometrySubcategory("Marked Point")]
    [GeometryTypeCode(GeometryTypeCodeEnum.MarkedPointExists)]
    public class MarkedPointExists : ConditionalBase, IRequiresSetDefaultValuesInEditor
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="MarkedPointExists"/> class.
        /// </summary>
        public MarkedPointExists()
        {
            MarkedPointName = string.Empty;
            LayoutHorizontalSeparation = "1.0";
            LayoutVerticalSeparation = "1.0";
        }

        /// <summary>
        /// Sets the default values.
        /// </summary>
        public void SetDefaultValues()
        {
            // The editor replaces the constructor's 1.0 separations with the configured defaults
            // when the item is created.
            LayoutHorizontalSeparation = Settings.Default.DefaultConditionalHorizontalSeparation.ToString();
            LayoutVerticalSeparation = Settings.Default.DefaultConditionalVerticalSeparation.ToString();
        }

        /// <summary>
        /// Gets or sets the name of the marked point.
        /// </summary>
        /// <value>
        /// The name of the marked point.
        /// </value>
        [Param("Marked Point Name", ParamAttribute.ParamTypeEnum.MarkedPointName, false, Category = "Misc")]
        public string MarkedPointName { get; set; }

        /// <summary>
        /// Gets the geometry type code for this instance.
        /// </summary>
        /// <returns>
        /// The geometry type code for this instance.
        /// </returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.MarkedPointExists;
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
            // The marked point name is resolved as a parameter value, so it can come from a
            // variable rather than being taken literally.
            var markedPointName = SaRtUtils.GetParamValue()(MarkedPointName, GetParentSubassembly(),
            SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());

            Point markedPoint = new Point();

            // Only the existence of the marked point at the current station decides the condition;
            // its coordinates are discarded.
            return SaRtUtils.GetMarkedPoint()(markedPointName,
                GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()(), out markedPoint);
        }

        /// <summary>
        /// Gets the name of the condition that the infrastructure displays in the user interface tree.
        /// </summary>
        /// <returns></returns>
        protected override string GetConditionName()
        {
            return string.Format("MPExists({0})?", MarkedPointName);
        }

        /// <summary>
        /// Finds the errors.
        /// </summary>
        /// <returns></returns>
        public override IEnumerable<string> FindErrors()
        {
            var baseErrors = base.FindErrors();

            List<string> errors = baseErrors == null ? new List<string>() : baseErrors.ToList();

            // A missing or blank marked point name is reported as an error, on top of any errors
            // from the base class.
            if (MarkedPointName == null || MarkedPointName.Trim() == string.Empty)
            {
                errors.Add(Resources.MarkedPointNameNotSpecified);
            }

            return errors;
        }
    }
}
