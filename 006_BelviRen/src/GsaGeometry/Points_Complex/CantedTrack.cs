/*
 * Builds the cross-section of a canted rail track on a sleeper: nine points, the four links around
 * the sleeper and one sleeper shape, all placed relative to a reference point. GetGeometry reads
 * each string parameter through the runtime utilities and works out a slope. At runtime the slope
 * comes from the rail cant data, otherwise from DefaultSlope, and otherwise it is zero. It then
 * pins the lower rail at the reference elevation, tilts the other rail, rail heights and sleeper
 * along that slope, and builds the sleeper outline from the corner points. The remaining members
 * produce label text and assign or renumber the point, link and shape ids, using the same id order
 * that GetMyPointIds and GetMyLinkIds report.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows;

using SybeTraAppUtils.Conversion;
using BelviRen.SybeTraC3DM;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>
    /// A point geometry that outputs a canted rail and sleeper section. Its id properties must hold
    /// integer strings before GetGeometry runs, because it parses them with Int32.Parse and throws
    /// on any that is null or not a number.
    /// </summary>
    [Serializable]
    [GeometrySubcategory("Rail")]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.CantedTrack)]
    [GeometrySubcategory("Structural")]
    public class CantedTrack : PointGeometryBase, IHasAutoConnectOutputs
    {
        /// <summary>
        /// Sets the default dimensions: track width 1.5, rail height 0.1, sleeper widths of 1.0 on
        /// each side of the track centre, sleeper depth 0.5, slope 0.0 and rotation about the top
        /// of rail. All code lists start empty so that Trim() in the label methods never meets
        /// null. The id properties are not set here and stay null until SetMyPointIds, SetMyLinkIds
        /// and SetMyShapeIds fill them.
        /// </summary>
        public CantedTrack()
        {
            ActualSlopeTargetVariable = String.Empty;
            BottomOfSleeperLinkCodes = String.Empty;
            DefaultSlope = "0.0";
            LeftBottomOfRailPointCodes = String.Empty;
            LeftBottomOfSleeperPointCodes = String.Empty;
            LeftTopOfRailPointCodes = String.Empty;
            LeftTopOfSleeperPointCodes = String.Empty;
            PointCodes = String.Empty;
            RailHeight = "0.1";
            RightBottomOfRailPointCodes = String.Empty;
            RightBottomOfSleeperPointCodes = String.Empty;
            RightTopOfRailPointCodes = String.Empty;
            RightTopOfSleeperPointCodes = String.Empty;
            RotateAboutTopOfRail = "Yes";
            SleeperDepth = "0.5";
            SleeperShapeCodes = String.Empty;
            SleeperWidthLeft = "1.0";
            SleeperWidthRight = "1.0";
            TopOfSleeperLinkCodes = String.Empty;
            TrackWidth = "1.5";
            LeftSideOfSleeperLinkCodes = String.Empty;
            RightSideOfSleeperLinkCodes = String.Empty;
        }

        /// <summary>
        /// Point ids are stored as strings so the property grid can edit them. GetGeometry parses
        /// each one with Int32.Parse, and the Offset methods parse them with Int32.TryParse.
        /// </summary>
        [Param("Right Top Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string RightTopOfRailPointId { get; set; }

        [Param("Left Top Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LeftTopOfRailPointId { get; set; }

        [Param("Right Bottom Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string RightBottomOfRailPointId { get; set; }

        [Param("Left Bottom Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LeftBottomOfRailPointId { get; set; }

        /// <summary>
        /// Code lists are resolved through GetParamValue on each GetGeometry run, and through
        /// GetParamValueGseLayout when a label is built. An empty or blank list gives a label with
        /// no " Codes:" part.
        /// </summary>
        [Param("Right Top Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string RightTopOfRailPointCodes { get; set; }

        [Param("Left Top Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LeftTopOfRailPointCodes { get; set; }

        [Param("Right Bottom Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string RightBottomOfRailPointCodes { get; set; }

        [Param("Left Bottom Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LeftBottomOfRailPointCodes { get; set; }

        [Param("Right Top Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string RightTopOfSleeperPointId { get; set; }

        [Param("Left Top Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LeftTopOfSleeperPointId { get; set; }

        [Param("Right Bottom Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string RightBottomOfSleeperPointId { get; set; }

        [Param("Left Bottom Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LeftBottomOfSleeperPointId { get; set; }

        [Param("Right Top Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string RightTopOfSleeperPointCodes { get; set; }

        [Param("Left Top Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LeftTopOfSleeperPointCodes { get; set; }

        [Param("Right Bottom Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string RightBottomOfSleeperPointCodes { get; set; }

        [Param("Left Bottom Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LeftBottomOfSleeperPointCodes { get; set; }

        /// <summary>
        /// Distance between the two rail points of each pair, measured along the sloped line, not
        /// horizontally. GetGeometry uses its absolute value, so -1.5 acts like 1.5.
        /// </summary>
        [Param("Track Width", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string TrackWidth { get; set; }

        /// <summary>
        /// Measured along the normal to the slope, from bottom of rail to top of rail. GetGeometry
        /// uses its absolute value.
        /// </summary>
        [Param("Rail Height", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string RailHeight { get; set; }

        /// <summary>
        /// Measured from the track centre to the left sleeper end along the slope, not from the
        /// rail. With a 1.5 track and a width of 1.0, the sleeper sticks out 0.25 past the left
        /// bottom-of-rail point.
        /// </summary>
        [Param("Sleeper Width Left", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string SleeperWidthLeft { get; set; }

        [Param("Sleeper Width Right", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string SleeperWidthRight { get; set; }

        /// <summary>
        /// Thickness of the sleeper, measured along the normal to the slope below its top corners.
        /// GetGeometry uses its absolute value.
        /// </summary>
        [Param("Sleeper Depth", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string SleeperDepth { get; set; }

        /// <summary>
        /// Fallback rise over run, used whenever runtime cant data gives no slope. If it does not
        /// parse, the slope becomes 0.
        /// </summary>
        [Param("Default Slope", ParamAttribute.ParamTypeEnum.Slope, Category = "Geometry")]
        public string DefaultSlope { get; set; }

        /// <summary>
        /// Name of a variable that receives the slope finally used; blank or whitespace skips the
        /// write.
        /// </summary>
        [Param("Actual Slope Target Variable", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ActualSlopeTargetVariable { get; set; }

        /// <summary>
        /// Read case-insensitively: any value starting with "Y" pins the top of the lower rail at
        /// the reference elevation, and anything else pins its bottom.
        /// </summary>
        [Param("Rotate About Top of Rail", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string RotateAboutTopOfRail { get; set; }

        /// <summary>
        /// Link ids are parsed as integers in GetGeometry. The four links run top, right side,
        /// bottom, left side, which is the order SetMyLinkIds numbers them and the order the
        /// sleeper shape receives them.
        /// </summary>
        [Param("Bottom of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string BottomOfSleeperLinkId { get; set; }

        [Param("Top of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string TopOfSleeperLinkId { get; set; }

        [Param("Right Side of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string RightSideOfSleeperLinkId { get; set; }

        [Param("Left Side of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LeftSideOfSleeperLinkId { get; set; }

        [Param("Top of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string TopOfSleeperLinkCodes { get; set; }

        [Param("Bottom of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string BottomOfSleeperLinkCodes { get; set; }

        [Param("Left Side of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LeftSideOfSleeperLinkCodes { get; set; }

        [Param("Right Side of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string RightSideOfSleeperLinkCodes { get; set; }

        /// <summary>
        /// The one shape id, parsed with Int32.Parse in GetGeometry and renumbered by
        /// OffsetShapeIds and SetMyShapeIds.
        /// </summary>
        [Param("Sleeper Shape Id", ParamAttribute.ParamTypeEnum.ShapeId, true, Category = "_Identity")]
        public string SleeperShapeId { get; set; }

        [Param("Sleeper Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string SleeperShapeCodes { get; set; }
        
        /// <summary>
        /// Relabels the inherited PointId and PointCodes, because that point is placed at the
        /// average of the four sleeper corners. It returns true only when one of those two names
        /// matched and a new name was set.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = String.Empty;
            if (propertyName == "PointId")
            {
                NewDisplayName = "Sleeper Centroid Point Id";
            } // End If
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "Sleeper Centroid Point Codes";
            } // End Else If
            return NewDisplayName != String.Empty;
        } // End Function GetPropertyDisplayNameOverride

        /// <summary>
        /// Always true for this geometry.
        /// </summary>
        public override bool ExcludeOutputParams()
        {
            return true;
        } // End Function ExcludeOutputParams

        /// <summary>
        /// Returns false, so no links can be added beyond the four that GetGeometry builds around
        /// the sleeper.
        /// </summary>
        public override bool AllowAddLink()
        {
            return false;
        } // End Function AllowAddLink

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.CantedTrack;
        } // End Function GetMyGeometryTypeCode

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Resolves the reference point and curve side and parses every id. It then creates the
        /// nine points at the reference location and, when the reference exists, fills in codes,
        /// slope, rail and sleeper coordinates, four links and one shape. When the reference does
        /// not exist, all points sit on the reference point, Links is an empty list and Shapes is
        /// null. The method always returns true, but a malformed id throws before any output is
        /// assigned.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool Exists;
            // Exists decides the whole later path: every point copies it, and the full calculation
            // runs only when it is true.
            ISaPointBase RefPointBase = SaRtUtils.GetRefPoint()(RefPoint, out Exists);
            // CurveSide multiplies offsets and slopes below so that "left" and "right" follow the
            // direction of travel. The traces in these comments take it as 1 or -1.
            double CurveSide = SaRtUtils.GetSide()();

            List<ISaPointBase> RetVal_Points = new List<ISaPointBase>();
            List<ISaLinkBase> RetVal_Links = new List<ISaLinkBase>();
            List<ISaShapeBase> RetVal_Shapes = null;

            // Each parse throws if its id string is null or not an integer, so one bad id stops
            // the whole geometry before any point is returned.
            int RtVar_PointId = Int32.Parse(PointId);
            int RtVar_LeftBottomOfRailPointId = Int32.Parse(LeftBottomOfRailPointId);
            int RtVar_LeftBottomOfSleeperPointId = Int32.Parse(LeftBottomOfSleeperPointId);
            int RtVar_LeftTopOfRailPointId = Int32.Parse(LeftTopOfRailPointId);
            int RtVar_LeftTopOfSleeperPointId = Int32.Parse(LeftTopOfSleeperPointId);
            int RtVar_RightBottomOfRailPointId = Int32.Parse(RightBottomOfRailPointId);
            int RtVar_RightBottomOfSleeperPointId = Int32.Parse(RightBottomOfSleeperPointId);
            int RtVar_RightTopOfRailPointId = Int32.Parse(RightTopOfRailPointId);
            int RtVar_RightTopOfSleeperPointId = Int32.Parse(RightTopOfSleeperPointId);

            // The parsed reference id is passed to every GetParamValue call, so expressions can be
            // evaluated relative to that point.
            int RtVar_RefPointId = Int32.Parse(RefPoint);

            int RtVar_BottomOfSleeperLinkId = Int32.Parse(BottomOfSleeperLinkId);
            int RtVar_LeftSideOfSleeperLinkId = Int32.Parse(LeftSideOfSleeperLinkId);
            int RtVar_RightSideOfSleeperLinkId = Int32.Parse(RightSideOfSleeperLinkId);
            int RtVar_TopOfSleeperLinkId = Int32.Parse(TopOfSleeperLinkId);

            int RtVar_SleeperShapeId = Int32.Parse(SleeperShapeId);

            // First Create Placeholder SaPointBase Objects And Set Background Information
            SaPointBase PointBase_PointId = new SaPointBase(); PointBase_PointId.Id = RtVar_PointId; RetVal_Points.Add(PointBase_PointId);
            // The order points are added here (centroid, left side, then right side) differs from
            // the order GetMyPointIds reports. Callers must match points by Id, not by position.
            SaPointBase PointBase_LeftBottomOfRailPointId = new SaPointBase(); PointBase_LeftBottomOfRailPointId.Id = RtVar_LeftBottomOfRailPointId; RetVal_Points.Add(PointBase_LeftBottomOfRailPointId);
            SaPointBase PointBase_LeftTopOfRailPointId = new SaPointBase(); PointBase_LeftTopOfRailPointId.Id = RtVar_LeftTopOfRailPointId; RetVal_Points.Add(PointBase_LeftTopOfRailPointId);
            SaPointBase PointBase_LeftBottomOfSleeperPointId = new SaPointBase(); PointBase_LeftBottomOfSleeperPointId.Id = RtVar_LeftBottomOfSleeperPointId; RetVal_Points.Add(PointBase_LeftBottomOfSleeperPointId);
            SaPointBase PointBase_LeftTopOfSleeperPointId = new SaPointBase(); PointBase_LeftTopOfSleeperPointId.Id = RtVar_LeftTopOfSleeperPointId; RetVal_Points.Add(PointBase_LeftTopOfSleeperPointId);
            SaPointBase PointBase_RightBottomOfRailPointId = new SaPointBase(); PointBase_RightBottomOfRailPointId.Id = RtVar_RightBottomOfRailPointId; RetVal_Points.Add(PointBase_RightBottomOfRailPointId);
            SaPointBase PointBase_RightTopOfRailPointId = new SaPointBase(); PointBase_RightTopOfRailPointId.Id = RtVar_RightTopOfRailPointId; RetVal_Points.Add(PointBase_RightTopOfRailPointId);
            SaPointBase PointBase_RightBottomOfSleeperPointId = new SaPointBase(); PointBase_RightBottomOfSleeperPointId.Id = RtVar_RightBottomOfSleeperPointId; RetVal_Points.Add(PointBase_RightBottomOfSleeperPointId);
            SaPointBase PointBase_RightTopOfSleeperPointId = new SaPointBase(); PointBase_RightTopOfSleeperPointId.Id = RtVar_RightTopOfSleeperPointId; RetVal_Points.Add(PointBase_RightTopOfSleeperPointId);

            // Every point first gets the geometry id, owner, existence flag and the reference
            // location. Points the calculation never moves, and all points when Exists is false,
            // therefore sit on the reference point.
            foreach (SaPointBase sPoint in RetVal_Points)
            {
                sPoint.GeometryId = GeometryId;
                sPoint.SetGeom(this);
                sPoint.Exists = Exists;
                sPoint.FromPoint(RefPointBase.ToPoint());
            } // End Foreach sPoint



            // Everything inside this block needs a real reference point. Without one, no links or
            // shape are produced.
            if (Exists)
            {
                // Now Get The "Code" Background Information
                string RtVar_PointCodes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                // Each code list is resolved as an expression in the context of the parent
                // subassembly, the reference point and the curve side, rather than copied as raw
                // text.
                string RtVar_LeftBottomOfRailPointCodes = SaRtUtils.GetParamValue()(LeftBottomOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_LeftBottomOfSleeperPointCodes = SaRtUtils.GetParamValue()(LeftBottomOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_LeftTopOfRailPointCodes = SaRtUtils.GetParamValue()(LeftTopOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_LeftTopOfSleeperPointCodes = SaRtUtils.GetParamValue()(LeftTopOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_RightBottomOfRailPointCodes = SaRtUtils.GetParamValue()(RightBottomOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_RightBottomOfSleeperPointCodes = SaRtUtils.GetParamValue()(RightBottomOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_RightTopOfRailPointCodes = SaRtUtils.GetParamValue()(RightTopOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_RightTopOfSleeperPointCodes = SaRtUtils.GetParamValue()(RightTopOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);

                string RtVar_BottomOfSleeperLinkCodes = SaRtUtils.GetParamValue()(BottomOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_LeftSideOfSleeperLinkCodes = SaRtUtils.GetParamValue()(LeftSideOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_RightSideOfSleeperLinkCodes = SaRtUtils.GetParamValue()(RightSideOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);
                string RtVar_TopOfSleeperLinkCodes = SaRtUtils.GetParamValue()(TopOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);

                string RtVar_SleeperShapeCodes = SaRtUtils.GetParamValue()(SleeperShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide);

                // Codes are attached only when the reference exists. Otherwise the placeholders
                // keep whatever codes SaPointBase starts with.
                PointBase_PointId.Codes = RtVar_PointCodes;
                PointBase_LeftBottomOfRailPointId.Codes = RtVar_LeftBottomOfRailPointCodes;
                PointBase_LeftBottomOfSleeperPointId.Codes = RtVar_LeftBottomOfSleeperPointCodes;
                PointBase_LeftTopOfRailPointId.Codes = RtVar_LeftTopOfRailPointCodes;
                PointBase_LeftTopOfSleeperPointId.Codes = RtVar_LeftTopOfSleeperPointCodes;
                PointBase_RightBottomOfRailPointId.Codes = RtVar_RightBottomOfRailPointCodes;
                PointBase_RightBottomOfSleeperPointId.Codes = RtVar_RightBottomOfSleeperPointCodes;
                PointBase_RightTopOfRailPointId.Codes = RtVar_RightTopOfRailPointCodes;
                PointBase_RightTopOfSleeperPointId.Codes = RtVar_RightTopOfSleeperPointCodes;

                // Get roll-over behavior settings.
                bool RtVar_RotateAboutTopOfRail = SaRtUtils.GetParamValue()(RotateAboutTopOfRail, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide).ToUpper().StartsWith("Y");

                // Rail Height
                double RtVar_RailHeight = 0.0;
                // The return of TryParseDouble is ignored here, so a value that fails to parse
                // leaves whatever the call writes to the out variable.
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(RailHeight, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide), out RtVar_RailHeight);
                // Taking the absolute value means the sign of RailHeight never flips the rail.
                // Direction comes only from the slope normal below.
                RtVar_RailHeight = Math.Abs(RtVar_RailHeight);

                // Sleeper Depth
                double RtVar_SleeperDepth = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SleeperDepth, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide), out RtVar_SleeperDepth);
                RtVar_SleeperDepth = Math.Abs(RtVar_SleeperDepth);

                // Sleeper Width (Left)
                // Because this offset is measured in the direction of travel, it is multiplied by the 
                // curve side, so that it always refers to the left side, with respect to travel.
                double RtVar_SleeperWidthLeft = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SleeperWidthLeft, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide), out RtVar_SleeperWidthLeft);
                // For example, with width 1.0 the stored value is -1.0 when CurveSide is 1 and 1.0
                // when it is -1. The two signs cancel again in SleeperTopWidthLeft below.
                RtVar_SleeperWidthLeft = CurveSide * -1.0 * Math.Abs(RtVar_SleeperWidthLeft);

                // Sleeper Width (Right)
                // Because this offset is measured in the direction of travel, it is multiplied by the 
                // curve side, so that it always refers to the right side, with respect to travel.
                double RtVar_SleeperWidthRight = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SleeperWidthRight, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide), out RtVar_SleeperWidthRight);
                // This gets the opposite sign from the left width, so with CurveSide 1 the right
                // width stays +1.0.
                RtVar_SleeperWidthRight = CurveSide * Math.Abs(RtVar_SleeperWidthRight);

                // Track Width
                double RtVar_TrackWidth = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(TrackWidth, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide), out RtVar_TrackWidth);
                // The unsigned width is used for lengths along SlopeSegment.
                // RtVar_CalculatedTrackWidth below adds the side sign for horizontal offsets.
                RtVar_TrackWidth = Math.Abs(RtVar_TrackWidth);

                // Get Parameter Values - Slope Angle In Degrees

                double RtVar_SlopeAngleDegrees = double.NaN;
                // Stays false unless the runtime cant data yields a usable slope. Only then is
                // DefaultSlope skipped.
                bool DataObtainedFromRunTime = false;
                // Cant data is used only in runtime mode. In any other mode the slope comes from
                // DefaultSlope.
                if (Exists && (Mode == SaMode.Runtime))
                {
                    BelviRen.SybeTraC3DM.RailCANTData RailCantData = SaRtUtils.GetRailCantData()();
                    if (RailCantData != null)
                    {
                        // Slope is the rise over run between the rails. For example, right 0.075,
                        // left 0.0 and width 1.5 give 0.05. A zero track width in the cant data
                        // gives NaN, which leaves DataObtainedFromRunTime false.
                        double Slope = ((RailCantData.TrackWidth == 0.0) ? double.NaN : (RailCantData.RightRailElevationDifference - RailCantData.LeftRailElevationDifference)/RailCantData.TrackWidth);
                        if (!double.IsNaN(Slope))
                        {
                            // Despite its name, this value is a rise-over-run ratio carrying the
                            // side sign. With slope 0.05 and CurveSide -1 it becomes -0.05.
                            RtVar_SlopeAngleDegrees = CurveSide * Slope;
                            DataObtainedFromRunTime = true;
                        } // End If (Slope Was Calculated)
                    } // End If (Rail Cant Data Exits To Utilize)
                } // End If (Runtime)

                if (!DataObtainedFromRunTime)
                {
                    double RtVar_DefaultSlope = 0.0;
                    // If DefaultSlope does not parse, the slope stays NaN and is then set to 0
                    // below.
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(DefaultSlope, GetParentSubassembly(), SaRtUtils.GetPoint(), RtVar_RefPointId, CurveSide), out RtVar_DefaultSlope))
                    {
                        RtVar_SlopeAngleDegrees = CurveSide * RtVar_DefaultSlope;
                    } // End If (Able To Get Actual Slope Angle Information)
                } // End If (Not Able To Get Actual Slope Angle From Cant Utility)

                // This guarantees a finite slope for the vector math, so a level track is built
                // when no slope source works.
                if (Double.IsNaN(RtVar_SlopeAngleDegrees))
                {
                    RtVar_SlopeAngleDegrees = 0.0;
                } // End If (RtVar_SlopeAngleDegrees Is Still NaN)

                if (ActualSlopeTargetVariable.Trim() != String.Empty)
                {
                    // Multiplying by CurveSide again removes the side sign when CurveSide is 1 or
                    // -1. The variable therefore gets the unsigned cant slope, for example 0.05 in
                    // the trace above.
                    SaRtUtils.SetVariableValue()(ActualSlopeTargetVariable, (CurveSide * RtVar_SlopeAngleDegrees), GetParentSubassembly());
                }

                // Set Link Codes
                SaLinkBase LinkBase_TopOfSleeperLinkId = new SaLinkBase();
                // The top link runs from the left top corner of the sleeper to the right top
                // corner. Its endpoints are the same point objects whose coordinates are set
                // further down.
                LinkBase_TopOfSleeperLinkId.Id = RtVar_TopOfSleeperLinkId;
                LinkBase_TopOfSleeperLinkId.Codes = RtVar_TopOfSleeperLinkCodes;
                LinkBase_TopOfSleeperLinkId.GeometryId = GeometryId;
                LinkBase_TopOfSleeperLinkId.P0 = PointBase_LeftTopOfSleeperPointId;
                LinkBase_TopOfSleeperLinkId.P1 = PointBase_RightTopOfSleeperPointId;
                LinkBase_TopOfSleeperLinkId.Exists = Exists;
                RetVal_Links.Add(LinkBase_TopOfSleeperLinkId);

                // The right side runs from top to bottom, continuing the loop that starts with the
                // top link.
                SaLinkBase LinkBase_RightSideOfSleeperLinkId = new SaLinkBase();
                LinkBase_RightSideOfSleeperLinkId.Id = RtVar_RightSideOfSleeperLinkId;
                LinkBase_RightSideOfSleeperLinkId.Codes = RtVar_RightSideOfSleeperLinkCodes;
                LinkBase_RightSideOfSleeperLinkId.GeometryId = GeometryId;
                LinkBase_RightSideOfSleeperLinkId.P0 = PointBase_RightTopOfSleeperPointId;
                LinkBase_RightSideOfSleeperLinkId.P1 = PointBase_RightBottomOfSleeperPointId;
                LinkBase_RightSideOfSleeperLinkId.Exists = Exists;
                RetVal_Links.Add(LinkBase_RightSideOfSleeperLinkId);

                // The bottom runs from right to left, which closes toward the left side and keeps
                // the four links in one direction around the sleeper.
                SaLinkBase LinkBase_BottomOfSleeperLinkId = new SaLinkBase();
                LinkBase_BottomOfSleeperLinkId.Id = RtVar_BottomOfSleeperLinkId;
                LinkBase_BottomOfSleeperLinkId.Codes = RtVar_BottomOfSleeperLinkCodes;
                LinkBase_BottomOfSleeperLinkId.GeometryId = GeometryId;
                LinkBase_BottomOfSleeperLinkId.P0 = PointBase_RightBottomOfSleeperPointId;
                LinkBase_BottomOfSleeperLinkId.P1 = PointBase_LeftBottomOfSleeperPointId;
                LinkBase_BottomOfSleeperLinkId.Exists = Exists;
                RetVal_Links.Add(LinkBase_BottomOfSleeperLinkId);

                // The left side runs from bottom to top and returns to the start of the top link,
                // closing the outline.
                SaLinkBase LinkBase_LeftSideOfSleeperLinkId = new SaLinkBase();
                LinkBase_LeftSideOfSleeperLinkId.Id = RtVar_LeftSideOfSleeperLinkId;
                LinkBase_LeftSideOfSleeperLinkId.Codes = RtVar_LeftSideOfSleeperLinkCodes;
                LinkBase_LeftSideOfSleeperLinkId.GeometryId = GeometryId;
                LinkBase_LeftSideOfSleeperLinkId.P0 = PointBase_LeftBottomOfSleeperPointId;
                LinkBase_LeftSideOfSleeperLinkId.P1 = PointBase_LeftTopOfSleeperPointId;
                LinkBase_LeftSideOfSleeperLinkId.Exists = Exists;
                RetVal_Links.Add(LinkBase_LeftSideOfSleeperLinkId);

                // The reference elevation is where the lower rail is pinned, at its top or its
                // bottom depending on RotateAboutTopOfRail.
                double RailBaseY = RefPointBase.Elevation;

                // Calculate Unit Vector For Slope Line, Normal And Parallel To Slope Line
                Vector SlopeSegment = new Vector(CurveSide, CurveSide * RtVar_SlopeAngleDegrees);
                // SlopeSegment is a unit vector along the canted rail line. With CurveSide 1 and
                // slope 0.05 it is (1, 0.05) scaled to about (0.99875, 0.0499). Its X points
                // toward increasing offset when CurveSide is 1 and toward decreasing offset when
                // it is -1.
                SlopeSegment.Normalize();
                // This rotates SlopeSegment by 90 degrees and multiplies by CurveSide, so its Y
                // component is positive for CurveSide 1 or -1. For slope 0.05 it is about
                // (-0.0499, 0.99875); for slope 0 it is (0, 1).
                Vector ParallelSleeper = CurveSide * new Vector(-SlopeSegment.Y, SlopeSegment.X);
                ParallelSleeper.Normalize();
                // Uses the unit normal before the next line rescales it. This is the vector from a
                // top sleeper corner to its bottom corner, for example (0, -0.5) on level track.
                Vector UpSlope = -RtVar_SleeperDepth * ParallelSleeper;
                // From here on ParallelSleeper is the full rail-height step, for example (0, 0.1),
                // going from bottom of rail to top of rail.
                ParallelSleeper = ParallelSleeper * RtVar_RailHeight;
                // This signed half-width places the pinned rail on the correct side of the
                // reference offset. For example, 1.5 gives ±0.75.
                double RtVar_CalculatedTrackWidth = CurveSide * RtVar_TrackWidth;

                // Y Coordinate (Top Of Rail, Left And Right)
                if (RtVar_RotateAboutTopOfRail)
                {
                    // This is true when the side-corrected slope rises from left to right, so the
                    // left rail is lower and is pinned. On zero slope the else branch pins the
                    // right rail.
                    if (RtVar_SlopeAngleDegrees*CurveSide > 0)
                    {
                        PointBase_LeftTopOfRailPointId.Offset = RefPointBase.Offset - RtVar_CalculatedTrackWidth/2.0;
                        PointBase_LeftTopOfRailPointId.Elevation = RailBaseY;
                        // The raised rail sits one track width along the slope, so its horizontal
                        // distance shrinks slightly. With width 1.5 and slope 0.05 it is 1.498
                        // across and 0.075 higher.
                        PointBase_RightTopOfRailPointId.FromPoint(PointBase_LeftTopOfRailPointId.ToPoint() + (RtVar_TrackWidth*SlopeSegment));
                    } // End If (Positive Elevation Change)
                    else
                    {
                        PointBase_RightTopOfRailPointId.Offset = RefPointBase.Offset + RtVar_CalculatedTrackWidth/2.0;
                        PointBase_RightTopOfRailPointId.Elevation = RailBaseY;
                        // Stepping back along SlopeSegment from the pinned right rail lifts the
                        // left rail when the slope is negative. On level track it lands exactly
                        // 1.5 to the left.
                        PointBase_LeftTopOfRailPointId.FromPoint(PointBase_RightTopOfRailPointId.ToPoint() - (RtVar_TrackWidth*SlopeSegment));
                    } // End Else (Negative Elevation Change)

                    // The bottoms of both rails hang one rail height below their tops, along the
                    // tilted normal, so the rails lean with the cant.
                    PointBase_LeftBottomOfRailPointId.FromPoint(PointBase_LeftTopOfRailPointId.ToPoint() - ParallelSleeper);
                    PointBase_RightBottomOfRailPointId.FromPoint(PointBase_RightTopOfRailPointId.ToPoint() - ParallelSleeper);
                } // End If (Rotate About Top Of Rail)
                else
                {
                    // The same choice as in the top-of-rail branch, but here the bottom of the
                    // lower rail is pinned, so the tops sit one rail height above the reference.
                    if (RtVar_SlopeAngleDegrees*CurveSide > 0)
                    {
                        PointBase_LeftBottomOfRailPointId.Offset = RefPointBase.Offset - RtVar_CalculatedTrackWidth/2.0;
                        PointBase_LeftBottomOfRailPointId.Elevation = RailBaseY;
                        // Mirrors the top-of-rail case, placing the bottom of the other rail one
                        // track width along the slope.
                        PointBase_RightBottomOfRailPointId.FromPoint(PointBase_LeftBottomOfRailPointId.ToPoint() + (RtVar_TrackWidth*SlopeSegment));
                    }
                    else
                    {
                        PointBase_RightBottomOfRailPointId.Offset = RefPointBase.Offset + RtVar_CalculatedTrackWidth/2.0;
                        PointBase_RightBottomOfRailPointId.Elevation = RailBaseY;
                        PointBase_LeftBottomOfRailPointId.FromPoint(PointBase_RightBottomOfRailPointId.ToPoint() - (RtVar_TrackWidth*SlopeSegment));
                    }

                    // The tops are derived after the bottoms because only the bottoms were
                    // positioned in this branch.
                    PointBase_LeftTopOfRailPointId.FromPoint(PointBase_LeftBottomOfRailPointId.ToPoint() + ParallelSleeper);
                    PointBase_RightTopOfRailPointId.FromPoint(PointBase_RightBottomOfRailPointId.ToPoint() + ParallelSleeper);
                } // End Else (Rotate About Bottom Of Rail)

                // X Coordinate (Sleeper Ends, Left And Right
                double SleeperTopWidthRight = RtVar_SleeperWidthRight - RtVar_CalculatedTrackWidth/2.0;
                // When CurveSide is 1 or -1, both end distances reduce to CurveSide times (sleeper
                // width minus half the track width). With the defaults this is CurveSide × 0.25.
                double SleeperTopWidthLeft = -RtVar_SleeperWidthLeft - RtVar_CalculatedTrackWidth/2.0;

                // Multiplying by CurveSide again cancels the sign, so the right top corner sits
                // (width right − track/2) along the slope from the right bottom-of-rail point.
                // With the defaults that is 0.25, and the sleeper top spans 2.0 in total.
                PointBase_RightTopOfSleeperPointId.FromPoint(PointBase_RightBottomOfRailPointId.ToPoint() + CurveSide*SleeperTopWidthRight*SlopeSegment);
                // The subtraction sends the left corner the other way along the slope by (width
                // left − track/2). A sleeper width smaller than half the track pulls that corner
                // inward, past the rail.
                PointBase_LeftTopOfSleeperPointId.FromPoint(PointBase_LeftBottomOfRailPointId.ToPoint() - CurveSide*SleeperTopWidthLeft*SlopeSegment);

                // The bottom corners are offset from the top corners by SleeperDepth along the
                // negative normal, keeping the sleeper a rectangle tilted with the cant.
                PointBase_RightBottomOfSleeperPointId.FromPoint(PointBase_RightTopOfSleeperPointId.ToPoint() + UpSlope);
                PointBase_LeftBottomOfSleeperPointId.FromPoint(PointBase_LeftTopOfSleeperPointId.ToPoint() + UpSlope);

                // The centroid point is the plain average of the four sleeper corners. For a
                // rectangle this is its centre, lying half the sleeper depth below the middle of
                // the top face.
                PointBase_PointId.Offset = (PointBase_LeftTopOfSleeperPointId.Offset + PointBase_LeftBottomOfSleeperPointId.Offset + PointBase_RightTopOfSleeperPointId.Offset + PointBase_RightBottomOfSleeperPointId.Offset)/4.0;
                PointBase_PointId.Elevation = (PointBase_LeftTopOfSleeperPointId.Elevation + PointBase_LeftBottomOfSleeperPointId.Elevation + PointBase_RightTopOfSleeperPointId.Elevation + PointBase_RightBottomOfSleeperPointId.Elevation)/4.0;

                SaShapeBase ShapeBase_SleeperShapeId = new SaShapeBase();
                ShapeBase_SleeperShapeId.Id = RtVar_SleeperShapeId;
                ShapeBase_SleeperShapeId.Codes = RtVar_SleeperShapeCodes;
                ShapeBase_SleeperShapeId.GeometryId = GeometryId;
                // The shape takes the four links in loop order: top, right side, bottom, left
                // side.
                ShapeBase_SleeperShapeId.SetSaLinks(new List<ISaLinkBase>(new ISaLinkBase[4] {LinkBase_TopOfSleeperLinkId, LinkBase_RightSideOfSleeperLinkId, LinkBase_BottomOfSleeperLinkId, LinkBase_LeftSideOfSleeperLinkId}));
                // A shape list exists only on this path, so callers see Shapes as null whenever
                // the reference point does not exist.
                RetVal_Shapes = new List<ISaShapeBase>();
                RetVal_Shapes.Add(ShapeBase_SleeperShapeId);
            } // End If Point Exists And Should Be Calculated
            else
            {
                // Repeats the placement from the first loop so that every point ends up on the
                // reference location when no geometry is calculated.
                foreach (SaPointBase sPoint in RetVal_Points)
                {
                    sPoint.FromPoint(RefPointBase.ToPoint());
                } // End Foreach sPoint
            }

            // Assign Results To Base Interface
            Points = RetVal_Points;
            Links = RetVal_Links;
            Shapes = RetVal_Shapes;

            // Reaching here always returns true. Failure shows up only as an exception from the id
            // parsing above.
            return true;
        } // End Function GetGeometry

        /// <summary>
        /// Adds no checks of its own. It returns the base class errors in a new list, or an empty
        /// list when the base returns null or nothing.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> Errors = new List<string>();

            IEnumerable<string> RetErrors = base.FindErrors();
            if (RetErrors != null)
            {
                if (RetErrors.Count() > 0)
                {
                    Errors.AddRange(RetErrors);
                } // End If (Errors Returned)
            } // End If (Something Returned)

            return Errors;
        } // End Function FindErrors

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Builds "[id]" plus " Codes: ..." for one of the four sleeper links. Codes are resolved
        /// in layout form with no point and side 1.0. An id matching none of the links returns an
        /// empty string, and if two link ids are equal the first branch wins.
        /// </summary>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string RetVal = string.Empty;

            if (Id == BottomOfSleeperLinkId)
            {
                StringBuilder sb = new StringBuilder();
                // Append returns the same builder, so reassigning sb changes nothing. The same
                // pattern repeats in every label branch below.
                sb = sb.Append("[" + BottomOfSleeperLinkId + "]");

                if (BottomOfSleeperLinkCodes.Trim() != String.Empty)
                {
                    string LinkCodes = GsaGeometryHelper.GetParamValueGseLayout(BottomOfSleeperLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + LinkCodes);
                } // End If (Link Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == TopOfSleeperLinkId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("[" + TopOfSleeperLinkId + "]");

                if (TopOfSleeperLinkCodes.Trim() != String.Empty)
                {
                    string LinkCodes = GsaGeometryHelper.GetParamValueGseLayout(TopOfSleeperLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + LinkCodes);
                } // End If (Link Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == RightSideOfSleeperLinkId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("[" + RightSideOfSleeperLinkId + "]");

                if (RightSideOfSleeperLinkCodes.Trim() != String.Empty)
                {
                    string LinkCodes = GsaGeometryHelper.GetParamValueGseLayout(RightSideOfSleeperLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + LinkCodes);
                } // End If (Link Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == LeftSideOfSleeperLinkId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("[" + LeftSideOfSleeperLinkId + "]");

                if (LeftSideOfSleeperLinkCodes.Trim() != String.Empty)
                {
                    string LinkCodes = GsaGeometryHelper.GetParamValueGseLayout(LeftSideOfSleeperLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + LinkCodes);
                } // End If (Link Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }

            return RetVal;
        }

        /// <summary>
        /// Builds "(id)" plus resolved codes for the matching point, checking the centroid PointId
        /// first. An unknown id returns an empty string. When ids repeat, the label comes from the
        /// first match in this order.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string RetVal = string.Empty;

            if (Id == PointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + PointId + ")");

                if (PointCodes.Trim() != String.Empty)
                {
                    // Codes are resolved with the layout helper, not the runtime utilities. This
                    // lets labels be built without a reference point, passing null for the point
                    // and 1.0 for the side.
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(PointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Point Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == LeftBottomOfRailPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + LeftBottomOfRailPointId + ")");

                if (LeftBottomOfRailPointCodes.Trim() != String.Empty)
                {
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(LeftBottomOfRailPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Point Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == LeftTopOfRailPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + LeftTopOfRailPointId + ")");

                if (LeftTopOfRailPointCodes.Trim() != String.Empty)
                {
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(LeftTopOfRailPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Point Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == LeftBottomOfSleeperPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + LeftBottomOfSleeperPointId + ")");

                if (LeftBottomOfSleeperPointCodes.Trim() != String.Empty)
                {
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(LeftBottomOfSleeperPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Point Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == LeftTopOfSleeperPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + LeftTopOfSleeperPointId + ")");

                if (LeftTopOfSleeperPointCodes.Trim() != String.Empty)
                {
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(LeftTopOfSleeperPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Point Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == RightBottomOfRailPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + RightBottomOfRailPointId + ")");

                if (RightBottomOfRailPointCodes.Trim() != String.Empty)
                {
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(RightBottomOfRailPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Point Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == RightTopOfRailPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + RightTopOfRailPointId + ")");

                if (RightTopOfRailPointCodes.Trim() != String.Empty)
                {
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(RightTopOfRailPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Point Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == RightBottomOfSleeperPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + RightBottomOfSleeperPointId + ")");

                if (RightBottomOfSleeperPointCodes.Trim() != String.Empty)
                {
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(RightBottomOfSleeperPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Point Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == RightTopOfSleeperPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + RightTopOfSleeperPointId + ")");

                if (RightTopOfSleeperPointCodes.Trim() != String.Empty)
                {
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(RightTopOfSleeperPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Point Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }

            return RetVal;
        }

        /// <summary>
        /// The order here (centroid, the four right points, then the four left points) is the same
        /// order SetMyPointIds numbers them.
        /// </summary>
        public override List<string> GetMyPointIds()
        {
            return (new string[9] { PointId, RightTopOfRailPointId, RightBottomOfRailPointId, RightTopOfSleeperPointId, RightBottomOfSleeperPointId, LeftTopOfRailPointId, LeftBottomOfRailPointId, LeftTopOfSleeperPointId, LeftBottomOfSleeperPointId }).ToList<string>();
        } // End Function GetMyPointIds

        public override List<string> GetMyLinkIds()
        {
            // Follows the loop order used by the links and the shape, and by SetMyLinkIds.
            return (new string[4] { TopOfSleeperLinkId, RightSideOfSleeperLinkId, BottomOfSleeperLinkId, LeftSideOfSleeperLinkId }).ToList<string>();
        } // End Function GetMyLinkIds

        /// <summary>
        /// Shifts the shape id by Offset only when it parses and is at least StartAt. For example,
        /// StartAt 5 and Offset 3 turn 7 into 10 and leave 4 unchanged. An id that does not parse
        /// is left as is.
        /// </summary>
        public override void OffsetShapeIds(int Offset, int StartAt)
        {
            int i = -1;

            if (Int32.TryParse(SleeperShapeId, out i))
            { if (i >= StartAt) { i = i + Offset; SleeperShapeId = i.ToString(); }; }
        } // End Function OffsetShapeIds

        public override List<string> GetMyShapeIds()
        {
            return (new string[1] { SleeperShapeId }).ToList<string>();
        } // End Function GetMyShapeIds

        /// <summary>
        /// The single shape simply takes the seed value.
        /// </summary>
        public override void SetMyShapeIds(int seed)
        {
            SleeperShapeId = seed.ToString();
        } // End Function SetMyShapeIds

        /// <summary>
        /// Gives "{id}" plus resolved shape codes when Id matches SleeperShapeId, and an empty
        /// string otherwise.
        /// </summary>
        public override string GetShapeLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string RetVal = string.Empty;

            if (Id == SleeperShapeId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("{" + SleeperShapeId + "}");

                if (SleeperShapeCodes.Trim() != String.Empty)
                {
                    string PointsCodes = GsaGeometryHelper.GetParamValueGseLayout(SleeperShapeCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + PointsCodes);
                } // End If (Shape Codes Have A Value)

                RetVal = sb.ToString();
                sb.Length = 0; sb = null;
            }

            return RetVal;
        }
        
        /// <summary>
        /// Numbers the nine points consecutively in GetMyPointIds order. For example, seed 10 gives
        /// PointId 10, RightTopOfRail 11, and so on through LeftBottomOfSleeper 18. The caller must
        /// leave seed to seed+8 free.
        /// </summary>
        public override void SetMyPointIds(int seed)
        {
            PointId = seed.ToString(); seed++;
            RightTopOfRailPointId = seed.ToString(); seed++;
            RightBottomOfRailPointId = seed.ToString(); seed++;
            RightTopOfSleeperPointId = seed.ToString(); seed++;
            RightBottomOfSleeperPointId = seed.ToString(); seed++;
            LeftTopOfRailPointId = seed.ToString(); seed++;
            LeftBottomOfRailPointId = seed.ToString(); seed++;
            LeftTopOfSleeperPointId = seed.ToString(); seed++;
            LeftBottomOfSleeperPointId = seed.ToString();
        } // End Function SetMyPointIds

        /// <summary>
        /// Numbers the links seed to seed+3 in the order top, right side, bottom, left side.
        /// </summary>
        public override void SetMyLinkIds(int seed)
        {
            TopOfSleeperLinkId = seed.ToString(); seed++;
            RightSideOfSleeperLinkId = seed.ToString(); seed++;
            BottomOfSleeperLinkId = seed.ToString(); seed++;
            LeftSideOfSleeperLinkId = seed.ToString();
        } // End Function SetMyLinkIds

        /// <summary>
        /// After the base call, each of the eight rail and sleeper ids is shifted by Offset if it
        /// parses and is at least StartAt. Ids that do not parse are left unchanged.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            base.OffsetPointIds(Offset, StartAt);

            int i = -1;

            if (Int32.TryParse(RightTopOfRailPointId, out i))
            { if (i >= StartAt) { i = i + Offset; RightTopOfRailPointId = i.ToString(); }; }
            if (Int32.TryParse(RightBottomOfRailPointId, out i))
            { if (i >= StartAt) { i = i + Offset; RightBottomOfRailPointId = i.ToString(); }; }
            if (Int32.TryParse(RightTopOfSleeperPointId, out i))
            { if (i >= StartAt) { i = i + Offset; RightTopOfSleeperPointId = i.ToString(); }; }
            if (Int32.TryParse(RightBottomOfSleeperPointId, out i))
            { if (i >= StartAt) { i = i + Offset; RightBottomOfSleeperPointId = i.ToString(); }; }

            if (Int32.TryParse(LeftTopOfRailPointId, out i))
            { if (i >= StartAt) { i = i + Offset; LeftTopOfRailPointId = i.ToString(); }; }
            if (Int32.TryParse(LeftBottomOfRailPointId, out i))
            { if (i >= StartAt) { i = i + Offset; LeftBottomOfRailPointId = i.ToString(); }; }
            if (Int32.TryParse(LeftTopOfSleeperPointId, out i))
            { if (i >= StartAt) { i = i + Offset; LeftTopOfSleeperPointId = i.ToString(); }; }
            if (Int32.TryParse(LeftBottomOfSleeperPointId, out i))
            { if (i >= StartAt) { i = i + Offset; LeftBottomOfSleeperPointId = i.ToString(); }; }
        } // End Function OffsetPointIds

        /// <summary>
        /// Shifts each link id by the same at-or-above-StartAt rule, leaving ids that do not parse
        /// unchanged.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int i = -1;

            if (Int32.TryParse(TopOfSleeperLinkId, out i))
            { if (i >= StartAt) { i = i + Offset; TopOfSleeperLinkId = i.ToString(); }; }
            if (Int32.TryParse(RightSideOfSleeperLinkId, out i))
            { if (i >= StartAt) { i = i + Offset; RightSideOfSleeperLinkId = i.ToString(); }; }
            if (Int32.TryParse(BottomOfSleeperLinkId, out i))
            { if (i >= StartAt) { i = i + Offset; BottomOfSleeperLinkId = i.ToString(); }; }
            if (Int32.TryParse(LeftSideOfSleeperLinkId, out i))
            { if (i >= StartAt) { i = i + Offset; LeftSideOfSleeperLinkId = i.ToString(); }; }
        } // End Function OffsetLinkIds

        /// <summary>
        /// Returns null, so this geometry offers no auto-connect outputs.
        /// </summary>
        public Dictionary<AutoConnectOutputParameters, Dictionary<AutoConnectContext, string>> GetAutoConnectOutputs()
        {
            return null;
        }

        /// <summary>
        /// Always -1, whatever the primary id or context.
        /// </summary>
        public int GetAlternateReferencePointId(int primaryReferencePointId, AutoConnectContext Context)
        {
            return -1;
        }

        /// <summary>
        /// Always Outside, for every reference point id.
        /// </summary>
        public AutoConnectContext GetContextFromRefPoint(int refPointId)
        {
            return AutoConnectContext.Outside;
        }
    } // End Class CantedTrack
} // End Namespace GsaGeometry.Points_Complex
