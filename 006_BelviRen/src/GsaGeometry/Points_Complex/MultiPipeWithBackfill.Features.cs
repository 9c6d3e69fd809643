/*
 * Builds the cross-section for a bundle of pipes surrounded by backfill and insulation.
 * GetGeometry resolves every parameter through the runtime's GetParamValue and creates eight fixed
 * points and two links. In layout mode it places them from the layout width, height and radius;
 * otherwise it places them from the extents of each pipe found through the multi-target parameter.
 * The low, left, right and high points end up on the pipes' extents, the backfill points sit
 * minimum cover above the crowns, and the insulation link follows the backfill link at the
 * insulation thickness. Disabled backfill or insulation is masked rather than left out.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    public partial class MultiPipeWithBackfill
    {
        /// <summary>
        /// Returns multi-shape cross-section geometric data.
        /// </summary>
        /// <param name="Mode">The mode.</param>
        /// <param name="SaRtUtils">The subassembly runtime.</param>
        /// <param name="Points">The returned Points collection.</param>
        /// <param name="Links">The returned Links collection.</param>
        /// <param name="Shapes">The returned Shapes collection.</param>
        /// <returns></returns>
        public override bool GetGeometry(
            SaMode Mode,
            GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points,
            out IEnumerable<ISaLinkBase> Links,
            out IEnumerable<ISaShapeBase> Shapes)
        {
            // Set by the reference point lookup. It becomes Exists on every fixed point and on
            // both links, and it gates both the pipe search and the backfill placement further
            // down.
            bool validReferencePoint;
            ISaPointBase referencePoint = SaRtUtils.GetRefPoint()(RefPoint, out validReferencePoint);
            // CL works as a side sign. Horizontal distances are multiplied by it so the geometry
            // mirrors, and the pipe query receives it as the test CL > 0.
            double CL = SaRtUtils.GetSide()();
            var newPoints = new List<ISaPointBase>();
            var newLinks = new List<ISaLinkBase>();
            // Left null in layout mode. In the other branch it is reset to null when no shape was
            // produced, so callers see null rather than an empty list.
            List<ISaShapeBase> newShapes = null;

            // save the default point IDs on input
            int defaultPointId = int.Parse(PointId);
            // int.Parse throws on a non-numeric Id. The constructor's "-1" and the numbers
            // assigned by SetMyPointIds and SetMyLinkIds both parse.
            int defaultRightPointId = int.Parse(RightPointId);
            int defaultLeftPointId = int.Parse(LeftPointId);
            int defaultHighPointId = int.Parse(HighPointId);
            int defaultBackfillLeftPointId = int.Parse(BackfillLeftPointId);
            int defaultBackfillRightPointId = int.Parse(BackfillRightPointId);
            int defaultInsulationLeftPointId = int.Parse(InsulationLeftPointId);
            int defaultInsulationRightPointId = int.Parse(InsulationRightPointId);
            int defaultBackfillLinkId = int.Parse(BackfillLinkId);
            int defaultInsulationLinkId = int.Parse(InsulationLinkId);

            // get the codes
            string ptCodes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            // Every code list is resolved for this subassembly, point, reference point and side,
            // then trimmed, so the later empty-string tests also treat whitespace-only input as no
            // codes.
            string rtCodes = SaRtUtils.GetParamValue()(RightPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string ltCodes = SaRtUtils.GetParamValue()(LeftPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string hiCodes = SaRtUtils.GetParamValue()(HighPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string bfLeftCodes = SaRtUtils.GetParamValue()(BackfillLeftPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string bfRightCodes = SaRtUtils.GetParamValue()(BackfillRightPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string insLeftCodes = SaRtUtils.GetParamValue()(InsulationLeftPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string insRightCodes = SaRtUtils.GetParamValue()(InsulationRightPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string bfLinkCodes = SaRtUtils.GetParamValue()(BackfillLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string insLinkCodes = SaRtUtils.GetParamValue()(InsulationLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string gtxLinkCodes = SaRtUtils.GetParamValue()(GeotextileLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string pipeLinkCodes = SaRtUtils.GetParamValue()(PipeLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();
            string pipeShapeCodes = SaRtUtils.GetParamValue()(PipesShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).Trim();

            // get the logical properties
            bool doBackfill = SaRtUtils.GetParamValue()(AddBackfill, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).ToUpper().StartsWith("Y");
            // A flag is true when its resolved value starts with Y in any case, so "Yes" and "y"
            // switch it on and "No" or an empty value leave it off.
            bool doInsulation = SaRtUtils.GetParamValue()(AddInsulation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).ToUpper().StartsWith("Y");
            bool doSimpleBf = SaRtUtils.GetParamValue()(UseSimpleBackfill, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).ToUpper().StartsWith("Y");
            bool doBfGtx = SaRtUtils.GetParamValue()(ApplyGeotextileToBackfill, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).ToUpper().StartsWith("Y");
            bool doInsGtx = SaRtUtils.GetParamValue()(ApplyGeotextileToInsulation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL).ToUpper().StartsWith("Y");

            // parse the insulation thickness
            double insThk = 0.0d;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(InsulationThickness, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL), out insThk);

            // no thickness means no insulation
            if (insThk == 0.0d)
            {
                // A zero thickness, whether entered or left by the parse, turns insulation off
                // even when AddInsulation is Yes. The insulation points and link are then masked
                // below.
                doInsulation = false;
            }

            // parse remaining distances
            double minDiameter = 0.0d;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(PipesMinDiameterThreshold, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL), out minDiameter);
            // Only magnitudes are kept for diameter, cover and slope. Direction comes from CL and
            // from which crown is higher, not from the sign the user typed.
            minDiameter = Math.Abs(minDiameter);

            double minCover = 0.0d;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(PipeMinCover, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL), out minCover);
            minCover = Math.Abs(minCover);

            double slope = 0.0d;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(BackfillTransitionSlope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL), out slope);
            slope = Math.Abs(slope);

            // add the low point
            var p0 = new SaPointBase();
            // The fixed points are created in the order low, left, right, high, backfill left and
            // right, insulation left and right. This is the same order GetMyPointIds returns and
            // SetMyPointIds numbers.
            p0.Codes = ptCodes;
            p0.Id = defaultPointId;
            newPoints.Add(p0);

            // add the left point
            var p1 = new SaPointBase();
            p1.Codes = ltCodes;
            p1.Id = defaultLeftPointId;
            newPoints.Add(p1);

            // add the right point
            var p2 = new SaPointBase();
            p2.Codes = rtCodes;
            p2.Id = defaultRightPointId;
            newPoints.Add(p2);

            // add the high point
            var p3 = new SaPointBase();
            p3.Codes = hiCodes;
            p3.Id = defaultHighPointId;
            newPoints.Add(p3);

            // add backfill left point (if enabled)
            var p4 = new SaPointBase();
            p4.Codes = bfLeftCodes;
            p4.Id = defaultBackfillLeftPointId;
            // The backfill points are always created and only masked when backfill is off, so the
            // set of fixed points and their Ids never changes with the flags.
            if (!doBackfill)
            {
                p4.PointType = PointTypeEnum.Masked;
            }

            newPoints.Add(p4);

            // add backfill right point (if enabled)
            var p5 = new SaPointBase();
            p5.Codes = bfRightCodes;
            p5.Id = defaultBackfillRightPointId;
            if (!doBackfill)
            {
                p5.PointType = PointTypeEnum.Masked;
            }

            newPoints.Add(p5);

            // add insulation left point (if enabled)
            var p6 = new SaPointBase();
            p6.Codes = insLeftCodes;
            p6.Id = defaultInsulationLeftPointId;
            // Insulation is placed by offsetting the backfill link, so its points are masked when
            // either insulation or backfill is off.
            if (!doInsulation || !doBackfill)
            {
                p6.PointType = PointTypeEnum.Masked;
            }

            newPoints.Add(p6);

            // add insulation right point (if enabled)
            var p7 = new SaPointBase();
            p7.Codes = insRightCodes;
            p7.Id = defaultInsulationRightPointId;
            if (!doInsulation || !doBackfill)
            {
                p7.PointType = PointTypeEnum.Masked;
            }

            newPoints.Add(p7);

            // set final point properties
            foreach (SaPointBase p in newPoints)
            {
                // The loop runs before any pipe or midpoint is added, so only the eight fixed
                // points are stamped here. Each one starts at the reference point until a later
                // step moves it.
                p.GeometryId = GeometryId;
                p.SetGeom(this);
                p.Exists = validReferencePoint;
                p.FromPoint(referencePoint.ToPoint());
            }

            // if there are geotextile codes...
            if (gtxLinkCodes.Trim() != string.Empty)
            {
                // Geotextile codes are appended after a comma. For example, insulation codes "Ins"
                // with geotextile "Gtx" give "Ins, Gtx", and empty insulation codes give just
                // "Gtx".
                if (doInsulation)
                {
                    // and if we're doing insulation geotextile...
                    if (doInsGtx && gtxLinkCodes.Trim() != string.Empty)
                    {
                        // add the gtx id to current link codes...
                        if (insLinkCodes != string.Empty)
                        {
                            insLinkCodes += ", ";
                        }

                        insLinkCodes += gtxLinkCodes;
                    }
                }

                if (doBackfill)
                {
                    // and if we're doing backfill geotextile...
                    if (doBfGtx && gtxLinkCodes.Trim() != string.Empty)
                    {
                        // add the gtx id to current link codes...
                        if (bfLinkCodes != string.Empty)
                        {
                            bfLinkCodes += ", ";
                        }

                        bfLinkCodes += gtxLinkCodes;
                    }
                }
            }

            // create the backfill link
            var bfLink = new SaLinkBase();
            // Joins the backfill left and right points. In the sloped case two midpoints are added
            // to it later, which makes it complex for the insulation step.
            bfLink.Id = defaultBackfillLinkId;
            bfLink.Codes = bfLinkCodes;
            bfLink.GeometryId = GeometryId;
            bfLink.P0 = p4;
            bfLink.P1 = p5;
            bfLink.Exists = validReferencePoint;
            if (!doBackfill)
            {
                bfLink.LinkType = LinkTypeEnum.Masked;
            }

            newLinks.Add(bfLink);

            // create the insulation link
            var insLink = new SaLinkBase();
            // Joins the insulation left and right points. Its end points are moved only after the
            // backfill link has its final shape.
            insLink.Id = defaultInsulationLinkId;
            insLink.Codes = insLinkCodes;
            insLink.GeometryId = GeometryId;
            insLink.P0 = p6;
            insLink.P1 = p7;
            insLink.Exists = validReferencePoint;
            if (!doInsulation || !doBackfill)
            {
                insLink.LinkType = LinkTypeEnum.Masked;
            }

            newLinks.Add(insLink);

            // initialize the pipe radius
            double pipeRadius = 0;

            // the next highest pipe crown, used for the backfill transition
            Point nextHighPoint = new Point();
            // nextHighPoint holds the second-highest crown for the backfill slope, and this flag
            // tells whether that value has been set.
            bool foundNextHighPoint = false;

            // parse the number of segments
            double numSegs = ConversionUtils.ParseDouble(NumSegs);

            // did we call from layout mode?
            if (Mode == SaMode.Layout)
            {
                // Forcing the flag true makes layout mode use the left display pipe's crown, set
                // below, as the second crown.
                foundNextHighPoint = true;

                // initialize the layout delta to zero
                double layoutDeltaOffset = 0.0d;

                // add the layout delta offset, scaled by cl
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL), out layoutDeltaOffset);
                // The horizontal delta is scaled by CL so it mirrors with the side. The elevation
                // delta below is not scaled.
                layoutDeltaOffset = layoutDeltaOffset * CL;

                // initialize layout elevation delta to zero
                double layoutDeltaElevation = 0.0d;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL), out layoutDeltaElevation);

                // read the layout width
                double width = 0.0d;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutWidth, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL), out width);
                width = Math.Abs(width);
                // The width keeps the sign of CL, so for a negative side the left and right points
                // swap sides of the centroid.
                width = width * CL;

                // read the layout height
                double height = 0.0d;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutHeight, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL), out height);
                height = Math.Abs(height);

                // read the layout pipe radius
                double layoutPipeRadius = 0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutPipeRadius, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), CL), out layoutPipeRadius);
                layoutPipeRadius = Math.Abs(layoutPipeRadius);

                // set the pipe radius to pipe radius for display geometry
                pipeRadius = layoutPipeRadius;

                // find the centroid
                Vector p3Delta = new Vector(layoutDeltaOffset, layoutDeltaElevation);
                // The centroid is the reference point shifted by the layout offset and elevation
                // deltas.
                Point centroid = referencePoint.ToPoint() + p3Delta;

                // set the point locations (as if symmetric!)
                p0.FromPoint(centroid + new Vector(0, -height / 2.0d));
                // With the defaults (width 2, height 1, radius 0.2, CL 1, no deltas) and the
                // reference point at the origin: low (0, -0.5), left (-1, 0), right (1, 0.3), high
                // (0.8, 0.5).
                p1.FromPoint(centroid + new Vector(-width / 2.0d, 0));
                p2.FromPoint(centroid + new Vector(width / 2.0d, height / 2.0d - layoutPipeRadius));
                p3.FromPoint(centroid + new Vector((width / 2.0d) - (CL * layoutPipeRadius), height / 2.0d));

                // create a list of pipe centers
                List<Point> ptList = new List<Point>();

                // calculate the bb nearest left neighbor
                Point ptBBNearestLeft = new Point();
                // Three display pipes touch the box. The left pipe's center is one radius inside
                // the left point, (-0.8, 0). The right pipe's center is (0.8, 0.3), so its crown
                // lands on the high point. The bottom pipe's center is (0, -0.3), so its lowest
                // point is the low point.
                ptBBNearestLeft = p1.ToPoint() + new Vector(CL * layoutPipeRadius, 0);
                ptList.Add(ptBBNearestLeft);

                // calculate the bb nearest right neighbor
                Point ptBBNearestRight = new Point();
                ptBBNearestRight = p2.ToPoint() - new Vector(CL * layoutPipeRadius, 0);
                ptList.Add(ptBBNearestRight);

                // calculate the bb nearest up neighbor
                Point ptBBNearestUp = new Point();
                ptBBNearestUp = p0.ToPoint() + new Vector(0, layoutPipeRadius);
                ptList.Add(ptBBNearestUp);

                // draw a pipe around each center
                foreach (Point pt in ptList)
                {
                    // construct the tube
                    var ptPipe = new SaPointBase();
                    // The ring starts at angle 0 on the circle, and the link both starts and ends
                    // on that point. The circle is closed only through the midpoints added below.
                    ptPipe.FromPoint(pt + new Vector(layoutPipeRadius, 0));
                    // Generated points take Id -1 instead of one of the parameter Ids and are
                    // marked virtual and masked.
                    ptPipe.Id = -1;
                    ptPipe.IsVirtual = true;
                    ptPipe.GeometryId = GeometryId;
                    ptPipe.SetGeom(this);
                    ptPipe.PointType = PointTypeEnum.Masked;
                    newPoints.Add(ptPipe);

                    // construct the link for the tube
                    var ptLink = new SaLinkBase();
                    ptLink.Id = -1;
                    ptLink.LinkType = LinkTypeEnum.Normal;
                    ptLink.GeometryId = GeometryId;
                    ptLink.Codes = pipeLinkCodes;

                    ptLink.P0 = ptPipe;
                    ptLink.P1 = ptPipe;

                    // find the pipe segment arcs
                    double theta = (2 * Math.PI) / (numSegs * 2);
                    double thetaI = theta;

                    // while the total arc is less than 2 pi...
                    while (thetaI < 2 * Math.PI)
                    {
                        // calculate the next midpoint and add it
                        Vector delta = new Vector(Math.Cos(thetaI) * layoutPipeRadius, Math.Sin(thetaI) * layoutPipeRadius);
                        var ptLinkMid = new SaPointBase();
                        ptLinkMid.FromPoint(pt + delta);
                        ptLinkMid.Id = -1;
                        ptLinkMid.IsVirtual = true;
                        ptLinkMid.GeometryId = GeometryId;
                        ptLinkMid.SetGeom(this);
                        ptLinkMid.PointType = PointTypeEnum.Masked;
                        ptLink.AddMidpoint(ptLinkMid);
                        newPoints.Add(ptLinkMid);

                        // add an arc
                        thetaI += theta;
                    }

                    newLinks.Add(ptLink);
                    // The same crown, one radius above the left point, is assigned on every pass,
                    // so it ends as the second crown for the backfill slope.
                    nextHighPoint = p1.ToPoint() + new Vector(0, layoutPipeRadius);
                }
            }
            else
            {
                // create the shapes list
                newShapes = new List<ISaShapeBase>();

                // initialize the results
                string shapeCodes = string.Empty;
                // At most one message is collected during the search. It is posted once after the
                // search ends.
                string errorMsg = string.Empty;

                // is the reference point valid?
                if (validReferencePoint)
                {
                    // is there a pipe targets parameter?
                    if (PipesTarget != string.Empty && PipesTarget.ToUpper().Contains("\\\\XP"))
                    {
                        // Note that the MultiPipeWithBackfill geometry only supports a single
                        // target parameter.

                        // extract the target from the path.
                        string target = string.Empty;
                        // When the path starts with the XP marker, the marker is removed to give
                        // the parameter name. Otherwise the last piece of the split path is used
                        // as the name.
                        if (PipesTarget.ToUpper().StartsWith("\\\\XP"))
                        {
                            target = PipesTarget.ToUpper().Replace("\\\\XP", string.Empty);
                        }
                        else
                        {
                            var cascade = PipesTarget.ToUpper().Split("\\\\XP".ToCharArray());
                            target = cascade.Last();
                        }

                        // get the handle to the parameter
                        var param = GetParentSubassembly().ExternalParameters.GetParameter(target);
                        if (param is IMultiTargetParameter)
                        {
                            // initialize to unknown P0, P1, P2, P3
                            Point ptP0 = new Point();
                            Point ptP1 = new Point();
                            Point ptP2 = new Point();
                            Point ptP3 = new Point();

                            // is this the first valid point?
                            bool isFirstPoint = true;

                            // Each index from 0 to MaxTargets - 1 is queried as the target path
                            // followed by "[index]", so "P" becomes "P[0]", "P[1]" and so on.
                            for (int index = 0; index < (param as IMultiTargetParameter).MaxTargets; index++)
                            {
                                // An exception while handling one index is caught, and the loop
                                // moves on to the next index.
                                try
                                {
                                    string indexTarget = PipesTarget + string.Format("[{0}]", index.ToString());

                                    // initialize the pipe dimensions
                                    double widthOut = 0.0d;
                                    double heightOut = 0.0d;
                                    double actualCoverOut = 0.0d;
                                    double designCoverOut = 0.0d;

                                    // initialize the shape
                                    PipeCrossSectionShapeEnum shape = PipeCrossSectionShapeEnum.Undefined;

                                    // initialize the invert location
                                    Point invert = new Point();

                                    // The call returns false when the indexed target does not
                                    // resolve at the current station. On true it supplies the
                                    // width, height, shape and invert point of that pipe.
                                    if (SaRtUtils.GetPipeProperties()(indexTarget, GetParentSubassembly(), SaRtUtils.GetCurrentStation()(), Mode, (CL > 0), out widthOut, out heightOut, out actualCoverOut, out designCoverOut, out shape, out invert))
                                    {
                                        // calculate the new pipe radius
                                        double newRadius = widthOut / 2.0d;
                                        // The extents treat each pipe as a circle of half its
                                        // width around the returned invert point. The horizontal
                                        // step carries the sign of CL.
                                        Vector radiusDelta = new Vector(0, newRadius);
                                        Vector horzDelta = new Vector(CL * newRadius, 0);

                                        // update layout 
                                        if (isFirstPoint)
                                        {
                                            // The first resolved pipe sets all four extents and
                                            // pipeRadius. Later pipes can only push the extents
                                            // outward.
                                            isFirstPoint = false;
                                            ptP0 = invert - radiusDelta;
                                            ptP1 = invert - horzDelta;
                                            ptP2 = invert + horzDelta;
                                            ptP3 = invert + radiusDelta;
                                            pipeRadius = newRadius;
                                        }
                                        else
                                        {
                                            if ((invert - radiusDelta).Y < ptP0.Y)
                                            {
                                                ptP0 = invert - radiusDelta;
                                            }

                                            // With CL = 1 a candidate replaces the left extent
                                            // when its X is smaller. With CL = -1 it replaces it
                                            // when its X is larger, so "left" follows the side.
                                            if (CL * ((invert - horzDelta).X - ptP1.X) < 0)
                                            {
                                                ptP1 = invert - horzDelta;
                                            }

                                            if (CL * ((invert + horzDelta).X - ptP2.X) > 0)
                                            {
                                                ptP2 = invert + horzDelta;
                                            }

                                            if ((invert + radiusDelta).Y > ptP3.Y)
                                            {
                                                // if we're replacing the highest crown, keep the previous one;
                                                // we'll need it for the backfill slope calc
                                                nextHighPoint = ptP3;
                                                // When a higher crown appears, the previous highest
                                                // becomes the second crown. pipeRadius always
                                                // belongs to the pipe that owns the highest crown,
                                                // because the slope origin needs it.
                                                foundNextHighPoint = true;

                                                // save the new
                                                ptP3 = invert + radiusDelta;
                                                pipeRadius = newRadius;
                                            }

                                            // save the value if we don't already have one or if it lies between the two
                                            if ((!foundNextHighPoint) || ((invert + radiusDelta).Y > nextHighPoint.Y && (invert + radiusDelta).Y < ptP3.Y))
                                            {
                                                // A crown becomes the second crown when none has
                                                // been set yet, or when it lies strictly between the
                                                // current second crown and the highest. For crowns
                                                // 2, 5, 3 the result is highest 5 and second 3.
                                                nextHighPoint = invert + radiusDelta;
                                                foundNextHighPoint = true;
                                            }
                                        }

                                        // build the pipe geometry
                                        bool isCircular = false;
                                        double radius = 0;
                                        double angleROS = 0;
                                        // The helper returns radial points for the pipe's shape
                                        // and segment count. It also reports whether the pipe is
                                        // circular, its radius, and angleROS, which is used as the
                                        // tolerance for the angle matches below.
                                        List<GsaGeometryHelper.RadialPoint> geomPts = GsaGeometryHelper.CalculatePipeGeometry(widthOut, heightOut, shape, numSegs, out isCircular, out radius, out angleROS).ToList();

                                        // if there are geomPts...
                                        if (geomPts != null)
                                        {

                                            // The outline is split into two links. The first
                                            // carries angles from 0 to pi and the second from pi
                                            // to 2 pi, and each gets the pipe link codes.
                                            SaLinkBase ptsForP0 = new SaLinkBase();
                                            ptsForP0.Id = -2;
                                            ptsForP0.GeometryId = GeometryId;
                                            ptsForP0.Codes = pipeLinkCodes;

                                            SaLinkBase ptsForP6 = new SaLinkBase();
                                            ptsForP6.Id = -3;
                                            ptsForP6.GeometryId = GeometryId;
                                            ptsForP6.Codes = pipeLinkCodes;

                                            foreach (GsaGeometryHelper.RadialPoint r in geomPts)
                                            {
                                                var newPt = new SaPointBase();
                                                newPt.GeometryId = this.GeometryId;
                                                newPt.SetGeom(this);
                                                newPt.Id = -1;
                                                newPt.IsDeferred = true;
                                                newPt.PointType = PointTypeEnum.Masked;
                                                newPt.Exists = validReferencePoint; // plotting the calculated geom!
                                                newPt.FromPoint(invert + r.ToVector());

                                                // which dimension do we add this to?
                                                if (GsaGeometryHelper.FuzzyEquals(r.theta, 0, angleROS))
                                                {
                                                    // A point near angle 0 starts the first link, and a
                                                    // point near 2 pi ends the second. A point near pi
                                                    // ends the first link, and a copy of it with Id -7
                                                    // starts the second, so the two links do not share
                                                    // one point object. All other points become
                                                    // midpoints of whichever half their angle falls in.
                                                    newPt.Id = -2;
                                                    ptsForP0.P0 = newPt;
                                                    newPoints.Add(newPt);
                                                }
                                                else if (GsaGeometryHelper.FuzzyEquals(r.theta, Math.PI * 2, angleROS))
                                                {
                                                    newPt.Id = -6;
                                                    ptsForP6.P1 = newPt;
                                                    newPoints.Add(newPt);
                                                }
                                                else if (GsaGeometryHelper.FuzzyEquals(r.theta, Math.PI, angleROS))
                                                {
                                                    newPt.Id = -3;
                                                    ptsForP0.P1 = newPt;
                                                    newPoints.Add(newPt);

                                                    // add the lower corner point
                                                    var ptLowCorner = new SaPointBase();
                                                    ptLowCorner.GeometryId = this.GeometryId;
                                                    ptLowCorner.SetGeom(this);
                                                    ptLowCorner.Id = -7;
                                                    ptLowCorner.IsDeferred = true;
                                                    ptLowCorner.PointType = PointTypeEnum.Masked;
                                                    ptLowCorner.Exists = validReferencePoint; // plotting the calculated geom!
                                                    ptLowCorner.FromPoint(newPt.ToPoint());
                                                    ptsForP6.P0 = ptLowCorner;
                                                    newPoints.Add(ptLowCorner);

                                                }
                                                else if (r.theta < Math.PI)
                                                {
                                                    newPt.Id = -4;
                                                    ptsForP0.AddMidpoint(newPt);
                                                }
                                                else
                                                {
                                                    newPt.Id = -5;
                                                    ptsForP6.AddMidpoint(newPt);
                                                }
                                            }

                                            // if no end point was found, close the upper link on the start point
                                            if (ptsForP6.P1 == null)
                                            {
                                                // When no point matched 2 pi, the second link ends
                                                // on the first link's start point, so the outline is
                                                // still closed.
                                                ptsForP6.P1 = ptsForP0.P0;
                                            }

                                            // create and remember a pipe shape
                                            if (!isCircular)
                                            {
                                                // A shape made from the two half links is added only
                                                // when the pipe is not circular.
                                                if (newShapes == null)
                                                {
                                                    newShapes = new List<ISaShapeBase>();
                                                }

                                                // Shape codes are applied when the threshold is zero
                                                // or when the pipe is at least that wide. With a
                                                // threshold of 0.3, a pipe 0.25 wide gets no codes
                                                // and one 0.3 wide does.
                                                string shapeCodesToUse = minDiameter <= 0 || widthOut >= minDiameter ? pipeShapeCodes : string.Empty;

                                                var newShape = new SaShapeBase();
                                                newShape.GeometryId = GeometryId;
                                                newShape.Id = -1;
                                                newShape.SetSaLinks(new ISaLinkBase[] { ptsForP0, ptsForP6 }.ToList());
                                                newShape.Codes = shapeCodesToUse;
                                                newShapes.Add(newShape);
                                            }
                                        }
                                        else
                                        {
                                            // A null point list is reported as an unsupported
                                            // shape, and the loop continues with the next index.
                                            SaRtUtils.PostError()(string.Format("Unsupported pipe shape: {0}", shape.ToString()));
                                        }
                                    }
                                    else
                                    {
                                        // check whether the parameter holds any targets at all
                                        bool isComplex = false;
                                        // After a failed lookup, the parameter's runtime value is
                                        // checked. When it is not an object sequence, is empty, or
                                        // holds only nulls, the loop stops with the no-targets
                                        // message. A null runtime value does not stop the loop.
                                        if (param.RuntimeValue != null)
                                        {
                                            IEnumerable<Object> collection = param.RuntimeValue as IEnumerable<Object>;
                                            isComplex = (collection == null ||
                                                    Enumerable.Count(collection) == 0 ||
                                                    Enumerable.Count(collection.Where(o => !(o == null))) == 0);
                                        }

                                        if (isComplex)
                                        {
                                            // there are no targets...unrecoverable
                                            errorMsg = "No pipe targets were found!";
                                            break;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }

                            // apply the extents to the low, left, right and high points
                            if (!isFirstPoint)
                            {
                                // The extents are applied only if at least one pipe resolved;
                                // otherwise the four points stay at the reference point.
                                p0.FromPoint(ptP0);
                                p1.FromPoint(ptP1);
                                p2.FromPoint(ptP2);
                                p3.FromPoint(ptP3);
                            }
                        }
                    }
                    else
                    {
                        errorMsg = "Pipes target is missing or invalid.";
                    }
                }

                // Post an error?
                if (errorMsg != string.Empty)
                {
                    SaRtUtils.PostError()(errorMsg);
                }

                // An empty shape list is returned as null.
                if (newShapes.Count == 0)
                {
                    newShapes = null;
                }
            }

            // Backfill and insulation placement runs only for a valid reference point. Otherwise
            // those points keep the reference location set earlier.
            if (validReferencePoint)
            {
                // add the remaining points
                if (doBackfill)
                {
                    // without a second crown, use the high point
                    if (!foundNextHighPoint)
                    {
                        // With no second crown the high point stands in for it. That makes the
                        // test below pick the flat backfill.
                        nextHighPoint = p3.ToPoint();
                    }

                    // is the backfill flat?
                    if (doSimpleBf || nextHighPoint == p3.ToPoint() || slope == 0)
                    {
                        // Flat backfill puts both points minimum cover above the highest crown, at
                        // the left and right offsets. For example, a crown at 10.00 with cover
                        // 0.35 gives 10.35.
                        p4.FromPoint(new Point(p1.Offset, p3.Elevation + minCover));   // left
                        p5.FromPoint(new Point(p2.Offset, p3.Elevation + minCover));   // right
                    }
                    else
                    {
                        // convert slope unitless to inverse slope vector
                        slope = slope * CL;
                        // True when the highest crown lies on the CL-positive side of the second
                        // crown. When it does not, the slope sign is flipped below so the line
                        // rises toward the highest crown.
                        bool rightPointIsHigher = ((CL * (p3.Offset - nextHighPoint.X)) > 0);

                        // reverse inverse slope for left point
                        if (rightPointIsHigher == false)
                        {
                            slope = -1.0d * slope;
                        }

                        // The vector (1, -1/slope) is perpendicular to the slope direction (1,
                        // slope). For slope 1 it normalizes to (0.707, -0.707).
                        double invSlope = -1.0d / slope;

                        Vector invSlopeVector = new Vector(1, invSlope);

                        // normalize the inverse slope
                        invSlopeVector.Normalize();

                        // left pt elevation gets the next highest crown or the highest
                        p4.FromPoint(
                            new Point(p1.Offset,
                                ((rightPointIsHigher ? nextHighPoint.Y :
                                p3.Elevation) + minCover)));       // left

                        // right pt elevation gets the highest crown or the next highest
                        p5.FromPoint(
                            new Point(
                                p2.Offset,
                                (rightPointIsHigher ? p3.Elevation : nextHighPoint.Y) + minCover));  // right

                        // origin at the center of the highest pipe
                        Point origin = new Point(p3.Offset, p3.Elevation - pipeRadius);

                        // The origin is the center of the highest pipe. Moving pipeRadius plus
                        // minCover along the perpendicular gives a point where a line of the given
                        // slope touches the cover circle. With the origin at (0, 0), radius 0.5,
                        // cover 0.5, CL 1 and the right side higher, the point is (-0.707, 0.707).
                        Point pointOnSlopeAtYpipe = rightPointIsHigher ? origin - ((pipeRadius + minCover) * CL * invSlopeVector)
                            : origin + ((pipeRadius + minCover) * CL * invSlopeVector);

                        // add the construction point on the slope
                        SaPointBase newBackFillPointP12 = new SaPointBase();
                        // The tangent point is returned as a construction point and is not used as
                        // a link vertex.
                        newBackFillPointP12.GeometryId = this.GeometryId;
                        newBackFillPointP12.SetGeom(this);
                        newBackFillPointP12.Id = -1;
                        newBackFillPointP12.FromPoint(pointOnSlopeAtYpipe);
                        newBackFillPointP12.PointType = PointTypeEnum.ConstructionPoint;
                        newPoints.Add(newBackFillPointP12);

                        // intersection of the slope with the left backfill elevation
                        double p8Lintersectx = (p4.Elevation - pointOnSlopeAtYpipe.Y) / slope;
                        // The horizontal run from the tangent point to each backfill elevation is
                        // (elevation - y) / slope. Continuing the example with a left elevation of
                        // 0.6 and a right elevation of 1.0, the left intersection is at x = -0.814
                        // and the right one at x = -0.414.
                        Point p8Lintersect = new Point(pointOnSlopeAtYpipe.X + p8Lintersectx, p4.Elevation);

                        // intersection of the slope with the right backfill elevation
                        double p8Rintersectx = (p5.Elevation - pointOnSlopeAtYpipe.Y) / slope;
                        Point p8Rintersect = new Point(pointOnSlopeAtYpipe.X + p8Rintersectx, p5.Elevation);

                        var ptList = new List<ISaPointBase>();

                        // The two intersections become backfill link midpoints, left first, so the
                        // link runs flat, then up the slope, then flat again.
                        var ptLR = new SaPointBase();
                        ptLR.FromPoint(p8Lintersect);
                        ptList.Add(ptLR);

                        var ptRR = new SaPointBase();
                        ptRR.FromPoint(p8Rintersect);
                        ptList.Add(ptRR);

                        foreach (var pt in ptList)
                        {
                            pt.GeometryId = this.GeometryId;
                            pt.IsDeferred = true;
                            pt.Id = -5;
                            pt.SetGeom(this);
                        }

                        bfLink.AddMidpoints(ptList);
                    }

                    // Only the insulation flag is checked here. This code already runs inside the
                    // backfill branch for a valid reference point.
                    if (doInsulation)
                    {
                        // offset the backfill link by the insulation thickness and place
                        // the insulation points

                        // if we have a complex backfill link...
                        if (bfLink.IsComplex())
                        {
                            // ..get the points list...
                            double down = CL * insThk;
                            // The backfill polyline, from P0 through its midpoints to P1, is
                            // offset by CL times the thickness. The first and last offset points
                            // move the insulation end points.
                            Point[] ptList = { bfLink.P0.ToPoint() };
                            var midPts = bfLink.GetMidPoints().Select(p => p.ToPoint());
                            ptList = ptList.Union(midPts.Union(new Point[] { bfLink.P1.ToPoint() })).ToArray();

                            // offset the line
                            var newPts = GsaGeometryHelper.OffsetComplexLine(down, ptList);

                            // set the points' locations
                            insLink.P0.FromPoint(newPts.First());
                            insLink.P1.FromPoint(newPts.Last());

                            // add midpoints
                            for (int m = 1; m < newPts.Count() - 1; m++)
                            {
                                // Interior offset points become new insulation midpoints with Id
                                // -6.
                                var newPt = new SaPointBase();
                                newPt.Id = -6;
                                newPt.GeometryId = this.GeometryId;
                                newPt.IsDeferred = true;
                                newPt.SetGeom(this);
                                newPt.FromPoint(newPts.ElementAt(m));
                                insLink.AddMidpoint(newPt);
                                newPoints.Add(newPt);
                            }
                        }
                        else
                        {
                            // otherwise, offset the points by the insulation thickness
                            Vector vec = new Vector(0, insThk);
                            // For a straight backfill link, the insulation points sit the
                            // thickness straight above the backfill points, not scaled by CL. For
                            // example, 10.35 plus 0.1 gives 10.45.
                            insLink.P0.FromPoint(bfLink.P0.ToPoint() + vec);
                            insLink.P1.FromPoint(bfLink.P1.ToPoint() + vec);
                        }
                    }
                }

            }

            // The method always returns true. The outputs are the fixed points plus every
            // generated point, the two fixed links plus any layout rings, and the shapes (null
            // when there are none).
            Points = newPoints;
            Links = newLinks;
            Shapes = newShapes;
            return true;
        }
    }
}
