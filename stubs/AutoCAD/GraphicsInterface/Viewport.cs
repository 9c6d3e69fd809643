// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.Viewport (see stubs/AutoCAD): the stand-in's screen shows one
// drawing unit as one pixel.
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public class Viewport
    {
        public Point2d GetNumPixelsInUnitSquare(Point3d givenWorldpoint) => new Point2d(1, 1);
    }
}
