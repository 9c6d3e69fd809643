// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Entity (see stubs/Civil3D): the base of Civil 3D's drawing objects,
// which are curves (an alignment measures along its path; the others have no segments), with their name (each kind writes
// it) and style (style="..." in the drawing file).
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Entity : Autodesk.AutoCAD.DatabaseServices.Curve
    {
        /// <summary>The curve the object is laid out along (a new curve, not in the drawing); null for objects without one.</summary>
        public virtual Autodesk.AutoCAD.DatabaseServices.Curve BaseCurve => null;

        public string Name { get; set; } = "";
        public string StyleName { get; set; } = "";

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (StyleName != "") filer.Write("style", StyleName);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            StyleName = filer.ReadString("style", "");
        }

    }
}
