// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Ellipse (see stubs/AutoCAD): in a plane parallel to XY, from
// StartAngle to EndAngle (parametric angles from the major axis, counter-clockwise); its parameter is that angle. Lengths,
// points and closest points come from 128 chords per turn (relative error about 1e-4); Area is exact for a whole ellipse.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Ellipse : Curve
    {
        private const int ChordsPerTurn = 128;

        public Ellipse() { }

        public Ellipse(Point3d center, Vector3d unitNormal, Vector3d majorAxis, double radiusRatio, double startAngle, double endAngle)
        {
            Center = center;
            MajorAxis = majorAxis;
            RadiusRatio = radiusRatio;
            StartAngle = startAngle;
            EndAngle = endAngle;
        }

        public Point3d Center { get; set; }
        public Vector3d MajorAxis { get; set; } = Vector3d.XAxis;
        public double RadiusRatio { get; set; } = 1;
        public double StartAngle { get; set; }
        public double EndAngle { get; set; } = 2 * Math.PI;
        public Vector3d Normal => Vector3d.ZAxis;
        public Vector3d MinorAxis => new Vector3d(-MajorAxis.Y, MajorAxis.X, 0) * RadiusRatio;
        public double MajorRadius => MajorAxis.Length;
        public double MinorRadius => MajorAxis.Length * RadiusRatio;
        public override bool Closed => Math.Abs(Sweep - 2 * Math.PI) < 1e-9;

        private double Sweep
        {
            get
            {
                double sweep = EndAngle - StartAngle;
                while (sweep <= 0) sweep += 2 * Math.PI;
                return Math.Min(sweep, 2 * Math.PI);
            }
        }

        /// <summary>Whole: π a b; an arc: the region between it and its chord.</summary>
        public double Area => Closed ? Math.PI * MajorRadius * MinorRadius : Math.Abs(Segment.Area(Segments().Concat(new[] { new LineSegment(EndPoint, StartPoint) })));

        private Point3d At(double angle) => Center + MajorAxis * Math.Cos(angle) + MinorAxis * Math.Sin(angle);

        private int Chords => Math.Max(1, (int)Math.Ceiling(ChordsPerTurn * Sweep / (2 * Math.PI)));

        internal override IList<Segment> Segments()
        {
            int n = Chords;
            return Enumerable.Range(0, n).Select(i => (Segment)new LineSegment(At(StartAngle + Sweep * i / n), At(StartAngle + Sweep * (i + 1) / n))).ToList();
        }

        internal override double ParamOf(int i, double t) => StartAngle + Sweep * (i + t) / Chords;

        public override void TransformBy(Matrix3d transform)
        {
            Point3d end = transform * (Center + MajorAxis);
            Center = transform * Center;
            MajorAxis = end - Center;
        }

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("ellipse center " + Center + " major axis " + new Point3d(MajorAxis.X, MajorAxis.Y, MajorAxis.Z) +
                               " ratio " + DrawingFiler.Format(RadiusRatio) + (Closed ? "" : " from " + StartPoint + " to " + EndPoint));
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("center", Center);
            filer.Write("majorAxis", MajorAxis);
            filer.Write("ratio", RadiusRatio);
            if (!Closed)
            {
                filer.Write("startAngle", StartAngle);
                filer.Write("endAngle", EndAngle);
            }
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Center = filer.ReadPoint3d("center");
            MajorAxis = filer.ReadVector3d("majorAxis", Vector3d.XAxis);
            RadiusRatio = filer.ReadDouble("ratio", 1);
            StartAngle = filer.ReadDouble("startAngle");
            EndAngle = filer.ReadDouble("endAngle", 2 * Math.PI);
        }
    }
}
