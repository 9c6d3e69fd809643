// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Circle (see stubs/AutoCAD): in the XY plane; its parameter is the
// angle from the X axis.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Circle : Curve
    {
        public Circle() { }

        public Circle(Point3d center, Vector3d normal, double radius)
        {
            Center = center;
            Radius = radius;
        }

        public Point3d Center { get; set; }
        public double Radius { get; set; }
        public Vector3d Normal => Vector3d.ZAxis;

        public double Diameter
        {
            get => 2 * Radius;
            set => Radius = value / 2;
        }

        public double Circumference => 2 * Math.PI * Radius;
        public double Area => Math.PI * Radius * Radius;
        public override bool Closed => true;

        internal override IList<Segment> Segments() => new Segment[] { new ArcSegment(Center, Radius, 0, 2 * Math.PI) };
        internal override bool Extendable => true;
        internal override double ParamOf(int i, double t) => t * 2 * Math.PI;

        public override void TransformBy(Matrix3d transform)
        {
            Point3d onCircle = transform * (Center + Vector3d.XAxis * Radius);
            Center = transform * Center;
            Radius = Center.DistanceTo(onCircle);
        }

        protected internal override bool SubWorldDraw(WorldDraw wd) => wd.Geometry.Circle(Center, Radius, Normal);

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("center", Center);
            filer.Write("radius", Radius);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Center = filer.ReadPoint3d("center");
            Radius = filer.ReadDouble("radius");
        }
    }
}
