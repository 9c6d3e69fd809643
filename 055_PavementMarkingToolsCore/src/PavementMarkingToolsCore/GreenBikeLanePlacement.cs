/*
 * Draws a green bike lane marking between two points picked in the editor, into the current
 * drawing space. StartPlacement collects the points and converts them to world coordinates, then
 * DrawBikeLane locks the document, opens one transaction and picks a solid or skip layout from the
 * stored lane type. Both layouts build rectangles offset sideways from the picked line, style and
 * hatch them through GreenBikeLaneHelpers, and collect their ids into a named group. Width always
 * comes from the owner's selected preset, in feet.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Settings = PavementMarkingToolsCore.Properties.Settings;
using Autodesk.Civil.DatabaseServices;
using PavementMarkingToolsCore.Utilities;

namespace PavementMarkingToolsCore
{
    internal class GreenBikeLanePlacement
    {
        /// <summary>
        /// Supplies the selected width and is passed to every helper that applies symbology,
        /// hatching or white strips.
        /// </summary>
        private readonly GreenBikeLane owner;
        public Alignment GreenBikeLaneAlignment { get; set; }

        public GreenBikeLanePlacement(GreenBikeLane owner)
        {
            this.owner = owner;
        }

        public void StartPlacement()
        {
            Document document = Active.Document;
            Editor ed = document.Editor;

            // Get first point by clicking
            PromptPointResult ppr1 = ed.GetPoint("\nSelect first point for Green Bike Lane: ");
            if (ppr1.Status != PromptStatus.OK) return;

            // Get second point by clicking
            PromptPointResult ppr2 = ed.GetPoint(new PromptPointOptions("\nSelect second point: ") { BasePoint = ppr1.Value, UseBasePoint = true });
            if (ppr2.Status != PromptStatus.OK) return;

            // GetPoint returns UCS coordinates, so both points go through the current UCS matrix
            // to reach the world coordinates that database entities use.
            Matrix3d ucs = ed.CurrentUserCoordinateSystem;
            DrawBikeLane(ppr1.Value.TransformBy(ucs), ppr2.Value.TransformBy(ucs));
        }

        private void DrawBikeLane(Point3d firstPoint, Point3d secondPoint)
        {
            // Guard against zero/near-zero points which cause degenerate geometry
            if (firstPoint.DistanceTo(secondPoint) < 1e-6)
                return;

            // A missing setting becomes an empty string, which falls through to the solid band
            // below.
            string bikeLaneType = Settings.Default.userBikeLaneType ?? string.Empty;

            // Resolve width strictly from the user's selected preset (feet)
            double widthInFeet = owner.GetSelectedWidthFeet();
            // A zero or negative preset ends placement before the document is locked or a
            // transaction is started.
            if (widthInFeet <= 0) return;

            Document ctxDoc = Active.Document;
            using (DocumentLock docLock = ctxDoc.LockDocument())
            {
                using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
                {
                    BlockTable bt = (BlockTable)tr.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
                    // Entities go into whichever space is current, model or a layout, opened for
                    // write so they can be appended.
                    BlockTableRecord btr = (BlockTableRecord)tr.GetObject(Active.Database.CurrentSpaceId, OpenMode.ForWrite);

                    // SKIP: draw a segmented skip from the single line
                    if (string.Equals(bikeLaneType, "Skip(2-4)", StringComparison.OrdinalIgnoreCase))
                    {
                        // The type match ignores case; every other value, including an empty one,
                        // takes the solid branch.
                        DrawSkipFromLine(firstPoint, secondPoint, widthInFeet, btr, tr);
                    }
                    else // all other types use a single band
                    {
                        DrawSolidBikeLane(firstPoint, secondPoint, widthInFeet, btr, tr);
                    }

                    // Without this commit, disposing the transaction would abort and discard every
                    // entity appended above.
                    tr.Commit();
                }
            }
        }

        private void DrawSolidBikeLane(Point3d start, Point3d end, double widthFeet, BlockTableRecord btr, Transaction tr)
        {
            double halfW = widthFeet / 2.0;
            // The band spans from -halfW+shift to +halfW+shift across the line; for example, width
            // 6 with shift 0 puts its edges 3 ft on each side.
            double shift = -GreenBikeLaneHelpers.GetJustificationShift(widthFeet);

            Vector3d dir = (end - start).GetNormal();
            // Rotates the unit direction 90 degrees counterclockwise in the XY plane; the Z
            // component is ignored.
            Vector3d perp = new Vector3d(-dir.Y, dir.X, 0);

            // Vertices run start-left, start-right, end-right, end-left, so the closed outline
            // goes round the rectangle without crossing itself.
            Point3d p1 = start + perp * (halfW + shift);
            Point3d p2 = start + perp * (-halfW + shift);
            Point3d p3 = end + perp * (-halfW + shift);
            Point3d p4 = end + perp * (halfW + shift);

            using (Polyline band = new Polyline())
            {
                // Only X and Y are kept, so the band lies flat at the polyline's default
                // elevation.
                band.AddVertexAt(0, new Point2d(p1.X, p1.Y), 0, 0, 0);
                band.AddVertexAt(1, new Point2d(p2.X, p2.Y), 0, 0, 0);
                band.AddVertexAt(2, new Point2d(p3.X, p3.Y), 0, 0, 0);
                band.AddVertexAt(3, new Point2d(p4.X, p4.Y), 0, 0, 0);
                band.Closed = true;

                GreenBikeLaneHelpers.ApplyBikeLaneSymbology(band, owner);

                btr.AppendEntity(band);
                tr.AddNewlyCreatedDBObject(band, true);

                // ensure default placement at bottom of draw order
                GreenBikeLaneHelpers.SendToBack(band, btr, tr);

                // add a default solid hatch inside for the solid preset
                GreenBikeLaneHelpers.AddSolidHatch(band, colorIndex: 3, btr: btr, tr: tr, owner: owner);

                // group the band together with the last entity in the space
                List<ObjectId> created = new List<ObjectId> { band.ObjectId };
                // Adds whatever id the space enumerates last after the hatch call, so the entity
                // appended last can join the band in the group.
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null)
                    created.Add(btr.Cast<ObjectId>().Last());
                GreenBikeLaneHelpers.CreateGroup("GreenBikeLaneSolid", created, tr);
            }
        }

        private void DrawSkipFromLine(Point3d start, Point3d end, double widthFeet, BlockTableRecord btr, Transaction tr)
        {
            // Match SKIP width logic
            bool fromEop = Settings.Default.userEdgeOfPavementCheckBox;
            // For example, a 6 ft preset gives a 4.1667 ft green strip measured from edge of
            // pavement, or 3.8333 ft otherwise; Math.Max clamps narrow presets to zero so the next
            // check exits.
            double markStripHeight = fromEop
                ? Math.Max(0, widthFeet - 1.8333333333333335) // -1' 10"
                : Math.Max(0, widthFeet - 2.1666666666666665); // -2' 2"

            if (markStripHeight <= 1e-6) return;

            Vector3d dir = end - start;
            double lineLength = dir.Length;
            if (lineLength <= 1e-6) return;

            Vector3d unit = dir.GetNormal();
            Vector3d normal = new Vector3d(-unit.Y, unit.X, 0);
            double shift = GreenBikeLaneHelpers.GetJustificationShift(widthFeet);
            // Ensure the shifted direction follows the same convention as "Create Skip"
            double sign = shift < 0 ? 1.0 : -1.0;
            normal = normal * sign;

            // Each cycle is 6 ft long, with a 2 ft mark followed by a 4 ft gap; a 20 ft line gives
            // 3 marks, and the final 2 ft stays unmarked.
            int numSegments = (int)Math.Floor(lineLength / 6.0);
            if (numSegments <= 0) return;

            // Capture all created entities by ObjectId so grouping uses
            // the exact set of objects we create for this operation.
            List<ObjectId> createdIds = new List<ObjectId>();

            for (int i = 0; i < numSegments; i++)
            {
                double startOffset = i * 6.0;
                double endOffset = startOffset + 2.0;
                Point3d p1 = start + unit * startOffset;
                Point3d p2 = start + unit * endOffset;

                // Offsets stack outward from the line. For width 6 without EOP: white 0 to 0.5,
                // green 0.5 to 4.3333, white 4.3333 to 4.8333, an 8 in gap, then white 5.5 to 6.0.
                // With EOP the green starts at 2 in and ends at the same 4.3333.
                double accOffset = 0.0;
                // The half-foot white edge strip is reserved only when widths are not measured
                // from edge of pavement.
                bool eop = !fromEop;
                double eopStart = 0.0;
                double eopEnd = 0.0;
                if (eop) {
                    eopStart = accOffset;
                    eopEnd = accOffset + 0.5;
                    accOffset = eopEnd;
                }
                if (fromEop) {
                    // EOP case: offset the band by 2 inches
                    accOffset += 0.16666666666666666;
                }
                double mstStart = accOffset;
                double mstEnd = accOffset + markStripHeight;
                accOffset = mstEnd;
                double gst1Start = accOffset;
                double gst1End = accOffset + 0.5;
                accOffset = gst1End;
                accOffset += 0.6666666666666666;
                double gst2Start = accOffset;
                double gst2End = accOffset + 0.5;
                // Build and add the green segment first so it's always part of the group
                var mstBand = GreenBikeLaneHelpers.CreateBand(p1, p2, normal, mstStart, mstEnd, shift);
                GreenBikeLaneHelpers.ApplyBikeLaneSymbology(mstBand, owner);
                btr.AppendEntity(mstBand);
                tr.AddNewlyCreatedDBObject(mstBand, true);
                GreenBikeLaneHelpers.SendToBack(mstBand, btr, tr);
                // add a default solid hatch inside for the skip preset
                GreenBikeLaneHelpers.AddSolidHatch(mstBand, colorIndex: 3, btr: btr, tr: tr, owner: owner);
                // capture the mst band id
                createdIds.Add(mstBand.ObjectId);
                // Picks up the last id in the space after hatching, in the same way as the solid
                // path.
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) createdIds.Add(btr.Cast<ObjectId>().Last());

                // The outer white strip exists only in the non-EOP layout, matching the offset
                // reserved earlier.
                if (!fromEop) {
                    var eopBand = GreenBikeLaneHelpers.CreateBand(p1, p2, normal, eopStart, eopEnd, shift);
                    // Its id is added right after this call, so PlaceWhiteRect is expected to have
                    // given the band a database id.
                    GreenBikeLaneHelpers.PlaceWhiteRect(eopBand, btr, tr, owner);
                    createdIds.Add(eopBand.ObjectId);
                    if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) createdIds.Add(btr.Cast<ObjectId>().Last());
                }
                var gst1Band = GreenBikeLaneHelpers.CreateBand(p1, p2, normal, gst1Start, gst1End, shift);
                GreenBikeLaneHelpers.PlaceWhiteRect(gst1Band, btr, tr, owner);
                createdIds.Add(gst1Band.ObjectId);
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) createdIds.Add(btr.Cast<ObjectId>().Last());

                var gst2Band = GreenBikeLaneHelpers.CreateBand(p1, p2, normal, gst2Start, gst2End, shift);
                GreenBikeLaneHelpers.PlaceWhiteRect(gst2Band, btr, tr, owner);
                createdIds.Add(gst2Band.ObjectId);
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) createdIds.Add(btr.Cast<ObjectId>().Last());
            }

            // Unlike the solid path, the skip marks are grouped only when the group checkbox
            // setting is on.
            if (createdIds.Count > 0 && Settings.Default.userBikeLaneGroupCheckBox)
            {
                // Create a group for the created entities
                GreenBikeLaneHelpers.CreateGroup("GreenBikeLaneSkip", createdIds, tr);
            }
        }
    }
}
