// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Arc (see stubs/AutoCAD): counter-clockwise from StartAngle to
// EndAngle in the XY plane; its parameter is the angle.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Arc : Curve
    {
        public Arc() { }

        public Arc(Point3d center, double radius, double startAngle, double endAngle)
        {
            Center = center;
            Radius = radius;
            StartAngle = startAngle;
            EndAngle = endAngle;
        }

        public Arc(Point3d center, Vector3d normal, double radius, double startAngle, double endAngle) : this(center, radius, startAngle, endAngle) { }

        public Point3d Center { get; set; }
        public double Radius { get; set; }
        public double StartAngle { get; set; }
        public double EndAngle { get; set; }
        public Vector3d Normal => Vector3d.ZAxis;

        public double TotalAngle
        {
            get
            {
                double sweep = (EndAngle - StartAngle) % (2 * Math.PI);
                return sweep <= 0 ? sweep + 2 * Math.PI : sweep;
            }
        }

        public double Length => TotalAngle * Radius;

        /// <summary>The area between the arc and its chord.</summary>
        public double Area => Radius * Radius / 2 * (TotalAngle - Math.Sin(TotalAngle));

        internal override IList<Segment> Segments() => new Segment[] { new ArcSegment(Center, Radius, StartAngle, TotalAngle) };
        internal override bool Extendable => true;
        internal override double ParamOf(int i, double t) => StartAngle + t * TotalAngle;

        internal override Curve WithSegments(IList<Segment> segments) => Chain.ToCurve(segments[0]);

        public override void TransformBy(Matrix3d transform)
        {
            Point3d start = transform * StartPoint, end = transform * EndPoint;
            bool mirrored = transform[0, 0] * transform[1, 1] - transform[0, 1] * transform[1, 0] < 0;
            Center = transform * Center;
            Radius = Center.DistanceTo(start);
            double a = Math.Atan2(start.Y - Center.Y, start.X - Center.X), b = Math.Atan2(end.Y - Center.Y, end.X - Center.X);
            StartAngle = mirrored ? b : a;
            EndAngle = mirrored ? a : b;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("center", Center);
            filer.Write("radius", Radius);
            filer.Write("startAngle", StartAngle);
            filer.Write("endAngle", EndAngle);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Center = filer.ReadPoint3d("center");
            Radius = filer.ReadDouble("radius");
            StartAngle = filer.ReadDouble("startAngle");
            EndAngle = filer.ReadDouble("endAngle");
        }
    }
}
