// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.LineSegment2d (see stubs/AutoCAD): a bounded 2D line segment.
namespace Autodesk.AutoCAD.Geometry
{
    public class LineSegment2d
    {
        public LineSegment2d(Point2d startPoint, Point2d endPoint)
        {
            StartPoint = startPoint;
            EndPoint = endPoint;
        }

        public Point2d StartPoint { get; }
        public Point2d EndPoint { get; }
    }
}
