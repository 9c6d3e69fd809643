// Stand-in for Civil 3D's Autodesk.Civil.Land.DatabaseServices.FeatureLine (see stubs/Civil3D): a feature line made from a 3D
// polyline of the drawing, its base curve. In the drawing file: <FeatureLine name="FL1" baseCurve="2B" />
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.Land.DatabaseServices
{
    public class FeatureLine : Autodesk.Civil.DatabaseServices.FeatureLine
    {
        private string baseCurve = "";

        public Curve BaseCurve => (Curve)Autodesk.Civil.DatabaseServices.Refs.Find(Database, baseCurve).GetObject(OpenMode.ForRead);

        protected override Curve PathCurve => BaseCurve;

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("baseCurve", baseCurve);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            baseCurve = filer.ReadString("baseCurve", "");
        }
    }
}
