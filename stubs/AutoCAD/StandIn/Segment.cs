// The stand-in's own: one straight or circular piece of a curve in a plane parallel to XY, with the measures that
// Curve's methods are built on (t runs from 0 at the start to 1 at the end).
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;

namespace StandIn
{
    internal abstract class Segment
    {
        public abstract double Length { get; }
        public abstract Point3d PointAt(double t);

        /// <summary>d(point)/dt.</summary>
        public abstract Vector3d DerivativeAt(double t);

        /// <summary>The t of the nearest point; outside 0..1 only when extend is set.</summary>
        public abstract double ClosestT(Point3d p, bool extend);

        public abstract IEnumerable<Point3d> ExtentPoints();

        public abstract void Draw(WorldGeometry geometry);

        /// <summary>The piece from a to b: straight, or a circular arc of sweep 4 atan(bulge) (positive: counter-clockwise).</summary>
        public static Segment FromBulge(Point3d a, Point3d b, double bulge)
        {
            if (bulge == 0 || a.IsEqualTo(b)) return new LineSegment(a, b);
            Vector3d chord = b - a;
            var left = new Vector3d(-chord.Y, chord.X, 0) / chord.Length;
            double offset = chord.Length / 2 * (1 - bulge * bulge) / (2 * bulge);
            Point3d center = a + chord / 2 + left * offset;
            return new ArcSegment(center, center.DistanceTo(a), Math.Atan2(a.Y - center.Y, a.X - center.X), 4 * Math.Atan(bulge));
        }

        /// <summary>Signed area enclosed by a closed chain of segments (positive counter-clockwise).</summary>
        public static double Area(IEnumerable<Segment> loop)
        {
            double area = 0;
            foreach (Segment s in loop)
            {
                Point3d a = s.PointAt(0), b = s.PointAt(1);
                area += (a.X * b.Y - b.X * a.Y) / 2;
                if (s is ArcSegment arc)
                {
                    double sweep = Math.Abs(arc.Sweep);
                    area += Math.Sign(arc.Sweep) * arc.Radius * arc.Radius * (sweep - Math.Sin(sweep)) / 2;
                }
            }
            return area;
        }

        public static List<Point3d> Intersections(Segment a, bool extendA, Segment b, bool extendB)
        {
            if (a is LineSegment la && b is LineSegment lb) return LineLine(la, extendA, lb, extendB);
            if (a is LineSegment l1 && b is ArcSegment c1) return LineArc(l1, extendA, c1, extendB);
            if (a is ArcSegment c2 && b is LineSegment l2) return LineArc(l2, extendB, c2, extendA);
            return ArcArc((ArcSegment)a, extendA, (ArcSegment)b, extendB);
        }

        private const double Eps = 1e-9;

        private static bool InRange(double t, bool extend) => extend || (t >= -Eps && t <= 1 + Eps);

        private static List<Point3d> LineLine(LineSegment a, bool extendA, LineSegment b, bool extendB)
        {
            var result = new List<Point3d>();
            Vector3d d1 = a.End - a.Start, d2 = b.End - b.Start, w = b.Start - a.Start;
            double den = d1.X * d2.Y - d1.Y * d2.X;
            if (Math.Abs(den) < Eps) return result;
            double t = (w.X * d2.Y - w.Y * d2.X) / den;
            double u = (w.X * d1.Y - w.Y * d1.X) / den;
            if (InRange(t, extendA) && InRange(u, extendB)) result.Add(a.PointAt(t));
            return result;
        }

        private static List<Point3d> LineArc(LineSegment line, bool extendLine, ArcSegment arc, bool extendArc)
        {
            var result = new List<Point3d>();
            Vector3d d = line.End - line.Start;
            double fx = line.Start.X - arc.Center.X, fy = line.Start.Y - arc.Center.Y;
            double qa = d.X * d.X + d.Y * d.Y, qb = 2 * (fx * d.X + fy * d.Y), qc = fx * fx + fy * fy - arc.Radius * arc.Radius;
            double disc = qb * qb - 4 * qa * qc;
            if (qa < Eps || disc < -Eps) return result;
            disc = Math.Sqrt(Math.Max(0, disc));
            foreach (double t in disc < Eps ? new[] { -qb / (2 * qa) } : new[] { (-qb - disc) / (2 * qa), (-qb + disc) / (2 * qa) })
            {
                Point3d p = line.PointAt(t);
                if (InRange(t, extendLine) && (extendArc || arc.Contains(p))) result.Add(p);
            }
            return result;
        }

