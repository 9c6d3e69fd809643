/*
 * Builds one link whose midpoints follow the circular arc through a start point, a point on the
 * curve and an end point. GetArc finds the circle's center and radius from the three points,
 * CalcTheta turns each point into an angle, and GetGeometry picks the sweep direction that passes
 * through the curve point, then steps the angle in NumSegs equal parts. Midpoints come out ordered
 * from the start toward the end. If the three points lie on one line, the curve point itself
 * becomes the only midpoint.
 */
using System;
using System.Linq;
using System.Windows;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System.Collections.Generic;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Conversion;
using BelviRen.Properties;
using Point = System.Windows.Point;

namespace BelviRen.GsaGeometry.Links
{
    /// <summary>
    /// Combination of straight links and arc links
    /// </summary>
    [MinimumFeatureSet(global::BelviRen.Enumerations.FeatureSetEnum.BasicEdition), GeometrySubcategory("Curved"), GeometryTypeCode(global::BelviRen.Enumerations.GeometryTypeCodeEnum.ThreePointArcLink), global::System.Serializable()]
    public class ThreePointArcLink : LinkBase, IRequiresSetDefaultValuesInEditor
    {

        public ThreePointArcLink()
            : base()
        {
            // "-1" is the default until a real point id is assigned.
            PointOnCurveId = "-1";
            NumSegs = "16";
        }

        public void SetDefaultValues()
        {
            NumSegs = Settings.Default.CurveLinkTessNumDivisions.ToString();
        }

