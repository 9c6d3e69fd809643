// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.InputPointContext (see stubs/AutoCAD): the point under the cursor.
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
    public sealed class InputPointContext
    {
        internal InputPointContext(Point3d point)
        {
            RawPoint = point;
            ComputedPoint = point;
        }

        public Point3d RawPoint { get; }
        public Point3d ComputedPoint { get; }
    }
}
