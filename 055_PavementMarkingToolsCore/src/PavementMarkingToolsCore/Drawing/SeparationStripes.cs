using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace PavementMarkingToolsCore.Drawing;

/// <summary>
/// Separation stripes: one straight stripe across the space between two edges at each station along the centre
/// line, every userSeparationSpacing from one spacing in (none at either end), turned userSeparationAngle degrees
/// from the direction of travel, from where it meets the first edge to where it meets the second.
/// </summary>
public static class SeparationStripes
{
    public static List<Polyline> CreatePreview(Polyline centerLine, Curve curve1, Curve curve2)
    {
        var stripes = new List<Polyline>();
        double spacing = Properties.Settings.Default.userSeparationSpacing;
        if (centerLine is null || centerLine.NumberOfVertices < 2 || curve1 is null || curve2 is null || spacing <= Tolerance.Global.EqualPoint)
            return stripes;

        Vector3d zAxis = Active.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Zaxis;
        double angle = Properties.Settings.Default.userSeparationAngle * Math.PI / 180.0;
        for (double station = spacing; station < centerLine.Length; station += spacing)
        {
            Point3d point = centerLine.GetPointAtDist(station);
            Vector3d direction = centerLine.GetFirstDerivative(centerLine.GetParameterAtPoint(point));
            if (direction.Length <= Tolerance.Global.EqualVector) continue;
            Vector3d across = direction.GetNormal().TransformBy(Matrix3d.Rotation(angle, zAxis, Point3d.Origin)) * 100;
            using var line = new Line(point - across, point + across);
            var hits1 = new Point3dCollection();
            var hits2 = new Point3dCollection();
            line.IntersectWith(curve1, Intersect.ExtendThis, hits1, IntPtr.Zero, IntPtr.Zero);
            line.IntersectWith(curve2, Intersect.ExtendThis, hits2, IntPtr.Zero, IntPtr.Zero);
            if (hits1.Count == 0 || hits2.Count == 0) continue;
            var stripe = new Polyline();
            stripe.AddVertexAt(0, new Point2d(hits1[0].X, hits1[0].Y), 0, 0, 0);
            stripe.AddVertexAt(1, new Point2d(hits2[0].X, hits2[0].Y), 0, 0, 0);
            stripes.Add(stripe);
        }
        return stripes;
    }

    /// <summary>Adds the stripes to model space with the pay item's layer and XData and a "Separation" record.</summary>
    public static void DrawByEntity(PavementMarking pm, Polyline centerLine, Curve curve1, Curve curve2, string alignmentName)
    {
        using DocumentLock docLock = Active.Document.LockDocument();
        using Transaction transaction = Active.Database.TransactionManager.StartTransaction();
        var blockTable = (BlockTable)transaction.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
        var modelSpace = (BlockTableRecord)transaction.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
        foreach (Polyline created in CreatePreview(centerLine, curve1, curve2))
        {
            Polyline stripe = created;
            StripingUtilityDWG.AddLayerToStripe(pm, ref stripe, transaction);
            StripingUtilityDWG.AddSymbologyToPolyLine(ref stripe);
            var rb = new ResultBuffer();
            StripingUtilityDWG.SetStripeXData(pm, ref rb, alignmentName, "", stripe.Length.ToString("F4"));
            stripe.XData = rb;
            modelSpace.AppendEntity(stripe);
            transaction.AddNewlyCreatedDBObject(stripe, true);
            AddExtraData(stripe);
        }
        transaction.Commit();
    }

    /// <summary>Spacing, angle, type and mode, the four slots that Separation's Match reads back.</summary>
    internal static void AddExtraData(Polyline polyline)
    {
        var settings = Properties.Settings.Default;
        Common.XDataUtility.AddXrecord(polyline.ObjectId, "Separation", new ResultBuffer(
            new TypedValue(1000, settings.userSeparationSpacing.ToString()),
            new TypedValue(1000, settings.userSeparationAngle.ToString()),
            new TypedValue(1000, settings.userSeparationType ?? string.Empty),
            new TypedValue(1000, settings.userSeparationMode ?? string.Empty)));
    }
}
