// The stand-in's own: a curve as a chain of segments, and what offsetting, splitting and rebuilding curves need (vertex points
// and bulges from segments and back, offset with joined corners, the piece between two distances).
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace StandIn
{
    internal static class Chain
    {
        public static List<Point3d> Points(IList<Segment> segments)
        {
            List<Point3d> points = segments.Select(s => s.PointAt(0)).ToList();
            if (segments.Count > 0) points.Add(segments[segments.Count - 1].PointAt(1));
            return points;
        }

        public static DoubleCollection Bulges(IList<Segment> segments)
        {
            var bulges = new DoubleCollection();
            foreach (Segment s in segments) bulges.Add(s is ArcSegment arc ? Math.Tan(arc.Sweep / 4) : 0);
            bulges.Add(0);
            return bulges;
        }

        /// <summary>Does the closed chain enclose the point (XY; arcs taken as 64 chords each)?</summary>
        public static bool Encloses(IList<Segment> segments, Point3d p)
        {
            var outline = new List<Point3d>();
            foreach (Segment s in segments)
                for (int i = 0, n = s is ArcSegment ? 64 : 1; i < n; i++) outline.Add(s.PointAt((double)i / n));
            bool inside = false;
            for (int i = 0, j = outline.Count - 1; i < outline.Count; j = i++)
                if ((outline[i].Y > p.Y) != (outline[j].Y > p.Y) &&
                    p.X < (outline[j].X - outline[i].X) * (p.Y - outline[i].Y) / (outline[j].Y - outline[i].Y) + outline[i].X)
                    inside = !inside;
            return inside;
        }

        /// <summary>The curve's segments as Lines and Arcs with its layer, colour and linetype (what exploding a polyline gives).</summary>
        public static IEnumerable<Entity> Pieces(Curve curve) =>
            curve.Segments().Select(s =>
            {
                Curve piece = ToCurve(s);
                piece.Layer = curve.Layer;
                piece.Color = curve.Color;
                piece.Linetype = curve.Linetype;
                return (Entity)piece;
            }).ToList();

        /// <summary>A Line or an Arc (counter-clockwise, so a clockwise segment's arc starts at the segment's end).</summary>
        public static Curve ToCurve(Segment s)
        {
            if (s is ArcSegment arc)
                return arc.Sweep >= 0
                    ? new Arc(arc.Center, arc.Radius, arc.StartAngle, arc.StartAngle + arc.Sweep)
                    : new Arc(arc.Center, arc.Radius, arc.StartAngle + arc.Sweep, arc.StartAngle);
            return new Line(s.PointAt(0), s.PointAt(1));
        }

        /// <summary>Each segment moved distance to the right of its direction (a counter-clockwise arc grows), the corners
        /// trimmed or extended to meet; segments that shrink to nothing are left out.</summary>
        public static List<Segment> Offset(IList<Segment> segments, double distance)
        {
            var moved = new List<Segment>();
            foreach (Segment s in segments)
            {
                if (s is ArcSegment arc)
                {
                    double radius = arc.Radius + (arc.Sweep >= 0 ? distance : -distance);
                    if (radius > 1e-9) moved.Add(new ArcSegment(arc.Center, radius, arc.StartAngle, arc.Sweep));
                }
                else
                {
                    Vector3d d = s.PointAt(1) - s.PointAt(0);
                    if (d.Length == 0) continue;
                    var right = new Vector3d(d.Y, -d.X, 0) / d.Length * distance;
                    moved.Add(new LineSegment(s.PointAt(0) + right, s.PointAt(1) + right));
                }
            }
            for (int i = 0; i + 1 < moved.Count; i++)
            {
                Point3d end = moved[i].PointAt(1), start = moved[i + 1].PointAt(0);
                if (end.IsEqualTo(start)) continue;
                List<Point3d> meets = Segment.Intersections(moved[i], true, moved[i + 1], true);
                if (meets.Count == 0) continue;
                Point3d corner = meets.OrderBy(p => p.DistanceTo(end) + p.DistanceTo(start)).First();
                moved[i] = WithEnd(moved[i], corner);
                moved[i + 1] = WithStart(moved[i + 1], corner);
            }
            return moved;
        }

        private static Segment WithEnd(Segment s, Point3d end)
        {
            if (!(s is ArcSegment arc)) return new LineSegment(s.PointAt(0), end);
            double sweep = Math.Atan2(end.Y - arc.Center.Y, end.X - arc.Center.X) - arc.StartAngle;
            return new ArcSegment(arc.Center, arc.Radius, arc.StartAngle, Near(sweep, arc.Sweep));
        }

        private static Segment WithStart(Segment s, Point3d start)
        {
            if (!(s is ArcSegment arc)) return new LineSegment(start, s.PointAt(1));
            double startAngle = Math.Atan2(start.Y - arc.Center.Y, start.X - arc.Center.X);
            double endAngle = arc.StartAngle + arc.Sweep;
            return new ArcSegment(arc.Center, arc.Radius, startAngle, Near(endAngle - startAngle, arc.Sweep));
        }

        /// <summary>The angle equal to sweep modulo 2 pi that lies nearest the reference sweep.</summary>
        private static double Near(double sweep, double reference)
        {
            while (sweep - reference > Math.PI) sweep -= 2 * Math.PI;
            while (reference - sweep > Math.PI) sweep += 2 * Math.PI;
            return sweep;
        }

        /// <summary>The part of the chain from distance from to distance to (from &lt; to).</summary>
        public static List<Segment> Between(IList<Segment> segments, double from, double to)
        {
            var piece = new List<Segment>();
            double at = 0;
            foreach (Segment s in segments)
            {
                double length = s.Length, t0 = length == 0 ? 0 : (from - at) / length, t1 = length == 0 ? 0 : (to - at) / length;
                at += length;
                if (t1 <= 1e-12 || t0 >= 1 - 1e-12) continue;
                t0 = Math.Max(0, t0);
                t1 = Math.Min(1, t1);
                if (s is ArcSegment arc)
                    piece.Add(new ArcSegment(arc.Center, arc.Radius, arc.StartAngle + arc.Sweep * t0, arc.Sweep * (t1 - t0)));
                else
                    piece.Add(new LineSegment(s.PointAt(t0), s.PointAt(t1)));
            }
            return piece;
        }
    }
}
