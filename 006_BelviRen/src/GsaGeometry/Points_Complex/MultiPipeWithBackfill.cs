/*
 * Declares the pipe-bundle geometry and its parameters. The attributes register it under its
 * geometry type code in the Pipes subcategory. Every setting is a string property tagged with
 * Param, so the editor can group it by category and GetGeometry can resolve it at run time. The
 * constructor seeds defaults, SetDefaultValues replaces the segment count from application
 * settings, and the overrides rename PointId, hide PointCodes and report that links cannot be
 * added.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.MultiPipeWithBackfill)]
    [GeometrySubcategory("Pipes")]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    public partial class MultiPipeWithBackfill:PointGeometryBase,IRequiresSetDefaultValuesInEditor 
    {
        #region Constructors

        /// <summary>
        /// All Ids start as "-1", which parses as an integer, so GetGeometry's int.Parse succeeds
        /// before real Ids are assigned.
        /// </summary>
        public MultiPipeWithBackfill()
        {
            // GetGeometry reads only the leading letter of these flags, so "Yes" switches a
            // feature on and "No" switches it off.
            AddBackfill = "Yes";
            AddInsulation = "Yes";
            BackfillLeftPointCodes = string.Empty;
            BackfillLeftPointId = "-1";
            BackfillLinkCodes = string.Empty;
            BackfillLinkId = "-1";
            BackfillRightPointCodes = string.Empty;
            BackfillRightPointId = "-1";
            // A nonzero default slope means the sloped transition is used whenever a second crown
            // exists and simple backfill is "No".
            BackfillTransitionSlope = "1.0";
            GeotextileLinkCodes = string.Empty;
            HighPointCodes = string.Empty;
            HighPointId = "-1";
            InsulationLeftPointCodes = string.Empty;
            InsulationLeftPointId = "-1";
            InsulationLinkCodes = string.Empty;
            InsulationLinkId = "-1";
            InsulationRightPointCodes = string.Empty;
            InsulationRightPointId = "-1";
            // A thickness of "0" disables insulation in GetGeometry even while AddInsulation is
            // "Yes".
            InsulationThickness = "0.1";
            LayoutDeltaElevation = "0.0";
            LayoutDeltaOffset = "0.0";
            // These layout defaults place the display pipes as worked through in GetGeometry's
            // layout branch.
            LayoutHeight = "1.0";
            LayoutPipeRadius = "0.2";
            LayoutWidth = "2.0";
            LeftPointCodes = string.Empty;
            LeftPointId = "-1";
            LowElevationOut = string.Empty;
            LowLeftOffsetOut = string.Empty;
            LowRightOffsetOut = string.Empty;
            PipeLinkCodes = string.Empty;
            // Cover is added above the crown or crowns to set the backfill elevation.
            PipeMinCover = "0.35";
            // A threshold of zero gives shape codes to every non-circular pipe.
            PipesMinDiameterThreshold = "0.0";
            PipesShapeCodes = string.Empty;
            PipesTarget = string.Empty;
            RightPointCodes = string.Empty;
            RightPointId = "-1";
            UseSimpleBackfill = "No";
            ApplyGeotextileToBackfill = "No";
            ApplyGeotextileToInsulation = "No";
            // In layout mode 16 segments give ring steps of pi/16. The editor can replace this
            // through SetDefaultValues.
            NumSegs = "16";
        }

        #endregion Constructors

        #region IRequiresSetDefaultValuesInEditor Members

        public void SetDefaultValues()
        {
            // Only the segment count is overwritten, taken from the application's tessellation
            // division setting.
            NumSegs = BelviRen.Properties.Settings.Default.CurveLinkTessNumDivisions.ToString();
        }

        #endregion

        #region Properties

        #region Logical Properties

        /// <summary>
        /// Declared as an integer literal, but GetGeometry parses it with ParseDouble.
        /// </summary>
        [Param("Number of Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral,false,Category="Logical Properties")]
        public string NumSegs { get; set; }

        [Param("Add Backfill", ParamAttribute.ParamTypeEnum.BoolYesNo,Category="Logical Properties")]
        public string AddBackfill { get; set; }

        [Param("Add Insulation", ParamAttribute.ParamTypeEnum.BoolYesNo,Category="Logical Properties")]
        public string AddInsulation { get; set; }

        /// <summary>
        /// Compared with each pipe's width to decide whether that pipe's shape gets the shape
        /// codes.
        /// </summary>
        [Param("Pipes Min Diameter Threshold", ParamAttribute.ParamTypeEnum.Distance, Category = "Logical Properties")]
        public string PipesMinDiameterThreshold { get; set; }

        /// <summary>
        /// "Yes" forces flat backfill at the highest crown plus cover, whatever the slope.
        /// </summary>
        [Param("Use Simple Backfill", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string UseSimpleBackfill { get; set; }

        [Param("Apply Geotextile To Backfill", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyGeotextileToBackfill { get; set; }

        [Param("Apply Geotextile To Insulation", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyGeotextileToInsulation { get; set; }

        #endregion Logical Properties

        #region _Identity

        /// <summary>
        /// These Ids are rewritten by the numbering and offset methods and must stay numeric for
        /// GetGeometry.
        /// </summary>
        [Param("High Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string HighPointId { get; set; }

        [Param("Left Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LeftPointId { get; set; }

        [Param("Right Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string RightPointId { get; set; }

        [Param("Backfill Left Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string BackfillLeftPointId { get; set; }

        [Param("Backfill Right Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string BackfillRightPointId { get; set; }

        [Param("Insulation Left Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string InsulationLeftPointId { get; set; }

        [Param("Insulation Right Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string InsulationRightPointId { get; set; }

        [Param("Backfill Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string BackfillLinkId { get; set; }

        [Param("Insulation Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string InsulationLinkId { get; set; }

        #endregion _Identity

        #region Codes

        [Param("Right Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string RightPointCodes { get; set; }

        [Param("Left Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LeftPointCodes { get; set; }

        [Param("High Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string HighPointCodes { get; set; }

        [Param("Backfill Right Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string BackfillRightPointCodes { get; set; }

        [Param("Backfill Left Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string BackfillLeftPointCodes { get; set; }

        [Param("Insulation Right Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string InsulationRightPointCodes { get; set; }

        [Param("Insulation Left Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string InsulationLeftPointCodes { get; set; }

        /// <summary>
        /// Appended to the backfill or insulation link codes when the matching apply-geotextile
        /// flag is on.
        /// </summary>
        [Param("Geotextile Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string GeotextileLinkCodes { get; set; }

        /// <summary>
        /// Given to the layout pipe rings and to both halves of each pipe outline.
        /// </summary>
        [Param("Pipe Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string PipeLinkCodes { get; set; }

        [Param("Insulation Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string InsulationLinkCodes { get; set; }

        [Param("Backfill Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string BackfillLinkCodes { get; set; }

        [Param("Pipes Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string PipesShapeCodes { get; set; }

        #endregion Codes

        #region Layout Geometry

        /// <summary>
        /// Layout width is scaled by CL, so it mirrors with the side.
        /// </summary>
        [Param("Layout Width", ParamAttribute.ParamTypeEnum.LayoutDistance, Category = "Layout Geometry")]
        public string LayoutWidth { get; set; }

        [Param("Layout Height", ParamAttribute.ParamTypeEnum.LayoutDistance, Category = "Layout Geometry")]
        public string LayoutHeight { get; set; }

        [Param("Layout Pipe Radius", ParamAttribute.ParamTypeEnum.LayoutDistance, Category = "Layout Geometry")]
        public string LayoutPipeRadius { get; set; }

        /// <summary>
        /// Scaled by CL in GetGeometry; the elevation delta below is not scaled.
        /// </summary>
        [Param("Layout Delta Offset to Centroid", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [Param("Layout Delta Elevation to Centroid", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }

        #endregion Layout Geometry

        #region Geometry

        [Param("Insulation Thickness", ParamAttribute.ParamTypeEnum.Distance, Category = "Geometry")]
        public string InsulationThickness { get; set; }

        [Param("Pipe Min Cover", ParamAttribute.ParamTypeEnum.Distance, Category = "Geometry")]
        public string PipeMinCover { get; set; }

        /// <summary>
        /// Only its magnitude is used, and its sign is set from which crown is higher. Zero selects
        /// flat backfill.
        /// </summary>
        [Param("Backfill Transition Slope", ParamAttribute.ParamTypeEnum.Slope, Category = "Geometry")]
        public string BackfillTransitionSlope { get; set; }

        #endregion Geometry

        #region Postback Result Targets

        [Param("Low Elevation", ParamAttribute.ParamTypeEnum.HeightOut, Category = "Postback Result Targets")]
        public string LowElevationOut { get; set; }

        [Param("Low Left Offset", ParamAttribute.ParamTypeEnum.WidthOut, Category = "Postback Result Targets")]
        public string LowLeftOffsetOut { get; set; }

        [Param("Low Right Offset", ParamAttribute.ParamTypeEnum.WidthOut, Category = "Postback Result Targets")]
        public string LowRightOffsetOut { get; set; }

        #endregion Postback Result Targets

        #region Target Parameters

        /// <summary>
        /// GetGeometry requires the XP marker in this path and queries it with "[index]" appended.
        /// FindErrors reports it when it is blank.
        /// </summary>
        [Param("Pipes (multi)Target", ParamAttribute.ParamTypeEnum.PipeOffsetTarget, false, true, Category="Target Parameters")]
        public string PipesTarget { get; set; }
  
        #endregion Target Parameters

        #endregion Properties

        #region Overrides

        /// <summary>
        /// Only PointId is renamed, to "Low Point Id", and the method returns true only in that
        /// case.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = string.Empty;
            if (propertyName == "PointId")
            {
                NewDisplayName = "Low Point Id";
            }

            return NewDisplayName != string.Empty;
        }

        /// <summary>
        /// PointCodes is hidden from the editor, but GetGeometry still reads it for the low point.
        /// </summary>
        public override IEnumerable<string> GetHiddenPropertyNames()
        {
            return new string[] { "PointCodes" };
        }

        public override bool AllowAddLink()
        {
            return false;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.MultiPipeWithBackfill;
        }

        /// <summary>
        /// Returning true lets GetGeometry in the Features part supply this geometry's points,
        /// links and shapes.
        /// </summary>
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        #endregion Overrides
    }
}
