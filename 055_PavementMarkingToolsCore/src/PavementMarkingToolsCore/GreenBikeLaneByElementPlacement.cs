/*
 * Lets the user pick a Civil 3D alignment and draws a green bike lane marking along it into the
 * current drawing space. StartPlacement selects and highlights the alignment and passes its name
 * to the owning GreenBikeLane. It then reads the lane width and marking type and opens a second
 * transaction under a document lock to draw. A "Skip(2-4)" type goes through
 * DrawSkipAlongAlignment, which cuts the alignment into short station pieces and hands each one to
 * DrawSkipFromLine as a straight segment. Any other type samples the alignment into points, and
 * DrawSolidBikeLane builds one closed outline from them. Both paths draw a hatched band through
 * the helper methods, and the new entities may be grouped.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;

namespace PavementMarkingToolsCore
{
    internal class GreenBikeLaneByElementPlacement
    {
        /// <summary>
        /// Source of the width, symbology and justification settings used while drawing; it also
        /// receives the selected alignment's name.
        /// </summary>
        private readonly GreenBikeLane owner;

        /// <summary>
        /// Set during StartPlacement to the alignment read in the selection transaction.
        /// </summary>
        public Alignment GreenBikeLaneAlignment { get; set; }

        public GreenBikeLaneByElementPlacement(GreenBikeLane owner)
        {
            this.owner = owner;
        }

        /// <summary>
        /// Runs the whole command. Any early return inside the drawing transaction disposes it
        /// uncommitted, which aborts it, so nothing partial is left in the drawing.
        /// </summary>
        public void StartPlacement()
        {
            var doc = Active.Document;
            var ed = doc.Editor;

            // select alignment
            PromptEntityOptions selectOptions = new PromptEntityOptions("\nSelect alignment for Green Bike Lane: ");
            selectOptions.SetRejectMessage("\nObject must be an alignment.");
            // Passing true makes the prompt accept only the exact Alignment class, not types
            // derived from it.
            selectOptions.AddAllowedClass(typeof(Autodesk.Civil.DatabaseServices.Alignment), true);

            PromptEntityResult selectResult = ed.GetEntity(selectOptions);
            if (selectResult.Status != PromptStatus.OK) return;

            Autodesk.Civil.DatabaseServices.Alignment alignment;
            using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
            {
                alignment = tr.GetObject(selectResult.ObjectId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Alignment;
                if (alignment == null)
                {
                    ed.WriteMessage("\nSelected object is not an alignment.");
                    return;
                }

                // Copying the name into both the owner and its combo box keeps the dialog in step
                // with the picked alignment.
                GreenBikeLaneAlignment = alignment;
                GreenBikeLaneHelpers.HighLightAlignment(alignment);
                owner.BikeLaneAlignmentName = GreenBikeLaneAlignment.Name;
                owner.AlignmentCombo.Text = GreenBikeLaneAlignment.Name;

                tr.Commit();
            }

            // A width of zero or less stops the command before any database write.
            double widthFeet = owner.GetSelectedWidthFeet();
            if (widthFeet <= 0)
            {
                Active.InfoMessage("Select a valid bike lane width.");
                return;
            }

            string markingType = GreenBikeLaneHelpers.GetSelectedType();

            // The lock is taken before the current space is opened for write, as AutoCAD requires
            // when the database is changed from outside a command context.
            using (doc.LockDocument())
            {
                using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
                {
                    BlockTableRecord btr = (BlockTableRecord)tr.GetObject(Active.Database.CurrentSpaceId, OpenMode.ForWrite);

                    // The alignment is read again in this transaction because the selection
                    // transaction has already been committed.
                    var trAlignment = tr.GetObject(alignment.ObjectId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Alignment;
                    if (trAlignment == null) return;

                    if (string.Equals(markingType, "Skip(2-4)", StringComparison.OrdinalIgnoreCase))
                    {
                        DrawSkipAlongAlignment(trAlignment, widthFeet, btr, tr);
                    }
                    else
                    {
                        // Sample points along the selected alignment
                        var points = GetPointsFromSelectedElement(trAlignment);
                        // At least two points are needed to get a tangent and form an outline.
                        if (points == null || points.Count < 2)
                        {
                            Active.InfoMessage("No points could be extracted from the selected alignment.");
                            return;
                        }

                        DrawSolidBikeLane(points, widthFeet, btr, tr);
                    }

                    tr.Commit();
                }
            }
        }

        /// <summary>
        /// Samples the alignment every 5 ft of station from start to end, then adds the ending
        /// station. A point is kept only if it lies more than 0.01 from the previously kept point.
        /// Example: stations 0 to 12 give samples at 0, 5 and 10, then 12. With stations 0 to 10,
        /// the end sample matches the last sample and is dropped. Stations where PointLocation
        /// fails are skipped, and if an exception escapes, it is logged and the partial list is
        /// returned.
        /// </summary>
        private List<Point3d> GetPointsFromSelectedElement(Autodesk.Civil.DatabaseServices.Alignment alignment)
        {
            var points = new List<Point3d>();
            if (alignment == null) return points;

            try
            {
                double start = alignment.StartingStation;
                double end = alignment.EndingStation;
                const double SampleSpacing = 5.0; // ft
                const double SnapTolerance = 0.01;

                for (double s = start; s <= end; s += SampleSpacing)
                {
                    if (TryGetAlignmentPoint(alignment, s, out var pt))
                    {
                        if (points.Count == 0 || points[^1].DistanceTo(pt) > SnapTolerance)
                            points.Add(pt);
                    }
                }

                if (TryGetAlignmentPoint(alignment, end, out var endPt))
                {
                    if (points.Count == 0 || points[^1].DistanceTo(endPt) > SnapTolerance)
                        points.Add(endPt);
                }
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }

            return points;
        }

        /// <summary>
        /// Offset 0 puts the point on the alignment itself, and Z is forced to 0. Any exception,
        /// such as a station out of range, yields false with the origin.
        /// </summary>
        private static bool TryGetAlignmentPoint(Autodesk.Civil.DatabaseServices.Alignment alignment, double station, out Point3d point)
        {
            point = Point3d.Origin;

            try
            {
                double x = 0;
                double y = 0;
                alignment.PointLocation(station, 0, ref x, ref y);
                point = new Point3d(x, y, 0);
                return true;
            }
            catch
            {
                return false;
            }
        }


        /// <summary>
        /// Draws a 2-unit piece every 6 station units, each clipped to the ending station. Example:
        /// stations 0 to 13 give pieces 0–2, 6–8 and 12–13. Each piece becomes a straight segment
        /// between its two end points, so on curves the marking follows the chord.
        /// </summary>
        private void DrawSkipAlongAlignment(Autodesk.Civil.DatabaseServices.Alignment alignment, double widthFeet, BlockTableRecord btr, Transaction tr)
        {
            if (alignment == null || widthFeet <= 0) return;

            double start = alignment.StartingStation;
            double end = alignment.EndingStation;

            for (double s = start; s < end; s += 6.0)
            {
                double sStart = s;
                double sEnd = Math.Min(s + 2.0, end);
                if ((sEnd - sStart) <= 1e-6) continue;

                if (!TryGetAlignmentPoint(alignment, sStart, out var startPt)) continue;
                if (!TryGetAlignmentPoint(alignment, sEnd, out var endPt)) continue;
                if (startPt.DistanceTo(endPt) <= 1e-6) continue;

                DrawSkipFromLine(startPt, endPt, widthFeet, btr, tr);
            }
        }

        /// <summary>
        /// Lays out one skip piece as strips stacked sideways from the segment. The strip positions
        /// are accumulated in accOffset.
        /// </summary>
        private void DrawSkipFromLine(Point3d start, Point3d end, double widthFeet, BlockTableRecord btr, Transaction tr)
        {
            bool userEdgeOfPavementCheckBox = PavementMarkingToolsCore.Properties.Settings.Default.userEdgeOfPavementCheckBox;
            var markingsToGroup = new List<ObjectId>();
            // Width of the coloured band in feet: lane width minus 22 in when
            // the edge-of-pavement option is on, otherwise minus 26 in. A 5 ft lane gives 5 −
            // 26/12 ≈ 2.83 ft without the option and 5 − 22/12 ≈ 3.17 ft with it; widths at or
            // below these deductions draw nothing.
            double markingWidth = userEdgeOfPavementCheckBox ? Math.Max(0.0, widthFeet - (22.0 / 12.0)) : Math.Max(0.0, widthFeet - (26.0 / 12.0));
            if (markingWidth <= 1e-6) return;

            Vector3d direction = end - start;
            double lineLength = direction.Length;
            if (lineLength <= 1e-6) return;

            Vector3d normal = direction.GetNormal();
            // Rotating the direction 90° counter-clockwise gives the left-hand perpendicular. A
            // negative justification shift keeps it, and any other shift flips it to the right.
            Vector3d offset = new Vector3d(-normal.Y, normal.X, 0);
            double shift = GreenBikeLaneHelpers.GetJustificationShift(widthFeet);
            double direction2 = (shift < 0) ? 1.0 : -1.0;
            offset *= direction2;

            double z = 0.0;
            double stripeWidth = 0.5;
            double gapWidth = 2.0 / 3.0;
            double accOffset = 0.0;
            double curbStart = 0.0;
            double curbEnd = 0.0;

            // Without the edge-of-pavement option, a 0.5 ft white curb strip comes first; with it,
            // a 2 in gap comes first instead.
            if (!userEdgeOfPavementCheckBox)
            {
                curbStart = accOffset;
                curbEnd = accOffset + 0.5;
                accOffset = curbEnd;
            }
            if (userEdgeOfPavementCheckBox) accOffset += 2.0 / 12.0;

            // Example for a 5 ft lane without the option: curb 0–0.5, green 0.5–3.33, white
            // 3.33–3.83, gap to 4.5, second white 4.5–5.0. With the option, green runs 0.17–3.33
            // and the rest is the same, so both layouts fill exactly the lane width.
            double greenBandStart = accOffset;
            double greenBandEnd = accOffset + markingWidth;
            accOffset = greenBandEnd;

            double whiteLineStart = accOffset;
            double whiteLineEnd = accOffset + stripeWidth;
            accOffset = whiteLineEnd;
            accOffset += gapWidth;

            double whiteLineStart2 = accOffset;
            double whiteLineEnd2 = accOffset + stripeWidth;

            var solidBand = GreenBikeLaneHelpers.CreateBand(start, end, offset, greenBandStart, greenBandEnd, z);
            GreenBikeLaneHelpers.ApplyBikeLaneSymbology(solidBand, owner);
            btr.AppendEntity(solidBand);
            tr.AddNewlyCreatedDBObject(solidBand, true);

            // The green band goes behind the white strips before its hatch is added.
            GreenBikeLaneHelpers.SendToBack(solidBand, btr, tr);
            GreenBikeLaneHelpers.AddSolidHatch(solidBand, 3, btr, tr, owner);

            if (!userEdgeOfPavementCheckBox)
            {
                var curbBand = GreenBikeLaneHelpers.CreateBand(start, end, offset, curbStart, curbEnd, z);
                GreenBikeLaneHelpers.PlaceWhiteRect(curbBand, btr, tr, owner);
                markingsToGroup.Add(curbBand.ObjectId);
                // The last id in the current space is also collected, which is whatever the
                // placement call appended most recently.
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) markingsToGroup.Add(btr.Cast<ObjectId>().Last());
            }

            var whiteBand1 = GreenBikeLaneHelpers.CreateBand(start, end, offset, whiteLineStart, whiteLineEnd, z);
            GreenBikeLaneHelpers.PlaceWhiteRect(whiteBand1, btr, tr, owner);
            markingsToGroup.Add(whiteBand1.ObjectId);
            if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) markingsToGroup.Add(btr.Cast<ObjectId>().Last());

            var whiteBand2 = GreenBikeLaneHelpers.CreateBand(start, end, offset, whiteLineStart2, whiteLineEnd2, z);
            GreenBikeLaneHelpers.PlaceWhiteRect(whiteBand2, btr, tr, owner);
            markingsToGroup.Add(whiteBand2.ObjectId);
            if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) markingsToGroup.Add(btr.Cast<ObjectId>().Last());

            if (markingsToGroup.Count > 0)
            {
                // Skip pieces are grouped only when the user's group setting is on; each piece
                // forms its own group.
                if (PavementMarkingToolsCore.Properties.Settings.Default.userBikeLaneGroupCheckBox)
                {
                    GreenBikeLaneHelpers.CreateGroup("GreenBikeLaneSkip", markingsToGroup, tr);
                }
            }
        }
        /// <summary>
        /// Builds one closed polygon offset from the sampled points. Each point's tangent comes
        /// from its two neighbours, or from the single neighbour at either end, and a point with a
        /// zero-length tangent is skipped.
        /// </summary>
        private void DrawSolidBikeLane(List<Point3d> centerlinePoints, double widthFeet, BlockTableRecord btr, Transaction tr)
        {
            if (!(centerlinePoints != null && centerlinePoints.Count >= 2) || widthFeet <= 0) return;

            double halfWidth = widthFeet / 2.0;
            double shift = GreenBikeLaneHelpers.GetJustificationShift(widthFeet);

            var leftOffsets = new List<Point2d>();
            var rightOffsets = new List<Point2d>();

            for (int i = 0; i < centerlinePoints.Count; i++)
            {
                Point3d p = centerlinePoints[i];
                Vector3d tangent;

                if (i == 0)
                    tangent = centerlinePoints[i + 1] - p;
                else if (i == centerlinePoints.Count - 1)
                    tangent = p - centerlinePoints[i - 1];
                else
                    tangent = centerlinePoints[i + 1] - centerlinePoints[i - 1];

                if (tangent.Length <= 1e-6) continue;
                tangent = tangent.GetNormal();
                var normal = new Vector3d(-tangent.Y, tangent.X, 0);

                // The left edge lies at halfWidth + shift along the left normal and the right edge
                // at −halfWidth + shift, so shift slides the whole band sideways. For a 5 ft lane
                // with shift 0, the edges are at +2.5 and −2.5 ft.
                Point3d left = p + normal * (halfWidth + shift);
                Point3d right = p + normal * (-halfWidth + shift);

                leftOffsets.Add(new Point2d(left.X, left.Y));
                rightOffsets.Add(new Point2d(right.X, right.Y));
            }

            if (leftOffsets.Count < 2 || rightOffsets.Count < 2) return;

            using (var solid = new Polyline())
            {
                int v = 0;
                // The left edge runs forward and the right edge is added in reverse, so the
                // vertices trace one loop without crossing.
                for (int i = 0; i < leftOffsets.Count; i++)
                    solid.AddVertexAt(v++, leftOffsets[i], 0, 0, 0);
                for (int i = rightOffsets.Count - 1; i >= 0; i--)
                    solid.AddVertexAt(v++, rightOffsets[i], 0, 0, 0);
                solid.Closed = true;

                GreenBikeLaneHelpers.ApplyBikeLaneSymbology(solid, owner);
                btr.AppendEntity(solid);
                tr.AddNewlyCreatedDBObject(solid, true);

                GreenBikeLaneHelpers.SendToBack(solid, btr, tr);
                GreenBikeLaneHelpers.AddSolidHatch(solid, 3, btr, tr, owner);

                var markingsToGroup = new List<ObjectId>() { solid.ObjectId };
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) markingsToGroup.Add(btr.Cast<ObjectId>().Last());
                // Unlike the skip marking, the solid outline is grouped whatever the group setting
                // is.
                GreenBikeLaneHelpers.CreateGroup("GreenBikeLaneSolid", markingsToGroup, tr);
            }
        }

    }
}
