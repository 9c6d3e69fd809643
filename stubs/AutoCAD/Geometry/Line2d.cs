// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.Line2d (see stubs/AutoCAD): the unbounded line through two points.
namespace Autodesk.AutoCAD.Geometry
{
    public class Line2d
    {
        public Line2d(Point2d point1, Point2d point2)
        {
            StartPoint = point1;
            EndPoint = point2;
        }

        public Point2d StartPoint { get; }
        public Point2d EndPoint { get; }

        /// <summary>The crossing point of the two lines, or null when they are parallel.</summary>
        public Point2d[] IntersectWith(Line2d line)
        {
            Vector2d d1 = EndPoint - StartPoint, d2 = line.EndPoint - line.StartPoint, w = line.StartPoint - StartPoint;
            double den = d1.X * d2.Y - d1.Y * d2.X;
            if (System.Math.Abs(den) < 1e-12) return null;
            double t = (w.X * d2.Y - w.Y * d2.X) / den;
            return new[] { new Point2d(StartPoint.X + d1.X * t, StartPoint.Y + d1.Y * t) };
        }
    }
}
