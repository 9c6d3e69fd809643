// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Curve (see stubs/AutoCAD): parameters, distances and closest
// points, computed from the curve's segments. Segment i covers the parameters ParamOf(i, 0) .. ParamOf(i, 1).
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class Curve : Entity
    {
        /// <summary>The stand-in's own, for curves of other stand-ins (Civil 3D): a curve whose geometry this curve takes.</summary>
        protected virtual Curve StandInPath => null;

        internal override IList<Segment> Segments() => StandInPath?.Segments() ?? base.Segments();

        /// <summary>Parameter at fraction t of segment i (polylines: i + t).</summary>
        internal virtual double ParamOf(int i, double t) => i + t;

        public virtual Point3d StartPoint
        {
            get => GetPointAtParameter(StartParam);
            set => throw new Runtime.Exception(ErrorStatus.NotApplicable, GetType().Name + ".StartPoint can't be set");
        }

        public virtual Point3d EndPoint
        {
            get => GetPointAtParameter(EndParam);
            set => throw new Runtime.Exception(ErrorStatus.NotApplicable, GetType().Name + ".EndPoint can't be set");
        }
        public double StartParam => ParamOf(0, 0);
        public double EndParam => ParamOf(Segments().Count - 1, 1);
        public virtual bool Closed => StartPoint.IsEqualTo(EndPoint);
        public bool IsPeriodic => false;

        private void Locate(double param, out int index, out double t)
        {
            IList<Segment> segments = Segments();
            if (param < StartParam - 1e-9 || param > EndParam + 1e-9) throw new Runtime.Exception(ErrorStatus.InvalidInput, "parameter off the curve");
            for (index = 0; index < segments.Count - 1 && param > ParamOf(index, 1); index++) { }
            double from = ParamOf(index, 0), to = ParamOf(index, 1);
            t = to == from ? 0 : (param - from) / (to - from);
        }

        public Point3d GetPointAtParameter(double value)
        {
            Locate(value, out int i, out double t);
            return Segments()[i].PointAt(t);
        }

        public double GetDistanceAtParameter(double value)
        {
            Locate(value, out int i, out double t);
            IList<Segment> segments = Segments();
            double distance = 0;
            for (int k = 0; k < i; k++) distance += segments[k].Length;
            return distance + segments[i].Length * t;
        }

        public double GetParameterAtDistance(double dist)
        {
            IList<Segment> segments = Segments();
            if (dist < -1e-9) throw new Runtime.Exception(ErrorStatus.InvalidInput, "distance off the curve");
            for (int i = 0; i < segments.Count; i++)
            {
                double length = segments[i].Length;
                if (dist <= length + 1e-9 || i == segments.Count - 1)
                {
                    if (dist > length + 1e-9) throw new Runtime.Exception(ErrorStatus.InvalidInput, "distance off the curve");
                    return ParamOf(i, length == 0 ? 0 : Math.Min(1, dist / length));
                }
                dist -= length;
            }
            throw new Runtime.Exception(ErrorStatus.InvalidInput, "empty curve");
        }

        public Point3d GetPointAtDist(double value) => GetPointAtParameter(GetParameterAtDistance(value));

        public double GetParameterAtPoint(Point3d point)
        {
            Closest(point, false, out int i, out double t, out double distance);
            if (distance > 1e-6) throw new Runtime.Exception(ErrorStatus.InvalidInput, "point not on the curve");
            return ParamOf(i, t);
        }

        public double GetDistAtPoint(Point3d point) => GetDistanceAtParameter(GetParameterAtPoint(point));

        public Point3d GetClosestPointTo(Point3d givenPoint, bool extend)
        {
            Closest(givenPoint, extend && Extendable, out int i, out double t, out double _);
            return Segments()[i].PointAt(t);
        }

        public Vector3d GetFirstDerivative(double value)
        {
            Locate(value, out int i, out double t);
            return Segments()[i].DerivativeAt(t) / (ParamOf(i, 1) - ParamOf(i, 0));
        }

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            foreach (Segment s in Segments()) s.Draw(wd.Geometry);
            return true;
        }

        public Vector3d GetFirstDerivative(Point3d point) => GetFirstDerivative(GetParameterAtPoint(point));

        /// <summary>A new curve of this kind through the segments (offsets and split pieces).</summary>
        internal virtual Curve WithSegments(IList<Segment> segments) =>
            throw new Runtime.Exception(ErrorStatus.NotApplicable, GetType().Name + " can't be offset or split in the stand-in");

        private Curve Copy(IList<Segment> segments)
        {
            Curve curve = WithSegments(segments);
            curve.Layer = Layer;
            curve.Color = Color;
            curve.Linetype = Linetype;
            return curve;
        }

        /// <summary>The curve moved offsetDist to the right of its direction (negative: to the left; arcs: larger radius).</summary>
        public virtual DBObjectCollection GetOffsetCurves(double offsetDist)
        {
            var result = new DBObjectCollection();
            List<Segment> moved = Chain.Offset(Segments(), offsetDist);
            if (moved.Count > 0) result.Add(Copy(moved));
            return result;
        }

        /// <summary>The pieces between the given points (each projected onto the curve), in order along it.</summary>
        public virtual DBObjectCollection GetSplitCurves(Point3dCollection points)
        {
            IList<Segment> segments = Segments();
            double length = GetDistanceAtParameter(EndParam);
            var cuts = new List<double> { 0 };
            foreach (Point3d p in points)
            {
                double d = GetDistAtPoint(GetClosestPointTo(p, false));
                if (d > 1e-9 && d < length - 1e-9 && cuts.All(c => Math.Abs(c - d) > 1e-9)) cuts.Add(d);
            }
            cuts.Add(length);
            cuts.Sort();
            var result = new DBObjectCollection();
            for (int i = 0; i + 1 < cuts.Count; i++) result.Add(Copy(Chain.Between(segments, cuts[i], cuts[i + 1])));
            return result;
        }

        /// <summary>Lengthens the curve so that it reaches the parameter (before its start or past its end).</summary>
        public virtual void Extend(double newParameter) =>
            throw new Runtime.Exception(ErrorStatus.NotApplicable, GetType().Name + " can't be extended in the stand-in");

        private void Closest(Point3d point, bool extend, out int index, out double t, out double distance)
        {
            IList<Segment> segments = Segments();
            index = 0;
            t = 0;
            distance = double.MaxValue;
            for (int i = 0; i < segments.Count; i++)
            {
                double ti = segments[i].ClosestT(point, extend);
                double d = segments[i].PointAt(ti).DistanceTo(point);
                if (d < distance)
                {
                    distance = d;
                    index = i;
                    t = ti;
                }
            }
        }
    }
}
