// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Hatch (see stubs/AutoCAD): a filled region whose loops are copied
// from closed boundary curves (polylines, circles); its Area is the sum of the loops' areas (islands are not subtracted).
// In the drawing file: <Hatch pattern="SOLID"><loop type="Outermost"><vertex at="x,y" bulge="b"/>...</loop></Hatch>.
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
        private List<KeyValuePair<HatchLoopTypes, Polyline>> loops = new List<KeyValuePair<HatchLoopTypes, Polyline>>();

        public string PatternName { get; private set; } = "SOLID";
        public HatchPatternType PatternType { get; private set; } = HatchPatternType.PreDefined;
        public int NumberOfLoops => loops.Count;
        public double Area => loops.Sum(l => l.Value.Area);

        public void SetHatchPattern(HatchPatternType patternType, string patternName)
        {
            PatternType = patternType;
            PatternName = patternName;
        }

        /// <summary>Adds one loop for each closed curve (a polyline, or a circle as two half circles).</summary>
        public void AppendLoop(HatchLoopTypes loopType, ObjectIdCollection dbObjectIds)
        {
            foreach (ObjectId id in dbObjectIds)
            {
                var outline = new Polyline { Closed = true };
                switch (id.Target)
                {
                    case Polyline p when p.Closed:
                        for (int i = 0; i < p.NumberOfVertices; i++) outline.AddVertexAt(i, p.GetPoint2dAt(i), p.GetBulgeAt(i), 0, 0);
                        outline.Elevation = p.Elevation;
                        break;
                    case Circle c:
                        outline.AddVertexAt(0, new Point2d(c.Center.X - c.Radius, c.Center.Y), 1, 0, 0);
                        outline.AddVertexAt(1, new Point2d(c.Center.X + c.Radius, c.Center.Y), 1, 0, 0);
                        outline.Elevation = c.Center.Z;
                        break;
                    default:
                        throw new Runtime.Exception(ErrorStatus.InvalidInput, "a hatch loop needs a closed polyline or a circle");
                }
                loops.Add(new KeyValuePair<HatchLoopTypes, Polyline>(loopType, outline));
            }
        }

        public void EvaluateHatch(bool underEstimateNumLines) { }

        internal override IList<Segment> Segments() => loops.SelectMany(l => l.Value.Segments()).ToList();

        public override void TransformBy(Matrix3d transform)
        {
            foreach (KeyValuePair<HatchLoopTypes, Polyline> loop in loops) loop.Value.TransformBy(transform);
        }

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("hatch " + PatternName + " area " + DrawingFiler.Format(Area));
            foreach (KeyValuePair<HatchLoopTypes, Polyline> loop in loops) loop.Value.SubWorldDraw(wd);
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("pattern", PatternName);
            if (PatternType != HatchPatternType.PreDefined) filer.Write("patternType", PatternType.ToString());
            foreach (KeyValuePair<HatchLoopTypes, Polyline> loop in loops)
            {
                var element = new XElement("loop", new XAttribute("type", loop.Key));
                var outline = new XElement("outline");
                loop.Value.WriteTo(new DrawingFiler(outline));
                element.Add(outline.Elements("vertex"));
                filer.Element.Add(element);
            }
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            PatternName = filer.ReadString("pattern", "SOLID");
            PatternType = filer.ReadEnum("patternType", HatchPatternType.PreDefined);
            loops = filer.Element.Elements("loop").Select(e =>
            {
                var outline = new Polyline();
                outline.ReadFrom(new DrawingFiler(new XElement("outline", new XAttribute("closed", "true"), new XAttribute("layer", "0"), e.Elements("vertex"))));
                return new KeyValuePair<HatchLoopTypes, Polyline>((HatchLoopTypes)Enum.Parse(typeof(HatchLoopTypes), (string)e.Attribute("type")), outline);
            }).ToList();
        }
    }
}
