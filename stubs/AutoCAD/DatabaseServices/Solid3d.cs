// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Solid3d (see stubs/AutoCAD): a 3D solid that holds a frustum
// (CreateFrustum: a cone cut by a plane parallel to its base, or a cylinder when both radii are equal), centred on the
// origin along Z until moved. In the drawing file: <Solid3d center="x,y,z" height="h" radius="r" topRadius="t"/>.
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Solid3d : Entity
    {
        private Point3d center;
        private double height, radius, topRadius;

        public bool RecordHistory { get; set; }

        /// <summary>A frustum of this height with its base (radii in X and Y) at -height/2 and its top at +height/2.</summary>
        public void CreateFrustum(double height, double xRadius, double yRadius, double topXRadius)
        {
            if (height <= 0 || xRadius < 0 || topXRadius < 0)
                throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "a frustum needs a positive height and radii");
            center = Point3d.Origin;
            this.height = height;
            radius = xRadius;
            topRadius = topXRadius;
        }

        internal override IEnumerable<Point3d> ExtentPoints()
        {
            double r = System.Math.Max(radius, topRadius);
            return new[] { new Point3d(center.X - r, center.Y - r, center.Z - height / 2), new Point3d(center.X + r, center.Y + r, center.Z + height / 2) };
        }

        public override void TransformBy(Matrix3d transform) => center = transform * center;

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("frustum base " + (center - new Vector3d(0, 0, height / 2)) + " radius " + DrawingFiler.Format(radius)
                + " top " + (center + new Vector3d(0, 0, height / 2)) + " radius " + DrawingFiler.Format(topRadius));
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("center", center);
            filer.Write("height", height);
            filer.Write("radius", radius);
            filer.Write("topRadius", topRadius);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            center = filer.ReadPoint3d("center");
            height = filer.ReadDouble("height");
            radius = filer.ReadDouble("radius");
            topRadius = filer.ReadDouble("topRadius", radius);
        }
    }
}
