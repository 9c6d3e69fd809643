/*
 * Builds a pipe cross-section as a ring of points around a centre: one named point at each
 * quadrant, deferred midpoints between them, and four links. GetGeometry takes the size, shape and
 * centre either from the layout parameters or from the pipe properties resolved through the
 * runtime utilities, and it writes chosen dimensions back to variables. It then walks the radial
 * points in increasing angle from the right quadrant, opening and closing a link at each quadrant.
 * The id getters, setters and offset methods keep the four point ids and the four link ids in the
 * same order that this walk produces.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using CdRtAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [GeometrySubcategory("Pipes")]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.Pipe)]
    public class Pipe : PointGeometryBase, IComplexGeom, IRequiresSetDefaultValuesInEditor
    {
        /// <summary>
        /// Every quadrant point id and link id starts as "-1", and every code list, target and
        /// postback name starts empty. GetGeometry parses the ids with int.Parse, so they must hold
        /// integer text by the time geometry is built.
        /// </summary>
        public Pipe()
        {
            this.LeftQuadrantPointId = "-1";
            this.TopQuadrantPointId = "-1";
            this.BottomQuadrantPointId = "-1";

            this.LeftQuadrantPointCodes = string.Empty;
            this.TopQuadrantPointCodes = string.Empty;
            this.BottomQuadrantPointCodes = string.Empty;

            this.BottomRightQuadrantLinkId = "-1";
            this.BottomLeftQuadrantLinkId = "-1";
            this.TopRightQuadrantLinkId = "-1";
            this.TopLeftQuadrantLinkId = "-1";

            this.PipeLinkCodes = string.Empty;

            // LayoutRadius, LayoutDeltaOffset and LayoutDeltaElevation are read only in Layout
            // mode, where each is resolved through GetParamValue before parsing.
            this.LayoutRadius = "0.5";
            this.PipeOffsetTarget = string.Empty;

            this.WidthOut = string.Empty;
            this.HeightOut = string.Empty;
            
            this.LayoutDeltaElevation = "0";
            this.LayoutDeltaOffset = "0";
            
            //- Number of segemnts determines how many geometry points are rendered to the project file
            //- for a circular cross section pipe.
            this.NumSegs = "16";

            InsideWidthOut = string.Empty;
            InsideHeightOut = string.Empty;
        }

        /// <summary>
        /// Replaces the constructor's segment count of 16 with the tessellation division count from
        /// application settings.
        /// </summary>
        public void SetDefaultValues()
        {
            this.NumSegs = Settings.Default.CurveLinkTessNumDivisions.ToString();
        }

        //****************************************************************************

        [Param("Left Quadrant Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LeftQuadrantPointId { get; set; }

        [Param("Top Quadrant Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string TopQuadrantPointId { get; set; }

        [Param("Bottom Quadrant Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string BottomQuadrantPointId { get; set; }
        //--------------------------------------
        [Param("Left Quadrant Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LeftQuadrantPointCodes { get; set; }
        //--------------------------------------
        [Param("Top Quadrant Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string TopQuadrantPointCodes { get; set; }
        //--------------------------------------
        [Param("Bottom Quadrant Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string BottomQuadrantPointCodes { get; set; }
        //--------------------------------------
        [Param("Bottom Right Quadrant Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string BottomRightQuadrantLinkId { get; set; }

        [Param("Bottom Left Quadrant Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string BottomLeftQuadrantLinkId { get; set; }

        [Param("Top Right Quadrant Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string TopRightQuadrantLinkId { get; set; }

        [Param("Top Left Quadrant Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string TopLeftQuadrantLinkId { get; set; }
        //--------------------------------------
        [Param("Pipe Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string PipeLinkCodes { get; set; }
        //--------------------------------------
        [Param("Layout Radius", ParamAttribute.ParamTypeEnum.LayoutDistance, Category = "Layout Geometry")]
        public string LayoutRadius { get; set; }
        //--------------------------------------
        [Param("Pipe Offset Target", ParamAttribute.ParamTypeEnum.PipeOffsetTarget, Category = "Target Parameters")]
        public string PipeOffsetTarget { get; set; }
        //--------------------------------------
        [Param("Set Width Or Diameter Variable", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string WidthOut { get; set; }
        //--------------------------------------
        [Param("Set Height Variable", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string HeightOut { get; set; }
        //--------------------------------------
        [Param("Set Inside Width Or Diameter Variable", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string InsideWidthOut { get; set; }
        //--------------------------------------
        [Param("Set Inside Height Variable", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string InsideHeightOut { get; set; }

        [Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }

        [Param("Number of Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
        public string NumSegs { get; set; }
        //--------------------------------------
        //****************************************************************************

        public override IEnumerable<string> FindErrors()
        {
            // When the pipe offset target is blank, its message is added ahead of the base errors,
            // so it comes first whenever it is present.
            List<string> Errors = new List<string>();

            IEnumerable<string> BaseErrors = base.FindErrors();
            
            if (this.PipeOffsetTarget.Trim() == string.Empty)
            {
                Errors.Add(Properties.Resources.RequiredPipeOffsetTargetNotSpecified);
            }

            if ((BaseErrors != null) && (BaseErrors.Count() > 0))
            {
                Errors.AddRange(BaseErrors);
            }

            return Errors;
        }

        //--------------------------------------------------
        //- Overrides from GeometryBase
        //--------------------------------------------------
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Pipe;
        }

        /// <summary>
        /// Returns true on every path that completes. Points and Links come back as lists and
        /// Shapes comes back as null. When the reference point does not exist and Mode is not
        /// Layout, no dimensions are read, the centre stays at (0,0), and every emitted point and
        /// link carries Exists = false.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool Result = true;

            string PipeOffsetTargetOut = this.PipeOffsetTarget;
            double Width = 0.0;
            double Height = 0.0;
            double InsideWidth = 0.0;
            double InsideHeight = 0.0;
            Point Coordinates = new Point();
            PipeCrossSectionShapeEnum Shape = PipeCrossSectionShapeEnum.Undefined;

            double NoOfDivisions = ConversionUtils.ParseDouble(this.NumSegs);

            // NumSegs counts divisions per quarter turn, because RotationInc = π / (2·N). The
            // default of 16 gives π/32 ≈ 0.098 rad between points and a matching tolerance of half
            // that, ≈ 0.049 rad. These two values are kept only on the four-point fallback path;
            // CalculatePipeGeometry overwrites both whenever it runs.
            double RotationInc = Math.PI / (2 * NoOfDivisions);
            double CircumferentialTolerance = RotationInc/2;

            // side multiplies every horizontal offset below, both the layout delta and each radial
            // vector, so a negative side mirrors the pipe left to right.
            double side = SaRtUtils.GetSide()();

            bool ExistsOrNotFromRef;

            // ExistsOrNotFromRef decides three things below: whether pipe properties are fetched
            // outside Layout mode, whether the full ring or the four-point fallback is built, and
            // the Exists flag on every emitted point and link.
            ISaPointBase RefPointObj = SaRtUtils.GetRefPoint()(this.RefPoint, out ExistsOrNotFromRef);
                        
            // Layout mode ignores the pipe properties and sizes the pipe from LayoutRadius. It
            // runs even when the reference point does not exist.
            if (Mode == SaMode.Layout)
            {
                // If in Layout mode ...
                //  ... just use dummy pipe dimensions and locations on geometry
                double defLayoutRadius;

                // If the resolved radius text does not parse, 1.0 is used. PointId is parsed with
                // int.Parse here, so a non-integer PointId throws before any geometry is built.
                if (!ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutRadius, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.PointId), side), out defLayoutRadius))
                {
                    defLayoutRadius = 1.0;
                }

                // Width and Height both take the radius value itself, and the inside dimensions
                // are 85% of it. With the default of 0.5, the outside is 0.5 by 0.5 and the inside
                // is 0.425 by 0.425.
                Width = defLayoutRadius;                               
                Height = Width;

                InsideWidth = 0.85 * defLayoutRadius;
                InsideHeight = InsideWidth;

                // The delta offset and delta elevation are resolved the same way as the radius,
                // but the code supplies no default of its own if parsing fails.
                Vector defaultLayoutOffset = new Vector(ConversionUtils.ParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.PointId), side)), 
                    ConversionUtils.ParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.PointId), side)));
                // Only the horizontal delta is mirrored by side; the elevation keeps its sign. For
                // example, a delta of (2, -1) with side -1 puts the centre at the reference point
                // plus (-2, -1).
                defaultLayoutOffset.X *= side;

                Coordinates = RefPointObj.ToPoint() + defaultLayoutOffset;
                
                Shape = PipeCrossSectionShapeEnum.Circular; // This is a dummy "circular" geom for now
            }
            else if (ExistsOrNotFromRef)
            {
                // Otherwise, pull the pipe-geom parameters from the brimeto subsystem's pipe library per the Pipe Offset Target defn

                SaRtUtils.GetPipeProperties()(PipeOffsetTargetOut, GetParentSubassembly(), SaRtUtils.GetCurrentStation()(), Mode, (side > 0),
                    out Width, out Height, out InsideWidth, out InsideHeight, out Shape, out Coordinates);

                // Each postback is written only when its variable name is non-blank, and only in
                // this branch, so Layout mode never sets these variables.
                if (this.WidthOut.Trim() != String.Empty)
                {
                    SaRtUtils.SetVariableValue()(this.WidthOut, Width, GetParentSubassembly());
                }

                if (this.HeightOut.Trim() != String.Empty)
                {
                    SaRtUtils.SetVariableValue()(this.HeightOut, Height, GetParentSubassembly());
                }

                if (this.InsideWidthOut.Trim() != String.Empty)
                {
                    SaRtUtils.SetVariableValue()(this.InsideWidthOut, InsideWidth, GetParentSubassembly());
                }

                if (this.InsideHeightOut.Trim() != String.Empty)
                {
                    SaRtUtils.SetVariableValue()(this.InsideHeightOut, InsideHeight, GetParentSubassembly());
                }
            }

            // Initialize the output point and link collections
            Points = new List<ISaPointBase>();
            Links = new List<ISaLinkBase>();
            // No shapes are produced, and callers get null rather than an empty collection.
            Shapes = null;




            // Now lay out the pipe geometry ... we will take the Cross Section width/height and instantiate it around the coordinates as if the
            // coordinates are the center of gravity for that cross section, in plain view

            List<RadialPoint> RadialPoints = new List<RadialPoint>();
                       
            #region Calculate Points relative to the (0,0) Origin
            
            // Layout mode always builds the full ring. A non-existent reference outside Layout
            // mode falls through to the four-point fallback.
            if ((Mode == SaMode.Layout) || ExistsOrNotFromRef)
            {
                bool ErrorDuringComputationInvolvingShape=false;

                // Because CalculatePipeGeometry overwrites RotationInc and
                // CircumferentialTolerance, the quadrant matching below uses the helper's
                // tolerance rather than the one computed from NumSegs.
                RadialPoints = 
                    GsaGeometryHelper.CalculatePipeGeometry(Width, Height, Shape, NoOfDivisions, out ErrorDuringComputationInvolvingShape, out RotationInc, out CircumferentialTolerance).ToList();

                // An unsupported shape is reported through PostError but does not stop the method:
                // whatever points the helper returned are still laid out.
                if (ErrorDuringComputationInvolvingShape)
                {
                    SaRtUtils.PostError()(string.Format("Unsupported pipe shape: {0}", Shape.ToString()));
                }
            }
            else
            {
                // Simply lay out 4 points centered around the origin at 90 degree increments
                for (var i = 0.0; i < 4.0; i++)
                {
                    // The fallback angles are exactly 0, π/2, π and 3π/2, so each point lands in
                    // one quadrant branch and no midpoints are produced.
                    RadialPoints.Add(new RadialPoint(i * Math.PI / 2, 0.0));
                }
            }
            #endregion

            // From the RadialPoints, create Point objects. Also, create the appropriate code list array per which
            // point id is being created.
            SaLinkBase CurrentLink = null;

            // We're going to start at the Right quadrant and go counter-clockwise around the pipe spitting out coordinates.
            SaPointBase CurrentPoint;
            // The first radial point must have theta exactly 0. That branch creates the first
            // link, and every other branch uses CurrentLink, which is null until then. A link is
            // opened at one quadrant point as P0 and closed at the next quadrant as P1.
            foreach (RadialPoint Pipept in RadialPoints)
            {
                CurrentPoint = new SaPointBase();

                // Rotating the quadrant points clockwise on the horizontal, but that doesn't jive with the layout mode which shows
                // things pointing left. so... multiply by side for an immediate reorientation.
                Vector PipepointVector = Pipept.ToVector();
                // The radial offset is mirrored horizontally by side before it is added to the
                // centre. With side -1, a point at (0.5, 0) from the centre lands at (-0.5, 0).
                PipepointVector.X *= side; 
                Point AbsPt = Coordinates + PipepointVector;

                CurrentPoint.PointType = PointTypeEnum.Normal;
                CurrentPoint.GeometryId = this.GeometryId;
                CurrentPoint.SetGeom(this);
                CurrentPoint.FromPoint(AbsPt);
                CurrentPoint.Exists = ExistsOrNotFromRef; 

                // theta 0 is compared exactly, while the other quadrants are matched within
                // CircumferentialTolerance. The right quadrant point takes the inherited PointId
                // and PointCodes and opens the TopRight link.
                if (Pipept.theta == 0)
                {
                    CurrentPoint.Id = int.Parse(this.PointId);
                    CurrentPoint.Codes = SaRtUtils.GetParamValue()(this.PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), CurrentPoint.Id, side);
                   
                    CurrentLink = new SaLinkBase();
                    CurrentLink.Id = int.Parse(this.TopRightQuadrantLinkId);
                    CurrentLink.P0 = CurrentPoint;
                    CurrentLink.GeometryId = this.GeometryId;
                    CurrentLink.Exists = ExistsOrNotFromRef; 
                    CurrentLink.Codes = SaRtUtils.GetParamValue()(this.PipeLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), CurrentPoint.Id, side);
                }
                else if(GsaGeometryHelper.FuzzyEquals(Pipept.theta, Math.PI / 2.0, CircumferentialTolerance))
                {
                    // At the top quadrant, the TopRight link is closed and stored, and the TopLeft
                    // link is opened from this point. The left and bottom branches repeat the
                    // pattern with the next pair of links.
                    CurrentPoint.Id = int.Parse(this.TopQuadrantPointId);
                    CurrentPoint.Codes = SaRtUtils.GetParamValue()(this.TopQuadrantPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), CurrentPoint.Id, side);

                    CurrentLink.P1 = CurrentPoint;
                    ((List<ISaLinkBase>)Links).Add(CurrentLink);
                    
                    CurrentLink = null;
                    CurrentLink = new SaLinkBase();
                    CurrentLink.Id = int.Parse(this.TopLeftQuadrantLinkId);
                    CurrentLink.P0 = CurrentPoint;
                    CurrentLink.GeometryId = this.GeometryId;
                    CurrentLink.Exists = ExistsOrNotFromRef; 
                    CurrentLink.Codes = SaRtUtils.GetParamValue()(this.PipeLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), CurrentPoint.Id, side);
                }
                else if (GsaGeometryHelper.FuzzyEquals(Pipept.theta, Math.PI, CircumferentialTolerance))
                {
                    // Closes TopLeft at the left quadrant and opens BottomLeft from it.
                    CurrentPoint.Id = int.Parse(this.LeftQuadrantPointId);
                    CurrentPoint.Codes = SaRtUtils.GetParamValue()(this.LeftQuadrantPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), CurrentPoint.Id, side);

                    CurrentLink.P1 = CurrentPoint;
                    ((List<ISaLinkBase>)Links).Add(CurrentLink);
                    
                    CurrentLink = null;
                    CurrentLink = new SaLinkBase();
                    CurrentLink.Id = int.Parse(this.BottomLeftQuadrantLinkId);
                    CurrentLink.P0 = CurrentPoint;
                    CurrentLink.GeometryId = this.GeometryId;
                    CurrentLink.Exists = ExistsOrNotFromRef; 
                    CurrentLink.Codes = SaRtUtils.GetParamValue()(this.PipeLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), CurrentPoint.Id, side);
                }
                else if(GsaGeometryHelper.FuzzyEquals(Pipept.theta, 3.0 * (Math.PI / 2), CircumferentialTolerance))
                {                    
                    // Closes BottomLeft and opens BottomRight, which stays open until after the
                    // loop.
                    CurrentPoint.Id = int.Parse(this.BottomQuadrantPointId);
                    CurrentPoint.Codes = SaRtUtils.GetParamValue()(this.BottomQuadrantPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), CurrentPoint.Id, side);
                    
                    CurrentLink.P1 = CurrentPoint;
                    ((List<ISaLinkBase>)Links).Add(CurrentLink);
                    
                    CurrentLink = null;
                    CurrentLink = new SaLinkBase();
                    CurrentLink.Id = int.Parse(this.BottomRightQuadrantLinkId);
                    CurrentLink.P0 = CurrentPoint;
                    CurrentLink.GeometryId = this.GeometryId;
                    CurrentLink.Exists = ExistsOrNotFromRef; 
                    CurrentLink.Codes = SaRtUtils.GetParamValue()(this.PipeLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), CurrentPoint.Id, side);
                }
                else
                {
                    // Points between quadrants are marked deferred and attached as midpoints of
                    // the currently open link. They are still added to Points in ring order.
                    CurrentPoint.IsDeferred = true;
                    //Everything in between is a midpoint ...
                    CurrentLink.AddMidpoint(CurrentPoint);                    
                }
                ((List<ISaPointBase>)Points).Add(CurrentPoint);
            }

            // Make sure we link the last to end back to the beginning
            CurrentLink.P1 = ((SaLinkBase)Links.First()).P0;
            ((List<ISaLinkBase>)Links).Add(CurrentLink);

            // By here the open BottomRight link has been closed onto the first link's start, the
            // right quadrant point, which gives links in TopRight, TopLeft, BottomLeft,
            // BottomRight order. Result is never set to false.
            return Result;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Ids are listed right, top, left, bottom, the same order in which SetMyPointIds assigns
        /// them.
        /// </summary>
        public override List<string> GetMyPointIds()
        {            
            return (new string[] { this.PointId.ToString(), this.TopQuadrantPointId.ToString(), 
                                    this.LeftQuadrantPointId.ToString(), this.BottomQuadrantPointId.ToString() }).ToList();
        }

        /// <summary>
        /// The base call handles PointId, and the other three follow the seed: seed 10 gives top
        /// 11, left 12 and bottom 13.
        /// </summary>
        public override void SetMyPointIds(int seed)
        {
            base.SetMyPointIds(seed);
            this.TopQuadrantPointId = (seed + 1).ToString();
            this.LeftQuadrantPointId = (seed + 2).ToString();
            this.BottomQuadrantPointId = (seed + 3).ToString();
        }

        /// <summary>
        /// The order matches the ring walk and SetMyLinkIds: TopRight, TopLeft, BottomLeft,
        /// BottomRight.
        /// </summary>
        public override List<string> GetMyLinkIds()
        {
            return (new string[] { this.TopRightQuadrantLinkId, this.TopLeftQuadrantLinkId, this.BottomLeftQuadrantLinkId, this.BottomRightQuadrantLinkId}).ToList();
        }

        /// <summary>
        /// Assigns consecutive ids from seed in ring order; for example, seed 20 gives 20, 21, 22
        /// and 23.
        /// </summary>
        public override void SetMyLinkIds(int seed)
        {
            this.TopRightQuadrantLinkId   = (seed).ToString();
            this.TopLeftQuadrantLinkId    = (seed + 1).ToString();
            this.BottomLeftQuadrantLinkId = (seed + 2).ToString();
            this.BottomRightQuadrantLinkId= (seed + 3).ToString();
        }

        public override List<string> GetMyShapeIds()
        {
            return base.GetMyShapeIds();
        }

        /// <summary>
        /// After the base call, each quadrant point id moves by Offset only when it parses as an
        /// integer and is at least StartAt. With Offset 5 and StartAt 3, "4" becomes "9" and "2" is
        /// left alone.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            base.OffsetPointIds(Offset, StartAt);
            int OldValue = -1;

            if ((int.TryParse(this.TopQuadrantPointId, out OldValue)) && (OldValue >= StartAt))
            {
                OldValue += Offset;
                this.TopQuadrantPointId = OldValue.ToString();
            }

            OldValue = -1;
            if ((int.TryParse(this.LeftQuadrantPointId, out OldValue)) && (OldValue >= StartAt))
            {
                OldValue += Offset;
                this.LeftQuadrantPointId = OldValue.ToString();
            }

            OldValue = -1;
            if ((int.TryParse(this.BottomQuadrantPointId, out OldValue)) && (OldValue >= StartAt))
            {
                OldValue += Offset;
                this.BottomQuadrantPointId = OldValue.ToString();
            }
        }

        /// <summary>
        /// All four link ids follow the same parse-and-threshold rule as the quadrant point ids.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int OldValue = -1;

            if ((int.TryParse(this.TopRightQuadrantLinkId, out OldValue)) && (OldValue >= StartAt))
            {
                OldValue += Offset;
                this.TopRightQuadrantLinkId = OldValue.ToString();
            }

            OldValue = -1;
            if ((int.TryParse(this.TopLeftQuadrantLinkId, out OldValue)) && (OldValue >= StartAt))
            {
                OldValue += Offset;
                this.TopLeftQuadrantLinkId = OldValue.ToString();
            }

            OldValue = -1;
            if ((int.TryParse(this.BottomLeftQuadrantLinkId, out OldValue)) && (OldValue >= StartAt))
            {
                OldValue += Offset;
                this.BottomLeftQuadrantLinkId = OldValue.ToString();
            }

            OldValue = -1;
            if ((int.TryParse(this.BottomRightQuadrantLinkId, out OldValue)) && (OldValue >= StartAt))
            {
                OldValue += Offset;
                this.BottomRightQuadrantLinkId = OldValue.ToString();
            }
        }

        //don't override this unless needed
        public override void OffsetShapeIds(int Offset, int StartAt)
        {
            base.OffsetShapeIds(Offset, StartAt);
        }

        /// <summary>
        /// Relabels the inherited PointId and PointCodes as belonging to the right quadrant. For
        /// any other property it returns false and echoes the property name unchanged.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            bool retVal = true;
            if (propertyName == "PointId")
            {
                NewDisplayName = "Right Quadrant Point Id";
            }
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "Right Quadrant Point Codes";
            }
            else
            {
                NewDisplayName = propertyName;
                retVal = false;
            }
            return retVal;
        }

        /// <summary>
        /// Adding links is refused; the ring's four links are fixed by GetGeometry.
        /// </summary>
        public override bool AllowAddLink()
        {
            return false;
        }        
    }
}
