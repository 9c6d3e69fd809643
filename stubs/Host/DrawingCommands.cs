// The host's drawing commands that parts send (014's palette: CIRCLE, ARC, RECTANG, POLYGON, ELLIPSE, SPLINE, MLINE, OFFSET,
// INSERT), each plain:
//   CIRCLE   center, radius                       ARC      start point, second point, end point (through all three)
//   RECTANG  first corner, other corner           POLYGON  number of sides, center, [Inscribed/Circumscribed] <I>, radius
//   ELLIPSE  [Arc/Center]: axis endpoint, other endpoint (or center, axis endpoint), distance to other axis; with Arc
//            then start and end angle (degrees from the first axis endpoint's direction, counter-clockwise)
//   SPLINE   fit points until Enter                MLINE    vertices until Enter (scale 1, centred)
//   OFFSET   distance, then (object, side point) pairs until Enter: lines, arcs, circles and polylines without arcs
//   INSERT   block name, insertion point, rotation <0> (degrees)
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Host
{
    public static class DrawingCommands
    {
        private static Document Doc => Application.DocumentManager.MdiActiveDocument;
        private static Editor Ed => Doc.Editor;

        public static void Register()
        {
            Add("CIRCLE", Circle);
            Add("ARC", Arc);
            Add("RECTANG", Rectangle);
            Add("RECTANGLE", Rectangle);
            Add("POLYGON", Polygon);
            Add("ELLIPSE", Ellipse);
            Add("SPLINE", Spline);
            Add("MLINE", Mline);
            Add("OFFSET", Offset);
            Add("INSERT", Insert);
        }

        private static void Add(string name, CommandCallback command) => Utils.AddCommand("HOST", name, name, CommandFlags.Modal, command);

        private static bool Point(string message, out Point3d point)
        {
            PromptPointResult r = Ed.GetPoint(message);
            point = r.Value;
            return r.Status == PromptStatus.OK;
        }

        private static bool Number(string message, out double value)
        {
            PromptDoubleResult r = Ed.GetDouble(new PromptDoubleOptions(message) { AllowNegative = false, AllowZero = false });
            value = r.Value;
            return r.Status == PromptStatus.OK;
        }

        private static void Circle()
        {
            if (Point("Specify center point for circle:", out Point3d center) && Number("Specify radius of circle:", out double radius))
                Append(new Circle(center, Vector3d.ZAxis, radius));
        }

        private static void Arc()
        {
            if (!Point("Specify start point of arc:", out Point3d a) || !Point("Specify second point of arc:", out Point3d b) ||
                !Point("Specify end point of arc:", out Point3d c)) return;
            double d = 2 * (a.X * (b.Y - c.Y) + b.X * (c.Y - a.Y) + c.X * (a.Y - b.Y));
            if (Math.Abs(d) < 1e-12)
            {
                CommandLine.Write("\nThe three points are on one line.");
                return;
            }
            double a2 = a.X * a.X + a.Y * a.Y, b2 = b.X * b.X + b.Y * b.Y, c2 = c.X * c.X + c.Y * c.Y;
            var center = new Point3d((a2 * (b.Y - c.Y) + b2 * (c.Y - a.Y) + c2 * (a.Y - b.Y)) / d, (a2 * (c.X - b.X) + b2 * (a.X - c.X) + c2 * (b.X - a.X)) / d, a.Z);
            double Angle(Point3d p) => Math.Atan2(p.Y - center.Y, p.X - center.X);
            bool counterClockwise = d > 0;
            Append(counterClockwise ? new Arc(center, center.DistanceTo(a), Angle(a), Angle(c)) : new Arc(center, center.DistanceTo(a), Angle(c), Angle(a)));
        }

        private static void Rectangle()
        {
            if (Point("Specify first corner point:", out Point3d a) && Point("Specify other corner point:", out Point3d b))
                Append(Closed(new[] { a, new Point3d(b.X, a.Y, a.Z), b, new Point3d(a.X, b.Y, a.Z) }));
        }

        private static void Polygon()
        {
            PromptIntegerResult sides = Ed.GetInteger(new PromptIntegerOptions("Enter number of sides <4>:") { AllowNone = true, DefaultValue = 4, UseDefaultValue = true, LowerLimit = 3, UpperLimit = 1024 });
            if (sides.Status != PromptStatus.OK || !Point("Specify center of polygon:", out Point3d center)) return;
            var kind = new PromptKeywordOptions("Enter an option") { AllowNone = true };
            kind.Keywords.Add("Inscribed");
            kind.Keywords.Add("Circumscribed");
            kind.Keywords.Default = "Inscribed";
            PromptResult k = Ed.GetKeywords(kind);
            if (k.Status != PromptStatus.OK || !Number("Specify radius of circle:", out double radius)) return;
            int n = sides.Value;
            double r = k.StringResult == "Circumscribed" ? radius / Math.Cos(Math.PI / n) : radius;
            double start = k.StringResult == "Circumscribed" ? Math.PI / n - Math.PI / 2 : -Math.PI / 2;
            Append(Closed(Enumerable.Range(0, n).Select(i => center + new Vector3d(r * Math.Cos(start + 2 * Math.PI * i / n), r * Math.Sin(start + 2 * Math.PI * i / n), 0))));
        }

        private static void Ellipse()
        {
            var first = new PromptPointOptions("Specify axis endpoint of ellipse");
            first.Keywords.Add("Arc");
            first.Keywords.Add("Center");
            PromptPointResult r = Ed.GetPoint(first);
            bool arc = r.Status == PromptStatus.Keyword && r.StringResult == "Arc";
            if (arc)
            {
                first.Keywords.Clear();
                first.Keywords.Add("Center");
                r = Ed.GetPoint(first);
            }
            Point3d center, axisEnd;
            if (r.Status == PromptStatus.Keyword && r.StringResult == "Center")
            {
                if (!Point("Specify center of ellipse:", out center) || !Point("Specify endpoint of axis:", out axisEnd)) return;
            }
            else
            {
                if (r.Status != PromptStatus.OK || !Point("Specify other endpoint of axis:", out Point3d other)) return;
                center = new Point3d((r.Value.X + other.X) / 2, (r.Value.Y + other.Y) / 2, r.Value.Z);
                axisEnd = r.Value;
            }
            if (!Number("Specify distance to other axis:", out double other2)) return;
            Vector3d axis = axisEnd - center;
            double ratio = other2 / axis.Length;
            if (ratio > 1)
            {
                axis = new Vector3d(-axis.Y, axis.X, 0).GetNormal() * other2;
                ratio = 1 / ratio;
            }
            double start = 0, end = 2 * Math.PI;
            if (arc)
            {
                double offset = Math.Atan2((axisEnd - center).Y, (axisEnd - center).X) - Math.Atan2(axis.Y, axis.X);
                PromptDoubleResult a = Ed.GetDouble("Specify start angle:");
                if (a.Status != PromptStatus.OK) return;
                PromptDoubleResult b = Ed.GetDouble("Specify end angle:");
                if (b.Status != PromptStatus.OK) return;
                start = a.Value * Math.PI / 180 + offset;
                end = b.Value * Math.PI / 180 + offset;
            }
            Append(new Ellipse(center, Vector3d.ZAxis, axis, ratio, start, end));
        }

        /// <summary>Points until Enter (at least two).</summary>
        private static List<Point3d> Points(string first, string next)
        {
            var points = new List<Point3d>();
            if (!Point(first, out Point3d p)) return points;
            points.Add(p);
            while (true)
            {
                PromptPointResult r = Ed.GetPoint(new PromptPointOptions(next) { AllowNone = true });
                if (r.Status != PromptStatus.OK) return r.Status == PromptStatus.Cancel ? new List<Point3d>() : points;
                points.Add(r.Value);
            }
        }

        private static void Spline()
        {
            List<Point3d> points = Points("Specify first point:", "Enter next point:");
            if (points.Count > 1) Append(new Spline(new Point3dCollection(points.ToArray()), 4, 0));
        }

        private static void Mline()
        {
            List<Point3d> points = Points("Specify start point:", "Specify next point:");
            if (points.Count < 2) return;
            var mline = new Mline();
            foreach (Point3d p in points) mline.AppendSegment(p);
            Append(mline);
        }

        private static void Offset()
        {
            if (!Number("Specify offset distance:", out double distance)) return;
            while (true)
            {
                PromptEntityResult picked = Ed.GetEntity(new PromptEntityOptions("Select object to offset or <exit>:") { AllowNone = true });
                if (picked.Status != PromptStatus.OK || !Point("Specify point on side to offset:", out Point3d side)) return;
                using (Transaction tr = Doc.TransactionManager.StartTransaction())
                {
                    Entity copy = OffsetCopy((Entity)tr.GetObject(picked.ObjectId, OpenMode.ForRead), distance, side);
                    tr.Commit();
                    if (copy == null) CommandLine.Write("\nCannot offset that object.");
                    else Append(copy);
                }
            }
        }

        /// <summary>A copy of the curve moved distance toward the side point (null for what the stand-in can't offset).</summary>
        private static Entity OffsetCopy(Entity source, double distance, Point3d side)
        {
            Entity copy;
            switch (source)
            {
                case Circle c:
                    double r = c.Center.DistanceTo(side) > c.Radius ? c.Radius + distance : c.Radius - distance;
                    copy = r <= 0 ? null : new Circle(c.Center, Vector3d.ZAxis, r);
                    break;
                case Arc a:
                    double ra = a.Center.DistanceTo(side) > a.Radius ? a.Radius + distance : a.Radius - distance;
                    copy = ra <= 0 ? null : new Arc(a.Center, ra, a.StartAngle, a.EndAngle);
                    break;
                case Line l:
                    Vector3d shift = Normal(l.StartPoint, l.EndPoint, side) * distance;
                    copy = new Line(l.StartPoint + shift, l.EndPoint + shift);
                    break;
                case Polyline p when Enumerable.Range(0, p.NumberOfVertices).All(i => p.GetBulgeAt(i) == 0):
                    copy = OffsetPolyline(p, distance, side);
                    break;
                default:
                    return null;
            }
            if (copy != null) copy.Layer = source.Layer;
            return copy;
        }

        private static Polyline OffsetPolyline(Polyline p, double distance, Point3d side)
        {
            List<Point3d> points = Enumerable.Range(0, p.NumberOfVertices).Select(p.GetPoint3dAt).ToList();
            int count = p.Closed ? points.Count : points.Count - 1;
            Point3d foot = p.GetClosestPointTo(side, false);
            int nearest = Enumerable.Range(0, count).OrderBy(i => new Line(points[i], points[(i + 1) % points.Count]).GetClosestPointTo(foot, false).DistanceTo(foot)).First();
            Vector3d toSide = Normal(points[nearest], points[(nearest + 1) % points.Count], side);
            Vector3d leftOfNearest = Left(points[nearest], points[(nearest + 1) % points.Count]);
            double sign = toSide.DotProduct(leftOfNearest) > 0 ? 1 : -1;
            var lines = Enumerable.Range(0, count).Select(i =>
            {
                Point3d a = points[i], b = points[(i + 1) % points.Count];
                Vector3d shift = Left(a, b) * (sign * distance);
                return new[] { a + shift, b + shift };
            }).ToList();
            var result = new List<Point3d>();
            for (int i = 0; i < lines.Count; i++)
            {
                if (!p.Closed && i == 0) { result.Add(lines[0][0]); continue; }
                Point3d[] before = lines[(i - 1 + lines.Count) % lines.Count], after = lines[i];
                result.Add(Meet(before[0], before[1], after[0], after[1]) ?? after[0]);
            }
            if (!p.Closed) result.Add(lines[lines.Count - 1][1]);
            Polyline offset = Closed(result);
            offset.Closed = p.Closed;
            offset.Elevation = p.Elevation;
            return offset;
        }

        private static Vector3d Left(Point3d a, Point3d b)
        {
            Vector3d d = (b - a).GetNormal();
            return new Vector3d(-d.Y, d.X, 0);
        }

        /// <summary>The unit normal of the line ab that points toward the side point.</summary>
        private static Vector3d Normal(Point3d a, Point3d b, Point3d side)
        {
            Vector3d left = Left(a, b);
            return (side - a).DotProduct(left) >= 0 ? left : -left;
        }

        private static Point3d? Meet(Point3d a, Point3d b, Point3d c, Point3d d)
        {
            double den = (b.X - a.X) * (d.Y - c.Y) - (b.Y - a.Y) * (d.X - c.X);
            if (Math.Abs(den) < 1e-12) return null;
            double t = ((c.X - a.X) * (d.Y - c.Y) - (c.Y - a.Y) * (d.X - c.X)) / den;
            return a + (b - a) * t;
        }

        private static void Insert()
        {
            PromptResult name = Ed.GetString("Enter block name:");
            if (name.Status != PromptStatus.OK || name.StringResult == "") return;
            ObjectId block;
            using (Transaction tr = Doc.TransactionManager.StartTransaction())
            {
                var blocks = (BlockTable)tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead);
                block = blocks.Has(name.StringResult) ? blocks[name.StringResult] : ObjectId.Null;
                tr.Commit();
            }
            if (block.IsNull)
            {
                CommandLine.Write("\nBlock \"" + name.StringResult + "\" not found.");
                return;
            }
            if (!Point("Specify insertion point:", out Point3d at)) return;
            PromptDoubleResult rotation = Ed.GetDouble(new PromptDoubleOptions("Specify rotation angle <0>:") { AllowNone = true, UseDefaultValue = true });
            if (rotation.Status != PromptStatus.OK) return;
            Append(new BlockReference(at, block) { Rotation = rotation.Value * Math.PI / 180 });
        }

        private static void Append(Entity entity) => BuiltInCommands.Append(entity);

        private static Polyline Closed(IEnumerable<Point3d> points)
        {
            var pline = new Polyline { Closed = true };
            foreach (Point3d p in points) pline.AddVertexAt(pline.NumberOfVertices, new Point2d(p.X, p.Y), 0, 0, 0);
            pline.Elevation = points.First().Z;
            return pline;
        }
    }
}
