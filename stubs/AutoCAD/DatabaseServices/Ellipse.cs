// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Ellipse (see stubs/AutoCAD): an elliptical arc in a plane parallel
// to XY, from its start angle to its end angle (radians from the major axis), measured along 64 straight pieces a turn.
// In the drawing file:
//   <Ellipse center="0,0,0" majorAxis="10,0,0" radiusRatio="0.5" startAngle="0" endAngle="3.14159" />
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Ellipse : Curve
    {
        private Point3d center;
        private Vector3d majorAxis = new Vector3d(1, 0, 0);
        private double radiusRatio = 1, startAngle, endAngle = 2 * Math.PI;

        public Ellipse() { }

        public Ellipse(Point3d center, Vector3d unitNormal, Vector3d majorAxis, double radiusRatio, double startAngle, double endAngle)
        {
            this.center = center;
            this.majorAxis = majorAxis;
            this.radiusRatio = radiusRatio;
            this.startAngle = startAngle;
            this.endAngle = endAngle;
        }

        public Point3d Center => center;
        public Vector3d MajorAxis => majorAxis;
        public double RadiusRatio => radiusRatio;
        public double StartAngle => startAngle;
        public double EndAngle => endAngle;

        private Point3d PointAtAngle(double angle)
        {
            var minor = new Vector3d(-majorAxis.Y, majorAxis.X, 0) * radiusRatio;
            return center + majorAxis * Math.Cos(angle) + minor * Math.Sin(angle);
        }

        internal override IList<Segment> Segments()
        {
            double sweep = endAngle - startAngle;
            if (sweep <= 0) sweep += 2 * Math.PI;
            int n = Math.Max(1, (int)Math.Ceiling(64 * sweep / (2 * Math.PI)));
            var segments = new List<Segment>();
            for (int i = 0; i < n; i++)
                segments.Add(new LineSegment(PointAtAngle(startAngle + sweep * i / n), PointAtAngle(startAngle + sweep * (i + 1) / n)));
            return segments;
        }

        public override void TransformBy(Matrix3d transform)
        {
            Point3d tip = transform * (center + majorAxis);
            center = transform * center;
            majorAxis = tip - center;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("center", center);
            filer.Write("majorAxis", majorAxis);
            filer.Write("radiusRatio", radiusRatio);
            filer.Write("startAngle", startAngle);
            filer.Write("endAngle", endAngle);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            center = filer.ReadPoint3d("center");
            majorAxis = filer.ReadVector3d("majorAxis", new Vector3d(1, 0, 0));
            radiusRatio = filer.ReadDouble("radiusRatio", 1);
            startAngle = filer.ReadDouble("startAngle", 0);
            endAngle = filer.ReadDouble("endAngle", 2 * Math.PI);
        }
    }
}
