// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Label (see stubs/Civil3D): the base of Civil 3D's labels
// (text that annotates another object); the stand-in's drawings hold none of its kinds yet.
namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Label : Entity
    {
    }
}
