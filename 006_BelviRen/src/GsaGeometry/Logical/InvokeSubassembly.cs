using System;
using System.Linq;
using System.Text;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Strings;

using static BelviRen.GsaGeometry.GsaGeometryHelper;
namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Invokes a subassembly as a sibling to the currently running subassembly or as a child of the currently running subassembly.
    /// </summary>
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.InvokeSubassembly)]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    public class InvokeSubassembly : InvokeSubassemblyBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="InvokeSubassembly"/> class.
        /// </summary>
        public InvokeSubassembly()
        {
            PostbackVariableMappings = string.Empty;
           ApplyPostbacksInLayoutMode = "No";
        }

        /// <summary>
        /// Gets or sets a value indicating where there are one or more post back variable mappings to apply.
        /// </summary>
        /// <value>
        /// The post back variable mappings.
        /// </value>
        [Param("Postback Variable Mappings", ParamAttribute.ParamTypeEnum.MultiPostbackMapping, Category = "Logical Properties")]
        public string PostbackVariableMappings { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to perform postback variable mappings in layout mode.
        /// </summary>
        /// <value>
        /// The apply postbacks in layout mode.
        /// </value>
        [Param("Apply Postbacks In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyPostbacksInLayoutMode { get; set; }

        /// <summary>
        /// This method gives a geometry instance a chance to postback variables after the invoked subassembly has completed. This supports scenarios where the
        /// invoked subassembly conditionally sets a variable whose value needs to be conveyed back to the subassembly that invoked it.
        /// </summary>
        /// <param name="InvokedSaInternalParams">The invoked sa internal parameters.</param>
        /// <param name="SaRtUtils">The Runtime utilities give the geometry access to runtime values such as the road
        /// name, the selected alignment, surface names and so forth. When Corridor Modeler is calling a geometry during
        /// road design, it provides a literal set of runtime services specific to the geometry import being performed.
        /// This service block provides geometry APIs to actions such as getting a variable value -- which will actually
        /// obtain the value in the appropriate context for the running design operation, or writing a variable value, or
        /// getting a reference point, or getting an interpolated marked point.</param>
        protected override void HandlePostbackMappings(InternalParameters InvokedSaInternalParams, SubassemblyRuntimeUtilities SaRtUtils)
        {
            // Postbacks run when at least one mapping is given; in Layout mode only when
            // ApplyPostbacksInLayoutMode starts with "y" (any case).
            if ((SaRtUtils.GetCurrentMode()() != SaMode.Layout || ApplyPostbacksInLayoutMode.ToLower().StartsWith("y")) && PostbackVariableMappings.Trim() != string.Empty)
            {
                // Mappings take the form "src->tgt|src2->tgt2". Each entry copies a variable of
                // the invoked subassembly into a variable of the parent subassembly.
                var maps = PostbackVariableMappings.Split("|".ToCharArray());

                foreach (var map in maps)
                {
                    var parts = StringUtilities.Split(map, "->");

                    // Malformed entries are skipped silently. This covers an entry with no arrow,
                    // more than one arrow, or an empty name on either side.
                    if (parts.Count() == 2)
                    {
                        var srcVarName = parts[0].Trim();
                        var tgtVarName = parts[1].Trim();

                        if (srcVarName != string.Empty && tgtVarName != string.Empty)
                        {
                            var param = InvokedSaInternalParams.GetParameter(srcVarName);

                            // A source variable that the invoked subassembly does not define is
                            // ignored, and the target is left unchanged.
                            if (param != null)
                            {
                                var value = param.GetValue();

                                SaRtUtils.SetVariableValue()(tgtVarName, value, GetParentSubassembly());
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets the geometry type code for this instance.
        /// </summary>
        /// <returns>
        /// The geometry type code for this instance.
        /// </returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.InvokeSubassembly;
        }

        /// <summary>
        /// Gets the point label text.
        /// </summary>
        /// <param name="Id">The identifier.</param>
        /// <returns></returns>
        public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            var r = string.Empty;
            StringBuilder sb = null;

            if (Id == PointId)
            {
                sb = new StringBuilder();
                sb = sb.Append("(" + PointId + ")");
                sb = sb.Append(" InvokeSubassembly: " + SubassemblyName);

                r = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return r;
        }
    }
}
