// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Vertex2d (see stubs/AutoCAD): Position holds X and Y (the
// polyline's Elevation is its Z), Bulge the arc to the next vertex.
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Vertex2d : Vertex
    {
        public Vertex2d() { }

        public Vertex2d(Point3d position, double bulge, double startWidth, double endWidth, double tangent)
        {
            Position = position;
            Bulge = bulge;
            StartWidth = startWidth;
            EndWidth = endWidth;
        }

        public double Bulge { get; set; }
        public double StartWidth { get; set; }
        public double EndWidth { get; set; }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (Bulge != 0) filer.Write("bulge", Bulge);
            if (StartWidth != 0) filer.Write("startWidth", StartWidth);
            if (EndWidth != 0) filer.Write("endWidth", EndWidth);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Bulge = filer.ReadDouble("bulge");
            StartWidth = filer.ReadDouble("startWidth");
            EndWidth = filer.ReadDouble("endWidth");
        }
    }
}
