// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SampleLine (see stubs/Civil3D): a named line across the group's
// alignment through its vertices, at the station of its middle. In the drawing file:
// <SampleLine name="..." group="hex" style="hex" station="s"><vertex at="x,y"/>...</SampleLine>.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class SampleLine : Entity
    {
        private string group = "", style = "";
        private List<Point2d> vertices = new List<Point2d>();

        public string Name { get; set; } = "";
        public double Station { get; private set; }
        public ObjectId GroupId => Refs.Find(Database, group);

        public ObjectId StyleId
        {
            get => Refs.Find(Database, style);
            set => style = value.IsNull ? "" : value.Handle.ToString();
        }

        /// <summary>A new sample line in the group through the vertices; eInvalidInput with fewer than two.</summary>
        public static ObjectId Create(string name, ObjectId groupId, Point2dCollection vertices)
        {
            if (vertices.Count < 2) throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "a sample line needs two vertices");
            var owner = (SampleLineGroup)groupId.GetObject(OpenMode.ForRead);
            var line = new SampleLine { Name = name, group = groupId.Handle.ToString(), vertices = vertices.Cast<Point2d>().ToList() };
            Point2d first = line.vertices[0], last = line.vertices[line.vertices.Count - 1];
            double station = 0, offset = 0;
            ((Alignment)owner.AlignmentId.GetObject(OpenMode.ForRead)).StationOffset((first.X + last.X) / 2, (first.Y + last.Y) / 2, ref station, ref offset);
            line.Station = station;
            var table = (BlockTable)groupId.Database.BlockTableId.GetObject(OpenMode.ForRead);
            ((BlockTableRecord)table[BlockTableRecord.ModelSpace].GetObject(OpenMode.ForWrite)).AppendEntity(line);
            return line.ObjectId;
        }

        protected override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Polyline(new Point3dCollection(vertices.Select(v => new Point3d(v.X, v.Y, 0)).ToArray()), Vector3d.ZAxis, System.IntPtr.Zero);
            return true;
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("group", group);
            filer.Write("style", style);
            filer.Write("station", Station);
            foreach (Point2d v in vertices) filer.Element.Add(new XElement("vertex", new XAttribute("at", DrawingFiler.Format(v.X) + "," + DrawingFiler.Format(v.Y))));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            group = filer.ReadString("group", "");
            style = filer.ReadString("style", "");
            Station = filer.ReadDouble("station");
            vertices = filer.Element.Elements("vertex").Select(v => DrawingFiler.ParsePoint((string)v.Attribute("at"))).Select(p => new Point2d(p.X, p.Y)).ToList();
        }
    }
}
