// Stand-in for Civil 3D's Autodesk.Civil.Land.DatabaseServices.FeatureLine (see stubs/Civil3D): the feature line under its
// older namespace; the drawing's feature lines are Autodesk.Civil.DatabaseServices.FeatureLine, which derives from it. Its
// base curve is the 3D polyline of the drawing it was made from (baseCurve="handle"; none: null).
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.Land.DatabaseServices
{
    public abstract class FeatureLine : Autodesk.Civil.DatabaseServices.Entity
    {
        private string baseCurve = "";

        public Curve BaseCurve => baseCurve == "" ? null : (Curve)Autodesk.Civil.DatabaseServices.Refs.Find(Database, baseCurve).GetObject(OpenMode.ForRead);

        /// <summary>The feature line runs along its base curve (without one it has no pieces).</summary>
        protected override Curve PathCurve => BaseCurve;

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (baseCurve != "") filer.Write("baseCurve", baseCurve);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            baseCurve = filer.ReadString("baseCurve", "");
        }
    }
}
