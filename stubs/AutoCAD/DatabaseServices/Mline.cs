// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Mline (see stubs/AutoCAD): a multiline through its vertices with
// the two elements of the STANDARD style, Scale apart and centred on the vertices (justification Zero).
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Mline : Entity
    {
        private List<Point3d> vertices = new List<Point3d>();

        public double Scale { get; set; } = 1;
        public int NumberOfVertices => vertices.Count;

        public void AppendSegment(Point3d newVertex) => vertices.Add(newVertex);

        public Point3d VertexAt(int index) => vertices[index];

        /// <summary>One element: the vertices moved sideways by offset (left positive), mitred at the corners.</summary>
        private List<Point3d> Element(double offset)
        {
            var points = new List<Point3d>();
            for (int i = 0; i < vertices.Count; i++)
            {
                Vector3d before = i > 0 ? (vertices[i] - vertices[i - 1]).GetNormal() : (vertices[1] - vertices[0]).GetNormal();
                Vector3d after = i + 1 < vertices.Count ? (vertices[i + 1] - vertices[i]).GetNormal() : before;
                Vector3d miter = new Vector3d(-(before.Y + after.Y), before.X + after.X, 0);
                miter = miter.Length < 1e-12 ? new Vector3d(-before.Y, before.X, 0) : miter.GetNormal();
                double cos = miter.DotProduct(new Vector3d(-before.Y, before.X, 0));
                points.Add(vertices[i] + miter * (offset / cos));
            }
            return points;
        }

        private IEnumerable<List<Point3d>> Elements() =>
            vertices.Count < 2 ? Enumerable.Empty<List<Point3d>>() : new[] { Element(Scale / 2), Element(-Scale / 2) };

        internal override IEnumerable<Point3d> ExtentPoints() => Elements().SelectMany(e => e);

        public override void TransformBy(Matrix3d transform) => vertices = vertices.Select(p => transform * p).ToList();

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            foreach (List<Point3d> element in Elements()) wd.Geometry.Polyline(new Point3dCollection(element.ToArray()), Vector3d.ZAxis, System.IntPtr.Zero);
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (Scale != 1) filer.Write("scale", Scale);
            filer.Write("vertices", string.Join(" ", vertices.Select(DrawingFiler.Format)));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Scale = filer.ReadDouble("scale", 1);
            vertices = filer.ReadString("vertices", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries).Select(DrawingFiler.ParsePoint).ToList();
        }
    }
}
