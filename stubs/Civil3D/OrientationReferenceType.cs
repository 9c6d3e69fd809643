// Stand-in for Civil 3D's Autodesk.Civil.OrientationReferenceType (see stubs/Civil3D).
namespace Autodesk.Civil
{
    public enum OrientationReferenceType
    {
        Object,
        View,
        World
    }
}
