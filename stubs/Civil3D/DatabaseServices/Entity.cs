// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Entity (see stubs/Civil3D): the base of Civil 3D's drawing objects,
// a Curve as in Civil 3D (one without segments, such as an assembly, has no curve geometry).
namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Entity : Autodesk.AutoCAD.DatabaseServices.Curve
    {
        /// <summary>The curve the object is laid out along (a new curve, not in the drawing); null for objects without one.</summary>
        public virtual Autodesk.AutoCAD.DatabaseServices.Curve BaseCurve => null;
    }
}
