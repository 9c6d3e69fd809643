using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

namespace PlaceBlockGroupCore.Drawing;

/// <summary>
/// Shared drawing helpers for geometry and alignment lookup.
/// </summary>
public static class DrawUtility
{
    // Finds an alignment in the active Civil 3D document by name.
    public static Alignment? GetAlignmentByName(string alignmentName)
    {
        Alignment? alignment = null;
        // A read-only transaction, committed rather than aborted; the returned alignment was
        // opened inside it.
        using (Transaction transaction = Active.Database.TransactionManager.StartTransaction())
        {
            ObjectIdCollection alignmentIds = CivilApplication.ActiveDocument.GetAlignmentIds();
            foreach (ObjectId alignmentId in alignmentIds)
            {
                Alignment civil3dAlignment = (Alignment)transaction.GetObject(alignmentId, OpenMode.ForRead);
                // Case-insensitive match, so "Main" and "MAIN" are the same; the first match in
                // the id order wins.
                if (alignmentName.ToLower().Equals(civil3dAlignment.Name.ToLower()))
                {
                    alignment = civil3dAlignment;
                    break;
                }
            }
            transaction.Commit();
        }
        return alignment;
    }

    // Attempts to get the curve distance at a given point, with error handling for invalid points.
    public static bool TryGetDistanceAtPoint(Curve? curve, Point3d point, out double distance)
    {
        distance = 0;
        if (curve == null) return false;
        try
        {
            // GetDistAtPoint throws for a point not on the curve; that exception becomes a false
            // result with distance left at 0.
            distance = curve.GetDistAtPoint(point);
            return true;
        }
        catch (Autodesk.AutoCAD.Runtime.Exception ex)
        {
            LoggerUtility.Log("TryGetDistanceAtPoint: Invalid point for curve. " + ex.Message);
            LoggerUtility.LogEx(ex);
            return false;
        }
    }

    // Returns a point along a curve, clamping to the curve end if the distance is too large.
    public static Point3d GetPointAtSafeDistance(Curve curve, double distance)
    {
        // The curve length is taken as the distance at the end point. Distances past it clamp to
        // the end, so 120 on a 100-long curve gives the end point; negative distances are not
        // clamped.
        var curveLength = curve.GetDistAtPoint(curve.EndPoint);
        if (distance > curveLength)
            return curve.GetPointAtDist(curveLength);
        return curve.GetPointAtDist(distance);
    }
}
