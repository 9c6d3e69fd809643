// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.InputPointContext (see stubs/AutoCAD): the cursor point and the
// transient drawing context of a point monitor.
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;

namespace Autodesk.AutoCAD.EditorInput
{
    public class InputPointContext
    {
        public InputPointContext(Point3d rawPoint, Point3d computedPoint, ViewportDraw drawContext)
        {
            RawPoint = rawPoint;
            ComputedPoint = computedPoint;
            DrawContext = drawContext;
        }

        public Point3d RawPoint { get; }
        public Point3d ComputedPoint { get; }
        public ViewportDraw DrawContext { get; }
    }
}
