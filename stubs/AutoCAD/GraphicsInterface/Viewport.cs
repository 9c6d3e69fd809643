// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.Viewport (see stubs/AutoCAD): the stand-in's one view shows one
// drawing unit per pixel unless PixelsPerUnit is set.
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public class Viewport
    {
        public double PixelsPerUnit { get; set; } = 1;

        public Point2d GetNumPixelsInUnitSquare(Point3d givenWorldpoint) => new Point2d(PixelsPerUnit, PixelsPerUnit);
    }
}
