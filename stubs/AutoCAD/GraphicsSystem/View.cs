// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsSystem.View (see stubs/AutoCAD): a view of a device. There is no
// renderer here: a snapshot is a picture of the asked size in the device's background colour.
using System;
using System.Drawing;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.GraphicsSystem
{
    public class View : IDisposable
    {
        internal Device Device { get; set; }

        public void SetView(Point3d position, Point3d target, Vector3d upVector, double fieldWidth, double fieldHeight) { }

        public bool Add(BlockTableRecord record, Model model) => true;

        public void ZoomExtents(Point3d minPoint, Point3d maxPoint) { }

        public Bitmap GetSnapshot(Rectangle rectangle)
        {
            var bitmap = new Bitmap(Math.Max(1, rectangle.Width), Math.Max(1, rectangle.Height));
            using (Graphics g = Graphics.FromImage(bitmap)) g.Clear(Device?.BackgroundColor ?? Color.Black);
            return bitmap;
        }

        public void Dispose() { }
    }
}
