namespace BelviRen.GsaGeometry.Points_Complex
{
    using BelviRen.SaGeometryBase;
    using MyEnums = BelviRen.Enumerations;
    using System.Collections.Generic;
    using System.Linq;
    using BelviRen;
    using System.Windows;

    /// <summary>
    /// Builds a link from a start point to an end point that follows a target surface between them.
    /// The whole link can then be shifted vertically, and its highest and lowest elevations can be
    /// written back to variables.
    /// </summary>
    [System.Serializable]
    [GeometrySubcategory("Surface")]
    [GeometryTypeCode(MyEnums.GeometryTypeCodeEnum.StripSurface)]
    [MinimumFeatureSet(MyEnums.FeatureSetEnum.StandardEdition)]
    public class StripSurface :
    PointGeometryBase,
        IRequiresSetDefaultValuesInEditor
    {
        /// <summary>
        /// OriginExists
        /// </summary>
        protected bool OriginExists = false;

        /// <summary>
        /// Origin
        /// </summary>
        protected ISaPointBase Origin = null;

        /// <summary>
        /// SurfacePoints
        /// </summary>
        protected System.Collections.Generic.IEnumerable<System.Windows.Point> SurfacePoints = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="StripSurface" /> class.
        /// </summary>
        public StripSurface()
            : base()
        {
            // An empty TargetSurface is reported by FindErrors, so a new instance is incomplete
            // until one is set.
            this.DeltaOffset = "1.0";
            this.LinkId = "-1";
            this.LinkCodes = string.Empty;
            this.DeltaElevation = "-1.0";
            this.OffsetTarget = string.Empty;
            this.TargetSurface = string.Empty;
            this.StartPointId = "-1";
            this.StartPointCodes = string.Empty;
            this.HighElevationVariableName = string.Empty;
            this.LowElevationVariableName = string.Empty;
        }

        /// <summary>
        /// InitNewObject
        /// </summary>
        public void SetDefaultValues()
        {
            // The editor replaces the constructor defaults with the application settings.
            this.DeltaOffset = BelviRen.Properties.Settings.Default.DefaultDeltaOffset.ToString();
            this.DeltaElevation = BelviRen.Properties.Settings.Default.DefaultStripSurfaceDeltaElevation.ToString();
        }

        /// <summary>
        /// Gets the Target Result HighElevation variable name
        /// </summary>
        /// <value>The Target Result HighElevation.</value>
        [Param("High Elevation Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string HighElevationVariableName { get; set; }

        /// <summary>
        /// Gets the Target Result LowElevation variable name
        /// </summary>
        /// <value>The Target Result LowElevation.</value>
        [Param("Low Elevation Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string LowElevationVariableName { get; set; }

        ////////////////////////////////////
        // Targets
        ////////////////////////////////////
        /// <summary>
        /// Gets or sets the name of the TargetSurfaceName.
        /// </summary>
        [Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public string TargetSurface { get; set; }

        ////////////////////////////////////
        // Identity
        ////////////////////////////////////
        /// <summary>
        /// Gets or sets StartPointId.
        /// </summary>
        [Param("Start Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string StartPointId { get; set; }

        ////////////////////////////////////
        // Codes
        ////////////////////////////////////
        /// <summary>
        /// Gets or sets StartPointCodes value.
        /// </summary>
        [Param("Start Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string StartPointCodes { get; set; }

        ///////////////////////////////////
        // Geometry
        ///////////////////////////////////
        /// <summary>
        /// Gets or sets DeltaOffset value.
        /// </summary>
        [Param("Delta Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string DeltaOffset { get; set; }

        /// <summary>
        /// Gets or sets OffsetTarget value.
        /// </summary>
        [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }

        ////////////////////////////////////
        // Identity
        ////////////////////////////////////
        /// <summary>
        /// Gets or sets LinkId.
        /// </summary>
        [Param("Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LinkId { get; set; }

        ////////////////////////////////////
        // Codes
        ////////////////////////////////////
        /// <summary>
        /// Gets or sets LinkCodes value.
        /// </summary>
        [Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LinkCodes { get; set; }

        ////////////////////////////////////
        // Geometry
        ////////////////////////////////////
        /// <summary>
        /// Gets or sets DeltaElevation value.
        /// </summary>
        [Param("Delta Elevation", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string DeltaElevation { get; set; }

        #region IGeometry Members
        /// <summary>
        /// Finds the errors.
        /// </summary>
        /// <returns>Lst of errors</returns>
        public override IEnumerable<string> FindErrors()
        {
            List<string> ErrList = new List<string>();
            // base class
            IEnumerable<string> baseres = base.FindErrors();

            // have a target surface
            if (this.TargetSurface.Trim() == string.Empty)
            {
                // A target surface is required, because every non-editor result samples it.
                ErrList.Add(BelviRen.Properties.Resources.RequiredTargetSurfaceNotSpecified);
            }

            // no leading \\MOD[1] on TargetSurfaceName
            if (this.TargetSurface.Trim().ToUpper().Contains(@"\\MOD["))
            {
                ErrList.Add(BelviRen.Properties.Resources.TargetSurfaceNoModifier);
            }

            // Errors from the base class come after this class's own errors.
            if ((baseres != null) && (baseres.Count() > 0))
            {
                ErrList.AddRange(baseres);
            }

            return ErrList;
        }

        /// <summary>
        /// Customized Display Name of a property
        /// </summary>
        /// <param name="propertyName">Name of property in Geometry class</param>
        /// <param name="NewDisplayName">[out] new name</param>
        /// <returns><c>true</c> if default name is to be overridden with the output string</returns>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            bool RetVal = false;
            // The inherited PointId and PointCodes describe the end point here, so they are
            // relabelled. StartPointId and StartPointCodes describe the other end.
            if (propertyName == "PointCodes")
            {
                NewDisplayName = "End Point Codes";
                RetVal = true;
            }
            else if (propertyName == "PointId")
            {
                NewDisplayName = "End Point Id";
                RetVal = true;
            }
            else
            {
                RetVal = base.GetPropertyDisplayNameOverride(propertyName, out NewDisplayName);
            }
            return RetVal;
        }

        /// <summary>
        /// Determine if the end user can add links in the GSE editor
        /// </summary>
        /// <returns>true if allowed</returns>
        public override bool AllowAddLink()
        {
            // The single link is built here, so the editor may not add further links to this
            // geometry.
            return false;
        }

        #endregion // IGeometry Members

        /// <summary>
        /// Gets GeometryTypeCode value.
        /// </summary>
        protected override MyEnums.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return MyEnums.GeometryTypeCodeEnum.StripSurface;
        }

        #region -- Get Geometry Methods

        /// <summary>
        /// Determines if geometry calulations are implemented.
        /// </summary>
        /// <returns>A bool (true = implemented).</returns>
        public override bool IsGetGeometryImplemented()
        {
            return (true);
        }

        /// <summary>
        /// calculates the offsets etc for the points and links and shapes
        /// </summary>
        /// <param name="Mode">A SaMode (Editor,Design,Runtime).</param>
        /// <param name="SaRtUtils">SubassemblyRuntimeUtilities.</param>
        /// <param name="Points">Points out.</param>
        /// <param name="Links">Links out.</param>
        /// <param name="Shapes">Shapes out.</param>
        /// <returns>A bool - true if successful</returns>
        public override bool GetGeometry(MyEnums.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out System.Collections.Generic.IEnumerable<ISaPointBase> Points, out System.Collections.Generic.IEnumerable<ISaLinkBase> Links, out System.Collections.Generic.IEnumerable<ISaShapeBase> Shapes)
        {
            bool Result = false;
            // Both points start at the origin, so they stay there whenever offsets or surface
            // elevations cannot be found.
            this.Origin = SaRtUtils.GetRefPoint()(RefPoint, out OriginExists);

            // Define the Points
            List<ISaPointBase> PointZ = new System.Collections.Generic.List<ISaPointBase>();

            // Point0 is the start (link P0) and Point1 is the end (link P1).
            SaPointBase Point0 = new SaPointBase();
            Point0.Codes = SaRtUtils.GetParamValue()(this.StartPointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
            Point0.Id = int.Parse(this.StartPointId);

            SaPointBase Point1 = new SaPointBase();
            Point1.Codes = SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
            Point1.Id = int.Parse(this.PointId);

            PointZ.Add(Point0);
            PointZ.Add(Point1);

            foreach (SaPointBase p in PointZ)
            {
                p.GeometryId = this.GeometryId;
                p.SetGeom(this);
                p.Exists = OriginExists;
                p.FromPoint(this.Origin.ToPoint());
            }

            Points = PointZ;

            // Create the link
            SaLinkBase MyLink = new SaLinkBase();
            MyLink.P0 = Point0;
            MyLink.P1 = Point1;         // no Midpoints, defer until later;
            MyLink.GeometryId = this.GeometryId;
            MyLink.Id = int.Parse(this.LinkId);
            MyLink.Codes = SaRtUtils.GetParamValue()(this.LinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
            MyLink.LinkType = BelviRen.SaGeometryBase.LinkTypeEnum.Normal;

            // Side is a multiplier for the parameters that need it
            double MySide = SaRtUtils.GetSide()();

            double DOffset = 0.0;

            SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DeltaOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide), out DOffset);

            SaLinkBase AltLink = null;
            // The editor has no surface to sample. It only steps the end point by DeltaOffset and
            // adds an extension line from the origin.
            if (Mode == MyEnums.SaMode.Editor)
            {   // editor does their own thing, no need to defer
                // next simple line to target point
                Point1.Offset += (MySide * DOffset);
                AltLink = new SaLinkBase();
                AltLink.P0 = this.Origin;
                AltLink.P1 = Point0;
                AltLink.GeometryId = this.GeometryId;
                // Id -1 keeps the preview extension line separate from the numbered output links.
                AltLink.Id = -1;
                AltLink.LinkType = BelviRen.SaGeometryBase.LinkTypeEnum.TargetPointExtensionLine;
            }
            else
            {   // do deferred point, not for editor
                if (OriginExists)      // have a good base point
                {   // Offset Target point Offset
                    // The offset target, when set, gives the absolute end offset. Otherwise the
                    // end point sits DeltaOffset from the start.
                    string FoundOffset = SaRtUtils.GetParamValue()(OffsetTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide);
                    double FOffset = double.NaN;
                    if (FoundOffset != string.Empty)
                    {   // has a value, not an empty string
                        // A value whose text equals NaN's string form is treated as unset, the
                        // same as an empty string.
                        if (FoundOffset != double.NaN.ToString())
                        {   // is not Nan
                            SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(FoundOffset, out FOffset);
                            FOffset = FOffset * MySide;
                        }
                    }

                    // Offset Target point Offset
                    Point1.Offset = double.IsNaN(FOffset) ? Point1.Offset + (MySide * DOffset) : FOffset;

                    // Start Point, left side = StartLink.P0
                    double TryVal = SaRtUtils.GetElevationOnSurface()(TargetSurface, Point0.Offset);
                    if (!double.IsNaN(TryVal))
                    {
                        Point0.Elevation = TryVal;
                    }
                    else
                    {   // No Solution
                        Result = true;
                    }

                    // End Point, right
                    TryVal = SaRtUtils.GetElevationOnSurface()(TargetSurface, Point1.Offset);
                    if (!double.IsNaN(TryVal))
                    {
                        Point1.Elevation = TryVal;
                    }
                    else
                    {   // No Solution
                        Result = true;
                    }

                    if (!Result)
                    {
                        // Get and sort the surface Points in X and Y direction
                        this.SurfacePoints = SaRtUtils.GetSurfacePoints()(TargetSurface, this.GetParentSubassembly(), MyLink.P0.Offset, MyLink.P1.Offset);
                        if (this.SurfacePoints.Count() > 1)
                        {
                            if (((MyLink.P0.Offset > MyLink.P1.Offset) && (this.SurfacePoints.First().X < this.SurfacePoints.Last().X))
                                || ((MyLink.P0.Offset < MyLink.P1.Offset) && (this.SurfacePoints.First().X > this.SurfacePoints.Last().X)))
                            {
                                this.SurfacePoints = this.SurfacePoints.Reverse();
                            }
                        }

                        // The first and last surface samples are dropped because P0 and P1 already
                        // stand at those ends. Every sample equal in value to an end point is
                        // dropped too. The rest become hidden deferred midpoints with Id -2.
                        IEnumerable<ISaPointBase> MyPoints = this.SurfacePoints
                                .Where(p => p != this.SurfacePoints.First() && p != this.SurfacePoints.Last())
                                .Select(p =>
                                {
                                    SaPointBase aPoint = new SaPointBase();
                                    aPoint.Id = -2;
                                    aPoint.IsDeferred = true;
                                    aPoint.GeometryId = this.GeometryId;
                                    aPoint.SetGeom(this);
                                    aPoint.Codes = string.Empty;
                                    aPoint.IsHidden = true;
                                    aPoint.FromPoint(p);
                                    // A midpoint exists only when both ends and the link itself
                                    // exist.
                                    aPoint.Exists = MyLink.P0.Exists && MyLink.P1.Exists && MyLink.Exists;
                                    return aPoint;
                                }).ToArray();
                        if ((MyPoints != null) && (MyPoints.Count() > 0))
                        {
                            MyLink.AddMidpoints(MyPoints.ToArray());
                            if (Points == null)
                            {
                                Points = MyPoints.ToArray();
                            }
                            else
                            {
                                Points = Points.Union(MyPoints.ToArray());
                            }
                        }

                        // High and low elevations are posted only when a variable name is given.
                        // They are read from the link, including its midpoints, before the
                        // DeltaElevation shift is applied.
                        if ((!string.IsNullOrWhiteSpace(HighElevationVariableName)) ||
                            (!string.IsNullOrWhiteSpace(LowElevationVariableName)))
                        {   // setting high or low elevation
                            double High = double.NaN;
                            double Low = double.NaN;
                            if (MyLink.GetHighLowZ(out High, out Low))
                            {   // found the high and the low, now set Variables
                                // high
                                if (!string.IsNullOrWhiteSpace(HighElevationVariableName))
                                {   // specified a Variable Name
                                    SaRtUtils.SetVariableValue()(this.HighElevationVariableName, High, GetParentSubassembly());
                                }

                                // low
                                if (!string.IsNullOrWhiteSpace(LowElevationVariableName))
                                {   // specified a Variable Name
                                    SaRtUtils.SetVariableValue()(this.LowElevationVariableName, Low, GetParentSubassembly());
                                }
                            }
                        }
                    }
                }
            }

            // did we find a point on the surface and have a usable origin
            if ((Result == false) && (OriginExists || (Mode == MyEnums.SaMode.Editor)))
            {   // good to go Add the normal line to the link list
                // do the Elevations
                double EDX = 0.0;

                // parse Elevation Difference
                SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DeltaElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide), out EDX);

                // do the Elevation adjust for overall link
                if (!double.IsNaN(EDX))
                {
                    // DeltaElevation moves the whole link, ends and midpoints together. The
                    // default -1.0 puts the strip one unit below the surface.
                    if (EDX != 0.0)
                    {
                        Vector MyTranslate = new Vector(0, EDX);
                        MyLink.Translate(MyTranslate);
                    }
                }

                // Add the Link to the Links list.
                IList<ISaLinkBase> MyLinks = new List<ISaLinkBase>();
                MyLinks.Add(MyLink);
                // AltLink is created only in editor mode.
                if (AltLink != null)
                {
                    MyLinks.Add(AltLink);
                }

                Links = MyLinks;
            }
            else
            {   // no valid solution
                // Add nothing to the links list.
                Links = null;
                // With no solution, both points are still returned, but marked as not existing.
                Point0.Exists = false;
                Point1.Exists = false;
            }

            // shapes are ignored
            Shapes = null;

            return !Result;
        }

        #endregion // Get Geometry Methods

        #region -- Layout Methods

        /// <summary>
        /// Gets link layout points for GSE Layout - link layout (not point ref layout)
        /// </summary>
        /// <param name="GetPointCoordsMethod">GetPointCoordsDelegate.</param>
        /// <returns>set of point pairs for painting</returns>
        public List<System.Windows.Point[]> GetLinkLayoutGeometry(GsaGeometryHelper.GetPointCoordsDelegate GetPointCoordsMethod)
        {
            List<System.Windows.Point[]> RetList = new List<Point[]>();
            // The layout line is drawn level, at the elevation of the last layout point, from the
            // reference point's offset to that point.
            Point MyStartPoint = GetPointCoordsMethod(RefPoint);
            Point MySurfacePoint = this.GetLayoutGeometry(GetPointCoordsMethod).Last<Point>();
            MyStartPoint.Y = MySurfacePoint.Y;
            RetList.Add(new Point[] { MyStartPoint, MySurfacePoint });
            return RetList;
        }

        #endregion // Layout Methods

        #region -- Ids/codes handling methods

        /// <summary>
        /// Overwritten Method to replace Point Ids with seed values in a sequence
        /// </summary>
        /// <returns>Id terms as a List of string for each Geom Point</returns>
        public override List<string> GetMyPointIds()
        {
            return new string[] { this.StartPointId, this.PointId }.ToList();
        }

        /// <summary>
        /// Overwritten Method to replace Point Ids with seed values in a sequence
        /// </summary>
        /// <param name="seed">ID to set as a string</param>
        public override void SetMyPointIds(int seed)
        {
            // The start point takes the seed, and the base numbers the end point from seed + 1.
            this.StartPointId = seed.ToString();
            seed++;

            base.SetMyPointIds(seed);
        }

        /// <summary>
        /// Overwritten Method to replace Point Ids with seed values in a sequence
        /// </summary>
        /// <param name="Offset">Offset to add to point Ids</param>
        /// <param name="StartAt">starting number to offset at</param>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            int SId = -1;
            if (int.TryParse(this.StartPointId, out SId))
            {   // valid integer
                // Only a numeric StartPointId at or above StartAt is shifted. A non-numeric id is
                // left as it is.
                if (SId >= StartAt)
                {   // need to offset it
                    SId += Offset;
                    this.StartPointId = SId.ToString();
                }
            }

            base.OffsetPointIds(Offset, StartAt);
        }

        /// <summary>
        /// Offset the link Ids
        /// </summary>
        /// <param name="Offset">amount to offset</param>
        /// <param name="StartAt">unmber to start at </param>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int LNId = -1;
            if (int.TryParse(this.LinkId, out LNId))
            {   // valid integer
                if (LNId >= StartAt)
                {   // need to offset it
                    LNId += Offset;
                    this.LinkId = LNId.ToString();
                }
            }
        }

        /// <summary>
        /// Overwritten Method to replace Link Ids with seed values in a sequence
        /// </summary>
        /// <returns>Id terms as a List of string for each Geom Point</returns>
        public override List<string> GetMyLinkIds()
        {
            return new List<string> { this.LinkId };
        }

        /// <summary>
        /// Overwritten Method to replace Link Ids with seed values in a sequence
        /// </summary>
        /// <param name="seed">ID to set as a string</param>
        public override void SetMyLinkIds(int seed)
        {
            this.LinkId = seed.ToString();
        }

        #endregion // Ids/codes handling methods

        #region -- custom layout label methods

        /// <summary>
        /// UseGetLabelText
        /// </summary>
        /// <returns>true to use it</returns>
        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// GetPointLabelText
        /// </summary>
        /// <param name="Id">Id of Point to create label</param>
        /// <param name="GetPointCodesMethod">GetPointCodesDelegate</param>
        /// <returns>first line of text</returns>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string RetVal = string.Empty;
            // The end point uses the base label. The start point gets "(id)" plus codes, and any
            // other id gets an empty string.
            if (Id == this.PointId)
            {   // Showing code and Id
                RetVal = base.GetPointLabelText(Id, GetPointCodesMethod);
            }
            else if (Id == this.StartPointId)
            {
                System.Text.StringBuilder MyBuilder = new System.Text.StringBuilder();
                MyBuilder = MyBuilder.Append("(" + this.StartPointId + ")");    // Id

                if (this.StartPointCodes.Trim() != string.Empty)
                {   // Codes exist
                    string MyCodes = GsaGeometryHelper.GetParamValueGseLayout(this.StartPointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    MyBuilder = MyBuilder.Append(" Codes: " + MyCodes);
                }

                RetVal = MyBuilder.ToString();
                MyBuilder.Length = 0;
                MyBuilder = null;
            }

            return RetVal;
        }

        /// <summary>
        /// GetLinkLabelText
        /// </summary>
        /// <param name="Id">Id of Link to create label</param>
        /// <param name="GetPointCodesMethod">GetPointCodesDelegate</param>
        /// <returns>first line of text</returns>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string RetVal = string.Empty;
            System.Text.StringBuilder MyBuilder = null;                     // only create on demand in link layout text

            // Only this geometry's own link id gets a label, in the form "[id]" plus codes.
            if (Id == this.LinkId)
            {
                MyBuilder = new System.Text.StringBuilder();
                MyBuilder = MyBuilder.Append("[" + this.LinkId + "]");      // Id

                if (this.LinkCodes.Trim() != string.Empty)
                {   // Codes exist
                    string MyCodes = GsaGeometryHelper.GetParamValueGseLayout(this.LinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    MyBuilder = MyBuilder.Append(" Codes: " + MyCodes);
                }

                RetVal = MyBuilder.ToString();
                MyBuilder.Length = 0;
                MyBuilder = null;
            }

            return RetVal;
        }

        #endregion // custom layout label methods
    }
}
