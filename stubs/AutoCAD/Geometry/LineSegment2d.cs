// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.LineSegment2d (see stubs/AutoCAD): a bounded 2D line segment.
using System;

namespace Autodesk.AutoCAD.Geometry
{
    public class LineSegment2d : IDisposable
    {
        public LineSegment2d(Point2d startPoint, Point2d endPoint)
        {
            StartPoint = startPoint;
            EndPoint = endPoint;
        }

        public Point2d StartPoint { get; }
        public Point2d EndPoint { get; }
        public Vector2d Direction => (EndPoint - StartPoint).GetNormal();

        /// <summary>Whether the point lies within the tolerance's EqualPoint of the segment.</summary>
        public bool IsOn(Point2d point, Tolerance tolerance) => GetNormalPoint(point).Point.GetDistanceTo(point) <= tolerance.EqualPoint;

        /// <summary>The segment's point closest to the given one (the foot of the normal, or an end).</summary>
        public PointOnCurve2d GetNormalPoint(Point2d point)
        {
            Vector2d d = EndPoint - StartPoint;
            double t = d.Length == 0 ? 0 : Math.Max(0, Math.Min(1, (point - StartPoint).DotProduct(d) / (d.Length * d.Length)));
            return new PointOnCurve2d(StartPoint + d * t, t);
        }

        public PointOnCurve2d GetNormalPoint(Point2d point, Tolerance tolerance) => GetNormalPoint(point);

        public void Dispose() { }
    }
}
