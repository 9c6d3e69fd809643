// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.FeatureLine (see stubs/Civil3D): the feature line kind; the drawing's
// feature lines are Autodesk.Civil.Land.DatabaseServices.FeatureLine (the same object under the older namespace).
namespace Autodesk.Civil.DatabaseServices
{
    public abstract class FeatureLine : Entity
    {
    }
}
