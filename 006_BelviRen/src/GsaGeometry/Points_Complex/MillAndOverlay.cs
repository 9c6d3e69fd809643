namespace BelviRen.GsaGeometry.Points_Complex
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using SybeTraAppUtils.Conversion;
    using BelviRen.Enumerations;
    using BelviRen.GsaGeometry.Logical;
    using BelviRen.Parameters;
    using BelviRen.SaGeometryBase;

    /// <summary>
    /// GSA Complex Geometry - Mill And Overlay
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.MillAndOverlay)]
    [GeometrySubcategory("Structural")]
    public class MillAndOverlay : PointGeometryBase
    {
        /// <summary>
        /// 0 - No Failure
        /// 1 - Sampled slope is NaN
        /// 2 - Delta mill too large
        /// 3 - Min mill not achievable
        /// 4 - Max mill not achievable
        /// 5 - Min overbuild not achievable
        /// 6 - Max overbuild not achievable
        /// </summary>
        public enum FailureReasons
        {
            /// <summary>
            /// No failure
            /// </summary>
            NoFail = 0,

            /// <summary>
            /// Sampled slope is NaN
            /// </summary>
            SampledSlopeIsNaN = 1,

            /// <summary>
            /// Delta mill too large
            /// </summary>
            DeltaMillTooLarge = 2,

            /// <summary>
            /// Min mill not achievable
            /// </summary>
            MinMillNotAchievable = 3,

            /// <summary>
            /// Max mill not achievable
            /// </summary>
            MaxMillNotAchievable = 4,

            /// <summary>
            /// Min overbuild not achievable
            /// </summary>
            MinOverbuildNotAchievable = 5,

            /// <summary>
            /// Max overbuild not achievable
            /// </summary>
            MaxOverbuildNotAchievable = 6
        }

        /// <summary>
        /// Define anchor modes
        /// </summary>
        public enum OverlayAnchorModes
        {
            /// <summary>
            /// At insertion point
            /// </summary>
            AtInsertionPoint = 0,
            
            /// <summary>
            /// At existing surface
            /// </summary>
            AtSurface = 1,
            
            /// <summary>
            /// Some desired offset above mill surface
            /// </summary>
            AboveMill = 2
        }

        /// <summary>
        /// Protected field OriginExists
        /// </summary>
        protected bool OriginExists;

        /// <summary>
        /// Optional override of the GetMyGeometryTypeCode method to provide an enum typed GeometryTypeCode.  Cannot break compile compatibility with prior versions.
        /// </summary>
        /// <returns> The function return value. </returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            // The enum value has to match the GeometryTypeCode attribute on this class.
            return GeometryTypeCodeEnum.MillAndOverlay;
        }
        
        /// <summary>
        /// Protected Origin
        /// </summary>
        protected ISaPointBase Origin = new SaPointBase();

        /// <summary>
        /// Protected side
        /// </summary>
        protected double side = 1;

        /// <summary>
        /// Initializes a new instance of the <see cref="MillAndOverlay"/> class.
        /// </summary>
        public MillAndOverlay()
        {
            // Defaults for a new instance. All values are strings because each one is resolved at
            // run time through GetParamValue, so it can be a literal, a parameter name or an
            // expression.
            this.DesiredSlope = "-0.02";
            this.DesiredSuperelevation = string.Empty;
            this.SEOffsetTarget = string.Empty;
            this.FlipSuper = "No";
            this.InsideSamplePointOffset = "0.0";
            this.InsideSamplePointOffsetTarget = string.Empty;
            this.OutsideSamplePointOffset = "0.0";
            this.OutsideSamplePointOffsetTarget = string.Empty;
            this.UseSamplePointOffsets = "Yes";
            this.Width = "10.0";
            this.OffsetTarget = string.Empty;
            this.OverlayDepth = "0.25";
            this.OverlayToInsertionPoint = "Yes";
            this.ConstantMillDepth = "0.5";
            this.TargetSurface = string.Empty;
            // "NaN" means no inside mill depth override, so the sampled-slope branch uses
            // ConstantMillDepth unless this parses to a finite number.
            this.InsideMillDepthOverride = "NaN";
            this.MinimumMillDepth = "0.1";
            this.MaximumMillDepth = "1.0";
            this.MinimumOverbuildDepth = "0.1";
            this.MaximumOverbuildDepth = "1.0";
            this.UpperSlopeTolerance = "0.005";
            this.LowerSlopeTolerance = "0.005";
            this.OutsideMillingDepthVariableName = string.Empty;
            this.SlopeVariableName = string.Empty;
            this.SampledSlopeVariableName = string.Empty;
            this.IsInToleranceVariableName = string.Empty;
            this.SolutionFoundVariableName = string.Empty;
            this.FailureModeVariableName = string.Empty;
            // An id of "-1" stays until SetMyPointIds, SetMyLinkIds or SetMyShapeIds assigns real
            // ids. GetGeometry parses every id with int.Parse, so ids must be numeric by then.
            this.OverlayShapeId = "-1";
            this.OverlayShapeCodes = string.Empty;
            this.UpperOutsidePointId = "-1";
            this.UpperOutsidePointCodes = string.Empty;
            this.LowerInsidePointId = "-1";
            this.LowerInsidePointCodes = string.Empty;
            this.LowerOutsidePointId = "-1";
            this.LowerOutsidePointCodes = string.Empty;
            this.InsideLinkId = "-1";
            this.InsideLinkCodes = string.Empty;
            this.OutsideLinkId = "-1";
            this.OutsideLinkCodes = string.Empty;
            this.UpperLinkId = "-1";
            this.UpperLinkCodes = string.Empty;
            this.LowerLinkId = "-1";
            this.LowerLinkCodes = string.Empty;
            this.MillSurfaceLinkId = "-1";
            this.MillSurfaceLinkCodes = string.Empty;
            this.MillSurfaceInsidePointId = "-1";
            this.MillSurfaceInsidePointCodes = string.Empty;
            this.MillSurfaceOutsidePointId = "-1";
            this.MillSurfaceOutsidePointCodes = string.Empty;
            this.SampledSurfaceLinkId = "-1";
            this.SampledSurfaceLinkCodes = string.Empty;
            this.SampledSurfaceInsidePointId = "-1";
            this.SampledSurfaceInsidePointCodes = string.Empty;
            this.SampledSurfaceOutsidePointId = "-1";
            this.SampledSurfaceOutsidePointCodes = string.Empty;
            // Layout inputs are used only in SaMode.Layout, where no target surface exists.
            // Together they stand in for a surface 0.5 below the insertion point at a 1:20 fall.
            this.LayoutDeltaElevationToSurface = "0.5";
            this.LayoutSurfaceSlope = "-1:20";
        }

        #region InputParameters

        /// <summary>
        /// Gets or sets the desired slope
        /// </summary>
        [Param("Desired Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string DesiredSlope { get; set; }

        /// <summary>
        /// Gets or sets the desired superelevation
        /// </summary>
        [Param("Desired Superelevation", ParamAttribute.ParamTypeEnum.Superelevation, false, Category = "Geometry")]
        public virtual string DesiredSuperelevation { get; set; }

        /// <summary>
        /// Gets or sets the alignment target in which to look for the superelevation.
        /// </summary>
        [Param("Superelevation Alignment Target Parameter Name", ParamAttribute.ParamTypeEnum.TargetAlignment, false, Category = "Target Parameters")]
        public string SEOffsetTarget { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [flip super].
        /// </summary>
        [Param("Flip Super From Target", ParamAttribute.ParamTypeEnum.AnyBool, Category = "Logical Properties")]
        public string FlipSuper { get; set; }

        /// <summary>
        /// Gets or sets the inside sample point offset.
        /// </summary>
        [Param("Inside Sample Point Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string InsideSamplePointOffset { get; set; }

        /// <summary>
        /// Gets or sets the inside sample point offset target.
        /// </summary>
        [Param("Inside Sample Point Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string InsideSamplePointOffsetTarget { get; set; }

        /// <summary>
        /// Gets or sets the outside sample point offset.
        /// </summary>
        [Param("Outside Sample Point Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string OutsideSamplePointOffset { get; set; }

        /// <summary>
        /// Gets or sets the outside sample point offset target.
        /// </summary>
        [Param("Outside Sample Point Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OutsideSamplePointOffsetTarget { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [use sample point offsets].
        /// </summary>
        [Param("Use Sample Point Offsets", ParamAttribute.ParamTypeEnum.AnyBool, Category = "Logical Properties")]
        public string UseSamplePointOffsets { get; set; }

        /// <summary>
        /// Gets or sets the width.
        /// </summary>
        [Param("Width", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string Width { get; set; }

        /// <summary>
        /// Gets or sets the offset target.
        /// </summary>
        [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }

        /// <summary>
        /// Gets or sets the overlay depth.
        /// </summary>
        [Param("Overlay Depth", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string OverlayDepth { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [overlay to insertion point].
        /// </summary>
        [Param("Overlay To Insertion Point", ParamAttribute.ParamTypeEnum.AnyBool, Category = "Logical Properties")]
        public string OverlayToInsertionPoint { get; set; }

        /// <summary>
        /// Gets or sets the constant mill depth.
        /// </summary>
        [Param("Constant Mill Depth", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string ConstantMillDepth { get; set; }

        /// <summary>
        /// Gets or sets the target surface.
        /// </summary>
        [Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public string TargetSurface { get; set; }
        
        /// <summary>
        /// Gets or sets the inside mill depth override.
        /// </summary>
        [Param("Inside Mill Depth Override", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string InsideMillDepthOverride { get; set; }

        /// <summary>
        /// Gets or sets the minimum mill depth.
        /// </summary>
        [Param("Minimum Mill Depth", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string MinimumMillDepth { get; set; }

        /// <summary>
        /// Gets or sets the maximum mill depth.
        /// </summary>
        [Param("Maximum Mill Depth", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string MaximumMillDepth { get; set; }

        /// <summary>
        /// Gets or sets the minimum overbuild depth.
        /// </summary>
        [Param("Minimum Overbuild Depth", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string MinimumOverbuildDepth { get; set; }

        /// <summary>
        /// Gets or sets the maximum overbuild depth.
        /// </summary>
        [Param("Maximum Overbuild Depth", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string MaximumOverbuildDepth { get; set; }

        /// <summary>
        /// Gets or sets the upper slope tolerance.
        /// </summary>
        [Param("Upper Slope Tolerance", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string UpperSlopeTolerance { get; set; }

        /// <summary>
        /// Gets or sets the lower slope tolerance.
        /// </summary>
        [Param("Lower Slope Tolerance", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string LowerSlopeTolerance { get; set; }

        /// <summary>
        /// Gets or sets the name of the outside milling depth variable.
        /// </summary>
        [Param("Outside Milling Depth Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string OutsideMillingDepthVariableName { get; set; }

        /// <summary>
        /// Gets or sets the name of the slope variable.
        /// </summary>
        [Param("Slope Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string SlopeVariableName { get; set; }
        
        /// <summary>
        /// Gets or sets the name of the sampled slope variable.
        /// </summary>
        [Param("Sampled Slope Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string SampledSlopeVariableName { get; set; }

        /// <summary>
        /// Gets or sets the name of the is in tolerance variable.
        /// </summary>
        [Param("Is In Tolerance Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string IsInToleranceVariableName { get; set; }

        /// <summary>
        /// Gets or sets the name of the solution found variable.
        /// </summary>
        [Param("Solution Found Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string SolutionFoundVariableName { get; set; }

        /// <summary>
        /// Gets or sets the name of the failure mode variable.
        /// </summary>
        [Param("Failure Mode Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string FailureModeVariableName { get; set; }
        #endregion
        
        #region Identification ParameterS

        /// <summary>
        /// Gets or sets the overlay shape id.
        /// </summary>
        [Param("Overlay Shape Id", ParamAttribute.ParamTypeEnum.ShapeId, true, Category = "_Identity")]
        public string OverlayShapeId { get; set; }

        /// <summary>
        /// Gets or sets the overlay shape codes.
        /// </summary>
        [Param("Overlay Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string OverlayShapeCodes { get; set; }

        /// <summary>
        /// Gets or sets the upper outside point id.
        /// </summary>
        [Param("Upper Outside Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string UpperOutsidePointId { get; set; }

        /// <summary>
        /// Gets or sets the upper outside point codes.
        /// </summary>
        [Param("Upper Outside Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string UpperOutsidePointCodes { get; set; }

        /// <summary>
        /// Gets or sets the lower inside point id.
        /// </summary>
        [Param("Lower Inside Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LowerInsidePointId { get; set; }

        /// <summary>
        /// Gets or sets the lower inside point codes.
        /// </summary>
        [Param("Lower Inside Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LowerInsidePointCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the lower outside point.
        /// </summary>
        [Param("Lower Outside Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LowerOutsidePointId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the lower outside point.
        /// </summary>
        [Param("Lower Outside Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LowerOutsidePointCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the inside link.
        /// </summary>
        [Param("Inside Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string InsideLinkId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the inside link.
        /// </summary>
        [Param("Inside Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string InsideLinkCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the outside link.
        /// </summary>
        [Param("Outside Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string OutsideLinkId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the outside link.
        /// </summary>
        [Param("Outside Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string OutsideLinkCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the upper link.
        /// </summary>
        [Param("Upper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string UpperLinkId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the upper link.
        /// </summary>
        [Param("Upper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string UpperLinkCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the lower link.
        /// </summary>
        [Param("Lower Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LowerLinkId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the lower link.
        /// </summary>
        [Param("Lower Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LowerLinkCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the mill surface link.
        /// </summary>
        [Param("Mill Surface Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string MillSurfaceLinkId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the mill surface link.
        /// </summary>
        [Param("Mill Surface Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string MillSurfaceLinkCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the mill surface inside point.
        /// </summary>
        [Param("Mill Surface Inside Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string MillSurfaceInsidePointId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the mill surface inside point.
        /// </summary>
        [Param("Mill Surface Inside Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string MillSurfaceInsidePointCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the mill surface outside point.
        /// </summary>
        [Param("Mill Surface Outside Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string MillSurfaceOutsidePointId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the mill surface outside point.
        /// </summary>
        [Param("Mill Surface Outside Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string MillSurfaceOutsidePointCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the sampled surface link.
        /// </summary>
        [Param("Sampled Surface Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string SampledSurfaceLinkId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the sampled surface link.
        /// </summary>
        [Param("Sampled Surface Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string SampledSurfaceLinkCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the sampled surface inside point.
        /// </summary>
        [Param("Sampled Surface Inside Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string SampledSurfaceInsidePointId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the sampled surface inside point.
        /// </summary>
        [Param("Sampled Surface Inside Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string SampledSurfaceInsidePointCodes { get; set; }

        /// <summary>
        /// Gets or sets the id of the sampled surface outside point.
        /// </summary>
        [Param("Sampled Surface Outside Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string SampledSurfaceOutsidePointId { get; set; }

        /// <summary>
        /// Gets or sets the codes of the sampled surface outside point.
        /// </summary>
        [Param("Sampled Surface Outside Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string SampledSurfaceOutsidePointCodes { get; set; }
        #endregion
        
        #region Layout Inputs

        /// <summary>
        /// Gets or sets the layout delta elevation to surface.
        /// </summary>
        [Param("Layout Delta Elevation to Surface", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevationToSurface { get; set; }

        /// <summary>
        /// Gets or sets the layout slope
        /// </summary>
        [Param("Layout Surface Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Layout Geometry")]
        public virtual string LayoutSurfaceSlope { get; set; }
        #endregion

        /// <summary>
        /// Renames the inherited point id and point codes properties for display.
        /// </summary>
        /// <param name="propertyName">
        /// The name of the property.
        /// </param>
        /// <param name="NewDisplayName">
        /// The display name to use for the property.
        /// </param>
        /// <returns>
        /// True if the display name is overridden, otherwise false.
        /// </returns>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            // The inherited PointId and PointCodes describe the upper inside point, which sits at
            // the insertion point, so only their display names change here.
            bool bOverride = true;
            if (propertyName == "PointId")
                NewDisplayName = "Upper Inside Point Id";
            else if (propertyName == "PointCodes")
                NewDisplayName = "Upper Inside Point Codes";
            else
            {
                NewDisplayName = propertyName;
                bOverride = false;
            }
            return bOverride;
        }

        /// <summary>
        /// Enumerate the collection of names of hidden properties.
        /// </summary>
        /// <returns>System.Collections.Generic.IEnumerable&lt;System.String&gt;.</returns>
        public override IEnumerable<string> GetHiddenPropertyNames()
        {
            // These are the inherited single-point outputs. This geometry computes its own points,
            // so they are hidden.
            return new string[]
                       {
                           "SlopeOut", "PointCodesOut", "PointOffsetOut", "PointElevationOut"
                       };
        }

        /// <summary>
        /// The AllowAddLink method, if overridden, controls whether links can be added in the link collection editor.
        /// </summary>
        /// <returns>
        ///   <c>true</c> if links can be added, <c>false</c> otherwise.
        /// </returns>
        public override bool AllowAddLink()
        {
            // The eight points, six links and one shape are fixed by this class, so the editor
            // must not add links.
            return false;
        }

        /// <summary>
        /// The UseGetLabelText method, if overridden, controls used of the special GetLabelText override logic
        /// </summary>
        /// <returns>
        /// Whether or not to use get label test 
        /// </returns>
        public override bool UseGetLabelText()
        {
            return true;
        }
     
        /// <summary>
        /// The get point label text override method.
        /// </summary>
        /// <param name="Id">
        /// The Id of the point requested for label text.
        /// </param>
        /// <param name="GetPointCodesMethod">
        /// The get point codes method.
        /// </param>
        /// <returns>
        /// Return value is the label text
        /// </returns>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            // Points owned by this geometry are labelled "(id)", with " Codes: ..." added only
            // when the codes are not blank. Any other id yields an empty string.
            string ret = string.Empty;

            if (Id == this.PointId)
            {
                // The upper inside point is the inherited point, so the base class formats its
                // label.
                ret = base.GetPointLabelText(Id, GetPointCodesMethod);
            }
            else if (Id == this.LowerInsidePointId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("(" + this.LowerInsidePointId + ")");
                if (this.LowerInsidePointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.LowerInsidePointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.LowerOutsidePointId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("(" + this.LowerOutsidePointId + ")");
                if (this.LowerOutsidePointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.LowerOutsidePointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.UpperOutsidePointId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("(" + this.UpperOutsidePointId + ")");
                if (this.UpperOutsidePointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.UpperOutsidePointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.MillSurfaceInsidePointId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("(" + this.MillSurfaceInsidePointId + ")");
                if (this.MillSurfaceInsidePointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.MillSurfaceInsidePointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.MillSurfaceOutsidePointId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("(" + this.MillSurfaceOutsidePointId + ")");
                if (this.MillSurfaceOutsidePointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.MillSurfaceOutsidePointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.SampledSurfaceInsidePointId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("(" + this.SampledSurfaceInsidePointId + ")");
                if (this.SampledSurfaceInsidePointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.SampledSurfaceInsidePointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.SampledSurfaceOutsidePointId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("(" + this.SampledSurfaceOutsidePointId + ")");
                if (this.SampledSurfaceOutsidePointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.SampledSurfaceOutsidePointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return ret;
        }

        /// <summary>
        /// The get link label text override method.
        /// </summary>
        /// <param name="Id">
        /// The Id of the link requested for label text.
        /// </param>
        /// <param name="GetPointCodesMethod">
        /// The get point codes method.
        /// </param>
        /// <returns>
        /// Return value is the label text
        /// </returns>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            // Links are labelled "[id]", with codes added only when they are not blank. An unknown
            // id yields an empty string.
            string ret = string.Empty;

            if (Id == this.InsideLinkId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("[" + this.InsideLinkId + "]");
                if (this.InsideLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.InsideLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.OutsideLinkId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("[" + this.OutsideLinkId + "]");
                if (this.OutsideLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.OutsideLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.UpperLinkId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("[" + this.UpperLinkId + "]");
                if (this.UpperLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.UpperLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.LowerLinkId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("[" + this.LowerLinkId + "]");
                if (this.LowerLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.LowerLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.MillSurfaceLinkId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("[" + this.MillSurfaceLinkId + "]");
                if (this.MillSurfaceLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.MillSurfaceLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.SampledSurfaceLinkId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("[" + this.SampledSurfaceLinkId + "]");
                if (this.SampledSurfaceLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.SampledSurfaceLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return ret;
        }

        /// <summary>
        /// The GetShapeLabelText method, if overridden, can provide a string for label text.
        /// </summary>
        /// <param name="Id">
        /// The Id of the shape requested for label text.
        /// </param>
        /// <param name="GetPointCodesMethod">
        /// The delegate method for getting point codes of points in the subassembly.
        /// </param>
        /// <returns>
        /// Return value is a string containing the label text
        /// </returns>
        public override string GetShapeLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            // The overlay shape is labelled "{id}". This is the only shape this geometry owns.
            string ret = string.Empty;

            if (Id == this.OverlayShapeId)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb = sb.Append("{" + this.OverlayShapeId + "}");
                if (this.OverlayShapeCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.OverlayShapeCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + codes);
                }
                ret = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return ret;
        }

        /// <summary>
        /// The GetMyPointIds method, if overridden, can be used to supply additional id numbers to the newer BeforeDelete and AfterDelete methods.
        /// </summary>
        /// <returns>
        /// Return value is an enumerable list of strings containing additional Point Ids
        /// </returns>
        public override List<string> GetMyPointIds()
        {
            // All eight point ids, including the inherited PointId, are listed so that delete
            // handling covers every point GetGeometry emits.
            return new string[]
                           {
                               this.PointId, this.LowerInsidePointId, this.LowerOutsidePointId, this.UpperOutsidePointId, 
                               this.SampledSurfaceInsidePointId, this.SampledSurfaceOutsidePointId,
                               this.MillSurfaceInsidePointId, this.MillSurfaceOutsidePointId
                           }.ToList();
        }

        /// <summary>
        /// The GetMyLinkIds method, if overridden, can be used to supply additional id numbers to the newer BeforeDelete and AfterDelete methods.
        /// </summary>
        /// <returns>
        /// Return value is an enumerable list of strings containing additional Link Ids
        /// </returns>
        public override List<string> GetMyLinkIds()
        {
            // The six link ids are listed in the same order SetMyLinkIds assigns them.
            return new string[]
                           {
                               this.UpperLinkId, this.OutsideLinkId, this.LowerLinkId, this.InsideLinkId,
                               this.SampledSurfaceLinkId, this.MillSurfaceLinkId
                           }.ToList();
        }

        /// <summary>
        /// The GetMyShapeIds method, if overridden, can be used to supply additional id numbers to the newer BeforeDelete and AfterDelete methods.
        /// </summary>
        /// <returns>
        /// Return value is an enumerable list of strings containing additional Shape Ids
        /// </returns>
        public override List<string> GetMyShapeIds()
        {
            return new string[] { this.OverlayShapeId }.ToList();
        }
        
        /// <summary>
        /// The OffsetPointIds method, if overridden, is used to offset any additional point id numbers by the specified Offset as part of the process for generating a new Id starting point when copy++ing a geometry or subassembly.
        /// </summary>
        /// <param name="Offset">
        /// The amount by which to offset point ids
        /// </param>
        /// <param name="StartAt">
        /// The starting point at which to offset point ids
        /// </param>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            // The base call offsets the inherited PointId. The checks below shift only the
            // additional ids.
            base.OffsetPointIds(Offset, StartAt);

            // Important that we do this because the user can override the use of numbers and use custom labels for point ids, but by convention we want to offset any numbers that are present but were not already offset by the above.
            int IntegerId = -1;
            // Only numeric ids at or above StartAt move. For example, id 12 with StartAt 10 and
            // Offset 100 becomes 112. Custom text labels and ids below StartAt are left unchanged.
            if (int.TryParse(this.LowerInsidePointId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.LowerInsidePointId = IntegerId.ToString();
            }
            if (int.TryParse(this.LowerOutsidePointId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.LowerOutsidePointId = IntegerId.ToString();
            }
            if (int.TryParse(this.UpperOutsidePointId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.UpperOutsidePointId = IntegerId.ToString();
            }
            if (int.TryParse(this.SampledSurfaceInsidePointId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.SampledSurfaceInsidePointId = IntegerId.ToString();
            }
            if (int.TryParse(this.SampledSurfaceOutsidePointId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.SampledSurfaceOutsidePointId = IntegerId.ToString();
            }

            if (int.TryParse(this.MillSurfaceInsidePointId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.MillSurfaceInsidePointId = IntegerId.ToString();
            }
            if (int.TryParse(this.MillSurfaceOutsidePointId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.MillSurfaceOutsidePointId = IntegerId.ToString();
            }
        }

        /// <summary>
        /// The OffsetLinkIds method, if overridden, is used to offset any additional link id numbers by the specified Offset as part of the process for generating a new Id starting point when copy++ing a geometry or subassembly.
        /// </summary>
        /// <param name="Offset">
        /// The amount by which to offset link ids
        /// </param>
        /// <param name="StartAt">
        /// The starting point at which to offset link ids
        /// </param>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            // Important that we do this because the user can override the use of numbers and use custom labels for link ids, but by convention we want to offset any numbers that are present.
            int IntegerId = -1;
            // Link ids follow the same rule as point ids: numeric ids at or above StartAt are
            // shifted by Offset, and text labels are kept.
            if (int.TryParse(this.InsideLinkId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.InsideLinkId = IntegerId.ToString();
            }
            if (int.TryParse(this.OutsideLinkId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.OutsideLinkId = IntegerId.ToString();
            }
            if (int.TryParse(this.LowerLinkId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.LowerLinkId = IntegerId.ToString();
            }
            if (int.TryParse(this.UpperLinkId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.UpperLinkId = IntegerId.ToString();
            }
            if (int.TryParse(this.SampledSurfaceLinkId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.SampledSurfaceLinkId = IntegerId.ToString();
            }
            if (int.TryParse(this.MillSurfaceLinkId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.MillSurfaceLinkId = IntegerId.ToString();
            }
        }

        /// <summary>
        /// The OffsetShapeIds method, if overridden, is used to offset any additional shape id numbers by the specified Offset as part of the process for generating a new Id starting point when copy++ing a geometry or subassembly.
        /// </summary>
        /// <param name="Offset">
        /// The amount by which to offset shape ids
        /// </param>
        /// <param name="StartAt">
        /// The starting point at which to offset shape ids
        /// </param>
        public override void OffsetShapeIds(int Offset, int StartAt)
        {
            // Important that we do this because the user can override the use of numbers and use custom labels for shape ids, but by convention we want to offset any numbers that are present.
            int IntegerId = -1;
            // The shape id follows the same numeric-only shift rule.
            if (int.TryParse(this.OverlayShapeId, out IntegerId) && IntegerId >= StartAt)
            {
                IntegerId += Offset;
                this.OverlayShapeId = IntegerId.ToString();
            }
        }

        /// <summary>
        /// This method sets all of the ids of the additional points using a seed in place of the label families - master++ will overwrite if called, but Define Master Label Families does not.
        /// </summary>
        /// <param name="seed">
        /// The starting point at which to increment up for point ids
        /// </param>
        public override void SetMyPointIds(int seed)
        {
            // Ids are consecutive from the seed. For example, seed 1 gives PointId 1 through
            // MillSurfaceOutsidePointId 8, so the next geometry must start at seed plus 8.
            this.PointId = seed.ToString(); seed++;
            this.LowerInsidePointId = seed.ToString(); seed++;
            this.LowerOutsidePointId = seed.ToString(); seed++;
            this.UpperOutsidePointId = seed.ToString(); seed++;
            this.SampledSurfaceInsidePointId = seed.ToString(); seed++;
            this.SampledSurfaceOutsidePointId = seed.ToString(); seed++;
            this.MillSurfaceInsidePointId = seed.ToString(); seed++;
            this.MillSurfaceOutsidePointId = seed.ToString(); seed++;
        }

        /// <summary>
        /// This method sets all of the ids of the additional links using a seed in place of the label families - master++ will overwrite if called, but Define Master Label Families does not.
        /// </summary>
        /// <param name="seed">
        /// The starting point at which to increment up for link ids
        /// </param>
        public override void SetMyLinkIds(int seed)
        {
            // The six link ids take seed through seed plus 5, in upper, outside, lower, inside,
            // sampled, mill order.
            this.UpperLinkId = seed.ToString(); seed++;
            this.OutsideLinkId = seed.ToString(); seed++;
            this.LowerLinkId = seed.ToString(); seed++;
            this.InsideLinkId = seed.ToString(); seed++;
            this.SampledSurfaceLinkId = seed.ToString(); seed++;
            this.MillSurfaceLinkId = seed.ToString(); seed++;
        }

        /// <summary>
        /// This method sets all of the ids of the additional shapes using a seed in place of the label families - master++ will overwrite if called, but Define Master Label Families does not.
        /// </summary>
        /// <param name="seed">
        /// The starting point at which to increment up for shape ids
        /// </param>
        public override void SetMyShapeIds(int seed)
        {
            // The single shape takes the seed value.
            this.OverlayShapeId = seed.ToString(); seed++;
        }

        /// <summary>
        /// The IsGetGeometryImplemented method returns true when the GetGeometry method returns actual geometry.
        /// </summary>
        /// <returns>True if this subassembly returns geometry from the GetGeometry method. The default implementation returns False</returns>
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// The GetGeometry method converts subassembly parameters into GeometryBase objects for the purpose of part names and points.
        /// </summary>
        /// <param name="Mode">
        /// The mode in which the part is being inserted or regenerated - <see cref="SaMode"/>.
        /// </param>
        /// <param name="SaRtUtils">
        /// The runtime utilities of the subassembly.
        /// </param>
        /// <param name="Points">
        /// An output of ISaPointBase-conforming geometry that can be part of complex geometry in a template
        /// </param>
        /// <param name="Links">
        /// An output of ISaLinkBase-conforming geometry that can be part of complex geometry in a template
        /// </param>
        /// <param name="Shapes">
        /// An output of ISaShapeBase-conforming geometry that can be part of complex geometry in a template
        /// </param>
        /// <returns>
        /// True if the method completed successfully, otherwise false.
        /// </returns>
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Every width, offset, slope and tolerance below is multiplied by side, so one set of
            // inputs mirrors to the other side of the reference point.
            side = SaRtUtils.GetSide()();
            // OriginExists gates both the Exists flag of every emitted element and the whole
            // computation block below.
            this.Origin = SaRtUtils.GetRefPoint()(this.RefPoint, out this.OriginExists);

            var psa = this.GetParentSubassembly();

            // Every point starts at the origin. If the origin does not exist, these placeholders
            // are what gets returned, with Exists false. int.Parse throws on a non-numeric id.
            var pntOrigin = new SaPointBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.PointId) };
            pntOrigin.FromPoint(Origin.ToPoint());
            pntOrigin.SetGeom(this);

            var pntLowerInside = new SaPointBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.LowerInsidePointId) };
            pntLowerInside.FromPoint(Origin.ToPoint());
            pntLowerInside.SetGeom(this);

            var pntLowerOutside = new SaPointBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.LowerOutsidePointId) };
            pntLowerOutside.FromPoint(Origin.ToPoint());
            pntLowerOutside.SetGeom(this);

            var pntUpperOutside = new SaPointBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.UpperOutsidePointId) };
            pntUpperOutside.FromPoint(Origin.ToPoint());
            pntUpperOutside.SetGeom(this);

            var pntSampledInside = new SaPointBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.SampledSurfaceInsidePointId) };
            pntSampledInside.FromPoint(Origin.ToPoint());
            pntSampledInside.SetGeom(this);

            var pntSampledOutside = new SaPointBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.SampledSurfaceOutsidePointId) };
            pntSampledOutside.FromPoint(Origin.ToPoint());
            pntSampledOutside.SetGeom(this);

            var pntMillInside = new SaPointBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.MillSurfaceInsidePointId) };
            pntMillInside.FromPoint(Origin.ToPoint());
            pntMillInside.SetGeom(this);

            var pntMillOutside = new SaPointBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.MillSurfaceOutsidePointId) };
            pntMillOutside.FromPoint(Origin.ToPoint());
            pntMillOutside.SetGeom(this);

            // This array order is the output order. Intermediate surface points may be appended
            // later by a Union call.
            Points = new ISaPointBase[] { pntOrigin, pntLowerInside, pntLowerOutside, pntUpperOutside, pntSampledInside, pntSampledOutside, pntMillInside, pntMillOutside };

            // The four overlay links form a closed ring: origin to upper outside, down to lower
            // outside, back to lower inside, and up to origin.
            var lnkUpper = new SaLinkBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.UpperLinkId), P0 = pntOrigin, P1 = pntUpperOutside };

            var lnkOutside = new SaLinkBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.OutsideLinkId), P0 = pntUpperOutside, P1 = pntLowerOutside };

            var lnkLower = new SaLinkBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.LowerLinkId), P0 = pntLowerOutside, P1 = pntLowerInside };

            var lnkInside = new SaLinkBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.InsideLinkId), P0 = pntLowerInside, P1 = pntOrigin };

            // The mill surface and sampled surface links are drawn separately and are not part of
            // the overlay shape.
            var lnkMillSurface = new SaLinkBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.MillSurfaceLinkId), P0 = pntMillInside, P1 = pntMillOutside };

            var lnkSampledSurface = new SaLinkBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.SampledSurfaceLinkId), P0 = pntSampledInside, P1 = pntSampledOutside };

            Links = new ISaLinkBase[] { lnkUpper, lnkOutside, lnkLower, lnkInside, lnkMillSurface, lnkSampledSurface };

            var shpOverlay = new SaShapeBase { Exists = OriginExists, GeometryId = this.GeometryId, Id = int.Parse(this.OverlayShapeId) };
            // The shape is built from the closed ring of four links, in ring order.
            shpOverlay.SetSaLinks(new ISaLinkBase[] { lnkUpper, lnkOutside, lnkLower, lnkInside }.ToList());

            Shapes = new SaShapeBase[] { shpOverlay };

            // Without an origin, nothing is computed and no output variable is written.
            if (this.OriginExists)
            {
                double desiredSlope = 0;
                double extraOffset = 0;
                double dWidth = 0;
                double dInsideMillingDepth = double.NaN;
                double dInsideSamplePointOffset = 0;
                double dOutsideSamplePointOffset = 0;
                double dUpperTol = 0;
                double dLowerTol = 0;
                double dMillDepth = 0;
                double dMaximumMillDepth = 0;
                double dMinimumMillDepth = 0;
                double dMinimumOverbuildDepth = 0;
                double dMaximumOverbuildDepth = 0;
                double dOverlayDepth = 0;
                double dLayoutSlope = 0;

                // Desired slope - resolved from the superelevation through a temporary internal parameter
                string tempVariableName = Guid.NewGuid().ToString().Replace("{", "_TEMP_").Replace("}", string.Empty).Replace("-", string.Empty);
                // The superelevated slope is obtained by running a hidden
                // ResolveSuperelevatedSlope geometry. That geometry writes its result into a
                // temporary internal parameter rather than returning it.
                var slopeResolver = new ResolveSuperelevatedSlope
                {
                    ApplyDefaultInLayoutMode = "Yes",
                    DefaultSlope = this.DesiredSlope,
                    FlipSuper = this.FlipSuper,
                    GeometryId = -1,
                    IsHidden = "Yes",
                    RefPoint = this.RefPoint,
                    SEOffsetTarget = this.SEOffsetTarget,
                    Superelevation = this.DesiredSuperelevation
                };
                // The resolver must share the parent subassembly so that it can see the internal
                // parameter added below.
                slopeResolver.SetParentSubassembly(psa);

                var tempParameter = new InputParameter
                {
                    ParamDataType = ParamDataTypeEnum.DoublePercent,
                    Value = "0.0",
                    Name = tempVariableName
                };

                try
                {
                    // The temporary parameter exists only for the duration of the resolver call.
                    // The finally block removes it even if the resolver throws, so no stray
                    // parameter is left in the subassembly.
                    psa.GetInternalParametersSrc().AddParameter(tempParameter);
                    slopeResolver.VariableName = tempVariableName;
                    IEnumerable<ISaPointBase> resolverPoints;
                    IEnumerable<ISaLinkBase> resolverLinks;
                    IEnumerable<ISaShapeBase> resolverShapes;
                    slopeResolver.GetGeometry(Mode, SaRtUtils, out resolverPoints, out resolverLinks, out resolverShapes);
                }
                catch (Exception)
                {
                }
                finally
                {
                    psa.GetInternalParametersSrc().RemoveParameter(tempParameter);
                }

                // The slope is read after removal from the parameter object itself. Any exception
                // in the resolver is swallowed, so the slope is then whatever value the parameter
                // holds, or NaN if it yields none.
                desiredSlope = side * tempParameter.GetCurrentValue<double>(double.NaN);

                // Width
                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Width, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dWidthParam))
                {
                    dWidth = side * dWidthParam;
                }

                // Outside Layout mode, a non-empty OffsetTarget replaces Width with the distance
                // from the origin offset to the target offset, signed by side.
                if (Mode != SaMode.Layout && OffsetTarget != string.Empty)
                {
                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.OffsetTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMyOffset))
                    {
                        dWidth = (side * dMyOffset) - Origin.Offset;
                    }
                }

                // Inside Milling
                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.InsideMillDepthOverride, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dInsideMillDepth))
                {
                    // Left as NaN if the override does not parse, which means no predefined mill
                    // depth.
                    dInsideMillingDepth = dInsideMillDepth;
                }

                // sanity check on tested value for millDepth (<1000)
                if (Math.Abs(dInsideMillingDepth) > 1000)
                {
                    // Magnitudes above 1000 are treated as no override rather than as a real
                    // depth.
                    dInsideMillingDepth = double.NaN;
                }

                bool bPreDefinedMillDepth = !double.IsNaN(dInsideMillingDepth) ? true : false;
                // When this is false, both sample offsets stay 0, so sampling happens exactly at
                // the inside and outside edges.
                bool bSampleOffsetsDefined = SaRtUtils.ParseBool()(SaRtUtils.GetParamValue()(this.UseSamplePointOffsets, GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()()), null);

                if (bSampleOffsetsDefined)
                {
                    // InsideSamplePointOffset
                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.InsideSamplePointOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMyInsideSamplePointOffset))
                    {
                        dInsideSamplePointOffset = side * dMyInsideSamplePointOffset;
                    }

                    // These target overrides are gated on OffsetTarget, not on the sample-offset
                    // targets themselves.
                    if (Mode != SaMode.Layout && OffsetTarget != string.Empty)
                    {
                        if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.InsideSamplePointOffsetTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMyInsideSamplePointOffsetTarget))
                        {
                            // The inside sample offset is measured from the origin offset.
                            dInsideSamplePointOffset = (side * dMyInsideSamplePointOffsetTarget) - Origin.Offset;
                        }
                    }

                    // OutsideSamplePointOffset
                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.OutsideSamplePointOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMyOutsideSamplePointOffset))
                    {
                        dOutsideSamplePointOffset = side * dMyOutsideSamplePointOffset;
                    }

                    if (Mode != SaMode.Layout && OffsetTarget != string.Empty)
                    {
                        if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.OutsideSamplePointOffsetTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMyOutsideSamplePointOffsetTarget))
                        {
                            // The outside sample offset is measured beyond the outer edge, so the
                            // width is subtracted as well as the origin offset.
                            dOutsideSamplePointOffset = (side * dMyOutsideSamplePointOffsetTarget) - Origin.Offset - dWidth;
                        }
                    }
                }

                // Slope / Elevation Tolerance
                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.UpperSlopeTolerance, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dUpTolParam))
                {
                    // Tolerances keep their sign through side, so the slope bounds below mirror
                    // with the desired slope.
                    dUpperTol = side * dUpTolParam;
                }

                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LowerSlopeTolerance, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dLowTolParam))
                {
                    dLowerTol = side * dLowTolParam;
                }

                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.ConstantMillDepth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMillDepthParam))
                {
                    dMillDepth = dMillDepthParam;
                }

                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.MaximumMillDepth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMaximumMillDepthParam))
                {
                    // Depth limits and overlay depth are taken as magnitudes. A negative input
                    // acts like its positive value.
                    dMaximumMillDepth = Math.Abs(dMaximumMillDepthParam);
                }

                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.MinimumMillDepth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMinimumMillDepthParam))
                {
                    dMinimumMillDepth = Math.Abs(dMinimumMillDepthParam);
                }

                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.MinimumOverbuildDepth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMinimumOverbuildDepthParam))
                {
                    dMinimumOverbuildDepth = Math.Abs(dMinimumOverbuildDepthParam);
                }

                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.MaximumOverbuildDepth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMaximumOverbuildDepthParam))
                {
                    dMaximumOverbuildDepth = Math.Abs(dMaximumOverbuildDepthParam);
                }

                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.OverlayDepth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dOverlayDepthParam))
                {
                    dOverlayDepth = Math.Abs(dOverlayDepthParam);
                }

                if (Mode == SaMode.Layout)
                {
                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaElevationToSurface, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMyLayoutDeltaElevationToSurface))
                    {
                        extraOffset = dMyLayoutDeltaElevationToSurface;
                    }

                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutSurfaceSlope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out double dMyLayoutSlope))
                    {
                        dLayoutSlope = dMyLayoutSlope * side;
                    }
                }

                // True anchors the overlay top to the insertion point elevation. False uses a
                // fixed OverlayDepth above the mill or overbuild.
                bool OverlayAnchorMode = SaRtUtils.ParseBool()(SaRtUtils.GetParamValue()(this.OverlayToInsertionPoint, GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()()), null);

                // Mill Slope Range Calculation
                double dMySlopeLowerBound = desiredSlope - dLowerTol;
                double dMySlopeUpperBound = desiredSlope + dUpperTol;

                // Surface elevation at the inside edge
                double dSurfaceInitialElevation = Mode == SaMode.Layout ? this.Origin.Elevation - extraOffset : SaRtUtils.GetElevationOnSurface()(this.TargetSurface, this.Origin.Offset);

                // Surface elevation at the outside edge
                double dReferencePointElevation = Mode == SaMode.Layout ?
                    dSurfaceInitialElevation + (dWidth * dLayoutSlope) :
                    SaRtUtils.GetElevationOnSurface()(this.TargetSurface, this.Origin.Offset + dWidth);

                // The sampled points lie on the existing surface at the inside and outside edges
                // of the width, not at the sample offsets.
                pntSampledInside.Elevation = dSurfaceInitialElevation;
                pntSampledInside.Offset = Origin.Offset;

                pntSampledOutside.Elevation = dReferencePointElevation;
                pntSampledOutside.Offset = Origin.Offset + dWidth;

                // Add the intermediate surface points to the sampled surface link.
                if (Mode != SaMode.Layout)
                {
                    Func<Point, bool> pointPredicate = null;
                    IEnumerable<Point> SurfacePoints = SaRtUtils.GetSurfacePoints()(TargetSurface, GetParentSubassembly(), pntSampledInside.Offset, pntSampledOutside.Offset);

                    // At least two surface points are needed for any interior vertices to exist.
                    // The first and last points coincide with the sampled end points and are
                    // dropped.
                    if (SurfacePoints.Count() > 1)
                    {
                        // Orient the surface points in the direction of the sampled surface link
                        if ((lnkSampledSurface.P0.Offset > lnkSampledSurface.P1.Offset && SurfacePoints.First().X < SurfacePoints.Last().X) ||
                            (lnkSampledSurface.P0.Offset < lnkSampledSurface.P1.Offset && SurfacePoints.First().X > SurfacePoints.Last().X))
                        {
                            // The surface points are reversed to run from P0 to P1 of the sampled
                            // link, so the midpoints are added in link order.
                            SurfacePoints = SurfacePoints.Reverse();
                        }

                        var survPointsToStudy = SurfacePoints.Where(pointPredicate ?? (pointPredicate = p =>
                            p != SurfacePoints.First() && p != SurfacePoints.Last()));

                        var surfacePoints = survPointsToStudy.Select(p =>
                        {
                            var surfacePoint = new SaPointBase
                            {
                                Id = -2,
                                IsDeferred = true,
                                GeometryId = this.GeometryId
                            };
                            surfacePoint.SetGeom(this);
                            surfacePoint.Codes = string.Empty;
                            surfacePoint.IsHidden = true;
                            surfacePoint.FromPoint(p);
                            // Midpoints exist only when both ends of the sampled link and the link
                            // itself exist.
                            surfacePoint.Exists = lnkSampledSurface.P0.Exists && lnkSampledSurface.P1.Exists && lnkSampledSurface.Exists;
                            return surfacePoint;
                        });

                        if (surfacePoints != null && surfacePoints.Count() > 0)
                        {
                            lnkSampledSurface.AddMidpoints(surfacePoints.Cast<ISaPointBase>().ToArray());
                            // The midpoints use Id -2, are hidden and deferred, and are appended
                            // to the emitted points.
                            Points = Points.Union(surfacePoints.Cast<ISaPointBase>().ToArray());
                        }
                    }
                }

                // Surface elevations at the inside and outside sample points
                double dInsideSampleElevation = Mode == SaMode.Layout ?
                    this.Origin.Elevation - extraOffset + (dInsideSamplePointOffset * dLayoutSlope) :
                    SaRtUtils.GetElevationOnSurface()(this.TargetSurface, this.Origin.Offset + dInsideSamplePointOffset);

                double dOutsideSampleElevation = Mode == SaMode.Layout ?
                    dSurfaceInitialElevation + (dWidth * dLayoutSlope) + (dOutsideSamplePointOffset * dLayoutSlope) :
                    SaRtUtils.GetElevationOnSurface()(this.TargetSurface, this.Origin.Offset + dWidth + dOutsideSamplePointOffset);

                // The run spans from the inside sample point to the outside sample point. For
                // example, width 10 with both offsets 0 gives a run of 10; an elevation drop of
                // 0.2 then gives a slope of -0.02.
                double dSampleRun = dOutsideSamplePointOffset - dInsideSamplePointOffset + dWidth;

                // Delta Slope
                double dDeltaSlope = dSampleRun == 0 ? double.NaN : (dOutsideSampleElevation - dInsideSampleElevation) / dSampleRun;

                // Sampled Slope Overlay Variable
                SaRtUtils.SetVariableValue()(this.SampledSlopeVariableName, dDeltaSlope, psa);

                // Only NoFail, SampledSlopeIsNaN and MaxOverbuildNotAchievable are assigned below.
                FailureReasons IsSolutionFound = FailureReasons.NoFail;

                // Upper Inside Point Codes
                var innerCodes = SaRtUtils.GetParamValue()(PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                // Codes are resolved and assigned before the solution branches, so they are
                // present even when the geometry is later marked as not existing.
                pntOrigin.Codes = innerCodes;

                // Outer Codes
                var outerCodes = SaRtUtils.GetParamValue()(this.UpperOutsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                pntUpperOutside.Codes = outerCodes;

                // Lower Outside Point Codes
                var Codes_LowerOutside = SaRtUtils.GetParamValue()(this.LowerOutsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                pntLowerOutside.Codes = Codes_LowerOutside;

                // Lower Inside Point Codes
                var Codes_LowerInside = SaRtUtils.GetParamValue()(this.LowerInsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                pntLowerInside.Codes = Codes_LowerInside;

                // Mill Surface Inside Point Codes
                var Codes_MillInside = SaRtUtils.GetParamValue()(this.MillSurfaceInsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                pntMillInside.Codes = Codes_MillInside;

                // Mill Surface Outside Point Codes
                var Codes_MillOutside = SaRtUtils.GetParamValue()(this.MillSurfaceOutsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                pntMillOutside.Codes = Codes_MillOutside;

                // Sampled Surface Inside Point Codes
                var Codes_SampledInside = SaRtUtils.GetParamValue()(this.SampledSurfaceInsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                pntSampledInside.Codes = Codes_SampledInside;

                // Sampled Surface Outside Point Codes
                var Codes_SampledOutside = SaRtUtils.GetParamValue()(this.SampledSurfaceOutsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                pntSampledOutside.Codes = Codes_SampledOutside;

                // Upper Link
                var Codes_LinkUpper = SaRtUtils.GetParamValue()(this.UpperLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                lnkUpper.Codes = Codes_LinkUpper;

                // Outside Link
                var Codes_LinkOutside = SaRtUtils.GetParamValue()(this.OutsideLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                lnkOutside.Codes = Codes_LinkOutside;

                // Lower Link
                var Codes_LinkLower = SaRtUtils.GetParamValue()(this.LowerLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                lnkLower.Codes = Codes_LinkLower;

                // Inner Link
                var Codes_LinkInner = SaRtUtils.GetParamValue()(this.InsideLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                lnkInside.Codes = Codes_LinkInner;

                // Mill Surface Link
                var Codes_LinkMill = SaRtUtils.GetParamValue()(this.MillSurfaceLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                lnkMillSurface.Codes = Codes_LinkMill;

                // Sampled Surface Link
                var Codes_LinkSampled = SaRtUtils.GetParamValue()(this.SampledSurfaceLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                lnkSampledSurface.Codes = Codes_LinkSampled;

                // Overlay Shape Codes
                var Codes_Shape = SaRtUtils.GetParamValue()(this.OverlayShapeCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), this.Origin.Id, SaRtUtils.GetSide()());
                shpOverlay.Codes = Codes_Shape;

                // Solution Finding Logic
                bool bSolutionFound = false;
                var desSlope = desiredSlope;
                // A NaN sampled slope leaves all points at the origin, and the failure block then
                // hides them.
                if (double.IsNaN(dDeltaSlope))
                {
                    IsSolutionFound = FailureReasons.SampledSlopeIsNaN;
                }
                // If sampled slope is within range, use the sampled slope to mill
                else if (MillOverlayUtils.IsInRange(dDeltaSlope, dMySlopeLowerBound, dMySlopeUpperBound))
                {
                    // When the existing slope is already within tolerance, the mill follows the
                    // existing slope at a constant depth rather than the desired slope.
                    desSlope = dDeltaSlope;
                    bSolutionFound = true;

                    if (bPreDefinedMillDepth)
                    {
                        // A valid inside override replaces ConstantMillDepth. Its sign is dropped
                        // by the Math.Abs call that follows.
                        dMillDepth = dInsideMillingDepth;
                    }

                    // Please do not use the side parameter in these calculations.  The SlopeLB and SlopeUB variables negate the direction for LHS geometry.
                    dMillDepth = Math.Abs(dMillDepth);
                    pntMillInside.Offset = Origin.Offset;
                    pntMillInside.Elevation = dSurfaceInitialElevation - dMillDepth;

                    pntMillOutside.Offset = Origin.Offset + dWidth;
                    pntMillOutside.Elevation = pntMillInside.Elevation + (dWidth * desSlope);

                    // Set overlay point based on AnchorOverlay option.
                    double dMyElevationOut = 0;
                    if (OverlayAnchorMode)
                    {
                        // With insertion-point anchoring, the overlay thickness is the full height
                        // from the mill up to the origin elevation, so the top meets the insertion
                        // point.
                        dMyElevationOut = Math.Abs(this.Origin.Elevation - pntMillInside.Elevation);
                    }
                    else
                    {
                        dMyElevationOut = Math.Abs(dOverlayDepth);
                    }
                    // Overlay points
                    var overlayVct = new Vector(0, dMyElevationOut);

                    // Mill points
                    pntLowerInside.FromPoint(pntMillInside.ToPoint());
                    pntLowerOutside.FromPoint(pntMillOutside.ToPoint());

                    // Upper points
                    pntUpperOutside.FromPoint(pntLowerOutside.ToPoint() + overlayVct);
                    // The overlay is a uniform vertical thickness over the milled line, so its top
                    // runs parallel to the mill.
                    pntOrigin.FromPoint(pntLowerInside.ToPoint() + overlayVct);
                }
                // Check for ability to place slope within max mill/min mill depth parameters
                else
                {
                    // Delta Slope
                    var dInSlope = dDeltaSlope - desiredSlope;
                    // This is the depth difference across the width needed to turn the existing
                    // slope into the desired slope. For example, width 10, sampled -0.04 and
                    // desired -0.02 give 0.2.
                    var dAbsInSlope = Math.Abs(dWidth * dInSlope);
                    // Absolute delta mill depth
                    var dAbsDelMill = dMaximumMillDepth - dMinimumMillDepth;
                    // The correction fits when it is no more than the allowed depth range. With
                    // the defaults, that range is 1.0 - 0.1 = 0.9.
                    if (dAbsInSlope <= dAbsDelMill)
                    {
                        double dOptimAngle = double.NaN;
                        if ((dWidth > 0 && dDeltaSlope < dMySlopeLowerBound) ||
                            (dWidth < 0 && dDeltaSlope > dMySlopeLowerBound))
                        {
                            // The surface falls faster than desired, so the inside is milled
                            // deeper. In the example, the inside depth is 0.1 + 0.2 = 0.3. The
                            // mill line drops 0.2 over the width while the surface drops 0.4, so
                            // the outside depth ends at the minimum of 0.1.
                            dOptimAngle = dMinimumMillDepth + dAbsInSlope;
                        }
                        else
                        {
                            // Otherwise the inside sits at minimum depth and the outside becomes
                            // the deeper end.
                            dOptimAngle = dMinimumMillDepth;
                        }

                        pntMillInside.Offset = Origin.Offset;
                        pntMillInside.Elevation = pntSampledInside.Elevation - dOptimAngle;
                        pntMillOutside.Offset = pntMillInside.Offset + dWidth;
                        // In this branch the mill line runs exactly at the desired slope.
                        pntMillOutside.Elevation = pntMillInside.Elevation + (dWidth * desSlope);

                        // Set overlay point based on AnchorOverlay option
                        double dMyElevationOut = 0;
                        if (OverlayAnchorMode)
                        {
                            dMyElevationOut = Math.Abs(this.Origin.Elevation - pntMillInside.Elevation);
                        }
                        else
                        {
                            dMyElevationOut = Math.Abs(dOverlayDepth);
                        }

                        pntLowerInside.FromPoint(pntMillInside.ToPoint());
                        pntLowerOutside.FromPoint(pntMillOutside.ToPoint());
                        var overlayOffsetVct = new Vector(0, dMyElevationOut);
                        pntOrigin.FromPoint(pntLowerInside.ToPoint() + overlayOffsetVct);
                        pntUpperOutside.FromPoint(pntLowerOutside.ToPoint() + overlayOffsetVct);
                    }
                    else
                    {
                        double dOptimAngle = double.NaN;
                        double dMyOptimAngle = double.NaN;
                        if ((dWidth > 0 && dDeltaSlope < dMySlopeLowerBound) ||
                            (dWidth < 0 && dDeltaSlope > dMySlopeLowerBound))
                        {
                            // The needed correction exceeds the depth range. One edge is milled to
                            // the maximum depth and the other to the minimum depth, so the mill
                            // slope gets as close as possible to the desired slope.
                            dOptimAngle = dMaximumMillDepth;
                            dMyOptimAngle = dMinimumMillDepth;
                        }
                        else
                        {
                            dOptimAngle = dMinimumMillDepth;
                            dMyOptimAngle = dMaximumMillDepth;
                        }

                        pntMillInside.Offset = Origin.Offset;
                        pntMillInside.Elevation = pntSampledInside.Elevation - dOptimAngle;
                        pntMillOutside.Offset = Origin.Offset + dWidth;
                        pntMillOutside.Elevation = pntSampledOutside.Elevation - dMyOptimAngle;

                        // Slope check for overbuild
                        var dNewDeltaSlope = (pntMillOutside.Elevation - pntMillInside.Elevation) / dWidth;
                        double dExtraLow = 0;
                        double dExtraHigh = 0;
                        // The slope still missing after milling is made up by an overbuild wedge.
                        // Its height difference across the width is abs(width times dSlopeDiff).
                        var dSlopeDiff = dNewDeltaSlope - desiredSlope;
                        // This test matches the one used for depth selection, so the thicker end
                        // of the wedge follows the side that still needs raising.
                        if ((dWidth > 0 && dDeltaSlope < dMySlopeLowerBound) ||
                            (dWidth < 0 && dDeltaSlope > dMySlopeLowerBound))
                        {
                            dExtraLow = dMinimumOverbuildDepth;
                            dExtraHigh = dMinimumOverbuildDepth + Math.Abs(dWidth * dSlopeDiff);
                        }
                        else
                        {
                            dExtraHigh = dMinimumOverbuildDepth;
                            dExtraLow = dMinimumOverbuildDepth + Math.Abs(dWidth * dSlopeDiff);
                        }

                        // Overbuild offsets
                        var overlayVctLow = new Vector(0, dExtraLow);
                        var overlayVctHigh = new Vector(0, dExtraHigh);

                        // Mill points
                        pntLowerInside.FromPoint(pntMillInside.ToPoint() + overlayVctLow);
                        // The lower overlay points sit on top of the overbuild. The overbuild
                        // raises the mill line to the desired slope before the uniform overlay is
                        // added.
                        pntLowerOutside.FromPoint(pntMillOutside.ToPoint() + overlayVctHigh);

                        // Set overlay point base on AnchorOverlay option
                        double dMyElevationOut = 0;

                        if (OverlayAnchorMode)
                        {
                            // Here anchoring measures from the overbuild top, not from the mill
                            // surface.
                            dMyElevationOut = Math.Abs(this.Origin.Elevation - pntLowerInside.Elevation);
                        }
                        else
                        {
                            dMyElevationOut = Math.Abs(dOverlayDepth);
                        }

                        // Overlay points
                        var overlayVct = new Vector(0, dMyElevationOut);

                        pntOrigin.FromPoint(pntLowerInside.ToPoint() + overlayVct);
                        pntUpperOutside.FromPoint(pntLowerOutside.ToPoint() + overlayVct);
                        // Only the thicker end of the wedge is checked against the maximum
                        // overbuild. When this fails, the computed geometry is hidden below.
                        if (Math.Max(dExtraLow, dExtraHigh) > dMaximumOverbuildDepth)
                        {
                            IsSolutionFound = FailureReasons.MaxOverbuildNotAchievable;
                        }
                    }
                }

                // EvaluateOutputs
                bool bShapeIsFixed = true;
                if (IsSolutionFound != FailureReasons.NoFail)
                {
                    bShapeIsFixed = false;
                    // On any failure, every emitted element, including surface midpoints, is
                    // marked as not existing, and only the failure name and SolutionFound are
                    // reported.
                    foreach (var geom in Points.Cast<ISaGeometryBase>().Union(Links.Cast<ISaGeometryBase>()).Union(
                        Shapes.Cast<ISaGeometryBase>()))
                    {
                        geom.Exists = false;
                    }

                    // Failure Mode
                    string FailureModeMessage = IsSolutionFound.ToString().Split(".".ToCharArray()).Last();
                    SaRtUtils.SetVariableValue()(this.FailureModeVariableName, FailureModeMessage, psa);
                }
                else
                {
                    // Slope Variable
                    SaRtUtils.SetVariableValue()(this.SlopeVariableName, desSlope * side, psa);

                    // Milled depth below the sampled surface at the outside edge
                    SaRtUtils.SetVariableValue()(this.OutsideMillingDepthVariableName, Math.Abs(pntSampledOutside.Elevation - pntMillOutside.Elevation), psa);

                    // Slope is in Desired Tolerance
                    SaRtUtils.SetVariableValue()(this.IsInToleranceVariableName, bSolutionFound, psa);
                }

                // Solution is found
                SaRtUtils.SetVariableValue()(this.SolutionFoundVariableName, bShapeIsFixed, psa);
            }

            // The result is always true. Failures are reported through the Exists flags and output
            // variables instead of the return value.
            return true;
        }
    }
}
