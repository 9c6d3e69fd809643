// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Alignment (see stubs/Civil3D): a named horizontal alignment made
// of tangents through its points, stationed from StartingStation (<Alignment name="CL" points="x,y x,y ..."
// startStation="0"/>). Offsets are positive to the right of the direction of travel, negative to the left.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class Alignment : Entity
    {
        private List<Point3d> points = new List<Point3d>();

        public string Name { get; set; } = "";
        public double StartingStation { get; set; }
        public double Length => Tangents().Sum(t => t.Length);
        public double EndingStation => StartingStation + Length;

        private IEnumerable<Line> Tangents()
        {
            for (int i = 0; i + 1 < points.Count; i++) yield return new Line(points[i], points[i + 1]);
        }

        /// <summary>Station and offset of the point (x, y): its foot on the nearest tangent.</summary>
        public void StationOffset(double easting, double northing, ref double station, ref double offset)
        {
            var p = new Point3d(easting, northing, 0);
            double best = double.MaxValue, along = 0;
            foreach (Line tangent in Tangents())
            {
                Point3d foot = tangent.GetClosestPointTo(p, false);
                double distance = foot.DistanceTo(p);
                if (distance < best - 1e-9)
                {
                    best = distance;
                    Vector3d direction = tangent.Delta.GetNormal();
                    Vector3d toPoint = p - foot;
                    station = StartingStation + along + tangent.StartPoint.DistanceTo(foot);
                    offset = direction.X * toPoint.Y - direction.Y * toPoint.X > 0 ? -distance : distance;
                }
                along += tangent.Length;
            }
            if (best == double.MaxValue) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "the alignment has no tangents");
        }

        /// <summary>The point at the station and offset (right positive).</summary>
        public void PointLocation(double station, double offset, ref double easting, ref double northing)
        {
            double along = station - StartingStation;
            foreach (Line tangent in Tangents())
            {
                if (along <= tangent.Length + 1e-9 || tangent.EndPoint == points[points.Count - 1])
                {
                    Vector3d direction = tangent.Delta.GetNormal();
                    Point3d p = tangent.StartPoint + direction * along + new Vector3d(direction.Y, -direction.X, 0) * offset;
                    easting = p.X;
                    northing = p.Y;
                    return;
                }
                along -= tangent.Length;
            }
            throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "the alignment has no tangents");
        }

        public override Extents3d GeometricExtents
        {
            get
            {
                if (points.Count == 0) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "the alignment has no points");
                var extents = new Extents3d(points[0], points[0]);
                foreach (Point3d p in points) extents.AddPoint(p);
                return extents;
            }
        }

        protected override bool SubWorldDraw(WorldDraw wd) =>
            wd.Geometry.Polyline(new Point3dCollection(points.ToArray()), Vector3d.ZAxis, IntPtr.Zero);

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("points", string.Join(" ", points.Select(DrawingFiler.Format)));
            filer.Write("startStation", StartingStation);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            points = filer.ReadString("points", "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(DrawingFiler.ParsePoint).ToList();
            StartingStation = filer.ReadDouble("startStation");
        }
    }
}
