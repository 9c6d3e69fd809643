/*
 * Turns a drawing entity the user picks into green bike lane paint in the current space.
 * StartPlacement asks for the entity and, when the length option is on, a start point. It reads
 * the path as a point list through TryGetPathPoints, can cut it to the requested length with
 * TrimPathFromPickedPoint, and hands it to either the skip or the solid drawing routine. Width,
 * length and the pay item choice come from the owner, and the other options come from the user
 * settings. The green shapes are hatched, sent to back and tagged with a pay item record.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using PavementMarkingToolsCore;
using DSP = Autodesk.AutoCAD.DatabaseServices;
using GeometryX = Autodesk.AutoCAD.Geometry;

namespace PavementMarkingToolsCore
{
    internal class GreenBikeElementSelection
    {
        /// <summary>
        /// Supplies the width, length and bike lane combo box text, and is passed on to the helpers
        /// that add hatches, white rectangles and pay item records.
        /// </summary>
        private readonly GreenBikeLane owner;
        public Autodesk.Civil.DatabaseServices.Alignment GreenBikeLaneAlignment { get; set; }

        public GreenBikeElementSelection(GreenBikeLane owner)
        {
            this.owner = owner;
        }

        /// <summary>
        /// Runs the whole placement in order: entity pick, then a short read-only transaction that
        /// checks the pick is an Entity and highlights it, then input checks, an optional start
        /// point pick, and a second locked transaction that reopens the entity by id and draws. The
        /// reopen is needed because objects opened in the first transaction are not usable once it
        /// ends. Any return before the second Commit discards what was drawn.
        /// </summary>
        public void StartPlacement()
        {
            var doc = Active.Document;
            var ed = doc.Editor;

            var promptOptions = new Autodesk.AutoCAD.EditorInput.PromptEntityOptions("\nSelect element to draw bike lane paint: ");
            Autodesk.AutoCAD.EditorInput.PromptEntityResult promptResult =
                ed.GetEntity(promptOptions);

            if (promptResult.Status != Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
                return;

            Autodesk.AutoCAD.DatabaseServices.ObjectId selectedId = promptResult.ObjectId;

            using (Autodesk.AutoCAD.DatabaseServices.Transaction tr =
                Active.Database.TransactionManager.StartTransaction())
            {
                Autodesk.AutoCAD.DatabaseServices.Entity selectedEntity =
                    tr.GetObject(selectedId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    as Autodesk.AutoCAD.DatabaseServices.Entity;

                if (selectedEntity == null)
                {
                    ed.WriteMessage("\nSelected object is not a valid drawable entity.");
                    return;
                }
                GreenBikeLaneHelpers.HighLightEntity(selectedEntity);
                tr.Commit();
            }


            // A width of zero or less stops here; the same width drives both the skip band layout
            // and the solid polygon offsets.
            double widthFeet = owner.GetSelectedWidthFeet();
            if (widthFeet <= 0.0)
            {
                Active.InfoMessage("Select a valid bike lane width.");
                return;
            }

            string selectedType = GreenBikeLaneHelpers.GetSelectedType();
            bool useLength = Properties.Settings.Default.userLengthCheckBox;
            // Length is read every time but is only checked and used when the length option is on.
            double lengthFeet = owner.GetSelectedLengthFeet();

            // Stays at the origin when the length option is off; only the trimming step reads it,
            // and that step runs under the same flag.
            Point3d pickedPoint = Point3d.Origin;
            if (useLength)
            {
                if (lengthFeet <= 0.0)
                {
                    Active.InfoMessage("Enter a valid bike lane length.");
                    return;
                }

                var pointPromptResult = ed.GetPoint("\nSelect placement point for Green Bike Lane: ");
                if (pointPromptResult.Status != PromptStatus.OK)
                {
                    ed.WriteMessage("\nPoint selection cancelled.");
                    return;
                }

                // GetPoint returns UCS coordinates; transforming by the current UCS matrix gives
                // world coordinates, the space the entity points are in, so the nearest-point
                // search compares like with like.
                pickedPoint = pointPromptResult.Value.TransformBy(ed.CurrentUserCoordinateSystem);
            }

            // The document lock and the current space opened for write are needed to append the
            // new entities.
            using (doc.LockDocument())
            using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
            {
                var btr = (BlockTableRecord)tr.GetObject(
                    Active.Database.CurrentSpaceId,
                    OpenMode.ForWrite);

                DSP.Entity entity = tr.GetObject(selectedId, OpenMode.ForRead) as DSP.Entity;
                if (entity == null)
                    return;

                List<Point3d> sourcePoints;
                if (!TryGetPathPoints(entity, tr, out sourcePoints))
                {
                    Active.InfoMessage("Selected element type is not supported.");
                    return;
                }

                if (sourcePoints == null || sourcePoints.Count < 2)
                {
                    Active.InfoMessage("No path could be extracted from the selected element.");
                    return;
                }

                if (useLength)
                {
                    sourcePoints = TrimPathFromPickedPoint(sourcePoints, pickedPoint, lengthFeet);
                }

                // Trimming returns fewer than two points when the picked point projects onto the
                // path's end, or when the requested length reaches less than 0.01 ft past it.
                if (sourcePoints == null || sourcePoints.Count < 2)
                {
                    Active.InfoMessage("The selected bike lane segment is too short.");
                    return;
                }

                // The type text is compared without regard to case; any other value, empty
                // included, draws the solid band.
                if (string.Equals(selectedType, "Skip(2-4)", StringComparison.OrdinalIgnoreCase))
                {
                    DrawSkipAlongPoints(sourcePoints, widthFeet, btr, tr);
                }
                else
                {
                    DrawSolidBikeLane(sourcePoints, widthFeet, btr, tr);
                }
                
                tr.Commit();
            }
        }

        /// <summary>
        /// Branch order matters: Arc, Polyline, Polyline2d and Polyline3d are all Curve subclasses,
        /// so they must be tested before the generic Curve case. Curves are sampled every 2 ft,
        /// while Polyline2d and Polyline3d give only their vertex positions. A Line returns its two
        /// ends with no distance check. False means an unsupported type or fewer than two usable
        /// points.
        /// </summary>
        private static bool TryGetPathPoints(Autodesk.AutoCAD.DatabaseServices.Entity entity, Autodesk.AutoCAD.DatabaseServices.Transaction tr, out List<Point3d> points)
        {
            points = new List<Point3d>();

            if (entity == null)
                return false;

            if (entity is Autodesk.AutoCAD.DatabaseServices.Line line)
            {
                points.Add(line.StartPoint);
                points.Add(line.EndPoint);
                return true;
            }

            if (entity is Autodesk.AutoCAD.DatabaseServices.Arc arc)
            {
                points = SampleCurve(arc, 2.0);
                return points.Count >= 2;
            }

            if (entity is Autodesk.AutoCAD.DatabaseServices.Polyline polyline)
            {
                points = SamplePolyline(polyline, 2.0);
                return points.Count >= 2;
            }

            if (entity is Polyline2d polyline2d)
            {
                points = GetPolyline2dPoints(polyline2d, tr);
                return points.Count >= 2;
            }

            if (entity is Polyline3d polyline3d)
            {
                points = GetPolyline3dPoints(polyline3d, tr);
                return points.Count >= 2;
            }

            if (entity is Autodesk.AutoCAD.DatabaseServices.Curve curve)
            {
                points = SampleCurve(curve, 2.0);
                return points.Count >= 2;
            }

            return false;
        }

        /// <summary>
        /// Walks the curve by arc length: the start point, a point at each interval strictly before
        /// the end, then the end point, skipping any point within 0.01 of the last one kept. For a
        /// 5 ft curve at 2 ft this gives start, 2, 4, end. The total length comes from the distance
        /// at the end point. Any exception is swallowed and the points gathered so far are
        /// returned; the caller's count check screens short results.
        /// </summary>
        private static List<Point3d> SampleCurve(Autodesk.AutoCAD.DatabaseServices.Curve curve, double intervalFeet)
        {
            List<Point3d> result = new List<Point3d>();
            if (curve == null || intervalFeet <= 0.0)
                return result;

            try
            {
                double endDist = curve.GetDistAtPoint(curve.EndPoint);
                result.Add(curve.StartPoint);

                for (double d = intervalFeet; d < endDist; d += intervalFeet)
                {
                    Point3d samplePoint = curve.GetPointAtDist(d);
                    if (result[result.Count - 1].DistanceTo(samplePoint) > 0.01)
                        result.Add(samplePoint);
                }

                if (result[result.Count - 1].DistanceTo(curve.EndPoint) > 0.01)
                    result.Add(curve.EndPoint);
            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Same sampling as SampleCurve, but the total comes from Length, so bulged segments come
        /// back as 2 ft chords.
        /// </summary>
        private static List<Point3d> SamplePolyline(Autodesk.AutoCAD.DatabaseServices.Polyline polyline, double intervalFeet)
        {
            List<Point3d> result = new List<Point3d>();
            if (polyline == null || intervalFeet <= 0.0)
                return result;

            try
            {
                double endDist = polyline.Length;
                result.Add(polyline.StartPoint);

                for (double d = intervalFeet; d < endDist; d += intervalFeet)
                {
                    Point3d samplePoint = polyline.GetPointAtDist(d);
                    if (result[result.Count - 1].DistanceTo(samplePoint) > 0.01)
                        result.Add(samplePoint);
                }

                if (result[result.Count - 1].DistanceTo(polyline.EndPoint) > 0.01)
                    result.Add(polyline.EndPoint);
            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Reads each vertex by id through the caller's transaction and keeps its position, so
        /// bulges are not sampled and become straight chords. Consecutive vertices within 0.01 of
        /// each other collapse into one, and ids that are not Vertex2d are skipped. Errors are
        /// swallowed, and what was read so far is returned.
        /// </summary>
        private static List<Point3d> GetPolyline2dPoints(Polyline2d polyline, Transaction tr)
        {
            List<Point3d> result = new List<Point3d>();
            if (polyline == null)
                return result;

            try
            {
                foreach (ObjectId vId in polyline)
                {
                    Vertex2d v = tr.GetObject(vId, OpenMode.ForRead) as Vertex2d;
                    if (v == null)
                        continue;

                    Point3d pt = v.Position;
                    if (result.Count == 0 || result[result.Count - 1].DistanceTo(pt) > 0.01)
                        result.Add(pt);
                }
            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Same vertex walk as GetPolyline2dPoints, for 3D polyline vertices, with the same 0.01
        /// duplicate collapse and error handling.
        /// </summary>
        private static List<Point3d> GetPolyline3dPoints(Polyline3d polyline, Transaction tr)
        {
            List<Point3d> result = new List<Point3d>();
            if (polyline == null)
                return result;

            try
            {
                foreach (ObjectId vId in polyline)
                {
                    PolylineVertex3d v = tr.GetObject(vId, OpenMode.ForRead) as PolylineVertex3d;
                    if (v == null)
                        continue;

                    Point3d pt = v.Position;
                    if (result.Count == 0 || result[result.Count - 1].DistanceTo(pt) > 0.01)
                        result.Add(pt);
                }
            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Starts at the path point nearest the pick and walks forward in path order, taking whole
        /// segments while length remains and cutting the last one short. Example: path
        /// (0,0),(10,0),(10,10), pick (4,1), length 10: the start is (4,0) on segment 0; the 6 ft
        /// to (10,0) is taken, leaving 4, so the end is (10,4). If the path runs out first, the
        /// result ends at the last vertex and is shorter than requested.
        /// </summary>
        private static List<Point3d> TrimPathFromPickedPoint(List<Point3d> sourcePoints, Point3d pickedPoint, double requestedLength)
        {
            List<Point3d> trimmed = new List<Point3d>();
            if (sourcePoints == null || sourcePoints.Count < 2 || requestedLength <= 0.0)
                return trimmed;

            Point3d closestPoint;
            int startIndex;
            double localFraction;
            if (!TryGetClosestPointOnPath(sourcePoints, pickedPoint, out closestPoint, out startIndex, out localFraction))
                return trimmed;

            trimmed.Add(closestPoint);
            double remaining = requestedLength;

            for (int i = startIndex; i < sourcePoints.Count - 1 && remaining > 1e-6; i++)
            {
                // The first segment starts at the projected point, not at its vertex, so the part
                // of the path behind the pick does not count toward the length.
                Point3d segmentStart = i == startIndex ? closestPoint : sourcePoints[i];
                Point3d segmentEnd = sourcePoints[i + 1];
                double segmentLength = segmentStart.DistanceTo(segmentEnd);
                if (segmentLength <= 1e-6)
                    continue;

                if (remaining >= segmentLength)
                {
                    if (trimmed[trimmed.Count - 1].DistanceTo(segmentEnd) > 0.01)
                        trimmed.Add(segmentEnd);

                    remaining -= segmentLength;
                    continue;
                }

                Vector3d directionNormalized = (segmentEnd - segmentStart).GetNormal();
                Point3d endPoint = segmentStart + directionNormalized * remaining;
                if (trimmed[trimmed.Count - 1].DistanceTo(endPoint) > 0.01)
                    trimmed.Add(endPoint);

                remaining = 0.0;
                break;
            }

            return trimmed;
        }

        /// <summary>
        /// Projects the pick onto each segment, clamping t to 0..1 so the point stays within the
        /// segment, and keeps the nearest one. The comparison is strict, so ties go to the earlier
        /// segment: a pick exactly on a shared vertex gives segment i with t = 1. Zero-length
        /// segments are skipped, and false means no segment had any length.
        /// </summary>
        private static bool TryGetClosestPointOnPath(List<Point3d> points, Point3d pickedPoint, out Point3d closestPoint, out int segmentIndex, out double segmentFraction)
        {
            closestPoint = Point3d.Origin;
            segmentIndex = -1;
            segmentFraction = 0.0;

            if (points == null || points.Count < 2)
                return false;

            double bestDistance = double.MaxValue;

            for (int i = 0; i < points.Count - 1; i++)
            {
                Point3d a = points[i];
                Point3d b = points[i + 1];
                Vector3d segment = b - a;
                double segmentLengthSq = segment.LengthSqrd;
                if (segmentLengthSq <= 1e-12)
                    continue;

                Vector3d w = pickedPoint - a;
                double t = w.DotProduct(segment) / segmentLengthSq;
                t = Math.Max(0.0, Math.Min(1.0, t));

                Point3d projected = a + segment * t;
                double distance = projected.DistanceTo(pickedPoint);
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    closestPoint = projected;
                    segmentIndex = i;
                    segmentFraction = t;
                }
            }

            return segmentIndex >= 0;
        }

        /// <summary>
        /// Lays 2 ft dashes starting every 6 ft along the path, giving 2 ft painted and 4 ft open;
        /// the last dash is cut at the path end. For a 13 ft path the dashes cover 0-2, 6-8 and
        /// 12-13. Each dash is drawn straight between its end points, so on curves it is a chord.
        /// </summary>
        private void DrawSkipAlongPoints(List<Point3d> pathPoints, double widthFeet, BlockTableRecord btr, Transaction tr)
        {
            double cumulative = 0.0;
            while (cumulative < GetPathLength(pathPoints) - 1e-6)
            {
                double startDist = cumulative;
                double endDist = Math.Min(cumulative + 2.0, GetPathLength(pathPoints));
                DrawSkipSegment(pathPoints, startDist, endDist, btr, tr, widthFeet);
                cumulative += 6.0;
            }
        }

        /// <summary>
        /// Turns the two distances into points on the path and skips dashes that collapse to a
        /// single point.
        /// </summary>
        private void DrawSkipSegment(List<Point3d> pathPoints, double startDist, double endDist, BlockTableRecord btr, Transaction tr, double widthFeet)
        {
            Point3d start;
            if (!TryGetPointAtDistance(pathPoints, startDist, out start))
                return;
            Point3d end;
            if (!TryGetPointAtDistance(pathPoints, endDist, out end))
                return;

            if (start.DistanceTo(end) <= 1e-6)
                return;

            DrawSkipFromLine(start, end, widthFeet, btr, tr);
        }

        /// <summary>
        /// Adds the straight distances between consecutive points; returns 0 for fewer than two
        /// points.
        /// </summary>
        private static double GetPathLength(List<Point3d> points)
        {
            double total = 0.0;
            if (points == null || points.Count < 2)
                return total;
            for (int i = 0; i < points.Count - 1; i++)
                total += points[i].DistanceTo(points[i + 1]);
            return total;
        }

        /// <summary>
        /// Interpolates linearly along the point list: distances at or below 0 give the first
        /// point, and distances past the total give the last. Example: (0,0),(3,0),(3,4) at 5: the
        /// first segment covers 3, so 2 of the 4 ft second segment remain, the fraction is 0.5 and
        /// the point is (3,2).
        /// </summary>
        private static bool TryGetPointAtDistance(List<Point3d> points, double targetDistance, out Point3d point)
        {
            point = Point3d.Origin;
            if (points == null || points.Count < 2)
                return false;
            if (targetDistance <= 0.0)
            {
                point = points[0];
                return true;
            }

            double accum = 0.0;
            for (int i = 0; i < points.Count - 1; i++)
            {
                Point3d s = points[i];
                Point3d e = points[i + 1];
                double seg = s.DistanceTo(e);
                if (seg <= 1e-6)
                    continue;

                if (accum + seg >= targetDistance)
                {
                    double remain = targetDistance - accum;
                    double fraction = remain / seg;
                    point = s + (e - s) * fraction;
                    return true;
                }

                accum += seg;
            }

            point = points[points.Count - 1];
            return true;
        }

        /// <summary>
        /// Builds one dash as parallel bands measured across the lane from the path line. With
        /// width 5 ft and no edge of pavement, green runs from 0.5 to 3.333, white from 0 to 0.5
        /// and from 3.333 to 3.833, then a gap, then white from 4.5 to 5.0. Widths of 2.167 ft or
        /// less (1.833 ft with edge of pavement) leave no room for green, so nothing is drawn.
        /// </summary>
        private void DrawSkipFromLine(Point3d start, Point3d end, double widthFeet, BlockTableRecord btr, Transaction tr)
        {
            bool edgeOfPavement = Properties.Settings.Default.userEdgeOfPavementCheckBox;
            List<ObjectId> addedRectIds = new List<ObjectId>();

            double skipYOffset = edgeOfPavement ? Math.Max(0.0, widthFeet - 1.8333333333333335) : Math.Max(0.0, widthFeet - 2.1666666666666665);
            if (skipYOffset <= 1e-6)
                return;

            double justification = GreenBikeLaneHelpers.GetJustificationShift(widthFeet);

            Vector3d travelDir = (end - start).GetNormal();
            Vector3d yDir = new Vector3d(-travelDir.Y, travelDir.X, 0.0);
            // The cross direction starts as the left perpendicular of travel and flips to the
            // right unless the justification shift is negative.
            double inwardSign = justification < 0.0 ? 1.0 : -1.0;
            yDir = yDir * inwardSign;

            // Across the lane: the 0.5 ft white edge band (a 2 in offset with edge of pavement),
            // the green band, 0.5 ft white, an 8 in gap and 0.5 ft white, adding up to the width.
            double greenStart = edgeOfPavement ? 0.16666666666666666 : 0.5;
            double greenEnd = greenStart + skipYOffset;

            PavementMarking iStripe = ResolveBikeLaneMarking();

            var bandEnt = GreenBikeLaneHelpers.CreateBand(start, end, yDir, greenStart, greenEnd, justification);
            ApplyBikeLaneSymbology(bandEnt, iStripe);
            btr.AppendEntity(bandEnt);
            tr.AddNewlyCreatedDBObject(bandEnt, true);
            GreenBikeLaneHelpers.SendToBack(bandEnt, btr, tr);
            GreenBikeLaneHelpers.TryAddPayItemXRecord(bandEnt, iStripe, owner);
            GreenBikeLaneHelpers.AddSolidHatch(bandEnt, 3, btr, tr, owner);
            addedRectIds.Add(bandEnt.ObjectId);
            // Besides each band's own id, the last object in the space after the helper calls is
            // recorded too, so whatever those helpers append joins the group.
            if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) addedRectIds.Add(btr.Cast<ObjectId>().Last());

            if (!edgeOfPavement)
            {
                var gap1 = GreenBikeLaneHelpers.CreateBand(start, end, yDir, 0.0, 0.5, justification);
                GreenBikeLaneHelpers.PlaceWhiteRect(gap1, btr, tr, owner);
                addedRectIds.Add(gap1.ObjectId);
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) addedRectIds.Add(btr.Cast<ObjectId>().Last());
            }
            
            var gap2 = GreenBikeLaneHelpers.CreateBand(start, end, yDir, greenEnd, greenEnd + 0.5, justification);
            GreenBikeLaneHelpers.PlaceWhiteRect(gap2, btr, tr, owner);
            addedRectIds.Add(gap2.ObjectId);
            if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) addedRectIds.Add(btr.Cast<ObjectId>().Last());

            var gap3 = GreenBikeLaneHelpers.CreateBand(start, end, yDir, greenEnd + 1.1666666666666667, greenEnd + 1.6666666666666667, justification);
            GreenBikeLaneHelpers.PlaceWhiteRect(gap3, btr, tr, owner);
            addedRectIds.Add(gap3.ObjectId);
            if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) addedRectIds.Add(btr.Cast<ObjectId>().Last());

            if (addedRectIds.Count > 0)
            {
                // Skip dashes are grouped only when the group setting is on; the solid band is
                // always grouped.
                if (Properties.Settings.Default.userBikeLaneGroupCheckBox)
                {
                    GreenBikeLaneHelpers.CreateGroup("GreenBikeLaneSkip", addedRectIds, tr);
                }
            }
        }
        


        /// <summary>
        /// Offsets every path point sideways along its left perpendicular to get two edges, then
        /// joins them into one closed polyline. Justification "Left" puts the band wholly to the
        /// left of the path, "Right" wholly to the right, and any other value centres it. Interior
        /// tangents use the previous and next points, so the offset direction at a bend is averaged
        /// over both segments.
        /// </summary>
        private void DrawSolidBikeLane(List<Point3d> centerlinePoints, double widthFeet, BlockTableRecord btr, Transaction tr)
        {
            if (centerlinePoints == null || centerlinePoints.Count < 2 || widthFeet <= 0.0)
                return;

            string pathJust = Properties.Settings.Default.userBikeLaneJustification ?? string.Empty;
            double leftOffset, rightOffset;
            if (string.Equals(pathJust, "Left", StringComparison.OrdinalIgnoreCase)) { leftOffset = 0.0; rightOffset = widthFeet; }
            else if (string.Equals(pathJust, "Right", StringComparison.OrdinalIgnoreCase)) { leftOffset = -widthFeet; rightOffset = 0.0; }
            else { leftOffset = -widthFeet / 2.0; rightOffset = widthFeet / 2.0; }

            List<Autodesk.AutoCAD.Geometry.Point2d> leftPoints = new List<GeometryX.Point2d>();
            List<Autodesk.AutoCAD.Geometry.Point2d> rightPoints = new List<GeometryX.Point2d>();

            for (int i = 0; i < centerlinePoints.Count; i++)
            {
                Point3d current = centerlinePoints[i];
                Vector3d tangent;
                if (i == 0) tangent = centerlinePoints[i + 1] - current;
                else if (i == centerlinePoints.Count - 1) tangent = current - centerlinePoints[i - 1];
                else tangent = centerlinePoints[i + 1] - centerlinePoints[i - 1];

                // Both edge lists skip the same points, so they stay equal in length and the
                // outline pairs up.
                if (tangent.Length <= 1e-6)
                    continue;

                tangent = tangent.GetNormal();
                Vector3d inward = new Vector3d(-tangent.Y, tangent.X, 0.0);

                Point3d leftPt = current + inward * rightOffset;
                Point3d rightPt = current + inward * leftOffset;
                // Only X and Y are kept, because the lightweight polyline holds 2D vertices.
                leftPoints.Add(new Autodesk.AutoCAD.Geometry.Point2d(leftPt.X, leftPt.Y));
                rightPoints.Add(new Autodesk.AutoCAD.Geometry.Point2d(rightPt.X, rightPt.Y));
            }

            if (leftPoints.Count < 2 || rightPoints.Count < 2)
                return;

            PavementMarking iStripe = ResolveBikeLaneMarking();

            using (Polyline solidPoly = new Autodesk.AutoCAD.DatabaseServices.Polyline())
            {
                int idx = 0;
                for (int i = 0; i < leftPoints.Count; i++)
                    solidPoly.AddVertexAt(idx++, leftPoints[i], 0.0, 0.0, 0.0);

                // The right edge is added in reverse so the outline runs out along one side and
                // back along the other without crossing.
                for (int i = rightPoints.Count - 1; i >= 0; i--)
                    solidPoly.AddVertexAt(idx++, rightPoints[i], 0.0, 0.0, 0.0);

                solidPoly.Closed = true;
                ApplyBikeLaneSymbology(solidPoly, iStripe);

                btr.AppendEntity(solidPoly);
                tr.AddNewlyCreatedDBObject(solidPoly, true);
                GreenBikeLaneHelpers.SendToBack(solidPoly, btr, tr);
                GreenBikeLaneHelpers.TryAddPayItemXRecord(solidPoly, iStripe, owner);
                GreenBikeLaneHelpers.AddSolidHatch(solidPoly, 3, btr, tr, owner);

                List<ObjectId> addedIds = new List<ObjectId>() { solidPoly.ObjectId };
                // The last object in the space after the helper calls joins the group along with
                // the polygon.
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) addedIds.Add(btr.Cast<ObjectId>().Last());
                GreenBikeLaneHelpers.CreateGroup("GreenBikeLaneSolid", addedIds, tr);
            }
        }

        /// <summary>
        /// Looks up the pay item marking named by the combo box, stores it in the shared
        /// Program.iStripe and records the choice in the user settings; the skip mode calls this
        /// once per dash.
        /// </summary>
        private PavementMarking ResolveBikeLaneMarking()
        {
            Program.iStripe = PavementMarking.GetPavementMarkingFromName(Program.settings.BikeLanePayItemHistory, owner.BikeLaneComboBox.Text);
            Properties.Settings.Default.userBikeLaneComboBox = owner.BikeLaneComboBox.Text;
            return Program.iStripe;
        }

        /// <summary>
        /// The layer comes from the marking's pay item attributes only when present and not blank;
        /// color index 3 (ACI green) is set either way, overriding the layer color.
        /// </summary>
        private static void ApplyBikeLaneSymbology(DSP.Entity ent, PavementMarking pavementMarking)
        {
            string layer = pavementMarking?.PavementPayItem?.attributes?.Layer;
            if (!string.IsNullOrWhiteSpace(layer))
                ent.Layer = layer;
            ent.ColorIndex = 3;
        }
    }
}
