// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DBPoint (see stubs/AutoCAD).
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class DBPoint : Entity
    {
        public DBPoint() { }

        public DBPoint(Point3d position)
        {
            Position = position;
        }

        public Point3d Position { get; set; }

        internal override IEnumerable<Point3d> ExtentPoints() => new[] { Position };

        public override void TransformBy(Matrix3d transform) => Position = transform * Position;

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("point " + Position);
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("position", Position);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Position = filer.ReadPoint3d("position");
        }
    }
}