        [Param("Point On Curve Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string PointOnCurveId { get; set; }

        [Param("Number of Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
        public string NumSegs { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ThreePointArcLink;
        }

        public override IEnumerable<string> GetMyRefPointIds()
        {
            // The curve point is listed between the two ends, so all three are reported as
            // references of this link.
            return new[] { StartPointId, PointOnCurveId, EndPointId };
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<SaGeometryBase.ISaPointBase> Points,
                                         out IEnumerable<SaGeometryBase.ISaLinkBase> Links, out IEnumerable<SaGeometryBase.ISaShapeBase> Shapes)
        {
            double side = SaRtUtils.GetSide()();

            // All three out values set by the base call are assigned again later in this method.
            base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            List<SaGeometryBase.ISaPointBase> deferredPoints = new List<SaGeometryBase.ISaPointBase>();

            bool bValidStart = false;
            bool bValidEnd = false;

            SaGeometryBase.ISaPointBase StartPoint = SaRtUtils.GetRefPoint()(StartPointId, out bValidStart);
            SaGeometryBase.ISaPointBase EndPoint = SaRtUtils.GetRefPoint()(EndPointId, out bValidEnd);

            bool bValidCurvePt = false;

            // The curve point must also resolve before the arc is built outside AutoDesign mode.
            SaGeometryBase.ISaPointBase CurvePt = SaRtUtils.GetRefPoint()(PointOnCurveId, out bValidCurvePt);
            Point Ctr = new Point();
            double r = 0;

            SaGeometryBase.SaLinkBase newLink = new SaGeometryBase.SaLinkBase();
            newLink.P0 = StartPoint;
            newLink.P1 = EndPoint;
            newLink.Codes = SaRtUtils.GetParamValue()(LinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(),-1,side);
            newLink.Id = int.Parse(LinkId);
            newLink.GeometryId = GeometryId;

            if (Mode == Enumerations.SaMode.AutoDesign || (bValidStart && bValidEnd && bValidCurvePt))
            {
                // GetArc fetches the three points again through the plain point lookup rather than
                // the reference lookup used above.
                if (GetArc(SaRtUtils.GetPoint(), out Ctr, out r))
                {
                    // Angles lie in [0, 2π); the sweep goes by increasing angle and wraps past 2π
                    // when needed so that it passes through the curve point.
                    double theta_start = CalcTheta(Ctr, StartPoint.ToPoint());
                    double theta_curve = CalcTheta(Ctr, CurvePt.ToPoint());
                    double theta_end = CalcTheta(Ctr, EndPoint.ToPoint());
                    // Step size before any wrap; it is computed again below if the sweep has to go
                    // the other way round.
                    double delta_theta = Math.Abs((theta_end - theta_start)/ConversionUtils.ParseDouble(NumSegs));
                    bool flipIntermediatePts = false;

                    if (theta_end < theta_start)
                    {
                        // flip them for the purpose of calculating
                        
                        // intermediate midpoints.
                        
                        // They will flip back when the calcl. is done

                        flipIntermediatePts = true;

                        double temp = theta_start;
                        theta_start = theta_end;
                        theta_end = temp;
                    }

                    // If the curve point is not between the two angles, the sweep goes the long
                    // way and crosses zero. Example: start 350°, end 10°, curve 0°: the first swap
                    // gives 10° to 350°, and because 0° is outside that, the sweep becomes 350° to
                    // 370°, 20° in all, 1.25° per step for 16 segments, with the flip undone so
                    // the order already runs from the start.
                    if (theta_curve < theta_start || theta_curve > theta_end)
                    {
                        double temp = theta_start;
                        theta_start = theta_end;
                        theta_end = temp + 2 * Math.PI;
                        flipIntermediatePts = !flipIntermediatePts;
                        delta_theta = Math.Abs((theta_end - theta_start)/ConversionUtils.ParseDouble(NumSegs));
                    }

                    // The step is zero only when start and end angles match and no wrap was
                    // applied, in which case no midpoints are added.
                    if (delta_theta != 0)
                    {
                        double theta = theta_start + delta_theta;

                        // Only angles strictly inside the sweep are emitted, so 16 segments give
                        // 15 midpoints with exact steps; rounding in the summed angle decides
                        // whether a step landing right at the end is kept.
                        while (theta < theta_end)
                        {
                            double x = Ctr.X + r*Math.Cos(theta);
                            double y = Ctr.Y + r*Math.Sin(theta);

                            SaPointBase newPoint = new SaPointBase();
                            newPoint.Offset = x;
                            newPoint.Elevation = y;
                            newPoint.IsDeferred = true;
                            newPoint.SetGeom(this);
                            deferredPoints.Add(newPoint);
                            theta = theta + delta_theta;
                        }
                        

                        if(flipIntermediatePts)
                        {
                            // we're going back to reverse order (since we flipped above)
                            deferredPoints.Reverse();
                        }
                    }
                }

                else
                {
                    // Collinear or coincident points give no circle, so the curve point object
                    // itself is the single midpoint and the link becomes two straight pieces
                    // through it.
                    deferredPoints.Add(CurvePt);
                }

                newLink.AddMidpoints(deferredPoints);
                

                Points = deferredPoints;
                newLink.Exists = true;
            }
            else
            {
                newLink.Exists = false;
                Points = null;
            }
            Links = new[] { newLink };

            Shapes = null;

            return true;
        }

        /// <summary>
        /// Finds the circle through the three points with the circumcenter formula; D is zero when
        /// they are collinear, and the method then returns false with center (0,0) and radius 0.
        /// Example: start (1,0), end (-1,0), curve (0,1) give D = -4, center (0,0) and radius 1,
        /// measured from the center to the start point.
        /// </summary>
        private bool GetArc(GetPointDelegate GetPointMethod, out Point Ctr, out double r)
        {
            bool retVal = false;
            Point PB = GetPointMethod(StartPointId).ToPoint();
            Point PC = GetPointMethod(EndPointId).ToPoint();
            Point PA = GetPointMethod(PointOnCurveId).ToPoint();

            Ctr = new Point();
            r = 0;

            double D = 2 * (PB.X * (PC.Y - PA.Y) - PC.X * (PB.Y - PA.Y) + PA.X * (PB.Y - PC.Y));
            if (D != 0)
            {
                double PBdist = PB.X * PB.X + PB.Y * PB.Y;
                double PCdist = PC.X * PC.X + PC.Y * PC.Y;
                double PAdist = PA.X * PA.X + PA.Y * PA.Y;

                Ctr.X = (PBdist * (PC.Y - PA.Y) - PCdist * (PB.Y - PA.Y) +
                         PAdist * (PB.Y - PC.Y)) / D;
                Ctr.Y = (PB.X * (PCdist - PAdist) - PC.X * (PBdist - PAdist) + PA.X * (PBdist - PCdist)) / D;
                Vector V = Ctr - PB;
                r = V.Length;
                retVal = true;
            }

            return retVal;
        }

        /// <summary>
        /// Maps Atan2's range (-π, π] onto [0, 2π); a point straight below the center gives -π/2,
        /// which becomes 3π/2.
        /// </summary>
        private double CalcTheta(Point Ctr, Point p)
        {
            Vector v = p - Ctr;
            double theta = Math.Atan2(v.Y, v.X);
            if (theta < 0)
            {
                theta = 2 * Math.PI + theta;
            }
            return theta;
        }
    }
}
