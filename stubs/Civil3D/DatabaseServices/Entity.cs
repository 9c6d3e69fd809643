// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Entity (see stubs/Civil3D): the base of Civil 3D's drawing objects,
// which are curves (an alignment measures along its path; the others have no segments).
namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Entity : Autodesk.AutoCAD.DatabaseServices.Curve
    {
        /// <summary>The plan curve the object follows (an alignment's path; none for the others).</summary>
        public virtual Autodesk.AutoCAD.DatabaseServices.Curve BaseCurve => null;
    }
}
