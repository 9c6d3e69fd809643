// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Entity (see stubs/Civil3D): the base of Civil 3D's drawing objects,
// a Curve as in Civil 3D (only alignments give it a path).
namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Entity : Autodesk.AutoCAD.DatabaseServices.Curve
    {
    }
}
