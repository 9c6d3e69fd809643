// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Polyline3d (see stubs/AutoCAD): straight segments through 3D
// points, kept in the drawing as <vertex at="x,y,z"/>; enumerating gives the ids of its PolylineVertex3d objects (made
// resident then; a polyline outside a database gives null ids).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Polyline3d : Curve, IEnumerable
    {
        private List<Point3d> points = new List<Point3d>();
        private List<PolylineVertex3d> vertexObjects;

        public Polyline3d() { }

        public Polyline3d(Poly3dType type, Point3dCollection vertices, bool closed)
        {
            points = vertices.ToList();
            Closed = closed;
        }

        public new bool Closed { get; set; }
        public double Length => Segments().Sum(s => s.Length);

        internal override IList<Segment> Segments() => Chain.Of(points, new double[0], Closed);

        public IEnumerator GetEnumerator()
        {
            if (vertexObjects == null || vertexObjects.Count != points.Count || vertexObjects.Where((v, i) => v.Position != points[i]).Any())
            {
                vertexObjects = points.Select(p => new PolylineVertex3d(p)).ToList();
                if (Database != null) foreach (PolylineVertex3d v in vertexObjects) Database.AddObject(v, this);
            }
            return vertexObjects.Select(v => v.ObjectId).ToList().GetEnumerator();
        }

        public override void TransformBy(Matrix3d transform) => points = points.Select(p => transform * p).ToList();

        protected internal override bool SubWorldDraw(WorldDraw wd) => Chain.Draw(wd, Segments());

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (Closed) filer.Write("closed", true);
            foreach (Point3d p in points)
            {
                var f = new DrawingFiler(new XElement("vertex"));
                f.Write("at", p);
                filer.Element.Add(f.Element);
            }
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Closed = filer.ReadBool("closed");
            points = filer.Element.Elements("vertex").Select(e => new DrawingFiler(e).ReadPoint3d("at")).ToList();
        }
    }
}
