// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Pipe (see stubs/Civil3D): a straight pipe between its start and end
// points (centerline; Z the center elevation), with its outer size and wall, flow direction, the structures at its ends and
// its reference surface, from which the cover (ground less outer top) is measured where the pipe crosses the triangles. In
// the drawing file:
//   <Pipe name="P1" network="60" surface="4A" start="0,0,95" end="50,0,94" outerDiameter="2" wallThickness="0.1"
//         flow="StartToEnd" startStructure="61" endStructure="62" />   (plus Part's fields)
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class Pipe : Part
    {
        private Point3d start, end;
        private string startStructure = "", endStructure = "";

        public override Point3d StartPoint { get => start; set => start = value; }
        public override Point3d EndPoint { get => end; set => end = value; }
        public override Point3d Position => new Point3d((start.X + end.X) / 2, (start.Y + end.Y) / 2, (start.Z + end.Z) / 2);
        public double OuterDiameterOrWidth { get; set; }
        public double WallThickness { get; set; }
        public double InnerDiameterOrWidth => OuterDiameterOrWidth - 2 * WallThickness;
        public FlowDirectionType FlowDirection { get; set; } = FlowDirectionType.StartToEnd;
        public double Length2DCenterToCenter => new Point2d(start.X, start.Y).GetDistanceTo(new Point2d(end.X, end.Y));

        /// <summary>By slope: down from the higher end; otherwise as set.</summary>
        internal FlowDirectionType EffectiveFlow =>
            FlowDirection != FlowDirectionType.BySlope ? FlowDirection : start.Z >= end.Z ? FlowDirectionType.StartToEnd : FlowDirectionType.EndToStart;

        public ObjectId StartStructureId
        {
            get => Refs.Find(Database, startStructure);
            set => startStructure = value.IsNull ? "" : value.Handle.ToString();
        }

        public ObjectId EndStructureId
        {
            get => Refs.Find(Database, endStructure);
            set => endStructure = value.IsNull ? "" : value.Handle.ToString();
        }

        /// <summary>Orders pipes by the elevation of their middle.</summary>
        public int CompareTo(Pipe other) => Position.Z.CompareTo(other.Position.Z);

        /// <summary>Cover along the pipe: (plan point, distance from the start, ground less outer top) at both ends and where
        /// the pipe crosses the reference surface's triangle edges. Throws without a TIN reference surface.</summary>
        private List<Tuple<Point3d, double, double>> Covers()
        {
            var surface = RefSurfaceId.IsNull ? null : RefSurfaceId.GetObject(OpenMode.ForRead) as TinSurface;
            if (surface == null) throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "pipe " + Name + " has no reference surface");
            double length = Length2DCenterToCenter;
            return surface.Sample(new Point2d(start.X, start.Y), new Point2d(end.X, end.Y)).Select(s =>
            {
                Point3d p = start + (end - start) * s.Key;
                return Tuple.Create(p, s.Key * length, s.Value - (p.Z + OuterDiameterOrWidth / 2));
            }).ToList();
        }

        public double MinimumCover => Covers().Min(c => c.Item3);

        /// <summary>Whether the cover anywhere is under minCover; gives the places (Point3dCollection) with their covers and
        /// distances from the start (DoubleCollection).</summary>
        public bool IsMinCoverViolated(double minCover, ref object points, ref object covers, ref object distances)
        {
            var low = Covers().Where(c => c.Item3 < minCover).ToList();
            points = new Point3dCollection(low.Select(c => c.Item1).ToArray());
            var coverValues = new DoubleCollection();
            var distanceValues = new DoubleCollection();
            foreach (var c in low)
            {
                coverValues.Add(c.Item3);
                distanceValues.Add(c.Item2);
            }
            covers = coverValues;
            distances = distanceValues;
            return low.Count > 0;
        }

        protected override Curve PathCurve => new Line(start, end);

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("start", start);
            filer.Write("end", end);
            filer.Write("outerDiameter", OuterDiameterOrWidth);
            filer.Write("wallThickness", WallThickness);
            filer.Write("flow", FlowDirection.ToString());
            if (startStructure != "") filer.Write("startStructure", startStructure);
            if (endStructure != "") filer.Write("endStructure", endStructure);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            start = filer.ReadPoint3d("start");
            end = filer.ReadPoint3d("end");
            OuterDiameterOrWidth = filer.ReadDouble("outerDiameter");
            WallThickness = filer.ReadDouble("wallThickness");
            FlowDirection = filer.ReadEnum("flow", FlowDirectionType.StartToEnd);
            startStructure = filer.ReadString("startStructure", "");
            endStructure = filer.ReadString("endStructure", "");
        }

        public override void TransformBy(Matrix3d transform)
        {
            start = start.TransformBy(transform);
            end = end.TransformBy(transform);
        }
    }
}
