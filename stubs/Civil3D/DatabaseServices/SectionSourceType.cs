// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SectionSourceType (see stubs/Civil3D).
namespace Autodesk.Civil.DatabaseServices
{
    public enum SectionSourceType
    {
        TinSurface = 1
    }
}