        private static List<Point3d> ArcArc(ArcSegment a, bool extendA, ArcSegment b, bool extendB)
        {
            var result = new List<Point3d>();
            double dx = b.Center.X - a.Center.X, dy = b.Center.Y - a.Center.Y, dist = Math.Sqrt(dx * dx + dy * dy);
            if (dist < Eps || dist > a.Radius + b.Radius + Eps || dist < Math.Abs(a.Radius - b.Radius) - Eps) return result;
            double along = (a.Radius * a.Radius - b.Radius * b.Radius + dist * dist) / (2 * dist);
            double h = Math.Sqrt(Math.Max(0, a.Radius * a.Radius - along * along));
            double mx = a.Center.X + along * dx / dist, my = a.Center.Y + along * dy / dist;
            var candidates = new List<Point3d> { new Point3d(mx - h * dy / dist, my + h * dx / dist, a.Center.Z) };
            if (h > Eps) candidates.Add(new Point3d(mx + h * dy / dist, my - h * dx / dist, a.Center.Z));
            foreach (Point3d p in candidates)
                if ((extendA || a.Contains(p)) && (extendB || b.Contains(p))) result.Add(p);
            return result;
        }
    }

    internal sealed class LineSegment : Segment
    {
        public LineSegment(Point3d start, Point3d end)
        {
            Start = start;
            End = end;
        }

        public Point3d Start { get; }
        public Point3d End { get; }

        public override double Length => Start.DistanceTo(End);
        public override Point3d PointAt(double t) => Start + (End - Start) * t;
        public override Vector3d DerivativeAt(double t) => End - Start;

        public override double ClosestT(Point3d p, bool extend)
        {
            Vector3d d = End - Start;
            double lengthSquared = d.DotProduct(d);
            if (lengthSquared == 0) return 0;
            double t = (p - Start).DotProduct(d) / lengthSquared;
            return extend ? t : Math.Max(0, Math.Min(1, t));
        }

        public override IEnumerable<Point3d> ExtentPoints() => new[] { Start, End };

        public override void Draw(WorldGeometry geometry) => geometry.WorldLine(Start, End);
    }

    internal sealed class ArcSegment : Segment
    {
        /// <summary>sweep: signed angle in radians, positive counter-clockwise.</summary>
        public ArcSegment(Point3d center, double radius, double startAngle, double sweep)
        {
            Center = center;
            Radius = radius;
            StartAngle = startAngle;
            Sweep = sweep;
        }

        public Point3d Center { get; }
        public double Radius { get; }
        public double StartAngle { get; }
        public double Sweep { get; }

        public override double Length => Math.Abs(Sweep) * Radius;

        public override Point3d PointAt(double t)
        {
            double a = StartAngle + Sweep * t;
            return new Point3d(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a), Center.Z);
        }

        public override Vector3d DerivativeAt(double t)
        {
            double a = StartAngle + Sweep * t;
            return new Vector3d(-Math.Sin(a), Math.Cos(a), 0) * (Radius * Sweep);
        }

        /// <summary>How far along the sweep (0..|sweep|, or up to 2 pi past it) the direction to p lies.</summary>
        private double Along(Point3d p)
        {
            double a = Math.Atan2(p.Y - Center.Y, p.X - Center.X) - StartAngle;
            if (Sweep < 0) a = -a;
            a %= 2 * Math.PI;
            return a < 0 ? a + 2 * Math.PI : a;
        }

        public bool Contains(Point3d p)
        {
            double along = Along(p);
            return along <= Math.Abs(Sweep) + 1e-9 || along >= 2 * Math.PI - 1e-9;
        }

        public override double ClosestT(Point3d p, bool extend)
        {
            if (p.X == Center.X && p.Y == Center.Y) return 0;
            double along = Along(p), sweep = Math.Abs(Sweep);
            if (along <= sweep || extend) return along / sweep;
            return along - sweep < 2 * Math.PI - along ? 1 : 0;
        }

        public override void Draw(WorldGeometry geometry) =>
            geometry.Record("arc center " + Center + " radius " + Point3d.Format(Radius) + " from " + PointAt(0) + " to " + PointAt(1));

        public override IEnumerable<Point3d> ExtentPoints()
        {
            yield return PointAt(0);
            yield return PointAt(1);
            for (int quadrant = 0; quadrant < 4; quadrant++)
            {
                var p = new Point3d(Center.X + Radius * Math.Cos(quadrant * Math.PI / 2), Center.Y + Radius * Math.Sin(quadrant * Math.PI / 2), Center.Z);
                if (Contains(p)) yield return p;
            }
        }
    }
}
