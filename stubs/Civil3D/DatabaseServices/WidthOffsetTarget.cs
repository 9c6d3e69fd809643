// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.WidthOffsetTarget (see stubs/Civil3D): an alignment, line or
// polyline that a subassembly's width or offset follows. The distance is measured square to the baseline at the station:
// the nearest crossing on the asked side, positive to the right.
using System;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.Civil.DatabaseServices
{
    public class WidthOffsetTarget
    {
        private const double Reach = 100000;

        public WidthOffsetTarget(ObjectId targetId)
        {
            TargetId = targetId;
        }

        public ObjectId TargetId { get; }

        public double GetDistanceToAlignment(ObjectId alignmentId, double station, AlignmentSide side, ref double x, ref double y)
        {
            var baseline = (Alignment)alignmentId.GetObject(OpenMode.ForRead);
            double x0 = 0, y0 = 0, x1 = 0, y1 = 0;
            baseline.PointLocation(station, 0, ref x0, ref y0);
            baseline.PointLocation(station, 1, ref x1, ref y1);
            var square = new Line(new Point3d(x0 - (x1 - x0) * Reach, y0 - (y1 - y0) * Reach, 0), new Point3d(x0 + (x1 - x0) * Reach, y0 + (y1 - y0) * Reach, 0));
            var crossings = new Point3dCollection();
            DBObject target = TargetId.GetObject(OpenMode.ForRead);
            square.IntersectWith(target is Alignment a ? a.ToPolyline() : (Autodesk.AutoCAD.DatabaseServices.Entity)target, Intersect.OnBothOperands, crossings, IntPtr.Zero, IntPtr.Zero);
            var onSide = crossings.Cast<Point3d>()
                .Select(p => new { p, offset = (p.X - x0) * (x1 - x0) + (p.Y - y0) * (y1 - y0) })
                .Where(c => side == AlignmentSide.Both || (side == AlignmentSide.Right ? c.offset >= 0 : c.offset <= 0))
                .OrderBy(c => Math.Abs(c.offset)).ToList();
            if (onSide.Count == 0) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "target not found at station " + station);
            x = onSide[0].p.X;
            y = onSide[0].p.Y;
            return onSide[0].offset;
        }
    }
}
