// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Vertex (see stubs/AutoCAD): a vertex owned by a Polyline2d/3d.
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class Vertex : Entity
    {
        public Point3d Position { get; set; }

        public override void TransformBy(Matrix3d transform) => Position = transform * Position;

        protected internal override void WriteTo(DrawingFiler filer)
        {
            filer.Write("position", Position);
            base.WriteTo(filer);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            Position = filer.ReadPoint3d("position");
            base.ReadFrom(filer);
        }
    }
}
