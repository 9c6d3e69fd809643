// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Hatch (see stubs/AutoCAD): a pattern name and boundary loops, each
// loop kept as the straight and circular pieces of the curves it was made from (in the drawing file:
// <loop type="Default"><vertex at="x,y" bulge="b"/>...</loop>). A loop that lies inside another is a hole in the Area.
// The pattern's lines are not generated.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Hatch : Entity
    {
        private sealed class Loop
        {
            public HatchLoopTypes Type;
            public List<KeyValuePair<Point2d, double>> Vertices = new List<KeyValuePair<Point2d, double>>(); // point, bulge to the next
        }

        private List<Loop> loops = new List<Loop>();

        public HatchPatternType PatternType { get; private set; } = HatchPatternType.PreDefined;
        public string PatternName { get; private set; } = "SOLID";
        public double PatternScale { get; set; } = 1;
        public double PatternAngle { get; set; }
        public bool Associative { get; set; }
        public double Elevation { get; set; }
        public int NumberOfLoops => loops.Count;

        public void SetHatchPattern(HatchPatternType patType, string patName)
        {
            PatternType = patType;
            PatternName = patName;
        }

        /// <summary>A loop from boundary curves (joined end to end, in the order given).</summary>
        public void AppendLoop(HatchLoopTypes loopType, ObjectIdCollection dbObjIds)
        {
            var loop = new Loop { Type = loopType };
            foreach (ObjectId id in dbObjIds)
            {
                if (!(id.Target is Curve curve)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "a hatch boundary must be curves");
                foreach (Segment s in curve.Segments())
                {
                    Elevation = s.PointAt(0).Z;
                    if (s is ArcSegment arc && Math.Abs(arc.Sweep) > Math.PI)
                    {
                        // a bulge can't hold more than a half turn: split
                        loop.Vertices.Add(Vertex(arc.PointAt(0), Math.Tan(arc.Sweep / 8)));
                        loop.Vertices.Add(Vertex(arc.PointAt(0.5), Math.Tan(arc.Sweep / 8)));
                    }
                    else loop.Vertices.Add(Vertex(s.PointAt(0), s is ArcSegment a ? Math.Tan(a.Sweep / 4) : 0));
                }
            }
            loops.Add(loop);
        }

        private static KeyValuePair<Point2d, double> Vertex(Point3d p, double bulge) => new KeyValuePair<Point2d, double>(new Point2d(p.X, p.Y), bulge);

        public void EvaluateHatch(bool underEstimateNumLines) { }

        private List<Segment> Segments(Loop loop) =>
            Enumerable.Range(0, loop.Vertices.Count).Select(i =>
            {
                Point2d a = loop.Vertices[i].Key, b = loop.Vertices[(i + 1) % loop.Vertices.Count].Key;
                return Segment.FromBulge(new Point3d(a.X, a.Y, Elevation), new Point3d(b.X, b.Y, Elevation), loop.Vertices[i].Value);
            }).ToList();

        /// <summary>Sum of the loops' areas, a loop inside an odd number of others counting as a hole.</summary>
        public double Area =>
            loops.Sum(loop =>
            {
                Point2d probe = loop.Vertices[0].Key;
                int around = loops.Count(other => other != loop && Inside(probe, other));
                return (around % 2 == 0 ? 1 : -1) * Math.Abs(Segment.Area(Segments(loop)));
            });

        private static bool Inside(Point2d p, Loop loop)
        {
            bool inside = false;
            for (int i = 0, j = loop.Vertices.Count - 1; i < loop.Vertices.Count; j = i++)
            {
                Point2d a = loop.Vertices[i].Key, b = loop.Vertices[j].Key;
                if ((a.Y > p.Y) != (b.Y > p.Y) && p.X < (b.X - a.X) * (p.Y - a.Y) / (b.Y - a.Y) + a.X) inside = !inside;
            }
            return inside;
        }

        internal override IList<Segment> Segments() => loops.SelectMany(Segments).ToList();

        public override void TransformBy(Matrix3d transform)
        {
            foreach (Loop loop in loops)
                loop.Vertices = loop.Vertices.Select(v =>
                {
                    Point3d p = transform * new Point3d(v.Key.X, v.Key.Y, Elevation);
                    return Vertex(p, v.Value);
                }).ToList();
            Elevation = (transform * new Point3d(0, 0, Elevation)).Z;
        }

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            foreach (Loop loop in loops)
                wd.Geometry.Record("hatch " + PatternName + " loop " + string.Join(" ", Segments(loop).Select(s => s.PointAt(0).ToString())));
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("pattern", PatternName);
            if (PatternType != HatchPatternType.PreDefined) filer.Write("patternType", PatternType.ToString());
            if (PatternScale != 1) filer.Write("patternScale", PatternScale);
            if (PatternAngle != 0) filer.Write("patternAngle", PatternAngle);
            if (Associative) filer.Write("associative", true);
            if (Elevation != 0) filer.Write("elevation", Elevation);
            foreach (Loop loop in loops)
            {
                var e = new XElement("loop", new XAttribute("type", loop.Type.ToString()));
                foreach (KeyValuePair<Point2d, double> v in loop.Vertices)
                {
                    var f = new DrawingFiler(new XElement("vertex"));
                    f.Write("at", v.Key);
                    if (v.Value != 0) f.Write("bulge", v.Value);
                    e.Add(f.Element);
                }
                filer.Element.Add(e);
            }
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            PatternName = filer.ReadString("pattern", "SOLID");
            PatternType = filer.ReadEnum("patternType", HatchPatternType.PreDefined);
            PatternScale = filer.ReadDouble("patternScale", 1);
            PatternAngle = filer.ReadDouble("patternAngle");
            Associative = filer.ReadBool("associative");
            Elevation = filer.ReadDouble("elevation");
            loops = filer.Element.Elements("loop").Select(e => new Loop
            {
                Type = (HatchLoopTypes)Enum.Parse(typeof(HatchLoopTypes), (string)e.Attribute("type") ?? "Default"),
                Vertices = e.Elements("vertex").Select(v => new DrawingFiler(v)).Select(f => Vertex(new Point3d(f.ReadPoint2d("at").X, f.ReadPoint2d("at").Y, 0), f.ReadDouble("bulge"))).ToList()
            }).ToList();
        }
    }
}
