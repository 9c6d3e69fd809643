// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Region (see stubs/AutoCAD): a flat area bounded by one closed
// loop, kept as a closed outline of straight and circular pieces (in the drawing file: <Region><vertex at="x,y" bulge="b"/>...).
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Region : Entity
    {
        private Polyline outline = new Polyline { Closed = true };

        protected override Curve PathCurve => outline;

        public double Area => Math.Abs(Segment.Area(outline.Segments()));

        /// <summary>
        /// One region for each closed loop that the curves make when joined end to end (either way round);
        /// curves left over that close no loop make none.
        /// </summary>
        public static DBObjectCollection CreateFromCurves(DBObjectCollection curveSegments)
        {
            var regions = new DBObjectCollection();
            var free = curveSegments.OfType<Curve>().Select(c => c.Segments().ToList()).ToList();
            while (free.Count > 0)
            {
                List<Segment> chain = free[0];
                free.RemoveAt(0);
                var used = new List<List<Segment>>();
                Point3d start = chain[0].PointAt(0), end = chain[chain.Count - 1].PointAt(1);
                var loop = new List<Segment>(chain);
                bool grown = true;
                while (!end.IsEqualTo(start) && grown)
                {
                    grown = false;
                    foreach (List<Segment> next in free.Except(used))
                    {
                        List<Segment> piece = next[0].PointAt(0).IsEqualTo(end) ? next
                            : next[next.Count - 1].PointAt(1).IsEqualTo(end) ? Reversed(next) : null;
                        if (piece == null) continue;
                        loop.AddRange(piece);
                        used.Add(next);
                        end = piece[piece.Count - 1].PointAt(1);
                        grown = true;
                        break;
                    }
                }
                if (!end.IsEqualTo(start)) continue;
                free.RemoveAll(used.Contains);
                var region = new Region();
                for (int i = 0; i < loop.Count; i++)
                {
                    Point3d p = loop[i].PointAt(0);
                    double bulge = loop[i] is ArcSegment a ? Math.Tan(a.Sweep / 4) : 0;
                    region.outline.AddVertexAt(i, new Point2d(p.X, p.Y), bulge, 0, 0);
                }
                region.outline.Elevation = start.Z;
                regions.Add(region);
            }
            return regions;
        }

        private static List<Segment> Reversed(List<Segment> pieces) =>
            pieces.AsEnumerable().Reverse().Select(s => s is ArcSegment a
                ? (Segment)new ArcSegment(a.Center, a.Radius, a.StartAngle + a.Sweep, -a.Sweep)
                : new LineSegment(s.PointAt(1), s.PointAt(0))).ToList();

        public override void TransformBy(Matrix3d transform) => outline.TransformBy(transform);

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            foreach (Segment s in outline.Segments()) s.Draw(wd.Geometry);
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            outline.WriteTo(filer);
            base.WriteTo(filer);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            outline.ReadFrom(filer);
            base.ReadFrom(filer);
        }
    }
}
