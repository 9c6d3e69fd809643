// Stand-in for AutoCAD Architecture's Autodesk.Aec.DatabaseServices.Entity (see stubs/Civil3D): the base of the AEC
// objects; BaseCurve is the curve an object follows (none for the kinds the stand-in holds).
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Aec.DatabaseServices
{
    public abstract class Entity : Autodesk.AutoCAD.DatabaseServices.Entity
    {
        public virtual Curve BaseCurve => null;
    }
}
