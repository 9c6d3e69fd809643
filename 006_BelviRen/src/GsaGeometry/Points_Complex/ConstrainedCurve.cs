/*
 * Builds a circular arc for a subassembly. Starting at a reference point, it finds a center one
 * radius off the incoming tangent, places the end point where the arc's tangent matches the
 * outgoing slope, and tessellates the arc between them into deferred midpoints on a single link.
 * Parameters are stored as strings and evaluated through the runtime utilities' parameter
 * evaluator; if the evaluated slopes do not parse, the settings slope is used instead. When the
 * host reports SaS, the tangent intersection and the center are also returned as construction
 * points. The label, id listing and id offset methods cover the one point and one link this
 * geometry owns.
 */
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils.Loggers;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using System;
using SybeTraUiAttributes;
using SybeTraAppUtils;
using SybeTraAppUtils.Diagnostics;
using SybeTraAppUtils.Conversion;
using SybeTraUiAttributes.Xml;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.ConstrainedCurve)]
    [GeometrySubcategory("Curves")]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    public class ConstrainedCurve : PointGeometryBase, IRequiresSetDefaultValuesInEditor
    {
        [Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LinkCodes { get; set; }

        [Param("LinkId", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LinkId { get; set; }

        [Param("Radius", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string Radius { get; set; }

        [Param("In Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public string InSlope { get; set; }

        [Param("Out Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public string OutSlope { get; set; }

        [Param("Number of Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
        public string NumSegs { get; set; }


        /// <summary>
        /// The defaults describe a crest: with radius 1, in slope 0.5 and out slope -0.5, the end
        /// point lands about 0.894 to the right of the reference at the same elevation.
        /// </summary>
        public ConstrainedCurve()
            : base()
        {
            LinkCodes = string.Empty;
            Radius = "1.0";
            InSlope = "0.5";
            OutSlope = "-0.5";
            NumSegs = "16";
        }


        public void SetDefaultValues()
        {
            // Replaces the constructor's 16 segments with the configured tessellation count.
            NumSegs = Properties.Settings.Default.CurveLinkTessNumDivisions.ToString();
        }

        public override bool AllowAddLink()
        {
            // No further links can be added, because GetGeometry produces the arc's only link.
            return false;
        }


        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out System.Collections.Generic.IEnumerable<ISaPointBase> Points, out System.Collections.Generic.IEnumerable<ISaLinkBase> Links, out System.Collections.Generic.IEnumerable<ISaShapeBase> Shapes)
        {
            double tryParseResult = 0.0;
            double inslope = BelviRen.Properties.Settings.Default.DefaultSlope;
            double outslope = BelviRen.Properties.Settings.Default.DefaultSlope;

            // sign is the horizontal side factor, used both to mirror the slopes and to pass into
            // every parameter evaluation.
            double sign = SaRtUtils.GetSide()();

            bool exists;
            // exists tells whether the reference point was found. It sets Pz.Exists and decides
            // whether the arc is computed outside computational mode.
            var Ctr = SaRtUtils.GetRefPoint()(RefPoint, out exists);
            ISaPointBase Pz = new SaPointBase();
            Pz.Id = int.Parse(PointId);
            Pz.GeometryId = GeometryId;
            Pz.Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), sign);
            Pz.SetGeom(this);
            Pz.Exists = exists;

            var PointsList = new List<ISaPointBase>();
            PointsList.Add(Pz);

            Links = null;
            Shapes = null;
            bool GenerateZeroPoint = false;

            // Outside computational mode, a missing reference point skips the arc entirely, and Pz
            // is placed at the origin with no link.
            if (Mode == SaMode.Computational || exists)
            {
                // If Radius does not parse, r stays NaN, and so do the center and every derived
                // coordinate.
                double r = double.NaN;

                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(InSlope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), sign), out tryParseResult))
                {
                    inslope = tryParseResult;
                }
                tryParseResult = 0.0;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(OutSlope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), sign), out tryParseResult))
                {
                    outslope = tryParseResult;
                }

                //Multiply the slopes by the horizontal sign, because my math now works as if everything is on the positive alignment side
                inslope *= sign;
                outslope *= sign;


                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Radius, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), sign), out tryParseResult))
                {
                    r = tryParseResult;
                }

                // A negative radius uses its magnitude but flips the normals below, which puts the
                // center on the other side of the tangent.
                bool ReverseR = r < 0;

                if(ReverseR)
                {
                    r = Math.Abs( r );
                }

                System.Windows.Vector vin = new System.Windows.Vector(1, inslope);
                vin.Normalize();
                // vnorm_in is vin turned a quarter turn clockwise; for slope 0 it is (0, -1),
                // pointing down.
                System.Windows.Vector vnorm_in = new System.Windows.Vector(vin.Y, -vin.X);

                System.Windows.Vector vout = new System.Windows.Vector(1, outslope);
                vout.Normalize();
                System.Windows.Vector vnorm_out = new System.Windows.Vector(vout.Y, -vout.X);



                if(ReverseR)
                {
                    vnorm_in *= -1;
                    vnorm_out *= -1;
                }

                // When the out slope is greater than the in slope, as the side sees it, the curve
                // bends upward, so both normals are turned round to keep the center on the inner
                // side of the bend.
                if ((sign > 0 && outslope > inslope) ||
                    (sign < 0 && outslope < inslope))
                {
                    vnorm_in *= -1;
                    vnorm_out *= -1;
                }

                // With the defaults on the positive side, vin is (0.894, 0.447) and vnorm_in is
                // (0.447, -0.894), so C is Ctr plus (0.447, -0.894). vnorm_out is (-0.447,
                // -0.894), so the end point is C plus (0.447, 0.894), which is Ctr plus (0.894,
                // 0).
                var C = Ctr.ToPoint() + (r * vnorm_in);

                //The end point is in the opposite direction of the out-normal
                Pz.FromPoint(C + (r * -vnorm_out));

                System.Windows.Point Mid;


                // Mid receives the tangent intersection. When IntersectLines returns false, no
                // link is produced and Pz falls back to the origin.
                if (GsaGeometryHelper.IntersectLines(Ctr.ToPoint(), Pz.ToPoint(), inslope, outslope, out Mid))
                {
                    //Create the intermediate point that defines the two lines
                    if (SaRtUtils.GetHostIsSaS()())
                    {
                        var Pm = new SaPointBase();
                        Pm.FromPoint(Mid);
                        Pm.GeometryId = GeometryId;
                        // Construction points carry id -1 and are not reported by GetMyPointIds.
                        Pm.Id = -1;
                        Pm.SetGeom(this);
                        Pm.PointType = PointTypeEnum.ConstructionPoint;
                        PointsList.Add(Pm);
                    }

                    var midpoints = new List<ISaPointBase>();

                    if (SaRtUtils.GetHostIsSaS()())
                    {
                        var Pc = new SaPointBase();
                        Pc.FromPoint(C);
                        Pc.GeometryId = GeometryId;
                        Pc.Id = -1;
                        Pc.SetGeom(this);
                        Pc.PointType = PointTypeEnum.ConstructionPoint;
                        PointsList.Add(Pc);
                    }

                    //Create the curved link.  
                    var Lz = new SaLinkBase();
                    Lz.P0 = Ctr;
                    Lz.P1 = Pz;
                    // -1 stands in for the reference point id when link codes are evaluated.
                    Lz.Codes = SaRtUtils.GetParamValue()(LinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), -1, sign);
                    Lz.Id = int.Parse(LinkId);
                    Lz.GeometryId = GeometryId;


                    double Start, Stop;


                    // Both angles are measured around C with Atan2, so each lies between -π and π.
                    Start = CalcTheta(C, Ctr.ToPoint());
                    Stop = CalcTheta(C, Pz.ToPoint());
                    bool doflip = false;

                    double alpha = Stop - Start;

                    // Shifting one end by a full turn keeps the sweep within π. This draws the
                    // shorter arc between the tangent points rather than the long way round.
                    if (alpha > Math.PI)
                        Stop -= (2 * Math.PI);
                    else if (alpha < (-1.0 * Math.PI))
                        Start -= (2 * Math.PI);

                    // With the defaults, Start is about 2.034 and Stop about 1.107, so the step is
                    // 0.927 / 16, about 0.058.
                    double RevisedAlpha = Math.Abs((Stop - Start) / ConversionUtils.ParseDouble(NumSegs));


                    // The loop below needs Start below Stop. tryParseResult serves as the swap
                    // temporary, and doflip records the swap so the points can later be put back
                    // in order from Ctr to Pz.
                    if (Stop < Start)
                    {
                        doflip = true;
                        tryParseResult = Start;
                        Start = Stop;
                        Stop = tryParseResult;
                    }

                    if (RevisedAlpha != 0)
                    {
                        // Only interior points are generated, normally NumSegs - 1 of them,
                        // because the arc's ends are Ctr and Pz themselves. With the defaults that
                        // gives 15 points at angles from about 1.165 to 1.976.
                        for (double a = Start + RevisedAlpha; a < Stop; a += RevisedAlpha)
                        {
                            double x = C.X + r * Math.Cos(a);
                            double y = C.Y + r * Math.Sin(a);

                            var pz = new SaPointBase();
                            pz.Offset = x;
                            pz.Elevation = y;
                            // Midpoints are deferred and carry no Id; each is added both to the
                            // link and to the returned point list.
                            pz.IsDeferred = true;
                            pz.SetGeom(this);
                            midpoints.Add(pz);
                        }
                        if (doflip)
                            midpoints.Reverse();
                    }

                    Lz.AddMidpoints(midpoints);

                    PointsList.AddRange(midpoints);

                    Lz.Exists = true;

                    Links = new ISaLinkBase[] { Lz };
                }
                else
                {
                    GenerateZeroPoint = true;
                }
            }
            else
            {
                GenerateZeroPoint = true;
            }

            if (GenerateZeroPoint)
            {
                // The fallback only moves Pz; Links stays null and the point is still returned.
                Pz.FromPoint(new System.Windows.Point(0.0, 0.0));
            }

            Points = PointsList;

            // True is returned even when no arc was built.
            return true;
        }

        /// <summary>
        /// Returns the angle of p around Ctr in radians, counted from the positive offset axis
        /// toward increasing elevation.
        /// </summary>
        private double CalcTheta(System.Windows.Point Ctr, System.Windows.Point p)
        {
            System.Windows.Vector v = p - Ctr;
            double Theta = Math.Atan2(v.Y, v.X);
            return Theta;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            var retIDs = string.Empty;
            System.Text.StringBuilder sb = null;

            // A label is produced only for this geometry's own link id; any other id gets an empty
            // string.
            if (Id == LinkId)
            {
                sb = new System.Text.StringBuilder();

                sb = sb.Append("[" + LinkId + "]");

                if (LinkCodes.Trim() != string.Empty)
                {
                    // Codes are expanded with no point and a side factor of 1.0.
                    string expandedCodes = GsaGeometryHelper.GetParamValueGseLayout(LinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + expandedCodes);
                }

                retIDs = sb.ToString();

                sb.Length = 0;
                sb = null;
            }

            return retIDs;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override List<string> GetMyLinkIds()
        {
            // The list always holds exactly the one link id.
            return new string[] { LinkId }.ToList();
        }

        public override void SetMyLinkIds(int seed)
        {
            LinkId = seed.ToString();
        }

        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int id = -1;
            // Ids that do not parse are left unchanged. For example, with LinkId 5, StartAt 4 and
            // Offset 3 the id becomes 8, while an id of 3 would stay 3.
            if (int.TryParse(LinkId, out id))
            {
                if (id >= StartAt)
                {
                    id += Offset;
                    LinkId = id.ToString();
                }
            }
        }

        public override List<string> GetMyPointIds()
        {
            // Only PointId is listed; the midpoints and construction points are not included.
            return new string[] { PointId }.ToList();
        }

        public override void SetMyPointIds(int seed)
        {
            PointId = seed.ToString();
        }

        public override void OffsetPointIds(int Offset, int StartAt)
        {
            base.OffsetPointIds(Offset, StartAt);
        }


        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            var retIDs = string.Empty;
            // Mirrors GetLinkLabelText for the end point, with the id in parentheses instead of
            // brackets.
            if (Id == PointId)
            {

                var sb = new System.Text.StringBuilder();

                sb = sb.Append("(" + PointId + ")");


                if (PointCodes.Trim() != string.Empty)
                {
                    string expandedCodes = GsaGeometryHelper.GetParamValueGseLayout(PointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + expandedCodes);
                }

                retIDs = sb.ToString();

                sb.Length = 0;
                sb = null;
            }

            return retIDs;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ConstrainedCurve;
        }
    }
}
