// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Assembly (see stubs/Civil3D): a named assembly at its Location,
// drawn as its baseline point and its subassemblies' links (polylines in world coordinates, as in the drawing file:
// <Assembly name="..." location="x,y,z"><link points="x,y x,y ..."/></Assembly>); its extents cover all of them.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class Assembly : Entity
    {
        private List<Point3d[]> links = new List<Point3d[]>();

        public Point3d Location { get; set; }

        private IEnumerable<Point3d> AllPoints() => new[] { Location }.Concat(links.SelectMany(l => l));

        public override Extents3d GeometricExtents
        {
            get
            {
                var extents = new Extents3d(Location, Location);
                foreach (Point3d p in AllPoints()) extents.AddPoint(p);
                return extents;
            }
        }

        public override void TransformBy(Matrix3d transform)
        {
            Location = transform * Location;
            links = links.Select(l => l.Select(p => transform * p).ToArray()).ToList();
        }

        protected override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("point " + Location);
            foreach (Point3d[] link in links) wd.Geometry.Polyline(new Point3dCollection(link), Vector3d.ZAxis, System.IntPtr.Zero);
            return true;
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("location", Location);
            foreach (Point3d[] link in links)
                filer.Element.Add(new XElement("link", new XAttribute("points", string.Join(" ", link.Select(DrawingFiler.Format)))));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            Location = filer.ReadPoint3d("location");
            links = filer.Element.Elements("link")
                .Select(l => ((string)l.Attribute("points")).Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries).Select(DrawingFiler.ParsePoint).ToArray())
                .ToList();
        }
    }
}
