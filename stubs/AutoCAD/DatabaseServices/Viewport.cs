// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Viewport (see stubs/AutoCAD): a window on paper space (centre,
// width, height) that shows model space around ViewCenter, ViewHeight tall; it draws as one "viewport" primitive.
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Viewport : Entity
    {
        public Point3d CenterPoint { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        public Point2d ViewCenter { get; set; }
        public Point3d ViewTarget { get; set; }
        public double ViewHeight { get; set; } = 1;
        public bool On { get; set; }

        internal override IEnumerable<Point3d> ExtentPoints() => new[]
        {
            new Point3d(CenterPoint.X - Width / 2, CenterPoint.Y - Height / 2, 0), new Point3d(CenterPoint.X + Width / 2, CenterPoint.Y + Height / 2, 0)
        };

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("viewport at " + CenterPoint + " " + Point3d.Format(Width) + "x" + Point3d.Format(Height) + (On ? " on" : " off") +
                " view center " + DrawingFiler.Format(ViewCenter.X) + "," + DrawingFiler.Format(ViewCenter.Y) + " height " + Point3d.Format(ViewHeight));
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("center", CenterPoint);
            filer.Write("width", Width);
            filer.Write("height", Height);
            filer.Write("viewCenter", ViewCenter);
            filer.Write("viewTarget", ViewTarget);
            filer.Write("viewHeight", ViewHeight);
            filer.Write("on", On);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            CenterPoint = filer.ReadPoint3d("center");
            Width = filer.ReadDouble("width");
            Height = filer.ReadDouble("height");
            ViewCenter = filer.ReadPoint2d("viewCenter");
            ViewTarget = filer.ReadPoint3d("viewTarget");
            ViewHeight = filer.ReadDouble("viewHeight", 1);
            On = filer.ReadBool("on");
        }
    }
}
