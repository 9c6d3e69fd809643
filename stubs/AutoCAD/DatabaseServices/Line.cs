// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Line (see stubs/AutoCAD): its parameter is the distance from the start.
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Line : Curve
    {
        private Point3d start, end;

        public Line() { }

        public Line(Point3d pointer1, Point3d pointer2)
        {
            start = pointer1;
            end = pointer2;
        }

        public override Point3d StartPoint
        {
            get => start;
            set => start = value;
        }

        public override Point3d EndPoint
        {
            get => end;
            set => end = value;
        }

        public double Length => start.DistanceTo(end);
        public Vector3d Delta => end - start;
        public double Angle => new Vector2d(end.X - start.X, end.Y - start.Y).Angle;

        internal override IList<Segment> Segments() => new Segment[] { new LineSegment(start, end) };
        internal override bool Extendable => true;
        internal override double ParamOf(int i, double t) => t * Length;

        internal override Curve WithSegments(IList<Segment> segments) =>
            new Line(segments[0].PointAt(0), segments[segments.Count - 1].PointAt(1));

        public override void Extend(double newParameter)
        {
            Vector3d direction = (end - start).GetNormal();
            if (newParameter > Length) end = start + direction * newParameter;
            else if (newParameter < 0) start += direction * newParameter;
        }

        public override void TransformBy(Matrix3d transform)
        {
            start = transform * start;
            end = transform * end;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("start", start);
            filer.Write("end", end);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            start = filer.ReadPoint3d("start");
            end = filer.ReadPoint3d("end");
        }
    }
}
