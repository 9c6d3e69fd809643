/*
 * Builds chevron-style diverge or merge stripes along a centerline polyline. At stations spaced by
 * the saved spacing setting, it casts two lines, turned plus and minus an angle from the
 * centerline tangent about the current UCS Z axis, and cuts them where they meet two boundary
 * curves. CreatePreview returns the resulting two-vertex polylines without adding them to any
 * database. Draw repeats the same construction inside a document lock and transaction, appends
 * each leg to model space with layer, symbology, XData and a settings Xrecord, then clears
 * Program.iStripes.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System.Collections.Generic;

namespace PavementMarkingToolsCore.Drawing;

public static class DivergeStripes
{
    /// <summary>
    /// Returns an empty list for missing curves, a centerline with fewer than two vertices, or
    /// non-positive spacing. Stations start at one spacing, not at zero, and stop strictly before
    /// the length: a length of 25 with spacing 10 gives stations 10 and 20.
    /// </summary>
    public static List<Polyline> CreatePreview(Polyline centerLine, Curve curve1, Curve curve2)
    {
        List<Polyline> previewLines = new List<Polyline>();
        if (centerLine is null || centerLine.NumberOfVertices < 2 ||
            curve1 is null || curve2 is null)
            return previewLines;

        double spacing = Properties.Settings.Default.userDivergeSpacing;
        // A spacing at or below the point tolerance would make the loop step by nothing or go
        // backwards, so no stations are produced.
        if (spacing <= Tolerance.Global.EqualPoint) return previewLines;

        CoordinateSystem3d ucs = Active.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d;
        Vector3d zAxis = ucs.Zaxis;
        // Diverge legs lean 45 degrees from the tangent. When the type text contains "merge" in
        // any case, 135 degrees turns both legs to point back along the centerline.
        double deg = System.Math.PI / 4.0; // 45 deg
        if (Properties.Settings.Default.userDivergeType.ToLowerInvariant().Contains("merge"))
        {
            deg = 3.0 * System.Math.PI / 4.0; // 135 deg
        }

        for (double currentLengh = spacing; currentLengh < centerLine.Length; currentLengh += spacing)
        {
            try
            {
                Point3d pointOnCenterLine = centerLine.GetPointAtDist(currentLengh);
                Vector3d pointDirection = centerLine.GetFirstDerivative(centerLine.GetParameterAtPoint(pointOnCenterLine));
                // A zero-length tangent cannot be normalized, so that station is skipped rather
                // than producing a leg with no direction.
                if (pointDirection.Length <= Tolerance.Global.EqualVector) continue;

                // The unit tangent is turned by plus or minus the angle and scaled to 100, giving
                // a 200-unit line centered on the station. ExtendThis in the intersection calls
                // treats this line as unbounded, so its length only fixes the direction.
                Vector3d leftEndVector = pointDirection.GetNormal().TransformBy(Matrix3d.Rotation(deg, zAxis, Point3d.Origin)).MultiplyBy(100);
                Vector3d rightEndVector = pointDirection.GetNormal().TransformBy(Matrix3d.Rotation(-deg, zAxis, Point3d.Origin)).MultiplyBy(100);

                Line leftLine = new Line(pointOnCenterLine + leftEndVector, pointOnCenterLine - leftEndVector);
                Line rightLine = new Line(pointOnCenterLine + rightEndVector, pointOnCenterLine - rightEndVector);

                using (leftLine)
                using (rightLine)
                {
                    Point3dCollection leftInterceptPoints = new Point3dCollection();
                    Point3dCollection rightInterceptPoints = new Point3dCollection();

                    // The left leg is tested only against curve1 and the right leg only against
                    // curve2. Only the first returned intersection is used, which is not
                    // necessarily the one nearest the station.
                    leftLine.IntersectWith(curve1, Intersect.ExtendThis, leftInterceptPoints, System.IntPtr.Zero, System.IntPtr.Zero);
                    rightLine.IntersectWith(curve2, Intersect.ExtendThis, rightInterceptPoints, System.IntPtr.Zero, System.IntPtr.Zero);

                    // A station yields legs only when both curves are hit, so the list always
                    // grows in left and right pairs.
                    if (leftInterceptPoints.Count == 0 || rightInterceptPoints.Count == 0)
                    {
                        continue;
                    }

                    previewLines.Add(CreateChevronLeg(pointOnCenterLine, leftInterceptPoints[0]));
                    previewLines.Add(CreateChevronLeg(pointOnCenterLine, rightInterceptPoints[0]));
                }
            }
            catch
            {
                // Ignore single-station geometry errors.
            }
        }

        return previewLines;
    }

    /// <summary>
    /// Keeps only X and Y, so any Z on either point is dropped. The polyline has zero width and no
    /// bulge, and is not added to a database, so the caller owns it.
    /// </summary>
    private static Polyline CreateChevronLeg(Point3d centerPoint, Point3d interceptPoint)
    {
        Polyline line = new Polyline();
        line.AddVertexAt(0, new Point2d(centerPoint.X, centerPoint.Y), 0, 0, 0);
        line.AddVertexAt(1, new Point2d(interceptPoint.X, interceptPoint.Y), 0, 0, 0);
        return line;
    }

    /// <summary>
    /// There is no null or vertex-count check and no try/catch here. An exception from the geometry
    /// leaves the using blocks before Commit, so no stripe from this call is kept.
    /// </summary>
    public static void Draw(PavementMarking pm, Polyline pline, Curve curve1, Curve curve2, string alignmentName)
    {
        Transaction transaction = Active.Database.TransactionManager.StartTransaction();
        DocumentLock docLock = Active.Document.LockDocument();
        using (docLock)
        using (transaction)
        {
            // Open the Block table for write
            BlockTable acBlkTbl;
            acBlkTbl = transaction.GetObject(Active.Database.BlockTableId,
                                            OpenMode.ForWrite) as BlockTable;

            // Open the Block table record Model space for write
            BlockTableRecord acBlkTblRec;
            acBlkTblRec = transaction.GetObject(acBlkTbl[BlockTableRecord.ModelSpace],
                                            OpenMode.ForWrite) as
                                            BlockTableRecord;

            CoordinateSystem3d ucs = Active.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d;
            var zAxis = ucs.Zaxis;

            // The spacing test is part of the loop condition, so a non-positive spacing skips the
            // loop entirely. The counter advances by hand in both the skip branch and at the end
            // of the body.
            for (double currentLengh = Properties.Settings.Default.userDivergeSpacing; Properties.Settings.Default.userDivergeSpacing > Tolerance.Global.EqualPoint && currentLengh < pline.Length;)
            {
                Point3d pointOnCenterLine = pline.GetPointAtDist(currentLengh);
                // The literal is pi over 4; multiplied by 3 it gives the 135-degree merge angle,
                // matching CreatePreview.
                double deg = 0.7853981633974483; // 45 deg
                if (Properties.Settings.Default.userDivergeType.ToLower().Contains("merge"))
                    deg = 0.7853981633974483 * 3;

                Vector3d pointDirection = pline.GetFirstDerivative(pline.GetParameterAtPoint(pointOnCenterLine));
                Vector3d leftEndVector = pointDirection.GetNormal() * 100;
                leftEndVector = leftEndVector.TransformBy(Matrix3d.Rotation(deg, ucs.Zaxis, Point3d.Origin));
                Line leftLine = new(pointOnCenterLine + leftEndVector, pointOnCenterLine - leftEndVector);

                Point3dCollection leftInterceptPoints = new();
                Point3dCollection rightInterceptPoints = new();

                leftLine.IntersectWith(curve1, Intersect.ExtendThis, leftInterceptPoints, System.IntPtr.Zero, System.IntPtr.Zero);

                Vector3d rightEndVector = pointDirection.GetNormal() * 100;
                rightEndVector = rightEndVector.TransformBy(Matrix3d.Rotation(-deg, ucs.Zaxis, Point3d.Origin));
                Line rightLine = new(pointOnCenterLine + rightEndVector, pointOnCenterLine - rightEndVector);
                rightLine.IntersectWith(curve2, Intersect.ExtendThis, rightInterceptPoints, System.IntPtr.Zero, System.IntPtr.Zero);

                if (leftInterceptPoints.Count < 1 || rightInterceptPoints.Count < 1)
                {
                    currentLengh += Properties.Settings.Default.userDivergeSpacing;
                    continue;
                }

                Polyline stripe = new Polyline();
                stripe.AddVertexAt(0, new Point2d(pointOnCenterLine.X, pointOnCenterLine.Y), 0, 0, 0);
                stripe.AddVertexAt(1, new Point2d(leftInterceptPoints[0].X, leftInterceptPoints[0].Y), 0, 0, 0);
                StripingUtilityDWG.AddLayerToStripe(pm, ref stripe, transaction);
                StripingUtilityDWG.AddSymbologyToPolyLine(ref stripe);

                ResultBuffer rb = new ResultBuffer();
                // XData carries the alignment name, an empty field, and the stripe length fixed to
                // four decimals, so 12.34567 becomes "12.3457".
                StripingUtilityDWG.SetStripeXData(pm, ref rb, alignmentName, "", stripe.Length.ToString("F4"));
                stripe.XData = rb;
                rb.Dispose();

                acBlkTblRec.AppendEntity(stripe);
                transaction.AddNewlyCreatedDBObject(stripe, true);
                // Runs after AppendEntity and AddNewlyCreatedDBObject because the Xrecord is keyed
                // by ObjectId, which a polyline only gets once it is appended to the database.
                addExtraxData(stripe);

                stripe = new Polyline();
                stripe.AddVertexAt(0, new Point2d(pointOnCenterLine.X, pointOnCenterLine.Y), 0, 0, 0);
                stripe.AddVertexAt(1, new Point2d(rightInterceptPoints[0].X, rightInterceptPoints[0].Y), 0, 0, 0);
                StripingUtilityDWG.AddLayerToStripe(pm, ref stripe, transaction);
                StripingUtilityDWG.AddSymbologyToPolyLine(ref stripe);

                rb = new ResultBuffer();
                StripingUtilityDWG.SetStripeXData(pm, ref rb, alignmentName, "", stripe.Length.ToString("F4"));
                stripe.XData = rb;
                rb.Dispose();

                acBlkTblRec.AppendEntity(stripe);
                transaction.AddNewlyCreatedDBObject(stripe, true);
                addExtraxData(stripe);

                // Advance to the next station
                currentLengh += Properties.Settings.Default.userDivergeSpacing;
            }

            // One commit covers every stripe drawn in this call, so they are all added together.
            transaction.Commit();
        }

        // Runs after the lock and transaction are released, so the clear happens whether or not
        // any stripe was drawn.
        if (Program.iStripes.Count > 0)
        {
            Program.iStripes.Clear();
        }
    }

    internal static void addExtraxData(Polyline polyline)
    {
        // Saves the spacing, type and mode settings as three string values with code 1000 under
        // the "Diverge" key. Null settings are stored as empty strings, so the record always has
        // three entries.
        string userDivergeSpacing = Properties.Settings.Default.userDivergeSpacing.ToString();
        string userDivergeType = Properties.Settings.Default.userDivergeType;
        string userDivergeMode = Properties.Settings.Default.userDivergeMode;

        Common.XDataUtility.AddXrecord(polyline.ObjectId, "Diverge", new ResultBuffer(new TypedValue[] {
            new TypedValue(1000, userDivergeSpacing ?? string.Empty),
            new TypedValue(1000, userDivergeType ?? string.Empty),
            new TypedValue(1000, userDivergeMode ?? string.Empty)
        }));
    }
}
