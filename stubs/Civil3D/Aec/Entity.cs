// Stand-in for AutoCAD Architecture's Autodesk.Aec.DatabaseServices.Entity (see stubs/Civil3D): the base of AEC objects; the
// stand-in has no concrete AEC object.
namespace Autodesk.Aec.DatabaseServices
{
    public abstract class Entity : Autodesk.AutoCAD.DatabaseServices.Entity
    {
        /// <summary>The curve the object is laid out along.</summary>
        public abstract Autodesk.AutoCAD.DatabaseServices.Curve BaseCurve { get; }
    }
}
