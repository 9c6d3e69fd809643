// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.CircularArc2d (see stubs/AutoCAD): a circular arc in the plane, from its
// start angle counter-clockwise to its end angle (radians from the X axis).
namespace Autodesk.AutoCAD.Geometry
{
    public class CircularArc2d
    {
        public CircularArc2d(Point2d center, double radius, double startAngle, double endAngle)
        {
            Center = center;
            Radius = radius;
            StartAngle = startAngle;
            EndAngle = endAngle;
        }

        public Point2d Center { get; }
        public double Radius { get; }
        public double StartAngle { get; }
        public double EndAngle { get; }
    }
}
