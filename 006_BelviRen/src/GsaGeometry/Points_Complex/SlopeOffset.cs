namespace BelviRen.GsaGeometry.Points_Complex
{
    using BelviRen.SaGeometryBase;
    using System.Collections.Generic;
    using System.Windows;
    using MyEnums = BelviRen.Enumerations;

    /// <summary>
    /// Places one point relative to a reference point, with its elevation set by a slope (or a
    /// superelevation) applied over the offset. Offset and elevation targets can override either
    /// value outside the editor.
    /// </summary>
    [System.Serializable]
    [GeometryTypeCode(MyEnums.GeometryTypeCodeEnum.SlopeOffset)]
    [MinimumFeatureSet(MyEnums.FeatureSetEnum.BasicEdition)]
    public class SlopeOffset :
    PointSlopeGeometryBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SlopeOffset" /> class.
        /// </summary>
        public SlopeOffset()
            : base()
        {
            this.Offset = "0.0";
            this.ElevationTarget = string.Empty;
            this.OffsetTarget = string.Empty;
        }

        /// <summary>
        /// Gets or sets the Offset.
        /// </summary>
        /// <value>The Offset.</value>
        [Param("Offset", BelviRen.ParamAttribute.ParamTypeEnum.Distance, false, Category = "Geometry")]
        public string Offset { get; set; }

        ///////////////////////////////////
        // Target Parameters
        ///////////////////////////////////
        /// <summary>
        /// Gets or sets OffsetTarget value.
        /// </summary>
        [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }

        /// <summary>
        /// Gets or sets ElevationTarget value.
        /// </summary>
        [Param("Elevation Target Parameter Name", ParamAttribute.ParamTypeEnum.ElevationTarget, false, Category = "Target Parameters")]
        public string ElevationTarget { get; set; }

        /// <summary>
        /// Gets GeometryTypeCode value.
        /// </summary>
        protected override MyEnums.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return MyEnums.GeometryTypeCodeEnum.SlopeOffset;
        }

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
            // The side value multiplies the slope and offset inputs, so one set of parameters
            // mirrors across the baseline.
            var MySide = SaRtUtils.GetSide()();
            ISaPointBase MyRefPoint = new SaPointBase();

            // calculate the new offset from baseline (offset)
            bool Exists = false;
            // When the reference point is missing, offset and elevation stay 0 and the codes stay
            // empty. The point is still emitted at the reference location, but with Exists false.
            MyRefPoint = SaRtUtils.GetRefPoint()(RefPoint, out Exists);

            double FinalOffset = 0.0;
            double FinalElevation = 0.0;

            if (Exists)
            {
                //////////////////////////////////////
                // do the slope
                //////////////////////////////////////
                // assume we dont have a target point
                double MySlope = double.NaN;
                bool dosepelv = false;
                double parsedValue = double.NaN;
                // Superelevation and the targets are read only in modes whose integer value is
                // above zero. A Mode at or below zero, such as the editor preview, uses the plain
                // Slope and Offset.
                if (((int)Mode) > 0)
                {   // At design or Runtime
                    // A blank value, or any tail of the DoNotUse enum name (for example "DoNotUse"
                    // or "Use"), skips superelevation.
                    if ((Superelevation.Trim() != string.Empty) && (MyEnums.SuperelevationTypeEnum.DoNotUse.ToString().EndsWith(Superelevation) == false))
                    {   // we must do a superelevation
                        if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(
                            SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(Superelevation), GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide), out parsedValue))
                        { // Superelevation is valid
                            // The superelevation slope replaces the normal Slope only when its
                            // value parses.
                            MySlope = MySide * parsedValue;
                            dosepelv = true;
                        }
                    }
                }

                if (dosepelv == false)
                {
                    // do normal slope
                    parsedValue = double.NaN;
                    // If Slope does not parse either, MySlope stays NaN, and so does the elevation
                    // worked out from it.
                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide), out parsedValue))
                    {
                        MySlope = MySide * parsedValue;
                    }
                }

                // get the Offset
                bool doSlope = false;
                parsedValue = double.NaN;
                double MyOffset = 0.0;
                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Offset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide), out parsedValue))
                {
                    // Offset is measured from the baseline, so subtracting the reference offset
                    // makes it relative to the reference point. With side -1, Offset 3 and a
                    // reference at -2, this gives -3 - (-2) = -1, which puts the point at -3.
                    MyOffset = MySide * parsedValue - MyRefPoint.Offset;
                }

                // A parsed offset target replaces the Offset parameter. It goes through the same
                // side sign and is made relative to the reference point the same way.
                if (((int)Mode) > 0 && (OffsetTarget != string.Empty))
                {   // At design or Runtime and have a particular target
                    parsedValue = double.NaN;
                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(
                        SaRtUtils.GetParamValue()(OffsetTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide), out parsedValue))
                    { // got the Offset
                        MyOffset = MySide * parsedValue - MyRefPoint.Offset;
                    }
                }
                ///////////////////////////////////
                // assign the values
                ///////////////////////////////////
                FinalOffset = MyOffset;

                if (doSlope == false)
                {
                    // Elevation is rise over the relative offset. For example, 3.6 * -0.02 gives
                    // -0.072 below the reference point.
                    FinalElevation = (MyOffset * MySlope);
                }
                
                if (((int)Mode) > 0)
                {   // At design or Runtime
                    parsedValue = double.NaN;
                    if ((ElevationTarget != string.Empty) && SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(
                        SaRtUtils.GetParamValue()(ElevationTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide), out parsedValue))
                    {   //  Do the Elevation as a relative offset from ref '0'
                        // The elevation target is absolute, so subtracting the reference elevation
                        // makes the final point land exactly on it. A target of 101.5 with a
                        // reference at 100.0 gives +1.5.
                        FinalElevation = (parsedValue - MyRefPoint.Elevation);
                    }
                }
            }

            // do the translation vector
            Vector MyTranslate = new Vector(FinalOffset, FinalElevation);

            // Calc Point code
            string MyCode = (Exists == true) ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide) : string.Empty;

            // create the Output point
            SaPointBase MyPoint = new SaPointBase();
            MyPoint.Exists = Exists;
            MyPoint.GeometryId = GeometryId;
            MyPoint.Id = int.Parse(PointId);
            // Final position = reference point + (relative offset, relative elevation).
            MyPoint.FromPoint(MyRefPoint.ToPoint() + MyTranslate);
            MyPoint.Codes = MyCode;
            MyPoint.SetGeom(this);
            Points = new[] { MyPoint };

            // no links or shapes
            Links = null;
            Shapes = null;
            return (true);
        }
    }
}
