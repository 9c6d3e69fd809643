/*
 * Builds one link between two points whose midpoints follow a circular arc with a given height off
 * the chord. The height parameter is evaluated, scaled by the side factor, and turned into a
 * radius; the center is placed on the chord's perpendicular bisector, and the shorter angular path
 * between the two ends is stepped in NumSegs equal parts. Heights over half the chord are clamped
 * to just under a semicircle. If the height does not parse as a number, the link still exists but
 * gets no midpoints.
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
    [global::System.Serializable(), GeometryTypeCode(BelviRen.Enumerations.GeometryTypeCodeEnum.TwoPointHeightArcLink), global::BelviRen.GeometrySubcategory("Curved"), global::BelviRen.GsaGeometry.MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.BasicEdition)]
    public class TwoPointHeightArcLink : LinkBase, IRequiresSetDefaultValuesInEditor
    {
        public TwoPointHeightArcLink()
            : base()
        {
            // The constructor default is a height of 0.5 and 16 segments; editor-created instances
            // get the configured segment count through SetDefaultValues.
            CurveHeight = "0.5";
            NumSegs = "16";
        }

        public void SetDefaultValues()
        {
            NumSegs = Settings.Default.CurveLinkTessNumDivisions.ToString();
        }


        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.TwoPointHeightArcLink;
        }
        
        [Param("Number of Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
        public string NumSegs { get; set; }

        [Param("Curve Height", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string CurveHeight { get; set; }

        public override bool GetGeometry(Enumerations.SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<SaGeometryBase.ISaPointBase> Points,
                                         out IEnumerable<SaGeometryBase.ISaLinkBase> Links, out IEnumerable<SaGeometryBase.ISaShapeBase> Shapes)
        {
            double side = SaRtUtils.GetSide()();

            List<SaGeometryBase.ISaPointBase> deferredPoints = new List<SaGeometryBase.ISaPointBase>();

            // Unlike the other curved links, the ends come from the plain point lookup, and their
            // own Exists flags decide whether the link is built.
            SaGeometryBase.ISaPointBase StartPoint = SaRtUtils.GetPoint()(StartPointId);
            SaGeometryBase.ISaPointBase EndPoint = SaRtUtils.GetPoint()(EndPointId);
            
            SaGeometryBase.SaLinkBase newLink = new SaGeometryBase.SaLinkBase();
            newLink.P0 = StartPoint;
            newLink.P1 = EndPoint;
            newLink.Codes = SaRtUtils.GetParamValue()(LinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), -1, side);
            newLink.Id = int.Parse(LinkId);
            newLink.GeometryId = GeometryId;

            if (Mode == Enumerations.SaMode.AutoDesign || (StartPoint.Exists && EndPoint.Exists))
            {
                double ParCurveHeight = 0;

                if(ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.CurveHeight, this.GetParentSubassembly(),
                    SaRtUtils.GetPoint(), -1, side), out ParCurveHeight))
                {    
                    Vector v = EndPoint.ToPoint() - StartPoint.ToPoint();

                    // The chord direction turned 90° counter-clockwise, used as the direction from
                    // the chord midpoint to the center.
                    Vector vMid = new Vector(-v.Y, v.X);

                    

                    // Multiplying by side mirrors which side of the chord the arc bulges toward.
                    ParCurveHeight = ParCurveHeight*side;

                    Point Mid = (v*0.5) + StartPoint.ToPoint();

                    double halfLen = Math.Abs(ParCurveHeight);
                    // Radius from the chord length c and height h as R = h/2 + c²/(8h); a chord of
                    // 4 with a height of 1 gives R = 0.5 + 16/8 = 2.5.
                    double R = halfLen / 2.0 + v.LengthSquared / (8 * halfLen);

                    double hV = v.Length / 2;

                    // A height above half the chord cannot be reached by a circle through both
                    // ends, so the radius becomes half the chord and the height is clamped to
                    // 0.99999 of it with its sign kept; a chord of 4 with a height of 3 gives R =
                    // 2 and a height of 1.99998.
                    if(halfLen > hV)
                    {
                        R = hV;
                        ParCurveHeight = 0.99999 * hV *(ParCurveHeight / halfLen);
                        halfLen = 0.99999 * hV;
                    }

                    // Signed distance from the chord midpoint to the center, R minus the height;
                    // in the 4 and 1 example it is 1.5, so the center lies 1.5 along vMid for a
                    // positive height and the shorter arc bulges 1 on the other side.
                    double Dist = (R - halfLen) * (ParCurveHeight / halfLen);

                    vMid.Normalize();
                    // Mid is reassigned to the center as well and is not used again afterward.
                    var Ctr = Mid = Mid + Dist * vMid; // this is the Center of our new Arc    

                    double theta_start = CalcTheta(Ctr, StartPoint.ToPoint());
                    double theta_end = CalcTheta(Ctr, EndPoint.ToPoint());
                    bool flipIntermediatePts = false;

                    

                    const double twoPI = 2*Math.PI;

                    double delta = theta_end - theta_start;

                    // Shifts one angle by 2π so that the sweep covers at most π, which selects the
                    // shorter arc; start 350° and end 10° give a difference of -340°, so the start
                    // becomes -10° and the sweep runs from -10° to 10°.
                    if(delta > Math.PI)
                    {
                        theta_end = theta_end - twoPI;
                    }

                    else if (delta < -Math.PI)
                    {
                        theta_start = theta_start - twoPI;
                    }

                    
                    double delta_theta = Math.Abs((theta_end - theta_start)/ConversionUtils.ParseDouble(NumSegs));

                   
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

                    if (delta_theta != 0)
                    {
                        double theta = theta_start + delta_theta;

                        // Only angles strictly inside the sweep are emitted; rounding in the
                        // summed angle decides whether a step landing right at the end is kept.
                        while (theta < theta_end)
                        {
                            double x = Ctr.X + R*Math.Cos(theta);
                            double y = Ctr.Y + R*Math.Sin(theta);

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
                // Also reached when the height fails to parse, in which case the midpoint list is
                // empty.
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

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        private double CalcTheta(Point Ctr, Point p)
        {
            // Maps Atan2's range onto [0, 2π); for example, -π/2 becomes 3π/2.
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
