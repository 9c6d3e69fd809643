// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ViewTableRecord (see stubs/AutoCAD): a view (a named one, or
// the editor's current view): its centre and size in view coordinates, target, direction and twist.
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class ViewTableRecord : SymbolTableRecord
    {
        public Point2d CenterPoint { get; set; }
        public double Height { get; set; } = 1;
        public double Width { get; set; } = 1;
        public Point3d Target { get; set; }
        public Vector3d ViewDirection { get; set; } = Vector3d.ZAxis;
        public double ViewTwist { get; set; }

        /// <summary>A copy not in any database.</summary>
        internal ViewTableRecord Copy() => new ViewTableRecord
        {
            CenterPoint = CenterPoint, Height = Height, Width = Width, Target = Target, ViewDirection = ViewDirection, ViewTwist = ViewTwist
        };

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("center", CenterPoint);
            filer.Write("height", Height);
            filer.Write("width", Width);
            filer.Write("target", Target);
            filer.Write("direction", ViewDirection);
            filer.Write("twist", ViewTwist);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            CenterPoint = filer.ReadPoint2d("center");
            Height = filer.ReadDouble("height", 1);
            Width = filer.ReadDouble("width", 1);
            Target = filer.ReadPoint3d("target");
            ViewDirection = filer.ReadVector3d("direction", Vector3d.ZAxis);
            ViewTwist = filer.ReadDouble("twist");
        }
    }
}
