namespace BelviRen.GsaGeometry.Links
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using BelviRen.SaGeometryBase;
    using MyEnums = BelviRen.Enumerations;
    using BelviRen;

    /// <summary>
    /// Joins two existing points with a circular arc of a given radius, tessellated into NumSegs
    /// steps over the swept angle.
    /// </summary>
    [System.Serializable]
    [GeometrySubcategory("Curved")]
    [MinimumFeatureSet(MyEnums.FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(MyEnums.GeometryTypeCodeEnum.TwoPointRadiusArcLink)]
    public class TwoPointRadiusArcLink : 
    LinkBase,
        BelviRen.IRequiresSetDefaultValuesInEditor
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="TwoPointRadiusArcLink" /> class.
        /// </summary>
        public TwoPointRadiusArcLink()
            : base()
        {   // set default values
            this.Radius = "1.0";
            this.NumSegs = "16";
        }

        /////////////////////////////////////
        // Implemented by inheritance
        /////////////////////////////////////
        /// <summary>
        /// InitNewObject
        /// </summary>
        public void SetDefaultValues()
        {
            // The editor replaces the constructor default with the application's tessellation
            // setting.
            this.NumSegs = BelviRen.Properties.Settings.Default.CurveLinkTessNumDivisions.ToString();
        }

        /// <summary>
        /// Gets the type flag <see cref="GeometryTypeCodeAttribute" />.
        /// </summary>
        protected override MyEnums.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return MyEnums.GeometryTypeCodeEnum.TwoPointRadiusArcLink;
        }

        ////////////////////////////////////
        // Geometry
        ////////////////////////////////////
        /// <summary>
        /// Gets or sets the radius.
        /// </summary>
        /// <value>The radius of the arc</value>
        [Param("Radius", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string Radius { get; set; }

        ////////////////////////////////////
        // Logical Properties
        ////////////////////////////////////
        /// <summary>
        /// Gets or sets the number of Segments.
        /// </summary>
        /// <value>The number of Segments</value>
        [Param("Number of Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
        public string NumSegs { get; set; }

        #region -- IGeometry override Methods

        /// <summary>
        /// Determine the Points and Links and Shapes of this Geometry Object
        /// </summary>
        /// <param name="Mode">A SaMode (Editor,Design,Runtime).</param>
        /// <param name="SaRtUtils">SubassemblyRuntimeUtilities</param>
        /// <param name="Points">out Points</param>
        /// <param name="Links">out Links</param>
        /// <param name="Shapes">out Shapes</param>
        /// <returns>success</returns>
        public override bool GetGeometry(MyEnums.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out System.Collections.Generic.IEnumerable<ISaPointBase> Points, out System.Collections.Generic.IEnumerable<ISaLinkBase> Links, out System.Collections.Generic.IEnumerable<ISaShapeBase> Shapes)
        {
            double mySide = SaRtUtils.GetSide()();

            // Define the Points
            List<ISaPointBase> PointZ = new System.Collections.Generic.List<ISaPointBase>();

            // get X and Y to fill it with
            bool DoesStartExists = false;
            ISaPointBase StartPt = SaRtUtils.GetRefPoint()(this.StartPointId, out DoesStartExists);
            bool DoesEndExists = false;
            ISaPointBase EndPt = SaRtUtils.GetRefPoint()(this.EndPointId, out DoesEndExists);

            // Create the link
            SaLinkBase MyLink = new SaLinkBase();
            MyLink.P0 = StartPt;
            MyLink.P1 = EndPt;
            MyLink.Codes = SaRtUtils.GetParamValue()(this.LinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), -1, mySide);
            MyLink.Id = int.Parse(LinkId);
            MyLink.GeometryId = this.GeometryId;

            // The editor builds the arc even when a point is missing. Other modes need both
            // points.
            if ((Mode == MyEnums.SaMode.Editor) || (DoesStartExists && (DoesEndExists != false)))
            {   // Have the correct starting Points
                // get radius
                double MyRad = 0.0;
                // If Radius does not parse, the link is emitted as a straight link with no
                // midpoints.
                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Radius, this.GetParentSubassembly(), SaRtUtils.GetPoint(), -1, mySide), out MyRad))
                {
                    // Center of the circle of the arc
                    // length of baseline, chord of circle to baseline
                    Vector L = (EndPt.ToPoint() - StartPt.ToPoint());
                    // OrthL is the chord rotated 90° counter-clockwise. Together with the sign of
                    // the radius it decides which side of the chord the centre falls on.
                    Vector OrthL = new Vector(-L.Y, L.X);
                    // The side value flips the radius sign, so the arc bulges the mirrored way on
                    // the other side.
                    MyRad *= SaRtUtils.GetSide()();

                    // mid point of baseline
                    Point MP = ((0.5 * L) + StartPt.ToPoint());
                    double radius_of_arc = System.Math.Abs(MyRad);

                    // need to nudge the start and end points away from center if the radius is too small
                    if(radius_of_arc <= (L.Length / 2.0))
                    {
                        MyRad = (1.00001 * (L.Length / 2.0)) * (MyRad / radius_of_arc);
                        radius_of_arc = 1.00001 * (L.Length / 2.0);
                    }

                    // calculate height from mid point to center of arc circle
                    double HeightToCtr = System.Math.Sqrt((radius_of_arc * radius_of_arc) - ((L.Length / 2)* (L.Length / 2))) * (MyRad / radius_of_arc);

                    // do a translate and scale from mid point
                    OrthL.Normalize();
                    Point Ctr = MP + (HeightToCtr * OrthL);

                    // calc theta from end points
                    double theta0 = CalcTheta(Ctr, StartPt.ToPoint());
                    double theta1 = CalcTheta(Ctr, EndPt.ToPoint());

                    bool IsReversed = false;

                    // rotate for shortest route from start to end angle.
                    double deltatheta = theta1 - theta0;
                    // Wrapping one angle by 2π keeps the sweep at or below π, so the arc takes the
                    // shorter way between the ends.
                    if (deltatheta > System.Math.PI)
                    {
                        theta1 -= 2.0 * System.Math.PI;
                    }
                    else if (deltatheta < -System.Math.PI)
                    {
                        theta0 -= 2.0 * System.Math.PI;
                    }

                    // SegAngle is the sweep divided by NumSegs. A sweep of π/2 with 16 segments
                    // gives π/32.
                    double SegAngle = System.Math.Abs((theta1 - theta0) / SybeTraAppUtils.Conversion.ConversionUtils.ParseDouble(this.NumSegs));
                    // The angles are swapped so the loop always counts upward. IsReversed records
                    // the swap so the point order can be restored afterwards.
                    if (theta1 < theta0)
                    {
                        IsReversed = true;
                        double temp = theta0;
                        theta0 = theta1;
                        theta1 = temp;
                    }

                    if (SegAngle != 0.0)
                    {
                        // Only interior points are generated, because the ends are P0 and P1.
                        // Floating-point accumulation can leave one extra point just short of
                        // theta1.
                        for (double theta = theta0 + SegAngle; theta < theta1; theta += SegAngle)
                        {
                            double TX = Ctr.X + (radius_of_arc * System.Math.Cos(theta));
                            double TY = Ctr.Y + (radius_of_arc * System.Math.Sin(theta));

                            SaPointBase MidPoint = new SaPointBase();
                            MidPoint.Offset = TX;
                            MidPoint.Elevation = TY;
                            MidPoint.IsDeferred = true;
                            MidPoint.SetGeom(this);
                            PointZ.Add(MidPoint);
                        }

                        // handle left side
                        if (IsReversed)
                        {
                            // Reversing puts the midpoints back in order from start to end.
                            PointZ.Reverse();
                        }
                    }
                }
                
                MyLink.AddMidpoints(PointZ);
                Points = PointZ;
                MyLink.Exists = true;
            }
            else
            {
                MyLink.Exists = false;
                Points = null;
            }

            Links = new[] { MyLink };
            Shapes = null;      // no shapes
            return true;
        }

        /// <summary>
        /// Determines if geometry calulations are implemented.
        /// </summary>
        /// <returns>True if done</returns>
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }
        #endregion // IGeometry override Methods

        /// <summary>
        /// Calc Angle of Point
        /// </summary>
        /// <param name="Ctr">Ctr</param>
        /// <param name="p">p</param>
        /// <returns>theta</returns>
        private double CalcTheta(Point Ctr, Point p)
        {
            // Atan2 gives an angle in (-π, π], and this method shifts it into [0, 2π).
            Vector diff = p - Ctr;
            double theta = System.Math.Atan2(diff.Y, diff.X);

            // normalize theta to the range 0 to 2pi
            if (theta < 0.0)
            {
                theta += 2.0 * System.Math.PI;
            }

            return theta;
        }
    }
}
