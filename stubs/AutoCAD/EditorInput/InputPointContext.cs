// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.InputPointContext (see stubs/AutoCAD): the cursor point (no object
// snaps, so the computed point is the raw one) and the viewport to draw a preview in.
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;

namespace Autodesk.AutoCAD.EditorInput
{
    public class InputPointContext
    {
        internal InputPointContext(Point3d point, ViewportDraw drawContext)
        {
            RawPoint = point;
            ComputedPoint = point;
            DrawContext = drawContext;
        }

        public Point3d RawPoint { get; }
        public Point3d ComputedPoint { get; }
        public ViewportDraw DrawContext { get; }
    }
}
