// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Alignment (see stubs/Civil3D): a named horizontal alignment laid
// out along lines and arcs (<Alignment name="..." startStation="0"><vertex at="x,y" bulge="b"/>...</Alignment>); stations
// run from StartingStation along it, offsets are positive to its right.
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class Alignment : Entity
    {
        private Polyline path = new Polyline();

        public string Name { get; set; } = "";
        public double StartingStation { get; set; }
        public double EndingStation => StartingStation + path.Length;

        public override Curve BaseCurve => (Curve)path.Clone();

        protected override Curve StandInPath => path;

        /// <summary>The station and offset of the point nearest (x, y) on the alignment.</summary>
        public void StationOffset(double easting, double northing, ref double station, ref double offset)
        {
            var point = new Point3d(easting, northing, path.Elevation);
            Point3d onPath = path.GetClosestPointTo(point, false);
            Vector3d along = path.GetFirstDerivative(onPath), toPoint = point - onPath;
            station = StartingStation + path.GetDistAtPoint(onPath);
            offset = toPoint.Length * (along.X * toPoint.Y - along.Y * toPoint.X > 0 ? -1 : 1);
        }

        public override void TransformBy(Matrix3d transform) => path.TransformBy(transform);

        protected override bool SubWorldDraw(WorldDraw wd) => path.WorldDraw(wd);

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            if (StartingStation != 0) filer.Write("startStation", StartingStation);
            for (int i = 0; i < path.NumberOfVertices; i++)
            {
                var f = new DrawingFiler(new XElement("vertex"));
                f.Write("at", path.GetPoint2dAt(i));
                if (path.GetBulgeAt(i) != 0) f.Write("bulge", path.GetBulgeAt(i));
                filer.Element.Add(f.Element);
            }
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            StartingStation = filer.ReadDouble("startStation");
            path = new Polyline();
            foreach (DrawingFiler f in filer.Element.Elements("vertex").Select(e => new DrawingFiler(e)))
                path.AddVertexAt(path.NumberOfVertices, f.ReadPoint2d("at"), f.ReadDouble("bulge"), 0, 0);
        }
    }
}
