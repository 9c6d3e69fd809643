/*
 * Appends a message to a named log file when a subassembly is evaluated, and also supplies the
 * element's geometry. Outside GSA geometry mode, each parameter is resolved against the parent
 * subassembly at the reference point and side through the SaRtUtils delegate accessors. The entry
 * is skipped when the message or filename resolves to blank, or when first-line-only posting is on
 * and the file already holds entries. Geometry always comes from the base flow class, and its
 * virtual points are then given a messaging point type.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.PostToLogFile)]
    [GeometrySubcategory("Messaging")]
    public class PostToLogFile : SingleVirtualPointFlowBase
    {
        public PostToLogFile()
        {
            // With these empty defaults nothing is posted until both Message and Filename are set,
            // because of the blank check below.
            Message = string.Empty;
            Filename = string.Empty;
            PostOnlyIfFirstLine = "No";
            PostOnlyOnceAtCurrentStation = "No";
        }

        // Overridden methods

        /// @brief Gets geometry elements (points, links, shapes) that define the subassembly.
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Only the logging is mode-dependent; the base geometry call below runs in every mode.
            if (Mode != SaMode.SaModeGsaGeometry)
            {
                bool RefPointOK = false;
                SaRtUtils.GetRefPoint()(this.RefPoint, out RefPointOK);
                // If the reference point cannot be resolved, posting is skipped and only geometry
                // is produced.
                if (RefPointOK)
                {
                    Subassembly ParentSa = GetParentSubassembly();
                    bool DoPostAtFirstLineVal = SaRtUtils.ParseBool()(SaRtUtils.GetParamValue()(PostOnlyIfFirstLine, ParentSa, SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()()), null);
                    string LogFileName = SaRtUtils.GetParamValue()(this.Filename, ParentSa, SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());

                    // For example, with PostOnlyIfFirstLine true and a file that already has
                    // entries, posting stops here; with it false, the file's contents are never
                    // checked.
                    if (!DoPostAtFirstLineVal || !BelviRen.SaUtils.LogFileUtilities.ContainsEntries(LogFileName))
                    {
                        bool AppendGidToId = SaRtUtils.ParseBool()(SaRtUtils.GetParamValue()(PostOnlyOnceAtCurrentStation, ParentSa,
                          SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()()), null);
                        // With subassembly name "A", current station 100 and GeometryId 7, the
                        // suffix is "A_100_7"; when the option is off it is empty and goes to the
                        // entry that way.
                        string StationKeySuffix = AppendGidToId
                            ? string.Format("{0}_{1}_{2}", SaRtUtils.GetSubassemblyName()(), SaRtUtils.GetCurrentStation()(), this.GeometryId)
                            : string.Empty;
                        string MessageVal = SaRtUtils.GetParamValue()(this.Message, ParentSa, SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());

                        // Whitespace-only values count as blank, so no entry is appended for them.
                        if (!string.IsNullOrWhiteSpace(MessageVal) && !string.IsNullOrWhiteSpace(LogFileName))
                        {
                            BelviRen.SaUtils.LogFileUtilities.Append(LogFileName, new BelviRen.SaUtils.LogFileEntry(MessageVal, ParentSa, StationKeySuffix));
                        }
                    }
                }
            }

            // The out parameters come from the base class, so Points may be null or empty; the
            // guard handles both.
            bool retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (ISaPointBase Pt in Points)
                {
                    // Only virtual points are retyped; any other points keep the type the base
                    // class gave them.
                    if (Pt.IsVirtual)
                    {
                        Pt.PointType = PointTypeEnum.Flow_PostWarningMessage;
                    }
                }
            }
            return retVal;
        }


        /// @brief Indicates whether the subassembly supports the GetGeometry method.
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // This label is fixed and does not change with the message text.
            return "PostToLogFile";
          }

        public override bool UseGetLabelText()
        {
            return true;
        }

        // Overridables

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.PostToLogFile;
        }

        // Parameters.

        [Param("Post Only If First Line", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string PostOnlyIfFirstLine { get; set; }
        [Param("Post Only Once At Current Station", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string PostOnlyOnceAtCurrentStation { get; set; }
        [Param("Message", ParamAttribute.ParamTypeEnum.MessageText, Category = "Misc")]
        public string Message { get; set; }
        [Param("Filename", ParamAttribute.ParamTypeEnum.GenericString, Category = "Misc")]
        public string Filename { get; set; }
    }
}
